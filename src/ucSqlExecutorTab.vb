Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' One query tab bound to a single open connection. Result sets become grid tabs in tcOutput and
''' server messages go to txtMessages.
''' </summary>
Public Class ucSqlExecutorTab
    Private WithEvents m_scConnection As SqlClient.SqlConnection
    Private Delegate Sub SetQueryingDelegate()
    Private Delegate Sub ClearQueryingDelegate()
    Private Delegate Sub ClearResultsDelegate()
    Private Delegate Sub ClearMessagesDelegate()
    Private Delegate Sub AddResultDelegate(dtTable As DataTable)
    Private Delegate Sub AddMessageDelegate(strMessage As String)

    Public Property Connection As SqlClient.SqlConnection
        Get
            Return m_scConnection
        End Get
        Set(value As SqlClient.SqlConnection)
            m_scConnection = value
        End Set
    End Property

    ''' <summary>
    ''' The tab owns the connection passed through Connection and closes it when its handle goes
    ''' away for good, not when the handle is only recreated.
    ''' </summary>
    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        ' If the connection isn't null, we close it.
        If m_scConnection IsNot Nothing AndAlso Not RecreatingHandle Then
            m_scConnection.Close()
            m_scConnection.Dispose()
        End If
        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub butExecute_Click(sender As Object, e As EventArgs) Handles butExecute.Click
        Dim strQuery As String
        Dim dtTable As DataTable
        Dim blnSuccess As Boolean = True

        SetQuerying()
        ClearResults()
        ' The log is cleared before the query runs so that InfoMessage output raised during Fill
        ' lands in the fresh log.
        ClearMessages()

        Try
            ' Only a non-empty selection limits the run; otherwise the whole text is sent.
            If txtQuery.SelectionLength > 0 Then
                strQuery = txtQuery.SelectedText
            Else
                strQuery = txtQuery.Text
            End If

            Using dsResult As New DataSet()
                Using scCommand As New SqlCommand(strQuery, m_scConnection)
                    Using scAdapter As New SqlDataAdapter(scCommand)
                        ' Fill adds one DataTable per result set, named "Table", "Table1" and so
                        ' on.
                        scAdapter.Fill(dsResult)
                    End Using
                End Using

                For Each dtTable In dsResult.Tables
                    ' AddResult copies each table into a new one, so the grids do not depend on
                    ' dsResult after it is disposed here.
                    AddResult(dtTable)
                Next
            End Using
        Catch exError As Exception
            AddMessage(exError.GetType().Name & ": " & exError.Message)
            blnSuccess = False
        End Try

        ' This summary line follows any server messages already logged during Fill.
        If blnSuccess Then
            AddMessage("Query completed successfully.")
        Else
            AddMessage("Query completed with errors.")
        End If

        ClearQuerying()
    End Sub

    Private Sub m_scConnection_InfoMessage(sender As Object, e As SqlInfoMessageEventArgs) Handles m_scConnection.InfoMessage
        ' e.Message joins the errors' texts, so it is shown only when there is no error to list.
        If e.Errors.Count = 0 AndAlso Not String.IsNullOrEmpty(e.Message) Then
            AddMessage(e.Message)
        End If

        ' Each SqlError is listed separately with its batch line number.
        For Each scError As SqlError In e.Errors
            AddMessage("Error on line " & scError.LineNumber & ": " & scError.Message)
        Next
    End Sub

    Private Sub SetQuerying()
        ' Check if we aren't in the main UI thread.
        If MyBase.InvokeRequired Then
            MyBase.Invoke(New SetQueryingDelegate(AddressOf SetQuerying))
            Exit Sub
        End If

        butExecute.Enabled = False
        lblQuerying.Visible = True
    End Sub

    Private Sub ClearQuerying()
        ' Check if we aren't in the main UI thread.
        If MyBase.InvokeRequired Then
            MyBase.Invoke(New ClearQueryingDelegate(AddressOf ClearQuerying))
            Exit Sub
        End If

        butExecute.Enabled = True
        lblQuerying.Visible = False
    End Sub

    Private Sub ClearResults()
        ' Check if we aren't in the main UI thread.
        If tcOutput.InvokeRequired Then
            tcOutput.Invoke(New ClearResultsDelegate(AddressOf ClearResults))
            Exit Sub
        End If

        Dim lstRemove As New List(Of TabPage)
        Dim blnGrid As Boolean
        ' Pages are collected first and removed afterwards, because removing them inside this loop
        ' would change TabPages while it is being enumerated.
        For Each tpPage As TabPage In tcOutput.TabPages
            blnGrid = False

            ' Check if this page holds a result grid (used later)
            For Each ctlChild As Control In tpPage.Controls
                If TypeOf (ctlChild) Is DataGridView Then
                    blnGrid = True
                End If
            Next

            ' If it does, clear it.
            If blnGrid Then
                ' Destroy all children.
                For Each ctlChild As Control In tpPage.Controls
                    If TypeOf (ctlChild) Is IDisposable Then
                        ctlChild.Dispose()
                    End If
                Next
                tpPage.Controls.Clear()
                lstRemove.Add(tpPage)
            End If
        Next

        ' Destroy the result grid pages found earlier.
        For Each tpRemove As TabPage In lstRemove
            tcOutput.TabPages.Remove(tpRemove)

            ' Dispose of TabPage.
            tpRemove.Dispose()
        Next tpRemove
    End Sub

    Private Sub ClearMessages()
        ' Check if we aren't in the main UI thread.
        If txtMessages.InvokeRequired Then
            MyBase.Invoke(New ClearMessagesDelegate(AddressOf ClearMessages))
            Exit Sub
        End If

        txtMessages.Text = ""
    End Sub

    Private Sub AddResult(dtTable As DataTable)
        ' Check if we aren't in the main UI thread.
        If tcOutput.InvokeRequired Then
            tcOutput.Invoke(New AddResultDelegate(AddressOf AddResult), dtTable)
            Exit Sub
        End If

        ' Here we turn binary columns into string columns,
        ' so the DataGridView can show them as hex.
        Dim dnewTable As New DataTable(dtTable.TableName)
        Dim drNew As DataRow
        For Each dcColumn As DataColumn In dtTable.Columns
            ' Byte() columns become String columns so they can hold hex text. Other columns keep
            ' their type.
            If dcColumn.DataType Is GetType(Byte()) Then
                dnewTable.Columns.Add(dcColumn.ColumnName, GetType(String))
            Else
                dnewTable.Columns.Add(dcColumn.ColumnName, dcColumn.DataType)
            End If
        Next

        For Each drRow As DataRow In dtTable.Rows
            drNew = dnewTable.NewRow()

            For Each dcColumn As DataColumn In dtTable.Columns
                ' If it's a blob, convert to hex.
                If dcColumn.DataType Is GetType(Byte()) Then
                    If drRow.IsNull(dcColumn.Ordinal) Then
                        ' The column is now String, so a null blob is shown as literal text. Nulls
                        ' in other columns are copied as DBNull.
                        drNew(dcColumn.Ordinal) = "<NULL>"
                    Else
                        ' {&H1, &HAB} becomes "0x01AB", and an empty array gives "0x".
                        drNew(dcColumn.Ordinal) = Bin2Hex(drRow(dcColumn.Ordinal))
                    End If
                Else
                    drNew(dcColumn.Ordinal) = drRow(dcColumn.Ordinal)
                End If
            Next
            dnewTable.Rows.Add(drNew)
        Next

        ' Create new tab.
        Dim tPage As New TabPage()
        ' Modify it when we got a resultset name.
        If String.IsNullOrEmpty(dnewTable.TableName) Then
            tPage.Text = "(unnamed)"
        Else
            tPage.Text = dnewTable.TableName
        End If
        ' Inserting at index 0 keeps Messages as the last tab. Because results arrive in order,
        ' the last result set ends up leftmost.
        tcOutput.TabPages.Insert(0, tPage)

        Dim dgResults As New DataGridView()
        tPage.Controls.Add(dgResults)
        dgResults.Dock = DockStyle.Fill
        dgResults.AllowUserToAddRows = False
        dgResults.AllowUserToDeleteRows = False
        dgResults.AllowUserToOrderColumns = False
        ' Together with the flags above, this makes the grid a read-only view.
        dgResults.EditMode = DataGridViewEditMode.EditProgrammatically
        dgResults.DataSource = dnewTable
    End Sub

    Private Function Bin2Hex(abytData As Byte()) As String
        Dim sbReturn As New StringBuilder
        sbReturn.Append("0x")

        For Each bytValue As Byte In abytData
            sbReturn.Append(bytValue.ToString("X2"))
        Next

        Return sbReturn.ToString()
    End Function

    Private Sub AddMessage(strMessage As String)
        ' Check if we aren't in the main UI thread.
        If txtMessages.InvokeRequired Then
            MyBase.Invoke(New AddMessageDelegate(AddressOf AddMessage), strMessage)
            Exit Sub
        End If

        ' Each message goes on its own line, and Text is rebuilt on every append.
        txtMessages.Text &= strMessage & vbCrLf
    End Sub
End Class
