' Lets the user probe the network for SQL Server instances through a SqlDiscovery object and lists
' each reply in a tree view. A probe click clears the tree and disables the button.
' ServerDiscovered replies are added through AddServer, and ProbeComplete re-enables the button.
' Both updates may arrive off the UI thread, so each helper marshals itself back onto the
' control's thread.
Imports System.Net

Public Class ucServerDiscovery
    Private WithEvents m_sdDiscovery As New SqlDiscovery

    ''' <summary>
    ''' Disposing the WithEvents field and setting it to Nothing detaches its handlers when the
    ''' window handle goes away, so later discovery events no longer reach this control.
    ''' </summary>
    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        m_sdDiscovery.Dispose()
        m_sdDiscovery = Nothing
        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub butProbe_Click(sender As Object, e As EventArgs) Handles butProbe.Click
        Dim ipaTarget As IPAddress = IPAddress.Any

        SetProbeStatus(True)
        tvServers.Nodes.Clear()

        ' A target that parses as an IP address is probed directly. Otherwise, including when the
        ' box is empty, the parameterless SendProbe is used.
        If IPAddress.TryParse(txtTarget.Text, ipaTarget) Then
            m_sdDiscovery.SendProbe(ipaTarget)
        Else
            m_sdDiscovery.SendProbe()
        End If
    End Sub

    Private Sub m_sdDiscovery_ServerDiscovered(sender As Object, e As SqlDiscovery.ServerFoundEventArgs) Handles m_sdDiscovery.ServerDiscovered
        AddServer(e)
    End Sub

    Private Sub m_sdDiscovery_ProbeComplete(sender As Object, e As EventArgs) Handles m_sdDiscovery.ProbeComplete
        SetProbeStatus(False)
    End Sub

    Private Delegate Sub SetProbeStatusDelegate(blnProbing As Boolean)
    Private Sub SetProbeStatus(blnProbing As Boolean)
        If InvokeRequired Then
            ' Invoke waits until the button state is set, unlike AddServer's BeginInvoke, which
            ' returns at once.
            Invoke(New SetProbeStatusDelegate(AddressOf SetProbeStatus), blnProbing)
        Else
            butProbe.Enabled = Not blnProbing
        End If
    End Sub

    Private Delegate Sub AddServerDelegate(sfServer As SqlDiscovery.ServerFoundEventArgs)
    Private Sub AddServer(sfServer As SqlDiscovery.ServerFoundEventArgs)
        If tvServers.InvokeRequired Then
            tvServers.BeginInvoke(New AddServerDelegate(AddressOf AddServer), sfServer)
        Else
            Dim tnServer As TreeNode

            ' Servers are matched on DataSource text among top-level nodes only. A repeat reply
            ' from the same source is dropped, and its properties are not merged.
            For Each tnServer In tvServers.Nodes
                If tnServer.Text = sfServer.DataSource Then
                    'Already exists; return

                    Exit Sub
                End If
            Next

            tnServer = New TreeNode(sfServer.DataSource)

            For Each kvpProperty As KeyValuePair(Of String, String) In sfServer.Properties
                Dim tnChild As New TreeNode(kvpProperty.Key & " = " & kvpProperty.Value)

                tnServer.Nodes.Add(tnChild)
            Next

            tvServers.Nodes.Add(tnServer)
        End If
    End Sub
End Class
