' Opens a SQL Server connection from the connection control's string when Connect is clicked, and
' gives each open connection its own tab. Each tab hosts a ucSqlExecutorTab and is titled with the
' catalog and server. Tabs are owner-drawn with an "x" near the right edge. A mouse-down inside
' that spot on the selected tab disposes the tab and its contents, so the drawing offsets and the
' hit-test offsets must stay in step.
Imports System.Data.SqlClient

Public Class ucSqlExecutor

    Private Sub csConnection_ConnectClicked(sender As Object, e As EventArgs) Handles csConnection.ConnectClicked
        Try
            Dim conConnection As New SqlConnection(csConnection.ConnectionString)
            ' Opening here means a bad connection string fails before any tab exists. The open
            ' connection then belongs to the page's ucSqlExecutorTab, which closes it when its
            ' handle is destroyed.
            conConnection.Open()
            tcTabs.Enabled = True
            tcTabs.TabPages.Add(CreatePage(conConnection))

        Catch exError As Exception
            MsgBox(exError.GetType().Name & ": " & exError.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Private Sub tcTabs_DrawItem(sender As Object, e As DrawItemEventArgs) Handles tcTabs.DrawItem
        ' Draw "x" close button.
        e.Graphics.DrawString("x", e.Font, Brushes.Black, e.Bounds.Right - 15, e.Bounds.Top + 4)

        ' Draw tabitem text.
        Using sfFormat As New StringFormat(StringFormatFlags.NoWrap)
            sfFormat.LineAlignment = StringAlignment.Center
            ' The text box starts 12 px in and stops 15 px before the right edge to stay clear of
            ' the "x", so a 100 px tab leaves 73 px for text.
            e.Graphics.DrawString(tcTabs.TabPages(e.Index).Text, e.Font, Brushes.Black, New RectangleF(e.Bounds.Left + 12, e.Bounds.Top + 4, e.Bounds.Width - 12 - 15, e.Bounds.Height), sfFormat)
        End Using

        ' Draw focus rectangle.
        e.DrawFocusRectangle()
    End Sub

    Private Sub tcTabs_MouseDown(sender As Object, e As MouseEventArgs) Handles tcTabs.MouseDown
        ' No tab selected, nothing to close.
        If tcTabs.SelectedIndex < 0 Then
            Exit Sub
        End If

        ' Check if the current tabitem close button has been clicked.
        Dim iOffset As New Point(15, 5)
        Dim rBounds As Rectangle = tcTabs.GetTabRect(tcTabs.SelectedIndex)
        ' This 10x12 box starts 15 px left of the right edge and 5 px down, covering the "x" drawn
        ' 15 px in and 4 px down.
        Dim rCloseButton As New Rectangle(rBounds.Right - iOffset.X, rBounds.Top + iOffset.Y, 10, 12)
        If rCloseButton.Contains(e.Location) Then
            DestroyPage(tcTabs.SelectedTab)
        End If
    End Sub

    Private Function CreatePage(scConnection As SqlConnection) As TabPage
        Dim scStringBuilder As SqlConnectionStringBuilder

        Dim ucPage As New ucSqlExecutorTab()
        ucPage.Connection = scConnection
        ' The title "catalog - server" is parsed back out of the opened connection's string.
        scStringBuilder = New SqlConnectionStringBuilder(scConnection.ConnectionString)

        ' Create new TabPage object.
        Dim tpPage As New TabPage(scStringBuilder.InitialCatalog & " - " & scStringBuilder.DataSource)
        tpPage.Controls.Add(ucPage)

        ucPage.Dock = DockStyle.Fill
        ' Return page.
        Return tpPage
    End Function

    Private Sub DestroyPage(tpPage As TabPage)
        ' Dispose of TabPage (and children) contents.
        For Each c As Control In tpPage.Controls
            ' Disposing the hosted ucSqlExecutorTab destroys its handle, which closes its
            ' connection.
            c.Dispose()
        Next
        tpPage.Controls.Clear()

        ' Dispose of TabPage.
        tcTabs.TabPages.Remove(tpPage)
        tpPage.Dispose()
    End Sub

End Class
