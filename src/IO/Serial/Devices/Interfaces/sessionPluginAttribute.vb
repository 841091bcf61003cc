Namespace IO.Serial.Devices.Interfaces

    ''' <summary>
    ''' Marks a session plug-in. The main form lists the plug-ins whose flag is True.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class sessionPluginAttribute
        Inherits Attribute

        Private m_name As String
        Private m_models As String
        Private m_device As IDevice.eDev
        Private m_flag As Boolean

        Public Sub New(ByVal name As String, ByVal models As String, ByVal device As IDevice.eDev, ByVal flag As Boolean)
            m_name = name
            m_models = models
            m_device = device
            m_flag = flag
        End Sub

        ''' <summary>
        ''' The form's device list shows Name and Models joined by one space. That same text opens
        ''' the form's "scales not found" status line.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Models() As String
            Get
                Return m_models
            End Get
        End Property

        Public ReadOnly Property Device() As IDevice.eDev
            Get
                Return m_device
            End Get
        End Property

        ''' <summary>
        ''' Only classes whose Flag is True are listed, and so only they can be created. The form
        ''' builds each one with Activator.CreateInstance, passing itself as the only constructor
        ''' argument, so a plug-in needs a public constructor that takes that one argument.
        ''' </summary>
        Public ReadOnly Property Flag() As Boolean
            Get
                Return m_flag
            End Get
        End Property
    End Class

End Namespace
