' Stand-in for WMI: the instances of the Win32 classes that the library reads, each filled from
' this machine (/proc, /sys, /etc and .NET's drive and network information). A value that this
' machine does not have is left empty.
Imports System.IO
Imports System.Net.NetworkInformation

Namespace System.Management

    Friend Module Win32Classes

        Public Function Instances(className As String) As List(Of ManagementObject)
            Select Case className.ToLowerInvariant()
                Case "win32_processor"
                    Return Processors()
                Case "win32_logicaldisk"
                    Return LogicalDisks()
                Case "win32_logicaldisktopartition"
                    Return LogicalDiskToPartitions()
                Case "win32_diskdrive"
                    Return DiskDrives()
                Case "win32_operatingsystem"
                    Return {OperatingSystem()}.ToList()
                Case "win32_networkadapterconfiguration"
                    Return NetworkAdapters()
            End Select
            Throw New ManagementException("Invalid class")
        End Function

        Private Function Instance(ParamArray properties As Object()) As ManagementObject
            Dim result As New ManagementObject
            For i As Integer = 0 To properties.Length - 1 Step 2
                result.Properties.Add(CStr(properties(i)), properties(i + 1))
            Next
            Return result
        End Function

        Private Function ReadText(file As String) As String
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file).Trim(), "")
        End Function

        ''' <summary>The "key: value" lines of /proc/cpuinfo, one dictionary for each logical processor.</summary>
        Private Function CpuInfo() As List(Of Dictionary(Of String, String))
            Dim result As New List(Of Dictionary(Of String, String))
            For Each block As String In ReadText("/proc/cpuinfo").Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim values As New Dictionary(Of String, String)
                For Each line As String In block.Split(ChrW(10)).Where(Function(l) l.Contains(":"))
                    values(line.Substring(0, line.IndexOf(":"c)).Trim()) = line.Substring(line.IndexOf(":"c) + 1).Trim()
                Next
                result.Add(values)
            Next
            Return result
        End Function

        Private Function Processors() As List(Of ManagementObject)
            Dim result As New List(Of ManagementObject)
            Dim maxFrequency As String = ReadText("/sys/devices/system/cpu/cpu0/cpufreq/cpuinfo_max_freq")
            Dim packages = CpuInfo().GroupBy(Function(p) If(p.ContainsKey("physical id"), p("physical id"), "0"))
            For Each package In packages
                Dim first As Dictionary(Of String, String) = package.First()
                Dim field As Func(Of String, String) = Function(key) If(first.ContainsKey(key), first(key), "")
                result.Add(Instance("DeviceID", "CPU" & result.Count,
                                    "Description", field("model name"),
                                    "NumberOfCores", If(field("cpu cores") = "", CObj(package.Count()), CUInt(field("cpu cores"))),
                                    "NumberOfLogicalProcessors", CUInt(package.Count()),
                                    "MaxClockSpeed", If(maxFrequency = "", Nothing, CObj(CUInt(CLng(maxFrequency) \ 1000))),
                                    "CurrentClockSpeed", If(field("cpu MHz") = "", Nothing, CObj(CUInt(Math.Round(Double.Parse(field("cpu MHz"), Globalization.CultureInfo.InvariantCulture)))))))
            Next
            Return result
        End Function

        ''' <summary>The mounted file systems of /proc/mounts: the device and the mount point.</summary>
        Private Function Mounts() As List(Of String())
            Return ReadText("/proc/mounts").Split(ChrW(10)).Select(Function(l) l.Split(" "c)).Where(Function(f) f.Length > 2).ToList()
        End Function

        Private Function FixedDrives() As IEnumerable(Of DriveInfo)
            Return DriveInfo.GetDrives().Where(Function(d) d.DriveType = DriveType.Fixed AndAlso d.IsReady)
        End Function

        Private Function LogicalDisks() As List(Of ManagementObject)
            ' DeviceID is the mount path, such as "/", not a drive letter as in WMI, and FreeSpace
            ' is the space free to this user; properties not listed, such as Size, throw Not
            ' found, where WMI has them.
            Return FixedDrives().Select(Function(d) Instance("DeviceID", d.Name, "Caption", d.Name, "FileSystem", d.DriveFormat, "FreeSpace", CULng(d.AvailableFreeSpace))).ToList()
        End Function

        Private Function LogicalDiskToPartitions() As List(Of ManagementObject)
            Dim root As String = "\\" & Environment.MachineName & "\root\cimv2:"
            Dim result As New List(Of ManagementObject)
            For Each drive As DriveInfo In FixedDrives()
                Dim mount As String() = Mounts().LastOrDefault(Function(m) m(1) = drive.Name AndAlso m(0).StartsWith("/dev/"))
                ' The partition's DeviceID is the /dev path of the device, unlike WMI's "Disk #n,
                ' Partition #n" form.
                If mount IsNot Nothing Then result.Add(Instance("Antecedent", root & "Win32_DiskPartition.DeviceID=""" & mount(0) & """", "Dependent", root & "Win32_LogicalDisk.DeviceID=""" & drive.Name & """"))
            Next
            Return result
        End Function

        ''' <summary>The block devices that have a device behind them (not loop or zram devices), with the
        ''' device's own model as their caption and description.</summary>
        Private Function DiskDrives() As List(Of ManagementObject)
            Dim blocks As String() = If(Directory.Exists("/sys/block"), Directory.GetDirectories("/sys/block"), New String() {})
            Dim result As New List(Of ManagementObject)
            For Each block As String In blocks.Where(Function(b) Directory.Exists(Path.Combine(b, "device")))
                Dim model As String = ReadText(Path.Combine(block, "device", "model"))
                ' Name is a /dev path rather than WMI's \\.\PHYSICALDRIVE form, and Description
                ' repeats the model where WMI gives a generic text.
                result.Add(Instance("Caption", model, "Name", "/dev/" & Path.GetFileName(block), "Description", model))
            Next
            Return result
        End Function

        Private Function OperatingSystem() As ManagementObject
            Dim release As String = ReadText("/etc/os-release").Split(ChrW(10)).Where(Function(l) l.StartsWith("PRETTY_NAME=")).Select(Function(l) l.Substring(12).Trim(""""c)).FirstOrDefault()
            Dim memory As New Dictionary(Of String, ULong)
            For Each line As String In ReadText("/proc/meminfo").Split(ChrW(10)).Where(Function(l) l.Contains(":"))
                memory(line.Substring(0, line.IndexOf(":"c))) = CULng(line.Substring(line.IndexOf(":"c) + 1).Replace("kB", "").Trim())
            Next
            Dim device As Func(Of String, String) = Function(mountPoint) Mounts().Where(Function(m) m(1) = mountPoint).Select(Function(m) m(0)).LastOrDefault()
            Return Instance("Caption", If(release, ""),
                            "BuildType", ReadText("/proc/sys/kernel/version"),
                            "Version", ReadText("/proc/sys/kernel/osrelease"),
                            "ServicePackMajorVersion", "",
                            "ServicePackMinorVersion", "",
                            "SerialNumber", ReadText("/etc/machine-id"),
                            "SystemDevice", If(device("/"), ""),
                            "BootDevice", If(device("/boot"), If(device("/"), "")),
                            "SystemDirectory", Environment.SystemDirectory,
                            "TotalVirtualMemorySize", memory("MemTotal") + memory("SwapTotal"),
                            "FreeVirtualMemory", memory("MemFree") + memory("SwapFree"),
                            "TotalVisibleMemorySize", memory("MemTotal"),
                            "FreePhysicalMemory", memory("MemFree"),
                            "OSArchitecture", If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit"))
        End Function

        ''' <summary>The network adapters but the loopback; IP-enabled when up with an address.</summary>
        Private Function NetworkAdapters() As List(Of ManagementObject)
            Dim result As New List(Of ManagementObject)
            For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback)
                Dim address As Byte() = adapter.GetPhysicalAddress().GetAddressBytes()
                result.Add(Instance("MacAddress", If(address.Length = 0, Nothing, String.Join(":", address.Select(Function(b) b.ToString("X2")))),
                                    "IPEnabled", adapter.OperationalStatus = OperationalStatus.Up AndAlso adapter.GetIPProperties().UnicastAddresses.Count > 0))
            Next
            Return result
        End Function

    End Module

End Namespace
