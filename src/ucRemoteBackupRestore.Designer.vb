<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucRemoteBackupRestore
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucRemoteBackupRestore))
        Me.scFiles = New System.Windows.Forms.SplitContainer()
        Me.lbDrives = New System.Windows.Forms.ListBox()
        Me.lvFiles = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ilImages = New System.Windows.Forms.ImageList(Me.components)
        Me.csConnection = New SQL_Server_Toolkit.ucConnectionString()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFile = New System.Windows.Forms.TextBox()
        Me.tlpButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.butBackup = New System.Windows.Forms.Button()
        Me.butRestore = New System.Windows.Forms.Button()
        CType(Me.scFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scFiles.Panel1.SuspendLayout()
        Me.scFiles.Panel2.SuspendLayout()
        Me.scFiles.SuspendLayout()
        Me.tlpButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'scFiles
        '
        Me.scFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.scFiles.Enabled = False
        Me.scFiles.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.scFiles.Location = New System.Drawing.Point(3, 194)
        Me.scFiles.Name = "scFiles"
        '
        'scFiles.Panel1
        '
        Me.scFiles.Panel1.Controls.Add(Me.lbDrives)
        '
        'scFiles.Panel2
        '
        Me.scFiles.Panel2.Controls.Add(Me.lvFiles)
        Me.scFiles.Size = New System.Drawing.Size(645, 210)
        Me.scFiles.SplitterDistance = 217
        Me.scFiles.TabIndex = 1
        '
        'lbDrives
        '
        Me.lbDrives.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbDrives.FormattingEnabled = True
        Me.lbDrives.IntegralHeight = False
        Me.lbDrives.Location = New System.Drawing.Point(0, 0)
        Me.lbDrives.Name = "lbDrives"
        Me.lbDrives.Size = New System.Drawing.Size(217, 210)
        Me.lbDrives.TabIndex = 0
        '
        'lvFiles
        '
        Me.lvFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.lvFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvFiles.Location = New System.Drawing.Point(0, 0)
        Me.lvFiles.Name = "lvFiles"
        Me.lvFiles.Size = New System.Drawing.Size(424, 210)
        Me.lvFiles.SmallImageList = Me.ilImages
        Me.lvFiles.TabIndex = 0
        Me.lvFiles.UseCompatibleStateImageBehavior = False
        Me.lvFiles.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Name"
        Me.ColumnHeader1.Width = 405
        '
        'ilImages
        '
        Me.ilImages.ImageStream = CType(resources.GetObject("ilImages.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ilImages.TransparentColor = System.Drawing.Color.Transparent
        Me.ilImages.Images.SetKeyName(0, "Folder.ico")
        Me.ilImages.Images.SetKeyName(1, "Document.ico")
        '
        'csConnection
        '
        Me.csConnection.ConnectionString = "Data Source=;Initial Catalog=;Integrated Security=True;Connect Timeout=15"
        Me.csConnection.Dock = System.Windows.Forms.DockStyle.Top
        Me.csConnection.Location = New System.Drawing.Point(0, 0)
        Me.csConnection.Name = "csConnection"
        Me.csConnection.Size = New System.Drawing.Size(651, 162)
        Me.csConnection.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 171)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Backup File:"
        '
        'txtFile
        '
        Me.txtFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFile.Location = New System.Drawing.Point(75, 168)
        Me.txtFile.Name = "txtFile"
        Me.txtFile.Size = New System.Drawing.Size(573, 20)
        Me.txtFile.TabIndex = 3
        '
        'tlpButtons
        '
        Me.tlpButtons.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpButtons.ColumnCount = 2
        Me.tlpButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.Controls.Add(Me.butBackup, 0, 0)
        Me.tlpButtons.Controls.Add(Me.butRestore, 1, 0)
        Me.tlpButtons.Location = New System.Drawing.Point(3, 410)
        Me.tlpButtons.Name = "tlpButtons"
        Me.tlpButtons.RowCount = 1
        Me.tlpButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.Size = New System.Drawing.Size(645, 51)
        Me.tlpButtons.TabIndex = 13
        '
        'butBackup
        '
        Me.butBackup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.butBackup.Enabled = False
        Me.butBackup.Location = New System.Drawing.Point(0, 0)
        Me.butBackup.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.butBackup.Name = "butBackup"
        Me.butBackup.Size = New System.Drawing.Size(319, 51)
        Me.butBackup.TabIndex = 0
        Me.butBackup.Text = "Backup"
        Me.butBackup.UseVisualStyleBackColor = True
        '
        'butRestore
        '
        Me.butRestore.Dock = System.Windows.Forms.DockStyle.Fill
        Me.butRestore.Enabled = False
        Me.butRestore.Location = New System.Drawing.Point(325, 0)
        Me.butRestore.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.butRestore.Name = "butRestore"
        Me.butRestore.Size = New System.Drawing.Size(320, 51)
        Me.butRestore.TabIndex = 1
        Me.butRestore.Text = "Restore"
        Me.butRestore.UseVisualStyleBackColor = True
        '
        'ucRemoteBackupRestore
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tlpButtons)
        Me.Controls.Add(Me.txtFile)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.scFiles)
        Me.Controls.Add(Me.csConnection)
        Me.Name = "ucRemoteBackupRestore"
        Me.Size = New System.Drawing.Size(651, 464)
        Me.scFiles.Panel1.ResumeLayout(False)
        Me.scFiles.Panel2.ResumeLayout(False)
        CType(Me.scFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scFiles.ResumeLayout(False)
        Me.tlpButtons.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents csConnection As ucConnectionString
    Friend WithEvents scFiles As System.Windows.Forms.SplitContainer
    Friend WithEvents lbDrives As System.Windows.Forms.ListBox
    Friend WithEvents lvFiles As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ilImages As System.Windows.Forms.ImageList
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents tlpButtons As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents butBackup As System.Windows.Forms.Button
    Friend WithEvents butRestore As System.Windows.Forms.Button

End Class
