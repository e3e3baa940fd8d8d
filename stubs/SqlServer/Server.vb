' Stand-in for Microsoft SQL Server: the catalog of databases, their owners and the logins in the
' data folder, each database's users in the database itself, and the statements of a batch, run
' on SQLite (one file per database) or, for the server's own commands (databases, backups,
' logins, users), here.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>An error with the number that SQL Server gives it.</summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class Server
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private Const IC As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Const Name As String = "(\[(?:[^\]]|\]\])+\]|""(?:[^""]|"""")+""|[^\s;]+)"
    Private Const Quoted As String = "N?'((?:[^']|'')*)'"
    Private Shared ReadOnly Starters As New HashSet(Of String)({"USE", "SET", "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "EXEC", "RESTORE"})

    Public ReadOnly Sessions As New List(Of Session)
    Private ReadOnly myDataFolder As String
    Private ReadOnly myCatalog As String
    Private ReadOnly myCatalogLock As New Object

    Public Sub New(dataFolder As String)
        Directory.CreateDirectory(dataFolder)
        myDataFolder = dataFolder
        myCatalog = DataSource(Path.Combine(dataFolder, "catalog.db"))
        Catalog("CREATE TABLE IF NOT EXISTS Databases (Name TEXT PRIMARY KEY COLLATE NOCASE, DataFile TEXT, LogFile TEXT, DataName TEXT, LogName TEXT, Owner TEXT)")
        Catalog("CREATE TABLE IF NOT EXISTS Logins (Name TEXT PRIMARY KEY COLLATE NOCASE, Password TEXT, DefaultDatabase TEXT)")
        If DatabasePath("master") Is Nothing Then CreateDatabase("CREATE DATABASE master", "sa")
    End Sub

#Region "Catalog"

    Private Shared Function DataSource(file As String) As String
        Return New SqliteConnectionStringBuilder With {.DataSource = file, .Pooling = False}.ToString()
    End Function

    Private Function Catalog(sql As String, ParamArray values As Object()) As List(Of Object())
        SyncLock myCatalogLock
            Using connection As New SqliteConnection(myCatalog)
                connection.Open()
                Return Query(connection, Nothing, sql, values)
            End Using
        End SyncLock
    End Function

    Private Shared Function Query(connection As SqliteConnection, transaction As SqliteTransaction, sql As String, ParamArray values As Object()) As List(Of Object())
        Using command As SqliteCommand = connection.CreateCommand()
            command.CommandText = sql
            command.Transaction = transaction
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("$" & i, values(i))
            Next
            Dim rows As New List(Of Object())
            Using reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Using
    End Function

    ''' <summary>The row of a database: Name, DataFile, LogFile, DataName, LogName, Owner; Nothing when unknown.</summary>
    Private Function DatabaseRow(database As String) As Object()
        Return Catalog("SELECT Name, DataFile, LogFile, DataName, LogName, Owner FROM Databases WHERE Name = $0", database).FirstOrDefault()
    End Function

    Public Function DatabasePath(database As String) As String
        Dim row As Object() = DatabaseRow(database)
        If row Is Nothing Then Return Nothing
        Return CStr(row(1))
    End Function

    Public Function CanonicalName(database As String) As String
        Return CStr(DatabaseRow(database)(0))
    End Function

    ''' <summary>The login's default database; Nothing when the login fails. A Windows login is let in.</summary>
    Public Function CheckLogin(user As String, password As String, windows As Boolean) As String
        ' Any Windows login is let in with master as its default database, with no check at all.
        ' SQL Server admits a Windows login only when it, or a group it belongs to, has been
        ' granted access.
        If windows Then Return "master"
        Dim login As Object() = Catalog("SELECT Password, DefaultDatabase FROM Logins WHERE Name = $0", user).FirstOrDefault()
        If login Is Nothing OrElse CStr(login(0)) <> password Then Return Nothing
        Return CStr(login(1))
    End Function

    ''' <summary>Whether the login may open the database, or with a role, whether it holds that role there. A
    ''' Windows login is an administrator of the server; a SQL login opens master, the databases it created
    ''' or restored, and those where it is a user.</summary>
    Public Function MayOpen(login As String, windows As Boolean, database As String, Optional role As String = Nothing) As Boolean
        Dim row As Object() = DatabaseRow(database)
        If row Is Nothing Then Return False
        ' A Windows login opens every database here, as if it were a server administrator. In SQL
        ' Server it holds only the rights granted to it.
        If windows OrElse CStr(row(0)) = "master" OrElse login.Equals(Convert.ToString(row(5)), StringComparison.OrdinalIgnoreCase) Then Return True
        Using connection As SqliteConnection = Open(database)
            Return Query(connection, Nothing, "SELECT 1 FROM sysusers WHERE Name = $0 AND ($1 IS NULL OR Role = $1)", login, If(CObj(role), DBNull.Value)).Count > 0
        End Using
    End Function

    Public Function Open(database As String) As SqliteConnection
        Dim connection As New SqliteConnection(DataSource(DatabasePath(database)))
        connection.Open()
        ' The collation of the text columns: case-insensitive and accent-sensitive.
        connection.CreateCollation("CI", Function(x As String, y As String) String.Compare(x, y, CultureInfo.InvariantCulture, CompareOptions.IgnoreCase))
        Return connection
    End Function

    ''' <summary>The other sessions on the database roll back and let go of it.</summary>
    Private Sub LetGo(database As String, session As Session)
        SyncLock Sessions
            For Each other As Session In Sessions
                If other IsNot session AndAlso other.Database.Equals(database, StringComparison.OrdinalIgnoreCase) Then other.EndTransaction(False)
            Next
        End SyncLock
    End Sub

#End Region

#Region "Batches"

    ''' <summary>Runs the statements of a batch; False after the first that fails.</summary>
    Public Function Execute(session As Session, sql As String, parameters As Dictionary(Of String, Object), reply As TokenWriter, inProcedure As Boolean) As Boolean
        Dim done As Byte = CByte(If(inProcedure, &HFF, &HFD))
        For Each statement As String In SplitStatements(sql)
            Try
                Try
                    ExecuteStatement(session, statement, parameters, reply, done)
                Catch ex As SqliteException
                    Throw ToSqlError(ex, statement)
                End Try
            Catch ex As SqlError
                session.WriteError(reply, ex.Number, ex.Message)
                reply.WriteDone(done, TokenWriter.DoneError Or TokenWriter.DoneMore, 0, 0)
                Return False
            End Try
        Next
        Return True
    End Function

    ''' <summary>Splits a batch where a statement ends with ";" or a new one starts with its keyword.</summary>
    Public Shared Function SplitStatements(sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim start, depth As Integer
        Dim firstWord As String = ""
        Dim i As Integer = 0
        While i < sql.Length
            Dim ch As Char = sql(i)
            If ch = "'"c OrElse ch = """"c OrElse ch = "["c Then
                Dim closing As Char = If(ch = "["c, "]"c, ch)
                i += 1
                While i < sql.Length AndAlso Not (sql(i) = closing AndAlso Not (i + 1 < sql.Length AndAlso sql(i + 1) = closing))
                    i += If(sql(i) = closing, 2, 1)
                End While
            ElseIf ch = "("c Then
                depth += 1
            ElseIf ch = ")"c Then
                depth -= 1
            ElseIf ch = ";"c AndAlso depth = 0 Then
                result.Add(sql.Substring(start, i - start))
                start = i + 1
                firstWord = ""
            ElseIf Char.IsLetter(ch) AndAlso (i = 0 OrElse Not IsWordChar(sql(i - 1))) Then
                Dim j As Integer = i
                While j < sql.Length AndAlso IsWordChar(sql(j))
                    j += 1
                End While
                Dim word As String = sql.Substring(i, j - i).ToUpperInvariant()
                If depth = 0 AndAlso firstWord <> "" AndAlso Starters.Contains(word) AndAlso Not Continues(firstWord, word) Then
                    result.Add(sql.Substring(start, i - start))
                    start = i
                    firstWord = ""
                End If
                If firstWord = "" Then firstWord = word
                i = j
                Continue While
            End If
            i += 1
        End While
        result.Add(sql.Substring(Math.Min(start, sql.Length)))
        Return result.Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToList()
    End Function

    Private Shared Function IsWordChar(ch As Char) As Boolean
        Return Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "@"c OrElse ch = "#"c
    End Function

    ''' <summary>Whether a keyword goes on the statement rather than starting another: the SET of
    ''' UPDATE ... SET and ALTER DATABASE ... SET.</summary>
    Private Shared Function Continues(firstWord As String, word As String) As Boolean
        Return word = "SET" AndAlso (firstWord = "UPDATE" OrElse firstWord = "ALTER")
    End Function

    Private Sub ExecuteStatement(session As Session, statement As String, parameters As Dictionary(Of String, Object), reply As TokenWriter, done As Byte)
        Dim words As Match = Regex.Match(statement, "^(\w+)(?:\s+(\w+))?")
        Dim first As String = words.Groups(1).Value.ToUpperInvariant()
        Dim second As String = words.Groups(2).Value.ToUpperInvariant()
        Select Case If(second = "DATABASE" OrElse first = "RESTORE" OrElse first = "BACKUP", first & " " & second, first)
            Case "USE"
                Dim database As String = Unquote(statement.Substring(3).Trim())
                Dim old As String = session.Database
                ' An unknown database also ends here, as error 916, whereas SQL Server reports
                ' error 911 for a database that does not exist.
                If Not MayOpen(session.Login, session.WindowsLogin, database) Then Throw New SqlError(916, "The server principal """ & session.Login & """ is not able to access the database """ & database & """ under the current security context.")
                session.Database = CanonicalName(database)
                reply.WriteEnvChange(1, session.Database, old)
            Case "SET"
                ' Only FMTONLY and NO_BROWSETABLE take effect, and any other SET statement, known
                ' or not, is accepted and ignored. SQL Server applies its options and rejects
                ' unknown ones.
                Dim m As Match = Regex.Match(statement, "^SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)", IC)
                If m.Success AndAlso m.Groups(1).Value.ToUpperInvariant() = "FMTONLY" Then session.FmtOnly = m.Groups(2).Value.ToUpperInvariant() = "ON"
                If m.Success AndAlso m.Groups(1).Value.ToUpperInvariant() = "NO_BROWSETABLE" Then session.NoBrowseTable = m.Groups(2).Value.ToUpperInvariant() = "ON"
            ' DBCC commands are accepted and do nothing here, while SQL Server runs them and
            ' returns their output.
            Case "DBCC"
            Case "EXEC"
                ExecuteProcedure(session, statement, parameters, reply, done)
            Case "CREATE DATABASE"
                CreateDatabase(statement, session.Login)
            Case "DROP DATABASE"
                DropDatabase(session, statement)
            Case "ALTER DATABASE"
                AlterDatabase(session, statement)
            Case "BACKUP DATABASE", "BACKUP LOG"
                Backup(statement)
            Case "RESTORE FILELISTONLY"
                RestoreFileList(statement, reply)
            Case "RESTORE DATABASE"
                Restore(session, statement)
            Case Else
                ' A batch may call a procedure without EXEC.
                If first.StartsWith("SP_") Then
                    ExecuteProcedure(session, "EXEC " & statement, parameters, reply, done)
                Else
                    RunOnSqlite(session, statement, parameters, reply, done, first)
                    Return
                End If
        End Select
        reply.WriteDone(done, TokenWriter.DoneMore, 0, 0)
    End Sub

    Private Shared Function Unquote(text As String) As String
        text = text.Trim()
        If text.StartsWith("[") AndAlso text.EndsWith("]") Then Return text.Substring(1, text.Length - 2).Replace("]]", "]")
        If text.StartsWith("""") AndAlso text.EndsWith("""") Then Return text.Substring(1, text.Length - 2).Replace("""""", """")
        If text.StartsWith("N'") Then text = text.Substring(1)
        If text.StartsWith("'") AndAlso text.EndsWith("'") Then Return text.Substring(1, text.Length - 2).Replace("''", "'")
        Return text
    End Function

    ''' <summary>A path written with "\" as this machine writes it.</summary>
    Private Shared Function LocalPath(file As String) As String
        Return file.Replace("''", "'").Replace("\", "/")
    End Function

#End Region

#Region "SQLite"

    Private Sub RunOnSqlite(session As Session, statement As String, parameters As Dictionary(Of String, Object), reply As TokenWriter, done As Byte, first As String)
        ' A user who is not in the db_owner role has no rights on the tables. A Windows login, an
        ' administrator, is let through without reading the catalog for each statement.
        If Not session.WindowsLogin AndAlso Not MayOpen(session.Login, session.WindowsLogin, session.Database, "db_owner") Then Throw New SqlError(229, "The " & first & " permission was denied on the database '" & session.Database & "'.")
        If session.FmtOnly AndAlso first <> "SELECT" Then
            reply.WriteDone(done, TokenWriter.DoneMore, 0, 0)
            Return
        End If
        Dim sql As String = ToSqlite(statement, session)
        Dim transaction As SqliteTransaction = session.Transaction
        Dim connection As SqliteConnection = If(transaction IsNot Nothing, transaction.Connection, Open(session.Database))
        Try
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = sql
                command.Transaction = transaction
                For Each used As String In Regex.Matches(sql, "@\w+").Select(Function(m) m.Value).Distinct(StringComparer.OrdinalIgnoreCase)
                    If parameters.ContainsKey(used) Then command.Parameters.AddWithValue(used, TdsValues.ToSqlite(parameters(used)))
                Next
                Dim count As Integer
                Using reader As SqliteDataReader = command.ExecuteReader()
                    If reader.FieldCount > 0 Then
                        count = WriteResult(session, connection, reader, reply)
                        first = "SELECT"
                    Else
                        reader.Close()
                        count = reader.RecordsAffected
                    End If
                End Using
                If first = "INSERT" AndAlso count > 0 Then
                    ' As in SQL Server, the identity that the insert generated; NULL when its table has no IDENTITY column.
                    Dim table As String = Unquote(Regex.Match(statement, "^INSERT\s+INTO\s+" & Name, IC).Groups(1).Value)
                    Dim hasIdentity As Boolean = Query(connection, transaction, "SELECT 1 FROM sqlite_master WHERE name = $0 COLLATE NOCASE AND sql LIKE '%AUTOINCREMENT%'", table).Count > 0
                    session.LastIdentity = If(hasIdentity, Query(connection, transaction, "SELECT last_insert_rowid()")(0)(0), DBNull.Value)
                End If
                Dim code As Integer = Array.IndexOf({"SELECT", "", "INSERT", "DELETE", "UPDATE"}, first)
                reply.WriteDone(done, TokenWriter.DoneMore Or If(code >= 0, TokenWriter.DoneCount, 0), If(code >= 0, &HC1 + code, 0), Math.Max(count, 0))
            End Using
        Finally
            If transaction Is Nothing Then connection.Dispose()
        End Try
    End Sub

    ''' <summary>T-SQL made into SQLite's.</summary>
    Private Shared Function ToSqlite(statement As String, session As Session) As String
        Dim s As String = Regex.Replace(statement, "(?<![\w'])N'", "'")
        s = Regex.Replace(s, "CONVERT\s*\(\s*n?varchar\s*\(\s*\d+\s*\)\s*,\s*([^,()]+?)\s*,\s*120\s*\)", "strftime('%Y-%m-%d %H:%M:%S', $1)", IC)
        s = Regex.Replace(s, "CONVERT\s*\(\s*n?varchar\s*(?:\(\s*\d+\s*\))?\s*,\s*([^,()]+?)\s*\)", "CAST($1 AS TEXT)", IC)
        s = Regex.Replace(s, "^UPDATE\s+STATISTICS\s+(\S+).*$", "ANALYZE $1", IC)
        Dim identity As String = If(TypeOf session.LastIdentity Is DBNull, "NULL", Convert.ToString(session.LastIdentity, CultureInfo.InvariantCulture))
        s = s.Replace("@@IDENTITY", identity)
        If Regex.IsMatch(s, "^(CREATE|ALTER)\s+TABLE", IC) Then
            ' The type nvarchar, not a column named like a type, takes the collation.
            s = Regex.Replace(s, "\bnvarchar\s*\(\s*(\d+|max)\s*\)", "$0 COLLATE CI", IC)
            ' SQLite takes only numbers in a type's length: (max) is kept as (-1).
            s = Regex.Replace(s, "\(\s*max\s*\)", "(-1)", IC)
        End If
        ' An IDENTITY column becomes SQLite's INTEGER PRIMARY KEY AUTOINCREMENT, the key of its table.
        If Regex.IsMatch(s, "^CREATE\s+TABLE", IC) AndAlso s.Contains("IDENTITY") Then
            s = Regex.Replace(s, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+NOT\s+NULL", "INTEGER __IDENTITY__", IC)
            s = s.Replace("PRIMARY KEY", "").Replace("__IDENTITY__", "PRIMARY KEY AUTOINCREMENT NOT NULL")
        End If
        Return s
    End Function

    ''' <summary>Writes the result set, with the columns' types from their declared types.</summary>
    Private Function WriteResult(session As Session, connection As SqliteConnection, reader As SqliteDataReader, reply As TokenWriter) As Integer
        Dim schema As DataTable = reader.GetSchemaTable()
        Dim columns As New List(Of ResultColumn)
        ' The declared types with their lengths, as the tables were created.
        Dim declared As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each table As String In schema.Rows.Cast(Of DataRow).Select(Function(r) Convert.ToString(r("BaseTableName"))).Where(Function(t) t <> "").Distinct()
            For Each column As Object() In Query(connection, session.Transaction, "SELECT name, type FROM pragma_table_info($0)", table)
                declared(table & "." & CStr(column(0))) = CStr(column(1))
            Next
        Next
        For i As Integer = 0 To reader.FieldCount - 1
            Dim info As DataRow = schema.Rows(i)
            Dim column As New ResultColumn With {.Name = reader.GetName(i), .BaseTable = Convert.ToString(info("BaseTableName")), .BaseColumn = Convert.ToString(info("BaseColumnName"))}
            Dim type As String = Nothing
            If column.BaseTable <> "" AndAlso declared.TryGetValue(column.BaseTable & "." & column.BaseColumn, type) AndAlso column.SetDeclaredType(type) Then
                column.IsKey = info("IsKey") IsNot DBNull.Value AndAlso CBool(info("IsKey"))
                column.IsIdentity = info("IsAutoIncrement") IsNot DBNull.Value AndAlso CBool(info("IsAutoIncrement"))
                column.Nullable = Not column.IsKey AndAlso (info("AllowDBNull") Is DBNull.Value OrElse CBool(info("AllowDBNull")))
            Else
                column.BaseTable = ""
                column.Kind = Nothing
            End If
            columns.Add(column)
        Next
        Dim rows As New List(Of Object())
        While Not session.FmtOnly AndAlso reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        For i As Integer = 0 To columns.Count - 1
            If columns(i).Kind Is Nothing Then columns(i).SetValueType(rows.Select(Function(r) r(i)).FirstOrDefault(Function(v) v IsNot DBNull.Value))
        Next
        WriteResultSet(reply, columns, rows, session.NoBrowseTable)
        Return rows.Count
    End Function

    ''' <summary>COLMETADATA, under NO_BROWSETABLE the TABNAME and COLINFO of the base tables, then the rows.</summary>
    Private Shared Sub WriteResultSet(reply As TokenWriter, columns As List(Of ResultColumn), rows As List(Of Object()), browse As Boolean)
        reply.Write(CByte(&H81))
        reply.Write(CUShort(columns.Count))
        For Each column As ResultColumn In columns
            column.WriteMetadata(reply)
        Next
        If browse Then
            Dim tables As List(Of String) = columns.Select(Function(c) c.BaseTable).Where(Function(t) t <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            reply.WriteToken(&HA4, Sub(w)
                                       For Each table As String In tables
                                           w.Write(CByte(1))
                                           w.WriteUsVarChar(table)
                                       Next
                                   End Sub)
            reply.WriteToken(&HA5, Sub(w)
                                       For i As Integer = 0 To columns.Count - 1
                                           Dim column As ResultColumn = columns(i)
                                           Dim table As Integer = tables.FindIndex(Function(t) t.Equals(column.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1
                                           Dim renamed As Boolean = table > 0 AndAlso column.BaseColumn <> column.Name
                                           w.Write(CByte(i + 1))
                                           w.Write(CByte(table))
                                           w.Write(CByte(If(table = 0, 4, 0) Or If(column.IsKey, 8, 0) Or If(renamed, &H20, 0)))
                                           If renamed Then w.WriteBVarChar(column.BaseColumn)
                                       Next
                                   End Sub)
        End If
        For Each row As Object() In rows
            reply.Write(CByte(&HD1))
            For i As Integer = 0 To columns.Count - 1
                columns(i).WriteValue(reply, row(i))
            Next
        Next
    End Sub

    ''' <summary>SQLite's error as the SQL Server error that the client tests for.</summary>
    Private Shared Function ToSqlError(ex As SqliteException, statement As String) As SqlError
        Dim text As String = ex.Message
        Dim m As Match = Regex.Match(text, "no such table: (?:\w+\.)?([^'\s]+)")
        If m.Success AndAlso Regex.IsMatch(statement, "^DROP\b", IC) Then Return New SqlError(3701, "Cannot drop the table '" & m.Groups(1).Value & "', because it does not exist or you do not have permission.")
        If m.Success Then Return New SqlError(208, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(text, "(?:table|index) ""?([^""'\s]+)""? already exists")
        If m.Success Then Return New SqlError(2714, "There is already an object named '" & m.Groups(1).Value & "' in the database.")
        m = Regex.Match(text, "duplicate column name: ([^'\s]+)")
        If m.Success Then Return New SqlError(2705, "Column names in each table must be unique. Column name '" & m.Groups(1).Value & "' is specified more than once.")
        m = Regex.Match(text, "UNIQUE constraint failed: (\w+)")
        ' Any UNIQUE failure becomes error 2627 about a primary key, even one from a unique index,
        ' for which SQL Server raises error 2601.
        If m.Success Then Return New SqlError(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object '" & m.Groups(1).Value & "'.")
        m = Regex.Match(text, "NOT NULL constraint failed: (\w+)\.(\w+)")
        If m.Success Then Return New SqlError(515, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table '" & m.Groups(1).Value & "'; column does not allow nulls.")
        ' Every other SQLite error goes out as number 50000 with SQLite's own message, not with
        ' the number and text that SQL Server would give.
        Return New SqlError(50000, text)
    End Function

#End Region

#Region "Server commands"

    ''' <summary>A new database, owned by the login that creates it, with a table of its users.</summary>
    Private Sub CreateDatabase(statement As String, owner As String)
        Dim m As Match = Regex.Match(statement, "^CREATE\s+DATABASE\s+" & Name & "(.*)$", IC)
        Dim database As String = Unquote(m.Groups(1).Value)
        If DatabasePath(database) IsNot Nothing Then Throw New SqlError(1801, "Database '" & database & "' already exists. Choose a different database name.")
        Dim files As MatchCollection = Regex.Matches(m.Groups(2).Value, "NAME\s*=\s*(" & Quoted & ")\s*,\s*FILENAME\s*=\s*" & Quoted, IC)
        Dim names As String() = {database, database & "_log"}
        Dim paths As String() = {Path.Combine(myDataFolder, database & ".mdf"), Path.Combine(myDataFolder, database & "_log.ldf")}
        For i As Integer = 0 To files.Count - 1
            names(i) = Unquote(files(i).Groups(1).Value)
            paths(i) = LocalPath(files(i).Groups(3).Value)
        Next
        Using connection As New SqliteConnection(DataSource(paths(0)))
            connection.Open()
            Query(connection, Nothing, "CREATE TABLE sysusers (Name TEXT PRIMARY KEY COLLATE NOCASE, Role TEXT)")
        End Using
        File.WriteAllBytes(paths(1), New Byte() {})
        Catalog("INSERT INTO Databases VALUES ($0, $1, $2, $3, $4, $5)", database, paths(0), paths(1), names(0), names(1), owner)
    End Sub

    Private Sub DropDatabase(session As Session, statement As String)
        Dim database As String = Unquote(Regex.Match(statement, "^DROP\s+DATABASE\s+" & Name, IC).Groups(1).Value)
        Dim row As Object() = DatabaseRow(database)
        ' Other sessions on the database are rolled back and its files deleted, where SQL Server
        ' refuses to drop a database that is in use (error 3702). A database missing from the
        ' catalog is not checked for, so row is Nothing below instead of error 3701 reaching the
        ' client.
        LetGo(database, session)
        File.Delete(CStr(row(1)))
        File.Delete(CStr(row(2)))
        Catalog("DELETE FROM Databases WHERE Name = $0", database)
    End Sub

    Private Sub AlterDatabase(session As Session, statement As String)
        Dim m As Match = Regex.Match(statement, "^ALTER\s+DATABASE\s+" & Name & "\s+SET\s+(\w+)", IC)
        Dim database As String = Unquote(m.Groups(1).Value)
        If DatabasePath(database) Is Nothing Then Throw New SqlError(5011, "User does not have permission to alter database '" & database & "', the database does not exist, or the database is not in a state that allows access checks.")
        If m.Groups(2).Value.ToUpperInvariant() = "SINGLE_USER" Then LetGo(database, session)
    End Sub

    ''' <summary>BACKUP DATABASE writes a header with the logical file names, then a copy of the
    ''' database; BACKUP LOG is accepted as it is.</summary>
    Private Sub Backup(statement As String)
        Dim m As Match = Regex.Match(statement, "^BACKUP\s+(DATABASE|LOG)\s+" & Name & "\s+TO\s+DISK\s*=\s*" & Quoted, IC)
        Dim database As String = Unquote(m.Groups(2).Value)
        Dim file As String = LocalPath(m.Groups(3).Value)
        If m.Groups(1).Value.ToUpperInvariant() = "LOG" Then Return
        Dim row As Object() = DatabaseRow(database)
        Dim copy As String = Path.GetTempFileName()
        Using source As SqliteConnection = Open(database), target As New SqliteConnection(DataSource(copy))
            target.Open()
            source.BackupDatabase(target)
        End Using
        ' The file is this header followed by a SQLite copy, not SQL Server's backup format, so a
        ' backup made by either one cannot be restored by the other.
        Dim header As Byte() = Encoding.UTF8.GetBytes("SQL SERVER STAND-IN BACKUP" & vbLf & CStr(row(3)) & vbLf & CStr(row(4)) & vbLf)
        IO.File.WriteAllBytes(file, header.Concat(IO.File.ReadAllBytes(copy)).ToArray())
        IO.File.Delete(copy)
    End Sub

    ''' <summary>The logical data and log names in a backup file, and the database's bytes.</summary>
    Private Shared Function ReadBackup(statement As String, ByRef data As Byte()) As String()
        Dim file As String = LocalPath(Regex.Match(statement, "FROM\s+DISK\s*=\s*" & Quoted, IC).Groups(1).Value)
        Dim bytes As Byte() = IO.File.ReadAllBytes(file)
        Dim lines As New List(Of String)
        Dim start As Integer = 0
        While lines.Count < 3
            Dim stop1 As Integer = Array.IndexOf(bytes, CByte(10), start)
            lines.Add(Encoding.UTF8.GetString(bytes, start, stop1 - start))
            start = stop1 + 1
        End While
        data = bytes.Skip(start).ToArray()
        Return {lines(1), lines(2)}
    End Function

    Private Shared Sub RestoreFileList(statement As String, reply As TokenWriter)
        Dim names As String() = ReadBackup(statement, Nothing)
        Dim columns As New List(Of ResultColumn) From {New ResultColumn With {.Name = "LogicalName", .Size = 128}, New ResultColumn With {.Name = "PhysicalName", .Size = 260}, New ResultColumn With {.Name = "Type", .Kind = "char", .Size = 1}}
        ' Only three columns come back, with PhysicalName empty. SQL Server's RESTORE FILELISTONLY
        ' returns many more columns and the file's original path.
        WriteResultSet(reply, columns, New List(Of Object()) From {New Object() {names(0), "", "D"}, New Object() {names(1), "", "L"}}, False)
    End Sub

    ''' <summary>RESTORE DATABASE ... WITH MOVE ..., REPLACE: the database, with its users, is owned by
    ''' the login that restores it.</summary>
    Private Sub Restore(session As Session, statement As String)
        Dim m As Match = Regex.Match(statement, "^RESTORE\s+DATABASE\s+" & Name & "\s+FROM\s+DISK\s*=\s*" & Quoted & "(.*)$", IC)
        Dim database As String = Unquote(m.Groups(1).Value)
        Dim data As Byte() = Nothing
        Dim names As String() = ReadBackup(statement, data)
        Dim existing As Object() = DatabaseRow(database)
        Dim paths As String() = {Path.Combine(myDataFolder, database & ".mdf"), Path.Combine(myDataFolder, database & "_log.ldf")}
        For Each move As Match In Regex.Matches(m.Groups(3).Value, "MOVE\s+" & Quoted & "\s+TO\s+" & Quoted, IC)
            Dim index As Integer = Array.FindIndex(names, Function(n) n.Equals(move.Groups(1).Value.Replace("''", "'"), StringComparison.OrdinalIgnoreCase))
            If index >= 0 Then paths(index) = LocalPath(move.Groups(2).Value)
        Next
        ' An existing database is replaced whether or not WITH REPLACE is given, while SQL Server
        ' can refuse to overwrite a different database without it.
        If existing IsNot Nothing Then
            LetGo(database, session)
            File.Delete(CStr(existing(1)))
            File.Delete(CStr(existing(2)))
            Catalog("DELETE FROM Databases WHERE Name = $0", database)
        End If
        File.WriteAllBytes(paths(0), data)
        File.WriteAllBytes(paths(1), New Byte() {})
        Catalog("INSERT INTO Databases VALUES ($0, $1, $2, $3, $4, $5)", database, paths(0), paths(1), names(0), names(1), session.Login)
    End Sub

    Private Sub ExecuteProcedure(session As Session, statement As String, parameters As Dictionary(Of String, Object), reply As TokenWriter, done As Byte)
        Dim m As Match = Regex.Match(statement, "^EXEC\s+(\w+)\s*(.*)$", IC)
        Dim procedure As String = m.Groups(1).Value
        Dim args As New List(Of Object)
        For Each arg As Match In Regex.Matches(m.Groups(2).Value, """(?:[^""]|"""")*""|[^,\s]+")
            args.Add(If(arg.Value.StartsWith("@"), parameters(arg.Value), Unquote(arg.Value)))
        Next
        ' A procedure not named below is accepted and does nothing, where SQL Server raises error
        ' 2812 for a procedure it cannot find.
        Select Case procedure.ToLowerInvariant()
            Case "sp_addlogin"
                Catalog("INSERT INTO Logins VALUES ($0, $1, $2)", args(0), args(1), args(2))
            Case "sp_adduser"
                ' The login becomes a user of the current database.
                Using connection As SqliteConnection = Open(session.Database)
                    Query(connection, Nothing, "INSERT INTO sysusers (Name) VALUES ($0)", args(0))
                End Using
            Case "sp_addrolemember"
                Using connection As SqliteConnection = Open(session.Database)
                    Query(connection, Nothing, "UPDATE sysusers SET Role = $0 WHERE Name = $1", args(0), args(1))
                End Using
            Case "sp_msforeachtable"
                For Each table As String In Tables(session)
                    ExecuteStatement(session, CStr(args(0)).Replace("?", "[" & table & "]"), parameters, reply, done)
                Next
        End Select
    End Sub

    ''' <summary>The tables of the session's database, but the table of its users.</summary>
    Private Function Tables(session As Session) As List(Of String)
        Using connection As SqliteConnection = Open(session.Database)
            Return Query(connection, Nothing, "SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name <> 'sysusers'").Select(Function(r) CStr(r(0))).ToList()
        End Using
    End Function

#End Region

End Class
