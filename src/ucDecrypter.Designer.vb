<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucDecrypter
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.tlpDecrypter = New System.Windows.Forms.TableLayoutPanel()
        Me.lstProcedures = New System.Windows.Forms.ListBox()
        Me.butDecrypt = New System.Windows.Forms.Button()
        Me.txtText = New System.Windows.Forms.TextBox()
        Me.csConnection = New SQL_Server_Toolkit.ucConnectionString()
        Me.tlpDecrypter.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlpDecrypter
        '
        Me.tlpDecrypter.ColumnCount = 2
        Me.tlpDecrypter.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.tlpDecrypter.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 70.0!))
        Me.tlpDecrypter.Controls.Add(Me.lstProcedures, 0, 0)
        Me.tlpDecrypter.Controls.Add(Me.butDecrypt, 0, 1)
        Me.tlpDecrypter.Controls.Add(Me.txtText, 1, 0)
        Me.tlpDecrypter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpDecrypter.Location = New System.Drawing.Point(0, 162)
        Me.tlpDecrypter.Name = "tlpDecrypter"
        Me.tlpDecrypter.RowCount = 2
        Me.tlpDecrypter.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpDecrypter.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tlpDecrypter.Size = New System.Drawing.Size(786, 234)
        Me.tlpDecrypter.TabIndex = 1
        '
        'lstProcedures
        '
        Me.lstProcedures.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstProcedures.IntegralHeight = False
        Me.lstProcedures.Location = New System.Drawing.Point(3, 3)
        Me.lstProcedures.Name = "lstProcedures"
        Me.lstProcedures.Size = New System.Drawing.Size(229, 198)
        Me.lstProcedures.TabIndex = 0
        '
        'butDecrypt
        '
        Me.butDecrypt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.butDecrypt.Enabled = False
        Me.butDecrypt.Location = New System.Drawing.Point(3, 207)
        Me.butDecrypt.Name = "butDecrypt"
        Me.butDecrypt.Size = New System.Drawing.Size(229, 24)
        Me.butDecrypt.TabIndex = 1
        Me.butDecrypt.Text = "Decrypt"
        Me.butDecrypt.UseVisualStyleBackColor = True
        '
        'txtText
        '
        Me.txtText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtText.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.txtText.Location = New System.Drawing.Point(238, 3)
        Me.txtText.Multiline = True
        Me.txtText.Name = "txtText"
        Me.txtText.ReadOnly = True
        Me.tlpDecrypter.SetRowSpan(Me.txtText, 2)
        Me.txtText.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtText.Size = New System.Drawing.Size(545, 228)
        Me.txtText.TabIndex = 2
        Me.txtText.WordWrap = False
        '
        'csConnection
        '
        Me.csConnection.ConnectionString = "Data Source=;Initial Catalog=;Integrated Security=True;Connect Timeout=15"
        Me.csConnection.Dock = System.Windows.Forms.DockStyle.Top
        Me.csConnection.Location = New System.Drawing.Point(0, 0)
        Me.csConnection.Name = "csConnection"
        Me.csConnection.Size = New System.Drawing.Size(786, 162)
        Me.csConnection.TabIndex = 0
        Me.csConnection.UseAdmin = True
        '
        'ucDecrypter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tlpDecrypter)
        Me.Controls.Add(Me.csConnection)
        Me.Name = "ucDecrypter"
        Me.Size = New System.Drawing.Size(786, 396)
        Me.tlpDecrypter.ResumeLayout(False)
        Me.tlpDecrypter.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents csConnection As ucConnectionString
    Friend WithEvents tlpDecrypter As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lstProcedures As System.Windows.Forms.ListBox
    Friend WithEvents butDecrypt As System.Windows.Forms.Button
    Friend WithEvents txtText As System.Windows.Forms.TextBox

End Class
