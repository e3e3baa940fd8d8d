''' <summary>
''' Tests SqlTable against a database of its own, made by TestSqlServer.NewItemsDatabase with three
''' Items rows, for each test, because xUnit builds a new class instance per test and the field
''' initializers run each time. Saves and deletes in one test therefore never reach another. The
''' tests trace how the SELECT text is built from fields, filter and sort (read back through
''' LastSQL), how GetRows merges a new filter and sort into an initiating query, and how Save writes
''' inserts, updates and deletes together. They also check that it rolls all of them back on
''' failure, and that server errors come wrapped in DataExceptionSQL.
''' </summary>
Public Class SqlTableTests

    ''' <summary>
    ''' The name is kept for TestSqlServer.Run and Scalar, which take a database name; the
    ''' connection string is what SqlTable takes.
    ''' </summary>
    Private ReadOnly myName As String = TestSqlServer.NewItemsDatabase()
    Private ReadOnly myDatabase As String = TestSqlServer.ConnectionString(myName)

    Private Function Names(table As DataTable) As String()
        ' CStr fails on DBNull, which cannot occur here because Name is NOT NULL in Items.
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray()
    End Function

    <Fact>
    Public Sub LoadsByTableNameWithFieldsFilterAndSort()
        Dim table As New SqlTable(myDatabase, "Items", True, "ID, Name, Qty", "Qty > 2", "Name DESC")
        Assert.Equal({"ID", "Name", "Qty"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' Qty > 2 keeps the rows with Qty 3 and 7 and drops Plommon (Qty 2); Name DESC then puts
        ' Päron before Äpple.
        Assert.Equal({"Päron", "Äpple"}, Names(table))
        Assert.Equal("SELECT ID, Name, Qty From Items WHERE Qty > 2 ORDER BY Name DESC", table.LastSQL)
    End Sub

    <Fact>
    Public Sub GetRowsAddsFilterAndSortToAnInitiatingSqlWithItsOwn()
        ' All three seed rows have Qty above 1 (3, 7 and 2), so the initiating query loads every
        ' row.
        Dim table As New SqlTable(myDatabase, "Items", "SELECT * FROM Items WHERE Qty > 1 ORDER BY Name")
        Assert.Equal(3, table.Rows.Count)
        table.GetRows("*", "Name LIKE 'P%'", "Qty DESC")
        ' The new filter is ANDed in parentheses after the initiating WHERE, and the new sort
        ' replaces the initiating ORDER BY instead of being added to it.
        Assert.Equal("SELECT * FROM Items WHERE Qty > 1 AND (Name LIKE 'P%') ORDER BY Qty DESC", table.LastSQL)
        ' Of the rows with Qty above 1, Päron (Qty 7) and Plommon (Qty 2) start with P, and Qty
        ' DESC puts Päron first.
        Assert.Equal({"Päron", "Plommon"}, Names(table))
        ' With no arguments, GetRows goes back to the initiating query, so all three rows return.
        table.GetRows()
        Assert.Equal(3, table.Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveInsertsUpdatesAndDeletesInOneTransaction()
        ' Sorting by ID makes Rows(0), (1) and (2) the seed rows with IDs 1, 2 and 3.
        Dim table As New SqlTable(myDatabase, "Items", True, "*", "", "ID")
        table.Rows(0)("Qty") = 30
        table.Rows(2).Delete()
        Dim row As DataRow = table.NewRow()
        row("Name") = "Kiwi"
        row("Price") = 1.25D
        row("Sold") = #2024-08-05 10:30:00#
        table.Rows.Add(row)
        table.Save()

        ' The identity continues from 3 even though ID 3 is deleted in the same save, so the new
        ' row gets 4, written both to table.ID and into the row.
        Assert.Equal(4, table.ID)
        Assert.Equal(4, CInt(row("ID")))
        Dim saved As New SqlTable(myDatabase, "Items", True, "*", "", "ID")
        Assert.Equal({"Äpple", "Päron", "Kiwi"}, Names(saved))
        Assert.Equal(30, CInt(saved.Rows(0)("Qty")))
        Assert.Equal(#2024-08-05 10:30:00#, saved.Rows(2)("Sold"))
        Assert.Equal(1.25D, saved.Rows(2)("Price"))
    End Sub

    <Fact>
    Public Sub SaveOfATableWithATextKeyReadsNoIdentityBack()
        ' This table has a text primary key and no IDENTITY column.
        TestSqlServer.Run(myName, "CREATE TABLE Codes (Code nvarchar(10) NOT NULL PRIMARY KEY, Name nvarchar(50) NULL)")
        Dim table As New SqlTable(myDatabase, "Codes", True, "*", "", "")
        table.Rows.Add("A1", "Kod")
        ' After an insert into a table with no IDENTITY column, SQL Server's @@IDENTITY is NULL, so
        ' Save, which reads it back into ID, fails and rolls back.
        Assert.Throws(Of DataExceptionSQL)(Sub() table.Save())
        Assert.Equal(0L, TestSqlServer.Scalar(myName, "SELECT COUNT(*) FROM Codes"))
    End Sub

    <Fact>
    Public Sub SaveRollsBackWhenOneRowFails()
        Dim table As New SqlTable(myDatabase, "Items", True, "*", "", "ID")
        table.Rows(0)("Qty") = 99
        ' An empty new row leaves Name null, which breaks its NOT NULL rule, so the insert fails
        ' after the update to row 0.
        table.Rows.Add(table.NewRow())
        Assert.Throws(Of DataExceptionSQL)(Sub() table.Save())
        ' ID 1 still has its seeded Qty of 3, so the update made before the failing insert was
        ' rolled back too.
        Assert.Equal(3L, TestSqlServer.Scalar(myName, "SELECT Qty FROM Items WHERE ID = 1"))
    End Sub

    <Fact>
    Public Sub CloneDeleteAllRowsGetFieldsAndRunQuery()
        Dim table As New SqlTable(myDatabase, "Items", True, "*", "Qty > 2", "")
        ' Clone copies the two rows loaded under Qty > 2; Clone(False) copies only the columns.
        Assert.Equal(2, table.Clone().Rows.Count)
        Dim empty As SqlTable = table.Clone(False)
        Assert.Equal(0, empty.Rows.Count)
        Assert.Equal(table.Columns.Count, empty.Columns.Count)

        Dim fields As SortedList = table.GetFields()
        ' GetFields maps each column name to the name with a type prefix: {N} for the int ID, and
        ' {S} for both the nvarchar Name and the datetime Sold.
        Assert.Equal("{N}ID", fields("ID"))
        Assert.Equal("{S}Name", fields("Name"))
        Assert.Equal("{S}Sold", fields("Sold"))

        ' A row added and not yet saved goes too.
        table.Rows.Add(table.NewRow())
        ' Only the rows loaded under Qty > 2 are marked deleted, so Plommon (Qty 2) stays in the
        ' database and the count afterwards is 1.
        table.DeleteAllRows()
        table.Save()
        Assert.Equal(1, CInt(table.RunQuery("SELECT COUNT(*) FROM Items", True)))
    End Sub

    <Fact>
    Public Sub MissingTableAndEmptyTableNameThrowDataExceptionSQL()
        ' With only a table name, the constructor queries a table that does not exist; the wrapped
        ' SqlException keeps the number the server gave.
        Dim missing As DataExceptionSQL = Assert.Throws(Of DataExceptionSQL)(Function() New SqlTable(myDatabase, "Missing"))
        Assert.Equal(208, DirectCast(missing.InnerException, SqlClient.SqlException).Number)
        ' An empty table name throws even when the SQL itself is valid.
        Assert.Throws(Of DataExceptionSQL)(Function() New SqlTable(myDatabase, "", "SELECT * FROM Items"))
    End Sub

End Class
