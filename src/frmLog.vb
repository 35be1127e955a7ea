''' <summary>
''' Shows Logs, one entry a line. Logs must be set before the dialog is shown.
''' </summary>
Public Class frmLog
    Public Property Logs As List(Of String)

    Private Sub frmLog_Load(sender As Object, e As EventArgs) Handles Me.Load
        txtLogs.Lines = Logs.ToArray
    End Sub
End Class
