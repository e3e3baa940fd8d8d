Imports System.Management
Imports System.Text

''' <summary>
''' Информация о системе
''' </summary>
Public Class SystemInfo
    ''' <summary>
    ''' Получает информацию о системе
    ''' </summary>
    ''' <returns>Строка с информацией о системе</returns>
    Public Shared Function GetSystemInfo() As String

        ' Builds a plain-text report section by section; each WMI section has its own Try with an
        ' empty Catch, so a failed query or an error on a property drops the rest of that section
        ' and the next one still runs.
        Dim sb As New StringBuilder
        ' CPU, multicore
        sb.AppendLine("CPUs{0}")
        ' One ManagementClass variable is reused; each section assigns a new instance for its WMI
        ' class.
        Dim mc As ManagementClass = Nothing
        Try

            ' http://msdn2.microsoft.com/en-us/library/aa394373.aspx
            mc = New ManagementClass("Win32_Processor")
            For Each cpu As ManagementObject In mc.GetInstances()
                ' MaxClockSpeed and CurrentClockSpeed are reported in MHz, so dividing by 1000
                ' prints 3400 as 3.4.
                sb.AppendLine(cpu.Properties("DeviceID").Value & ": " & _
                              cpu.Properties("Description").Value & _
                              ", cores: " & cpu.Properties("NumberOfCores").Value & _
                              ", logical processors: " & cpu.Properties("NumberOfLogicalProcessors").Value & _
                              ", max clock: " & (cpu.Properties("MaxClockSpeed").Value / 1000).ToString & "GHz, " & _
                              "current: " & (cpu.Properties("CurrentClockSpeed").Value / 1000).ToString & "Ghz{0}")
            Next

        Catch
        End Try
        ' Each section ends with a line holding only {0}; like the other markers it stays in the
        ' returned text, since AppendLine does not format and this method fills none of them.
        sb.AppendLine("{0}")

        ' Logical Disks
        sb.AppendLine("Logical drives{0}")
        Try
            ' http://msdn2.microsoft.com/en-us/library/aa394173.aspx
            mc = New ManagementClass("Win32_LogicalDisk")
            For Each drive As ManagementObject In mc.GetInstances()
                ' FreeSpace is in bytes; dividing by 1024*1024 gives megabytes, e.g. 10737418240
                ' becomes 10240, and fractional results print with decimals.
                sb.AppendLine("HDD " & _
                              drive.Properties("DeviceID").Value & " " & _
                              drive.Properties("Caption").Value & " " & _
                              drive.Properties("FileSystem").Value & _
                              ", Free: " & (drive.Properties("FreeSpace").Value / (1024 * 1024)).ToString & "Mb{0}")
            Next

        Catch
        End Try
        sb.AppendLine("{0}")

        ' dependencies between logical disks and physical
        sb.AppendLine("Logical drive mappings{0}")
        Try
            ' http://msdn2.microsoft.com/en-us/library/aa394150.aspx
            mc = New ManagementClass("Win32_LogicalDiskToPartition")
            For Each map As ManagementObject In mc.GetInstances()
                ' Dependent is the WMI object path of the logical disk and Antecedent that of the
                ' partition it sits on; each pair takes two lines.
                sb.AppendLine(map.Properties("Dependent").Value.ToString & vbCrLf & _
                              map.Properties("Antecedent").Value.ToString & "{0}")
            Next

        Catch
        End Try
        sb.AppendLine("{0}")

        ' physical disks
        sb.AppendLine("Physical drives{0}")
        Try
            ' http://msdn2.microsoft.com/en-us/library/aa394132.aspx
            mc = New ManagementClass("Win32_DiskDrive")
            For Each drive As ManagementObject In mc.GetInstances()
                ' Each value calls ToString, so a property that is Nothing throws and the Catch
                ' ends the list of physical drives.
                sb.AppendLine("HDD " & _
                              drive.Properties("Caption").Value.ToString & " " & _
                              drive.Properties("Name").Value.ToString & " " & _
                              drive.Properties("Description").Value.ToString & "{0}")
            Next

        Catch
        End Try
        sb.AppendLine("{0}")

        ' OS
        sb.AppendLine("OS{0}")
        Try
            ' http://msdn2.microsoft.com/en-us/library/aa394239.aspx
            mc = New ManagementClass("Win32_OperatingSystem")
            For Each os As ManagementObject In mc.GetInstances()
                ' Memory figures from Win32_OperatingSystem are in kilobytes and are printed
                ' unconverted; the SP line puts {0}. between the major and minor service pack
                ' numbers.
                sb.AppendLine("OS " & os.Properties("Caption").Value.ToString & _
                        vbCrLf & "Type: " & os.Properties("BuildType").Value.ToString & "{0}" & _
                vbCrLf & "Version: " & os.Properties("Version").Value.ToString & "{0}" & _
                vbCrLf & "SP: " & os.Properties("ServicePackMajorVersion").Value.ToString & "{0}." & _
                        os.Properties("ServicePackMinorVersion").Value.ToString & _
                vbCrLf & "Serial: " & os.Properties("SerialNumber").Value.ToString & "{0}" & _
                vbCrLf & "System Device: " & os.Properties("SystemDevice").Value.ToString & "{0}" & _
                vbCrLf & "Boot Device: " & os.Properties("BootDevice").Value.ToString & "{0}" & _
                vbCrLf & "System Directory: " & os.Properties("SystemDirectory").Value.ToString & "{0}" & _
                vbCrLf & "Total VM: " & os.Properties("TotalVirtualMemorySize").Value.ToString & "{0}" & _
                vbCrLf & "Free VM: " & os.Properties("FreeVirtualMemory").Value.ToString & "{0}" & _
                vbCrLf & "Total Visible: " & os.Properties("TotalVisibleMemorySize").Value.ToString & "{0}" & _
                vbCrLf & "Free physical: " & os.Properties("FreePhysicalMemory").Value.ToString & "{0}")
            Next

        Catch
        End Try

        ' Runs outside any Try, so the runtime part is appended even if every WMI section failed.
        sb.AppendLine()
        sb.AppendLine(".NET FX{0}")
        ' Environment.Version is the version of the runtime executing this process.
        sb.AppendLine("CLR Version: " & Environment.Version.ToString & "{0}")
        ' WorkingSet is the physical memory mapped to the current process, in bytes.
        sb.AppendLine("Current working set: " & Environment.WorkingSet.ToString & "{0}")

        Return sb.ToString

    End Function
End Class
