Imports System.Data.SqlClient

''' <summary>The SQL Server that run-tests.sh starts, and a database of its own for each test class.</summary>
Public Module TestSqlServer

    Public ReadOnly Property DataSource As String
        Get
            ' Nothing when SQL_SERVER is unset, which leaves the connection string with an empty
            ' Data Source.
            Return Environment.GetEnvironmentVariable("SQL_SERVER")
        End Get
    End Property

    Public Function ConnectionString(database As String) As String
        ' With pooling off, each Dispose closes the real connection instead of keeping it open in
        ' a pool.
        Return "Data Source=" & DataSource & ";Initial Catalog=" & database & ";Integrated Security=True;Pooling=False;"
    End Function

    Public Sub Run(database As String, sql As String, ParamArray parameters As SqlParameter())
        Using connection As New SqlConnection(ConnectionString(database))
            connection.Open()
            Using command As New SqlCommand(sql, connection)
                ' An empty ParamArray adds no parameters, so plain statements run unchanged.
                command.Parameters.AddRange(parameters)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Scalar(database As String, sql As String) As Object
        Using connection As New SqlConnection(ConnectionString(database))
            connection.Open()
            Using command As New SqlCommand(sql, connection)
                ' ExecuteScalar gives the first column of the first row, or Nothing when there are
                ' no rows.
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A new database with an Items table of three rows; returns its name.</summary>
    Public Function NewItemsDatabase() As String
        ' Twelve hex digits from a new GUID keep the names of parallel and repeated test databases
        ' apart.
        Dim name As String = "Test" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' Created from master, since the new database cannot be connected to before it exists.
        Run("master", "CREATE DATABASE [" & name & "]")
        ' IDENTITY(1,1) gives the three rows IDs 1, 2 and 3 in insert order, which SqlTableTests
        ' relies on; Plommon has no Price and no Sold.
        Run(name, "CREATE TABLE Items (ID int IDENTITY(1,1) NOT NULL PRIMARY KEY, Name nvarchar(50) NOT NULL, Qty int NULL, Price decimal(18,2) NULL, Sold datetime NULL)
INSERT INTO Items (Name, Qty, Price, Sold) VALUES (N'Äpple', 3, 12.50, '2024-05-01 00:00:00.000')
INSERT INTO Items (Name, Qty, Price, Sold) VALUES (N'Päron', 7, 8.00, '2024-06-02 00:00:00.000')
INSERT INTO Items (Name, Qty, Price, Sold) VALUES (N'Plommon', 2, NULL, NULL)")
        Return name
    End Function

End Module
