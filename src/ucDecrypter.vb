Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Lists a database's encrypted procedures and recovers their text over the dedicated admin
''' connection, the only one that can read sys.sysobjvalues.
''' </summary>
<DefaultEvent("StatusUpdated")> _
Public Class ucDecrypter
    Public Event StatusUpdated(sender As Object, e As StatusUpdatedEventArgs)

    Private WithEvents m_bwWorker As New BackgroundWorker() With {.WorkerReportsProgress = True}

    ''' <summary>
    ''' The connection string the list was read with, so Decrypt works on the same database.
    ''' </summary>
    Private m_strConnectionString As String

    ''' <summary>
    ''' One item of lstProcedures. Text stays Nothing until the worker has decrypted it.
    ''' </summary>
    Friend Class Procedure
        Public ObjectId As Integer, SchemaName, Name, Text As String
        Public Overrides Function ToString() As String
            Return SchemaName & "." & Name
        End Function
    End Class

    Private Class WorkerParams
        Public ConnectionString As String, Procedures As List(Of Procedure)
    End Class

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
        Try
            m_strConnectionString = csConnection.ConnectionString
            lstProcedures.Items.Clear()
            txtText.Clear()

            ' The connection is closed before Decrypt opens its own: a server allows only one
            ' dedicated admin connection at a time.
            Using conList As New SqlConnection(m_strConnectionString)
                conList.Open()
                Using cmdList As New SqlCommand("SELECT o.object_id, SCHEMA_NAME(o.schema_id), o.name FROM sys.objects o INNER JOIN sys.sql_modules m ON o.object_id = m.object_id WHERE o.type = 'P' AND m.definition IS NULL", conList)
                    Using rdrList As SqlDataReader = cmdList.ExecuteReader()
                        While rdrList.Read()
                            lstProcedures.Items.Add(New Procedure With {.ObjectId = rdrList.GetInt32(0), .SchemaName = rdrList.GetString(1), .Name = rdrList.GetString(2)})
                        End While
                    End Using
                End Using
            End Using

            butDecrypt.Enabled = True
        Catch ex As Exception
            MsgBox(ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Private Sub butDecrypt_Click(sender As Object, e As EventArgs) Handles butDecrypt.Click
        ' Disabled until RunWorkerCompleted, since RunWorkerAsync throws while the worker is busy.
        butDecrypt.Enabled = False

        m_bwWorker.RunWorkerAsync(New WorkerParams() With {
                  .ConnectionString = m_strConnectionString,
                  .Procedures = lstProcedures.Items.Cast(Of Procedure).ToList()})
    End Sub

    Private Sub lstProcedures_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstProcedures.SelectedIndexChanged
        Dim prcSelected As Procedure = lstProcedures.SelectedItem

        If prcSelected Is Nothing Then
            txtText.Clear()
        Else
            txtText.Text = prcSelected.Text
        End If
    End Sub

    Private Sub m_bwWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bwWorker.DoWork
        Dim prmParams As WorkerParams = e.Argument

        m_bwWorker.ReportProgress(0, New WorkerStatus("Connecting to database..."))
        Using conDecrypt As New SqlConnection(prmParams.ConnectionString)
            conDecrypt.Open()

            For intLoop As Integer = 0 To prmParams.Procedures.Count - 1
                Dim prcProc As Procedure = prmParams.Procedures(intLoop)
                m_bwWorker.ReportProgress(0, New WorkerStatus("Decrypting " & prcProc.ToString() & "...", intLoop, prmParams.Procedures.Count))

                Dim bytText As Byte() = ReadEncrypted(conDecrypt, Nothing, prcProc.ObjectId)

                ' The dummy's stored CREATE form is padded to the original's length in characters,
                ' or is longer when the original is shorter than its header. The keystream depends
                ' on the object, not the text, so the first bytes of both line up.
                Dim strHeader As String = " PROCEDURE [" & prcProc.SchemaName.Replace("]", "]]") & "].[" & prcProc.Name.Replace("]", "]]") & "] WITH ENCRYPTION AS RETURN --"
                Dim strBody As String = strHeader & New String("-"c, Math.Max(0, bytText.Length \ 2 - 6 - strHeader.Length))
                Dim bytDummy As Byte()

                ' The dummy is rolled back, leaving the procedure as it was.
                Using tobDummy As SqlTransaction = conDecrypt.BeginTransaction
                    Using cmdAlter As New SqlCommand("ALTER" & strBody, conDecrypt, tobDummy)
                        cmdAlter.ExecuteNonQuery()
                    End Using
                    bytDummy = ReadEncrypted(conDecrypt, tobDummy, prcProc.ObjectId)

                    tobDummy.Rollback()
                End Using

                Dim bytPlain As Byte() = Encoding.Unicode.GetBytes("CREATE" & strBody)
                For intByte As Integer = 0 To bytText.Length - 1
                    bytText(intByte) = bytText(intByte) Xor bytDummy(intByte) Xor bytPlain(intByte)
                Next
                prcProc.Text = Encoding.Unicode.GetString(bytText)
            Next

            conDecrypt.Close()
        End Using
    End Sub

    Private Function ReadEncrypted(conDecrypt As SqlConnection, tobDummy As SqlTransaction, intObjectId As Integer) As Byte()
        Using cmdRead As New SqlCommand("SELECT imageval FROM sys.sysobjvalues WHERE objid = @id AND valclass = 1 AND subobjid = 1", conDecrypt, tobDummy)
            cmdRead.Parameters.AddWithValue("@id", intObjectId)
            Return cmdRead.ExecuteScalar()
        End Using
    End Function

    Private Sub m_bwWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles m_bwWorker.ProgressChanged
        Dim wsStatus As WorkerStatus = e.UserState
        SetStatus(wsStatus.Text, True, wsStatus.Current, wsStatus.Max)
    End Sub

    Private Sub m_bwWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bwWorker.RunWorkerCompleted
        If e.Error Is Nothing Then
            SetStatus("Complete", False, 0, 1)
        Else
            SetStatus(e.Error.Message, False, 0, 1)
            MsgBox("Error: " & e.Error.Message, vbCritical, "Error")
        End If

        ' Shows the selected procedure's text, now that it may be decrypted.
        lstProcedures_SelectedIndexChanged(lstProcedures, EventArgs.Empty)
        butDecrypt.Enabled = True
    End Sub

    Private Sub SetStatus(strStatus As String, blnRunning As Boolean, intCurrent As Integer, intMax As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs(strStatus, blnRunning, intCurrent, intMax))))
        Else
            RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs(strStatus, blnRunning, intCurrent, intMax))
        End If
    End Sub
End Class
