''' <summary>
''' Jobs 5, 6, 8, 9 and 10 through the tabs of the main window, their handlers and workers, against
''' the SQL Server stand-in, and the error paths they rest on. A timer answers each dialog the tabs
''' open as a user would: a message box with Yes, a file dialog with m_strFile, the log and SQL
''' windows by reading and closing them.
''' </summary>
<Collection("Server")>
Public Class JobTestsB
    Implements IDisposable

    Private Const NON_PUBLIC As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
    ''' <summary>The server as a user gives it to the Procedure Decrypter, whose panel puts admin: before it; Mono's client then opens TCP 1434, the stand-in's admin port.</summary>
    Private Const ADMIN_SERVER As String = "127.0.0.1"
    Private ReadOnly m_siServer As StandIn
    Private ReadOnly m_strLocal As String
    Private WithEvents m_timDialogs As New Windows.Forms.Timer With {.Interval = 100}
    Private m_frmMain As frmMain
    ''' <summary>The path the next file dialog is given.</summary>
    Private m_strFile As String
    ''' <summary>The text of each message box answered.</summary>
    Private ReadOnly m_lstMessages As New List(Of String)
    ''' <summary>The lines of the last log or SQL window closed.</summary>
    Private m_astrShown As String()

    Public Sub New(siServer As StandIn)
        m_siServer = siServer
        m_strLocal = Path.Combine(siServer.Folder, "local")
        Directory.CreateDirectory(m_strLocal)
    End Sub

#Region " Helpers "
    Private Sub m_timDialogs_Tick(sender As Object, e As EventArgs) Handles m_timDialogs.Tick
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form)().Where(Function(frm) frm.Modal AndAlso Not frm.IsDisposed).ToList()
            Dim lstControls As List(Of Control) = AllControls(frmOpen)
            Dim fiText As Reflection.FieldInfo = frmOpen.GetType().GetField("msgbox_text", NON_PUBLIC)
            If fiText IsNot Nothing Then
                m_lstMessages.Add(fiText.GetValue(frmOpen))
            ElseIf frmOpen.GetType().Name = "DialogForm" Then
                ' Mono's file dialog: the file name box is its one editable combo box.
                lstControls.OfType(Of ComboBox)().Single(Function(cmb) cmb.DropDownStyle = ComboBoxStyle.DropDown).Text = m_strFile
                frmOpen.AcceptButton.PerformClick()
                Continue For
            Else
                m_astrShown = lstControls.OfType(Of TextBox)().Single(Function(txt) txt.ReadOnly).Lines
            End If
            frmOpen.DialogResult = DialogResult.Yes
        Next
    End Sub

    Private Shared Function AllControls(ctlParent As Control) As List(Of Control)
        Dim lstControls As New List(Of Control)
        For Each ctlChild As Control In ctlParent.Controls
            lstControls.Add(ctlChild)
            lstControls.AddRange(AllControls(ctlChild))
        Next
        Return lstControls
    End Function

    ''' <summary>The main window with one of its tabs selected, so that tab's controls have handles.</summary>
    Private Function ShowMain(intTab As Integer) As frmMain
        m_frmMain = New frmMain()
        m_timDialogs.Start()
        m_frmMain.Show()
        m_frmMain.TabControl1.SelectedIndex = intTab
        Application.DoEvents()
        Return m_frmMain
    End Function

    ''' <summary>Clicks the panel's Connect and returns the text of the message boxes it showed, "" for none.</summary>
    Private Function Connect(csPanel As ucConnectionString, strConnectionString As String) As String
        csPanel.ConnectionString = strConnectionString
        CType(csPanel.Controls.Find("butConnect", True)(0), Button).PerformClick()
        Dim strMessages As String = String.Join(vbLf, m_lstMessages)
        m_lstMessages.Clear()
        Return strMessages
    End Function

    ''' <summary>Clicks the button and pumps messages until the tab's worker has finished and turned it back on.</summary>
    Private Shared Sub RunTask(butTask As Button)
        butTask.PerformClick()
        StandIn.WaitFor(Function() butTask.Enabled)
    End Sub

    Private Sub CreateDatabase(strDatabase As String, ParamArray astrBatches As String())
        m_siServer.Run("master", "CREATE DATABASE [" & strDatabase & "]")
        For Each strBatch As String In astrBatches
            m_siServer.Run(strDatabase, strBatch)
        Next
    End Sub

    ''' <summary>Each table as the schema classes read it: its name, key columns and column definitions.</summary>
    Private Function Describe(strDatabase As String) As String()
        Using scConnection As New SqlConnection(m_siServer.ConnectionString(strDatabase))
            scConnection.Open()
            Return Schema.GetDatabaseSchema(scConnection, Nothing).Tables.Select(Function(tbl) tbl.TableName & " (" & String.Join(", ", tbl.PrimaryKeys) & "): " &
                String.Join(", ", tbl.Columns.Select(Function(col) col.FieldName & " " & col.ToString()))).ToArray()
        End Using
    End Function

    ''' <summary>Each row's values joined by |, binary as hex, a DateTimeOffset with its offset.</summary>
    Private Function Rows(strDatabase As String, strSql As String) As String()
        Dim dtRows As New DataTable
        Using sdaRows As New SqlDataAdapter(strSql, m_siServer.ConnectionString(strDatabase))
            sdaRows.Fill(dtRows)
        End Using
        Return dtRows.Rows.Cast(Of DataRow)().Select(Function(dr) String.Join("|", dr.ItemArray.Select(Function(o) If(TypeOf o Is Byte(), BitConverter.ToString(o), If(TypeOf o Is DateTimeOffset, CType(o, DateTimeOffset).ToString("o"), Convert.ToString(o)))))).ToArray()
    End Function

    ''' <summary>A procedure's stored, encrypted definition, which only the admin connection reads.</summary>
    Private Function ReadEncrypted(strDatabase As String, intObjectId As Integer) As Byte()
        SqlConnection.ClearAllPools()
        Using scConnection As New SqlConnection(New SqlConnectionStringBuilder(m_siServer.ConnectionString(strDatabase)) With {.DataSource = "admin:" & ADMIN_SERVER, .Pooling = False}.ConnectionString),
              scCommand As New SqlCommand("SELECT imageval FROM sys.sysobjvalues WHERE objid = @id AND valclass = 1 AND subobjid = 1", scConnection)
            scCommand.Parameters.AddWithValue("@id", intObjectId)
            scConnection.Open()
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timDialogs.Dispose()
        If m_frmMain IsNot Nothing Then m_frmMain.Dispose()
        SqlConnection.ClearAllPools()
    End Sub
#End Region

    <Fact>
    Public Sub Job5ExportToFileThenImportIntoAnotherDatabaseRebuildsItWhole()
        CreateDatabase("Job5", "CREATE TABLE [Items] ([Id] [INT] NOT NULL IDENTITY(1,1), [Name] [NVARCHAR](50) NOT NULL DEFAULT (N'none'), [Price] [DECIMAL](10,2) NULL, [Data] [VARBINARY](MAX) NULL, [Weight] [FLOAT] NULL, [Code] [NCHAR](3) NULL, [Stamp] [DATETIMEOFFSET](7) NULL, [Doc] [XML] NULL, PRIMARY KEY CLUSTERED ([Id] ASC))",
                       "INSERT INTO [Items] ([Name], [Price], [Data], [Weight], [Code], [Stamp], [Doc]) VALUES (N'first', 1.50, 0x0102, 0.1, N'abc', '2026-03-04 05:06:07 +02:00', N'<a b=""1""/>')", "INSERT INTO [Items] ([Price]) VALUES (2)",
                       "INSERT INTO [Items] ([Price]) VALUES (3)", "DELETE FROM [Items] WHERE [Id] = 2")
        ' Dropped first, the import target loses what it held.
        CreateDatabase("Job5Copy", "CREATE TABLE [Stale] ([Id] [INT] NULL)")
        Dim ucTab As ucLocalBackupRestore = ShowMain(2).UcLocalBackupRestore1

        ucTab.csConnection.ConnectionString = m_siServer.ConnectionString("Job5")
        m_strFile = Path.Combine(m_strLocal, "Job5.dat")
        RunTask(ucTab.butSave)
        ucTab.csConnection.ConnectionString = m_siServer.ConnectionString("Job5Copy")
        ucTab.cbDrop.Checked = True
        RunTask(ucTab.butLoad)

        Assert.Equal({"Operation complete", "Operation complete"}, m_lstMessages)
        Assert.Equal({"Items (Id): Id int NOT NULL IDENTITY, Name nvarchar(50) NOT NULL DEFAULT (N'none'), Price decimal(10,2) NULL, Data varbinary(MAX) NULL, Weight float NULL, Code nchar(3) NULL, Stamp datetimeoffset(7) NULL, Doc xml NULL"}, Describe("Job5Copy"))
        ' The xml reads back as the server serialises it, from the saved database as from the copy.
        Assert.Equal({"1|first|1.50|01-02|0.1|abc|2026-03-04T05:06:07.0000000+02:00|<a b=""1"" />", "3|none|3.00|||||"}, Rows("Job5Copy", "SELECT * FROM [Items] ORDER BY [Id]"))
    End Sub

    <Fact>
    Public Sub Job6BackupCopiedLocallyThenRestoredUndoesTheChange()
        CreateDatabase("Job6", "CREATE TABLE [Notes] ([Id] [INT] NOT NULL, [Text] [NVARCHAR](50) NULL)", "INSERT INTO [Notes] ([Id], [Text]) VALUES (1, N'kept')")
        Dim strServerFolder As String = Path.Combine(m_siServer.Folder, "drive", "Backups")
        Directory.CreateDirectory(strServerFolder)
        Dim ucTab As ucRemoteBackupRestore = ShowMain(3).UcRemoteBackupRestore1
        Dim lstProgress As New List(Of Integer)
        AddHandler ucTab.StatusUpdated, Sub(sender, e) If e.Running Then lstProgress.Add(e.Current)

        Assert.Equal("", Connect(ucTab.csConnection, m_siServer.ConnectionString("Job6")))
        Assert.Equal({"C:\"}, ucTab.lbDrives.Items.Cast(Of String)())
        ucTab.lbDrives.SelectedIndex = 0
        ucTab.lvFiles.Items.Cast(Of ListViewItem)().Single(Function(lvi) lvi.Text = "Backups").Selected = True
        ucTab.lvFiles.GetType().GetMethod("OnDoubleClick", NON_PUBLIC).Invoke(ucTab.lvFiles, {EventArgs.Empty})
        Assert.Equal({".."}, ucTab.lvFiles.Items.Cast(Of ListViewItem)().Select(Function(lvi) lvi.Text))
        ucTab.txtFile.Text = "Job6.bak"
        m_strFile = Path.Combine(m_strLocal, "Job6.bak")
        RunTask(ucTab.butBackup)
        Assert.Contains(100, lstProgress)
        Assert.Equal(File.ReadAllBytes(Path.Combine(strServerFolder, "Job6.bak")), File.ReadAllBytes(m_strFile))

        m_siServer.Run("Job6", "UPDATE [Notes] SET [Text] = N'changed'")
        m_siServer.Run("Job6", "INSERT INTO [Notes] ([Id], [Text]) VALUES (2, N'added')")
        SqlConnection.ClearAllPools()
        RunTask(ucTab.butRestore)

        Assert.Equal({"Backup complete. Do you want to copy the file locally?", "File saved locally.", "Restore complete."}, m_lstMessages)
        Assert.Equal({"1|kept"}, Rows("Job6", "SELECT [Id], [Text] FROM [Notes]"))
    End Sub

    <Fact>
    Public Sub RestoreOfABackupSetTheFileLacksShowsTheErrorAndLeavesTheDatabase()
        CreateDatabase("Job6Missing", "CREATE TABLE [Notes] ([Id] [INT] NULL)", "INSERT INTO [Notes] ([Id]) VALUES (1)")
        File.WriteAllBytes(Path.Combine(m_siServer.Folder, "drive", "Empty.bak"), {})
        Dim ucTab As ucRemoteBackupRestore = ShowMain(3).UcRemoteBackupRestore1

        Assert.Equal("", Connect(ucTab.csConnection, m_siServer.ConnectionString("Job6Missing")))
        ucTab.lbDrives.SelectedIndex = 0
        ucTab.txtFile.Text = "Empty.bak"
        SqlConnection.ClearAllPools()
        RunTask(ucTab.butRestore)

        Assert.StartsWith("Error: Cannot find file ID 1 on device ", Assert.Single(m_lstMessages))
        Assert.Equal({"1"}, Rows("Job6Missing", "SELECT [Id] FROM [Notes]"))
    End Sub

    <Fact>
    Public Sub Job8SchemaFileAppliedToAnotherDatabaseAddsWhatItLacksAndListsIt()
        CreateDatabase("Job8", "CREATE TABLE [Orders] ([Id] [BIGINT] NOT NULL IDENTITY(1,1), [Note] [NVARCHAR](100) NULL DEFAULT (N'-'), [Qty] [INT] NOT NULL DEFAULT ((1)), PRIMARY KEY CLUSTERED ([Id] ASC))",
                       "CREATE TABLE [Customers] ([Id] [INT] NOT NULL, [Name] [NVARCHAR](50) NULL, PRIMARY KEY CLUSTERED ([Id] ASC))")
        CreateDatabase("Job8Old", "CREATE TABLE [Orders] ([Id] [INT] NOT NULL IDENTITY(1,1), [Note] [NVARCHAR](100) NULL)", "INSERT INTO [Orders] ([Note]) VALUES (N'old')")
        Dim ucTab As ucSchemaUpdate = ShowMain(5).UcSchemaUpdate1

        ucTab.csConnection.ConnectionString = m_siServer.ConnectionString("Job8")
        m_strFile = Path.Combine(m_strLocal, "Job8.xml")
        RunTask(ucTab.butGenerate)
        ucTab.csConnection.ConnectionString = m_siServer.ConnectionString("Job8Old")
        RunTask(ucTab.butApply)

        Assert.Equal({"Operation complete"}, m_lstMessages)
        Assert.Equal({"Changed column Orders.Id from int NOT NULL IDENTITY to bigint NOT NULL IDENTITY", "Changed default of Orders.Note to (N'-')", "Added column Orders.Qty", "Changed primary key of Orders to (Id)", "Created table Customers"}, m_astrShown)
        Assert.Equal(Describe("Job8"), Describe("Job8Old"))
    End Sub

    <Fact>
    Public Sub SchemaUpdateRollsBackEveryScriptWhenOneFails()
        CreateDatabase("Job8Fail", "CREATE TABLE [Codes] ([Code] [INT] NOT NULL)", "INSERT INTO [Codes] ([Code]) VALUES (1)", "INSERT INTO [Codes] ([Code]) VALUES (1)")
        ' The new table comes first; the key over the repeated code then fails.
        Dim dWanted As New Database
        dWanted.Tables.Add(New Table With {.TableName = "Fresh", .Columns = {New Column With {.FieldName = "Id", .FieldType = "int"}}.ToList()})
        dWanted.Tables.Add(New Table With {.TableName = "Codes", .Columns = {New Column With {.FieldName = "Code", .FieldType = "int"}}.ToList(), .PrimaryKeys = {"Code"}.ToList()})
        m_strFile = Path.Combine(m_strLocal, "Job8Fail.xml")
        Schema.SaveSchemaToFile(dWanted, m_strFile)
        Dim ucTab As ucSchemaUpdate = ShowMain(5).UcSchemaUpdate1

        ucTab.csConnection.ConnectionString = m_siServer.ConnectionString("Job8Fail")
        RunTask(ucTab.butApply)

        Assert.Contains("duplicate key", Assert.Single(m_lstMessages))
        Assert.Equal({"Codes (): Code int NOT NULL"}, Describe("Job8Fail"))
    End Sub

    <Fact>
    Public Sub Job9DecrypterShowsTheOriginalTextAndLeavesTheProcedureAsItWas()
        Const PROCEDURE As String = "CREATE PROCEDURE [dbo].[GetAnswer] WITH ENCRYPTION AS SELECT 42 AS [Answer]"
        CreateDatabase("Job9", PROCEDURE)
        Dim ucTab As ucDecrypter = ShowMain(6).UcDecrypter1

        Assert.Equal("", Connect(ucTab.csConnection, New SqlConnectionStringBuilder(m_siServer.ConnectionString("Job9")) With {.DataSource = ADMIN_SERVER}.ConnectionString))
        Dim prcListed As ucDecrypter.Procedure = Assert.Single(ucTab.lstProcedures.Items.Cast(Of ucDecrypter.Procedure)())
        Assert.Equal("dbo.GetAnswer", prcListed.ToString())
        Dim bytBefore As Byte() = ReadEncrypted("Job9", prcListed.ObjectId)
        RunTask(ucTab.butDecrypt)
        ucTab.lstProcedures.SelectedIndex = 0

        Assert.Empty(m_lstMessages)
        Assert.Equal(PROCEDURE, ucTab.txtText.Text)
        Assert.Equal(bytBefore, ReadEncrypted("Job9", prcListed.ObjectId))
    End Sub

    <Fact>
    Public Sub Job10CompareListsEachDifferenceAndGenerateShowsTheSqlForDest()
        CreateDatabase("Job10Source", "CREATE TABLE [Shared] ([Id] [INT] NOT NULL, [Name] [NVARCHAR](50) NULL, [Extra] [INT] NULL)", "CREATE TABLE [OnlySource] ([Id] [INT] NULL)")
        CreateDatabase("Job10Dest", "CREATE TABLE [Shared] ([Id] [INT] NOT NULL, [Name] [NVARCHAR](20) NULL, [Old] [INT] NULL)", "CREATE TABLE [OnlyDest] ([Id] [INT] NULL)")
        Dim ucTab As ucSchemaCompare = ShowMain(7).UcSchemaCompare1

        ' Generate stays off until a comparison has succeeded.
        ucTab.csSource.ConnectionString = m_siServer.ConnectionString("Job10Source")
        ucTab.csDest.ConnectionString = m_siServer.ConnectionString("Job10Missing")
        RunTask(ucTab.butCompare)
        Assert.StartsWith("Error: Cannot open database ""Job10Missing""", m_lstMessages.Single())
        Assert.False(ucTab.butGenerate.Enabled)
        m_lstMessages.Clear()
        ucTab.csDest.ConnectionString = m_siServer.ConnectionString("Job10Dest")
        RunTask(ucTab.butCompare)
        ucTab.butGenerate.PerformClick()

        Assert.Equal({"Operation complete"}, m_lstMessages)
        Assert.Equal({"OnlySource|Only in source||", "OnlyDest|Only in dest||", "Shared.Extra|Only in source|int NULL|", "Shared.Old|Only in dest||int NULL", "Shared.Name|Changed|nvarchar(50) NULL|nvarchar(20) NULL"},
                     ucTab.lvDifferences.Items.Cast(Of ListViewItem)().Select(Function(lvi) String.Join("|", lvi.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(lvs) lvs.Text))))
        Assert.Equal({"ALTER TABLE [Shared] ALTER COLUMN [Name] [NVARCHAR](50) NULL", "ALTER TABLE [Shared] ADD [Extra] [INT] NULL", "CREATE TABLE [OnlySource] ([Id] [INT] NULL)"}, m_astrShown)
    End Sub
End Class
