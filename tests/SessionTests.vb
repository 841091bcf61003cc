Imports saltbush.IO.Serial.Devices.Control.Session

''' <summary>
''' The jobs, run from the main form as the program creates it, on a store that each test writes
''' for the WSTalk.DLL stand-in.
''' </summary>
<TestFixture>
Public Class SessionTests

    Private m_store As String
    Private m_form As frmMain

    <SetUp>
    Public Sub WriteStoreAndOpenForm()
        ' Each test gets its own temporary store. Its path goes out through WSTALK_STORE before
        ' the form exists, so the plug-in made on Connect reads this file.
        m_store = Path.GetTempFileName()
        ' S lines open a session with its time and name. R lines give a time, EID, visual tag,
        ' weight and further fields. The record with an empty EID is the one the download test
        ' expects to be skipped.
        File.WriteAllText(m_store,
            "S|2026-12-01 08:30:00|North Paddock" & vbLf &
            "R|2026-12-01 08:31:00|982000123456789|A101|4525|3|" & vbLf &
            "R|2026-12-01 08:36:00||A103|3990|2|no tag" & vbLf &
            "R|2026-12-01 08:40:00|036000000004321|A104|4100|4|lame" & vbLf &
            "S|2026-12-02 14:05:20|Weaners" & vbLf &
            "R|2026-12-02 14:06:00|951000000004322|W1|2875|3|" & vbLf)
        Environment.SetEnvironmentVariable("WSTALK_STORE", m_store)
        m_form = New frmMain
        m_form.Show()
    End Sub

    <TearDown>
    Public Sub CloseForm()
        ' Disconnects before the form closes and the store file is deleted.
        If m_form.m_session IsNot Nothing Then m_form.m_session.disConnect()
        m_form.Close()
        File.Delete(m_store)
    End Sub

    Private Function statusLines() As String
        Return String.Join(vbLf, m_form.lstStatus.Items.Cast(Of String)())
    End Function

    Private Sub connectAndSelect(ByVal index As Integer)
        m_form.btnConnect.PerformClick()
        ' Selecting a list item is what lets selectedSession find an id for Download or Delete.
        m_form.lvSessions.Items(index).Selected = True
    End Sub

    <Test>
    Public Sub FormListsThePluginAndItsConnectFailsWithoutScales()
        Assert.AreEqual(New Object() {"Ruddweigh 600 and 700"}, m_form.cboDevice.Items.Cast(Of Object)().ToArray())
        ' This is set after the form is built but before the click, because the session object
        ' reads the store only when it is created or connects.
        Environment.SetEnvironmentVariable("WSTALK_STORE", m_store & ".missing")

        m_form.btnConnect.PerformClick()

        ' The session exists even though connect failed, because it is created before connect is
        ' called.
        Assert.IsInstanceOf(Of session_Ruddweigh)(m_form.m_session)
        Assert.IsFalse(m_form.m_session.isConnected)
        StringAssert.Contains("scales not found", statusLines())
        Assert.AreEqual(0, m_form.lvSessions.Items.Count)
    End Sub

    <Test>
    Public Sub ConnectListsTheSessionsInTheLoggersOrder()
        m_form.btnConnect.PerformClick()

        Assert.IsTrue(m_form.m_session.isConnected)
        Assert.AreEqual(2, m_form.lvSessions.Items.Count)
        Assert.IsTrue(m_form.btnDelete.Enabled)
        Dim count As Integer
        Dim sessions = m_form.m_session.listSessions(count)
        Assert.AreEqual(2, count)
        Assert.AreEqual({"North Paddock", "Weaners"}, sessions.Select(Function(s) s.name).ToArray())
        ' The ids are the sessions' positions in the store, counted from "0".
        Assert.AreEqual({"0", "1"}, sessions.Select(Function(s) s.id).ToArray())
        Assert.AreEqual({New Date(2026, 12, 1, 8, 30, 0), New Date(2026, 12, 2, 14, 5, 20)}, sessions.Select(Function(s) s.date).ToArray())
    End Sub

    <Test>
    Public Sub DownloadFillsTheDatasetAndSkipsARecordWithNoTag()
        connectAndSelect(0)

        m_form.btnDownload.PerformClick()

        Dim rows = m_form.m_ds.SessionRecord.Rows.Cast(Of DataRow)().ToArray()
        ' The EID comes back with a space after its first three digits. For example,
        ' 982000123456789 becomes "982 000123456789".
        Assert.AreEqual({"982 000123456789", "036 000000004321"}, rows.Select(Function(r) r("EID")).ToArray())
        Assert.AreEqual({"A101", "A104"}, rows.Select(Function(r) r("VisualTag")).ToArray())
        Assert.AreEqual({4525.0, 4100.0}, rows.Select(Function(r) r("Weight")).ToArray())
        Assert.AreEqual("lame", rows(1)("Notes"))
        Assert.AreEqual(New Date(2026, 12, 1, 8, 40, 0), rows(1)("RecordDate"))
        Assert.AreEqual(1, m_form.m_ds.SessionHeader.Rows.Count)
        ' "2 of 3" counts all three records of the first session, including the one skipped for
        ' having no EID.
        StringAssert.Contains("Downloaded 2 of 3 records for 'North Paddock' session.", statusLines())
    End Sub

    <Test>
    Public Sub DeleteErasesTheSessionFromTheScales()
        ' The logger lists North Paddock twice, so a default slot stands before Weaners.
        File.WriteAllText(m_store, "S|2026-12-01 08:30:00|North Paddock" & vbLf & File.ReadAllText(m_store))
        ' The empty slot is not listed, so index 1 is Weaners.
        connectAndSelect(1)

        m_form.btnDelete.PerformClick()

        Assert.AreEqual(1, m_form.lvSessions.Items.Count)
        Assert.AreEqual("North Paddock", m_form.lvSessions.Items(0).SubItems(1).Text)
        ' The erase rewrites the store file itself.
        StringAssert.DoesNotContain("Weaners", File.ReadAllText(m_store))
        StringAssert.Contains("Session Weaners Erased.", statusLines())
    End Sub

    <Test>
    Public Sub DownloadAfterTheDriverClosedReportsItAndDisconnects()
        connectAndSelect(1)
        ' This shuts the driver while the session still counts itself connected.
        WSTalkInterface.Closedown()

        m_form.btnDownload.PerformClick()

        StringAssert.Contains("Ruddweigh data logger not initialised", statusLines())
        Assert.IsFalse(m_form.m_session.isConnected)
        ' The failed download adds no rows.
        Assert.AreEqual(0, m_form.m_ds.SessionRecord.Rows.Count)
    End Sub

End Class
