' A Windows Forms user control for choosing a SQL Server, an authentication mode, credentials and
' a database, which it turns into connection strings and can also read back from one. The server
' list fills from a discovery object. Its ServerDiscovered events are moved onto the UI thread and
' added to a binding list that is bound to the server combo. The database list is fetched only
' when its drop-down opens, by querying master, and is kept until the server text changes.
' Authentication index 1 means user name and password, and index 0 means integrated security.
Imports System.ComponentModel
Imports System.Data.SqlClient

<Designer(GetType(ucConnectionString.ucConnectionStringDesigner))> _
<DefaultEvent("ConnectClicked")> _
Public Class ucConnectionString

	''' <summary>
	''' Allows resizing only from the left and right edges, because SetBoundsCore fixes the height.
	''' </summary>
	Friend Class ucConnectionStringDesigner
		Inherits System.Windows.Forms.Design.ControlDesigner
		Public Sub New()
			MyBase.AutoResizeHandles = True
		End Sub
		Public Overrides ReadOnly Property SelectionRules() As System.Windows.Forms.Design.SelectionRules
			Get
				Return System.Windows.Forms.Design.SelectionRules.Visible Or System.Windows.Forms.Design.SelectionRules.Moveable Or System.Windows.Forms.Design.SelectionRules.LeftSizeable Or System.Windows.Forms.Design.SelectionRules.RightSizeable
			End Get
		End Property
	End Class

	''' <summary>
	''' Set only after a probe is sent without an exception, so a failed probe is retried on the
	''' next drop-down.
	''' </summary>
	Private m_blnServersPopulated As Boolean = False
	''' <summary>
	''' Cleared on every server edit, so the next database drop-down queries again.
	''' </summary>
	Private m_blnDatastoresValid As Boolean = False
	Private WithEvents m_sdDiscovery As New SqlDiscovery
	''' <summary>
	''' Set as the server combo's DataSource in Load; AddServer appends to it without duplicates.
	''' </summary>
	Private m_blServers As New BindingList(Of String)

	Public Event ConnectClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)

	<Browsable(False)>
	Public Property ConnectionString() As String
		Get
			Dim scb As New SqlConnectionStringBuilder

			' The admin prefix is added only here and in ConnectionStringMaster, never in
			' PopulateDataStores or TestConnection.
			If UseAdmin Then
				scb.DataSource = "admin:" + cmbServer.Text
			Else
				scb.DataSource = cmbServer.Text
			End If
			If cmbAuthentication.SelectedIndex = 1 Then
				scb.IntegratedSecurity = False
				scb.UserID = txtUsername.Text
				scb.Password = txtPassword.Text
			Else
				scb.IntegratedSecurity = True
			End If
			scb.InitialCatalog = cmbDatastore.Text
			scb.ConnectTimeout = 15

			Return scb.ConnectionString
		End Get
		Set(value As String)
			' Setting the combo and text boxes below fires their change handlers, so the database
			' list is cleared and the credential boxes are enabled or disabled to match.
			Dim scbInput As New SqlConnectionStringBuilder(value)

			' Strips the six-character prefix, so "admin:SRV1" shows as "SRV1"; UseAdmin itself is
			' left unchanged.
			If (scbInput.DataSource.StartsWith("admin:", StringComparison.OrdinalIgnoreCase)) Then
				cmbServer.Text = scbInput.DataSource.Substring(6)
			Else
				cmbServer.Text = scbInput.DataSource
			End If
			If (Not scbInput.IntegratedSecurity) Then
				cmbAuthentication.SelectedIndex = 1
			Else
				cmbAuthentication.SelectedIndex = 0
			End If
			' A string that uses integrated security has empty UserID and Password, which clears
			' both boxes.
			txtUsername.Text = scbInput.UserID
			txtPassword.Text = scbInput.Password
			cmbDatastore.Text = scbInput.InitialCatalog
		End Set
	End Property

	''' <summary>
	''' Built the same way as ConnectionString but without InitialCatalog, so the connection opens
	''' in the login's default database.
	''' </summary>
	Public ReadOnly Property ConnectionStringMaster() As String
		Get
			Dim scb As New SqlConnectionStringBuilder

			If UseAdmin Then
				scb.DataSource = "admin:" + cmbServer.Text
			Else
				scb.DataSource = cmbServer.Text
			End If
			If cmbAuthentication.SelectedIndex = 1 Then
				scb.IntegratedSecurity = False
				scb.UserID = txtUsername.Text
				scb.Password = txtPassword.Text
			Else
				scb.IntegratedSecurity = True
			End If
			scb.ConnectTimeout = 15

			Return scb.ConnectionString
		End Get
	End Property

	Public ReadOnly Property Database() As String
		Get
			Return cmbDatastore.Text
		End Get
	End Property

	<Category("Appearance")>
	<DefaultValue(True)>
	Public Property ShowConnect() As Boolean
		Get
			Return butConnect.Visible
		End Get
		Set(ByVal value As Boolean)
			butConnect.Visible = value
		End Set
	End Property

	Private _UseAdmin As Boolean
	<Category("Data")>
	<DefaultValue(False)>
	Public Property UseAdmin() As Boolean
		Get
			Return _UseAdmin
		End Get
		Set(ByVal value As Boolean)
			_UseAdmin = value
		End Set
	End Property

	Private Sub ucConnectionString_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		cmbServer.DataSource = m_blServers
	End Sub

	Protected Overrides Sub OnHandleDestroyed(ByVal e As System.EventArgs)
		' Discovery is released with the window handle rather than in Dispose, but kept while the
		' handle is only recreated.
		If (m_sdDiscovery IsNot Nothing) AndAlso Not RecreatingHandle Then
			m_sdDiscovery.Dispose()
		End If
		MyBase.OnHandleDestroyed(e)
	End Sub

	Private Sub butConnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butConnect.Click
		RaiseEvent ConnectClicked(Me, EventArgs.Empty)
	End Sub

	Protected Overrides Sub SetBoundsCore(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal specified As System.Windows.Forms.BoundsSpecified)
		' Every requested height is replaced by 162, so layout or designer changes can only affect
		' position and width.
		height = 162
		MyBase.SetBoundsCore(x, y, width, height, specified)
	End Sub

	Private Sub cmbServer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbServer.TextChanged
		m_blnDatastoresValid = False
		cmbDatastore.Items.Clear()
	End Sub

	Private Sub cmbAuthentication_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbAuthentication.SelectedIndexChanged
		txtUsername.Enabled = cmbAuthentication.SelectedIndex = 1
		txtPassword.Enabled = cmbAuthentication.SelectedIndex = 1
	End Sub

	''' <summary>
	''' A failed probe is ignored and left unflagged. Servers arrive later through ServerDiscovered
	''' rather than from this call.
	''' </summary>
	Private Sub cmbServer_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbServer.DropDown
		If Not m_blnServersPopulated Then
			Try
				m_sdDiscovery.SendProbe()
				m_blnServersPopulated = True
			Catch ex As Exception
				' ignore errors
			End Try
		End If
	End Sub

	Private Sub cmbDatastore_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDatastore.DropDown
		' Queries only when a server is named and, for authentication index 1, both user name and
		' password are filled in, and only while no list is cached.
		If (cmbServer.Text.Length > 0) AndAlso (cmbAuthentication.SelectedIndex <> 1 OrElse ((txtUsername.Text.Length > 0) AndAlso (txtPassword.Text.Length > 0))) AndAlso (Not (m_blnDatastoresValid)) Then
			Cursor = Cursors.WaitCursor
			Try
				PopulateDataStores()
				m_blnDatastoresValid = True
			Catch ex As Exception
				' ignore errors
			Finally
				Cursor = Cursors.Default
			End Try
		End If
	End Sub

	Private Sub butTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butTest.Click
		TestConnection()
	End Sub

	Private Sub m_sdDiscovery_ServerDiscovered(ByVal sender As Object, ByVal e As SqlDiscovery.ServerFoundEventArgs) Handles m_sdDiscovery.ServerDiscovered
		' Discovery events may be raised on another thread, and the binding list feeds a bound
		' control, so the add is posted to the UI thread.
		If (Me.InvokeRequired) Then
			BeginInvoke(Sub()
							AddServer(e.DataSource)
						End Sub)
		Else
			AddServer(e.DataSource)
		End If
	End Sub

	''' <summary>
	''' Compares each entry with the string = operator and returns at the first match, so the same
	''' data source reported twice is listed once.
	''' </summary>
	Private Sub AddServer(ByVal strDataSource As String)
		For Each source As String In m_blServers
			If (source = strDataSource) Then
				Return
			End If
		Next
		m_blServers.Add(strDataSource)
	End Sub

	Private Sub PopulateDataStores()
		' Connects to the server without an initial catalog and without the admin prefix, using
		' the same credentials logic as ConnectionString.
		Dim scb As New SqlConnectionStringBuilder

		scb.DataSource = cmbServer.Text
		If cmbAuthentication.SelectedIndex = 1 Then
			scb.IntegratedSecurity = False
			scb.UserID = txtUsername.Text
			scb.Password = txtPassword.Text
		Else
			scb.IntegratedSecurity = True
		End If
		scb.ConnectTimeout = 15

		Using connection As New SqlConnection(scb.ConnectionString)
			connection.Open()
			Using command As New SqlCommand("SELECT name FROM master..sysdatabases", connection)
				' One second applies to the query only; opening the connection is governed by the
				' 15-second ConnectTimeout.
				command.CommandTimeout = 1
				Dim reader As SqlDataReader = command.ExecuteReader()
				While reader.Read()
					' Appends to whatever is already in the list; cmbServer_TextChanged is what
					' empties it.
					cmbDatastore.Items.Add(reader.Item("name"))
				End While
				reader.Close()
			End Using
		End Using
	End Sub

	''' <summary>
	''' Checks the fields in on-screen order and stops at the first empty one, showing a message and
	''' focusing it. Unlike ConnectionString, a database name is required here.
	''' </summary>
	Private Sub TestConnection()
		If cmbServer.Text.Length = 0 Then
			MsgBox("Please select a server.", MsgBoxStyle.Critical, "Test Connection")
			cmbServer.Focus()
			Return
		End If
		If txtUsername.Text.Length = 0 And cmbAuthentication.SelectedIndex = 1 Then
			MsgBox("Please enter a username.", MsgBoxStyle.Critical, "Test Connection")
			txtUsername.Focus()
			Return
		End If
		If txtPassword.Text.Length = 0 And cmbAuthentication.SelectedIndex = 1 Then
			MsgBox("Please enter a password.", MsgBoxStyle.Critical, "Test Connection")
			txtPassword.Focus()
			Return
		End If
		If cmbDatastore.Text.Length = 0 Then
			MsgBox("Please select a data store.", MsgBoxStyle.Critical, "Test Connection")
			cmbDatastore.Focus()
			Return
		End If

		Cursor = Cursors.WaitCursor
		Try
			Dim scb As New SqlConnectionStringBuilder

			scb.DataSource = cmbServer.Text
			' User name and password are copied even for integrated security; IntegratedSecurity
			' is set from index 0 below.
			scb.UserID = txtUsername.Text
			scb.Password = txtPassword.Text
			scb.InitialCatalog = cmbDatastore.Text
			scb.IntegratedSecurity = (cmbAuthentication.SelectedIndex = 0)
			scb.ConnectTimeout = 15

			Using connection As New SqlConnection(scb.ConnectionString)
				connection.Open()
			End Using
			MsgBox("Connection successful!", MsgBoxStyle.OkOnly, "Test Connection")
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Critical, "Test Connection")
		End Try
		' Runs after both success and a caught failure, because the Catch handles every exception.
		Cursor = Cursors.Default
	End Sub
End Class
