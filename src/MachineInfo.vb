' Reports the machine name, the current user name and the first usable network adapter's hardware
' address as a colon-separated hex string.
Imports System.Net.NetworkInformation

Public Class MachineInfo
    Public Shared Function GetHostname() As String
        Return System.Environment.MachineName
    End Function

    Public Shared Function GetWindowsUser() As String
        Return System.Environment.UserName
    End Function

    Public Shared Function GetPrimaryMac() As String
        Try
            Dim interfaces = NetworkInterface.GetAllNetworkInterfaces()
            For Each networkInterface In interfaces
                ' Loopback and interfaces that are not up are skipped, so the first qualifying
                ' adapter in enumeration order wins.
                If networkInterface.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso networkInterface.OperationalStatus = OperationalStatus.Up Then
                    Dim addressBytes = networkInterface.GetPhysicalAddress().GetAddressBytes()
                    If addressBytes IsNot Nothing AndAlso addressBytes.Length > 0 Then
                        ' Each byte becomes two uppercase hex digits, so bytes 0, 26, 43 give
                        ' "00:1A:2B".
                        Return String.Join(":", addressBytes.Select(Function(b) b.ToString("X2")))
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        ' An empty string is returned both when no adapter qualifies and when the enumeration
        ' throws.
        Return ""
    End Function
End Class
