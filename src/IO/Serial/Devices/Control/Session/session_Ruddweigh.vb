Option Explicit On 

Imports saltbush.WSTalkInterface
Imports System.Text.RegularExpressions
Imports saltbush.IO.Serial.Devices.Interfaces

Namespace IO.Serial.Devices.Control.Session


    <sessionPluginAttribute("Ruddweigh", "600 and 700", IDevice.eDev.ruddweigh, True)> _
    Public Class session_Ruddweigh
        Inherits ISession

        Private m_objMessage As IMessage

        Private m_isConnected As Boolean = False
        ''' <summary>
        ''' Last DLL result code, which checkResult reads.
        ''' </summary>
        Private m_res As Integer = 0

        ''' <summary>
        ''' Filled by listSessions. clearSession and getSessionRecords look session ids up here, so
        ''' a listing must come first.
        ''' </summary>
        Private m_aSess() As struct_SessionObj

        Property Message() As IMessage
            Get
                Return m_objMessage
            End Get
            Set(ByVal Value As IMessage)
                m_objMessage = Value
            End Set
        End Property

        Public Sub New(ByRef objMsg As IMessage)
            m_objMessage = objMsg
        End Sub

        Public Overloads Overrides Function canClearSession(ByVal session_id As String) As Boolean
            Return True
        End Function
        ''' <summary>
        '''     Erase sessions from the Ruddweigh.
        ''' </summary>
        ''' <param name="session_id">Session ID (index in this case)</param>
        ''' <returns>TRUE or FALSE</returns>
        ''' <remarks></remarks>
        Public Overloads Overrides Function clearSession(ByVal session_id As String) As Boolean

            Dim c As New commsWeighSession

            If m_isConnected Then

                c.dateTime = 0
                ' Sessions are identified to the DLL by packed date and name. The date here came
                ' through DateTimeFromWSDate, which keeps its seconds.
                For i As Integer = 0 To m_aSess.GetUpperBound(0)
                    If session_id.Equals(m_aSess(i).id) Then
                        c.dateTime = WSDateFromDateTime(m_aSess(i).date)
                        c.SessionName = m_aSess(i).name
                        Exit For
                    End If
                Next

                ' Compare 0 matches SUBCMD_SPECIFIC. Only a SUCCESS return counts as erased, and
                ' the cached list is not updated.
                If EraseWeighSession(c, SUBCMD_SPECIFIC) = SUCCESS Then
                    Message.StatusMessage("Session " & c.SessionName & " Erased.")
                    Return True
                End If
            End If
            Return False

        End Function

        ''' <summary>
        '''     List all the sessions that are stored on the Ruddweigh.
        ''' </summary>
        ''' <param name="count">Returns the total number of sessions found in the array</param>
        ''' <returns>Array of type struct_SessionObj() containing session info.</returns>
        ''' <remarks></remarks>
        Public Overloads Overrides Function listSessions(ByRef count As Integer) As struct_SessionObj()
            Dim s1 As commsWeighSession = New commsWeighSession
            Dim dte As Date
            Dim exists As Boolean
            count = 0

            s1.dateTime = 0
            Message.buttonDelete.Enabled = True

            ' Reset so that a disconnected or empty listing returns Nothing rather than the
            ' previous list.
            If Not IsNothing(m_aSess) Then m_aSess = Nothing

            If m_isConnected Then
                ' Compare value 1 is SUBCMD_FROM and s1 holds packed date 0, so s1 serves as both
                ' the pivot and the output.
                m_res = ListWeighSessions(s1, s1, SUBCMD_FROM)
                While (m_res = SUCCESS)
                    dte = DateTimeFromWSDate(s1.dateTime)
                    ' The array grows for every entry returned, duplicates included, so an id is
                    ' the entry's position in the logger's listing. A duplicate name and date
                    ' leaves its slot at default values.
                    ReDim Preserve m_aSess(count)

                    exists = False
                    For i As Integer = 0 To m_aSess.GetUpperBound(0)
                        If m_aSess(i).name = s1.SessionName AndAlso m_aSess(i).date = dte Then
                            exists = True
                            Exit For
                        End If
                    Next

                    If Not exists Then
                        With m_aSess(count)
                            .name = s1.SessionName
                            .id = count.ToString
                            .num = count + 1
                            .date = dte
                        End With
                    End If

                    ' A null pivot with SUBCMD_FROM steps to the next session; any non-zero
                    ' result ends the loop.
                    m_res = ListWeighSessionsNullPtr(s1, 0, SUBCMD_FROM)

                    System.Windows.Forms.Application.DoEvents()

                    count += 1
                End While
            End If

            Message.buttonDelete.Text = "Delete Session"
            Message.buttonDownload.Text = "Download Session"

            Return m_aSess
        End Function

        Public Overloads Overrides Function setSession(ByVal session_id As String) As Boolean
            Return True
        End Function

        ''' <summary>
        '''     Get a list of the records that are stored in the sessions data logger.
        ''' </summary>
        ''' <param name="session_id">Session index from the sessions list.</param>
        ''' <param name="dst">Records array</param>
        ''' <returns>Number of records downloaded.</returns>
        ''' <remarks></remarks>
        Public Overloads Overrides Function getSessionRecords(ByVal session_id As String, ByRef dst As dsSession) As Integer
            Dim c As New commsWeighSession
            For i As Integer = 0 To m_aSess.GetUpperBound(0)
                If session_id.Equals(m_aSess(i).id) Then
                    c.dateTime = WSDateFromDateTime(m_aSess(i).date)
                    c.SessionName = m_aSess(i).name
                    Return getWeighSession(c, dst)
                End If
            Next
            Return 0
        End Function
        ''' <summary>
        '''     Attempt a connection to the PC scales.
        ''' </summary>
        ''' <returns>TRUE or FALSE.</returns>
        ''' <remarks></remarks>
        Public Overloads Overrides Function connect() As Boolean
            Dim abortCounter As Integer = 0

            ' When already connected, this returns True without probing the scales.
            If Not m_isConnected Then
                Do
                    ' FindScales is passed port number 0. Any non-negative result
                    ' counts as found, since all error codes are negative.
                    m_isConnected = (FindScales(0) >= SUCCESS)
                    ' The pause follows every attempt, so a failed connect takes about 500 ms.
                    System.Threading.Thread.Sleep(250)

                    If m_isConnected Then Return True

                    ' The driver is closed after each failed attempt, including the last one.
                    Closedown()

                    abortCounter += 1

                Loop While abortCounter <= 1 'Try connection twice.

            End If

            Return m_isConnected
        End Function
        ''' <summary>
        '''     Disconnect from the scales.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Overrides Sub disConnect()
            Closedown()
            m_isConnected = False
        End Sub
        ''' <summary>
        '''     Check if unit is connected to the scales.
        ''' </summary>
        ''' <value></value>
        ''' <returns>TRUE or FALSE</returns>
        ''' <remarks></remarks>
        Public Overloads Overrides ReadOnly Property isConnected() As Boolean
            Get
                Return m_isConnected
            End Get
        End Property

        ''' <summary>
        '''     Download data from a specified session.
        ''' </summary>
        ''' <param name="session">Session object to download.</param>
        ''' <param name="dst">Dataset for result storage.</param>
        ''' <returns>Number of records downloaded.</returns>
        ''' <remarks></remarks>
        Private Function getWeighSession(ByRef session As commsWeighSession, ByRef dst As dsSession) As Integer
            Dim w As weightRecord = New weightRecord
            ' This matches an optional leading digit, then a 3-digit MID and a 12 to 16 digit EID.
            ' Example: for 982000123456789 the optional digit backs off, giving MID 982 and EID
            ' 000123456789.
            Dim n As New Regex("^\d?(?<MID>\d{3})(?<EID>\d{12,16})", RegexOptions.Compiled)

            Dim cnt As Integer = 0
            Dim total As Integer = 0

            If m_isConnected Then
                Dim dt As DateTime = DateTimeFromWSDate(session.dateTime)
                Dim hdr As dsSession.SessionHeaderDataTable = dst.SessionHeader

                ' These arguments are positional and must follow the SessionHeader column order.
                hdr.AddSessionHeaderRow("", session.SessionName, 1, 1, dt, 0, "", "VID", False, 16, 2, "Animal_Tag", "", "Wgt", True, 16, 3, "Weight", NULL.Weight.ToString, "C", True, 16, 4, "Condition", "0", "Nte", False, 50, 5, "Notes", "", "", False, 16, 6, "", "")

                Dim t As dsSession.SessionRecordDataTable = dst.SessionRecord

                ' Old records are cleared but the header table is not, so each download adds
                ' another header row.
                t.Clear()

                w.Initialize()

                'Retrieve the session
                m_res = RetrieveWeighSession(w, session, SUBCMD_FROM)

                ' The call above, given the session header, returns the first record. A failure
                ' here, but not an empty session, also marks the link as disconnected.
                If m_res = SUCCESS Then
                    Dim mb As String = ""

                    Message.StatusMessage("Downloading session: " & Format(dt, "dddd dd MMM yyyy hh:mm:ss") & ", '" & session.SessionName & "' data.")

                    Do While (m_res = SUCCESS)

                        Dim E As String
                        Dim notes As String
                        Dim condition As Int16
                        Dim sWeight As Double
                        Dim sTime As Date
                        Dim sComment As String

                        ' UnpackEID writes into this string, so it must be pre-sized to 17
                        ' characters.
                        E = Space(17)
                        mb = ""

                        UnpackEID(w.eTag, E)

                        E = TrimNulls(E)

                        Try
                            ' Going through Long strips leading zeros before the regex sees the
                            ' tag. If the text is not a number, E keeps its old value and the tag
                            ' is unpacked again as raw text.
                            E = CStr(CLng(E))
                        Catch
                            E = Space(17)
                            UnpackEID(w.eTag, E)
                            E = TrimNulls(E)

                        End Try


                        sTime = DateTimeFromWSDate(w.dateTime)

                        ' A record whose tag is not a number or reads as zero is counted in total
                        ' and reported, but is not added to the dataset.
                        If IsNumeric(E) AndAlso CLng(E) <> 0 Then
                            ' The regex needs 15 digits, so the zeros stripped below that go back.
                            E = E.PadLeft(15, "0"c)
                            formatEID(E, n)
                            ' cnt numbers only the rows added; total counts every record, ignored
                            ' ones included.
                            cnt += 1
                            ' The status line shows the weight divided by 10, while the row stores
                            ' the raw integer.
                            Message.StatusMessage(total.ToString & ") EID:" & E & " Wt:" & (w.aweight / 10).ToString & CStr(IIf(w.text.Length > 0, " Notes:" & w.text, "")))

                            sComment = TrimNulls(w.pTag)

                            notes = TrimNulls(w.text)
                            condition = w.condition
                            sWeight = w.aweight

                            t.AddSessionRecordRow(session.SessionName, E, cnt, sWeight, sTime, sComment, sWeight.ToString, condition.ToString, notes, "")
                        Else
                            mb = "Ignored: "
                            Message.StatusMessage(total.ToString & ") Record Ignored: No EID tag!")
                        End If
                        total += 1
                        Message.StatusMessage(total.ToString & ") " & mb & Format(sTime, "dd/MM/yyyy hh:mm:ss") & " EID " & E & ", VID " & TrimNulls(w.pTag) & ", WEIGHT " & CStr((w.aweight / 10)) & _
                            ", COND " & CStr(w.condition) & ", NOTES " & TrimNulls(w.text))

                        ' Passing a null session pointer with SUBCMD_FROM fetches the next
                        ' record. The loop ends at END_OF_DATA or on any error code.
                        m_res = RetrieveWeighSessionNullPtr(w, 0, SUBCMD_FROM)

                        ' Keeps the form responsive during the transfer. Events handled here can
                        ' re-enter this class while the loop runs.
                        System.Windows.Forms.Application.DoEvents()

                    Loop

                    ' Any other code that ends the loop is reported by checkResult, and the rows
                    ' already added stay in the dataset.
                    If (m_res = END_OF_DATA) Then
                        Message.StatusMessage("Downloaded " & cnt.ToString & " of " & total.ToString & " records for '" & _
                            session.SessionName & "' session.")
                    Else
                        checkResult()
                    End If
                Else
                    checkResult()
                    m_isConnected = (m_res = END_OF_DATA)
                End If
                Return cnt
            End If
            Return 0
        End Function

        Private Sub checkResult()
            ' SUCCESS and END_OF_DATA stay silent, as does any code not listed here.
            Select Case m_res
                Case SUCCESS, END_OF_DATA
                Case DISCONNECTED
                    Message.StatusMessage("Disconnected from data logger.")
                Case ERR_NO_PORT
                    Message.StatusMessage("No serial port error.")
                Case ERR_INTERNAL
                    Message.StatusMessage("Internal Ruddweigh data logger error.")
                Case ERR_INVALID_PARAM
                    Message.StatusMessage("Invalid parameter to Ruddweigh error.")
                Case ERR_NOT_INITTED
                    Message.StatusMessage("Ruddweigh data logger not initialised")
                Case ERR_VERS_TOO_OLD
                    Message.StatusMessage("Ruddweigh scales are too old to support this functionality!")
            End Select
        End Sub

        ''' <summary>
        ''' Rewrites s as "MID EID", e.g. "982 000123456789". If the regex does not match, s is left
        ''' empty and the result is False.
        ''' </summary>
        Private Function formatEID(ByRef s As String, ByRef r As Regex) As Boolean
            Dim sMID As String = ""
            Dim strTag As String
            Dim res As Boolean = False
            Dim ct As Integer

            strTag = s
            s = ""


            Dim g As GroupCollection = r.Match(strTag).Groups
            Dim c As CaptureCollection
            For ct = 0 To g.Count - 1

                c = g(ct).Captures

                If c.Count > 0 Then
                    Select Case r.GroupNameFromNumber(ct).ToUpper
                        Case "EID"
                            s = c(c.Count - 1).ToString
                            res = True
                        Case "MID", "RESERVED"
                            sMID = c(c.Count - 1).ToString.Trim
                    End Select
                    ' Groups are visited in number order, whole match first, so this returns as
                    ' soon as both named groups have been read.
                    If s <> "" AndAlso sMID <> "" Then
                        s = sMID & " " & s
                        Return True
                    End If
                End If
            Next

            Return res
        End Function

    End Class

End Namespace

'------------- Local wrapper for ruddweigh methods ------------------
Module WSTalkInterface

    '*****
    '** WSTalk.DLL DECLARATIONS FOR WEIGH SCALES TALKER DLL
    '*****
    '*****
    '**  Specific Function Return Values for All WSTALK.DLL Commands
    '*****
    Public Const END_OF_DATA As Short = 1
    Public Const SUCCESS As Short = 0

    ''' <summary>
    ''' Every error code is negative, and connect relies on this.
    ''' </summary>
    Public Const DISCONNECTED As Short = -2
    Public Const ERR_NO_PORT As Short = -3
    Public Const ERR_INTERNAL As Short = -4
    Public Const ERR_INVALID_PARAM As Short = -5
    Public Const ERR_NOT_INITTED As Short = -6
    Public Const ERR_VERS_TOO_OLD As Short = -7
    '*****
    '**  Subcommand Values for StdRetrieveWeighSession, StdRetrieveRefTable,
    '**  StdDeleteWeighSession and StdListWeighSessions DLL Functions
    '*****
    Public Const SUBCMD_PRIOR_TO As Short = -1
    ''' <summary>
    ''' Subcommand values are passed as the compare argument.
    ''' </summary>
    Public Const SUBCMD_SPECIFIC As Short = 0
    Public Const SUBCMD_FROM As Short = 1
    '*****
    '**  Structure Definitions
    '*****
    ' Structure defining a standard electronic tag
    Public Structure electronicTag
        ''' <summary>
        ''' Initialize must allocate this array before the structure is marshalled.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> Dim eTag() As Byte

        Public Sub Initialize()
            ReDim eTag(8)
        End Sub
    End Structure
    ' Structure defining the Cross Reference Table Entry
    Public Structure crossRefEntry
        Dim eTag As electronicTag
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=8), VBFixedString(8)> Dim pTag As String

        Public Sub Initialize()
            eTag.Initialize()
        End Sub
    End Structure
    '****
    '** Structure defining the Weigh Record returned from the WSTalk DLL
    '****
    Public Structure weightRecord
        ''' <summary>
        ''' Field order and the SizeConst values set the native layout that the DLL fills, and
        ''' changing either shifts every later field. Strings come back NUL-padded, hence
        ''' TrimNulls.
        ''' </summary>
        Dim dateTime As Integer
        Dim eTag As electronicTag
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=8), VBFixedString(8)> Dim pTag As String
        Dim aweight As Integer
        Dim condition As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=14), VBFixedString(14)> Dim text As String

        Public Sub Initialize()
            eTag.Initialize()
        End Sub
    End Structure
    '****
    '** Structure defining the Weigh Session Header accessed remotely
    '****
    Public Structure commsWeighSession
        Dim dateTime As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=18), VBFixedString(18)> Dim SessionName As String
    End Structure

    '*****
    '**  The following external functions also exist, but are not currently used
    '**  by weighscales, in this version. They are introduced here for UTS use.
    ' **** StdDeleteWeighSession
    ' **** StdSetTime
    ' **** StdEraseTripRecords
    '*****

    '*****
    '**  CONFIGURATION AND MAINTENANCE COMMANDS
    '*****
    Public Declare Function DLLVersion Lib "WSTalk.DLL" Alias "StdDLLVersion" () As Integer
    Public Declare Function Closedown Lib "WSTalk.DLL" Alias "StdClosedown" () As Integer
    Public Declare Function FindScales Lib "WSTalk.DLL" Alias "StdFindScales" (ByVal portNo As Integer) As Integer
    Public Declare Function Connected Lib "WSTalk.DLL" Alias "StdConnected" () As Integer
    Public Declare Function EraseWeightStore Lib "WSTalk.DLL" Alias "StdEraseWeightStore" () As Integer
    Public Declare Function EraseRefTable Lib "WSTalk.DLL" Alias "StdEraseRefTable" () As Integer
    '*** Here we go, we can now save/retrieve a whole reference table
    '*** non-volatile until we actually do the erase command.  WSTALK
    '*** should never erase from scales without having all data in the dll
    Public Declare Function StoreRefTable Lib "WSTalk.DLL" Alias "StdStoreRefTable" (ByRef ref As crossRefEntry) As Integer

    '*****
    '**  WEIGH SESSION COMMUNICATION COMMANDS
    '*****
    Public Declare Function StoreSessionHeader Lib "WSTalk.DLL" Alias "StdStoreSessionHeader" (ByRef header As commsWeighSession) As Integer
    Public Declare Function StoreAnimalWeight Lib "WSTalk.DLL" Alias "StdStoreAnimalWeight" (ByRef weight As weightRecord) As Integer
    Public Declare Function RetrieveVersion Lib "WSTalk.DLL" Alias "StdRetrieveVersion" (ByRef versionNo As Integer) As Integer
    Public Declare Function RetrieveRefTable Lib "WSTalk.DLL" Alias "StdRetrieveRefTable" (ByRef ref As crossRefEntry, ByVal first As Boolean) As Integer
    Public Declare Function EraseWeighSession Lib "WSTalk.DLL" Alias "StdEraseWeighSession" (ByRef session As commsWeighSession, ByVal compare As Integer) As Integer
    Public Declare Function UnpackEID Lib "WSTalk.DLL" Alias "StdUnpackEID" (ByRef eTag As electronicTag, ByVal s As String) As Integer
    Public Declare Function PackEID Lib "WSTalk.DLL" Alias "StdPackEID" (ByRef eTag As electronicTag, ByVal s As String) As Integer
    Public Declare Function RetrieveWeighSession Lib "WSTalk.DLL" Alias "StdRetrieveWeighSession" (ByRef weight As weightRecord, ByRef session As commsWeighSession, ByVal compare As Integer) As Integer
    'Workspace to be 512 * 14 wide (512 entries, 14 chars each) = 7K
    'Function is called repeatedly until EOD() and then you just have to throw
    'the result out before you use teh variables again.
    Public Declare Function RetrieveWeighSessionNullPtr Lib "WSTalk.DLL" Alias "StdRetrieveWeighSession" (ByRef weight As weightRecord, ByVal session As Integer, ByVal compare As Integer) As Integer
    Public Declare Function RetrieveAnimalWeight Lib "WSTalk.DLL" Alias "StdRetrieveAnimalWeight" (ByRef weight As weightRecord, ByRef tag As electronicTag) As Integer
    Public Declare Function RetrieveAnimalWeightNullPtr Lib "WSTalk.DLL" Alias "StdRetrieveAnimalWeight" (ByRef weight As weightRecord, ByVal tag As Integer) As Integer
    Public Declare Function ListWeighSessions Lib "WSTalk.DLL" Alias "StdListWeighSessions" (ByRef session As commsWeighSession, ByRef pivot As commsWeighSession, ByVal compare As Integer) As Integer

    ''' <summary>
    ''' Same entry point as ListWeighSessions; the pivot passed ByVal as 0 reaches the DLL as a
    ''' null pointer.
    ''' </summary>
    Public Declare Function ListWeighSessionsNullPtr Lib "WSTalk.DLL" Alias "StdListWeighSessions" (ByRef session As commsWeighSession, ByVal pivot As Integer, ByVal compare As Integer) As Integer


    '*****
    '*  My externally available function
    '*****
    Function WSDateFromDateTime(ByRef dt As Date) As Integer
        Dim wsday, wsmon, wshr, wsmin, wssec, wsyear As Integer

        wsyear = Year(dt)
        wsmon = Month(dt)
        wsday = Microsoft.VisualBasic.DateAndTime.Day(dt)
        wshr = Hour(dt)
        wsmin = Minute(dt)
        wssec = Second(dt)

        ' Packs the date as seconds since 2000 with every month counted as 31 days, so values
        ' sort correctly but are not true elapsed time. Example: 3 Feb 2001 04:05:06 gives ((5
        ' + (4 + (2 + (1 + 1*12)*31)*24)*60)*60) + 6 = 35006706. Years before 2000 give
        ' negative values, and the Integer result overflows from late 2066.
        WSDateFromDateTime = ((wsmin + (wshr + (wsday - 1 + (wsmon - 1 + (wsyear - 2000) * 12) * 31) * 24) * 60) * 60) + wssec

    End Function

    '*****
    '*  My externally available function
    '*****
    Function DateTimeFromWSDate(ByVal ival As Integer) As Date
        Dim rmin, rhr, rday, rmon, ryear As Short
        Dim datestr As String
        Dim tmp As Integer = ival

        ' The seconds are ival Mod 60. Example: 35006706 gives 3 Feb 2001 04:05:06.
        tmp = Int(tmp / 60)
        rmin = tmp Mod 60
        tmp = Int(tmp / 60)
        rhr = tmp Mod 24
        tmp = Int(tmp / 24)
        rday = (tmp Mod 31) + 1
        tmp = Int(tmp / 31)
        rmon = (tmp Mod 12) + 1
        tmp = Int(tmp / 12)
        ryear = tmp + 2000

        ' This day-first string is read day-first whatever the culture. A packed day that does
        ' not exist in its month, such as 31 April, makes ParseExact throw.
        datestr = CStr(rday) & "/" & CStr(rmon) & "/" & CStr(ryear) & " " & CStr(rhr) & ":" & CStr(rmin) & ":" & CStr(ival Mod 60)

        DateTimeFromWSDate = Date.ParseExact(datestr, "d/M/yyyy H:m:s", Globalization.CultureInfo.InvariantCulture)
    End Function

    '*****
    '*  My externally available function
    '*****
    '------------- Local function to trim nulls from string -------
    Function TrimNulls(ByRef MyStr As String) As String
        Dim c As Short

        ' Fixed-length fields from the DLL are padded with NUL, and everything from the first
        ' NUL on is dropped. A string with no NUL comes back unchanged.
        c = InStr(1, MyStr, Chr(0))
        If (c > 0) Then
            TrimNulls = Left(MyStr, c - 1)
        Else
            TrimNulls = MyStr
        End If
    End Function


End Module
