' Stand-in for the licence toolkit's lmhostid. "lmhostid -n" prints this machine's host ids: the
' physical addresses of its network adapters, in quotes when there are several, as SetServerHostID
' reads them.
Imports System.Net.NetworkInformation

Module lmhostid

    Sub Main()
        Dim hostIDs As New List(Of String)
        Dim strMac As String

        For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            strMac = nic.GetPhysicalAddress().ToString().ToLower()
            If nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso strMac.Trim("0"c) <> "" _
                AndAlso Not hostIDs.Contains(strMac) Then
                hostIDs.Add(strMac)
            End If
        Next

        If hostIDs.Count > 1 Then
            Console.WriteLine(Chr(34) & String.Join(" ", hostIDs) & Chr(34))
        Else
            Console.WriteLine(String.Join(" ", hostIDs))
        End If
    End Sub

End Module
