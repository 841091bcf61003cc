Namespace IO.Serial.Devices.Interfaces

    ''' <summary>
    ''' Where a session reports: its buttons and a status line.
    ''' </summary>
    Public Interface IMessage
        ReadOnly Property buttonDelete() As Button
        ReadOnly Property buttonDownload() As Button
        Sub StatusMessage(ByVal text As String)
    End Interface

End Namespace
