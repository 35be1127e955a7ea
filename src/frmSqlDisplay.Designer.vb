<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSqlDisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtSql = New System.Windows.Forms.TextBox()
        Me.butClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtSql
        '
        Me.txtSql.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSql.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.txtSql.Location = New System.Drawing.Point(0, 0)
        Me.txtSql.Multiline = True
        Me.txtSql.Name = "txtSql"
        Me.txtSql.ReadOnly = True
        Me.txtSql.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtSql.Size = New System.Drawing.Size(784, 438)
        Me.txtSql.TabIndex = 0
        Me.txtSql.WordWrap = False
        '
        'butClose
        '
        Me.butClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butClose.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.butClose.Location = New System.Drawing.Point(0, 438)
        Me.butClose.Name = "butClose"
        Me.butClose.Size = New System.Drawing.Size(784, 23)
        Me.butClose.TabIndex = 1
        Me.butClose.Text = "Close"
        Me.butClose.UseVisualStyleBackColor = True
        '
        'frmSqlDisplay
        '
        Me.AcceptButton = Me.butClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.butClose
        Me.ClientSize = New System.Drawing.Size(784, 461)
        Me.Controls.Add(Me.txtSql)
        Me.Controls.Add(Me.butClose)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSqlDisplay"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Generated SQL"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtSql As System.Windows.Forms.TextBox
    Friend WithEvents butClose As System.Windows.Forms.Button
End Class
