<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucLocalBackupRestore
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
        Me.csConnection = New SQL_Server_Toolkit.ucConnectionString()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.butSave = New System.Windows.Forms.Button()
        Me.butLoad = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cbDrop = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'csConnection
        '
        Me.csConnection.ConnectionString = "Data Source=;Initial Catalog=;Integrated Security=True;Connect Timeout=15"
        Me.csConnection.Dock = System.Windows.Forms.DockStyle.Top
        Me.csConnection.Location = New System.Drawing.Point(0, 0)
        Me.csConnection.Name = "csConnection"
        Me.csConnection.ShowConnect = False
        Me.csConnection.Size = New System.Drawing.Size(557, 162)
        Me.csConnection.TabIndex = 0
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.butSave, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 162)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(557, 67)
        Me.TableLayoutPanel1.TabIndex = 11
        '
        'butSave
        '
        Me.butSave.Dock = System.Windows.Forms.DockStyle.Fill
        Me.butSave.Location = New System.Drawing.Point(0, 0)
        Me.butSave.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.butSave.Name = "butSave"
        Me.butSave.Size = New System.Drawing.Size(275, 67)
        Me.butSave.TabIndex = 0
        Me.butSave.Text = "Export database to file..."
        Me.butSave.UseVisualStyleBackColor = True
        '
        'butLoad
        '
        Me.butLoad.Dock = System.Windows.Forms.DockStyle.Fill
        Me.butLoad.Location = New System.Drawing.Point(0, 17)
        Me.butLoad.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.butLoad.Name = "butLoad"
        Me.butLoad.Size = New System.Drawing.Size(279, 50)
        Me.butLoad.TabIndex = 1
        Me.butLoad.Text = "Import database from file..."
        Me.butLoad.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.butLoad)
        Me.Panel1.Controls.Add(Me.cbDrop)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(278, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(279, 67)
        Me.Panel1.TabIndex = 12
        '
        'cbDrop
        '
        Me.cbDrop.AutoSize = True
        Me.cbDrop.Checked = True
        Me.cbDrop.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbDrop.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbDrop.Location = New System.Drawing.Point(0, 0)
        Me.cbDrop.Name = "cbDrop"
        Me.cbDrop.Size = New System.Drawing.Size(279, 17)
        Me.cbDrop.TabIndex = 2
        Me.cbDrop.Text = "Drop before restore"
        Me.cbDrop.UseVisualStyleBackColor = True
        '
        'ucLocalBackupRestore
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.csConnection)
        Me.Name = "ucLocalBackupRestore"
        Me.Size = New System.Drawing.Size(557, 229)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents csConnection As ucConnectionString
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents butSave As Button
    Friend WithEvents butLoad As Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents cbDrop As CheckBox
End Class
