<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucSchemaUpdate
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
        Me.tlpButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.butGenerate = New System.Windows.Forms.Button()
        Me.butApply = New System.Windows.Forms.Button()
        Me.csConnection = New SQL_Server_Toolkit.ucConnectionString()
        Me.tlpButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlpButtons
        '
        Me.tlpButtons.ColumnCount = 2
        Me.tlpButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.Controls.Add(Me.butGenerate, 0, 0)
        Me.tlpButtons.Controls.Add(Me.butApply, 1, 0)
        Me.tlpButtons.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpButtons.Location = New System.Drawing.Point(0, 162)
        Me.tlpButtons.Name = "tlpButtons"
        Me.tlpButtons.RowCount = 1
        Me.tlpButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.Size = New System.Drawing.Size(448, 58)
        Me.tlpButtons.TabIndex = 12
        '
        'butGenerate
        '
        Me.butGenerate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.butGenerate.Location = New System.Drawing.Point(0, 0)
        Me.butGenerate.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.butGenerate.Name = "butGenerate"
        Me.butGenerate.Size = New System.Drawing.Size(221, 58)
        Me.butGenerate.TabIndex = 0
        Me.butGenerate.Text = "Generate schema file..."
        Me.butGenerate.UseVisualStyleBackColor = True
        '
        'butApply
        '
        Me.butApply.Dock = System.Windows.Forms.DockStyle.Fill
        Me.butApply.Location = New System.Drawing.Point(227, 0)
        Me.butApply.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.butApply.Name = "butApply"
        Me.butApply.Size = New System.Drawing.Size(221, 58)
        Me.butApply.TabIndex = 1
        Me.butApply.Text = "Apply schema file..."
        Me.butApply.UseVisualStyleBackColor = True
        '
        'csConnection
        '
        Me.csConnection.ConnectionString = "Data Source=;Initial Catalog=;Integrated Security=True;Connect Timeout=15"
        Me.csConnection.Dock = System.Windows.Forms.DockStyle.Top
        Me.csConnection.Location = New System.Drawing.Point(0, 0)
        Me.csConnection.Name = "csConnection"
        Me.csConnection.ShowConnect = False
        Me.csConnection.Size = New System.Drawing.Size(448, 162)
        Me.csConnection.TabIndex = 0
        '
        'ucSchemaUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tlpButtons)
        Me.Controls.Add(Me.csConnection)
        Me.Name = "ucSchemaUpdate"
        Me.Size = New System.Drawing.Size(448, 220)
        Me.tlpButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents csConnection As ucConnectionString
    Friend WithEvents tlpButtons As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents butGenerate As System.Windows.Forms.Button
    Friend WithEvents butApply As System.Windows.Forms.Button

End Class
