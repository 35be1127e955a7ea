<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucConnectionString
	Inherits System.Windows.Forms.UserControl

	'UserControl overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If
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
		Me.lblPcsAuthenticationLabel = New System.Windows.Forms.Label()
		Me.cmbAuthentication = New System.Windows.Forms.ComboBox()
		Me.cmbServer = New System.Windows.Forms.ComboBox()
		Me.txtPassword = New System.Windows.Forms.TextBox()
		Me.txtUsername = New System.Windows.Forms.TextBox()
		Me.lblPcsDatastoreLabel = New System.Windows.Forms.Label()
		Me.butTest = New System.Windows.Forms.Button()
		Me.cmbDatastore = New System.Windows.Forms.ComboBox()
		Me.lblPcsServerLabel = New System.Windows.Forms.Label()
		Me.lblPcsUsernameLabel = New System.Windows.Forms.Label()
		Me.lblPcsPasswordLabel = New System.Windows.Forms.Label()
		Me.butConnect = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'lblPcsAuthenticationLabel
		'
		Me.lblPcsAuthenticationLabel.AutoSize = True
		Me.lblPcsAuthenticationLabel.Location = New System.Drawing.Point(3, 33)
		Me.lblPcsAuthenticationLabel.Name = "lblPcsAuthenticationLabel"
		Me.lblPcsAuthenticationLabel.Size = New System.Drawing.Size(78, 13)
		Me.lblPcsAuthenticationLabel.TabIndex = 13
		Me.lblPcsAuthenticationLabel.Text = "Authentication:"
		'
		'cmbAuthentication
		'
		Me.cmbAuthentication.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmbAuthentication.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbAuthentication.FormattingEnabled = True
		Me.cmbAuthentication.Items.AddRange(New Object() {"Windows Authentication", "SQL Server Authentication"})
		Me.cmbAuthentication.Location = New System.Drawing.Point(87, 30)
		Me.cmbAuthentication.Name = "cmbAuthentication"
		Me.cmbAuthentication.Size = New System.Drawing.Size(359, 21)
		Me.cmbAuthentication.TabIndex = 14
		'
		'cmbServer
		'
		Me.cmbServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmbServer.FormattingEnabled = True
		Me.cmbServer.Location = New System.Drawing.Point(87, 3)
		Me.cmbServer.Name = "cmbServer"
		Me.cmbServer.Size = New System.Drawing.Size(359, 21)
		Me.cmbServer.TabIndex = 12
		'
		'txtPassword
		'
		Me.txtPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtPassword.Location = New System.Drawing.Point(103, 83)
		Me.txtPassword.Name = "txtPassword"
		Me.txtPassword.Size = New System.Drawing.Size(343, 20)
		Me.txtPassword.TabIndex = 18
		Me.txtPassword.UseSystemPasswordChar = True
		'
		'txtUsername
		'
		Me.txtUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtUsername.Location = New System.Drawing.Point(103, 57)
		Me.txtUsername.Name = "txtUsername"
		Me.txtUsername.Size = New System.Drawing.Size(343, 20)
		Me.txtUsername.TabIndex = 16
		'
		'lblPcsDatastoreLabel
		'
		Me.lblPcsDatastoreLabel.AutoSize = True
		Me.lblPcsDatastoreLabel.Location = New System.Drawing.Point(3, 112)
		Me.lblPcsDatastoreLabel.Name = "lblPcsDatastoreLabel"
		Me.lblPcsDatastoreLabel.Size = New System.Drawing.Size(56, 13)
		Me.lblPcsDatastoreLabel.TabIndex = 19
		Me.lblPcsDatastoreLabel.Text = "Datastore:"
		'
		'butTest
		'
		Me.butTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.butTest.Location = New System.Drawing.Point(3, 136)
		Me.butTest.Name = "butTest"
		Me.butTest.Size = New System.Drawing.Size(113, 23)
		Me.butTest.TabIndex = 21
		Me.butTest.Text = "&Test Connection"
		Me.butTest.UseVisualStyleBackColor = True
		'
		'cmbDatastore
		'
		Me.cmbDatastore.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmbDatastore.FormattingEnabled = True
		Me.cmbDatastore.Location = New System.Drawing.Point(87, 109)
		Me.cmbDatastore.Name = "cmbDatastore"
		Me.cmbDatastore.Size = New System.Drawing.Size(359, 21)
		Me.cmbDatastore.TabIndex = 20
		'
		'lblPcsServerLabel
		'
		Me.lblPcsServerLabel.AutoSize = True
		Me.lblPcsServerLabel.Location = New System.Drawing.Point(3, 6)
		Me.lblPcsServerLabel.Name = "lblPcsServerLabel"
		Me.lblPcsServerLabel.Size = New System.Drawing.Size(70, 13)
		Me.lblPcsServerLabel.TabIndex = 11
		Me.lblPcsServerLabel.Text = "Server name:"
		'
		'lblPcsUsernameLabel
		'
		Me.lblPcsUsernameLabel.AutoSize = True
		Me.lblPcsUsernameLabel.Location = New System.Drawing.Point(19, 60)
		Me.lblPcsUsernameLabel.Name = "lblPcsUsernameLabel"
		Me.lblPcsUsernameLabel.Size = New System.Drawing.Size(36, 13)
		Me.lblPcsUsernameLabel.TabIndex = 15
		Me.lblPcsUsernameLabel.Text = "Login:"
		'
		'lblPcsPasswordLabel
		'
		Me.lblPcsPasswordLabel.AutoSize = True
		Me.lblPcsPasswordLabel.Location = New System.Drawing.Point(19, 86)
		Me.lblPcsPasswordLabel.Name = "lblPcsPasswordLabel"
		Me.lblPcsPasswordLabel.Size = New System.Drawing.Size(56, 13)
		Me.lblPcsPasswordLabel.TabIndex = 17
		Me.lblPcsPasswordLabel.Text = "Password:"
		'
		'butConnect
		'
		Me.butConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.butConnect.Location = New System.Drawing.Point(333, 136)
		Me.butConnect.Name = "butConnect"
		Me.butConnect.Size = New System.Drawing.Size(113, 23)
		Me.butConnect.TabIndex = 22
		Me.butConnect.Text = "&Connect"
		Me.butConnect.UseVisualStyleBackColor = True
		'
		'ucConnectionString
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.butConnect)
		Me.Controls.Add(Me.lblPcsAuthenticationLabel)
		Me.Controls.Add(Me.cmbAuthentication)
		Me.Controls.Add(Me.cmbServer)
		Me.Controls.Add(Me.txtPassword)
		Me.Controls.Add(Me.txtUsername)
		Me.Controls.Add(Me.lblPcsDatastoreLabel)
		Me.Controls.Add(Me.butTest)
		Me.Controls.Add(Me.cmbDatastore)
		Me.Controls.Add(Me.lblPcsServerLabel)
		Me.Controls.Add(Me.lblPcsUsernameLabel)
		Me.Controls.Add(Me.lblPcsPasswordLabel)
		Me.Name = "ucConnectionString"
		Me.Size = New System.Drawing.Size(449, 162)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

	Private WithEvents lblPcsAuthenticationLabel As Label
	Private WithEvents cmbAuthentication As ComboBox
	Private WithEvents cmbServer As ComboBox
	Private WithEvents txtPassword As TextBox
	Private WithEvents txtUsername As TextBox
	Private WithEvents lblPcsDatastoreLabel As Label
	Private WithEvents butTest As Button
	Private WithEvents cmbDatastore As ComboBox
	Private WithEvents lblPcsServerLabel As Label
	Private WithEvents lblPcsUsernameLabel As Label
	Private WithEvents lblPcsPasswordLabel As Label
	Private WithEvents butConnect As Button

End Class
