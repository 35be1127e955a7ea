''' <summary>
''' Jobs 2, 3, 4, 7 and 11 through the program's own controls, against the SQL Server stand-in.
''' A message box would block a test, so a timer closes each one and keeps its text.
''' </summary>
<Collection("Server")>
Public Class JobTestsA
    Implements IDisposable

    Private Const NON_PUBLIC As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
    Private ReadOnly m_siServer As StandIn
    Private ReadOnly m_lstMessages As New List(Of String)
    Private WithEvents m_timMessages As New Windows.Forms.Timer With {.Interval = 100}
    Private m_frmShown As Form

    Public Sub New(siServer As StandIn)
        m_siServer = siServer
    End Sub

#Region " Helpers "
    ''' <summary>Mono's message box is a Form that keeps its text in msgbox_text.</summary>
    Private Sub m_timMessages_Tick(sender As Object, e As EventArgs) Handles m_timMessages.Tick
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim fiText As Reflection.FieldInfo = frmOpen.GetType().GetField("msgbox_text", NON_PUBLIC)
            ' A box stays open until its modal loop ends; one already answered is skipped.
            If fiText IsNot Nothing AndAlso frmOpen.DialogResult = DialogResult.None Then
                m_lstMessages.Add(fiText.GetValue(frmOpen))
                frmOpen.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows the form. The timer starts on this thread, the one whose messages are pumped, and
    ''' background workers report to it through the context Application.Run would install.
    ''' </summary>
    Private Function Shown(Of T As Form)(frmForm As T) As T
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        m_frmShown = frmForm
        m_timMessages.Start()
        frmForm.Show()
        Application.DoEvents()
        Return frmForm
    End Function

    ''' <summary>The main window with one of its eight tabs selected, so that tab's controls have handles.</summary>
    Private Function ShowMain(intTab As Integer) As frmMain
        Dim frm As frmMain = Shown(New frmMain())
        frm.TabControl1.SelectedIndex = intTab
        Application.DoEvents()
        Return frm
    End Function

    Private Shared Function Find(ctlParent As Control, strName As String) As Object
        Return ctlParent.Controls.Find(strName, True)(0)
    End Function

    ''' <summary>Clicks the button and returns the text of the message boxes it showed, "" for none.</summary>
    Private Function Click(butButton As Button) As String
        m_lstMessages.Clear()
        butButton.PerformClick()
        Return String.Join(vbLf, m_lstMessages)
    End Function

    ''' <summary>Raises a protected On... method of a control, as Windows would on user input.</summary>
    Private Shared Sub Raise(ctlControl As Control, strMethod As String, eaArgs As EventArgs)
        ctlControl.GetType().GetMethod(strMethod, NON_PUBLIC).Invoke(ctlControl, {eaArgs})
    End Sub

    Private Function Connect(csPanel As ucConnectionString, strDatabase As String) As String
        csPanel.ConnectionString = m_siServer.ConnectionString(strDatabase)
        Return Click(Find(csPanel, "butConnect"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timMessages.Dispose()
        If m_frmShown IsNot Nothing Then m_frmShown.Dispose()
    End Sub
#End Region

    <Fact>
    Public Sub Job2ConnectionPanelListsServersAndDatabasesAndTestsTheConnection()
        ' Discovery asks the stand-in instead of the broadcast address. Mono reads application
        ' settings only from the entry assembly's .config, which a test host has not, so the
        ' setting is changed in memory.
        Global.SQL_Server_Toolkit.My.MySettings.Default("DiscoveryBroadcastAddress") = "127.0.0.1"
        Dim csPanel As New ucConnectionString
        Shown(New Form()).Controls.Add(csPanel)
        Application.DoEvents()
        Dim cmbServer As ComboBox = Find(csPanel, "cmbServer")
        Dim cmbDatastore As ComboBox = Find(csPanel, "cmbDatastore")
        Dim butTest As Button = Find(csPanel, "butTest")

        Raise(cmbServer, "OnDropDown", EventArgs.Empty)
        StandIn.WaitFor(Function() cmbServer.Items.Count > 0)
        Assert.Equal({"127.0.0.1"}, cmbServer.Items.Cast(Of String)())

        csPanel.ConnectionString = m_siServer.ConnectionString("master")
        Raise(cmbDatastore, "OnDropDown", EventArgs.Empty)
        Assert.Contains("master", cmbDatastore.Items.Cast(Of String)())

        Assert.Equal("Connection successful!", Click(butTest))
        CType(Find(csPanel, "txtPassword"), TextBox).Text = ""
        Assert.Equal("Please enter a password.", Click(butTest))
        CType(Find(csPanel, "txtPassword"), TextBox).Text = "wrong"
        Assert.StartsWith("Login failed for user 'sa'.", Click(butTest))
    End Sub

    <Fact>
    Public Sub Job3ProbeListsEachAnsweringServerOnceWithItsProperties()
        Dim ucDiscovery As ucServerDiscovery = ShowMain(0).UcServerDiscovery1
        ucDiscovery.txtTarget.Text = "127.0.0.1"

        ucDiscovery.butProbe.PerformClick()
        Assert.False(ucDiscovery.butProbe.Enabled)
        StandIn.WaitFor(Function() ucDiscovery.butProbe.Enabled)

        Dim tnServer As TreeNode = Assert.Single(ucDiscovery.tvServers.Nodes.Cast(Of TreeNode)())
        Assert.Equal("127.0.0.1", tnServer.Text)
        Assert.Contains("tcp = " & StandIn.Port, tnServer.Nodes.Cast(Of TreeNode)().Select(Function(tn) tn.Text))
    End Sub

    <Fact>
    Public Sub Job4ExecutorShowsResultGridsAndMessagesAndTheXClosesTheTab()
        Dim ucExecutor As ucSqlExecutor = ShowMain(1).UcSqlExecutor1
        Assert.Equal("", Connect(Find(ucExecutor, "csConnection"), "master"))
        Dim tpQuery As TabPage = Assert.Single(ucExecutor.tcTabs.TabPages.Cast(Of TabPage)())
        Assert.Equal("master - 127.0.0.1," & StandIn.Port, tpQuery.Text)
        Dim ucTab As ucSqlExecutorTab = tpQuery.Controls(0)
        Dim txtQuery As TextBox = Find(ucTab, "txtQuery")
        Dim txtMessages As TextBox = Find(ucTab, "txtMessages")
        Dim tcOutput As TabControl = Find(ucTab, "tcOutput")

        ' The selection, the first two lines, runs alone.
        txtQuery.Text = "SELECT 1 AS n, 0x01AB AS b" & vbCrLf & "PRINT 'hello'" & vbCrLf & "SELECT * FROM nosuchtable"
        txtQuery.Select(0, txtQuery.Text.IndexOf("SELECT *"))
        Click(Find(ucTab, "butExecute"))
        Dim dgResult As DataGridView = tcOutput.TabPages(0).Controls(0)
        Assert.Equal("0x01AB", dgResult.Rows(0).Cells("b").Value)
        Assert.Equal("Error on line 2: hello" & vbCrLf & "Query completed successfully." & vbCrLf, txtMessages.Text)

        ' Without a selection the whole text runs; its error clears the grids and shows in Messages.
        txtQuery.Select(0, 0)
        Click(Find(ucTab, "butExecute"))
        Assert.Equal("Messages", Assert.Single(tcOutput.TabPages.Cast(Of TabPage)()).Text)
        Assert.Contains("SqlException: Invalid object name 'nosuchtable'.", txtMessages.Text)
        Assert.EndsWith("Query completed with errors." & vbCrLf, txtMessages.Text)

        ' The x is drawn at the tab's right edge; a click there closes the tab and its connection.
        Dim rctTab As Drawing.Rectangle = ucExecutor.tcTabs.GetTabRect(0)
        Raise(ucExecutor.tcTabs, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, rctTab.Right - 10, rctTab.Top + 10, 0))
        Assert.Empty(ucExecutor.tcTabs.TabPages)
        Assert.Equal(ConnectionState.Closed, ucTab.Connection.State)
    End Sub

    <Fact>
    Public Sub ConnectWithAWrongPasswordOpensNoTabAndShowsTheLoginError()
        Dim ucExecutor As ucSqlExecutor = ShowMain(1).UcSqlExecutor1
        Dim csPanel As ucConnectionString = Find(ucExecutor, "csConnection")
        csPanel.ConnectionString = New SqlConnectionStringBuilder(m_siServer.ConnectionString("master")) With {.Password = "wrong"}.ConnectionString

        Assert.StartsWith("SqlException: Login failed for user 'sa'.", Click(Find(csPanel, "butConnect")))
        Assert.Empty(ucExecutor.tcTabs.TabPages)
    End Sub

    <Fact>
    Public Sub Job7LatencyChartsEachIntervalAndLogsItToTheCsvFailedOnceTheQueryFails()
        m_siServer.Run("master", "CREATE DATABASE [Job7]")
        m_siServer.Run("Job7", "CREATE TABLE [Probe] ([Id] [INT] NULL)")
        Dim strCsv As String = Path.Combine(Path.GetDirectoryName(GetType(ucLatency).Assembly.Location), "latency.csv")
        File.Delete(strCsv)
        Dim ucLat As ucLatency = ShowMain(4).UcLatency1
        ucLat.txtSql.Text = "SELECT * FROM [Probe]"

        Assert.Equal("", Connect(ucLat.csConnection, "Job7"))
        Assert.False(ucLat.csConnection.Enabled)
        StandIn.WaitFor(Function() ucLat.cLatency.Series(0).Points.Count >= 2)
        ' Each point holds maximum, minimum, average, average.
        Dim adblY As Double() = ucLat.cLatency.Series(0).Points(0).YValues
        Assert.InRange(adblY(2), adblY(1), adblY(0))
        Assert.All(File.ReadAllLines(strCsv), Sub(strLine) Assert.EndsWith(",OK", strLine))

        m_siServer.Run("Job7", "DROP TABLE [Probe]")
        StandIn.WaitFor(Function() File.ReadAllLines(strCsv).Last().EndsWith(",FAILED"))
        ' Disposing the tab stops its timing thread, which spares the stand-in.
        ucLat.Dispose()
    End Sub

    <Fact>
    Public Sub Job11StatusBarFollowsTheRunningBackup()
        m_siServer.Run("master", "CREATE DATABASE [Job11]")
        Dim frm As frmMain = ShowMain(3)
        Dim ucRemote As ucRemoteBackupRestore = frm.UcRemoteBackupRestore1
        ' frmMain's own handler runs first, so this one sees the bar as the event left it.
        Dim lstBar As New List(Of String)
        AddHandler ucRemote.StatusUpdated, Sub(sender, e) lstBar.Add(frm.tsslStatus.Text & " " & frm.tspbProgress.Value & "/" & frm.tspbProgress.Maximum & " " & frm.tspbProgress.Visible)
        Assert.Equal("", Connect(ucRemote.csConnection, "Job11"))
        ucRemote.lbDrives.SelectedIndex = 0
        ucRemote.txtFile.Text = "Job11.bak"

        ucRemote.butBackup.PerformClick()
        StandIn.WaitFor(Function() ucRemote.butBackup.Enabled)
        Assert.Matches("^Backing up database\.\.\. [1-9][0-9]*/100 True$", lstBar.First())
        Assert.Contains("Backing up database... 100/100 True", lstBar)
        Assert.Equal("Ready 0/0 False", lstBar.Last())
        Assert.Equal("Backup complete. Do you want to copy the file locally?", m_lstMessages.Single())
    End Sub
End Class
