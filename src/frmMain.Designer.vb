<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.UcServerDiscovery1 = New SQL_Server_Toolkit.ucServerDiscovery()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.UcSqlExecutor1 = New SQL_Server_Toolkit.ucSqlExecutor()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.UcLocalBackupRestore1 = New SQL_Server_Toolkit.ucLocalBackupRestore()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.UcRemoteBackupRestore1 = New SQL_Server_Toolkit.ucRemoteBackupRestore()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.UcLatency1 = New SQL_Server_Toolkit.ucLatency()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.UcSchemaUpdate1 = New SQL_Server_Toolkit.ucSchemaUpdate()
        Me.TabPage7 = New System.Windows.Forms.TabPage()
        Me.UcDecrypter1 = New SQL_Server_Toolkit.ucDecrypter()
        Me.TabPage8 = New System.Windows.Forms.TabPage()
        Me.UcSchemaCompare1 = New SQL_Server_Toolkit.ucSchemaCompare()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tspbProgress = New System.Windows.Forms.ToolStripProgressBar()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.TabPage7.SuspendLayout()
        Me.TabPage8.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Controls.Add(Me.TabPage7)
        Me.TabControl1.Controls.Add(Me.TabPage8)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(800, 428)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.UcServerDiscovery1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(792, 402)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Server Discovery"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'UcServerDiscovery1
        '
        Me.UcServerDiscovery1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcServerDiscovery1.Location = New System.Drawing.Point(3, 3)
        Me.UcServerDiscovery1.Name = "UcServerDiscovery1"
        Me.UcServerDiscovery1.Size = New System.Drawing.Size(786, 396)
        Me.UcServerDiscovery1.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.UcSqlExecutor1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(792, 402)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "SQL Executor"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'UcSqlExecutor1
        '
        Me.UcSqlExecutor1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcSqlExecutor1.Location = New System.Drawing.Point(3, 3)
        Me.UcSqlExecutor1.Name = "UcSqlExecutor1"
        Me.UcSqlExecutor1.Size = New System.Drawing.Size(786, 396)
        Me.UcSqlExecutor1.TabIndex = 0
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.UcLocalBackupRestore1)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(792, 402)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Local Backup/Restore"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'UcLocalBackupRestore1
        '
        Me.UcLocalBackupRestore1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcLocalBackupRestore1.Location = New System.Drawing.Point(3, 3)
        Me.UcLocalBackupRestore1.Name = "UcLocalBackupRestore1"
        Me.UcLocalBackupRestore1.Size = New System.Drawing.Size(786, 396)
        Me.UcLocalBackupRestore1.TabIndex = 1
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.UcRemoteBackupRestore1)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(792, 402)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Server Backup/Restore"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'UcRemoteBackupRestore1
        '
        Me.UcRemoteBackupRestore1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcRemoteBackupRestore1.Location = New System.Drawing.Point(3, 3)
        Me.UcRemoteBackupRestore1.Name = "UcRemoteBackupRestore1"
        Me.UcRemoteBackupRestore1.Size = New System.Drawing.Size(786, 396)
        Me.UcRemoteBackupRestore1.TabIndex = 0
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.UcLatency1)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(792, 402)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Latency"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'UcLatency1
        '
        Me.UcLatency1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcLatency1.Location = New System.Drawing.Point(3, 3)
        Me.UcLatency1.Name = "UcLatency1"
        Me.UcLatency1.Size = New System.Drawing.Size(786, 396)
        Me.UcLatency1.TabIndex = 0
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.UcSchemaUpdate1)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage6.Size = New System.Drawing.Size(792, 402)
        Me.TabPage6.TabIndex = 5
        Me.TabPage6.Text = "Schema Update"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'UcSchemaUpdate1
        '
        Me.UcSchemaUpdate1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcSchemaUpdate1.Location = New System.Drawing.Point(3, 3)
        Me.UcSchemaUpdate1.Name = "UcSchemaUpdate1"
        Me.UcSchemaUpdate1.Size = New System.Drawing.Size(786, 396)
        Me.UcSchemaUpdate1.TabIndex = 0
        '
        'TabPage7
        '
        Me.TabPage7.Controls.Add(Me.UcDecrypter1)
        Me.TabPage7.Location = New System.Drawing.Point(4, 22)
        Me.TabPage7.Name = "TabPage7"
        Me.TabPage7.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage7.Size = New System.Drawing.Size(792, 402)
        Me.TabPage7.TabIndex = 6
        Me.TabPage7.Text = "Procedure Decrypter"
        Me.TabPage7.UseVisualStyleBackColor = True
        '
        'UcDecrypter1
        '
        Me.UcDecrypter1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcDecrypter1.Location = New System.Drawing.Point(3, 3)
        Me.UcDecrypter1.Name = "UcDecrypter1"
        Me.UcDecrypter1.Size = New System.Drawing.Size(786, 396)
        Me.UcDecrypter1.TabIndex = 0
        '
        'TabPage8
        '
        Me.TabPage8.Controls.Add(Me.UcSchemaCompare1)
        Me.TabPage8.Location = New System.Drawing.Point(4, 22)
        Me.TabPage8.Name = "TabPage8"
        Me.TabPage8.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage8.Size = New System.Drawing.Size(792, 402)
        Me.TabPage8.TabIndex = 7
        Me.TabPage8.Text = "Schema Compare"
        Me.TabPage8.UseVisualStyleBackColor = True
        '
        'UcSchemaCompare1
        '
        Me.UcSchemaCompare1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcSchemaCompare1.Location = New System.Drawing.Point(3, 3)
        Me.UcSchemaCompare1.Name = "UcSchemaCompare1"
        Me.UcSchemaCompare1.Size = New System.Drawing.Size(786, 396)
        Me.UcSchemaCompare1.TabIndex = 0
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslStatus, Me.tspbProgress})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 428)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(800, 22)
        Me.StatusStrip1.TabIndex = 12
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslStatus
        '
        Me.tsslStatus.Name = "tsslStatus"
        Me.tsslStatus.Size = New System.Drawing.Size(785, 17)
        Me.tsslStatus.Spring = True
        Me.tsslStatus.Text = "Ready"
        Me.tsslStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tspbProgress
        '
        Me.tspbProgress.Name = "tspbProgress"
        Me.tspbProgress.Size = New System.Drawing.Size(200, 16)
        Me.tspbProgress.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Name = "frmMain"
        Me.Text = "Valtatia SQL Server Toolkit"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage6.ResumeLayout(False)
        Me.TabPage7.ResumeLayout(False)
        Me.TabPage8.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents UcServerDiscovery1 As ucServerDiscovery
    Friend WithEvents UcSqlExecutor1 As ucSqlExecutor
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents tsslStatus As ToolStripStatusLabel
    Friend WithEvents tspbProgress As ToolStripProgressBar
    Friend WithEvents UcLocalBackupRestore1 As ucLocalBackupRestore
    Friend WithEvents TabPage4 As TabPage
    Friend WithEvents TabPage5 As TabPage
    Friend WithEvents UcLatency1 As ucLatency
    Friend WithEvents TabPage6 As TabPage
    Friend WithEvents UcSchemaUpdate1 As ucSchemaUpdate
    Friend WithEvents TabPage7 As TabPage
    Friend WithEvents UcDecrypter1 As ucDecrypter
    Friend WithEvents UcRemoteBackupRestore1 As ucRemoteBackupRestore
    Friend WithEvents TabPage8 As TabPage
    Friend WithEvents UcSchemaCompare1 As ucSchemaCompare
End Class
