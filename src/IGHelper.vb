' Helpers for Infragistics toolbars, grids and labels, grouped as nested classes. ToolBar works in
' two phases: Add records menu items in parallel arrays, and Render then builds the tools from
' them. Keys are dotted paths, so "File.Open" goes into the popup "File", and Alt later switches
' the captions of top-level items. Grid and Controls are stateless shared helpers that filter,
' copy, hide, show, measure and sum rows and columns of a grid, or set label rendering. Each class
' wraps errors in its own nested exception type.
Imports Infragistics.Win.UltraWinToolbars
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.Misc


Public Class IGHelper

    ''' <summary>
    ''' Holds one toolbar in TBM plus the item definitions pending for Render. Call Add for every
    ''' item first, then call Render once. Alt and the typed properties only work after Render.
    ''' </summary>
    Public Class ToolBar
        Public TBM As UltraToolbarsManager
        ''' <summary>
        ''' The eleven Menu* arrays are parallel and indexed together. Each starts with one element,
        ''' so slot 0 is never used and real items begin at index 1.
        ''' </summary>
        Private MenuKeys(0) As String
        Private MenuCaptions(0) As String
        Private MenuToolTip(0) As String
        Private MenuShortCut(0) As Shortcut
        Private MenuImage(0) As Object
        Private MenuFirstInGroup(0) As Boolean
        Private MenuEnabled(0) As Boolean
        Private MenuVisible(0) As Boolean
        Private MenuCheckBox(0) As Boolean
        Private MenuChecked(0) As Boolean
        Private MenuOptionSet(0) As String
        ''' <summary>
        ''' Render fills these with the top-level keys and their original captions. Alt reads them
        ''' by key.
        ''' </summary>
        Private MenuCaptionKeys As New Microsoft.VisualBasic.Collection
        Private MenuCaptionsOn As New Microsoft.VisualBasic.Collection
        ''' <summary>
        ''' Alt flips this flag. It starts False, so the first Alt call applies the stored captions
        ''' with their ampersands.
        ''' </summary>
        Public AltOn As Boolean = False
        Private MenuKey As String = ""

        ''' <summary>
        ''' Creates the toolbar under the given key in the manager. The type picks the display
        ''' style, and only MainMenuBar also marks the toolbar as the main menu bar. The key is kept
        ''' in MenuKey for all later lookups of this toolbar.
        ''' </summary>
        Sub New(ByVal ToolBarManager As UltraToolbarsManager, key As String, text As String, dockedRow As Integer, dockedColumn As Integer, type As ToolBarType, Optional visible As Boolean = True, Optional dockedPosition As DockedPosition = DockedPosition.Top)
            MenuKey = key
            Me.TBM = ToolBarManager
            Me.TBM.Toolbars.AddToolbar(key)
            With Me.TBM.Toolbars.Item(key)

                If type = ToolBarType.MainMenuBar Then
                    .IsMainMenuBar = True
                    .Settings.ToolDisplayStyle = ToolDisplayStyle.ImageAndText
                ElseIf type = ToolBarType.MenuBar Then
                    .Settings.ToolDisplayStyle = ToolDisplayStyle.TextOnlyAlways
                ElseIf type = ToolBarType.IconBar Then
                    .Settings.ToolDisplayStyle = ToolDisplayStyle.ImageAndText
                End If
                .DockedPosition = dockedPosition
                .Text = text
                .DockedRow = dockedRow
                .DockedColumn = dockedColumn
                .Visible = visible
            End With
        End Sub

        ''' <summary>
        ''' Add menuelements to toolbar
        ''' </summary>
        ''' <param name="key"></param>
        ''' <param name="caption"></param>
        ''' <param name="toolTipText"></param>
        ''' <param name="shortCut"></param>
        ''' <param name="image"></param>
        ''' <param name="enabled"></param>
        ''' <param name="visible"></param>
        ''' <param name="checkBox"></param>
        ''' <param name="checked"></param>
        ''' <param name="optionSet"></param>
        Sub Add(key As String, caption As String, Optional toolTipText As String = Nothing, Optional shortCut As Shortcut = Shortcut.None, Optional image As Object = Nothing, Optional enabled As Boolean = True, Optional visible As Boolean = True, Optional checkBox As Boolean = False, Optional checked As Boolean = False, Optional optionSet As String = "", Optional firstInGroup As Boolean = False)
            ' Grows every array by one element and writes the new item at the last index. For the
            ' first Add, Length is 1, so c is 1 and each array then holds indices 0 and 1. Nothing
            ' is built here, so items added after Render never appear.
            Dim c As Integer = MenuKeys.Length
            ReDim Preserve MenuKeys(c)
            ReDim Preserve MenuCaptions(c)
            ReDim Preserve MenuToolTip(c)
            ReDim Preserve MenuShortCut(c)
            ReDim Preserve MenuImage(c)
            ReDim Preserve MenuFirstInGroup(c)
            ReDim Preserve MenuEnabled(c)
            ReDim Preserve MenuVisible(c)
            ReDim Preserve MenuCheckBox(c)
            ReDim Preserve MenuChecked(c)
            ReDim Preserve MenuOptionSet(c)

            MenuKeys(c) = key
            MenuCaptions(c) = caption
            MenuToolTip(c) = toolTipText
            MenuShortCut(c) = shortCut
            MenuImage(c) = image
            MenuEnabled(c) = enabled
            MenuFirstInGroup(c) = firstInGroup
            MenuVisible(c) = visible
            MenuCheckBox(c) = checkBox
            MenuChecked(c) = checked
            MenuOptionSet(c) = optionSet
        End Sub

        ''' <summary>
        ''' Swaps the captions of top-level items only. Stored captions are set back as given, for
        ''' example "&amp;File". Otherwise every "&amp;" is removed, so "&amp;File" becomes "File".
        ''' Nested items keep whatever Render gave them.
        ''' </summary>
        Sub Alt()
            If AltOn = False Then
                For Each key In MenuCaptionKeys
                    TBM.Toolbars.Item(MenuKey).Tools.Item(key).SharedProps.Caption = MenuCaptionsOn.Item(key)
                Next
                AltOn = True
            Else
                For Each key In MenuCaptionKeys
                    TBM.Toolbars.Item(MenuKey).Tools.Item(key).SharedProps.Caption = MenuCaptionsOn.Item(key).ToString.Replace("&", "")
                Next
                AltOn = False
            End If

        End Sub


        ''' <summary>
        ''' Puts a tool already in the manager's Tools collection onto this toolbar. Any failure,
        ''' such as an unknown key, is wrapped with the key in the message.
        ''' </summary>
        Public Sub AddExistingTool(Key As String, Optional firstInGroup As Boolean = False)
            Try
                TBM.Toolbars.Item(MenuKey).Tools.AddTool(Key)
                With TBM.Toolbars.Item(MenuKey).Tools.Item(Key)
                    .InstanceProps.IsFirstInGroup = firstInGroup
                End With
            Catch ex As Exception
                Throw New IGHelperToolBarException("An error occured while trying to add existing tool with key : """ & Key & """!", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Render a to toolbar
        ''' </summary>
        Public Sub Render()
            Try
                Dim i As Integer
                Dim hasChildren As Boolean = False
                Dim key As String = ""
                Dim caption As String = ""
                ' Walks the items in Add order. A nested item finds its parent in TBM.Tools by
                ' key, so the parent must have been added earlier than the child.
                For i = 1 To MenuKeys.Length - 1
                    key = MenuKeys(i)
                    caption = MenuCaptions(i)
                    ' Only keys without a dot are registered for Alt. The collections keep these
                    ' keys, so a second Render call would add the same keys again.
                    If key.IndexOf(".") = -1 Then
                        MenuCaptionKeys.Add(key)
                        MenuCaptionsOn.Add(caption, key)
                    End If
                    If System.Diagnostics.Debugger.IsAttached Then
                        System.Diagnostics.Debug.Print(key)
                    End If

                    ' An item becomes a PopupMenuTool when any other key begins with it plus a
                    ' dot. Its shortcut, check box and option set are then not applied.
                    hasChildren = HasChilds(key)
                    If hasChildren Then
                        Dim newTool As New PopupMenuTool(key)
                        newTool.SharedProps.Enabled = MenuEnabled(i)
                        newTool.SharedProps.Visible = MenuVisible(i)
                        newTool.SharedProps.AppearancesSmall.Appearance.Image = MenuImage(i)
                        TBM.Tools.Add(newTool)
                        If key.IndexOf(".") > -1 Then

                            newTool.SharedProps.Caption = caption
                            ' The parent is everything before the last dot. "File.Recent.A" goes
                            ' under "File.Recent". That parent has a child, so it was built as a
                            ' PopupMenuTool and the DirectCast holds.
                            Dim parentKey As String = key.Substring(0, key.LastIndexOf("."))
                            DirectCast(TBM.Tools.Item(parentKey), PopupMenuTool).Tools.AddTool(key)
                            DirectCast(TBM.Tools.Item(parentKey), PopupMenuTool).Tools.Item(key).InstanceProps.IsFirstInGroup = MenuFirstInGroup(i)

                        Else
                            newTool.SharedProps.Caption = caption
                            TBM.Toolbars.Item(MenuKey).Tools.AddTool(key)
                            TBM.Toolbars.Item(MenuKey).Tools.Item(key).InstanceProps.IsFirstInGroup = MenuFirstInGroup(i)
                        End If

                    Else

                        ' Declared without a type, so the same late-bound property sets below work
                        ' for both a StateButtonTool and a ButtonTool.
                        Dim newtool
                        If MenuCheckBox(i) Then
                            newtool = New StateButtonTool(key)
                            newtool.MenuDisplayStyle = StateButtonMenuDisplayStyle.CheckBox
                            newtool.Checked = MenuChecked(i)
                            ' Any failure from OptionSets.Add is swallowed, and the set is then
                            ' fetched by name. Every check item with the same option set name
                            ' therefore lands in one set.
                            If MenuOptionSet(i).ToString.Length > 0 Then
                                Try
                                    TBM.OptionSets.Add(True, MenuOptionSet(i))
                                Catch e As Exception

                                End Try
                                newtool.OptionSet = TBM.OptionSets(MenuOptionSet(i).ToString)
                            End If
                        Else
                            newtool = New ButtonTool(key)
                        End If

                        newtool.SharedProps.Caption = caption
                        newtool.SharedProps.Shortcut = MenuShortCut(i)
                        newtool.SharedProps.Enabled = MenuEnabled(i)
                        newtool.SharedProps.Visible = MenuVisible(i)
                        newtool.SharedProps.AppearancesSmall.Appearance.Image = MenuImage(i)
                        TBM.Tools.Add(newtool)


                        If key.IndexOf(".") > -1 Then

                            ' Same rule as for popups: the parent is cut at the last dot and must
                            ' already exist in TBM.Tools.
                            Dim parentKey As String = key.Substring(0, key.LastIndexOf("."))
                            DirectCast(TBM.Tools.Item(parentKey), PopupMenuTool).Tools.AddTool(key)
                            DirectCast(TBM.Tools.Item(parentKey), PopupMenuTool).Tools.Item(key).InstanceProps.IsFirstInGroup = MenuFirstInGroup(i)

                        Else
                            TBM.Toolbars.Item(MenuKey).Tools.AddTool(key)
                            TBM.Toolbars.Item(MenuKey).Tools.Item(key).InstanceProps.IsFirstInGroup = MenuFirstInGroup(i)
                        End If
                    End If

                Next

                Application.DoEvents()
            Catch ex As Exception
                ' Stops in the debugger when one is attached, then rethrows the error with the
                ' toolbar key added.
                If Debugger.IsAttached Then Debugger.Break()
                Throw New IGHelperToolBarException("An error occured while trying to render toolbar """ & MenuKey & """!", ex)
            End Try
        End Sub

        Private Function HasChilds(key As String) As Boolean
            Dim i As Integer
            HasChilds = False
            For i = 1 To MenuKeys.Length - 1
                ' Ignores case and matches the key plus a dot at the start of another key. "File"
                ' counts as a parent when "File.Open" is registered, but not when "Recent.File.X" is.
                If MenuKeys(i).ToLower.StartsWith(key.ToLower & ".") Then
                    Return True
                End If
            Next
        End Function

        ''' <summary>
        ''' Default property, so a ToolBar can be indexed directly by key. The type test runs before
        ''' the Try, so a lookup failure there is not wrapped. A tool of another type gets an
        ''' exception with no inner exception.
        ''' </summary>
        Default ReadOnly Property PopUp(ByVal key As String) As PopupMenuTool
            Get
                If TypeOf TBM.Tools.Item(key) Is PopupMenuTool Then
                    Try
                        Return DirectCast(TBM.Tools.Item(key), PopupMenuTool)
                    Catch ex As Exception
                        Throw New IGHelperToolBarException("An error occured while returning object with key :""" & key & """!", ex)
                    End Try
                Else
                    Throw New IGHelperToolBarException("Key """ & key & """ does not identify a PopUpMenu!", Nothing)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as PopUp, for plain button tools.
        ''' </summary>
        ReadOnly Property Button(ByVal key As String) As ButtonTool
            Get

                If TypeOf TBM.Tools.Item(key) Is ButtonTool Then
                    Try
                        Return DirectCast(TBM.Tools.Item(key), ButtonTool)
                    Catch ex As Exception
                        Throw New IGHelperToolBarException("An error occured while returning object with key :""" & key & """!", ex)
                    End Try
                Else
                    Throw New IGHelperToolBarException("Key """ & key & """ does not identify a ButtonTool!", Nothing)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as PopUp, for check and option tools created from items added with checkBox
        ''' set.
        ''' </summary>
        ReadOnly Property StateButton(ByVal key As String) As StateButtonTool
            Get
                If TypeOf TBM.Tools.Item(key) Is StateButtonTool Then
                    Try
                        Return DirectCast(TBM.Tools.Item(key), StateButtonTool)
                    Catch ex As Exception
                        Throw New IGHelperToolBarException("An error occured while returning object with key :""" & key & """!", ex)
                    End Try
                Else
                    Throw New IGHelperToolBarException("Key """ & key & """ does not identify a StateButtonTool!", Nothing)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns a tool of any type. The lookup is inside the Try, so a failure is always
        ''' wrapped.
        ''' </summary>
        ReadOnly Property Tool(ByVal key As String) As ToolBase
            Get
                Try
                    Return TBM.Tools.Item(key)
                Catch ex As Exception
                    Throw New IGHelperToolBarException("An error occured while returning object with key :""" & key & """!", ex)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Carries a message plus the underlying error. It is thrown with Nothing as the inner
        ''' exception when a check fails rather than a call.
        ''' </summary>
        Public Class IGHelperToolBarException
            Inherits System.Exception

            Public Sub New(ByVal message As String, ByVal InnerException As System.Exception)
                MyBase.New(message, InnerException)
            End Sub
        End Class

        ''' <summary>
        ''' Chooses the display style in the constructor: text only for MenuBar, image and text for
        ''' the other two.
        ''' </summary>
        Enum ToolBarType
            MainMenuBar
            MenuBar
            IconBar
        End Enum
    End Class

    Public Class Grid
        ''' <summary>
        ''' Adds a row through band 0 of the grid and copies every column of the DataRow by name.
        ''' Each column name must exist as a grid cell. UpdateData then commits the new row to the
        ''' data source.
        ''' </summary>
        Public Shared Sub UIAddDataRow(ByRef grid As UltraGrid, dataRow As DataRow)
            Try
                Dim row As UltraGridRow = grid.DisplayLayout.Bands(0).AddNew

                For Each dataColumn As DataColumn In dataRow.Table.Columns
                    row.Cells(dataColumn.ColumnName).Value = dataRow.Item(dataColumn.ColumnName)
                Next

                grid.UpdateData()
            Catch ex As Exception
                Throw New IGHelperGridException("An error occured while trying to add a datarow to grid through UI", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Builds one RowFilter that ORs a LIKE test over every visible column of band 0. Single
        ''' quotes are doubled, so "O'Neil" on column Name gives "[Name] LIKE '%O''Neil%'". Number
        ''' columns join only when the filter is numeric, while dates always join as text. Other
        ''' column types are skipped. When nothing qualifies, the filter string is empty, so no rows
        ''' are filtered out.
        ''' </summary>
        Public Shared Sub Filter(ByRef grid As UltraGrid, filter As String)
            Try
                Dim likeFilter As String = Replace(filter, "'", "''")
                Dim t As DataTable
                If TypeOf grid.DataSource Is DataSet Then

                    t = grid.DataSource.Tables(0)
                    Dim filterStr As String = ""

                    For Each col As DataColumn In t.Columns
                        ' Band columns are found by the DataColumn's Caption, so each caption must
                        ' match a band column key.
                        If Not grid.DisplayLayout.Bands(0).Columns.Item(col.Caption).Hidden Then

                            Select Case col.DataType.ToString
                                Case "System.String"
                                    filterStr += IIf(Len(filterStr) = 0, "", " OR ") & "[" & col.Caption & "] LIKE '%" & likeFilter & "%'" & vbCr
                                Case "System.Int32", "System.Int64", "System.Decimal"
                                    If IsNumeric(filter) Then
                                        filterStr += IIf(Len(filterStr) = 0, "", " OR ") & "CONVERT([" & col.Caption & "], 'System.String')" & " LIKE '%" & likeFilter & "%'" & vbCr
                                    End If
                                Case "System.DateTime"
                                    filterStr += IIf(Len(filterStr) = 0, "", " OR ") & "CONVERT([" & col.Caption & "], 'System.String')" & " LIKE '%" & likeFilter & "%'" & vbCr
                            End Select
                        End If
                    Next

                    ' For a DataSet, the filtered view is the list of the currency manager under
                    ' the grid's parent for band 0's key. This needs a parent control, and that
                    ' list must be a DataView.
                    Dim cm As CurrencyManager = grid.Parent.BindingContext(grid.DataSource, grid.DisplayLayout.Bands(0).Key)
                    Dim dw As DataView = cm.List

                    ' Clears the selection before the view changes, and afterwards activates the
                    ' first remaining row if there is one.
                    ClearSelected(grid)

                    dw.RowFilter = filterStr


                    If grid.Rows.Count > 0 Then grid.Rows(0).Activated = True
                ElseIf TypeOf grid.DataSource Is DataTable Then

                    t = grid.DataSource

                    Dim filterStr As String = ""


                    For Each col As DataColumn In t.Columns
                        If Not grid.DisplayLayout.Bands(0).Columns.Item(col.Caption).Hidden Then

                            Select Case col.DataType.ToString
                                Case "System.String"
                                    filterStr += IIf(Len(filterStr) = 0, "", " OR ") & "[" & col.Caption & "] LIKE '%" & likeFilter & "%'" & vbCr
                                Case "System.Int32", "System.Int64", "System.Decimal"
                                    If IsNumeric(filter) Then
                                        filterStr += IIf(Len(filterStr) = 0, "", " OR ") & "CONVERT([" & col.Caption & "], 'System.String')" & " LIKE '%" & likeFilter & "%'" & vbCr
                                    End If
                                Case "System.DateTime"
                                    filterStr += IIf(Len(filterStr) = 0, "", " OR ") & "CONVERT([" & col.Caption & "], 'System.String')" & " LIKE '%" & likeFilter & "%'" & vbCr
                            End Select
                        End If
                    Next

                    ClearSelected(grid)

                    ' For a DataTable, the filter goes on its DefaultView. The DataSet branch
                    ' above uses the bound view instead.
                    grid.DataSource.DefaultView.RowFilter = filterStr
                    If grid.Rows.Count > 0 Then grid.Rows(0).Activated = True
                Else
                    ' This exception is raised inside the Try. The Catch below therefore wraps it
                    ' again, with the grid name and the filter text.
                    Throw New IGHelperGridException("Error while trying to filter grid! Not a supported datasource!", Nothing)
                End If


            Catch ex As Exception
                Throw New IGHelperGridException("An error occured while trying to filter grid """ & grid.Name & """ with filterstatement """ & filter & """", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Copies rows in grid order into table through ImportRow, using each row's underlying
        ''' DataRow. Either all rows of grid.Rows are copied or only the selected ones. Only a
        ''' DataTable source is accepted.
        ''' </summary>
        Public Shared Sub GetSourceTableRows(ByRef grid As UltraGrid, ByRef table As SqlTable, Optional onlySelected As Boolean = False)
            If TypeOf grid.DataSource Is DataTable Then

                If Not onlySelected Then
                    For Each row As Infragistics.Win.UltraWinGrid.UltraGridRow In grid.Rows
                        table.ImportRow(DirectCast(row.ListObject, DataRowView).Row)
                    Next
                Else
                    For Each row As Infragistics.Win.UltraWinGrid.UltraGridRow In grid.Selected.Rows
                        table.ImportRow(DirectCast(row.ListObject, DataRowView).Row)
                    Next
                End If
            Else
                Throw New IGHelperGridException("Datasource of grid need to be a DataTable!", Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Adds a hidden integer RowID column and numbers the rows 0, 1, 2 … in their current grid
        ''' order. That numbering can later recover the original order. A second call would add a
        ''' column name the table already has.
        ''' </summary>
        Public Shared Sub CreateOrgRowIDColumn(ByRef grid As UltraGrid)
            If TypeOf grid.DataSource Is DataTable Then
                Dim dc As New DataColumn
                dc.ColumnName = "RowID"
                dc.DataType = GetType(Integer)

                CType(grid.DataSource, DataTable).Columns.Add(dc)
                grid.DisplayLayout.Bands(0).Columns.Item("RowID").Hidden = True
                Dim i As Integer = -1
                For Each row As UltraGridRow In grid.Rows
                    i = i + 1
                    row.Cells("RowID").Value = i
                Next
            Else
                Throw New IGHelperGridException("Datasource of grid need to be a DataTable!", Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Used by Filter before it changes the row filter.
        ''' </summary>
        Public Shared Sub ClearSelected(ByRef grid As UltraGrid)
            ' A deselected row leaves grid.Selected.Rows, so the loop walks a copy of it.
            For Each row As UltraGridRow In grid.Selected.Rows.Cast(Of UltraGridRow).ToArray()
                row.Selected = False
            Next
        End Sub

        ''' <summary>
        ''' Wrapping the list in commas makes matches whole-name only. With "Id,Name", column "Nam"
        ''' does not match, because ",Nam," is not in ",Id,Name,". The match is case-sensitive, and
        ''' names containing commas cannot be given.
        ''' </summary>
        Public Shared Sub HideColums(ByRef band As UltraGridBand, columns As String)
            columns = "," & columns & ","
            With band
                For Each col As UltraGridColumn In band.Columns
                    If columns.IndexOf("," & col.Key & ",") > -1 Then
                        col.Hidden = True
                    End If
                Next
            End With
        End Sub

        ''' <summary>
        ''' Hides every column in the band with no exceptions.
        ''' </summary>
        Public Shared Sub HideColums(ByRef band As UltraGridBand)
            With band
                For Each col As UltraGridColumn In band.Columns
                    col.Hidden = True
                Next
            End With
        End Sub


        ''' <summary>
        ''' Orders and unhides only the listed columns. Columns not listed keep their current hidden
        ''' state.
        ''' </summary>
        Public Shared Sub ShowColums(ByRef band As UltraGridBand, columns As String)
            Try
                ' The leading comma makes element 0 empty, so the first named column gets position
                ' 0: "A,B" gives A 0 and B 1. An unknown name throws before any column is
                ' unhidden.
                columns = "," & columns & ","
                Dim columnKeys As String() = columns.Split(","c)
                For i = 0 To columnKeys.Length - 1
                    If columnKeys(i).Length > 0 Then
                        band.Columns(columnKeys(i)).Header.VisiblePosition = i - 1
                    End If
                Next


                With band
                    For Each col As UltraGridColumn In band.Columns
                        ' Right-alignment applies to every Decimal column in the band, listed or
                        ' not.
                        If col.DataType Is GetType(Decimal) Then
                            col.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right
                        End If
                        If columns.IndexOf("," & col.Key & ",") > -1 Then
                            col.Hidden = False
                        End If
                    Next

                End With
            Catch ex As Exception
                If Debugger.IsAttached Then Debugger.Break()
                Throw New IGHelperGridException("An error occured while trying to show the columns """ & columns & """!", ex)
            End Try

        End Sub

        ''' <summary>
        ''' Unhides every column. It leaves positions and alignment untouched.
        ''' </summary>
        Public Shared Sub ShowColums(ByRef band As UltraGridBand)
            With band
                For Each col As UltraGridColumn In band.Columns
                    col.Hidden = False
                Next
            End With
        End Sub

        ''' <summary>
        ''' Adds the grid's Location to the cell's rectangle, so the point is in the client
        ''' coordinates of the grid's parent. With no cell, or a cell not on screen, the function
        ''' ends without Return and gives Point (0,0).
        ''' </summary>
        Public Shared Function GetCellPosition(grid As Infragistics.Win.UltraWinGrid.UltraGrid, cell As Infragistics.Win.UltraWinGrid.UltraGridCell) As Point
            If Not cell Is Nothing Then
                Dim cuie As CellUIElement = cell.GetUIElement(grid.ActiveRowScrollRegion, grid.ActiveColScrollRegion)

                If Not cuie Is Nothing Then
                    Return New Point(cuie.RectInsideBorders.Location.X + grid.Location.X, cuie.RectInsideBorders.Location.Y + grid.Location.Y)
                End If
            End If
        End Function

        ''' <summary>
        ''' Gives the cell's inner size without borders. Like GetCellPosition, it returns an empty
        ''' Size when there is no cell or no UI element.
        ''' </summary>
        Public Shared Function GetCellSize(grid As Infragistics.Win.UltraWinGrid.UltraGrid, cell As Infragistics.Win.UltraWinGrid.UltraGridCell) As Size
            If Not cell Is Nothing Then
                Dim cuie As CellUIElement = cell.GetUIElement(grid.ActiveRowScrollRegion, grid.ActiveColScrollRegion)

                If Not cuie Is Nothing Then
                    Return New Size(cuie.RectInsideBorders.Width, cuie.RectInsideBorders.Height)
                End If
            End If

        End Function

        ''' <summary>
        ''' Lays a late-bound editor control over the cell using the two helpers above. Their
        ''' coordinates are relative to the grid's parent, so the editor must share that parent. A
        ''' DBNull value gives an empty string and so an empty editor.
        ''' </summary>
        Public Shared Sub SetEditorInCell(ByRef form As Form, grid As Infragistics.Win.UltraWinGrid.UltraGrid, ByRef cell As Infragistics.Win.UltraWinGrid.UltraGridCell, customEditor As Object)
            Dim p As Point = GetCellPosition(grid, cell)
            Dim s As Size = GetCellSize(grid, cell)

            ' Copy cell text to editor
            If cell.Value.ToString.Length > 0 Then
                customEditor.Text = cell.Value
            Else
                customEditor.Text = ""
            End If

            ' Position and show editor
            customEditor.SetBounds(p.X, p.Y, s.Width, s.Height)
            customEditor.Visible = True
            customEditor.BringToFront()
            customEditor.Focus()
        End Sub

        Public Shared Function SumGridColumn(grid As Infragistics.Win.UltraWinGrid.UltraGrid, ColumnName As String) As Decimal
            Try
                ' Null cells are skipped, and other values are converted to Decimal through late
                ' binding. A failure throws, so it is not taken for an empty column.
                Dim totalSum As Decimal = 0
                Dim row As UltraGridRow
                ' Sums over grid.Rows, that is, the top-level rows of the grid.
                For Each row In grid.Rows
                    If Not row.Cells(ColumnName).Value Is DBNull.Value Then
                        totalSum += row.Cells(ColumnName).Value
                    End If
                Next
                Return totalSum
            Catch ex As Exception
                If Debugger.IsAttached Then Debugger.Break()
                Throw New IGHelperGridException("An error occured while trying to sum the column """ & ColumnName & """!", ex)
            End Try
        End Function

        Public Class IGHelperGridException
            Inherits System.Exception

            Public Sub New(ByVal message As String, ByVal InnerException As System.Exception)
                MyBase.New(message, InnerException)
            End Sub
        End Class
    End Class

    Public Class Controls
        ''' <summary>
        ''' Sets the rendering mode on UltraLabel controls that sit directly on the form, through
        ''' late binding. Labels inside containers are not reached.
        ''' </summary>
        Public Shared Sub SetGDIMode(ByRef parent As Form, mode As Infragistics.Win.TextRenderingMode)
            For Each c In parent.Controls
                If TypeOf c Is UltraLabel Then
                    c.TextRenderingMode = mode
                End If
            Next
        End Sub


        ''' <summary>
        ''' Same shape as the other helper exceptions: a message plus the inner exception.
        ''' </summary>
        Public Class IGHelperControlsdException
            Inherits System.Exception

            Public Sub New(ByVal message As String, ByVal InnerException As System.Exception)
                MyBase.New(message, InnerException)
            End Sub
        End Class
    End Class
End Class
