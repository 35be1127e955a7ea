''' <summary>
''' Routes progress reports from five user controls to the form's status strip. Each control's
''' StatusUpdated handler passes its text, running flag and current and maximum counts to SetStatus,
''' which writes them to the shared label and progress bar.
''' </summary>
Public Class frmMain
    Private Sub UcLocalBackupRestore1_StatusUpdated(sender As Object, e As ucLocalBackupRestore.StatusUpdatedEventArgs) Handles UcLocalBackupRestore1.StatusUpdated
        SetStatus(e.Text, e.Running, e.Current, e.Max)
    End Sub

    Private Sub UcSchemaUpdate1_StatusUpdated(sender As Object, e As ucSchemaUpdate.StatusUpdatedEventArgs) Handles UcSchemaUpdate1.StatusUpdated
        SetStatus(e.Text, e.Running, e.Current, e.Max)
    End Sub

    Private Sub UcRemoteBackupRestore1_StatusUpdated(sender As Object, e As ucRemoteBackupRestore.StatusUpdatedEventArgs) Handles UcRemoteBackupRestore1.StatusUpdated
        SetStatus(e.Text, e.Running, e.Current, e.Max)
    End Sub

    Private Sub UcDecrypter1_StatusUpdated(sender As Object, e As ucDecrypter.StatusUpdatedEventArgs) Handles UcDecrypter1.StatusUpdated
        SetStatus(e.Text, e.Running, e.Current, e.Max)
    End Sub

    Private Sub UcSchemaCompare1_StatusUpdated(sender As Object, e As ucSchemaCompare.StatusUpdatedEventArgs) Handles UcSchemaCompare1.StatusUpdated
        SetStatus(e.Text, e.Running, e.Current, e.Max)
    End Sub

    Private Sub SetStatus(ByVal strStatus As String, ByVal blnVisible As Boolean, ByVal intCurrent As Integer, ByVal intMax As Integer)
        tsslStatus.Text = strStatus
        ' Maximum is set before Value so the new Value is checked against the new range. For
        ' example, moving from a maximum of 10 to 100 with a current value of 50 would throw if
        ' Value were set first.
        tspbProgress.Maximum = intMax
        tspbProgress.Value = intCurrent
        ' The running flag only shows or hides the bar. The text and counts are applied either
        ' way.
        tspbProgress.Visible = blnVisible
    End Sub
End Class
