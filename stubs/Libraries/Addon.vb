' Stand-in for the outside Addon library: CheckMac reads this machine's MAC address for the
' licence check, and Sleeping stands for the part that powers the machine off.
Imports System.Net.NetworkInformation

Namespace Addon

    Public Class CheckMac
        ''' <summary>
        ''' The MAC address of the first interface that is up, not loopback and has an address, as
        ''' XX-XX-XX-XX-XX-XX. Never empty and never throws, so the licence check cannot pass by it.
        ''' </summary>
        Public Function GetMac() As String
            Try
                For Each Nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                    Dim Bytes As Byte() = Nic.GetPhysicalAddress().GetAddressBytes()
                    If Nic.OperationalStatus = OperationalStatus.Up AndAlso
                       Nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso
                       Bytes.Length > 0 Then
                        Return String.Join("-", Bytes.Select(Function(b) b.ToString("X2")))
                    End If
                Next
            Catch
            End Try
            Return "00-00-00-00-00-00"
        End Function
    End Class

    ''' <summary>Plain stand-in: it never shuts the machine down, it only says what it would do.</summary>
    Public Class Sleeping
        Public Sub ShutDown()
            Console.WriteLine("Addon.Sleeping stand-in: ShutDown called (licence check failed); the machine is left running.")
        End Sub
    End Class

End Namespace
