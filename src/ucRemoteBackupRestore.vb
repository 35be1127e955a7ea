Imports System.ComponentModel

''' <summary>
''' User control that can be used to backup or restore a database.
''' </summary>
<DefaultEvent("StatusUpdated")>
Public Class ucRemoteBackupRestore
    ''' <summary>
    ''' Creates the control and sets up the background worker.
    ''' </summary>
    Public Sub New()
        ' Setup Background Worker
        m_bwWorker = New BackgroundWorker()
        m_bwWorker.WorkerReportsProgress = True

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Parameters for a backup or restore task.
    ''' </summary>
    Private Class TaskParams
        ''' <summary>
        ''' 0 is backup and 1 is restore, the same values stored in m_intCurrentMode.
        ''' </summary>
        Public Property Mode As Integer
        Public Property File As String
        Public Property Database As String
        Public Property BackupName As String
        Public Property Backup As SqlBackup

        ''' <summary>
        ''' Hide constructor and force usage of factory methods.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Generate parameters for performing a backup.
        ''' </summary>
        Public Shared Function CreateBackup(strFile As String, strDatabase As String, strBackupName As String, sbBackup As SqlBackup) As Object
            ' Mode 0 means backup. It is returned as Object to match RunWorkerAsync, and DoWork
            ' casts it back, so the argument must be a TaskParams.
            Return New TaskParams With {.Mode = 0, .File = strFile, .Database = strDatabase, .BackupName = strBackupName, .Backup = sbBackup}
        End Function

        ''' <summary>
        ''' Generate parameters for performing a restore.
        ''' </summary>
        Public Shared Function CreateRestore(strFile As String, strDatabase As String, sbBackup As SqlBackup) As Object
            ' Mode 1 means restore. There is no BackupName for a restore.
            Return New TaskParams With {.Mode = 1, .File = strFile, .Database = strDatabase, .Backup = sbBackup}
        End Function
    End Class

    ''' <summary>
    ''' Holds the event arguments for the StatusUpdated event
    ''' </summary>
    Public Class StatusUpdatedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' A string containing the new status.
        ''' </summary>
        Public Text As String

        ''' <summary>
        ''' A boolean to determine if a process is running.
        ''' </summary>
        Public Running As Boolean

        ''' <summary>
        ''' An integer containing the current progress of the running task.
        ''' </summary>
        Public Current As Integer

        ''' <summary>
        ''' An integer containing the maximum progress of the running task.
        ''' </summary>
        Public Max As Integer

        ''' <summary>
        ''' Creates a new instance of the StatusUpdatedEventArgs class, to pass to StatusUpdated event handlers.
        ''' </summary>
        ''' <param name="strText">A string containing the new status.</param>
        ''' <param name="blnRunning">A boolean to determine if a process is running.</param>
        ''' <param name="intCurrent">An integer containing the current progress of the running task.</param>
        ''' <param name="intMax">An integer containing the maximum progress of the running task.</param>
        Public Sub New(strText As String, blnRunning As Boolean, intCurrent As Integer, intMax As Integer)
            Me.Text = strText
            Me.Running = blnRunning
            Me.Current = intCurrent
            Me.Max = intMax
        End Sub
    End Class

    ''' <summary>
    ''' Raised when the status of the running task changes.
    ''' </summary>
    Public Event StatusUpdated(sender As Object, e As StatusUpdatedEventArgs)

    ''' <summary>
    ''' Member to store the SqlBackup object
    ''' </summary>
    Private WithEvents m_sbBackup As SqlBackup

    ''' <summary>
    ''' Member to run the backup
    ''' </summary>
    Private WithEvents m_bwWorker As BackgroundWorker

    ''' <summary>
    ''' Process the connection string and populate the drives.
    ''' </summary>
    Private Sub csConnection_ConnectClicked(sender As Object, e As EventArgs) Handles csConnection.ConnectClicked
        ' If connecting or listing drives fails, the connection input stays enabled so the user
        ' can correct it and retry.
        Try
            ' Get SQL Backup object, releasing the one a failed try left
            If m_sbBackup IsNot Nothing Then m_sbBackup.Dispose()
            m_sbBackup = New SqlBackup(csConnection.ConnectionStringMaster)

            ' Populate the drives
            PopulateDrives()

            ' Disable the connection string input and enable the backup/restore controls.
            csConnection.Enabled = False
            ' The file browser starts disabled in the designer and is enabled only after a
            ' successful connection.
            scFiles.Enabled = True
        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Closes the connection when the control is destroyed.
    ''' </summary>
    Protected Overrides Sub OnHandleDestroyed(e As System.EventArgs)
        ' Setting the WithEvents field to Nothing also unhooks BackupProgress. It makes
        ' PopulateDrives and PopulateDirectory skip their work afterwards.
        If Not m_sbBackup Is Nothing Then
            m_sbBackup.Dispose()
            m_sbBackup = Nothing
        End If
        MyBase.OnHandleDestroyed(e)
    End Sub

    ''' <summary>
    ''' Member to store the selected drive
    ''' </summary>
    Private m_strDrive As String

    ''' <summary>
    ''' Member to store the subdirectory path.
    ''' </summary>
    Private m_lstPath As New List(Of String)

    ''' <summary>
    ''' Populate the directory when a drive is selected.
    ''' </summary>
    Private Sub lbDrives_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lbDrives.SelectedIndexChanged
        ' SelectedIndex is -1 when the selection is cleared, for example after the drive list is
        ' repopulated.
        If lbDrives.SelectedIndex >= 0 Then
            m_strDrive = CStr(lbDrives.SelectedItem)
            ' Selecting a drive always starts browsing at its root.
            m_lstPath.Clear()
            PopulateDirectory()
        Else
            m_lstPath.Clear()
            lvFiles.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Populate the file name textbox when a file is selected.
    ''' </summary>
    Private Sub lvFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvFiles.SelectedIndexChanged
        ' Only entries with ImageIndex 1 (files) fill the file name. Folders and ".." use 0 and
        ' leave the text unchanged.
        If lvFiles.SelectedItems.Count > 0 AndAlso lvFiles.SelectedItems(0).ImageIndex = 1 Then
            txtFile.Text = lvFiles.SelectedItems(0).Text
        End If
    End Sub

    ''' <summary>
    ''' Go to parent or child directory when the list is double-clicked.
    ''' </summary>
    Private Sub lvFiles_DoubleClick(sender As Object, e As EventArgs) Handles lvFiles.DoubleClick
        If lvFiles.SelectedItems.Count > 0 Then
            With lvFiles.SelectedItems(0)
                ' ".." must be checked before folders because the parent entry also uses
                ' ImageIndex 0.
                If .Text = ".." Then
                    ' Parent directory
                    If m_lstPath.Count > 0 Then
                        ' At the drive root there is no ".." entry, and the count check keeps the
                        ' path from going below the root.
                        m_lstPath.RemoveAt(m_lstPath.Count - 1)
                        PopulateDirectory()
                    End If
                ElseIf .ImageIndex = 0 Then
                    ' Folder
                    m_lstPath.Add(.Text)
                    PopulateDirectory()
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Disable backup/restore buttons if no file is selected.
    ''' </summary>
    Private Sub txtFile_TextChanged(sender As Object, e As EventArgs) Handles txtFile.TextChanged
        ' A non-empty file name enables both buttons. An empty one disables them.
        butBackup.Enabled = txtFile.Text.Length > 0
        butRestore.Enabled = txtFile.Text.Length > 0
    End Sub

    ''' <summary>
    ''' Process backup progress through event subscription.
    ''' </summary>
    Private Sub m_sbBackup_BackupProgress(sender As Object, e As SqlBackup.BackupProgressEventArgs) Handles m_sbBackup.BackupProgress
        Dim intPercent As Integer

        ' Only show progress when a percentage is reported
        If e.Message.EndsWith(" percent processed.") Then
            ' The suffix " percent processed." is 19 characters, so for "10 percent processed."
            ' the substring is the first 21 - 19 = 2 characters, "10". A failed parse leaves
            ' intPercent at 0.
            Integer.TryParse(e.Message.Substring(0, e.Message.Length - 19), intPercent)
        End If

        ' Messages without the suffix, unparsable numbers and 0 percent all leave intPercent at 0,
        ' so none of them raises StatusUpdated.
        If intPercent > 0 Then
            ' When progress arrives off the UI thread, StatusUpdated is marshalled to the UI
            ' thread so handlers can update controls.
            If InvokeRequired Then
                ' Background thread, get foreground to run event
                BeginInvoke(New SimpleCallback(Sub()
                                                   ' m_intCurrentMode is read when the callback runs.
                                                   ' It cannot change mid-task because the buttons that
                                                   ' set it stay disabled until the worker completes.
                                                   If m_intCurrentMode = 0 Then
                                                       RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs("Backing up database...", True, intPercent, 100))
                                                   Else
                                                       RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs("Restoring database...", True, intPercent, 100))
                                                   End If
                                               End Sub))
            Else
                ' Running on foreground, run event
                If m_intCurrentMode = 0 Then
                    RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs("Backing up database...", True, intPercent, 100))
                Else
                    RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs("Restoring database...", True, intPercent, 100))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Create and run a backup task.
    ''' </summary>
    Private Sub butBackup_Click(sender As System.Object, e As System.EventArgs) Handles butBackup.Click
        ' Disable backup/restore button
        butBackup.Enabled = False
        ' Everything stays disabled until RunWorkerCompleted, because calling RunWorkerAsync while
        ' the worker is busy throws InvalidOperationException.
        butRestore.Enabled = False
        scFiles.Enabled = False

        ' Set backup mode
        m_intCurrentMode = 0

        ' Run backup
        m_bwWorker.RunWorkerAsync(TaskParams.CreateBackup(GetFullPath(), csConnection.Database, csConnection.Database & "_full", m_sbBackup))
    End Sub

    ''' <summary>
    ''' Create and run a restore task.
    ''' </summary>
    Private Sub butRestore_Click(sender As System.Object, e As System.EventArgs) Handles butRestore.Click
        ' Disable backup/restore button
        butBackup.Enabled = False
        ' Same as backup: block a second task and any browsing until the worker completes.
        butRestore.Enabled = False
        scFiles.Enabled = False

        ' Set restore mode
        m_intCurrentMode = 1

        ' Run restore
        m_bwWorker.RunWorkerAsync(TaskParams.CreateRestore(GetFullPath(), csConnection.Database, m_sbBackup))
    End Sub

    ''' <summary>
    ''' Run backup or restore task on background thread.
    ''' </summary>
    Private Sub m_bwWorker_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bwWorker.DoWork
        ' Get parameters and run the task
        Dim params As TaskParams = CType(e.Argument, TaskParams)
        ' Any mode other than 0 is treated as a restore.
        If params.Mode = 0 Then
            params.Backup.DoBackup(params.Database, params.File, params.BackupName)
        Else
            params.Backup.RestoreBackup(params.Database, params.File)
        End If
        ' Passing params back lets the completion handler know the mode and server file without
        ' relying on shared fields.
        e.Result = params
    End Sub

    ''' <summary>
    ''' Process the results of the backup or restore task.
    ''' </summary>
    Private Sub m_bwWorker_RunWorkerCompleted(sender As System.Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bwWorker.RunWorkerCompleted
        ' Get parameters and re-enable buttons
        Dim params As TaskParams = If(e.Error Is Nothing, TryCast(e.Result, TaskParams), Nothing)
        ' The buttons and browser are re-enabled whether the task succeeded or failed.
        butBackup.Enabled = True
        butRestore.Enabled = True
        scFiles.Enabled = True

        ' On failure the status is reset with Running False and zero progress, and the error is
        ' also shown in a message box.
        If e.Error IsNot Nothing Then
            ' Error
            RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs(e.Error.Message, False, 0, 0))
            MsgBox("Error: " & e.Error.Message, MsgBoxStyle.Critical, "Error")
        ElseIf params IsNot Nothing Then
            ' Complete
            RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs("Ready", False, 0, 0))
            If params.Mode = 0 Then
                If MessageBox.Show(Me, "Backup complete. Do you want to copy the file locally?", "Operation Complete", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    Using svFile As New SaveFileDialog
                        svFile.Filter = "Backup Files|*.bak|All Files (*.*)|*.*"
                        If svFile.ShowDialog(Me) = DialogResult.OK Then
                            ' The source is the same server path that was just backed up. The copy
                            ' runs here on the UI thread after the worker has finished.
                            params.Backup.CopyRemoteFile(params.File, svFile.FileName)
                            MessageBox.Show(Me, "File saved locally.", "Operation Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End Using
                End If
            Else
                MessageBox.Show(Me, "Restore complete.", "Operation Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Get the full path on the server.
    ''' </summary>
    Private Function GetFullPath() As String
        ' Build full file path
        Dim strFile As String = m_strDrive
        ' For example, drive "C:\", path {"Backups", "Sales"} and file "db.bak" give
        ' "C:\Backups\Sales\db.bak". If txtFile holds a rooted path, Path.Combine returns it alone
        ' and the browsed folder is dropped.
        For Each strDir As String In m_lstPath
            strFile = IO.Path.Combine(strFile, strDir)
        Next
        ' An empty name would leave just the folder path, but both buttons are disabled while the
        ' name is empty.
        If txtFile.Text.Length > 0 Then
            strFile = IO.Path.Combine(strFile, txtFile.Text)
        End If

        Return strFile
    End Function

    ''' <summary>
    ''' Populates the drives on the left side.
    ''' </summary>
    Private Sub PopulateDrives()
        If Not m_sbBackup Is Nothing Then
            ' Populate drive list
            lbDrives.Items.Clear()
            ' Only drive names are kept, and they become the root for every path built later.
            For Each dInfo As SqlBackup.SqlDrive In m_sbBackup.GetDrives()
                lbDrives.Items.Add(dInfo.Name)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Populates the files on the right side.
    ''' </summary>
    Private Sub PopulateDirectory()
        If Not m_sbBackup Is Nothing Then
            ' Clear the file list
            lvFiles.Items.Clear()

            ' Build full folder path for search
            Dim strFolder As String = m_strDrive
            For Each strDir As String In m_lstPath
                strFolder = IO.Path.Combine(strFolder, strDir)
            Next


            ' Add parent if in subfolder
            If m_lstPath.Count > 0 Then
                ' ".." is listed only below the drive root.
                Dim lviParent As New ListViewItem("..")
                lviParent.ImageIndex = 0
                lvFiles.Items.Add(lviParent)
            End If


            ' Add folders and files
            Dim lviItem As ListViewItem
            For Each sdeEntry As SqlBackup.SqlDirectoryEntry In m_sbBackup.GetDirectory(strFolder)
                lviItem = New ListViewItem(sdeEntry.Name)
                ' Index 1 is the document icon and index 0 the folder icon, matching the ilImages
                ' key order. Other code tests these same numbers to tell files from folders.
                lviItem.ImageIndex = If(sdeEntry.IsFile, 1, 0)
                lvFiles.Items.Add(lviItem)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stores the mode for pending task.
    ''' </summary>
    Private m_intCurrentMode As Integer

End Class
