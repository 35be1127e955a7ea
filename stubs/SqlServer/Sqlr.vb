' Stand-in for Microsoft SQL Server: the SQL Server Resolution Protocol (what SQL Browser answers) on UDP 127.0.0.1:1434.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>Answers CLNT_BCAST_EX, CLNT_UCAST_EX and CLNT_UCAST_INST with the default instance's tcp port, CLNT_UCAST_DAC with its admin port.</summary>
Public Class Sqlr
    Public Shared Sub Start(strServerName As String, intPort As Integer, intDacPort As Integer)
        ' Bound to loopback only, whereas SQL Server Browser answers on UDP 1434 on every address.
        ' Each reply names the one default instance with a fixed version string, where the real
        ' service lists each installed instance.
        Dim ucSocket As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Dim abInstance As Byte() = Encoding.ASCII.GetBytes("ServerName;" & strServerName & ";InstanceName;MSSQLSERVER;IsClustered;No;Version;15.0.2000.5;tcp;" & intPort & ";;")
        Dim abServer As Byte() = New Byte() {5, abInstance.Length And 255, abInstance.Length >> 8}.Concat(abInstance).ToArray()
        Dim abDac As Byte() = {5, 6, 0, 1, intDacPort And 255, intDacPort >> 8}
        Dim thrListen As New Thread(Sub()
                                        Do
                                            Try
                                                Dim ipRemote As IPEndPoint = Nothing
                                                Dim abRequest As Byte() = ucSocket.Receive(ipRemote)
                                                Dim abReply As Byte() = Nothing
                                                Select Case abRequest(0)
                                                    Case 2, 3 : abReply = abServer
                                                    Case 4 : If IsOurs(abRequest, 1) Then abReply = abServer
                                                    Case &HF : If abRequest.Length > 1 AndAlso abRequest(1) = 1 AndAlso IsOurs(abRequest, 2) Then abReply = abDac
                                                End Select
                                                If abReply IsNot Nothing Then ucSocket.Send(abReply, abReply.Length, ipRemote)
                                            Catch ex As SocketException
                                            End Try
                                        Loop
                                    End Sub) With {.IsBackground = True}
        thrListen.Start()
    End Sub

    ''' <summary>Whether the request's null-terminated instance name is empty or the default instance's.</summary>
    Private Shared Function IsOurs(abRequest As Byte(), intStart As Integer) As Boolean
        Dim strInstance As String = Encoding.ASCII.GetString(abRequest, intStart, abRequest.Length - intStart).TrimEnd(ChrW(0))
        Return strInstance = "" OrElse String.Equals(strInstance, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
