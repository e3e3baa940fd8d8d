''' <summary>
''' Tests SqlTools' free-text search helpers on small in-memory tables with no database behind them.
''' GetAllColumnFilterString turns typed words into SQL filter text, where each column's term
''' depends on its data type. FilterString applies a search to a DataTable and returns the rows that
''' match. Each test builds its own table, so no state is shared between them.
''' </summary>
Public Class SqlToolsTests

    Private Shared Function MakeTable() As SqlTable
        ' The parameterless constructor gives a SqlTable with no connection; its columns are added
        ' by hand.
        Dim table As New SqlTable()
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Qty", GetType(Integer))
        table.Columns.Add("Price", GetType(Decimal))
        table.Columns.Add("Sold", GetType(DateTime))
        table.Rows.Add("Red apple", 3, 12.5D, #2024-05-01#)
        table.Rows.Add("Green pear", 7, 8D, #2024-06-02#)
        table.Rows.Add("Red pear", 3, 9.75D, #2024-06-03#)
        Return table
    End Function

    <Fact>
    Public Sub GetAllColumnFilterStringBuildsOneTermPerColumnType()
        Dim table As SqlTable = MakeTable()
        ' For "red 3", the string column gets one LIKE per word joined with AND. The word "3" adds
        ' Qty=3 for the Integer column and a CONVERT LIKE term for the Decimal column. No term
        ' comes from the date column, and the word "red" adds no numeric terms.
        Assert.Equal("Name LIKE '%red%' AND Name LIKE '%3%' OR Qty=3 OR CONVERT(VarChar,Price) LIKE '%3%'",
                     SqlTools.GetAllColumnFilterString(table, "red 3"))
        ' A date-shaped word adds a term on Sold through style 120 text and no numeric terms.
        Assert.Equal("Name LIKE '%2024-05-01%' OR convert(varchar(19),Sold,120) like '%2024-05-01%'",
                     SqlTools.GetAllColumnFilterString(table, "2024-05-01"))
    End Sub

    <Fact>
    Public Sub GetAllColumnFilterStringKeepsAQuotedPhraseAndDoublesQuotes()
        Dim table As SqlTable = MakeTable()
        ' Quotes keep a phrase together as one word; a lone quoted phrase is also followed by an
        ' empty '%%' term, which the test accepts.
        Assert.StartsWith("Name LIKE '%red pear%' AND Name LIKE '%%'", SqlTools.GetAllColumnFilterString(table, """red pear"""))
        Assert.StartsWith("Name LIKE '%green apple%' AND Name LIKE '%pressed%'", SqlTools.GetAllColumnFilterString(table, """green apple"" pressed"))
        ' The apostrophe is doubled so the SQL string literal stays closed.
        Assert.StartsWith("Name LIKE '%O''Neil%'", SqlTools.GetAllColumnFilterString(table, "O'Neil"))
        Assert.Equal("", SqlTools.GetAllColumnFilterString(table, ""))
    End Sub

    <Fact>
    Public Sub FilterStringFindsRowsByQuotedPhraseAndByWords()
        Dim phrase As DataTable = SqlTools.FilterString("""red pear""", MakeTable())
        Assert.Equal(1, phrase.Rows.Count)
        Assert.Equal("Red pear", phrase.Rows(0)("Name"))

        ' Only Green pear contains "pear" and also has Qty 7; Red pear has Qty 3.
        Dim words As DataTable = SqlTools.FilterString("pear 7", MakeTable())
        Assert.Equal(1, words.Rows.Count)
        Assert.Equal("Green pear", words.Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub FilterStringGivesARowThatMatchesInTwoColumnsOnce()
        Dim table As New DataTable
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Category", GetType(String))
        table.Rows.Add("Fruit salad", "Fruit")
        table.Rows.Add("Carrot", "Vegetable")
        ' The first row matches in both Name and Category but is returned once.
        Assert.Equal(1, SqlTools.FilterString("fruit", table).Rows.Count)
    End Sub

    <Fact>
    Public Sub FilterStringPassesOverAnEmptyDoubleCell()
        Dim table As New DataTable
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Weight", GetType(Double))
        ' The DBNull Weight is passed over without an error, and "25" is found in the text of
        ' 0.25.
        table.Rows.Add("Unweighed", DBNull.Value)
        table.Rows.Add("Melon", 0.25)
        Dim found As DataTable = SqlTools.FilterString("25", table)
        Assert.Equal({"Melon"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
    End Sub

End Class
