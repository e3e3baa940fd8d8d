''' <summary>
''' Tests SQLData, TranslateObject and SqlServers against SQL Server databases that TestSqlServer
''' creates with a seeded Items table. xUnit builds a new class instance for each test, so these
''' field initializers give every test its own database and no test sees another's changes. The
''' assertions rely on the seed: row ID 1 exists, two rows have a Qty above 2, the table has five
''' columns, and the next two inserts take IDs 4 and 5.
''' </summary>
Public Class SQLDataTests

    Private ReadOnly myName As String = TestSqlServer.NewItemsDatabase()
    Private ReadOnly myDatabase As String = TestSqlServer.ConnectionString(myName)

    <Fact>
    Public Sub RunQueryWithAndWithoutTransactionAndRollsBackAFailure()
        Dim data As New SQLData(myDatabase)
        ' With True as the second argument, the single result is returned, read back here as a
        ' Long. False as the third argument runs the statement without a transaction.
        data.RunQuery("UPDATE Items SET Qty = 5 WHERE ID = 1")
        Assert.Equal(5L, data.RunQuery("SELECT Qty FROM Items WHERE ID = 1", True))
        data.RunQuery("UPDATE Items SET Qty = 6 WHERE ID = 1", False, False)
        Assert.Equal(6L, data.RunQuery("SELECT Qty FROM Items WHERE ID = 1", True, False))

        ' Both statements share one transaction. The INSERT into a missing table fails, the
        ' SqlException arrives two levels inside a DataException, and the UPDATE is rolled back,
        ' so Qty stays 6.
        Dim ex As BelvoDex.Core.DataException = Assert.Throws(Of BelvoDex.Core.DataException)(Function() data.RunQuery("UPDATE Items SET Qty = 7 WHERE ID = 1; INSERT INTO Missing VALUES (1)"))
        Assert.Equal(208, DirectCast(ex.InnerException.InnerException, SqlClient.SqlException).Number)
        Assert.Equal(6L, data.RunQuery("SELECT Qty FROM Items WHERE ID = 1", True))
    End Sub

    <Fact>
    Public Sub GetTableWithRowsOrSchemaOnly()
        Dim data As New SQLData(myDatabase)
        Dim rows As SqlTable = data.GetTable("SELECT * FROM Items WHERE Qty > 2", "Big")
        Assert.Equal("Big", rows.TableName)
        Assert.Equal(2, rows.Rows.Count)
        Dim schema As SqlTable = data.GetTable("SELECT * FROM Items", "Items", True)
        Assert.Equal(5, schema.Columns.Count)
        Assert.Equal(0, schema.Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveWritesADisconnectedTable()
        Dim table As New DataTable("Items")
        table.Columns.Add("ID", GetType(Integer))
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Qty", GetType(Integer))
        table.Rows.Add(DBNull.Value, "Kiwi", 4)
        table.Rows.Add(DBNull.Value, "Melon", 1)
        ' Rows with a null ID are inserted and take the next identities, 4 and 5; the returned
        ' table's ID holds the last one.
        Dim saved As SqlTable = New SQLData(myDatabase).Save(table)
        Assert.Equal(5, saved.ID)
        Assert.Equal("Kiwi", TestSqlServer.Scalar(myName, "SELECT Name FROM Items WHERE ID = 4"))
        Assert.Equal("Melon", TestSqlServer.Scalar(myName, "SELECT Name FROM Items WHERE ID = 5"))

        table.Rows.Clear()
        ' A null Name is rejected with a DataException whose inner message names the column.
        table.Rows.Add(9, DBNull.Value, 1)
        Dim ex As BelvoDex.Core.DataException = Assert.Throws(Of BelvoDex.Core.DataException)(Function() New SQLData(myDatabase).Save(table))
        Assert.StartsWith("Column 'Name' does not allow Null!", ex.InnerException.Message)
    End Sub

    <Fact>
    Public Sub CreateRunsAScriptWithTheDatabaseName()
        Dim script As String = IO.Path.GetTempFileName()
        ' Create puts its first argument in place of {DataBaseName}, so the script makes an empty
        ' table named Made.
        IO.File.WriteAllText(script, "CREATE TABLE [{DataBaseName}] (ID int IDENTITY(1,1) NOT NULL, Text nvarchar(50) NULL)")
        Assert.True(New SQLData(myDatabase).Create("Made", script))
        Assert.Equal(0L, TestSqlServer.Scalar(myName, "SELECT COUNT(*) FROM Made"))
        IO.File.Delete(script)
    End Sub

End Class

Public Class TranslateObjectTests

    <Fact>
    Public Sub TranslationCollectionGoesBothWaysAndTranslatesAComboBox()
        Dim name As String = TestSqlServer.NewItemsDatabase()
        Dim database As String = TestSqlServer.ConnectionString(name)
        TestSqlServer.Run(name, "CREATE TABLE DatabaseTranslationTable (Type nvarchar(20) NOT NULL, sv nvarchar(100) NOT NULL, [en-us] nvarchar(100) NOT NULL, PRIMARY KEY (Type, sv))
INSERT INTO DatabaseTranslationTable VALUES (N'field', N'Namn', N'Name')
INSERT INTO DatabaseTranslationTable VALUES (N'field', N'Antal', N'Quantity')
INSERT INTO DatabaseTranslationTable VALUES (N'field', N'Status', N'Status')
INSERT INTO DatabaseTranslationTable VALUES (N'table', N'Artiklar', N'Items')")

        ' Field entries only, mapped in both directions. Three rows give six keys, but Status is
        ' the same word in both columns and is kept once, which leaves five.
        Dim fields As Microsoft.VisualBasic.Collection = TranslateObject.GetTranslationCollection(database, TranslateObject.TranslationType.Field)
        ' A word that is the same in both languages is kept once.
        Assert.Equal(5, fields.Count)
        Assert.Equal("Status", fields("Status"))
        Assert.Equal("Name", fields("Namn"))
        Assert.Equal("Antal", fields("Quantity"))

        Dim combo As New ComboBox
        combo.Items.AddRange({"Namn", "Quantity", "Pris"})
        ' Each item that is a key of the collection is replaced by its translation; Pris is not a
        ' key and stays as it is.
        TranslateObject.Translate(fields, combo)
        Assert.Equal({"Name", "Antal", "Pris"}, combo.Items.Cast(Of String))
    End Sub

End Class

Public Class SqlServersTests

    <Fact>
    Public Sub CheckIfSqlServerIsRunningAnswersForTheStandInAndForNothing()
        Assert.True(SqlServers.CheckIfSqlServerIsRunning(TestSqlServer.DataSource))
        ' The loopback address on port 1 gives False rather than an exception.
        Assert.False(SqlServers.CheckIfSqlServerIsRunning("127.0.0.1,1"))
    End Sub

End Class
