Namespace IO.Serial.Devices.Interfaces

    ''' <summary>
    ''' The kinds of device that a session plug-in talks to.
    ''' </summary>
    Public Interface IDevice
        Enum eDev
            ruddweigh
        End Enum
    End Interface

End Namespace
