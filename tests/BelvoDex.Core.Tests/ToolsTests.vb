Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' ToolsTests and XmlSettingsTests both change Environment.CurrentDirectory, and xUnit runs classes
''' in the same collection one after another, so one test never sees the other's folder.
''' </summary>
<Collection("CurrentDirectory")>
Public Class ToolsTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty folder with a
    ''' GUID in its name.
    ''' </summary>
    Private ReadOnly myFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "belvodex-" & Guid.NewGuid().ToString("N"))).FullName

    <Fact>
    Public Sub EncryptionAndStringCompressionRoundTrip()
        Dim secret As String = Tools.EncryptString128Bit("Hemligt lösenord", "nyckel")
        Assert.NotEqual("Hemligt lösenord", secret)
        Assert.Equal("Hemligt lösenord", Tools.DecryptString128Bit(secret, "nyckel"))
        ' With a wrong key, decryption has to return some other text rather than throw, or the
        ' test fails.
        Assert.NotEqual("Hemligt lösenord", Tools.DecryptString128Bit(secret, "annan nyckel"))

        ' 50 repeats of an 11-character phrase give 550 characters; the repetition lets
        ' compression shrink it, and åäö checks that non-ASCII characters survive the round trip.
        Dim text As String = String.Concat(Enumerable.Repeat("Kvitto åäö ", 50))
        Dim packed As String = Tools.CompressString(text)
        Assert.True(packed.Length < text.Length)
        Assert.Equal(text, Tools.DeCompressString(packed))
        ' Empty input gives empty output both ways.
        Assert.Equal("", Tools.CompressString(""))
        Assert.Equal("", Tools.DeCompressString(""))
    End Sub

    <Fact>
    Public Sub CompressFileAndFolderAndDecompressThem()
        Dim source As String = Directory.CreateDirectory(Path.Combine(myFolder, "source")).FullName
        File.WriteAllText(Path.Combine(source, "a.txt"), "A")
        File.WriteAllText(Path.Combine(source, "b.txt"), "B")
        Dim target As String = Directory.CreateDirectory(Path.Combine(myFolder, "target")).FullName

        Tools.CompressFile(Path.Combine(source, "a.txt"), Path.Combine(myFolder, "file.zip"))
        ' CompressFile takes either a single file or a folder as its source.
        Tools.CompressFile(source, Path.Combine(myFolder, "folder.zip"))
        Tools.DeCompressFile(Path.Combine(myFolder, "folder.zip"), target)
        ' GetFiles lists only the top level, so the folder archive's entries must land directly in
        ' target and not under a "source" subfolder.
        Assert.Equal({"a.txt", "b.txt"}, Directory.GetFiles(target).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        ' Deleting the copy first means the read below can only see the a.txt that file.zip wrote.
        File.Delete(Path.Combine(target, "a.txt"))
        Tools.DeCompressFile(Path.Combine(myFolder, "file.zip"), target)
        Assert.Equal("A", File.ReadAllText(Path.Combine(target, "a.txt")))

        ' A missing source, a missing archive and a missing target folder each surface as
        ' ToolException.
        Assert.Throws(Of Tools.ToolException)(Sub() Tools.CompressFile(Path.Combine(myFolder, "missing"), Path.Combine(myFolder, "x.zip")))
        Assert.Throws(Of Tools.ToolException)(Sub() Tools.DeCompressFile(Path.Combine(myFolder, "missing.zip"), target))
        Assert.Throws(Of Tools.ToolException)(Sub() Tools.DeCompressFile(Path.Combine(myFolder, "file.zip"), Path.Combine(myFolder, "missing")))
        Directory.Delete(myFolder, True)
    End Sub

    <Fact>
    Public Sub ErrorHandlerWritesItsRowAndStartsOverPastTenRows()
        Dim current As String = Environment.CurrentDirectory
        ' The error log is read from BelvoDex.Exceptions.xml in the current folder, so the test
        ' switches to its own folder and switches back in Finally.
        Environment.CurrentDirectory = myFolder
        Try
            Dim inner As New InvalidOperationException("Inner [SELECT 1]")
            Dim row As DataRow = Tools.ErrorHandler(New BelvoDex.Core.DataException("Failed", "SELECT 2", inner), "1.2.3", "while saving")
            ' Message is "Failed " with its trailing space, then a CRLF, then the third argument;
            ' the SQL given to DataException comes back separately in Message2.
            Assert.Equal("Failed " & vbCrLf & "while saving", row("Message"))
            Assert.Equal("SELECT 2", row("Message2"))
            ' Bracketed text in the inner message is split off: "Inner [SELECT 1]" gives "Inner "
            ' and "SELECT 1".
            Assert.Equal("Inner ", row("InnerMessage"))
            Assert.Equal("SELECT 1", row("InnerMessage2"))
            Assert.Equal("BelvoDex.Core.DataException", row("ExceptionType"))

            ' GetErrorLogTable supplies the log's columns, and ReadXml fills them from the file
            ' ErrorHandler wrote.
            Dim log As DataTable = Tools.GetErrorLogTable()
            log.ReadXml(Path.Combine(myFolder, "BelvoDex.Exceptions.xml"))
            Assert.Equal(1, log.Rows.Count)
            Assert.Equal("1.2.3", log.Rows(0)("Version"))
            ' Twelve calls in all: after the eleventh there are eleven rows, and the test expects
            ' the twelfth, "Again 11", to find more than ten and start the file over with only its
            ' own row.
            For i As Integer = 1 To 11
                Tools.ErrorHandler(New Exception("Again " & i), "1.2.3")
            Next
            log = Tools.GetErrorLogTable()
            log.ReadXml(Path.Combine(myFolder, "BelvoDex.Exceptions.xml"))
            Assert.Equal(1, log.Rows.Count)
            Assert.StartsWith("Again 11", CStr(log.Rows(0)("Message")))
        Finally
            Environment.CurrentDirectory = current
            Directory.Delete(myFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ProcessInfoEventLogAndIs64()
        Dim info As String = Tools.GetProcessInfo()
        Dim current As Process = Process.GetCurrentProcess()
        Assert.Contains(current.ProcessName, info)
        ' Each process's memory in kB, largest first.
        Dim memory As Long() = Text.RegularExpressions.Regex.Matches(info, "<br />([^<]+) <span").Cast(Of Text.RegularExpressions.Match).Select(Function(m) Long.Parse(m.Groups(1).Value, Globalization.NumberStyles.AllowThousands)).ToArray()
        Assert.Equal(memory.OrderByDescending(Function(m) m), memory)
        ' This picks the figure on the row where the current process name follows the kB span.
        Dim own As Long = Long.Parse(Text.RegularExpressions.Regex.Match(info, "<br />([^<]+) <span[^>]*>kB</span> " & current.ProcessName & " ").Groups(1).Value, Globalization.NumberStyles.AllowThousands)
        ' Dividing the bytes by 2048 and 512 accepts a kB figure within a factor of two of the
        ' working set; for 104,857,600 bytes that is 51,200 to 204,800 kB.
        Assert.InRange(own, current.WorkingSet64 \ 2048, current.WorkingSet64 \ 512)
        Assert.Equal(Environment.Is64BitProcess, Tools.Is64())

        ' The GUID makes the message unique, so an entry from an earlier run cannot match.
        Dim message As String = "Test " & Guid.NewGuid().ToString()
        Tools.WriteEventLog(message, EventLogEntryType.Warning, 7)
        ' Under Mono, MONO_EVENTLOG_TYPE set to "local:" plus a folder stores entries as files
        ' below that folder, so the test strips the prefix and searches every file.
        Dim folder As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length)
        Assert.Contains(Directory.GetFiles(folder, "*", SearchOption.AllDirectories), Function(f) File.ReadAllText(f).Contains(message))
    End Sub

    <Fact>
    Public Sub GetImageReadsAnImageOfTheCallingAssembly()
        Dim image As Bitmap = DirectCast(Tools.Resources.GetImage(GetType(ToolsTests).Assembly, "Red.png"), Bitmap)
        ' The embedded Red.png is 2 by 3 pixels, and its bottom-right pixel at (1, 2) is pure red.
        Assert.Equal(New Size(2, 3), image.Size)
        Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), image.GetPixel(1, 2).ToArgb())
        ' Function is used here because GetImage returns a value; a missing resource name gives
        ' ToolException.
        Assert.Throws(Of Tools.ToolException)(Function() Tools.Resources.GetImage(GetType(ToolsTests).Assembly, "Missing.png"))
    End Sub

    <Fact>
    Public Sub CheckForPrevInstanceSeesASecondInstance()
        ' With only this test process under its name, no previous instance is found.
        Assert.False(New Tools().CheckForPrevInstance())
        ' Mono names another process after its executable file, so a second process of this
        ' program's name is a copy of sleep under that name.
        Dim name As String = Process.GetCurrentProcess().ProcessName
        File.Copy("/bin/sleep", Path.Combine(myFolder, name))
        ' Starting the copy directly, with 30 seconds of sleep, keeps the second process alive
        ' while the check runs.
        Dim second As Process = Process.Start(New ProcessStartInfo(Path.Combine(myFolder, name), "30") With {.UseShellExecute = False})
        Try
            Assert.True(New Tools().CheckForPrevInstance())
        Finally
            second.Kill()
            ' Waiting for exit makes sure the process has ended before its executable's folder is
            ' deleted.
            second.WaitForExit()
            Directory.Delete(myFolder, True)
        End Try
    End Sub

End Class

''' <summary>The registry jobs, in Mono's registry (kept in the test run's folder by run-tests.sh).</summary>
<Collection("Registry")>
Public Class RegistryTests

    <Fact>
    Public Sub RegistryValuesWithAndWithoutASubKey()
        Try
            Assert.True(Tools.SetRegistryValue("Name", "Kassa 1"))
            Assert.True(Tools.SetRegistryValue("Count", 5))
            ' The third argument names a subkey below Software\BelvoDex in HKEY_CURRENT_USER.
            Assert.True(Tools.SetRegistryValue("Data", New Byte() {1, 2, 3}, "Sub\Key"))
            Assert.Equal("Kassa 1", Tools.GetRegistryValue("Name"))
            Assert.Equal(5, Tools.GetRegistryValue("Count"))
            Assert.Equal(New Byte() {1, 2, 3}, Tools.GetRegistryValue("Data", Nothing, "Sub\Key"))
            Assert.Equal(RegistryValueKind.DWord, Registry.CurrentUser.OpenSubKey("Software\BelvoDex").GetValueKind("Count"))
            Assert.Equal("none", Tools.GetRegistryValue("Missing", "none"))
            Assert.Equal("none", Tools.GetRegistryValue("Missing", "none", "Sub\Key"))
            ' The default comes back when the value is missing, and also when the subkey does not
            ' exist at all.
            Assert.Equal("none", Tools.GetRegistryValue("Missing", "none", "No\Such\Key"))
        Finally
            ' Passing False lets cleanup go ahead even if the key was never created.
            Registry.CurrentUser.DeleteSubKeyTree("Software\BelvoDex", False)
        End Try
    End Sub

    <Fact>
    Public Sub LicenseRejectsBytesThatAreNoLicence()
        ' In VB, = "" is also True for Nothing, so an empty key and a missing one both pass.
        Assert.True(License.GetLicenseKeyInRegistry() = "")
        Assert.Null(License.GetLicenseByteInRegistry())
        ' Bytes that are not a licence throw LicenseException, and the checks after it require
        ' that neither the key nor the bytes were stored.
        Assert.Throws(Of License.LicenseException)(Sub() License.SaveLicenseKeyAndByteToRegistry(Text.Encoding.UTF8.GetBytes("not a licence")))
        Assert.True(License.GetLicenseKeyInRegistry() = "")
        Assert.Null(License.GetLicenseByteInRegistry())
    End Sub

    <Fact>
    Public Sub SqlServersFromTheRegistry()
        Try
            ' These keys copy an SQL Server layout: InstalledInstances lists the instance names,
            ' and each instance's MSSQL10.<name>\Setup key holds its SQLDataRoot.
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Microsoft SQL Server")
                key.SetValue("InstalledInstances", {"MSSQLSERVER", "KASSA"}, RegistryValueKind.MultiString)
            End Using
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\MSSQL10.KASSA\Setup")
                key.SetValue("SQLDataRoot", "/srv/kassa")
            End Using
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\MSSQL10.MSSQLSERVER\Setup")
                key.SetValue("SQLDataRoot", "/srv/default")
            End Using
            Dim servers As List(Of String) = SqlServers.GetSqlServersInRegistry()
            ' The default instance MSSQLSERVER is named by the machine name alone, and KASSA as
            ' machine\KASSA; Distinct allows the list to repeat a name.
            Assert.Equal({Environment.MachineName, Environment.MachineName & "\KASSA"}, servers.Distinct())
            Assert.Equal("/srv/kassa", SqlServers.GetSqlDataPath("KASSA"))
            ' An empty instance name picks MSSQLSERVER's data root, and an unknown name gives an
            ' empty string.
            Assert.Equal("/srv/default", SqlServers.GetSqlDataPath(""))
            Assert.Equal("", SqlServers.GetSqlDataPath("OTHER"))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Microsoft SQL Server", False)
        End Try
        Assert.Contains("InvariantName: System.Data.SqlClient", SqlServers.GetDataProvidersByDbProviderFactories())
    End Sub

End Class
