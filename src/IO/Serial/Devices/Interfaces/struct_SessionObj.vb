Namespace IO.Serial.Devices.Interfaces

    ''' <summary>
    ''' One session as listed by a session plug-in.
    ''' </summary>
    Public Structure struct_SessionObj
        Dim name As String
        Dim id As String
        Dim num As Integer
        Dim [date] As Date
    End Structure

End Namespace
