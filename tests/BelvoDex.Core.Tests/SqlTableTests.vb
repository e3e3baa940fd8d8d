Public Class SqlTableTests

    Private ReadOnly myName As String = TestSqlServer.NewItemsDatabase()
    Private ReadOnly myDatabase As String = TestSqlServer.ConnectionString(myName)

    Private Function Names(table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray()
    End Function

    <Fact>
    Public Sub LoadsByTableNameWithFieldsFilterAndSort()
        Dim table As New SqlTable(myDatabase, "Items", True, "ID, Name, Qty", "Qty > 2", "Name DESC")
        Assert.Equal({"ID", "Name", "Qty"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"Päron", "Äpple"}, Names(table))
        Assert.Equal("SELECT ID, Name, Qty From Items WHERE Qty > 2 ORDER BY Name DESC", table.LastSQL)
    End Sub

    <Fact>
    Public Sub GetRowsAddsFilterAndSortToAnInitiatingSqlWithItsOwn()
        Dim table As New SqlTable(myDatabase, "Items", "SELECT * FROM Items WHERE Qty > 1 ORDER BY Name")
        Assert.Equal(3, table.Rows.Count)
        table.GetRows("*", "Name LIKE 'P%'", "Qty DESC")
        Assert.Equal("SELECT * FROM Items WHERE Qty > 1 AND (Name LIKE 'P%') ORDER BY Qty DESC", table.LastSQL)
        Assert.Equal({"Päron", "Plommon"}, Names(table))
        table.GetRows()
        Assert.Equal(3, table.Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveInsertsUpdatesAndDeletesInOneTransaction()
        Dim table As New SqlTable(myDatabase, "Items", True, "*", "", "ID")
        table.Rows(0)("Qty") = 30
        table.Rows(2).Delete()
        Dim row As DataRow = table.NewRow()
        row("Name") = "Kiwi"
        row("Price") = 1.25D
        row("Sold") = #2024-08-05 10:30:00#
        table.Rows.Add(row)
        table.Save()

        Assert.Equal(4, table.ID)
        Assert.Equal(4, CInt(row("ID")))
        Dim saved As New SqlTable(myDatabase, "Items", True, "*", "", "ID")
        Assert.Equal({"Äpple", "Päron", "Kiwi"}, Names(saved))
        Assert.Equal(30, CInt(saved.Rows(0)("Qty")))
        Assert.Equal(#2024-08-05 10:30:00#, saved.Rows(2)("Sold"))
        Assert.Equal(1.25D, saved.Rows(2)("Price"))
    End Sub

    <Fact>
    Public Sub SavesAndLoadsEveryColumnType()
        TestSqlServer.Run(myName, "CREATE TABLE Kinds (ID int IDENTITY(1,1) NOT NULL PRIMARY KEY, Big bigint NULL, Small smallint NULL, Tiny tinyint NULL, Flag bit NOT NULL, Amount numeric(10,3) NULL, Cash money NULL, Ratio float NULL, Part real NULL, Code varchar(10) NULL, Fixed nchar(4) NULL, Letter char(2) NULL, Notes ntext NULL, Memo text NULL, Blob varbinary(max) NULL)")
        Dim table As New SqlTable(myDatabase, "Kinds", True, "*", "", "")
        Assert.Equal(GetType(Long), table.Columns("Big").DataType)
        Dim row As DataRow = table.NewRow()
        Dim values As Object() = {DBNull.Value, 9000000000L, CShort(-12), CByte(200), True, 12.345D, 99.5D, 0.125, 2.5F, "Kod", "Abcd", "Xy", "Långa anteckningar", "Memo", New Byte() {0, 1, 255}}
        row.ItemArray = values
        table.Rows.Add(row)
        table.Save()
        Dim saved As DataRow = New SqlTable(myDatabase, "Kinds", True, "*", "", "").Rows(0)
        Assert.Equal(values.Skip(1), saved.ItemArray.Skip(1))
    End Sub

    <Fact>
    Public Sub FiltersThatSqlToolsBuildsRunOnTheServer()
        Dim table As New SqlTable(myDatabase, "Items", True, "*", "", "")
        table.GetRows("*", SqlTools.GetAllColumnFilterString(table, "2024-06-02"), "")
        Assert.Equal({"Päron"}, Names(table))
        table.GetRows("*", SqlTools.GetAllColumnFilterString(table, "12.5"), "")
        Assert.Equal({"Äpple"}, Names(table))
    End Sub

    <Fact>
    Public Sub SaveRollsBackWhenOneRowFails()
        Dim table As New SqlTable(myDatabase, "Items", True, "*", "", "ID")
        table.Rows(0)("Qty") = 99
        table.Rows.Add(table.NewRow())
        Assert.Throws(Of DataExceptionSQL)(Sub() table.Save())
        Assert.Equal(3L, TestSqlServer.Scalar(myName, "SELECT Qty FROM Items WHERE ID = 1"))
    End Sub

    <Fact>
    Public Sub CloneDeleteAllRowsGetFieldsAndRunQuery()
        Dim table As New SqlTable(myDatabase, "Items", True, "*", "Qty > 2", "")
        Assert.Equal(2, table.Clone().Rows.Count)
        Dim empty As SqlTable = table.Clone(False)
        Assert.Equal(0, empty.Rows.Count)
        Assert.Equal(table.Columns.Count, empty.Columns.Count)

        Dim fields As SortedList = table.GetFields()
        Assert.Equal("{N}ID", fields("ID"))
        Assert.Equal("{S}Name", fields("Name"))
        Assert.Equal("{S}Sold", fields("Sold"))

        table.DeleteAllRows()
        table.Save()
        Assert.Equal(1, CInt(table.RunQuery("SELECT COUNT(*) FROM Items", True)))
    End Sub

    <Fact>
    Public Sub MissingTableAndEmptyTableNameThrowDataExceptionSQL()
        Dim missing As DataExceptionSQL = Assert.Throws(Of DataExceptionSQL)(Function() New SqlTable(myDatabase, "Missing"))
        Assert.Equal(208, DirectCast(missing.InnerException, SqlClient.SqlException).Number)
        Assert.Throws(Of DataExceptionSQL)(Function() New SqlTable(myDatabase, "", "SELECT * FROM Items"))
    End Sub

End Class
