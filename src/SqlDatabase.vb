' Creates, upgrades, backs up, restores and drops SQL Server databases for the application, driven
' by .sql scripts under the Data folder of the application directory. Create connects to master,
' runs CreateDB.sql and then every script in Data\Tables, and afterwards applies the numbered
' folders in Data\Updates. Update raises an existing database to the highest numbered folder and
' records each finished step in SettingsTable.DatabaseVersion. BackupToZipFile packs a .bak and a
' Settings.ini into a zip, and RestoreZipFile unpacks that layout, reads the catalog name from the
' ini and hands the .bak to Restore. Create and Remove share a remembered database name and a
' suffix counter across calls on the same instance, and most methods read connection strings
' through GetDataFromConnectionString.
#Region " Imports "

Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Text

Imports System.IO
Imports Ionic.Zip
Imports System.Security.Cryptography

Imports System.Management

#End Region

#Region " Enumerations "

#End Region

Public Class SqlDatabase

#Region " Enums "

    ''' <summary>
    ''' Stages reported by Create through StatusChanged, in this order.
    ''' </summary>
    Public Enum Status
        Connecting
        CreateDatabase
        CreateTables
        Disconnecting
    End Enum

#End Region

#Region " Events "

    ''' <summary>
    ''' Raised only by Create, on the calling thread, just before each stage starts; Disconnecting
    ''' comes after all work is done and before the connection is closed.
    ''' </summary>
    Event StatusChanged(ByVal Status As Status)

#End Region

#Region " Local Functions "

    ''' <summary>
    ''' Kept for the life of the instance, so suffix numbers keep rising across Create calls instead
    ''' of restarting at 1; the retry in Create stops once it reaches 99.
    ''' </summary>
    Private myDatabaseNameCounter As Integer = 0
    ''' <summary>
    ''' Set by the first Create or Remove call that passes a non-empty name; later calls with an
    ''' empty name use it.
    ''' </summary>
    Private myDatabaseName As String = ""
    ''' <summary>
    ''' Filled in by Create with the connection string of the new database, using the same
    ''' authentication choice that was used against master.
    ''' </summary>
    Public ConnectionString As String = ""
    ''' <summary>
    ''' Filled in by RestoreZipFile from the ClientName key of the extracted Settings.ini.
    ''' </summary>
    Public ClientName As String = ""

    ''' <summary>
    ''' Appends a line with a timestamp, its milliseconds, a tab and the message to Logg.log in the
    ''' application directory; any write error is swallowed.
    ''' </summary>
    Private Sub Logg(ByVal message As String)
        Try
            My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\Logg.log", Now() & " " & Now.Millisecond & vbTab & message & vbCrLf & vbCrLf, True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the database name that was actually created, which may carry a "(n)" suffix. A
    ''' server name is required, and so is a database name, either passed in or remembered from an
    ''' earlier call. Stages run in order: connect to master, run CreateDB.sql, run the table
    ''' scripts, then apply pending update folders.
    ''' </summary>
    Public Function Create(ByVal dataSource As String, ByVal path As String, ByVal databaseName As String, Optional ByVal userID As String = "", Optional ByVal password As String = "") As String
        Dim sqlConnection1 As New System.Data.SqlClient.SqlConnection
        Dim comm As SqlCommand = Nothing
        Dim Script As String
        Dim SqlFileInfo As FileInfo
        Dim files() As String
        Dim file As String
        Dim settingsTable As SqlTable

        Try
            ' The first non-empty name is remembered for the instance, cleaned, and later calls
            ' with an empty name fall back to it.
            If myDatabaseName.Length = 0 And databaseName.Length > 0 Then myDatabaseName = CheckDatabaseNameForIllegalCharacters(databaseName)
            If databaseName.Length = 0 And myDatabaseName.Length > 0 Then
                databaseName = myDatabaseName
            Else
                If databaseName.Length = 0 Then
                    Throw New Exception("Inget databasnamn angivet!")
                End If
            End If

            If dataSource.Length = 0 Then Throw New Exception("Inget servernamn angivet!")
            ' A remembered name is already cleaned, so cleaning it again here changes nothing.
            databaseName = CheckDatabaseNameForIllegalCharacters(databaseName)

            ' The existence check runs against the local file system, so it only sees .mdf files
            ' in a path this machine can reach.
            Dim DataFile As String = path & "\" & databaseName & ".mdf"
            ' Each .mdf file already on disk bumps the instance counter, and the candidate is
            ' built from the cleaned name. Example: with path C:\Data and name Acme, an
            ' existing C:\Data\Acme.mdf gives C:\Data\Acme(1).mdf and the database name
            ' Acme(1).
            While IO.File.Exists(DataFile)
                myDatabaseNameCounter += 1
                DataFile = path & "\" & databaseName & "(" & myDatabaseNameCounter.ToString & ").mdf"
            End While

            'Getting Database Name From Datafile
            databaseName = DataFile.Replace(".mdf", "").Replace(path, "").Replace("\", "")


            ' The new database does not exist yet, so the connection goes to master.
            RaiseEvent StatusChanged(Status.Connecting)

            With sqlConnection1
                ' A one-second connect timeout makes an unreachable server fail quickly.
                .ConnectionString = "Initial Catalog=master;Connection Timeout=1;Data Source=" & dataSource & ";"
                ' An empty userID selects Windows integrated authentication; otherwise the SQL
                ' login and password go inline into the string. Remove and ResetTransportLayer use
                ' the same rule.
                If userID.Length = 0 Then
                    .ConnectionString += "Integrated Security=True;"
                Else
                    .ConnectionString += "Persist Security Info=True;User ID=" & userID & ";Password=" & password & ";"
                End If
                .Open()
            End With

            RaiseEvent StatusChanged(Status.CreateDatabase)

            ' CreateDB.sql gets {CompanyName} replaced with the final name and {SQLDataPath} with
            ' the target folder plus a trailing backslash.
            SqlFileInfo = New FileInfo(My.Application.Info.DirectoryPath & "\Data\CreateDB.sql")
            Script = IO.File.ReadAllText(SqlFileInfo.FullName)
            ' GO is a batch separator of the client tools that SqlCommand does not accept, so
            ' each line that holds only GO is blanked and the whole script is sent as one batch.
            Script = RegularExpressions.Regex.Replace(Script.Replace("{CompanyName}", databaseName).Replace("{SQLDataPath}", path & "\"), "^[ \t]*GO[ \t]*\r?$", " ", RegularExpressions.RegexOptions.Multiline Or RegularExpressions.RegexOptions.IgnoreCase)
            comm = New System.Data.SqlClient.SqlCommand(Script, sqlConnection1)
            ' Any error in the script leaves the method through the Catch blocks below.
            comm.ExecuteNonQuery()

            RaiseEvent StatusChanged(Status.CreateTables)

            'We create all tables
            files = Directory.GetFiles(My.Application.Info.DirectoryPath & "\Data\Tables", "*.sql")
            ' Each table script runs on the same master connection with only {CompanyName}
            ' substituted, so the script itself has to address the new database.
            For Each file In files
                SqlFileInfo = New FileInfo(file)
                Script = RegularExpressions.Regex.Replace(IO.File.ReadAllText(SqlFileInfo.FullName).Replace("{CompanyName}", databaseName), "^[ \t]*GO[ \t]*\r?$", " ", RegularExpressions.RegexOptions.Multiline Or RegularExpressions.RegexOptions.IgnoreCase)
                comm = New System.Data.SqlClient.SqlCommand(Script, sqlConnection1)
                comm.ExecuteNonQuery()
            Next

            ' This string has no Connection Timeout, so the provider default applies to later use.
            ConnectionString = "Data Source=" & dataSource & ";Initial Catalog=" & databaseName & ";"
            If userID.Length = 0 Then
                ConnectionString += "Integrated Security=True;"
            Else
                ConnectionString += "Persist Security Info=True;User ID=" & userID & ";Password=" & password & ";"
            End If

            ' Pending updates run only when the table scripts put a row into SettingsTable.
            ' Example: DatabaseVersion 3 with update folders up to 5 runs folders 4 and 5. With no
            ' Updates folder the highest ID is -1 and the loop does not run.
            settingsTable = New SqlTable(ConnectionString, "SettingsTable", "SELECT * FROM SettingsTable", False)
            If settingsTable.Rows.Count > 0 Then
                Dim HighestVersion As Integer
                HighestVersion = GetHighestFolderID(My.Application.Info.DirectoryPath & "\Data\Updates")
                For i = settingsTable.Rows(0).Item("DatabaseVersion") + 1 To HighestVersion
                    ' A failed folder leaves DatabaseVersion unchanged, but the loop still goes on
                    ' to the next version.
                    If UpdateScriptFiles(ConnectionString, i) Then
                        ' The table is reloaded before each write so that the saved row reflects
                        ' the current database contents.
                        settingsTable = New SqlTable(ConnectionString, "SettingsTable", True, "*", "", "", False)
                        settingsTable.Rows(0).Item("DatabaseVersion") = i
                        settingsTable.Save(False)
                    End If
                Next
            End If

            RaiseEvent StatusChanged(Status.Disconnecting)

            Return databaseName
        Catch exComFromWebclient As System.Net.WebException
            Throw New Exception("Ingen åtkomst till servern eller nätverket!")
        Catch SqlExc As SqlException
            ' Only the SQL error numbers listed here get special handling; all others are rethrown
            ' unchanged.
            Select Case SqlExc.Number
                ' Error -1 is turned into a readable message about the network name.
                Case -1
                    Throw New Exception("Nätverksnamnet kunde inte hittas!")
                ' Error 1801 starts a recursive retry that appends the counter to the name in use
                ' at that point. Example: Acme with the counter at 0 is retried as Acme(1). The
                ' counter rises with each retry, and once it reaches 99 the original exception is
                ' rethrown.
                Case 1801
                    If myDatabaseNameCounter < 99 Then
                        myDatabaseNameCounter += 1
                        Return Create(dataSource, path, databaseName & "(" & myDatabaseNameCounter.ToString() & ")", userID, password)
                    Else
                        Throw SqlExc
                    End If
                ' Error 4060 is rethrown as is, the same as Case Else.
                Case 4060

                    Throw SqlExc
                ' Error 18456 is turned into a message about the user name or password.
                Case 18456

                    Throw New Exception("Felaktigt användarnamn eller lösenord!")
                Case Else
                    Throw SqlExc
            End Select
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on every path, including after a recursive retry has returned or thrown.
            sqlConnection1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Opens and closes a master connection using the same authentication rule as Create; a failure
    ''' to open is rethrown to the caller.
    ''' </summary>
    Private Function ResetTransportLayer(ByVal dataSource As String, Optional ByVal userID As String = "", Optional ByVal password As String = "") As Boolean
        Dim sqlConnection1 As New System.Data.SqlClient.SqlConnection
        Dim comm As SqlCommand = Nothing

        Try
            With sqlConnection1
                .ConnectionString = "Initial Catalog=master;Connection Timeout=1;Data Source=" & dataSource & ";"
                If userID.Length = 0 Then
                    .ConnectionString += "Integrated Security=True;"
                Else
                    .ConnectionString += "Persist Security Info=True;User ID=" & userID & ";Password=" & password & ";"
                End If
                .Open()
            End With
        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the whole script as one batch on a new connection built from connectionString. It
    ''' returns True on success, and also for SqlException numbers 2714, 2705, 2627 and 3701, so a
    ''' script that is re-run against objects that already exist still counts as success. Any other
    ''' SQL error number leaves the Catch without a Return, so the Boolean default False comes back.
    ''' Other exceptions return False.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal connectionString As String, ByVal sqlScript As String) As Boolean
        Dim sqlConnection1 As New System.Data.SqlClient.SqlConnection
        Dim comm As SqlCommand = Nothing
        Dim ScriptDone As String = ""
        Try
            With sqlConnection1
                .ConnectionString = connectionString
                .Open()
            End With

            ' {CompanyName} is replaced with the Initial Catalog value and each line of GO with
            ' blank lines, so the script runs as one batch.
            ScriptDone = RegularExpressions.Regex.Replace(sqlScript.Replace("{CompanyName}", GetDataFromConnectionString(connectionString, "Initial Catalog")), "^[ \t]*GO[ \t]*\r?$", " " & vbCrLf & vbCrLf, RegularExpressions.RegexOptions.Multiline Or RegularExpressions.RegexOptions.IgnoreCase)
            ' {CompanyName} is taken from the Initial Catalog of the same connection string.
            ' Example: "Initial Catalog=Acme" gives Acme.
            comm = New System.Data.SqlClient.SqlCommand(ScriptDone, sqlConnection1)  'Kör SQL-komandot

            comm.ExecuteNonQuery()
            Return True
        Catch sqlExcept As SqlException
            Select Case sqlExcept.Number
                Case 2714 'There is already an object named '' in the database.
                    Return True
                ' Error numbers 2705 and 3701 are also treated as success.
                Case 2705
                    Return True
                Case 2627 'Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object
                    Return True
                Case 3701
                    Return True
            End Select
        Catch ex As Exception
            Return False
        Finally
            sqlConnection1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads the whole file and passes it to the string overload. The script text goes to the
    ''' shared log and to the console only when that call succeeds. A read error gives False, and an
    ''' unsuccessful run falls through to the default False.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal connectionString As String, ByVal sqlScriptFile As FileInfo) As Boolean
        Dim reader As StreamReader = Nothing

        Try
            reader = sqlScriptFile.OpenText()
            Dim script As String = reader.ReadToEnd
            If ExecuteNonQuery(connectionString, script) Then
                Globals.Logg(String.Format("ExcuteNonQuery: {0}", script))
                Console.WriteLine(String.Format("ExcuteNonQuery: {0}", script))
                Return True
            End If

        Catch ex As Exception
            Return False
        Finally
            ' Closes the reader on every path, including after an early Return.
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Function
    ''' <summary>
    ''' Connects straight to the target database with Windows authentication and runs three steps,
    ''' each in its own Try whose errors are discarded: add a server login with that database as its
    ''' default, add a database user, and add that user to db_owner. An existing login or user
    ''' therefore does not stop the later steps. The result is True whenever the connection opened
    ''' and False only if setting it up or opening it failed.
    ''' </summary>
    Public Function SetUserToDatabase(ByVal dataSource As String, ByVal databaseName As String, ByVal userID As String, ByVal password As String) As Boolean
        Try
            Dim sqlConnection1 As New System.Data.SqlClient.SqlConnection
            Dim comm As SqlCommand = Nothing


            With sqlConnection1
                .ConnectionString = "Initial Catalog=" & databaseName & ";Connection Timeout=1;Data Source=" & dataSource & ";Integrated Security=SSPI;"
                'Server windows authentification
                .Open()
            End With

            Dim sql As String = ""
            Try
                ' USE master switches the same connection to master for this batch. The login
                ' name, password and default database go in as parameters, not as text.
                sql = "USE master  " & vbCrLf & "EXEC sp_addlogin @loginame, @passwd, @defdb "
                comm = New System.Data.SqlClient.SqlCommand(sql, sqlConnection1)
                comm.Parameters.AddWithValue("@loginame", userID)
                comm.Parameters.AddWithValue("@passwd", password)
                comm.Parameters.AddWithValue("@defdb", databaseName)
                comm.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Try
                ' The database name is bracket-quoted with any ] doubled, and the batch switches
                ' back to that database.
                sql = "USE [" & databaseName.Replace("]", "]]") & "] " & vbCrLf & "EXEC sp_adduser @loginame"
                comm = New System.Data.SqlClient.SqlCommand(sql, sqlConnection1)
                comm.Parameters.AddWithValue("@loginame", userID)
                comm.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Try
                ' db_owner is passed as the role parameter, so the login gets full rights in that
                ' database.
                sql = "USE [" & databaseName.Replace("]", "]]") & "] " & vbCrLf & "EXEC sp_addrolemember @rolename, @membername "
                comm = New System.Data.SqlClient.SqlCommand(sql, sqlConnection1)
                comm.Parameters.AddWithValue("@rolename", "db_owner")
                comm.Parameters.AddWithValue("@membername", userID)
                comm.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            ' Only reached on the success path; if Open throws, the outer Catch returns False
            ' without closing.
            sqlConnection1.Close()
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Cleans a name for use as a database and file name: it strips a fixed set of punctuation,
    ''' collapses double spaces, maps å, ä and ö to a and o, and finally removes every space.
    ''' Parentheses, digits, hyphens and underscores are kept, so "(1)" suffixes survive. Example:
    ''' "Åkes Bygg &amp; Co." becomes "Åkes Bygg  Co", then "Åkes Bygg Co", then "Akes Bygg Co", and
    ''' finally "AkesByggCo".
    ''' </summary>
    Private Function CheckDatabaseNameForIllegalCharacters(ByVal databaseName As String) As String
        Dim NewDatabaseName As String
        NewDatabaseName = databaseName

        NewDatabaseName = Replace(NewDatabaseName, "½", "")
        NewDatabaseName = Replace(NewDatabaseName, "§", "")
        NewDatabaseName = Replace(NewDatabaseName, "@", "")
        NewDatabaseName = Replace(NewDatabaseName, "£", "")
        NewDatabaseName = Replace(NewDatabaseName, "$", "")
        NewDatabaseName = Replace(NewDatabaseName, """", "")
        NewDatabaseName = Replace(NewDatabaseName, "#", "")
        NewDatabaseName = Replace(NewDatabaseName, "¤", "")
        NewDatabaseName = Replace(NewDatabaseName, "%", "")
        NewDatabaseName = Replace(NewDatabaseName, "&", "")
        NewDatabaseName = Replace(NewDatabaseName, "/", "")
        NewDatabaseName = Replace(NewDatabaseName, "=", "")
        NewDatabaseName = Replace(NewDatabaseName, "?", "")
        NewDatabaseName = Replace(NewDatabaseName, "+", "")
        NewDatabaseName = Replace(NewDatabaseName, "\", "")
        NewDatabaseName = Replace(NewDatabaseName, "´", "")
        NewDatabaseName = Replace(NewDatabaseName, "`", "")
        NewDatabaseName = Replace(NewDatabaseName, "¨", "")
        NewDatabaseName = Replace(NewDatabaseName, "~", "")
        NewDatabaseName = Replace(NewDatabaseName, "^", "")
        NewDatabaseName = Replace(NewDatabaseName, "*", "")
        NewDatabaseName = Replace(NewDatabaseName, "'", "")
        NewDatabaseName = Replace(NewDatabaseName, ";", "")
        NewDatabaseName = Replace(NewDatabaseName, ",", "")
        NewDatabaseName = Replace(NewDatabaseName, ":", "")
        NewDatabaseName = Replace(NewDatabaseName, ".", "")
        NewDatabaseName = Replace(NewDatabaseName, "<", "")
        NewDatabaseName = Replace(NewDatabaseName, ">", "")
        NewDatabaseName = Replace(NewDatabaseName, "|", "")

        ' This single pass turns three spaces into two; the last step removes any spaces that
        ' remain, so the count does not matter.
        NewDatabaseName = Replace(NewDatabaseName, "  ", " ")
        NewDatabaseName = Replace(NewDatabaseName, "å", "a")
        NewDatabaseName = Replace(NewDatabaseName, "ä", "a")
        NewDatabaseName = Replace(NewDatabaseName, "ö", "o")
        NewDatabaseName = Replace(NewDatabaseName, "Å", "A")
        NewDatabaseName = Replace(NewDatabaseName, "Ä", "A")
        NewDatabaseName = Replace(NewDatabaseName, "Ö", "O")
        ' Runs last, after the space collapse and the letter mapping, and removes every remaining
        ' space.
        NewDatabaseName = Replace(NewDatabaseName, " ", "")


        Return NewDatabaseName
    End Function
    ''' <summary>
    ''' Asks the server for the logical file names inside a backup with RESTORE FILELISTONLY, whose
    ''' first column is the logical name. Restore uses the first column of rows 0 and 1 as the data
    ''' and log names. This always uses integrated security. On any failure it returns a one-column
    ''' table holding dbName and dbName_log instead.
    ''' </summary>
    Private Function GetLogicalNameTable(ByVal dataSource As String, ByVal fileName As String, ByVal dbName As String) As DataTable
        Dim sqlConnection1 As New System.Data.SqlClient.SqlConnection
        Dim sqlAdapter As SqlDataAdapter = Nothing
        Dim result As New DataTable

        Try
            With sqlConnection1
                .ConnectionString = "Initial Catalog=master;Connection Timeout=1;Integrated Security=True;Data Source=" & dataSource & ";"
                Globals.Logg("BelvoDex.Core.Database.GetLogicalNameTable ConnectionString: " & .ConnectionString)

                ' Single quotes in the path are doubled so the path stays inside the T-SQL string
                ' literal; Fill opens and closes the connection itself.
                sqlAdapter = New SqlDataAdapter("Use Master" & vbCrLf & "RESTORE FILELISTONLY" & vbCrLf & "FROM DISK ='" & fileName.Replace("'", "''") & "'", .ConnectionString)
            End With

            sqlAdapter.Fill(result)
            Return result
        Catch ex As Exception
            ' The fallback table is built only here, so a successful read returns the server's
            ' full column set unchanged.
            result.Columns.Add("DataName", GetType(String))
            result.Rows.Add(dbName)
            result.Rows.Add(dbName & "_log")
            Return result
        End Try
    End Function

    ''' <summary>
    ''' The backup is written by the SQL Server process, so BackupFilename is interpreted as a path
    ''' on the server's machine. The method produces a zip next to zipFile that holds the .bak and a
    ''' Settings.ini, removes the loose files afterwards and rethrows any error.
    ''' </summary>
    Public Function BackupToZipFile(ByVal connectionString As String, ByVal clientName As String, ByVal zipFile As String, ByVal licenseKey As String, ByVal email As String) As Boolean
        Try
            ' GetTempFileName creates an empty file; only its generated name is reused, moved into
            ' the zip's folder, so the temp file itself is deleted.
            Dim TempFilename As String = My.Computer.FileSystem.GetTempFileName
            Dim BackupFilename As String = String.Format("{0}\{1}", Path.GetDirectoryName(zipFile), Path.GetFileName(TempFilename))
            File.Delete(TempFilename)
            If File.Exists(BackupFilename) Then File.Delete(BackupFilename)
            Dim conn As New SQLData(connectionString)
            Dim DatabaseName As String = GetDataFromConnectionString(connectionString, "Initial Catalog")

            ' sp_MSforeachtable substitutes each table name for ?, so statistics on every table
            ' are refreshed before the backup; the next two calls clear the plan and buffer
            ' caches.
            conn.RunQuery("sp_MSForeachtable ""UPDATE STATISTICS ? WITH FULLSCAN""", False, False)
            conn.RunQuery("dbcc freeproccache", False, False)
            conn.RunQuery("dbcc dropcleanbuffers", False, False)
            ' WITH FORMAT starts a new media set, and the log backup is then appended to the same
            ' file, so the .bak holds both backup sets. The database name is double-quoted with
            ' embedded quotes doubled.
            conn.RunQuery(String.Format("BACKUP DATABASE ""{0}"" TO DISK='{1}' WITH FORMAT", DatabaseName.Replace("""", """"""), BackupFilename.Replace("'", "''")), False, False)
            conn.RunQuery(String.Format("BACKUP LOG ""{0}"" TO DISK='{1}'", DatabaseName.Replace("""", """"""), BackupFilename.Replace("'", "''")), False, False)

            ' Example: D:\Backup\Acme.zip gives D:\Backup\Acme.bak; RestoreZipFile relies on this
            ' same base-name pairing.
            Dim FinalBackupFile As String = zipFile.Replace(".zip", ".bak")
            If File.Exists(FinalBackupFile) Then File.Delete(FinalBackupFile)
            IO.File.Copy(BackupFilename, FinalBackupFile)
            IO.File.Delete(BackupFilename)

            ' The "\n" markers are replaced with vbNewLine after formatting. The file is written
            ' in the system's default ANSI encoding, and RestoreZipFile reads the Initial Catalog
            ' and ClientName keys from the Database section.
            Dim SettingsFilename As String = Path.GetDirectoryName(zipFile) & "\" & "Settings.ini"
            If File.Exists(SettingsFilename) Then File.Delete(SettingsFilename)
            Dim SettingsText As String = String.Format("[Database]\nInitial Catalog={0}\nClientName={1}\nFileName={2}\nLicensekey={3}\nEmail={4}\n", GetDataFromConnectionString(connectionString, "Initial Catalog"), clientName, Path.GetFileName(zipFile).Replace(".zip", ".bak"), licenseKey, email).Replace("\n", vbNewLine)
            My.Computer.FileSystem.WriteAllText(SettingsFilename, SettingsText, False, System.Text.Encoding.Default)

            If File.Exists(zipFile) Then File.Delete(zipFile)

            ' AddFile is given a full path, so the entries keep their folder structure inside the
            ' archive, which is why RestoreZipFile flattens folders on extract.
            Using ArkivOutFile As New Ionic.Zip.ZipFile()
                ArkivOutFile.AddFile(FinalBackupFile)
                ArkivOutFile.AddFile(SettingsFilename)
                ArkivOutFile.Save(zipFile)
            End Using

            ' The loose .bak and Settings.ini are deleted only after the archive has been saved.
            IO.File.Delete(FinalBackupFile)
            IO.File.Delete(SettingsFilename)
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Extracts a zip made by BackupToZipFile into path, restores the .bak it contains onto
    ''' dataSource with integrated security, and deletes the extracted files afterwards. It returns
    ''' the connection string of the restored database and also sets ClientName.
    ''' </summary>
    Public Function RestoreZipFile(ByVal dataSource As String, ByVal path As String, ByVal zipFile As String) As String
        Try
            ' A trailing backslash is trimmed so that the later path & "\" does not produce a
            ' doubled separator.
            If path.EndsWith("\") Then path = path.Substring(0, path.Length - 1)
            Dim ConString As String = ""
            Dim BackupFilename, ZipFileTempFile, SettingsFilename As String

            ZipFileTempFile = ""
            BackupFilename = ""
            SettingsFilename = ""
            Globals.Logg("RestoreZipFile.CheckPreviousFiles")
            ZipFileTempFile = path & "\" & IO.Path.GetFileName(zipFile)
            ' An archive that already lies in the data path is used where it is, and kept.
            Dim CopyZipFile As Boolean = Not IO.Path.GetFullPath(ZipFileTempFile).Equals(IO.Path.GetFullPath(zipFile), StringComparison.OrdinalIgnoreCase)
            If CopyZipFile And File.Exists(ZipFileTempFile) Then File.Delete(ZipFileTempFile)
            If File.Exists(SettingsFilename) Then File.Delete(SettingsFilename)

            If CopyZipFile Then IO.File.Copy(zipFile, ZipFileTempFile)
            ' The .bak inside the zip is expected to share the zip's base name. Example: Acme.zip
            ' gives path\Acme.bak.
            BackupFilename = ZipFileTempFile.Replace(".zip", ".bak")
            SettingsFilename = path & "\Settings.ini"

            Globals.Logg("RestoreZipFile.Exctract")
            Using ZipInFile As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(ZipFileTempFile)
                ' Flattening drops the folder paths stored by AddFile, so both files land directly
                ' in path, and existing copies are overwritten.
                ZipInFile.FlattenFoldersOnExtract = True
                ZipInFile.ExtractAll(path, ExtractExistingFileAction.OverwriteSilently)
            End Using


            'Läs inställningsfil.
            Dim SettingsIni As New INIReader(IO.Path.GetDirectoryName(ZipFileTempFile) & "\Settings.ini")
            ' If the key is missing, "Master" is used as the name; it is cleaned the same way
            ' Create cleans names, so the restored name follows the same rules.
            Dim databaseName As String = CheckDatabaseNameForIllegalCharacters(SettingsIni.ReadString("Database", "Initial Catalog", "Master"))
            ClientName = SettingsIni.ReadString("Database", "ClientName", "Namnlös")


            ' No Connection Timeout is set here; Restore prepends its own.
            ConString = "Data Source=" & dataSource & ";Initial Catalog=" & databaseName & ";Integrated Security=True;"
            Globals.Logg(String.Format("RestoreZipFile.Restore - ConnectionString: {0} Bakfile: {1} Path: {2}", ConString, BackupFilename, path))
            Restore(ConString, BackupFilename, path)

            Globals.Logg("RestoreZipFile.DeleteTempFiles")
            File.Delete(BackupFilename)
            File.Delete(SettingsFilename)
            If CopyZipFile Then File.Delete(ZipFileTempFile)
            Return ConString
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Restores a .bak over the database named in connectionString. It first probes for that
    ''' database by opening it and selecting from ClientTable. If the probe succeeds, the restore
    ''' batch forces single-user mode first and multi-user mode is restored afterwards; if it fails,
    ''' a plain restore is used. The data and log files are moved to dataPath\Name.mdf and
    ''' dataPath\Name.ldf, and REPLACE overwrites what is there.
    ''' </summary>
    Private Function Restore(ByVal connectionString As String, ByVal fileName As String, ByVal dataPath As String)
        Dim sqlConnection1 As New SqlConnection
        Dim com As SqlCommand
        Dim DatabaseName As String

        Try
            DatabaseName = GetDataFromConnectionString(connectionString, "Initial Catalog")
            Dim DataSource As String = GetDataFromConnectionString(connectionString, "Data Source")
            ' The logical names are needed for the MOVE clauses below. The fallback table from
            ' GetLogicalNameTable still provides the two rows they read.
            Dim LogicalTable As DataTable = GetLogicalNameTable(DataSource, fileName, DatabaseName)

            Dim SqlStr As String = ""
            com = Nothing
            With sqlConnection1
                ' The one-second timeout makes the probe fail fast when the database or server is
                ' not there.
                .ConnectionString = "Connection Timeout=1;" & connectionString
                Try
                    .Open()
                    Globals.Logg("Restore.Open")
                    SqlStr = "SELECT * FROM ClientTable;"
                    com = New SqlCommand(SqlStr, sqlConnection1)
                    com.ExecuteNonQuery()


                    ' Rows are used by position: row 0 is moved to the .mdf and row 1 to the .ldf.
                    ' Example: database Acme with dataPath D:\Data gives MOVE 'row0' TO
                    ' 'D:\Data\Acme.mdf', MOVE 'row1' TO 'D:\Data\Acme.ldf'. SET SINGLE_USER WITH
                    ' ROLLBACK IMMEDIATE disconnects other sessions so the restore can replace the
                    ' database.
                    SqlStr = "Use Master" & vbCrLf & "ALTER DATABASE """ & DatabaseName.Replace("""", """""") & """" & vbCrLf & "SET SINGLE_USER WITH ROLLBACK IMMEDIATE" & vbCrLf & "RESTORE DATABASE """ & DatabaseName.Replace("""", """""") & """ FROM DISK = '" & fileName.Replace("'", "''") & "' WITH MOVE '" & LogicalTable.Rows(0).Item(0).ToString.Replace("'", "''") & "' TO '" & (dataPath & "\" & DatabaseName).Replace("'", "''") & ".mdf', MOVE '" & LogicalTable.Rows(1).Item(0).ToString.Replace("'", "''") & "' TO '" & (dataPath & "\" & DatabaseName).Replace("'", "''") & ".ldf', NOUNLOAD, REPLACE"

                    .Close()
                    Globals.Logg("Restore.Close")
                Catch ex As Exception
                    ' Any failure to open the database or to query ClientTable leads here and
                    ' selects the restore without the single-user step.
                    SqlStr = "Use Master;" & vbCrLf & "RESTORE DATABASE """ & DatabaseName.Replace("""", """""") & """ FROM DISK = '" & fileName.Replace("'", "''") & "' WITH MOVE '" & LogicalTable.Rows(0).Item(0).ToString.Replace("'", "''") & "' TO '" & (dataPath & "\" & DatabaseName).Replace("'", "''") & ".mdf', MOVE '" & LogicalTable.Rows(1).Item(0).ToString.Replace("'", "''") & "' TO '" & (dataPath & "\" & DatabaseName).Replace("'", "''") & ".ldf', NOUNLOAD, REPLACE"
                    Globals.Logg("Restore.NoPreviousDatabase")
                End Try

                If sqlConnection1.State = ConnectionState.Open Then sqlConnection1.Close()
                ' The connection is moved to Master by text replacement, so this session does not
                ' hold the target database open during RESTORE.
                sqlConnection1.ConnectionString = sqlConnection1.ConnectionString.Replace("Initial Catalog=" & GetDataFromConnectionString(connectionString, "Initial Catalog"), "Initial Catalog=Master")
                .Open()
                Globals.Logg(String.Format("Restore.Open - ConnectionString: {0}", sqlConnection1.ConnectionString))
            End With

            com = New SqlCommand(SqlStr, sqlConnection1)
            Globals.Logg(String.Format("Restore.ExcecuteNonQuery: {0}", SqlStr))
            com.ExecuteNonQuery()
            ' IndexOf is never 0 here because the batch starts with "Use Master", so a result
            ' above 0 means the single-user step was part of the batch.
            If SqlStr.IndexOf("SINGLE_USER") > 0 Then
                SqlStr = "ALTER DATABASE """ & DatabaseName.Replace("""", """""") & """" & vbCrLf & "SET MULTI_USER"
                com = New SqlCommand(SqlStr, sqlConnection1)
                Globals.Logg(String.Format("Restore.ExcecuteNonQuery: {0}", SqlStr))
                com.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If sqlConnection1.State = ConnectionState.Open Then sqlConnection1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Splits on ';' and returns the first part that starts with find, with "find=" removed. The
    ''' match is case-sensitive with no trimming, so a space before the key prevents a match.
    ''' Example: "Data Source=srv;Initial Catalog=Acme;" with "Initial Catalog" gives "Acme". With
    ''' no match the loop ends without a Return, and the String default Nothing is returned.
    ''' </summary>
    Public Function GetDataFromConnectionString(ByVal connectionString As String, ByVal find As String) As String
        Try
            Dim SplitCon() As String = connectionString.Split(CChar(";"))
            For i = 0 To SplitCon.Length - 1
                If SplitCon(i).StartsWith(find) Then
                    Return SplitCon(i).Replace(find & "=", "")
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Brings an existing database up to the highest numbered folder in Data\Updates. A
    ''' SettingsTable with no rows gets a default row at version 1. Update folders are applied in
    ''' order, stopping at the first one that fails, and each success records its version and writes
    ''' an event log entry. After that an optional per-database script named after Initial Catalog
    ''' is run once. The result is whether the last attempted folder succeeded, True if none was
    ''' needed, and False on any other exception.
    ''' </summary>
    Public Function Update(ByVal connectionString As String) As Boolean
        Dim version As Integer = 1
        Dim settingsTable As SqlTable = Nothing
        Dim result As Boolean
        Try
            Try
                settingsTable = New SqlTable(connectionString, "SettingsTable", "SELECT * FROM SettingsTable", False)
            Catch ex As Exception
                ' A failed first load is retried once with the same query; a second failure goes
                ' to the outer Catch.
                settingsTable = New SqlTable(connectionString, "SettingsTable", "SELECT * FROM SettingsTable", False)
            End Try
            If settingsTable.Rows.Count > 0 Then
                ' A NULL DatabaseVersion keeps the default of 1.
                If settingsTable.Rows(0).Item("DatabaseVersion") IsNot Global.System.DBNull.Value Then
                    version = CInt(settingsTable.Rows(0).Item("DatabaseVersion"))
                End If
            Else
                ' The default row starts at version 1, so every update folder from 2 upward then
                ' runs.
                Dim row As DataRow
                row = settingsTable.NewRow
                row("DatabaseVersion") = 1
                row("CashSalesInclVAT") = True
                row("CashWelcomeMessage") = "Välkommen"
                row("CashReceiptAdvertisingTextOnTop") = "Öppettider..."
                row("CashReceiptAdvertisingTextOnBottom") = "Välkommen åter!"
                row("CustomerOrderOurReference") = ""
                row("CashAccountNumber") = 1910
                row("CardAccountNumber") = 1580
                row("GiftCertificateAccountNumber") = 2421
                row("AbstractionAccountNumber") = 1689
                row("RoundOffAccountNumber") = 3740
                row("Vat1AccountNumber") = 2610
                row("Vat2AccountNumber") = 2620
                row("Vat3AccountNumber") = 2630
                row("ReceiptLogoFontSize") = 25
                settingsTable.Rows.Add(row)
                settingsTable.Save(True)
            End If
            Dim HighestVersion As Integer = GetHighestFolderID(My.Application.Info.DirectoryPath & "\Data\Updates")
            result = True
            ' Example: version 1 with folders up to 4 runs 2, 3 and 4. If 3 fails, DatabaseVersion
            ' stays at 2, the loop stops and False is returned. A stored version above the highest
            ' folder makes the loop range empty.
            If version <> HighestVersion And HighestVersion >= 2 Then
                'Walk through all Numeric Folders to update the Database...
                For FileVersion As Integer = version + 1 To HighestVersion
                    result = UpdateScriptFiles(connectionString, FileVersion)
                    If result Then
                        ' Row 0 is the stored row, or the default row just added when the table
                        ' was empty.
                        settingsTable.Rows(0).Item("DatabaseVersion") = FileVersion
                        settingsTable.Save(False)
                        Tools.WriteEventLog(String.Format("Uppdaterat databas {0} till version {1}", GetDataFromConnectionString(connectionString, "Initial Catalog"), FileVersion), EventLogEntryType.Information, 0, 0, "Kassa")
                    Else
                        Exit For
                    End If
                Next
            End If

            'See if the Company (DatabaseName).sql-file exists in the  folder when the Update was made.
            Try
                Dim ScriptFilename As String = String.Format("{0}\{1}.sql", My.Application.Info.DirectoryPath, GetDataFromConnectionString(connectionString, "Initial Catalog"))
                ' The script runs only when it is present and is deleted only after it succeeds,
                ' so a failing script is tried again on the next Update.
                If File.Exists(ScriptFilename) Then
                    Dim ScriptFile As New FileInfo(ScriptFilename)
                    If ExecuteNonQuery(connectionString, ScriptFile) Then
                        ScriptFile = Nothing
                        File.Delete(ScriptFilename)
                    End If
                End If
            Catch exIO As IOException
                ' An IOException only breaks into an attached debugger; any other exception
                ' reaches the outer Catch and gives False.
                If Debugger.IsAttached Then Debugger.Break()
            End Try

            Return result
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs every .sql file in Data\Updates\&lt;version&gt;. A failing file does not stop the
    ''' others, but it makes the result False. A missing folder throws, which also gives False.
    ''' </summary>
    Private Function UpdateScriptFiles(ByVal connectionString As String, ByVal version As Integer) As Boolean
        Try
            Dim result As Boolean = True
            Dim Files() As String = Directory.GetFiles(My.Application.Info.DirectoryPath & "\Data\Updates\" & version.ToString, "*.sql")
            'Get All SQL files in the Updates Folder
            For Each file In Files
                If Not ExecuteNonQuery(connectionString, New FileInfo(file)) Then result = False
            Next
            Return result
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the largest subfolder name that parses as a number, compared as a number and not as
    ''' text. Example: subfolders 1, 2, 10 and Old give 10. It returns -1 when the folder is missing
    ''' or has no numeric subfolder. Convert.ToInt16 limits names to the Int16 range; a larger one
    ''' throws and is rethrown.
    ''' </summary>
    Public Function GetHighestFolderID(ByVal folder As String) As Integer
        Try
            If Not System.IO.Directory.Exists(folder) Then Return -1
            Dim DirInfo As New DirectoryInfo(folder)
            Dim MaxValue As Integer = -1
            For Each Dir As DirectoryInfo In DirInfo.GetDirectories()
                If IsNumeric(Dir.Name) Then
                    If Convert.ToInt16(Dir.Name) > MaxValue Then MaxValue = Convert.ToInt16(Dir.Name)
                End If
            Next
            Return MaxValue
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Uses the same remembered-name rule as Create, but without cleaning the name. It forces
    ''' single-user mode with immediate rollback so open sessions are dropped, then drops the
    ''' database. Any failure, including a missing name or server, returns False.
    ''' </summary>
    Public Function Remove(ByVal dataSource As String, Optional ByVal databaseNameToRemove As String = "", Optional ByVal userID As String = "", Optional ByVal password As String = "") As Boolean
        Dim sqlConnection1 As New System.Data.SqlClient.SqlConnection
        Dim comm As SqlCommand = Nothing

        Try
            If myDatabaseName.Length = 0 And databaseNameToRemove.Length > 0 Then myDatabaseName = databaseNameToRemove
            If databaseNameToRemove.Length = 0 And myDatabaseName.Length > 0 Then
                databaseNameToRemove = myDatabaseName
            Else
                If databaseNameToRemove.Length = 0 Then
                    Throw New Exception("Inget databasnamn angivet!")
                End If
            End If

            If dataSource.Length = 0 Then Throw New Exception("Inget servernamn angivet!")

            With sqlConnection1
                .ConnectionString = "Initial Catalog=master;Connection Timeout=1;Data Source=" & dataSource & ";"
                If userID.Length = 0 Then
                    .ConnectionString += "Integrated Security=True;"
                Else
                    .ConnectionString += "Persist Security Info=True;User ID=" & userID & ";Password=" & password & ";"
                End If
                .Open()
            End With

            ' The database name is bracket-quoted with any ] doubled, here and in the DROP below.
            Dim sql As String = "ALTER DATABASE [" & databaseNameToRemove.Replace("]", "]]") & "] SET Single_USER WITH ROLLBACK IMMEDIATE; "
            comm = New System.Data.SqlClient.SqlCommand(sql, sqlConnection1)
            comm.ExecuteNonQuery()

            sql = "DROP DATABASE [" & databaseNameToRemove.Replace("]", "]]") & "]"
            comm = New System.Data.SqlClient.SqlCommand(sql, sqlConnection1)
            comm.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Return False
        Finally
            sqlConnection1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns only the file name of the .belvodex file to use for name in path. Copy numbers are
    ''' tried recursively, starting from copyNumber, until a number is found whose file is missing
    ''' or whose stored connection points at the same server and database.
    ''' </summary>
    Public Function GetCompanyFilename(ByVal path As String, ByVal name As String, ByVal conString As String, Optional ByVal copyNumber As Integer = 0) As String
        Try
            ' SafeFileName strips characters that are not allowed in file names, and a copy number
            ' above 0 adds "(n)" before the extension.
            Dim NewCompanyName As String = path & "\" & SafeFileName(name) & IIf(copyNumber > 0, "(" & copyNumber.ToString & ")", "") & ".belvodex"
            Dim fileConnectionString As String
            If File.Exists(NewCompanyName) Then
                'Compare ConnectionString if the same Database and return the same File
                fileConnectionString = GetConnectionStringFromClientFile(NewCompanyName)
                ' An existing file is reused only when both Data Source and Initial Catalog
                ' match conString. Otherwise the next copy number is tried, e.g.
                ' Acme.belvodex becomes Acme(1).belvodex. Only the file name is returned.
                If GetDataFromConnectionString(fileConnectionString, "Data Source") <> GetDataFromConnectionString(conString, "Data Source") Or GetDataFromConnectionString(fileConnectionString, "Initial Catalog") <> GetDataFromConnectionString(conString, "Initial Catalog") Then
                    Return IO.Path.GetFileName(GetCompanyFilename(path, name, conString, copyNumber + 1))
                Else
                    Return IO.Path.GetFileName(NewCompanyName)
                End If
            Else
                Return IO.Path.GetFileName(NewCompanyName)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Removes % and every character that Path.GetInvalidFileNameChars reports. Example: "A/B%C"
    ''' gives "ABC".
    ''' </summary>
    Private Function SafeFileName(ByVal fileName As String) As String
        Try
            Dim invalidFileNameChars() As Char = Path.GetInvalidFileNameChars()
            fileName = fileName.Replace("%", "")
            For Each myChar As Char In invalidFileNameChars
                fileName = fileName.Replace(myChar.ToString(), "")
            Next
            Return fileName
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Reads the ConnectionString key from the Database section of a .belvodex file; any read error
    ''' returns String.Empty.
    ''' </summary>
    Public Function GetConnectionStringFromClientFile(ByVal clientFile) As String
        Try
            Dim IniFile As New INIReader(clientFile)
            Return IniFile.ReadString("Database", "ConnectionString")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
#End Region

End Class
