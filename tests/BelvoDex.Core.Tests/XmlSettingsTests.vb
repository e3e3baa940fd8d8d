Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
''' The second test changes the current folder, so this class runs in the same collection as
''' ToolsTests.
''' </summary>
<Collection("CurrentDirectory")>
Public Class XmlSettingsTests

    <Fact>
    Public Sub ValuesOfEachKindAreReadBackByAnotherInstance()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Swedish culture uses a comma as the decimal separator, so "0,25" can read back as 0.25.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("sv-SE")
        Try
            ' The folder does not exist yet, so the constructor has to create it along with a
            ' settings.xsd schema beside the file.
            Dim file As String = Path.Combine(Path.GetTempPath(), "belvodex-" & Guid.NewGuid().ToString("N"), "settings.xml")
            Dim settings As New XmlSettings(file)
            Assert.True(IO.File.Exists(Path.ChangeExtension(file, "xsd")))
            settings("Size") = New Size(10, 20)
            settings("Location") = New Point(3, 4)
            settings("Opened") = #2024-05-01 10:30:00#
            settings("Count") = 42
            settings("Rate") = "0,25"
            ' Strings that parse as numbers or booleans come back typed, such as "0,25" as Single
            ' and "true" as True, while "Always true" stays text.
            settings("Enabled") = "true"
            settings("Saved") = True
            settings("Motto") = "Always true"
            settings("Title") = "Kassa"
            settings("Removed") = "x"
            ' Setting an empty string reads back as "", the same as a key that was never set.
            settings("Removed") = ""

            ' Nothing calls a save method, so each assignment must already be written for a fresh
            ' instance to read it.
            Dim again As New XmlSettings(file)
            Assert.Equal(New Size(10, 20), again("Size"))
            Assert.Equal(New Point(3, 4), again("Location"))
            Assert.Equal(#2024-05-01 10:30:00#, again("Opened"))
            Assert.Equal(42, again("Count"))
            Assert.Equal(0.25F, again("Rate"))
            Assert.Equal(True, again("Enabled"))
            Assert.Equal(CObj(True), again("Saved"))
            Assert.Equal("Always true", again("Motto"))
            Assert.Equal("Kassa", again("Title"))
            Assert.Equal("", again("Removed"))
            Assert.Equal("", again("Unknown"))
            Directory.Delete(Path.GetDirectoryName(file), True)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ABareFileNameInTheCurrentFolderAndADecimalWithAPeriod()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Dim current As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "belvodex-" & Guid.NewGuid().ToString("N"))).FullName
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            ' A bare file name resolves against the current folder, where the schema also appears.
            Dim settings As New XmlSettings("settings.xml")
            settings("Rate") = 1.5
            Assert.True(File.Exists(Path.Combine(Environment.CurrentDirectory, "settings.xsd")))
            Dim again As New XmlSettings("settings.xml")
            ' Under en-US the Double 1.5 is stored with a period and reads back as the Single
            ' 1.5F; CObj makes Equal compare the boxed values.
            Assert.Equal(CObj(1.5F), again("Rate"))
            Directory.Delete(Environment.CurrentDirectory, True)
        Finally
            Environment.CurrentDirectory = current
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
