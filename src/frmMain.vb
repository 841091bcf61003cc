Imports saltbush.IO.Serial.Devices.Interfaces

''' <summary>
''' The main form: lists the session plug-ins and drives the chosen one through ISession.
''' </summary>
Public Class frmMain
    Inherits Form
    Implements IMessage

    Friend cboDevice As New ComboBox
    Friend WithEvents btnConnect As New Button
    Friend WithEvents btnDisconnect As New Button
    Friend WithEvents btnDownload As New Button
    Friend WithEvents btnDelete As New Button
    Friend lvSessions As New ListView
    Friend dgRecords As New DataGridView
    Friend lstStatus As New ListBox

    ''' <summary>
    ''' Created on the first Connect click and reused by every later click. Until then it is
    ''' Nothing.
    ''' </summary>
    Friend m_session As ISession
    ''' <summary>
    ''' The one dataset the grid shows. Every download fills this same instance.
    ''' </summary>
    Friend m_ds As New dsSession
    ''' <summary>
    ''' Kept index for index with cboDevice.Items, because both are appended together in the
    ''' constructor. btnConnect_Click relies on this to turn SelectedIndex into a plug-in type.
    ''' </summary>
    Private m_plugins As New List(Of Type)

    Public Sub New()
        Text = "saltbush"
        Size = New Drawing.Size(900, 600)

        cboDevice.DropDownStyle = ComboBoxStyle.DropDownList
        cboDevice.Width = 200
        btnConnect.Text = "Connect"
        btnDisconnect.Text = "Disconnect"
        btnDownload.Text = "Download"
        btnDelete.Text = "Delete"
        ' The form never enables this button itself. The plug-in reaches it through
        ' IMessage.buttonDelete.
        btnDelete.Enabled = False
        For Each b As Button In New Button() {btnConnect, btnDisconnect, btnDownload, btnDelete}
            b.AutoSize = True
        Next
        Dim bar As New FlowLayoutPanel
        bar.Dock = DockStyle.Top
        bar.AutoSize = True
        bar.Controls.AddRange(New Control() {cboDevice, btnConnect, btnDisconnect, btnDownload, btnDelete})

        lvSessions.View = View.Details
        lvSessions.FullRowSelect = True
        lvSessions.MultiSelect = False
        lvSessions.HideSelection = False
        lvSessions.Columns.Add("No.", 40)
        lvSessions.Columns.Add("Name", 140)
        lvSessions.Columns.Add("Date", 120)
        lvSessions.Dock = DockStyle.Left
        lvSessions.Width = 310

        dgRecords.Dock = DockStyle.Fill
        dgRecords.ReadOnly = True
        dgRecords.AllowUserToAddRows = False
        dgRecords.DataSource = m_ds.SessionRecord

        lstStatus.Dock = DockStyle.Bottom
        lstStatus.Height = 140

        ' WinForms lays out docking from the end of the collection. So the bar, the status list
        ' and the session list claim their edges first, and the Fill grid takes the space that is
        ' left.
        Controls.AddRange(New Control() {dgRecords, lvSessions, lstStatus, bar})

        ' Only types in the form's own assembly are searched. Attributes are read without
        ' inheritance, so each plug-in class must carry the attribute itself.
        For Each t As Type In GetType(frmMain).Assembly.GetTypes()
            For Each a As sessionPluginAttribute In t.GetCustomAttributes(GetType(sessionPluginAttribute), False)
                If a.Flag Then
                    m_plugins.Add(t)
                    cboDevice.Items.Add(a.Name & " " & a.Models)
                End If
            Next
        Next
        ' With no plug-ins, SelectedIndex stays at -1 and Connect returns early.
        If cboDevice.Items.Count > 0 Then cboDevice.SelectedIndex = 0
    End Sub

    Public ReadOnly Property buttonDelete() As Button Implements IMessage.buttonDelete
        Get
            Return btnDelete
        End Get
    End Property

    Public ReadOnly Property buttonDownload() As Button Implements IMessage.buttonDownload
        Get
            Return btnDownload
        End Get
    End Property

    Public Sub StatusMessage(ByVal text As String) Implements IMessage.StatusMessage
        lstStatus.Items.Add(text)
        ' Scrolls so that the newest line is visible.
        lstStatus.TopIndex = lstStatus.Items.Count - 1
    End Sub

    Private Sub btnConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConnect.Click
        If cboDevice.SelectedIndex < 0 Then Return
        If m_session Is Nothing Then
            ' The combo index picks the type from m_plugins. The form passes itself so the plug-in
            ' can report through IMessage.
            m_session = CType(Activator.CreateInstance(m_plugins(cboDevice.SelectedIndex), New Object() {Me}), ISession)
        End If
        If m_session.connect() Then
            listSessions()
        Else
            StatusMessage(cboDevice.Text & " scales not found.")
        End If
    End Sub

    Private Sub btnDisconnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDisconnect.Click
        If m_session IsNot Nothing Then m_session.disConnect()
    End Sub

    Private Sub btnDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDownload.Click
        Dim id As String = selectedSession()
        ' selectedSession returns Nothing when no row is selected, so m_session is used only when
        ' a listed row exists. Rows are added only after a connect. Records are fetched only if
        ' setSession succeeds.
        If id IsNot Nothing AndAlso m_session.setSession(id) Then m_session.getSessionRecords(id, m_ds)
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        Dim id As String = selectedSession()
        If id Is Nothing OrElse Not m_session.canClearSession(id) Then Return
        m_session.clearSession(id)
        ' Relists so the erased session drops out of the view.
        listSessions()
    End Sub

    ''' <summary>
    ''' Reads the session list from the plug-in. A slot that the plug-in left empty has no id.
    ''' </summary>
    Private Sub listSessions()
        Dim count As Integer
        ' Cleared before the call, so a Nothing result leaves an empty list.
        lvSessions.Items.Clear()
        Dim sessions() As struct_SessionObj = m_session.listSessions(count)
        If sessions Is Nothing Then Return
        For Each s As struct_SessionObj In sessions
            If s.id Is Nothing Then Continue For
            ' "g" gives the short date and short time in the current culture.
            Dim item As New ListViewItem(New String() {s.num.ToString, s.name, s.date.ToString("g")})
            ' The Tag keeps the plug-in's id, which selectedSession reads back.
            item.Tag = s.id
            lvSessions.Items.Add(item)
        Next
    End Sub

    Private Function selectedSession() As String
        If lvSessions.SelectedItems.Count = 0 Then Return Nothing
        ' MultiSelect is False, so index 0 is the only selected item.
        Return CStr(lvSessions.SelectedItems(0).Tag)
    End Function

End Class
