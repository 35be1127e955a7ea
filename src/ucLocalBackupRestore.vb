' Saves a SQL Server database to a binary file and restores it from one, doing the work on a
' BackgroundWorker so the form stays responsive. Each button click disables both buttons, fills a
' WorkerParams with mode 0 for save or 1 for load, and starts the worker. DoWork sends
' WorkerStatus objects through ReportProgress, and ProgressChanged turns them into StatusUpdated
' events. RunWorkerCompleted reports success or the error message and re-enables the buttons. The
' save path passes the schema and then each table's row count and rows to SqlBinaryWriter; the
' load path reads them back in the same table order, so the two paths must stay in step.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports Valtatia.DatabaseUpgrade

<DefaultEvent("StatusUpdated")> _
Public Class ucLocalBackupRestore
	Public Sub New()
		' This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub

	''' <summary>
	''' Arguments handed to the worker. Mode 0 means save and any other value means load; DropFirst
	''' is only set by the load button.
	''' </summary>
	Private Class WorkerParams
		Public Mode As Integer
		Public ConnectionString As String
		Public DropFirst As Boolean
		Public Database As String
		Public FileName As String
	End Class
	''' <summary>
	''' Carried as the UserState of each progress report. The one-argument constructor reports 0 of
	''' 1, meaning no measurable progress yet.
	''' </summary>
	Private Class WorkerStatus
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
		Public Text As String
		Public Current As Integer
		Public Max As Integer
	End Class
	''' <summary>
	''' Running is True while the worker reports progress and False once the run has finished,
	''' whether it succeeded or failed.
	''' </summary>
	Public Class StatusUpdatedEventArgs
		Inherits EventArgs
		Public Sub New(strText As String, blnRunning As Boolean, intCurrent As Integer, intMax As Integer)
			Text = strText
			Running = blnRunning
			Current = intCurrent
			Max = intMax
		End Sub
		Public Text As String
		Public Running As Boolean
		Public Current As Integer
		Public Max As Integer
	End Class
	Public Event StatusUpdated(sender As Object, e As StatusUpdatedEventArgs)
	''' <summary>
	''' One worker is shared by both buttons, and RunWorkerAsync fails if the worker is still busy.
	''' That is why both buttons stay disabled until RunWorkerCompleted.
	''' </summary>
	Private WithEvents m_bwWorker As New BackgroundWorker With {.WorkerReportsProgress = True}

	Private Sub butSave_Click(sender As Object, e As EventArgs) Handles butSave.Click
		Using sfdSave As New SaveFileDialog
			sfdSave.Title = "Save database to file..."
			sfdSave.Filter = "Data Files|*.dat|All Files (*.*)|*.*"

			If sfdSave.ShowDialog(Me) = DialogResult.OK Then
				butLoad.Enabled = False
				butSave.Enabled = False

				' The target database name is the Initial Catalog of the connection string, read
				' by GetDatabase.
				m_bwWorker.RunWorkerAsync(New WorkerParams() With {.Mode = 0,
				                                                   .ConnectionString = csConnection.ConnectionString,
				                                                   .Database = GetDatabase(csConnection.ConnectionString),
				                                                   .FileName = sfdSave.FileName})
			End If
		End Using
	End Sub
	Private Sub butLoad_Click(sender As Object, e As EventArgs) Handles butLoad.Click
		Using ofdLoad As New OpenFileDialog
			ofdLoad.Title = "Load database from file..."
			ofdLoad.Filter = "Data Files|*.dat|All Files (*.*)|*.*"

			If ofdLoad.ShowDialog(Me) = DialogResult.OK Then
				butLoad.Enabled = False
				butSave.Enabled = False

				m_bwWorker.RunWorkerAsync(New WorkerParams() With {.Mode = 1,
				                                                   .ConnectionString = csConnection.ConnectionString,
				                                                   .Database = GetDatabase(csConnection.ConnectionString),
				                                                   .DropFirst = cbDrop.Checked,
				                                                   .FileName = ofdLoad.FileName})
			End If
		End Using
	End Sub

	''' <summary>
	''' Runs off the UI thread, so any exception ends up in e.Error of RunWorkerCompleted. The
	''' percentage passed to ReportProgress is always 0; the real position is carried in
	''' WorkerStatus.
	''' </summary>
	Private Sub m_bwWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_bwWorker.DoWork
		Dim params As WorkerParams = DirectCast(e.Argument, WorkerParams)

		Dim dab As Database
		Dim tbl As Table
		Dim strCommand As String
		Dim intRows As Integer

		If params.Mode = 0 Then
			m_bwWorker.ReportProgress(0, New WorkerStatus("Opening file..."))
			Using fs As New FileStream(params.FileName, FileMode.Create, FileAccess.Write, FileShare.None)
				Using bw As New SqlBinaryWriter(fs)
					m_bwWorker.ReportProgress(0, New WorkerStatus("Opening database..."))
					Using sc As New SqlConnection(params.ConnectionString)
						sc.Open()

						m_bwWorker.ReportProgress(0, New WorkerStatus("Building schema..."))
						dab = Schema.GetDatabaseSchema(sc, Nothing)

						m_bwWorker.ReportProgress(0, New WorkerStatus("Writing schema..."))
						bw.StoreDatabase(dab)

						For intTable As Integer = 0 To dab.Tables.Count - 1
							tbl = dab.Tables(intTable)
							m_bwWorker.ReportProgress(0, New WorkerStatus("Saving table """ & tbl.TableName & """...", intTable, dab.Tables.Count))

							Using sct As SqlTransaction = sc.BeginTransaction()
								Using dtd As DataTable = New DataTable(tbl.TableName)

									' The row count is fetched before the rows and handed to
									' StoreTable along with the reader. On load, LoadTableRowCount
									' reads a count back to know how many rows to read.
									strCommand = "SELECT COUNT(*) FROM " & QuoteIdentifier(tbl.TableName) & ";"
									Using scc As New SqlCommand(strCommand, sc, sct)
										intRows = CInt(scc.ExecuteScalar())
									End Using

									strCommand = "SELECT * FROM " & QuoteIdentifier(tbl.TableName) & ";"
									Using scr As New SqlCommand(strCommand, sc, sct)
										Using sdr As SqlDataReader = scr.ExecuteReader()
											bw.StoreTable(tbl, intRows, sdr)
										End Using
									End Using
								End Using
							End Using
						Next

						sc.Close()
					End Using
				End Using
			End Using
		Else
			m_bwWorker.ReportProgress(0, New WorkerStatus("Opening file..."))
			' The same SqlBinaryWriter type is opened over a read-only stream here and used for
			' loading.
			Using fs As New FileStream(params.FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
				Using bw As New SqlBinaryWriter(fs)
					m_bwWorker.ReportProgress(0, New WorkerStatus("Loading schema..."))
					dab = bw.LoadDatabase()

					m_bwWorker.ReportProgress(0, New WorkerStatus("Connecting to server..."))
					' Connects to master because the target database may not exist yet.
					Using scConnect As New SqlConnection(ConnectionStringToMaster(params.ConnectionString))
						scConnect.Open()

						strCommand = "USE [master]"
						Using scc As New SqlCommand(strCommand, scConnect)
							scc.ExecuteNonQuery()
						End Using

						m_bwWorker.ReportProgress(0, New WorkerStatus("Creating database structure..."))
						CreateDatabase(scConnect, params.DropFirst, params.Database)

						' Switches the connection to the target so the scripts and bulk copies
						' below run against it.
						strCommand = "USE " & QuoteIdentifier(params.Database)
						Using scc As New SqlCommand(strCommand, scConnect)
							scc.ExecuteNonQuery()
						End Using

						' Scripts are built from the live connection and the stored schema, then
						' executed one by one without a transaction.
						For Each strSQL As String In Schema.GenerateUpgradeScripts(scConnect, Nothing, dab)
							Using scc As New SqlCommand(strSQL, scConnect)
								scc.ExecuteNonQuery()
							End Using
						Next

						For intTable As Integer = 0 To dab.Tables.Count - 1
							tbl = dab.Tables(intTable)
							' Each table gets its own transaction, committed after all its rows. A
							' failure rolls back only the current table; earlier tables stay
							' committed.
							Using sct As SqlTransaction = scConnect.BeginTransaction()
								m_bwWorker.ReportProgress(0, New WorkerStatus("Loading table from """ & tbl.TableName & """...", intTable, dab.Tables.Count))

								Using dtd As New DataTable(tbl.TableName)
									strCommand = "SELECT * FROM " & QuoteIdentifier(tbl.TableName)
									Using scc As New SqlCommand(strCommand, scConnect, sct)
										Using sda As New SqlDataAdapter(scc)
											' Only the schema is read, so the DataTable gets the
											' destination's columns. Rows from LoadTableRow can
											' then be added and bulk copied.
											sda.FillSchema(dtd, SchemaType.Source)

											intRows = bw.LoadTableRowCount()

											For intRow As Integer = 0 To intRows - 1
												dtd.Rows.Add(bw.LoadTableRow(tbl))

												' Rows are flushed in batches of 1000. For example,
												' 2500 rows give two copies inside the loop, and the
												' final 500 are written by the check after it.
												If dtd.Rows.Count >= 1000 Then
													' KeepIdentity writes the saved identity values
													' instead of letting the server generate new ones.
													' TableLock holds a table lock for the copy.
													Using sbc As New SqlBulkCopy(scConnect, SqlBulkCopyOptions.KeepIdentity Or SqlBulkCopyOptions.TableLock, sct)
														sbc.DestinationTableName = QuoteIdentifier(tbl.TableName)
														sbc.WriteToServer(dtd)
													End Using

													dtd.Rows.Clear()
												End If
											Next

											' Writes the partial batch left after the loop; when
											' the row count is zero nothing is copied.
											If dtd.Rows.Count > 0 Then
												Using sbc As New SqlBulkCopy(scConnect, SqlBulkCopyOptions.KeepIdentity Or SqlBulkCopyOptions.TableLock, sct)
													sbc.DestinationTableName = QuoteIdentifier(tbl.TableName)
													sbc.WriteToServer(dtd)
												End Using

												dtd.Rows.Clear()
											End If
										End Using
									End Using
								End Using

								sct.Commit()
							End Using
						Next

						scConnect.Close()
					End Using
				End Using
			End Using
		End If
	End Sub

	Private Sub m_bwWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_bwWorker.ProgressChanged
		Dim ws As WorkerStatus = DirectCast(e.UserState, WorkerStatus)
		SetStatus(ws.Text, True, ws.Current, ws.Max)
	End Sub
	''' <summary>
	''' The buttons are re-enabled on both success and failure.
	''' </summary>
	Private Sub m_bwWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_bwWorker.RunWorkerCompleted
		If e.Error IsNot Nothing Then
			SetStatus(e.Error.Message, False, 0, 1)
			MsgBox("Error: " & e.Error.Message, MsgBoxStyle.Critical, "Error")
		Else
			SetStatus("Complete", False, 0, 1)
			MsgBox("Operation complete", MsgBoxStyle.Information, "Complete")
		End If

		butLoad.Enabled = True
		butSave.Enabled = True
	End Sub

	Private Function GetDatabase(strConnectionString As String) As String
		Dim cbd As New SqlConnectionStringBuilder(strConnectionString)
		Return (cbd.InitialCatalog)
	End Function
	Private Function ConnectionStringToMaster(strConnectionString As String) As String
		Dim cbd As New SqlConnectionStringBuilder(strConnectionString) With {.InitialCatalog = "master"}
		Return cbd.ConnectionString
	End Function
	''' <summary>
	''' Wraps a name in brackets and doubles any closing bracket, so a]b becomes [a]]b].
	''' </summary>
	Private Function QuoteIdentifier(strName As String) As String
		Return "[" & Replace(strName, "]", "]]") & "]"
	End Function
	''' <summary>
	''' With blnDropFirst, the database is dropped if present and then recreated empty. Otherwise a
	''' create is attempted and any SqlException is ignored, so an existing database is reused and
	''' the upgrade scripts run against it.
	''' </summary>
	Private Sub CreateDatabase(scConnection As SqlConnection, blnDropFirst As Boolean, strCatalog As String)
		Dim strCommand As String
		If blnDropFirst Then
			'Drop
			strCommand = "DROP DATABASE IF EXISTS " & QuoteIdentifier(strCatalog) & ";"
			Using scc As New SqlCommand(strCommand, scConnection)
				scc.ExecuteNonQuery()
			End Using

			'Create
			strCommand = "CREATE DATABASE " & QuoteIdentifier(strCatalog) & ";"
			Using scc As New SqlCommand(strCommand, scConnection)
				scc.ExecuteNonQuery()
			End Using
		Else
			Try
				'Create
				strCommand = "CREATE DATABASE " & QuoteIdentifier(strCatalog) & ";"
				Using scc As New SqlCommand(strCommand, scConnection)
					scc.ExecuteNonQuery()
				End Using
			Catch ex As SqlException
				'Already exists
			End Try
		End If
	End Sub
	''' <summary>
	''' Raises StatusUpdated on the control's thread. When called from another thread it queues the
	''' event with BeginInvoke and returns without waiting.
	''' </summary>
	Private Sub SetStatus(strStatus As String, blnRunning As Boolean, intCurrent As Integer, intMax As Integer)
		If Me.InvokeRequired Then
			Me.BeginInvoke(Sub() RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs(strStatus, blnRunning, intCurrent, intMax)))
		Else
			RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs(strStatus, blnRunning, intCurrent, intMax))
		End If
	End Sub
End Class
