' Stand-in for WMI (the Windows service behind System.Management), which Mono lacks: only what
' CronUtility.GetServiceMachineInfo calls. The query "select * from win32_networkadapterconfiguration"
' lists this machine's network adapters, read from System.Net.NetworkInformation.
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace System.Management
    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly query As String

        Public Sub New(queryString As String)
            query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            If Not query.Trim().ToLowerInvariant().EndsWith(" from win32_networkadapterconfiguration") Then
                Throw New NotSupportedException("WMI stand-in: only win32_networkadapterconfiguration is answered, not " & query)
            End If
            Return New ManagementObjectCollection(NetworkInterface.GetAllNetworkInterfaces().
                Where(Function(a) a.NetworkInterfaceType <> NetworkInterfaceType.Loopback).
                Select(Function(a) New ManagementObject(a)).ToList())
        End Function

        ''' <summary>Holds nothing to release: the adapters are read when Get is called.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The adapters that one Get returned.</summary>
    Public Class ManagementObjectCollection
        Inherits ObjectModel.ReadOnlyCollection(Of ManagementObject)
        Implements IDisposable

        Friend Sub New(items As IList(Of ManagementObject))
            MyBase.New(items)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>One adapter's configuration: ipenabled, ipaddress (IPv4 first) and macaddress (00:1A:2B:3C:4D:5E).</summary>
    Public Class ManagementObject
        Private ReadOnly properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(adapter As NetworkInterface)
            Dim addresses = adapter.GetIPProperties().UnicastAddresses.Select(Function(u) u.Address).
                OrderBy(Function(a) If(a.AddressFamily = AddressFamily.InterNetwork, 0, 1)).Select(Function(a) a.ToString()).ToArray()
            properties("ipenabled") = adapter.OperationalStatus = OperationalStatus.Up AndAlso addresses.Length > 0
            properties("ipaddress") = If(addresses.Length > 0, addresses, Nothing)
            properties("macaddress") = String.Join(":", adapter.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class
End Namespace
