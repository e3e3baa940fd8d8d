Imports System.IO

''' <summary>System information through the WMI stand-in, compared with what this machine says in
''' /etc, /proc and /sys.</summary>
Public Class SystemInfoTests

    ''' <summary>The network adapters in /sys/class/net but the loopback, in the kernel's order.</summary>
    Private Shared ReadOnly Adapters As String() = Directory.GetDirectories("/sys/class/net").Where(Function(a) Path.GetFileName(a) <> "lo").OrderBy(Function(a) CInt(File.ReadAllText(Path.Combine(a, "ifindex")))).ToArray()

    Private Shared Function Mac(adapter As String) As String
        Return File.ReadAllText(Path.Combine(adapter, "address")).Trim().ToUpperInvariant()
    End Function

    <Fact>
    Public Sub GetSystemInfoHasTheProcessorsDrivesAndOperatingSystem()
        Dim info As String = SystemInfo.GetSystemInfo()
        Dim release As String = File.ReadAllLines("/etc/os-release").First(Function(l) l.StartsWith("PRETTY_NAME=")).Substring(12).Trim(""""c)
        Assert.Contains("CPU0: ", info)
        Assert.Contains(", logical processors: ", info)
        Assert.Contains("HDD / ", info)
        For Each block As String In Directory.GetDirectories("/sys/block").Where(Function(b) Directory.Exists(Path.Combine(b, "device")))
            Dim modelFile As String = Path.Combine(block, "device", "model")
            Dim model As String = If(File.Exists(modelFile), File.ReadAllText(modelFile).Trim(), "")
            Assert.Contains("HDD " & model & " /dev/" & Path.GetFileName(block) & " " & model & "{0}", info)
        Next
        Assert.Contains("OS " & release, info)
        Assert.Contains("Version: " & File.ReadAllText("/proc/sys/kernel/osrelease").Trim(), info)
    End Sub

    <Fact>
    Public Sub GetOSInfoGivesOnePropertyOrAll()
        Dim serial As String = File.ReadAllText("/etc/machine-id").Trim()
        Assert.Equal(serial, Tools.GetOSInfo("SerialNumber"))
        Dim all As String = Tools.GetOSInfo()
        Assert.Contains("OSArchitecture: ", all)
        Assert.Contains("SerialNumber: " & serial, all)
        Assert.Contains("TotalVisibleMemorySize: ", all)
    End Sub

    <Fact>
    Public Sub GetMacAddressGivesTheFirstIPEnabledAdapterOrThePreviousOne()
        Dim up As String() = Adapters.Where(Function(a) File.ReadAllText(Path.Combine(a, "operstate")).Trim() = "up").Select(Function(a) Mac(a)).ToArray()
        Assert.Contains(Tools.GetMacAddress(), up)
        ' The first adapter, listed before or as the first IP-enabled one, is found by its address.
        Dim previous As String = Mac(Adapters.First())
        Assert.Equal(previous, Tools.GetMacAddress(previous))
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & previous, New MacAdress().GetMacAddress(previous))
        ' An adapter listed after the IP-enabled one, a veth pair of this test's own, is found by its address too.
        Process.Start(New ProcessStartInfo("ip", "link add bdxtest0 type veth peer name bdxtest1") With {.UseShellExecute = False}).WaitForExit()
        Try
            Dim later As String = Mac("/sys/class/net/bdxtest1")
            Assert.Equal(later, Tools.GetMacAddress(later))
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & later, New MacAdress().GetMacAddress(later))
        Finally
            Process.Start(New ProcessStartInfo("ip", "link delete bdxtest0") With {.UseShellExecute = False}).WaitForExit()
        End Try
    End Sub

End Class
