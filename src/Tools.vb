Imports System.Drawing
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.IO
Imports System.Management
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Ionic.Zip

Public Class Tools
    ''' <summary>
    ''' Shared text encoding used by CompressString and DeCompressString to turn strings into bytes
    ''' and back. A string must be decompressed with the same encoding it was compressed with, so
    ''' changing this breaks strings already stored. The encryption methods ignore it and use UTF8
    ''' directly.
    ''' </summary>
    Public Shared Encoding As System.Text.Encoding = System.Text.Encoding.UTF8
    ''' <summary>
    ''' Set to the moment the class is first used. GetProcessInfo can only lower it, to the earliest
    ''' process start time it can read, and ErrorHandler copies the current value into each log row.
    ''' </summary>
    Public Shared BootTime As DateTime = Now


    ''' <summary>
    ''' Creates the folder if needed, then grants the built-in Network Service account (well-known
    ''' SID S-1-5-20) full control, inherited by subfolders and files. It skips this when a rule
    ''' already gives that account exactly FullControl. Returns False on any exception, such as when
    ''' the caller may not change the folder's ACL.
    ''' </summary>
    Public Shared Function SetNetworkServicePermissionsOnFolder(ByVal folderPath As String) As Boolean
        Try
            If Directory.Exists(folderPath) = False Then Directory.CreateDirectory(folderPath)

            Dim oDirectoryInfo As New DirectoryInfo(folderPath)
            Dim oNetworkServiceSid As New SecurityIdentifier("S-1-5-20")
            Dim oDirectorySecurity As DirectorySecurity = oDirectoryInfo.GetAccessControl

            Dim NetworkServicePermissionSet As Boolean = False

            ' Both explicit and inherited rules are read, so full control inherited from a parent
            ' folder also counts and no new rule is added.
            For Each oRule As FileSystemAccessRule In oDirectorySecurity.GetAccessRules(True, True, GetType(SecurityIdentifier)).OfType(Of FileSystemAccessRule)
                If oRule.IdentityReference.Equals(oNetworkServiceSid) Then
                    ' Only an exact FullControl match counts. A rule with fewer rights, such as
                    ' Modify, leaves the flag False, and a FullControl rule is then added beside
                    ' it.
                    If oRule.FileSystemRights = FileSystemRights.FullControl Then
                        NetworkServicePermissionSet = True
                        Exit For
                    End If
                End If
            Next

            If NetworkServicePermissionSet = False Then
                oDirectorySecurity.AddAccessRule(New FileSystemAccessRule( _
                                                 oNetworkServiceSid, _
                                                 FileSystemRights.FullControl, _
                                                 InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, _
                                                 PropagationFlags.None, _
                                                 AccessControlType.Allow))

                oDirectoryInfo.SetAccessControl(oDirectorySecurity)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports the bitness of the running process, not of the operating system. IntPtr is 4 bytes
    ''' in a 32-bit process (4 × 8 = 32) and 8 bytes in a 64-bit one (8 × 8 = 64).
    ''' </summary>
    Public Shared Function Is64() As Boolean
        Try
            Dim intsize As Integer = Marshal.SizeOf(GetType(IntPtr)) * 8
            Return CBool(IIf(intsize = 64, True, False))
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a subkey in the registry view that matches the process bitness from Is64, writable
    ''' unless told otherwise. Returns Nothing when the subkey does not exist and rethrows any other
    ''' error.
    ''' </summary>
    Public Shared Function OpenRegistrySubKey(ByVal registryHive As RegistryHive, ByVal subKeyName As String, Optional ByVal writeable As Boolean = True) As RegistryKey
        Try
            Dim key As RegistryKey
            key = RegistryKey.OpenBaseKey(registryHive, CInt(IIf(Tools.Is64, RegistryView.Registry64, RegistryView.Registry32)))

            Return key.OpenSubKey(subKeyName, writeable)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Writes a value under the application's key below HKCU\Software, or under a child of it when
    ''' subKeyName is given. For example, "License" appends "\License" to the path. A missing key is
    ''' created through the writable Software key and then reopened. Returns False instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function SetRegistryValue(ByVal valueName As String, ByVal objectValue As Object, Optional ByVal subKeyName As String = "") As Boolean
        Try
            Dim key As RegistryKey = OpenRegistrySubKey(RegistryHive.CurrentUser, "Software\BelvoDex" + CStr(IIf(subKeyName.Length > 0, "\" & subKeyName, "")))
            If key Is Nothing Then
                key = OpenRegistrySubKey(RegistryHive.CurrentUser, "Software")
                key.CreateSubKey("BelvoDex" + CStr(IIf(subKeyName.Length > 0, "\" & subKeyName, "")))
                key = OpenRegistrySubKey(RegistryHive.CurrentUser, "Software\BelvoDex" + CStr(IIf(subKeyName.Length > 0, "\" & subKeyName, "")))
            End If

            ' The .NET type picks the registry kind. Strings become String, the listed numeric
            ' types and Boolean become DWord, and everything else becomes Binary. SetValue accepts
            ' Binary only for a byte array, so other objects make it throw and the method return
            ' False.
            If TypeOf objectValue Is String Then
                key.SetValue(valueName, objectValue, RegistryValueKind.String)
            ElseIf TypeOf objectValue Is Double Or TypeOf objectValue Is Short Or TypeOf objectValue Is Integer Or TypeOf objectValue Is Long Or TypeOf objectValue Is Boolean Then
                key.SetValue(valueName, objectValue, RegistryValueKind.DWord)
            Else
                key.SetValue(valueName, objectValue, RegistryValueKind.Binary)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads from the same key layout SetRegistryValue writes to. A missing key or value yields
    ''' defaultValue, but an exception yields Nothing rather than the default.
    ''' </summary>
    Public Shared Function GetRegistryValue(ByVal valueName As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal subKeyName As String = "") As Object
        Try
            Dim key As RegistryKey = OpenRegistrySubKey(RegistryHive.CurrentUser, "Software\BelvoDex" + CStr(IIf(subKeyName.Length > 0, "\" & subKeyName, "")))
            If key Is Nothing Then Return defaultValue
            Dim objValue As Object = key.GetValue(valueName)
            If objValue Is Nothing Then objValue = defaultValue
            Return objValue
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Sub WriteConsole(Optional ByVal message As String = "")
        Try
            If System.Diagnostics.Debugger.IsAttached Then
                ' Skipping two frames drops this method and its caller, so frame 0 is the caller's
                ' caller and frame 1 the method above that. The second trace skips one frame, so
                ' its frame 0 is the direct caller. The output lists three levels, outermost
                ' first, each indented one tab deeper.
                Dim t As New StackTrace(2)
                Dim methods As String = t.GetFrame(1).GetMethod.Name + vbCrLf + vbTab + t.GetFrame(0).GetMethod.Name
                t = New StackTrace(1)
                methods = methods + vbCrLf + vbTab + vbTab + t.GetFrame(0).GetMethod.Name

                Console.WriteLine(methods + " " + message)
            End If
        Catch ex As Exception
            ' If fewer than three frames sit above this method, GetFrame returns Nothing, the name
            ' lookup throws, and this line prints the error instead.
            Console.WriteLine("==== Error in WriteConsole ====" + vbCrLf + ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Writes to the Windows event log under a source made of a fixed prefix plus applicationName.
    ''' Finding or creating a source can raise SecurityException for ordinary users. That and every
    ''' other error are swallowed, so logging never throws.
    ''' </summary>
    Public Shared Sub WriteEventLog(ByVal message As String, Optional ByVal entryType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal eventID As Integer = 0, Optional ByVal category As Short = 0, Optional ByVal applicationName As String = "Kassa")
        Try
            EventLog.WriteEntry("BelvoDex " + applicationName, message, entryType, eventID, category)
        Catch ex As SecurityException 'User does not have permission to access "BelvoDex" Eventlog
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Built from the current directory at the moment it is read, so the log file moves if the
    ''' process changes directory.
    ''' </summary>
    Public Shared ReadOnly Property LogFileName()
        Get
            Return Environment.CurrentDirectory & "\BelvoDex.Exceptions.xml"
        End Get
    End Property
    ''' <summary>
    ''' Appends a row describing ex and the machine to the XML log file and returns that row. If
    ''' building or saving fails, it returns Nothing and only ex.Message goes to the event log. When
    ''' no licenseKey is passed, both license fields are read from the registry.
    ''' </summary>
    Public Shared Function ErrorHandler(ByVal ex As System.Exception, ByVal softwareVersion As String, Optional Message As String = Nothing, Optional ByVal licenseKey As String = "", Optional ByVal licenseEmail As String = "", Optional ByVal unhandled As Boolean = False) As DataRow
        Try
            'ERROR-HANDLING:
            Dim track As DataTable = GetErrorLogTable()

            Dim fileName As String = LogFileName
            If licenseKey.Length = 0 Then
                licenseEmail = CStr(GetRegistryValue("LicenseKey", "", "License"))
                licenseKey = CStr(GetRegistryValue("LicenseKey", ""))
            End If

            ' Existing rows are loaded first. ReadXml matches them to the schema from
            ' GetErrorLogTable by table and column names.
            If File.Exists(fileName) Then track.ReadXml(fileName)

            ' With 11 or more stored rows, all are dropped, so the saved file holds 1 to 11 rows.
            ' For example, 10 rows read gives 11 written, and 11 read gives 1.
            If track.Rows.Count > 10 Then track.Rows.Clear()

            Dim myComputer As New Microsoft.VisualBasic.Devices.Computer
            ' This runs before BootTime is copied into the row because GetProcessInfo may lower
            ' BootTime. Reversing the order would log the older value.
            Dim processInfo As String = GetProcessInfo()


            Dim tr As DataRow = track.NewRow()
            tr.Item("Created") = Date.Now
            tr.Item("Version") = softwareVersion
            tr.Item("ComputerName") = Environment.MachineName
            tr.Item("OSFullName") = myComputer.Info.OSFullName
            tr.Item("OSArchitecture") = GetOSInfo("OSArchitecture")

            ' Bytes are converted to megabytes with thousands separators. For example,
            ' 8,589,934,592 bytes gives 8192, stored as "8,192 Mb".
            tr.Item("TotalPhysicalMemory") = String.Format("{0:0,0}", myComputer.Info.TotalPhysicalMemory / 1024 / 1024) & " Mb"
            tr.Item("AvailablePhysicalMemory") = String.Format("{0:0,0}", myComputer.Info.AvailablePhysicalMemory / 1024 / 1024) & " Mb"
            tr.Item("BootTime") = Tools.BootTime


            tr.Item("LicenseKey") = licenseKey
            tr.Item("Email") = licenseEmail

            tr.Item("Unhandled") = unhandled

            ' Keeps the text of ex.ToString before the first colon, which is the type name. For
            ' example, "System.IO.IOException: ..." gives "System.IO.IOException". Text without a
            ' colon makes Substring throw, sending control to the catch block.
            tr.Item("ExceptionType") = ex.ToString.Substring(0, ex.ToString.IndexOf(":"))
            ' A message containing '[' is split there. "Save failed [disk full]" stores "Save
            ' failed " plus the extra Message in Message and "disk full" in Message2, with every
            ' ']' removed.
            If ex.Message.IndexOf("[") = -1 Then
                tr.Item("Message") = ex.Message & vbCrLf & Message
                tr.Item("Message2") = ""
            Else
                tr.Item("Message") = ex.Message.Substring(0, ex.Message.IndexOf("[")) & vbCrLf & Message
                tr.Item("Message2") = ex.Message.Substring(ex.Message.IndexOf("[") + 1).Replace("]", "")
            End If
            tr.Item("Source") = ex.Source
            tr.Item("StackTrace") = ex.StackTrace

            ' Only one level of inner exception is recorded. When there is none,
            ' InnerExceptionType is never set and stays DBNull.
            If Not ex.InnerException Is Nothing Then
                tr.Item("InnerExceptionType") = ex.InnerException.ToString.Substring(0, ex.InnerException.ToString.IndexOf(":"))
                If ex.InnerException.Message.IndexOf("[") = -1 Then
                    tr.Item("InnerMessage") = ex.InnerException.Message
                    tr.Item("InnerMessage2") = ""
                Else
                    tr.Item("InnerMessage") = ex.InnerException.Message.Substring(0, ex.InnerException.Message.IndexOf("["))
                    tr.Item("InnerMessage2") = ex.InnerException.Message.Substring(ex.InnerException.Message.IndexOf("[") + 1).Replace("]", "")
                End If

                tr.Item("InnerSource") = ex.InnerException.Source
                tr.Item("InnerStackTrace") = ex.InnerException.StackTrace
            Else
                tr.Item("InnerMessage") = ""
                tr.Item("InnerMessage2") = ""
                tr.Item("InnerSource") = ""
                tr.Item("InnerStackTrace") = ""
            End If

            tr.Item("ProcessInfo") = processInfo

            track.Rows.Add(tr)

            track.WriteXml(fileName)

            Return tr

        Catch handlerEx As Exception
            ' Reports the original exception, not the one that stopped the handler.
            WriteEventLog(ex.Message, EventLogEntryType.Error)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds an HTML fragment listing each readable process with its working set in kB, name and
    ''' start time, largest first. As a side effect it lowers BootTime. Returns an empty string on
    ''' any outer failure.
    ''' </summary>
    Public Shared Function GetProcessInfo() As String
        Try
            Dim list As New ArrayList

            Dim processes() As Process = Process.GetProcesses(".")

            ' An empty pattern matches every name, so nothing is filtered here.
            Dim regex As New System.Text.RegularExpressions.Regex("", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each p As Process In processes
                If regex.IsMatch(p.ProcessName) Then
                    Try
                        ' Reading StartTime throws for processes the caller may not inspect, and
                        ' the empty catch skips just that process. Memory uses integer division:
                        ' 5,000,000 bytes gives 4882 kB.
                        Dim process As New RunningProcess(CInt(p.WorkingSet64 \ 1024), p.ProcessName, p.StartTime.ToString)
                        list.Add(process)

                        ' The string literal is converted to a Date for the comparison, so only
                        ' start times later than it can replace BootTime.
                        If p.StartTime < BootTime And p.StartTime > "2010-01-01" Then
                            BootTime = p.StartTime
                        End If

                    Catch ex As Exception

                    End Try
                End If
            Next

            list.Sort() 'Sorted through RunningProcess.CompareTo, largest first

            Dim br As String = "<br />"
            Dim spanStart As String = "<span style='color:#666666; margin-top:5px;'>"
            Dim spanEnd As String = "</span>"

            Dim info As String = br
            For Each p As RunningProcess In list
                ' For example, 20480 becomes "20,480", followed by "kB" in a grey span, the name,
                ' the start time in a grey span and a line break.
                info += String.Format("{0:0,0} {1}kB{2} {3} {4}{5}{6}<br />", p.Memory, spanStart, spanEnd, p.Name, spanStart, p.StartDate, spanEnd)
            Next

            Return info
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Class RunningProcess
        Implements System.IComparable

        Public Property Memory As Integer
        Public Property Name As String
        Public Property StartDate As String

        Public Sub New(ByVal usedMemory As Integer, ByVal name As String, ByVal startDate As String)
            Me.Memory = usedMemory
            Me.Name = name
            Me.StartDate = startDate
        End Sub


        ''' <summary>
        ''' Negates the normal comparison so ArrayList.Sort puts the largest Memory first, e.g. 900
        ''' before 300. Comparing with anything other than a RunningProcess makes DirectCast throw.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Return -Me.Memory.CompareTo(DirectCast(obj, RunningProcess).Memory)
        End Function
    End Class

    ''' <summary>
    ''' Defines the XML log schema. ErrorHandler fills columns by name, so renaming or removing one
    ''' breaks both writing rows and reading older files.
    ''' </summary>
    Public Shared Function GetErrorLogTable() As DataTable
        Dim dt As New DataTable("LogTable")
        dt.Columns.Add(New DataColumn("Created", GetType(Date)))
        dt.Columns.Add(New DataColumn("Version", GetType(String)))
        dt.Columns.Add(New DataColumn("ComputerName", GetType(String)))
        dt.Columns.Add(New DataColumn("OSFullName", GetType(String)))
        dt.Columns.Add(New DataColumn("OSArchitecture", GetType(String)))
        dt.Columns.Add(New DataColumn("TotalPhysicalMemory", GetType(String)))
        dt.Columns.Add(New DataColumn("AvailablePhysicalMemory", GetType(String)))
        dt.Columns.Add(New DataColumn("BootTime", GetType(Date)))

        dt.Columns.Add(New DataColumn("LicenseKey", GetType(String)))
        dt.Columns.Add(New DataColumn("Email", GetType(String)))

        dt.Columns.Add(New DataColumn("ExceptionType", GetType(String)))
        dt.Columns.Add(New DataColumn("Unhandled", GetType(Boolean)))
        dt.Columns.Add(New DataColumn("Message", GetType(String)))
        dt.Columns.Add(New DataColumn("Message2", GetType(String)))
        dt.Columns.Add(New DataColumn("Source", GetType(String)))
        dt.Columns.Add(New DataColumn("StackTrace", GetType(String)))
        dt.Columns.Add(New DataColumn("InnerExceptionType", GetType(String)))
        dt.Columns.Add(New DataColumn("InnerMessage", GetType(String)))
        dt.Columns.Add(New DataColumn("InnerMessage2", GetType(String)))
        dt.Columns.Add(New DataColumn("InnerSource", GetType(String)))
        dt.Columns.Add(New DataColumn("InnerStackTrace", GetType(String)))

        dt.Columns.Add(New DataColumn("ProcessInfo", GetType(String)))

        Return dt
    End Function
    ''' <summary>
    ''' Queries WMI's Win32_OperatingSystem. Given propertyName, it returns that property's value as
    ''' text. Given none, it returns "32-bit" followed by a "Name: value" line per property. An
    ''' unmatched name leaves "32-bit", and any WMI failure returns an empty string.
    ''' </summary>
    Public Shared Function GetOSInfo(Optional ByVal propertyName As String = "") As String
        Dim Info As String = "32-bit"
        Dim OS As ManagementClass = Nothing
        Dim instance As ManagementObject
        Dim propertyEnumerator As PropertyDataCollection.PropertyDataEnumerator
        Dim propertyData As PropertyData
        Try
            OS = New ManagementClass("Win32_OperatingSystem")

            For Each instance In OS.GetInstances

                propertyEnumerator = instance.Properties.GetEnumerator

                Do While propertyEnumerator.MoveNext
                    propertyData = propertyEnumerator.Current

                    If propertyName.Length = 0 Then
                        Try
                            ' Null property values make ToString throw, and those lines are simply
                            ' left out.
                            Info &= propertyData.Name & ": " & propertyData.Value.ToString & vbCrLf
                        Catch ex As Exception

                        End Try
                    Else
                        ' Exit Do leaves only the property loop. The outer loop still visits any
                        ' further instance, and a later match would overwrite Info.
                        If propertyData.Name = propertyName Then
                            Info = propertyData.Value.ToString
                            Exit Do
                        End If
                    End If
                Loop

            Next
        Catch ex As Exception
            Info = String.Empty
        Finally
            If OS IsNot Nothing Then OS.Dispose()
        End Try

        Return Info
    End Function
    ''' <summary>
    ''' Starts the file of the calling assembly as a new process and returns without waiting. The
    ''' current process keeps running, so the caller must exit itself.
    ''' </summary>
    Public Shared Sub RestartApplication()
        Shell(Assembly.GetCallingAssembly.Location, AppWinStyle.MinimizedFocus, False)
    End Sub
    ''' <summary>
    ''' Counts processes sharing this process's name, itself included, so more than one means
    ''' another copy is running. Otherwise execution falls off the end and returns the default,
    ''' False. Unlike the other members, this is not Shared.
    ''' </summary>
    Public Function CheckForPrevInstance() As Boolean
        Dim appObjName As String
        appObjName = Process.GetCurrentProcess.ProcessName

        'Check if the process is already running.
        Dim runningProcs As Integer
        runningProcs = Process.GetProcessesByName(appObjName).Length

        If runningProcs > 1 Then
            Return True
        End If

        appObjName = Nothing
        runningProcs = 0
    End Function

    ''' <summary>
    ''' Zips one file or a whole directory into destinationFileName, replacing any existing file. A
    ''' missing source raises ToolException with no inner exception, and zip errors are wrapped with
    ''' the cause inside.
    ''' </summary>
    Public Shared Sub CompressFile(ByVal source As String, ByVal destinationFileName As String)
        If File.Exists(source) = True _
            Or Directory.Exists(source) = True Then
            'Ionic.Zip
            Try
                If File.Exists(destinationFileName) Then File.Delete(destinationFileName)

                Using zip As New ZipFile
                    If Directory.Exists(source) Then
                        zip.AddDirectory(source)
                    Else
                        zip.AddFile(source)
                    End If
                    zip.Save(destinationFileName)
                End Using
            Catch ex As Exception
                Throw New ToolException("An error occured while Compressing a file", ex)
            End Try

        Else
            Throw New ToolException("Tried to compress """ & source & """ but the file/path does not exist", Nothing)
        End If
    End Sub
    Public Shared Sub DeCompressFile(ByVal sourceFileName As String, ByVal destinationPath As String)
        If File.Exists(sourceFileName) = True Then
            If Directory.Exists(destinationPath) Then
                Try
                    Using zip As ZipFile = ZipFile.Read(sourceFileName)
                        ' Flattening writes every entry straight into destinationPath. Entries
                        ' with the same file name in different folders overwrite each other
                        ' silently, the later one winning.
                        zip.FlattenFoldersOnExtract = True
                        For Each entry As Ionic.Zip.ZipEntry In zip
                            entry.Extract(destinationPath, ExtractExistingFileAction.OverwriteSilently)
                        Next
                    End Using
                Catch ex As Exception
                    Throw New ToolException("An error occured while DeCompressing a ZIP-file", ex)
                End Try
            Else
                Throw New ToolException("Tried to DeCompress """ & sourceFileName & """ to """ & destinationPath & """ but the destination path does not exist", Nothing)
            End If


        Else
            Throw New ToolException("Tried to DeCompress """ & sourceFileName & """ but the file does not exist", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Returns Base64 of the GZip-compressed bytes, using the shared Encoding. Empty input or a
    ''' failure gives an empty string, while Nothing throws at the Length check before the Try.
    ''' </summary>
    Public Shared Function CompressString(ByVal [string] As String) As String
        If [string].Length = 0 Then Return String.Empty

        Try
            Dim array As Byte() = Encoding.GetBytes([string])
            Dim memoryStream As New MemoryStream
            Dim gzipStream As New IO.Compression.GZipStream(memoryStream, IO.Compression.CompressionMode.Compress)

            gzipStream.Write(array, 0, array.Length)
            ' Closing writes the last compressed block and the GZip trailer, so it must come
            ' before ToArray. A MemoryStream still allows ToArray after it is closed.
            gzipStream.Close()
            Dim zippedData As Byte() = memoryStream.ToArray()

            memoryStream.Close()
            gzipStream.Dispose()
            memoryStream.Dispose()
            Return Convert.ToBase64String(zippedData)

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Reverses CompressString. It decodes the Base64, decompresses into an array sized from the
    ''' GZip trailer, and decodes the text with the shared Encoding. Empty, invalid Base64 or bad
    ''' GZip input returns an empty string.
    ''' </summary>
    Public Shared Function DeCompressString(ByVal [string] As String) As String
        If [string].Length = 0 Then Return String.Empty

        Try
            Dim array As Byte() = Convert.FromBase64String([string])
            Dim memoryStream As New MemoryStream(array)
            Dim gzipStream As New IO.Compression.GZipStream(memoryStream, IO.Compression.CompressionMode.Decompress)

            Dim buffer As Byte() = New Byte(3) {}
            ' The last four bytes of a GZip stream hold the uncompressed length, little-endian.
            ' For compressed "hello" they are 05 00 00 00, so dataLength is 5. Position is reset
            ' afterwards so decompression starts at the header.
            memoryStream.Position = (memoryStream.Length - 4)
            memoryStream.Read(buffer, 0, 4)

            Dim dataLength As Integer = BitConverter.ToInt32(buffer, 0)
            memoryStream.Position = 0

            Dim deCompressedArray As Byte() = New Byte(dataLength - 1) {}
            ' One Read may give fewer bytes than asked for, so reading goes on until the array is full.
            Dim offset As Integer = 0
            Do While offset < dataLength
                Dim count As Integer = gzipStream.Read(deCompressedArray, offset, dataLength - offset)
                If count = 0 Then Exit Do
                offset += count
            Loop
            gzipStream.Dispose()
            memoryStream.Dispose()

            Return Encoding.GetString(deCompressedArray)

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Encrypts UTF-8 text with Rijndael in its default mode and padding, using a key fitted to 32
    ''' characters and a fixed IV, and returns Base64. DecryptString128Bit must fit the key the same
    ''' way. Returns Nothing if encryption fails.
    ''' </summary>
    Public Shared Function EncryptString128Bit(ByVal [string] As String, ByVal key As String) As String
        Dim vector128 As Byte() = New Byte(15) {121, 241, 10, 1, 132, 74, 11, 39, 255, 91, 45, 78, 14, 211, 22, 62}

        ' Create a MemoryStream.
        Dim memoryStream As New MemoryStream
        ' NULs are removed because decryption strips them from its result, so they could not
        ' survive a round trip.
        [string] = StripNullCharacters([string])
        Dim array As Byte() = System.Text.Encoding.UTF8.GetBytes([string].ToCharArray)

        Dim keyLength As Integer = Len(key)
        ' "abc" gets 29 "X" characters appended, and a 40-character key keeps its first 32. With
        ' ASCII text that makes 32 bytes, a 256-bit key.
        If keyLength >= 32 Then
            key = Left(key, 32)
        Else
            keyLength = Len(key)
            Dim missingKey As Integer = 32 - keyLength
            key += StrDup(missingKey, "X")
        End If

        Dim convertedKey As Byte() = System.Text.Encoding.UTF8.GetBytes(key.ToCharArray)
        Dim RMCrypto As New RijndaelManaged()

        Try
            Dim cryptoStream As New CryptoStream(memoryStream, RMCrypto.CreateEncryptor(convertedKey, vector128), CryptoStreamMode.Write)
            cryptoStream.Write(array, 0, array.Length)
            ' FlushFinalBlock writes the padded last block. Reading the stream before it would
            ' lose the final bytes.
            cryptoStream.FlushFinalBlock()
            Dim encryptedValue As Byte() = memoryStream.ToArray()
            memoryStream.Close()
            cryptoStream.Close()
            Return Convert.ToBase64String(encryptedValue)

        Catch ex As Exception
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Reverses EncryptString128Bit. Invalid Base64 throws FormatException, since decoding runs
    ''' before the Try, while a wrong key or damaged data returns Nothing.
    ''' </summary>
    Public Shared Function DecryptString128Bit(ByVal [string] As String, ByVal key As String) As String
        Dim vector128 As Byte() = New Byte(15) {121, 241, 10, 1, 132, 74, 11, 39, 255, 91, 45, 78, 14, 211, 22, 62}

        Dim decryptStructure As New RijndaelManaged()
        Dim decryptedValue As String = String.Empty
        Dim encryptedValue As Byte() = Convert.FromBase64String([string])

        Dim keyLength As Integer = Len(key)
        If keyLength >= 32 Then
            key = Left(key, 32)
        Else
            keyLength = Len(key)
            Dim missingKey As Integer = 32 - keyLength
            key += StrDup(missingKey, "X")
        End If

        Dim convertedKey As Byte() = System.Text.Encoding.UTF8.GetBytes(key.ToCharArray)
        ' The buffer is one byte longer than the ciphertext, which padding makes longer than the
        ' plain text. The unused tail therefore stays zero and is stripped after decoding. For
        ' example, 5 text bytes encrypt to 16, the buffer holds 17, and 12 zeros are removed.
        Dim bytes As Byte() = New Byte(encryptedValue.Length) {}

        Dim memoryStream As New MemoryStream(encryptedValue)
        Try
            Dim cryptoStream As New CryptoStream(memoryStream, decryptStructure.CreateDecryptor(convertedKey, vector128), CryptoStreamMode.Read)
            cryptoStream.Read(bytes, 0, bytes.Length)
            memoryStream.Close()
            cryptoStream.Close()

            Dim value As String = System.Text.Encoding.UTF8.GetString(bytes)
            Return StripNullCharacters(value)

        Catch ex As Exception
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Removes every NUL character, not only trailing ones.
    ''' </summary>
    Private Shared Function StripNullCharacters(ByVal StringWithNulls As String) As String
        Return StringWithNulls.Replace(ControlChars.NullChar, "")
    End Function


    ''' <summary>
    ''' Returns PreviousAddress when an adapter still reports it. Otherwise it returns the first
    ''' IP-enabled adapter's MAC address, or an empty string if there is none. Failures are wrapped
    ''' in ToolException.
    ''' </summary>
    Public Shared Function GetMacAddress(Optional ByVal PreviousAddress As String = "") As String
        Try
            Dim macAddress As String = ""
            Dim mc As New ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim moc As ManagementObjectCollection = mc.GetInstances()

            Dim mo As ManagementObject
            For Each mo In moc
                If PreviousAddress.Length > 0 And mo("MacAddress") = PreviousAddress Then
                    macAddress = mo("MacAddress").ToString
                    Exit For
                End If

                ' The first IP-enabled adapter, unless the previous address is found later in the list.
                If mo("IPEnabled") = True And macAddress.Length = 0 Then
                    macAddress = mo("MacAddress").ToString
                    ' Without a previous address, the first IP-enabled adapter ends the search.
                    ' With one, the loop continues in case that address appears later.
                    If PreviousAddress.Length = 0 Then Exit For
                End If
            Next

            Return macAddress
        Catch ex As Exception
            Throw New ToolException("An error occured while trying to get mac-address!", ex)
        End Try
    End Function

    Public Structure Resources
        ''' <summary>
        ''' Visual Basic requires a Structure to declare an instance member, so this field exists
        ''' only to make the declaration legal.
        ''' </summary>
        Private myDummy As Boolean

        ''' <summary>
        ''' Loads an embedded image named by the assembly's simple name, a dot and key. For example,
        ''' assembly "Viewer" with key "Images.logo.png" gives "Viewer.Images.logo.png". A missing
        ''' resource yields a null stream, so Bitmap throws and the error is wrapped.
        ''' </summary>
        Public Shared Function GetImage(ByVal Assembly As System.Reflection.Assembly, ByVal key As String)
            Try

                Return New Bitmap(Assembly.GetManifestResourceStream(String.Format("{0}.{1}", Assembly.GetName.Name, key)))
            Catch ex As Exception
                Throw New ToolException("An error occured while getting resource!", ex)
            End Try
        End Function
    End Structure
    ''' <summary>
    ''' Thrown by the zip, MAC-address and resource helpers. The inner exception is Nothing when a
    ''' check, rather than a caught error, found the problem.
    ''' </summary>
    Public Class ToolException
        Inherits System.Exception

        Public Sub New(ByVal message As String, ByVal InnerException As System.Exception)
            MyBase.New(message, InnerException)
        End Sub
    End Class

End Class
