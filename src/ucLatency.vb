Imports System.IO
Imports System.Data.SqlClient


Public Class ucLatency


	Private m_strConnectionString As String
	Private m_strSql As String
	Private m_intCycleCounter As Integer
	Private m_tsTimeAccumulator As TimeSpan
	''' <summary>
	''' Starts at MaxValue and max at Zero, so the first sample of an interval always replaces both.
	''' </summary>
	Private m_tsTimeMin As TimeSpan = TimeSpan.MaxValue
	Private m_tsTimeMax As TimeSpan = TimeSpan.Zero
	Private m_blnConnectionFailed As Boolean

	Private m_intSamplePoint As Integer
	Private m_tTestThread As Threading.Thread


	Private Sub csConnection_ConnectClicked(sender As Object, e As EventArgs) Handles csConnection.ConnectClicked

		' Store String
		m_strConnectionString = csConnection.ConnectionString

		' Try to Connect
		Try
			' A bad connection string is reported here once, instead of every interval being
			' logged as failed.
			Using cn As New SqlConnection(m_strConnectionString)
				cn.Open()
				cn.Close()
			End Using

		Catch ex As Exception

			' Show Error Message
			MsgBox("Failed to connect to target database." & vbCrLf & vbCrLf & ex.Message, _
						 MsgBoxStyle.Critical, "Connect")

			' Bail
			Exit Sub

		End Try

		' Store SQL, Start Worker Thread, Switch Timer
		m_strSql = txtSql.Text
		m_tTestThread = New Threading.Thread(AddressOf TestThread)
		' A background thread does not keep the process alive on exit.
		m_tTestThread.IsBackground = True
		m_tTestThread.Name = "TestThread"
		m_tTestThread.Start()
		txtSql.Enabled = False
		csConnection.Enabled = False
		timTestTimer.Enabled = True

	End Sub


	Private Sub ucLatency_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

		' Only a thread abort ends the worker thread
		If m_tTestThread IsNot Nothing Then m_tTestThread.Abort()

	End Sub


	Private Sub timTestTimer_Tick(sender As Object, e As EventArgs) Handles timTestTimer.Tick
		Try

			' Timer Tick ....
			If m_intCycleCounter > 0 Then
				Try

					' Calculate average ..
					Dim intCycleCounter As Integer
					Dim tsTimeAccu As TimeSpan
					Dim dblCycleTime As Double
					Dim dblMinTime As Double
					Dim dblMaxTime As Double
					Dim blnFailed As Boolean
					' The worker thread locks on the same object. Reading and resetting under one
					' lock means no sample is counted twice or lost between intervals.
					SyncLock Me

						' Copy, Reset ...
						intCycleCounter = m_intCycleCounter
						tsTimeAccu = m_tsTimeAccumulator
						m_intCycleCounter = 0
						m_tsTimeAccumulator = TimeSpan.Zero

						' Copy Fail Status
						blnFailed = m_blnConnectionFailed
						m_blnConnectionFailed = False

						' Copy Min Time ..
						dblMinTime = m_tsTimeMin.TotalMilliseconds
						m_tsTimeMin = TimeSpan.MaxValue

						' Copy Max Time
						dblMaxTime = m_tsTimeMax.TotalMilliseconds
						m_tsTimeMax = TimeSpan.Zero

					End SyncLock

					' Calc Results
					dblCycleTime = tsTimeAccu.TotalMilliseconds / intCycleCounter

					' Add to Chart
					AddToChart(dblCycleTime, dblMinTime, dblMaxTime)

					' Append Times to CSV File in case we need to look at the data later
					AppendTime(blnFailed, dblCycleTime, dblMinTime, dblMaxTime)

				Catch ex As Exception

					' Ignore Errors

				End Try
			End If

		Catch ex As Exception

			' Ignore errors

		End Try ' Error Gagger
	End Sub


	''' <summary>
	''' Candlestick points take Y values as high, low, open, close. Open and close are both the
	''' average, so the body shows as a line at the mean.
	''' </summary>
	Private Sub AddToChart(dblCycleTime As Double, dblMinTime As Double, dblMaxTime As Double)

		' Keep # of Samples in check ..
		While cLatency.Series(0).Points.Count >= 200
			' Caps the chart at 200 intervals, about 100 seconds at 500 ms. The X value keeps
			' counting up, so the axis scrolls.
			cLatency.Series(0).Points.RemoveAt(0)
		End While

		' Add Latest Time ....
		cLatency.Series(0).Points.Add(New DataVisualization.Charting.DataPoint(m_intSamplePoint, New Double() {dblMaxTime, dblMinTime, dblCycleTime, dblCycleTime}))
		m_intSamplePoint += 1

		' Scale Up Y ..
		cLatency.ChartAreas(0).RecalculateAxesScale()

	End Sub


	Private Sub AppendTime(blnFailed As Boolean, dblCycleTime As Double, dblMinTime As Double, dblMaxTime As Double)

		' Build Logfile Path Name
		Dim strFileName As String
		strFileName = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "latency.csv")

		' Append Latest
		Using sw As New StreamWriter(strFileName, True)

			' Write CSV line
			If blnFailed Then
				sw.WriteLine(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fffff") & "," & dblCycleTime & "," & dblMinTime & "," & dblMaxTime & ",FAILED")
			Else
				sw.WriteLine(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fffff") & "," & dblCycleTime & "," & dblMinTime & "," & dblMaxTime & ",OK")
			End If

		End Using ' StreamWriter 
	End Sub


	''' <summary>
	''' Queries run back to back with a 50 ms pause. A 10 ms query gives about 8 samples per 500 ms
	''' tick.
	''' </summary>
	Private Sub TestThread()

		' TestThread
		While True
			' Any other error restarts the inner loop. Only a thread abort ends the thread.
			Try

				' Timer Thread
				Dim sw As New Stopwatch
				Dim blnFailed As Boolean

				' Keep going ..
				While True

					' Sleep ..
					Threading.Thread.Sleep(50)

					' Run our envelope through the test .....
					sw.Reset()
					sw.Start()
					Try

						' Connect
						Using cn As New SqlConnection(m_strConnectionString)
							cn.Open()
							Using cm As New SqlCommand(m_strSql, cn)
								cm.ExecuteNonQuery()
							End Using
							cn.Close()
						End Using

					Catch ex As Exception

						' Flag Failure
						blnFailed = True

					End Try ' Connect Test
					' Elapsed time covers opening the connection as well as the query. Failed
					' attempts are timed and averaged too.
					sw.Stop()

					' Record Results
					SyncLock Me

						' Gather
						m_tsTimeAccumulator += sw.Elapsed
						m_intCycleCounter += 1

						' Gather Min/Max ..
						If m_tsTimeMin > sw.Elapsed Then m_tsTimeMin = sw.Elapsed
						If m_tsTimeMax < sw.Elapsed Then m_tsTimeMax = sw.Elapsed

						' Copy Failed
						If blnFailed Then
							m_blnConnectionFailed = True
							' Cleared once copied, so a failure marks only the interval it
							' happened in.
							blnFailed = False
						End If

					End SyncLock ' Record Results

				End While ' keep going ...

			Catch ex As Threading.ThreadAbortException

				' Give up
				Exit Sub

			Catch ex As Exception

				' Ignore

			End Try ' Catch Errors
		End While ' Try Thread
	End Sub


End Class
