Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Finds SQL Server instances with the SQL Server Resolution Protocol (MC-SQLR), which the SQL
''' Server Browser answers on UDP port 1434.
''' </summary>
Public Class SqlDiscovery
    Implements IDisposable

#Region " Declarations "
    Public Class ServerFoundEventArgs
        Inherits EventArgs

        ' Properties
        Public ReadOnly Property DataSource() As String

        Public ReadOnly Property Properties() As Dictionary(Of String, String)

        ' Constructor
        Public Sub New(strDataSource As String, dicProperties As Dictionary(Of String, String))
            DataSource = strDataSource
            Properties = dicProperties
        End Sub
    End Class

    Public Event ServerDiscovered(sender As Object, e As ServerFoundEventArgs)
    Public Event ProbeComplete(sender As Object, e As EventArgs)

    Private Const BROWSER_PORT As Integer = 1434
    Private Const CLNT_BCAST_EX As Byte = &H2
    Private Const CLNT_UCAST_EX As Byte = &H3
    Private Const SVR_RESP As Byte = &H5
    ' Replies are read for this long after each request.
    Private Const LISTEN_MS As Integer = 3000

    Private m_sckClient As Socket
    Private m_blnDisposed As Boolean
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Asks every server at the broadcast address in My.Settings.DiscoveryBroadcastAddress.
    ''' </summary>
    Public Sub SendProbe()
        Send(CLNT_BCAST_EX, IPAddress.Parse(My.Settings.DiscoveryBroadcastAddress))
    End Sub

    ''' <summary>
    ''' Asks the one machine at ipaTarget for all its instances.
    ''' </summary>
    Public Sub SendProbe(ipaTarget As IPAddress)
        Send(CLNT_UCAST_EX, ipaTarget)
    End Sub
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Each request gets its own socket, which a background thread reads until LISTEN_MS has
    ''' passed and then closes.
    ''' </summary>
    Private Sub Send(bytRequest As Byte, ipaTarget As IPAddress)
        Dim sckClient As New Socket(ipaTarget.AddressFamily, SocketType.Dgram, ProtocolType.Udp)

        m_sckClient = sckClient
        sckClient.EnableBroadcast = True
        sckClient.SendTo(New Byte() {bytRequest}, New IPEndPoint(ipaTarget, BROWSER_PORT))

        Dim thdListen As New Thread(Sub() Listen(sckClient))
        thdListen.IsBackground = True
        thdListen.Start()
    End Sub

    Private Sub Listen(sckClient As Socket)
        Dim dtmEnd As DateTime = DateTime.Now.AddMilliseconds(LISTEN_MS)
        Dim bytReply(65535) As Byte
        Dim intRemaining As Integer = LISTEN_MS

        Try
            ' A timeout of 0 would wait forever, so the loop stops before it.
            Do While intRemaining > 0
                sckClient.ReceiveTimeout = intRemaining
                ReadReply(bytReply, sckClient.Receive(bytReply))
                intRemaining = CInt((dtmEnd - DateTime.Now).TotalMilliseconds)
            Loop
        Catch ex As SocketException
            ' The time ran out, or Dispose closed the socket
        Catch ex As ObjectDisposedException
            ' Dispose closed the socket
        End Try
        sckClient.Close()

        If Not m_blnDisposed Then
            RaiseEvent ProbeComplete(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' An SVR_RESP is 0x05, the data's length as a little-endian USHORT, then the data: one
    ''' record per instance ("ServerName;X;InstanceName;Y;...;tcp;1433;;"), each a list of
    ''' name;value pairs and ended by ";;".
    ''' </summary>
    Private Sub ReadReply(bytReply As Byte(), intReceived As Integer)
        If intReceived < 3 OrElse bytReply(0) <> SVR_RESP OrElse m_blnDisposed Then
            Exit Sub
        End If

        Dim intLength As Integer = Math.Min(bytReply(1) Or (CInt(bytReply(2)) << 8), intReceived - 3)
        Dim strData As String = Encoding.Default.GetString(bytReply, 3, intLength)

        For Each strRecord As String In strData.Split(New String() {";;"}, StringSplitOptions.RemoveEmptyEntries)
            Dim strParts As String() = strRecord.Split(";"c)
            Dim dicProperties As New Dictionary(Of String, String)
            Dim strInstance As String = Nothing

            For intIndex As Integer = 0 To strParts.Length - 2 Step 2
                dicProperties(strParts(intIndex)) = strParts(intIndex + 1)
            Next

            If dicProperties.ContainsKey("ServerName") Then
                Dim strDataSource As String = dicProperties("ServerName")

                ' The default instance, MSSQLSERVER, is reached by the server name alone.
                If dicProperties.TryGetValue("InstanceName", strInstance) AndAlso Not String.Equals(strInstance, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase) Then
                    strDataSource &= "\" & strInstance
                End If
                RaiseEvent ServerDiscovered(Me, New ServerFoundEventArgs(strDataSource, dicProperties))
            End If
        Next
    End Sub
#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Closes the socket of the last request, which ends its listening without ProbeComplete.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_blnDisposed = True
        If m_sckClient IsNot Nothing Then
            m_sckClient.Close()
        End If
    End Sub
#End Region

End Class
