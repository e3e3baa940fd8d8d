' Stand-in for Infragistics: a data grid control on Windows Forms, bound through the
' CurrencyManager of its BindingContext, with a plain layout of fixed-size cells.
Imports System.ComponentModel
Imports Infragistics.Win

Namespace Infragistics.Win.UltraWinGrid
    Public Class UltraGrid
        Inherits Control

        ''' <summary>
        ''' Every header is 20 pixels high, every row 20 and every column 100, and none can be
        ''' resized, unlike UltraGrid, whose row heights and column widths follow its layout and can
        ''' be changed by the user.
        ''' </summary>
        Friend Const HeaderHeight As Integer = 20, RowHeight As Integer = 20, ColumnWidth As Integer = 100
        Private myDataSource As Object
        Private ReadOnly myRows As New Dictionary(Of Object, UltraGridRow)
        Public ReadOnly Property DisplayLayout As New UltraGridLayout(Me)
        Public ReadOnly Property Selected As New SelectedRows
        Public ReadOnly Property ActiveRowScrollRegion As New RowScrollRegion
        Public ReadOnly Property ActiveColScrollRegion As New ColScrollRegion
        Friend ActiveRow As UltraGridRow

        Public Property DataSource As Object
            Get
                Return myDataSource
            End Get
            Set(value As Object)
                myDataSource = value
                myRows.Clear()
                Selected.Rows.Clear()
                Invalidate()
            End Set
        End Property

        ' A DataSet shows its first table, under that table's name.
        Friend ReadOnly Property DataMember As String
            Get
                If TypeOf myDataSource Is DataSet Then Return DirectCast(myDataSource, DataSet).Tables(0).TableName
                Return ""
            End Get
        End Property

        Friend ReadOnly Property Manager As CurrencyManager
            Get
                Return DirectCast(BindingContext(myDataSource, DataMember), CurrencyManager)
            End Get
        End Property

        Public ReadOnly Property Rows As List(Of UltraGridRow)
            Get
                Dim result As New List(Of UltraGridRow)
                If myDataSource Is Nothing Then Return result
                Dim list As IList = Manager.List
                For i As Integer = 0 To list.Count - 1
                    result.Add(RowFor(list(i), i))
                Next
                Return result
            End Get
        End Property

        ' One row object for each item of the list, kept while the item lives, so that the
        ' selection and activation stay with it whatever the filter.
        Friend Function RowFor(listObject As Object, index As Integer) As UltraGridRow
            Dim key As Object = If(TypeOf listObject Is DataRowView, DirectCast(listObject, DataRowView).Row, listObject)
            Dim row As UltraGridRow = Nothing
            If Not myRows.TryGetValue(key, row) Then
                row = New UltraGridRow(Me)
                myRows.Add(key, row)
            End If
            row.ListObject = listObject
            row.Index = index
            Return row
        End Function

        Public Sub UpdateData()
            Manager.EndCurrentEdit()
            Invalidate()
        End Sub

        ' The shown columns in VisiblePosition order.
        Friend Function ShownColumns() As List(Of UltraGridColumn)
            Return DisplayLayout.Bands(0).Columns.Cast(Of UltraGridColumn).Where(Function(c) Not c.Hidden).OrderBy(Function(c) c.Header.VisiblePosition).ToList()
        End Function

        ''' <summary>
        ''' Only the column keys and the cell text are drawn, with no borders, scrollbars or
        ''' highlight of selected or active rows, all of which UltraGrid draws.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If myDataSource Is Nothing Then Return
            Dim x As Integer = 0
            For Each col As UltraGridColumn In ShownColumns()
                e.Graphics.DrawString(col.Key, Font, SystemBrushes.ControlText, x, 0)
                For Each row As UltraGridRow In Rows
                    Dim element As CellUIElement = row.Cells(col.Key).GetUIElement(ActiveRowScrollRegion, ActiveColScrollRegion)
                    If element IsNot Nothing Then e.Graphics.DrawString(String.Format("{0}", row.Cells(col.Key).Value), Font, SystemBrushes.WindowText, element.RectInsideBorders.Location)
                Next
                x += ColumnWidth
            Next
        End Sub
    End Class

    Public Class RowScrollRegion
    End Class

    Public Class ColScrollRegion
    End Class

    Public Class UltraGridLayout
        Private ReadOnly myBands As List(Of UltraGridBand)

        Friend Sub New(grid As UltraGrid)
            ' A single band is made, so the related child tables of a DataSet get no band and are
            ' not shown, unlike UltraGrid, which adds a band for each level of relation.
            myBands = New List(Of UltraGridBand) From {New UltraGridBand(grid)}
        End Sub

        Public ReadOnly Property Bands As List(Of UltraGridBand)
            Get
                Return myBands
            End Get
        End Property
    End Class

    ' The selected rows, in the order they were selected: a row leaves the list when it is deselected.
    Public Class SelectedRows
        Public ReadOnly Property Rows As New List(Of UltraGridRow)
    End Class

    Public Class UltraGridBand
        Private ReadOnly myGrid As UltraGrid
        Private ReadOnly myColumns As New Dictionary(Of String, UltraGridColumn)

        Friend Sub New(grid As UltraGrid)
            myGrid = grid
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return myGrid.DataMember
            End Get
        End Property

        ' Follows the properties of the bound list, so a column added to the table shows up.
        Public ReadOnly Property Columns As ColumnsCollection
            Get
                Dim result As New ColumnsCollection
                For Each prop As PropertyDescriptor In myGrid.Manager.GetItemProperties()
                    Dim col As UltraGridColumn = Nothing
                    If Not myColumns.TryGetValue(prop.Name, col) Then
                        col = New UltraGridColumn(prop.Name, myColumns.Count)
                        myColumns.Add(prop.Name, col)
                    End If
                    col.DataType = prop.PropertyType
                    result.Add(col)
                Next
                Return result
            End Get
        End Property

        ' Starts a new row of the data source; the grid's UpdateData commits it.
        Public Function AddNew() As UltraGridRow
            Dim manager As CurrencyManager = myGrid.Manager
            manager.AddNew()
            Return myGrid.RowFor(manager.Current, manager.Position)
        End Function
    End Class

    Public Class ColumnsCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, UltraGridColumn)

        Protected Overrides Function GetKeyForItem(item As UltraGridColumn) As String
            Return item.Key
        End Function
    End Class

    Public Class ColumnHeader
        Public Property VisiblePosition As Integer
    End Class

    Public Class UltraGridColumn
        Public ReadOnly Property Key As String
        Public Property Hidden As Boolean
        Public Property DataType As Type
        Public ReadOnly Property Header As New ColumnHeader
        Public ReadOnly Property CellAppearance As New Appearance

        Friend Sub New(key As String, position As Integer)
            Me.Key = key
            Header.VisiblePosition = position
        End Sub
    End Class

    Public Class UltraGridRow
        Private ReadOnly myGrid As UltraGrid
        Private mySelected As Boolean
        Public Property ListObject As Object
        Public Property Index As Integer

        Friend Sub New(grid As UltraGrid)
            myGrid = grid
        End Sub

        Public ReadOnly Property Cells(key As String) As UltraGridCell
            Get
                Return New UltraGridCell(myGrid, Me, myGrid.DisplayLayout.Bands(0).Columns(key))
            End Get
        End Property

        Public Property Selected As Boolean
            Get
                Return mySelected
            End Get
            Set(value As Boolean)
                If value And Not mySelected Then myGrid.Selected.Rows.Add(Me)
                If mySelected And Not value Then myGrid.Selected.Rows.Remove(Me)
                mySelected = value
                myGrid.Invalidate()
            End Set
        End Property

        ' The active row is the current position of the grid's CurrencyManager.
        Public Property Activated As Boolean
            Get
                Return myGrid.ActiveRow Is Me
            End Get
            Set(value As Boolean)
                If value Then
                    myGrid.ActiveRow = Me
                    myGrid.Manager.Position = Index
                ElseIf myGrid.ActiveRow Is Me Then
                    myGrid.ActiveRow = Nothing
                End If
            End Set
        End Property
    End Class

    Public Class UltraGridCell
        Private ReadOnly myGrid As UltraGrid
        Private ReadOnly myRow As UltraGridRow
        Private ReadOnly myColumn As UltraGridColumn

        Friend Sub New(grid As UltraGrid, row As UltraGridRow, column As UltraGridColumn)
            myGrid = grid
            myRow = row
            myColumn = column
        End Sub

        Public Property Value As Object
            Get
                Return myGrid.Manager.GetItemProperties()(myColumn.Key).GetValue(myRow.ListObject)
            End Get
            Set(value As Object)
                myGrid.Manager.GetItemProperties()(myColumn.Key).SetValue(myRow.ListObject, value)
                myGrid.Invalidate()
            End Set
        End Property

        ' The cell's place in the plain layout: a header row, then rows of RowHeight under it and
        ' the shown columns of ColumnWidth side by side. Nothing when it is not in view.
        Public Function GetUIElement(rowScrollRegion As RowScrollRegion, colScrollRegion As ColScrollRegion) As CellUIElement
            ' The two scroll-region arguments are ignored and the layout never scrolls, so a cell
            ' below the client area gives Nothing, whereas UltraGrid places cells by the scroll
            ' positions of the given regions.
            Dim column As Integer = myGrid.ShownColumns().IndexOf(myColumn)
            Dim top As Integer = UltraGrid.HeaderHeight + myRow.Index * UltraGrid.RowHeight
            If column < 0 OrElse top + UltraGrid.RowHeight > myGrid.ClientSize.Height Then Return Nothing
            Return New CellUIElement(New Rectangle(column * UltraGrid.ColumnWidth + 1, top + 1, UltraGrid.ColumnWidth - 2, UltraGrid.RowHeight - 2))
        End Function
    End Class

    Public Class CellUIElement
        Public ReadOnly Property RectInsideBorders As Rectangle

        Friend Sub New(rect As Rectangle)
            RectInsideBorders = rect
        End Sub
    End Class
End Namespace
