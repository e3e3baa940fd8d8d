Imports Infragistics.Win.UltraWinToolbars
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.Misc

''' <summary>
''' Each test builds its own UltraToolbarsManager, so toolbars and tool keys never carry over from
''' one test to another.
''' </summary>
Public Class IGHelperToolBarTests

    ''' <summary>
    ''' A dotted key names its place in the menu tree: "File.Open" goes under "File", and
    ''' "File.Recent.Doc1" under "File.Recent". Because "File.Recent" has a child, it becomes a
    ''' popup. Add only records an entry; a missing parent is reported later by Render, as the
    ''' broken toolbar below shows.
    ''' </summary>
    Private Shared Function RenderedToolBar(manager As UltraToolbarsManager) As IGHelper.ToolBar
        Dim toolBar As New IGHelper.ToolBar(manager, "Main", "Main", 0, 0, IGHelper.ToolBar.ToolBarType.MainMenuBar)
        toolBar.Add("File", "&File")
        toolBar.Add("File.Open", "&Open", shortCut:=Shortcut.CtrlO, image:=New Bitmap(4, 4))
        toolBar.Add("File.Recent", "Recent", firstInGroup:=True)
        toolBar.Add("File.Recent.Doc1", "Doc1", enabled:=False)
        toolBar.Add("View", "&View")
        ' Large and Small share the option set "Size" and are both added checked; after Render
        ' only Small, the one added last, stays checked.
        toolBar.Add("View.Large", "Large", checkBox:=True, checked:=True, optionSet:="Size")
        toolBar.Add("View.Small", "Small", checkBox:=True, checked:=True, optionSet:="Size")
        toolBar.Render()
        Return toolBar
    End Function

    <Fact>
    Public Sub RenderBuildsTheToolTreeOnTheToolbarAndInThePopups()
        Dim manager As New UltraToolbarsManager
        Dim toolBar As IGHelper.ToolBar = RenderedToolBar(manager)

        Dim main As UltraToolbar = manager.Toolbars("Main")
        Assert.True(main.IsMainMenuBar)
        ' Only keys without a dot sit directly on the toolbar. Each popup lists only its direct
        ' children, so Doc1 appears under File.Recent and not under File.
        Assert.Equal({"File", "View"}, main.Tools.Select(Function(t) t.Key))
        Assert.Equal({"File.Open", "File.Recent"}, toolBar("File").Tools.Select(Function(t) t.Key))
        Assert.True(toolBar("File").Tools("File.Recent").InstanceProps.IsFirstInGroup)
        Assert.Equal({"File.Recent.Doc1"}, toolBar.PopUp("File.Recent").Tools.Select(Function(t) t.Key))
        Assert.False(toolBar.Button("File.Recent.Doc1").SharedProps.Enabled)
        Assert.Equal(Shortcut.CtrlO, toolBar.Button("File.Open").SharedProps.Shortcut)
        ' The image passed to Add becomes the tool's small appearance image.
        Assert.NotNull(toolBar.Tool("File.Open").SharedProps.AppearancesSmall.Appearance.Image)
        ' The second check box of the option set unchecks the first.
        Assert.False(toolBar.StateButton("View.Large").Checked)
        Assert.True(toolBar.StateButton("View.Small").Checked)

        ' An entry whose parent popup is missing fails the render.
        Dim broken As New IGHelper.ToolBar(manager, "Broken", "Broken", 1, 0, IGHelper.ToolBar.ToolBarType.MenuBar)
        ' This key names a parent "Edit" that was never added.
        broken.Add("Edit.Copy", "Copy")
        Assert.Throws(Of IGHelper.ToolBar.IGHelperToolBarException)(Sub() broken.Render())
    End Sub

    <Fact>
    Public Sub AccessorsThrowForAKeyOfAnotherKindOrAnUnknownKey()
        Dim toolBar As IGHelper.ToolBar = RenderedToolBar(New UltraToolbarsManager)
        ' Each typed accessor checks what kind of tool is behind the key. A popup asked for as a
        ' button, a plain button asked for as a state button, a button asked for as a popup, and
        ' an unknown key all raise the helper's own exception.
        Assert.Throws(Of IGHelper.ToolBar.IGHelperToolBarException)(Function() toolBar.Button("File"))
        Assert.Throws(Of IGHelper.ToolBar.IGHelperToolBarException)(Function() toolBar.StateButton("File.Open"))
        Assert.Throws(Of IGHelper.ToolBar.IGHelperToolBarException)(Function() toolBar.PopUp("File.Open"))
        Assert.Throws(Of IGHelper.ToolBar.IGHelperToolBarException)(Function() toolBar.Tool("Nothing.Here"))
    End Sub

    <Fact>
    Public Sub AddExistingToolPutsAnotherToolbarsToolHere()
        Dim manager As New UltraToolbarsManager
        RenderedToolBar(manager)
        ' This is a second toolbar on the same manager, docked on the left.
        Dim icons As New IGHelper.ToolBar(manager, "Icons", "Icons", 1, 0, IGHelper.ToolBar.ToolBarType.IconBar, dockedPosition:=DockedPosition.Left)
        ' AddExistingTool places the tool that the main toolbar's Render registered under this
        ' key. True marks it as first in its group, and an unknown key throws.
        icons.AddExistingTool("File.Open", True)
        Dim tool As ToolBase = manager.Toolbars("Icons").Tools("File.Open")
        Assert.True(tool.InstanceProps.IsFirstInGroup)
        Assert.Throws(Of IGHelper.ToolBar.IGHelperToolBarException)(Sub() icons.AddExistingTool("Missing"))
    End Sub

    <Fact>
    Public Sub AltPutsTheMnemonicsBackThenTakesThemAway()
        Dim manager As New UltraToolbarsManager
        Dim toolBar As IGHelper.ToolBar = RenderedToolBar(manager)
        Dim file As ToolBase = manager.Toolbars("Main").Tools("File")
        toolBar.Alt()
        Assert.True(toolBar.AltOn)
        ' Switching Alt off strips the "&" from the captions of the main toolbar's tools, so
        ' "&File" becomes "File" and "&View" becomes "View".
        toolBar.Alt()
        Assert.False(toolBar.AltOn)
        Assert.Equal("File", file.SharedProps.Caption)
        Assert.Equal("View", manager.Toolbars("Main").Tools("View").SharedProps.Caption)
        ' Switching it on again restores the caption with its "&".
        toolBar.Alt()
        Assert.Equal("&File", file.SharedProps.Caption)
    End Sub

End Class

''' <summary>
''' The form owns the grid, so disposing the form after each test also releases the grid and every
''' control a test adds to it.
''' </summary>
Public Class IGHelperGridTests
    Implements IDisposable

    Private ReadOnly myForm As New Form
    ''' <summary>
    ''' Cell positions are reported in form coordinates, offset by this location of (10, 30); the
    ''' 90-pixel height leaves the lowest row outside.
    ''' </summary>
    Private ReadOnly myGrid As New UltraGrid With {.Name = "Grid", .Location = New Point(10, 30), .Size = New Size(400, 90)}
    Private ReadOnly myTable As New DataTable("Items")

    ''' <summary>
    ''' Four rows are added. Price is null in the third row, and Note has text only in the first
    ''' row. Note stays hidden until a test shows it.
    ''' </summary>
    Public Sub New()
        myTable.Columns.Add("Name", GetType(String))
        myTable.Columns.Add("Qty", GetType(Integer))
        myTable.Columns.Add("Price", GetType(Decimal))
        myTable.Columns.Add("Sold", GetType(DateTime))
        myTable.Columns.Add("Note", GetType(String))
        myTable.Rows.Add("Red apple", 3, 12.5D, #2024-05-01#, "pear")
        myTable.Rows.Add("Green pear", 17, 8D, #2024-06-02#, "")
        myTable.Rows.Add("O'Neil pear", 5, DBNull.Value, #2024-06-03#, "")
        myTable.Rows.Add("Plum", 2, 1.25D, #2024-07-04#, "")
        myForm.Controls.Add(myGrid)
        myGrid.DataSource = myTable
        myGrid.DisplayLayout.Bands(0).Columns("Note").Hidden = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myForm.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the Name of each row the grid currently lists, so after Filter it returns only the
    ''' rows that remain.
    ''' </summary>
    Private Function Names() As String()
        Return myGrid.Rows.Select(Function(r) CStr(r.Cells("Name").Value)).ToArray()
    End Function

    <Fact>
    Public Sub UIAddDataRowAddsTheRowThroughTheGrid()
        Dim other As DataTable = myTable.Clone()
        Dim row As DataRow = other.Rows.Add("Kiwi", 9, 2D, #2024-08-05#, "")
        ' The row belongs to a clone, not to myTable. UIAddDataRow copies it into the bound table
        ' through the grid, so both the table and the grid end with five rows.
        IGHelper.Grid.UIAddDataRow(myGrid, row)
        Assert.Equal(5, myTable.Rows.Count)
        Assert.Equal("Kiwi", myTable.Rows(4)("Name"))
        Assert.Equal(5, myGrid.Rows.Count)
    End Sub

    <Fact>
    Public Sub FilterOnADataTableMatchesShownColumnsByKind()
        ' "pear" matches two names. The first row's Note also holds "pear", but Note is hidden and
        ' so is not searched. The first row left is activated.
        IGHelper.Grid.Filter(myGrid, "pear")
        Assert.Equal({"Green pear", "O'Neil pear"}, Names())
        Assert.True(myGrid.Rows(0).Activated)
        ' Text that is a number is also matched against numeric columns: Qty 17 selects the second
        ' row.
        IGHelper.Grid.Filter(myGrid, "17")
        Assert.Equal({"Green pear"}, Names())
        ' A date written in the table's own locale is matched against the DateTime column and
        ' picks only the last row.
        IGHelper.Grid.Filter(myGrid, Convert.ToString(#2024-07-04#, myTable.Locale))
        Assert.Equal({"Plum"}, Names())
        ' A single quote in the text still gives a working filter that matches the name containing
        ' it.
        IGHelper.Grid.Filter(myGrid, "O'Neil")
        Assert.Equal({"O'Neil pear"}, Names())
        ' Non-numeric text leaves the numeric columns out.
        Assert.DoesNotContain("Qty", myTable.DefaultView.RowFilter)
        IGHelper.Grid.Filter(myGrid, "")
        Assert.Equal(4, myGrid.Rows.Count)
        ' A shown column whose name has a space takes part too.
        myTable.Columns("Note").ColumnName = "Shop note"
        ' The renamed column counts as shown, so the first row now also matches through its note.
        IGHelper.Grid.Filter(myGrid, "pear")
        Assert.Equal({"Red apple", "Green pear", "O'Neil pear"}, Names())
    End Sub

    <Fact>
    Public Sub FilterOnADataSetFiltersItsFirstTableAndRejectsOtherSources()
        Dim data As New DataSet
        data.Tables.Add(myTable)
        myGrid.DataSource = data
        myGrid.DisplayLayout.Bands(0).Columns("Note").Hidden = True
        myGrid.Rows(0).Selected = True
        myGrid.Rows(3).Selected = True
        IGHelper.Grid.Filter(myGrid, "pear")
        Assert.Equal({"Green pear", "O'Neil pear"}, Names())
        Assert.Empty(myGrid.Selected.Rows)
        Assert.Equal(4, myTable.DefaultView.Count)

        myGrid.DataSource = New List(Of String) From {"a"}
        ' A list of strings is neither a DataTable nor a DataSet and is rejected with the helper's
        ' exception.
        Assert.Throws(Of IGHelper.Grid.IGHelperGridException)(Sub() IGHelper.Grid.Filter(myGrid, "a"))
    End Sub

    <Fact>
    Public Sub GetSourceTableRowsCopiesAllOrTheSelectedRows()
        ' Without the third argument, the rows the grid shows are copied: here the two left by the
        ' filter. The target first gets the columns by merging an empty clone.
        IGHelper.Grid.Filter(myGrid, "pear")
        Dim all As New SqlTable()
        all.Merge(myTable.Clone())
        IGHelper.Grid.GetSourceTableRows(myGrid, all)
        Assert.Equal({"Green pear", "O'Neil pear"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        ' Clearing the filter makes indexes 1 and 3 point to the second and fourth rows of the
        ' full table.
        IGHelper.Grid.Filter(myGrid, "")

        myGrid.Rows(1).Selected = True
        myGrid.Rows(3).Selected = True
        Dim selected As New SqlTable()
        selected.Merge(myTable.Clone())
        IGHelper.Grid.GetSourceTableRows(myGrid, selected, True)
        Assert.Equal({"Green pear", "Plum"}, selected.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
    End Sub

    <Fact>
    Public Sub CreateOrgRowIDColumnNumbersTheRowsInAHiddenColumn()
        ' RowID numbers the rows from 0 in their current order and is hidden.
        IGHelper.Grid.CreateOrgRowIDColumn(myGrid)
        Assert.True(myGrid.DisplayLayout.Bands(0).Columns("RowID").Hidden)
        Assert.Equal({0, 1, 2, 3}, myTable.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("RowID"))))
    End Sub

    <Fact>
    Public Sub HideAndShowColumnsByList()
        Dim band As UltraGridBand = myGrid.DisplayLayout.Bands(0)
        IGHelper.Grid.HideColums(band)
        Assert.True(band.Columns.All(Function(c) c.Hidden))
        ' The listed columns are shown in list order, so Price takes visible position 0 and Name
        ' position 1. Price, a Decimal column, is right-aligned, and a name not in the band
        ' throws.
        IGHelper.Grid.ShowColums(band, "Price,Name")
        Assert.Equal({"Name", "Price"}, band.Columns.Where(Function(c) Not c.Hidden).Select(Function(c) c.Key).OrderBy(Function(k) k))
        Assert.Equal(0, band.Columns("Price").Header.VisiblePosition)
        Assert.Equal(1, band.Columns("Name").Header.VisiblePosition)
        Assert.Equal(Infragistics.Win.HAlign.Right, band.Columns("Price").CellAppearance.TextHAlign)
        Assert.Throws(Of IGHelper.Grid.IGHelperGridException)(Sub() IGHelper.Grid.ShowColums(band, "Missing"))
        IGHelper.Grid.HideColums(band, "Price")
        ' With no list, every column is shown, including Note, which has been hidden since the
        ' constructor.
        IGHelper.Grid.ShowColums(band)
        Assert.False(band.Columns("Note").Hidden)
    End Sub

    <Fact>
    Public Sub CellPositionSizeAndEditorFollowTheShownLayout()
        Dim cell As UltraGridCell = myGrid.Rows(1).Cells("Qty")
        ' x = 10 (grid left) + 100 (the column before Qty) + 1. y = 30 (grid top) + 20 (header) +
        ' 20 (first row) + 1. The size is the 100 by 20 cell less 2 pixels each way.
        Dim position As Point = IGHelper.Grid.GetCellPosition(myGrid, cell)
        Dim size As Size = IGHelper.Grid.GetCellSize(myGrid, cell)
        Assert.Equal(New Point(10 + 100 + 1, 30 + 20 + 20 + 1), position)
        Assert.Equal(New Size(98, 18), size)

        Dim editor As New TextBox With {.Visible = False, .Multiline = True}
        myForm.Controls.Add(editor)
        ' The cell's text goes into the editor, and the editor is laid over the cell using the
        ' same position and size the two helpers return.
        IGHelper.Grid.SetEditorInCell(myForm, myGrid, cell, editor)
        Assert.Equal("17", editor.Text)
        Assert.Equal(New Rectangle(position, size), editor.Bounds)

        ' The fourth row lies below the grid's 90 pixels, and Note is hidden.
        Assert.Equal(Point.Empty, IGHelper.Grid.GetCellPosition(myGrid, myGrid.Rows(3).Cells("Qty")))
        ' For such cells both helpers return empty values instead of throwing.
        Assert.Equal(Size.Empty, IGHelper.Grid.GetCellSize(myGrid, myGrid.Rows(0).Cells("Note")))
        IGHelper.Grid.SetEditorInCell(myForm, myGrid, myGrid.Rows(3).Cells("Note"), editor)
        Assert.Equal(New Rectangle(0, 0, 0, 0), editor.Bounds)
    End Sub

    <Fact>
    Public Sub SumGridColumnSkipsNullCells()
        ' 12.5 + 8 + 1.25 = 21.75, skipping the null third price; a text column throws.
        Assert.Equal(21.75D, IGHelper.Grid.SumGridColumn(myGrid, "Price"))
        Assert.Throws(Of IGHelper.Grid.IGHelperGridException)(Function() IGHelper.Grid.SumGridColumn(myGrid, "Name"))
    End Sub

    <Fact>
    Public Sub SetGDIModeSetsTheLabelsOfTheForm()
        Dim label As New UltraLabel
        myForm.Controls.Add(label)
        IGHelper.Controls.SetGDIMode(myForm, Infragistics.Win.TextRenderingMode.GDIPlus)
        Assert.Equal(Infragistics.Win.TextRenderingMode.GDIPlus, label.TextRenderingMode)
        IGHelper.Controls.SetGDIMode(myForm, Infragistics.Win.TextRenderingMode.GDI)
        Assert.Equal(Infragistics.Win.TextRenderingMode.GDI, label.TextRenderingMode)
    End Sub

End Class
