Imports Valtatia.DatabaseUpgrade

''' <summary>
''' Shows, one a line, the statements that bring DatabaseDest to DatabaseSource. Both must be set
''' before the dialog is shown.
''' </summary>
Public Class frmSqlDisplay
    Public Property DatabaseSource As Database
    Public Property DatabaseDest As Database

    Private Sub frmSqlDisplay_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The log lines are not shown here, only the statements.
        Dim lstLogs As New List(Of String)
        txtSql.Lines = Schema.GenerateUpgradeScripts(DatabaseDest, DatabaseSource, lstLogs).ToArray
    End Sub
End Class
