Imports System.Net.NetworkInformation

''' <summary>System information through the WMI stand-in, compared with what this machine says.</summary>
Public Class SystemInfoTests

    Private Shared ReadOnly Adapters As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso n.GetPhysicalAddress().GetAddressBytes().Length > 0).ToArray()

    Private Shared Function Mac(adapter As NetworkInterface) As String
        Return String.Join(":", adapter.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))
    End Function

    Private Shared Function IPEnabled(adapter As NetworkInterface) As Boolean
        Return adapter.OperationalStatus = OperationalStatus.Up AndAlso adapter.GetIPProperties().UnicastAddresses.Count > 0
    End Function

    <Fact>
    Public Sub GetSystemInfoHasTheProcessorsDrivesAndOperatingSystem()
        Dim info As String = SystemInfo.GetSystemInfo()
        Dim release As String = IO.File.ReadAllLines("/etc/os-release").First(Function(l) l.StartsWith("PRETTY_NAME=")).Substring(12).Trim(""""c)
        Assert.Contains("CPU0: ", info)
        Assert.Contains(", logical processors: ", info)
        Assert.Contains("HDD / ", info)
        Assert.Contains("OS " & release, info)
        Assert.Contains("Version: " & IO.File.ReadAllText("/proc/sys/kernel/osrelease").Trim(), info)
    End Sub

    <Fact>
    Public Sub GetOSInfoGivesOnePropertyOrAll()
        Assert.Equal(If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit"), Tools.GetOSInfo("OSArchitecture"))
        Dim all As String = Tools.GetOSInfo()
        Assert.Contains("OSArchitecture: ", all)
        Assert.Contains("SerialNumber: " & IO.File.ReadAllText("/etc/machine-id").Trim(), all)
        Assert.Contains("TotalVisibleMemorySize: ", all)
    End Sub

    <Fact>
    Public Sub GetMacAddressGivesTheFirstIPEnabledAdapterOrThePreviousOne()
        Dim first As NetworkInterface = Adapters.First(Function(a) IPEnabled(a))
        Assert.Equal(Mac(first), Tools.GetMacAddress())
        ' An adapter listed before the first IP-enabled one is found by its address.
        Dim previous As NetworkInterface = Adapters.First()
        Assert.Equal(Mac(previous), Tools.GetMacAddress(Mac(previous)))
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & Mac(previous), New MacAdress().GetMacAddress(Mac(previous)))
    End Sub

End Class
