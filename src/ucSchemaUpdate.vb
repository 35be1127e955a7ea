' Provides a user control that either saves a SQL Server database's schema to an XML file or
' applies a saved schema file to a live database, running the work on a BackgroundWorker. Each
' button passes a mode (0 to save, 1 to apply), the connection string and the chosen file path in
' a WorkerParams. DoWork reports each step as a WorkerStatus, which ProgressChanged turns into
' StatusUpdated events through SetStatus. RunWorkerCompleted reports success or the error, shows
' the log list when apply returns one, and re-enables the buttons.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Valtatia.DatabaseUpgrade

''' <summary>
''' Makes StatusUpdated the event the designer wires up when the control is double-clicked.
''' </summary>
<DefaultEvent("StatusUpdated")> _
Public Class ucSchemaUpdate
    Public Event StatusUpdated(sender As Object, e As StatusUpdatedEventArgs)

    ''' <summary>
    ''' WorkerReportsProgress must be True, or every ReportProgress call in DoWork throws
    ''' InvalidOperationException.
    ''' </summary>
    Private WithEvents m_bwWorker As New BackgroundWorker() With {.WorkerReportsProgress = True}

    ''' <summary>
    ''' DoWork only tests Mode against 0: 0 saves the live schema to FileName, and any other value
    ''' applies the file to the database.
    ''' </summary>
    Private Class WorkerParams
        Public Mode As Integer
        Public ConnectionString, FileName As String
    End Class

    ''' <summary>
    ''' Carries progress in ReportProgress's user state rather than its percentage, which is always
    ''' passed as 0. The one-argument constructor gives 0 of 1 for steps that have no count.
    ''' </summary>
    Private Class WorkerStatus
        Public Text As String, Current, Max As Integer
        Public Sub New(strText As String)
            Text = strText
            Current = 0
            Max = 1
        End Sub
        Public Sub New(strText As String, intCurrent As Integer, intMax As Integer)
            Text = strText
            Current = intCurrent
            Max = intMax
        End Sub
    End Class

    ''' <summary>
    ''' Running is True for in-progress reports and False once the worker has finished or failed.
    ''' Current and Max carry a real count only during the apply loop.
    ''' </summary>
    Public Class StatusUpdatedEventArgs
        Inherits EventArgs
        Public Text As String, Running As Boolean, Current, Max As Integer

        Public Sub New(strText As String, blnRunning As Boolean, intCurrent As Integer, intMax As Integer)
            Text = strText
            Running = blnRunning
            Current = intCurrent
            Max = intMax
        End Sub
    End Class

    Private Sub csConnection_ConnectClicked(sender As Object, e As EventArgs) Handles csConnection.ConnectClicked
        tlpButtons.Enabled = True
    End Sub

    Private Sub butGenerate_Click(sender As Object, e As EventArgs) Handles butGenerate.Click
        Using dlg As New SaveFileDialog
            With dlg
                .Title = "Save schema to file..."
                .Filter = "Schema Files|*.xml|All Files (*.*)|*.*"

                If .ShowDialog(Me) = DialogResult.OK Then
                    ' Disabling both buttons before RunWorkerAsync stops a second run from
                    ' starting while the worker is busy, which would throw. RunWorkerCompleted
                    ' re-enables them whatever the outcome.
                    butGenerate.Enabled = False
                    butApply.Enabled = False

                    m_bwWorker.RunWorkerAsync(New WorkerParams() With {
                              .ConnectionString = csConnection.ConnectionString,
                              .FileName = dlg.FileName,
                              .Mode = 0})
                End If
            End With
        End Using
    End Sub

    Private Sub butApply_Click(sender As Object, e As EventArgs) Handles butApply.Click
        Using dlg As New OpenFileDialog
            With dlg
                .Title = "Load schema from file..."
                .Filter = "Schema Files|*.xml|All Files (*.*)|*.*"

                If .ShowDialog(Me) = DialogResult.OK Then
                    butGenerate.Enabled = False
                    butApply.Enabled = False

                    m_bwWorker.RunWorkerAsync(New WorkerParams() With {
                              .ConnectionString = csConnection.ConnectionString,
                              .FileName = dlg.FileName,
                              .Mode = 1})
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Runs on a pool thread, and any exception here reaches RunWorkerCompleted as e.Error. Only
    ''' the apply branch sets e.Result, and RunWorkerCompleted relies on that to tell the two modes
    ''' apart.
    ''' </summary>
    Private Sub m_bwWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bwWorker.DoWork
        Dim prmParams As WorkerParams = e.Argument
        Dim lstLogs As New List(Of String)

        If prmParams.Mode = 0 Then
            'Save schema to file

            Dim dbNew As Database

            m_bwWorker.ReportProgress(0, New WorkerStatus("Connecting to database..."))
            Using conNew As New SqlClient.SqlConnection(prmParams.ConnectionString)

                conNew.Open()

                ' The transaction only wraps the schema read and is rolled back, so save mode
                ' leaves the database unchanged.
                Using tobNew As SqlClient.SqlTransaction = conNew.BeginTransaction
                    m_bwWorker.ReportProgress(0, New WorkerStatus("Building schema..."))
                    dbNew = Schema.GetDatabaseSchema(conNew, tobNew)

                    tobNew.Rollback()
                End Using

                conNew.Close()
            End Using

            m_bwWorker.ReportProgress(0, New WorkerStatus("Saving schema..."))
            ' The file is written after the connection has closed, so a failure while writing does
            ' not hold the connection open.
            Schema.SaveSchemaToFile(dbNew, prmParams.FileName)
        Else
            Dim dbNew, dbOld As Database, lstScripts As List(Of String)

            m_bwWorker.ReportProgress(0, New WorkerStatus("Loading schema from file..."))
            ' The file is loaded before connecting, so an unreadable schema file fails before any
            ' database work starts.
            dbOld = Schema.LoadSchemaFromFile(prmParams.FileName)

            m_bwWorker.ReportProgress(0, New WorkerStatus("Connecting to database..."))
            Using conNew As New SqlClient.SqlConnection(prmParams.ConnectionString)
                conNew.Open()

                ' All scripts run in this one transaction. If any ExecuteNonQuery throws, the
                ' Using block disposes the transaction without committing it, which rolls back the
                ' earlier scripts, and the exception propagates.
                Using tobNew As SqlClient.SqlTransaction = conNew.BeginTransaction
                    m_bwWorker.ReportProgress(0, New WorkerStatus("Examining database..."))
                    dbNew = Schema.GetDatabaseSchema(conNew, tobNew)

                    m_bwWorker.ReportProgress(0, New WorkerStatus("Generating scripts..."))
                    ' Compares the schema just read from the database with the one loaded from the
                    ' file. lstLogs is filled here and later returned as e.Result.
                    lstScripts = Schema.GenerateUpgradeScripts(dbNew, dbOld, lstLogs)

                    For intLoop As Integer = 0 To lstScripts.Count - 1
                        ' Current is the index of the script about to run. With 3 scripts the
                        ' reports are 0 of 3, 1 of 3 and 2 of 3, so the full count is never shown.
                        ' An empty list goes straight to Commit.
                        m_bwWorker.ReportProgress(0, New WorkerStatus("Applying changes...", intLoop, lstScripts.Count))

                        Dim strScript As String = lstScripts(intLoop)
                        Using cmdExec As New SqlCommand(strScript, conNew, tobNew)
                            cmdExec.ExecuteNonQuery()
                        End Using
                    Next

                    tobNew.Commit()
                End Using

                conNew.Close()
            End Using

            e.Result = lstLogs
        End If
    End Sub

    Private Sub m_bwWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles m_bwWorker.ProgressChanged
        ' Every ReportProgress call in DoWork passes a WorkerStatus, so this conversion holds for
        ' every report.
        Dim wsStatus As WorkerStatus = e.UserState
        SetStatus(wsStatus.Text, True, wsStatus.Current, wsStatus.Max)
    End Sub

    Private Sub m_bwWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bwWorker.RunWorkerCompleted
        If e.Error Is Nothing Then
            SetStatus("Complete", False, 0, 1)

            ' Save mode never sets e.Result, so it gets the plain message. Apply mode always
            ' returns the log list, even when it is empty.
            If e.Result Is Nothing Then
                MsgBox("Operation complete", vbInformation, "Complete")
            Else
                Dim lstLogs As List(Of String) = e.Result

                Using dlgLogs As New frmLog
                    dlgLogs.Logs = lstLogs
                    dlgLogs.ShowDialog(Me)
                End Using
            End If
        Else
            SetStatus(e.Error.Message, False, 0, 1)
            MsgBox("Error: " & e.Error.Message, vbCritical, "Error")
        End If

        butGenerate.Enabled = True
        butApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Raises StatusUpdated on the control's thread. When called from another thread it queues the
    ''' event with BeginInvoke and returns without waiting.
    ''' </summary>
    Private Sub SetStatus(strStatus As String, blnRunning As Boolean, intCurrent As Integer, intMax As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs(strStatus, blnRunning, intCurrent, intMax))))
        Else
            RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs(strStatus, blnRunning, intCurrent, intMax))
        End If
    End Sub
End Class
