<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucSqlExecutor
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
        Me.tcTabs = New System.Windows.Forms.TabControl()
        Me.csConnection = New SQL_Server_Toolkit.ucConnectionString()
        Me.SuspendLayout()
        '
        'tcTabs
        '
        Me.tcTabs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcTabs.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed
        Me.tcTabs.Enabled = False
        Me.tcTabs.Location = New System.Drawing.Point(0, 168)
        Me.tcTabs.Name = "tcTabs"
        Me.tcTabs.SelectedIndex = 0
        Me.tcTabs.Size = New System.Drawing.Size(953, 477)
        Me.tcTabs.TabIndex = 1
        '
        'csConnection
        '
        Me.csConnection.ConnectionString = "Data Source=;Initial Catalog=;Integrated Security=True;Connect Timeout=15"
        Me.csConnection.Dock = System.Windows.Forms.DockStyle.Top
        Me.csConnection.Location = New System.Drawing.Point(0, 0)
        Me.csConnection.Name = "csConnection"
        Me.csConnection.Size = New System.Drawing.Size(953, 162)
        Me.csConnection.TabIndex = 0
        '
        'ucSqlExecutor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tcTabs)
        Me.Controls.Add(Me.csConnection)
        Me.Name = "ucSqlExecutor"
        Me.Size = New System.Drawing.Size(953, 645)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents csConnection As SQL_Server_Toolkit.ucConnectionString
    Friend WithEvents tcTabs As System.Windows.Forms.TabControl

End Class
