Imports System.IO
Imports System.Data.SqlClient

''' <summary>SqlDatabase's jobs against the SQL Server stand-in. The update folders live in the test
''' program's own Data\Updates, so these tests share one class and clean up after themselves.</summary>
Public Class SqlDatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh temporary data folder, which Dispose removes together with its
    ''' contents.
    ''' </summary>
    Private ReadOnly myDataPath As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "belvodex-" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' SqlDatabase reads update scripts from Data\Updates beside the test program, one folder per
    ''' version. All tests share this folder, so Dispose deletes it and each test writes only the
    ''' updates it needs.
    ''' </summary>
    Private ReadOnly myUpdates As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Updates")
    ''' <summary>
    ''' "Co" plus ten hex digits gives a database name that starts with letters and differs from
    ''' test to test.
    ''' </summary>
    Private ReadOnly myName As String = "Co" & Guid.NewGuid().ToString("N").Substring(0, 10)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the tests that write updates create this folder.
        If Directory.Exists(myUpdates) Then Directory.Delete(myUpdates, True)
        Directory.Delete(myDataPath, True)
    End Sub

    Private Sub WriteUpdate(version As Integer, script As String)
        Directory.CreateDirectory(Path.Combine(myUpdates, version.ToString()))
        File.WriteAllText(Path.Combine(myUpdates, version.ToString(), "update.sql"), script)
    End Sub

    Private Shared Function Version(connectionString As String) As Integer
        Return CInt(New SqlTable(connectionString, "SettingsTable", "SELECT * FROM SettingsTable").Rows(0)("DatabaseVersion"))
    End Function

    <Fact>
    Public Sub CreateMakesTheDatabaseAndItsTablesAndRunsTheUpdates()
        WriteUpdate(2, "CREATE TABLE Two (ID int NOT NULL PRIMARY KEY)")
        WriteUpdate(3, "CREATE TABLE Three (ID int NOT NULL PRIMARY KEY)")
        Dim database As New SqlDatabase
        ' Create returns the name it used and places the .mdf under that name in the data path. It
        ' creates the standard tables empty and runs updates 2 and then 3, which leaves the
        ' version at 3.
        Assert.Equal(myName, database.Create(TestSqlServer.DataSource, myDataPath, myName))
        Assert.True(File.Exists(Path.Combine(myDataPath, myName & ".mdf")))
        Assert.Equal(3, Version(database.ConnectionString))
        Assert.Equal(0L, TestSqlServer.Scalar(myName, "SELECT COUNT(*) FROM Three"))
        Assert.Equal(0L, TestSqlServer.Scalar(myName, "SELECT COUNT(*) FROM ClientTable"))
        Assert.Equal(0L, TestSqlServer.Scalar(myName, "SELECT COUNT(*) FROM DatabaseTranslationTable"))

        ' The .mdf exists, so a second company of the same name gets the next free name.
        Assert.Equal(myName & "(1)", New SqlDatabase().Create(TestSqlServer.DataSource, myDataPath, myName))
    End Sub

    <Fact>
    Public Sub CreateCleansTheNameAndRequiresNames()
        Dim database As New SqlDatabase
        ' The name is cleaned: Å becomes A, and spaces, "&" and "." are dropped, so "Åkers Bygg &
        ' Co. " becomes "AkersByggCo".
        Dim name As String = database.Create(TestSqlServer.DataSource, myDataPath, "Åkers Bygg & Co. " & myName)
        Assert.Equal("AkersByggCo" & myName, name)
        ' The same cleaned name finds its .mdf and gets "(1)" appended.
        Assert.Equal(name & "(1)", New SqlDatabase().Create(TestSqlServer.DataSource, myDataPath, "Åkers Bygg & Co. " & myName))
        ' A second Create on an instance, with another name whose file exists, numbers that name.
        Call New SqlDatabase().Create(TestSqlServer.DataSource, myDataPath, "Bod " & myName)
        ' An instance that has already created one database numbers a second name the same way
        ' when that name's file exists.
        Assert.Equal("Bod" & myName & "(1)", database.Create(TestSqlServer.DataSource, myDataPath, "Bod " & myName))
        ' A database of that name elsewhere: the server says it exists, and Create takes the next name.
        TestSqlServer.Run("master", "CREATE DATABASE [" & myName & "]")
        ' No .mdf of this name lies in the data path, but the name is already taken on the server.
        Assert.Equal(myName & "(1)", New SqlDatabase().Create(TestSqlServer.DataSource, myDataPath, myName))
        ' An empty database name and an empty server name each raise a plain Exception with its
        ' own message.
        Assert.Equal("Inget databasnamn angivet!", Assert.Throws(Of Exception)(Function() New SqlDatabase().Create(TestSqlServer.DataSource, myDataPath, "")).Message)
        Assert.Equal("Inget servernamn angivet!", Assert.Throws(Of Exception)(Function() New SqlDatabase().Create("", myDataPath, "X")).Message)
    End Sub

    <Fact>
    Public Sub UpdateFillsTheSettingsRunsTheFoldersAndStopsAtAFailure()
        Dim database As New SqlDatabase
        database.Create(TestSqlServer.DataSource, myDataPath, myName)
        ' With the settings row deleted, Update has to create it again.
        TestSqlServer.Run(myName, "DELETE FROM SettingsTable")
        WriteUpdate(2, "CREATE TABLE Two (ID int NOT NULL PRIMARY KEY)")
        ' Update inserts a settings row with default values, such as 1910 for CashAccountNumber
        ' and the welcome message, then runs update 2 and returns True.
        Assert.True(database.Update(database.ConnectionString))
        Dim settings As New SqlTable(database.ConnectionString, "SettingsTable", "SELECT * FROM SettingsTable")
        Assert.Equal(2, CInt(settings.Rows(0)("DatabaseVersion")))
        Assert.Equal(1910, CInt(settings.Rows(0)("CashAccountNumber")))
        Assert.Equal("Välkommen", settings.Rows(0)("CashWelcomeMessage"))
        ' The event log names the database, not its connection string.
        Dim events As String = String.Concat(Directory.GetFiles(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length), "*", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
        Assert.Contains("Uppdaterat databas " & myName & " till version 2", events)

        WriteUpdate(3, "SELECT * FROM Missing")
        WriteUpdate(4, "CREATE TABLE Four (ID int NOT NULL PRIMARY KEY)")
        Dim once As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, myName & ".sql")
        File.WriteAllText(once, "INSERT INTO ClientTable (Name) VALUES (N'Once')")
        ' Update 3 fails, so Update returns False. The version stays 2 and update 4 never runs, as
        ' the missing Four table shows. The one-time script named after the database in the
        ' program folder still runs once and is then deleted.
        Assert.False(database.Update(database.ConnectionString))
        Assert.Equal(2, Version(database.ConnectionString))
        Assert.Throws(Of SqlException)(Function() TestSqlServer.Scalar(myName, "SELECT COUNT(*) FROM Four"))
        Assert.Equal("Once", TestSqlServer.Scalar(myName, "SELECT Name FROM ClientTable"))
        Assert.False(File.Exists(once))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryToleratesTheErrorsOfAScriptRunAgain()
        Dim database As New SqlDatabase
        database.Create(TestSqlServer.DataSource, myDataPath, myName)
        Dim cs As String = database.ConnectionString
        ' Lines reading GO split the script into batches that run in order, so the INSERT sees the
        ' table the CREATE made.
        Assert.True(database.ExecuteNonQuery(cs, "CREATE TABLE Extra (ID int NOT NULL PRIMARY KEY, Name nvarchar(10) NULL)" & vbCrLf & "GO" & vbCrLf & "INSERT INTO Extra VALUES (1, N'a')"))
        ' Re-running parts of a script is tolerated: creating an existing table, adding an
        ' existing column, inserting a duplicate key and dropping a missing table all return True.
        Assert.True(database.ExecuteNonQuery(cs, "CREATE TABLE Extra (ID int NOT NULL PRIMARY KEY)"))
        Assert.True(database.ExecuteNonQuery(cs, "ALTER TABLE Extra ADD Name nvarchar(10) NULL"))
        Assert.True(database.ExecuteNonQuery(cs, "INSERT INTO Extra VALUES (1, N'b')"))
        Assert.True(database.ExecuteNonQuery(cs, "DROP TABLE Missing"))
        ' Other errors still fail; a SELECT from a missing table returns False.
        Assert.False(database.ExecuteNonQuery(cs, "SELECT * FROM Missing"))
        Dim script As String = Path.Combine(myDataPath, "script.sql")
        File.WriteAllText(script, "UPDATE Extra SET Name = N'{CompanyName}'")
        ' When the script runs from a file, {CompanyName} is replaced by the database name, as the
        ' next line reads back.
        Assert.True(database.ExecuteNonQuery(cs, New FileInfo(script)))
        Assert.Equal(myName, TestSqlServer.Scalar(myName, "SELECT Name FROM Extra"))
    End Sub

    <Fact>
    Public Sub SetUserToDatabaseLetsTheSqlLoginIn()
        Dim database As New SqlDatabase
        database.Create(TestSqlServer.DataSource, myDataPath, myName)
        Dim user As String = "u" & myName
        ' Creates an SQL login with this password and makes it a user of the database; the
        ' connection below opens with it.
        Assert.True(database.SetUserToDatabase(TestSqlServer.DataSource, myName, user, "Secret1"))
        Dim userDatabase As String = "Data Source=" & TestSqlServer.DataSource & ";Initial Catalog=" & myName & ";User ID=" & user & ";Password=Secret1;"
        Using connection As New SqlConnection(userDatabase)
            connection.Open()
            Assert.Equal(myName, connection.Database)
        End Using
        ' As an owner of the database, it reads the tables.
        Assert.Equal(1, New SqlTable(userDatabase, "SettingsTable", "SELECT * FROM SettingsTable").Rows.Count)
        ' It is a user of that database only.
        Using other As New SqlConnection("Data Source=" & TestSqlServer.DataSource & ";Initial Catalog=" & TestSqlServer.NewItemsDatabase() & ";User ID=" & user & ";Password=Secret1;")
            ' Another database refuses the login with the same number as a dropped database gives
            ' in RemoveDropsTheDatabase.
            Assert.Equal(4060, Assert.Throws(Of SqlException)(Sub() other.Open()).Number)
        End Using
    End Sub

    <Fact>
    Public Sub BackupToZipFileAndRestoreZipFile()
        Dim database As New SqlDatabase
        database.Create(TestSqlServer.DataSource, myDataPath, myName)
        TestSqlServer.Run(myName, "INSERT INTO ClientTable (Name) VALUES (N'Kund')")
        Dim zip As String = Path.Combine(myDataPath, "backup.zip")
        ' The archive holds the backup and a Settings.ini; only file names are compared, so any
        ' folder inside the archive passes.
        Assert.True(database.BackupToZipFile(database.ConnectionString, "Företaget", zip, "KEY", "a@b.se"))
        Using archive As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(zip)
            Assert.Equal({"backup.bak", "Settings.ini"}, archive.Entries.Select(Function(e) Path.GetFileName(e.FileName)).OrderBy(Function(n) n))
        End Using

        ' Into another data folder, after the database is gone.
        Assert.True(database.Remove(TestSqlServer.DataSource, myName))
        Dim other As String = Directory.CreateDirectory(Path.Combine(myDataPath, "other")).FullName
        Dim restorer As New SqlDatabase
        ' The restore goes into the given data folder. It returns an integrated-security
        ' connection string for the database named in the archive and sets ClientName to the name
        ' given at backup.
        Dim cs As String = restorer.RestoreZipFile(TestSqlServer.DataSource, other, zip)
        Assert.Equal("Data Source=" & TestSqlServer.DataSource & ";Initial Catalog=" & myName & ";Integrated Security=True;", cs)
        Assert.Equal("Företaget", restorer.ClientName)
        Assert.True(File.Exists(Path.Combine(other, myName & ".mdf")))
        Assert.Equal("Kund", TestSqlServer.Scalar(myName, "SELECT Name FROM ClientTable"))

        ' Over the existing database, which it replaces.
        TestSqlServer.Run(myName, "DELETE FROM ClientTable")
        ' Restoring over the existing database replaces its contents and brings back the deleted
        ' row.
        restorer.RestoreZipFile(TestSqlServer.DataSource, other, zip)
        Assert.Equal("Kund", TestSqlServer.Scalar(myName, "SELECT Name FROM ClientTable"))

        ' From an archive that already lies in the data path, which stays.
        TestSqlServer.Run(myName, "DELETE FROM ClientTable")
        ' The archive already lies in the target data folder and is left in place.
        restorer.RestoreZipFile(TestSqlServer.DataSource, myDataPath, zip)
        Assert.Equal("Kund", TestSqlServer.Scalar(myName, "SELECT Name FROM ClientTable"))
        Assert.True(File.Exists(zip))
    End Sub

    <Fact>
    Public Sub RemoveDropsTheDatabase()
        Dim database As New SqlDatabase
        Dim name As String = database.Create(TestSqlServer.DataSource, myDataPath, "Bod & Co " & myName)
        ' With no name, the database that this instance created.
        Assert.True(database.Remove(TestSqlServer.DataSource))
        Assert.Equal(4060, Assert.Throws(Of SqlException)(Function() TestSqlServer.Scalar(name, "SELECT 1")).Number)
        ' Removing a database that no longer exists returns False.
        Assert.False(New SqlDatabase().Remove(TestSqlServer.DataSource, name))
    End Sub

    <Fact>
    Public Sub ClientFilesConnectionStringsAndFolders()
        Dim database As New SqlDatabase
        Dim cs As String = "Data Source=SRV;Initial Catalog=Acme;Integrated Security=True;"
        ' Returns the value of a single key, or Nothing when the key is absent.
        Assert.Equal("Acme", database.GetDataFromConnectionString(cs, "Initial Catalog"))
        Assert.Null(database.GetDataFromConnectionString(cs, "User ID"))

        ' "%" is dropped from the name and the .belvodex extension is added.
        Assert.Equal("Acme.belvodex", database.GetCompanyFilename(myDataPath, "Ac%me", cs))
        File.WriteAllText(Path.Combine(myDataPath, "Acme.belvodex"), "[Database]" & vbCrLf & "ConnectionString=" & cs & vbCrLf)
        ' Reads ConnectionString from the [Database] section; a missing file gives an empty
        ' string.
        Assert.Equal(cs, database.GetConnectionStringFromClientFile(Path.Combine(myDataPath, "Acme.belvodex")))
        Assert.Equal("", database.GetConnectionStringFromClientFile(Path.Combine(myDataPath, "Missing.belvodex")))
        ' An existing file with this name that holds the same connection string is reused.
        Assert.Equal("Acme.belvodex", database.GetCompanyFilename(myDataPath, "Acme", cs))
        ' A file that holds another connection string, even one differing only in the catalog,
        ' moves the name on to "Acme(1)".
        Assert.Equal("Acme(1).belvodex", database.GetCompanyFilename(myDataPath, "Acme", "Data Source=OTHER;Initial Catalog=Beta;"))
        Assert.Equal("Acme(1).belvodex", database.GetCompanyFilename(myDataPath, "Acme", "Data Source=SRV;Initial Catalog=Beta;"))

        For Each folder As String In {"2", "3", "10", "notes"}
            Directory.CreateDirectory(Path.Combine(myDataPath, "Updates", folder))
        Next
        ' Folder names are compared as numbers, so 10 beats 3. "notes" is skipped, and a missing
        ' folder gives -1.
        Assert.Equal(10, database.GetHighestFolderID(Path.Combine(myDataPath, "Updates")))
        Assert.Equal(-1, database.GetHighestFolderID(Path.Combine(myDataPath, "Missing")))
    End Sub

End Class
