<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucSqlExecutorTab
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
        Me.scContainer = New System.Windows.Forms.SplitContainer()
        Me.txtQuery = New System.Windows.Forms.TextBox()
        Me.lblQuerying = New System.Windows.Forms.Label()
        Me.tcOutput = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.txtMessages = New System.Windows.Forms.TextBox()
        Me.butExecute = New System.Windows.Forms.Button()
        CType(Me.scContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scContainer.Panel1.SuspendLayout()
        Me.scContainer.Panel2.SuspendLayout()
        Me.scContainer.SuspendLayout()
        Me.tcOutput.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'scContainer
        '
        Me.scContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scContainer.Location = New System.Drawing.Point(0, 0)
        Me.scContainer.Name = "scContainer"
        Me.scContainer.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scContainer.Panel1
        '
        Me.scContainer.Panel1.Controls.Add(Me.txtQuery)
        '
        'scContainer.Panel2
        '
        Me.scContainer.Panel2.Controls.Add(Me.lblQuerying)
        Me.scContainer.Panel2.Controls.Add(Me.tcOutput)
        Me.scContainer.Panel2.Controls.Add(Me.butExecute)
        Me.scContainer.Size = New System.Drawing.Size(1131, 666)
        Me.scContainer.SplitterDistance = 332
        Me.scContainer.TabIndex = 2
        '
        'txtQuery
        '
        Me.txtQuery.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtQuery.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtQuery.Location = New System.Drawing.Point(0, 0)
        Me.txtQuery.Multiline = True
        Me.txtQuery.Name = "txtQuery"
        Me.txtQuery.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtQuery.Size = New System.Drawing.Size(1131, 332)
        Me.txtQuery.TabIndex = 0
        '
        'lblQuerying
        '
        Me.lblQuerying.AutoSize = True
        Me.lblQuerying.Location = New System.Drawing.Point(81, 7)
        Me.lblQuerying.Name = "lblQuerying"
        Me.lblQuerying.Size = New System.Drawing.Size(58, 13)
        Me.lblQuerying.TabIndex = 1
        Me.lblQuerying.Text = "Querying..."
        Me.lblQuerying.Visible = False
        '
        'tcOutput
        '
        Me.tcOutput.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcOutput.Controls.Add(Me.TabPage1)
        Me.tcOutput.Location = New System.Drawing.Point(0, 31)
        Me.tcOutput.Name = "tcOutput"
        Me.tcOutput.SelectedIndex = 0
        Me.tcOutput.Size = New System.Drawing.Size(1131, 299)
        Me.tcOutput.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.txtMessages)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(1123, 273)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Messages"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'txtMessages
        '
        Me.txtMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessages.Location = New System.Drawing.Point(3, 3)
        Me.txtMessages.Multiline = True
        Me.txtMessages.Name = "txtMessages"
        Me.txtMessages.Size = New System.Drawing.Size(1117, 267)
        Me.txtMessages.TabIndex = 0
        '
        'butExecute
        '
        Me.butExecute.Location = New System.Drawing.Point(0, 2)
        Me.butExecute.Name = "butExecute"
        Me.butExecute.Size = New System.Drawing.Size(75, 23)
        Me.butExecute.TabIndex = 0
        Me.butExecute.Text = "Execute"
        Me.butExecute.UseVisualStyleBackColor = True
        '
        'ucSqlExecutorTab
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.scContainer)
        Me.Name = "ucSqlExecutorTab"
        Me.Size = New System.Drawing.Size(1131, 666)
        Me.scContainer.Panel1.ResumeLayout(False)
        Me.scContainer.Panel1.PerformLayout()
        Me.scContainer.Panel2.ResumeLayout(False)
        Me.scContainer.Panel2.PerformLayout()
        CType(Me.scContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scContainer.ResumeLayout(False)
        Me.tcOutput.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents scContainer As System.Windows.Forms.SplitContainer
    Private WithEvents txtQuery As System.Windows.Forms.TextBox
    Private WithEvents lblQuerying As System.Windows.Forms.Label
    Private WithEvents tcOutput As System.Windows.Forms.TabControl
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents txtMessages As System.Windows.Forms.TextBox
    Private WithEvents butExecute As System.Windows.Forms.Button

End Class
