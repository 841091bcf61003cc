Namespace IO.Serial.Devices.Interfaces

    ''' <summary>
    ''' Base of every session plug-in; the program drives a session only through these members.
    ''' </summary>
    Public MustInherit Class ISession
        ''' <summary>
        ''' The form calls this first and does not call clearSession when it returns False.
        ''' </summary>
        Public MustOverride Function canClearSession(ByVal session_id As String) As Boolean
        Public MustOverride Function clearSession(ByVal session_id As String) As Boolean
        ''' <summary>
        ''' The form accepts a Nothing result and skips any entry whose id is Nothing. It builds its
        ''' list from the array alone and never reads count.
        ''' </summary>
        Public MustOverride Function listSessions(ByRef count As Integer) As struct_SessionObj()
        Public MustOverride Function setSession(ByVal session_id As String) As Boolean
        ''' <summary>
        ''' The form passes the dsSession that its grid is bound to, so rows added here show at
        ''' once. The form ignores the Integer result.
        ''' </summary>
        Public MustOverride Function getSessionRecords(ByVal session_id As String, ByRef dst As dsSession) As Integer
        Public MustOverride Function connect() As Boolean
        Public MustOverride Sub disConnect()
        Public MustOverride ReadOnly Property isConnected() As Boolean
    End Class

End Namespace
