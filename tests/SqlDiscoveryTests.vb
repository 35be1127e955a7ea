
''' <summary>
''' Checks that a unicast discovery probe raises one ServerDiscovered per instance in the reply and
''' then ProbeComplete. The test binds a UDP socket on the loopback port and reads the probe. It
''' answers with a hand-built reply, waits for completion, and afterwards compares the data sources
''' and "tcp" values that the handlers collected.
''' </summary>
Public Class SqlDiscoveryTests
    ''' <summary>
    ''' A responder on 127.0.0.1:1434, the protocol's fixed port, answers one CLNT_UCAST_EX with
    ''' two instances: the default one and a named one.
    ''' </summary>
    <Fact>
    Public Sub UnicastProbeRaisesOneEventPerInstanceThenProbeComplete()
        Dim lstSources As New List(Of String)
        Dim lstPorts As New List(Of String)
        Dim mreComplete As New ManualResetEvent(False)

        Using ucServer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434)), sdDiscovery As New SqlDiscovery()
            AddHandler sdDiscovery.ServerDiscovered, Sub(sender, e)
                                                         lstSources.Add(e.DataSource)
                                                         lstPorts.Add(e.Properties("tcp"))
                                                     End Sub
            AddHandler sdDiscovery.ProbeComplete, Sub(sender, e) mreComplete.Set()

            sdDiscovery.SendProbe(IPAddress.Loopback)

            Dim ipeClient As New IPEndPoint(IPAddress.Any, 0)
            ucServer.Client.ReceiveTimeout = 5000
            ' The timeout makes Receive throw after 5 s instead of blocking forever if no probe
            ' arrives.
            Assert.Equal(New Byte() {&H3}, ucServer.Receive(ipeClient))

            Dim bytData As Byte() = Encoding.ASCII.GetBytes("ServerName;HOST;InstanceName;MSSQLSERVER;IsClustered;No;Version;16.0.1000.6;tcp;1433;;" &
                                                            "ServerName;HOST;InstanceName;SQLEXPRESS;IsClustered;No;Version;16.0.1000.6;tcp;50000;;")
            ' The header is 0x05 followed by the payload length as little-endian 16 bits. Each
            ' record here is 86 bytes, so 172 gives &HAC, &H00.
            Dim lstReply As New List(Of Byte) From {&H5, CByte(bytData.Length And &HFF), CByte(bytData.Length >> 8)}
            lstReply.AddRange(bytData)
            ucServer.Send(lstReply.ToArray(), lstReply.Count, ipeClient)

            ' Waiting inside Using keeps both sockets open until every event has fired, so the
            ' lists are complete when checked.
            Assert.True(mreComplete.WaitOne(10000))
        End Using

        ' MSSQLSERVER is expected to appear as the bare server name, and a named instance as
        ' server\instance.
        Assert.Equal(New String() {"HOST", "HOST\SQLEXPRESS"}, lstSources.ToArray())
        Assert.Equal(New String() {"1433", "50000"}, lstPorts.ToArray())
    End Sub
End Class
