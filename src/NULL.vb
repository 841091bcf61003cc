''' <summary>
''' Values that stand for "none".
''' </summary>
Public Class NULL
    Public Const Weight As Integer = -1
End Class
