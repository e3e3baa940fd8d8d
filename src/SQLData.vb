' Runs SQL Server work against one connection string given at construction: saving disconnected
' tables, running single statements, running a creation script and loading tables. The connection
' and command fields are shared across calls, so methods that use the shared connection open it
' when needed and close it in a Finally. Save copies rows into a SqlTable and hands persistence to
' that table's Save. Failures inside each method's Try are rethrown as DataException, with the
' cause kept as the inner exception.
Imports System.Data.SqlClient

Public Class SQLData
    Private _Database As String = ""

    Private Trans As SqlTransaction
    Private Connection As SqlConnection
    Private Command As New SqlCommand

    Sub New(ByVal database As String)
        _Database = database
        Connection = New SqlConnection(_Database)
    End Sub

    Public Function Save(ByVal table As DataTable, Optional ByVal ReturnID As Boolean = True) As SqlTable
        If Debugger.IsAttached Then Debug.WriteLine("Data.Save: " & table.TableName & " ReturnID: " & ReturnID.ToString)
        Try
            Dim col As DataColumn
            Dim row As DataRow
            Dim columns As String = ""
            Dim colName As String = ""
            For Each col In table.Columns
                columns &= col.ColumnName & ", "
            Next
            ' Drops the trailing ", "; a table with no columns makes Substring fail, which lands
            ' in the outer Catch.
            columns = columns.Substring(0, columns.Length - 2)

            Dim dt As New SqlTable(_Database, table.TableName, True, columns, "", "", True)

            For Each row In table.Rows
                Try
                    dt.ImportRow(row)
                Catch ex As NoNullAllowedException
                    ' Takes the text between the first and last single quote of the message, so a
                    ' message naming 'Id' yields Id.
                    colName = ex.Message.Substring(ex.Message.IndexOf("'") + 1, ex.Message.LastIndexOf("'") - (ex.Message.IndexOf("'") + 1))
                    If dt.Columns(colName).AutoIncrement Then
                        ' This writes a placeholder of its own, below zero, into the caller's row, so
                        ' the auto-increment column passes the null check and the key when the row
                        ' is imported again. The INSERT leaves the column out.
                        row(colName) = -dt.Rows.Count - 1
                        dt.ImportRow(row)
                    Else
                        Throw New DataException("Column '" & colName & "' does not allow Null!", Nothing, ex)
                    End If
                End Try
            Next

            ' Persists through SqlTable with ReturnID passed on, and the filled table is returned
            ' to the caller.
            dt.Save(ReturnID)
            Return dt
        Catch ex As Exception
            Throw New DataException("An unhandled error occured while saving disconnected table! ", Nothing, ex)
        End Try
    End Function

    Public Function RunQuery(ByVal sql As String, Optional ByVal scalar As Boolean = False, Optional useTransactions As Boolean = True) As Object
        If Debugger.IsAttached Then Debug.WriteLine("Data.SQL.RunQuery() " & IIf(scalar, " (ReturnValue)", "") & " sql: " & sql)
        Dim s As String = ""

        Dim result As Object = Nothing

        Try
            ' Opening, starting a transaction and binding the command happen only when the
            ' connection is closed; the Finally below closes it after every attempt.
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
                If useTransactions Then Trans = Connection.BeginTransaction
                Command.CommandText = sql
                If useTransactions Then Command.Transaction = Trans
                Command.Connection = Connection
            End If
            Try
                If Not scalar Then
                    Command.ExecuteNonQuery()
                Else
                    ' A non-scalar call leaves result as Nothing.
                    result = Command.ExecuteScalar()
                End If
                If useTransactions Then Trans.Commit()
                Return result
            Catch ex As Exception
                ' Undoes the statement's work before wrapping; the outer Catch then wraps this
                ' DataException again.
                If useTransactions Then Trans.Rollback()
                Throw New DataException("An unhandled error occured while running query", s, ex)
            Finally
                Connection.Close()
            End Try
        Catch ex As Exception
            Throw New DataException("An unhandled error occured while initiating for running query(s)", s, ex)
        End Try
    End Function

    Public Function Create(ByVal dataBaseName As String, ByVal scriptFile As String) As Boolean
        Try
            ' Every {DataBaseName} token in the script is replaced, and the whole script runs as
            ' one command text.
            Dim createSql As String = My.Computer.FileSystem.ReadAllText(scriptFile).Replace("{DataBaseName}", dataBaseName)
            Dim command As New SqlCommand
            command.Connection = Connection
            command.CommandText = createSql
            Connection.Open()
            command.ExecuteNonQuery()
            ' Success returns True; failures throw rather than return False.
            Return True
        Catch ex As Exception
            Throw New DataException("En error occured while creating SQL " & dataBaseName, Nothing, ex)
        Finally
            Connection.Close()
        End Try

    End Function

    Public Function GetTable(ByVal sql As String, ByVal tableName As String, Optional ByVal schemaOnly As Boolean = False) As SqlTable
        Try
            Dim cmd As SqlCommand
            ' Uses its own connection; SqlDataAdapter.Fill opens a closed connection and closes it
            ' when done.
            Dim NewCon = New SqlConnection(_Database)
            cmd = New SqlCommand(sql, NewCon)
            Dim da As New SqlDataAdapter(cmd)
            Dim table As New SqlTable
            If Not schemaOnly Then
                da.Fill(table)
            Else
                ' Loads columns, keys and types without any rows.
                da.FillSchema(table, System.Data.SchemaType.Mapped)
            End If
            table.TableName = tableName
            Return table
        Catch ex As Exception
            Throw New DataException("An unhandled error occured while retrieving table! ", sql, ex)
        Finally
            Connection.Close()
        End Try
    End Function

End Class
