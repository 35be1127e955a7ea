<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucSchemaCompare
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.butSourceXmlBrowse = New System.Windows.Forms.Button()
        Me.txtSourceXmlFile = New System.Windows.Forms.TextBox()
        Me.rbSourceXml = New System.Windows.Forms.RadioButton()
        Me.rbSourceSql = New System.Windows.Forms.RadioButton()
        Me.csSource = New SQL_Server_Toolkit.ucConnectionString()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.csDest = New SQL_Server_Toolkit.ucConnectionString()
        Me.butCompare = New System.Windows.Forms.Button()
        Me.lvDifferences = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.butGenerate = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox2, 1, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(777, 266)
        Me.TableLayoutPanel1.TabIndex = 13
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.butSourceXmlBrowse)
        Me.GroupBox1.Controls.Add(Me.txtSourceXmlFile)
        Me.GroupBox1.Controls.Add(Me.rbSourceXml)
        Me.GroupBox1.Controls.Add(Me.rbSourceSql)
        Me.GroupBox1.Controls.Add(Me.csSource)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(385, 266)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Source"
        '
        'butSourceXmlBrowse
        '
        Me.butSourceXmlBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butSourceXmlBrowse.Enabled = False
        Me.butSourceXmlBrowse.Location = New System.Drawing.Point(304, 236)
        Me.butSourceXmlBrowse.Name = "butSourceXmlBrowse"
        Me.butSourceXmlBrowse.Size = New System.Drawing.Size(75, 23)
        Me.butSourceXmlBrowse.TabIndex = 4
        Me.butSourceXmlBrowse.Text = "Browse..."
        Me.butSourceXmlBrowse.UseVisualStyleBackColor = True
        '
        'txtSourceXmlFile
        '
        Me.txtSourceXmlFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSourceXmlFile.Enabled = False
        Me.txtSourceXmlFile.Location = New System.Drawing.Point(6, 239)
        Me.txtSourceXmlFile.Name = "txtSourceXmlFile"
        Me.txtSourceXmlFile.Size = New System.Drawing.Size(292, 20)
        Me.txtSourceXmlFile.TabIndex = 3
        '
        'rbSourceXml
        '
        Me.rbSourceXml.AutoSize = True
        Me.rbSourceXml.Location = New System.Drawing.Point(6, 216)
        Me.rbSourceXml.Name = "rbSourceXml"
        Me.rbSourceXml.Size = New System.Drawing.Size(89, 17)
        Me.rbSourceXml.TabIndex = 2
        Me.rbSourceXml.Text = "XML Schema"
        Me.rbSourceXml.UseVisualStyleBackColor = True
        '
        'rbSourceSql
        '
        Me.rbSourceSql.AutoSize = True
        Me.rbSourceSql.Checked = True
        Me.rbSourceSql.Location = New System.Drawing.Point(7, 20)
        Me.rbSourceSql.Name = "rbSourceSql"
        Me.rbSourceSql.Size = New System.Drawing.Size(80, 17)
        Me.rbSourceSql.TabIndex = 1
        Me.rbSourceSql.TabStop = True
        Me.rbSourceSql.Text = "SQL Server"
        Me.rbSourceSql.UseVisualStyleBackColor = True
        '
        'csSource
        '
        Me.csSource.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.csSource.ConnectionString = "Data Source=;Initial Catalog=;Integrated Security=True;Connect Timeout=15"
        Me.csSource.Location = New System.Drawing.Point(6, 48)
        Me.csSource.Name = "csSource"
        Me.csSource.ShowConnect = False
        Me.csSource.Size = New System.Drawing.Size(373, 162)
        Me.csSource.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.csDest)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox2.Location = New System.Drawing.Point(391, 0)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(386, 266)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Dest"
        '
        'csDest
        '
        Me.csDest.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.csDest.ConnectionString = "Data Source=;Initial Catalog=;Integrated Security=True;Connect Timeout=15"
        Me.csDest.Location = New System.Drawing.Point(6, 20)
        Me.csDest.Name = "csDest"
        Me.csDest.ShowConnect = False
        Me.csDest.Size = New System.Drawing.Size(374, 162)
        Me.csDest.TabIndex = 14
        '
        'butCompare
        '
        Me.butCompare.Dock = System.Windows.Forms.DockStyle.Top
        Me.butCompare.Location = New System.Drawing.Point(0, 266)
        Me.butCompare.Name = "butCompare"
        Me.butCompare.Size = New System.Drawing.Size(777, 23)
        Me.butCompare.TabIndex = 14
        Me.butCompare.Text = "Compare"
        Me.butCompare.UseVisualStyleBackColor = True
        '
        'lvDifferences
        '
        Me.lvDifferences.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
        Me.lvDifferences.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvDifferences.FullRowSelect = True
        Me.lvDifferences.Location = New System.Drawing.Point(0, 289)
        Me.lvDifferences.Name = "lvDifferences"
        Me.lvDifferences.Size = New System.Drawing.Size(777, 413)
        Me.lvDifferences.TabIndex = 15
        Me.lvDifferences.UseCompatibleStateImageBehavior = False
        Me.lvDifferences.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Object"
        Me.ColumnHeader1.Width = 217
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Change"
        Me.ColumnHeader2.Width = 150
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Source"
        Me.ColumnHeader3.Width = 177
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Dest"
        Me.ColumnHeader4.Width = 175
        '
        'butGenerate
        '
        Me.butGenerate.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.butGenerate.Enabled = False
        Me.butGenerate.Location = New System.Drawing.Point(0, 702)
        Me.butGenerate.Name = "butGenerate"
        Me.butGenerate.Size = New System.Drawing.Size(777, 23)
        Me.butGenerate.TabIndex = 16
        Me.butGenerate.Text = "Generate SQL..."
        Me.butGenerate.UseVisualStyleBackColor = True
        '
        'ucSchemaCompare
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lvDifferences)
        Me.Controls.Add(Me.butGenerate)
        Me.Controls.Add(Me.butCompare)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "ucSchemaCompare"
        Me.Size = New System.Drawing.Size(777, 725)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents csSource As SQL_Server_Toolkit.ucConnectionString
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents csDest As SQL_Server_Toolkit.ucConnectionString
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents butCompare As System.Windows.Forms.Button
    Friend WithEvents lvDifferences As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents butGenerate As System.Windows.Forms.Button
    Friend WithEvents butSourceXmlBrowse As System.Windows.Forms.Button
    Friend WithEvents txtSourceXmlFile As System.Windows.Forms.TextBox
    Friend WithEvents rbSourceXml As System.Windows.Forms.RadioButton
    Friend WithEvents rbSourceSql As System.Windows.Forms.RadioButton

End Class
