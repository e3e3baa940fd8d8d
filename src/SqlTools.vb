Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Text.RegularExpressions

''' <summary>
''' Различные методы для работы с SQL
''' </summary>
Public Class SqlTools

    ''' <summary>
    ''' Строит фильтр по переданным условиям
    ''' </summary>
    ''' <param name="table">Таблица с данными</param>
    ''' <param name="searchText">Строка фильтра</param>
    ''' <returns>Строка фильтра</returns>
    Public Overloads Shared Function GetAllColumnFilterString(ByVal table As SqlTable, ByVal searchText As String) As String
        ' The result stays empty unless searchText is non-empty and its first word is non-empty,
        ' so callers get an empty filter string in those cases.
        Dim result As String = ""
        If searchText.Length > 0 Then
            ' Placeholder only; both branches below replace words before it is read.
            Dim words As String() = " ".Split(New Char() {" "c})
            If searchText.Contains("""") Then
                ' Splitting on the quote character puts text outside quotes at even indexes and
                ' quoted text at odd indexes, e.g. abc "foo bar" x gives "abc ", "foo bar" and "
                ' x".
                Dim parts As String() = searchText.Split(New Char() {""""c})
                Dim joined As String = ""
                If parts.Length > 0 Then
                    For n As Integer = 0 To parts.Length - 1
                        If parts(n).Trim.Length > 0 Then
                            ' Even (unquoted) pieces are trimmed but not split on spaces, so an
                            ' outside run like a b stays one word; odd (quoted) pieces keep inner
                            ' spaces; # marks the boundaries. The example gives abc#foo bar#x#,
                            ' whose trailing # leaves an empty last element after the split.
                            joined = joined + If(n Mod 2 = 0, parts(n).Trim, parts(n)) + "#"
                        End If
                    Next
                    words = joined.Split(New Char() {"#"c})
                End If
            Else
                ' Without quotes each space-separated piece is a word; consecutive spaces produce
                ' empty words.
                words = searchText.Split(New Char() {" "c})
            End If
            ' Text beginning with a space, or made only of quotes, has an empty first word and so
            ' yields an empty string.
            If words(0).Length > 0 Then
                Dim connector As String = ""
                ' Words are ANDed within one column and columns are ORed; since AND binds tighter
                ' than OR, a string column Name and an Int32 column Id with words ab and 12 give
                ' Name LIKE '%ab%' AND Name LIKE '%12%' OR Id=12.
                For Each col As DataColumn In table.Columns
                    ' Only String, Int32, Int64, Decimal and DateTime columns contribute; others
                    ' are skipped. The column Caption, not ColumnName, is written into the
                    ' expression as the column.
                    Dim type As String = col.DataType.ToString()
                    Select Case type
                        Case "System.String"
                            For n As Integer = 0 To words.Length - 1
                                ' Every word is tested against a string column; single quotes are
                                ' doubled so a word like O'Neil stays inside the literal.
                                result = result + String.Format("{0}{1} LIKE '%{2}%'", _
                                  connector, col.Caption, words(n).Replace("'", "''"))
                                connector = " AND "
                            Next

                            ' Set unconditionally because a string column always adds at least one
                            ' term.
                            connector = " OR "
                            Exit Select
                        Case "System.Int32", "System.Int64"
                            Dim columnFilter As String = ""
                            For n As Integer = 0 To words.Length - 1
                                ' Non-numeric words are skipped and numeric ones are inserted
                                ' unquoted, so Id=12 compares as a number.
                                If IsNumeric(words(n)) Then
                                    columnFilter = columnFilter + String.Format("{0}{1}={2}", connector, col.Caption, words(n))
                                    connector = " AND "
                                End If
                            Next
                            ' The OR connector and the column's terms are added only if some word
                            ' was numeric, so a column with no usable words leaves the connector
                            ' as it was.
                            If columnFilter.Length > 0 Then
                                connector = " OR "
                                result = result + columnFilter
                            End If
                            Exit Select
                        Case "System.Decimal"
                            Dim columnFilter As String = ""
                            For n As Integer = 0 To words.Length - 1
                                If IsNumeric(words(n)) Then
                                    ' Decimal columns match by substring of their text form, so 12
                                    ' matches 112.50 as well as 12.00.
                                    columnFilter = columnFilter + String.Format("{0}CONVERT(VarChar,{1}) LIKE '%{2}%'", connector, col.Caption, words(n).Replace("'", "''"))
                                    connector = " AND "
                                End If
                            Next
                            If columnFilter.Length > 0 Then
                                connector = " OR "
                                result = result + columnFilter
                            End If
                            Exit Select
                        Case "System.DateTime"
                            Dim columnFilter As String = ""
                            For n As Integer = 0 To words.Length - 1
                                If IsDate(words(n)) Then
                                    ' Style 120 renders the value as yyyy-mm-dd hh:mi:ss in 19
                                    ' characters, so a word that IsDate accepts still matches only
                                    ' if it is a substring of that layout.
                                    columnFilter = columnFilter + String.Format("{0}convert(varchar(19),{1},120) like '%{2}%'", connector, col.Caption, words(n).Replace("'", "''"))
                                    connector = " and "
                                End If
                            Next
                            If columnFilter.Length > 0 Then
                                connector = " OR "
                                result = result + columnFilter
                            End If
                            Exit Select
                    End Select
                Next
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Возвращает отфильтрованный DataTable
    ''' </summary>
    ''' <param name="input">Текст фильтра</param>
    ''' <param name="data">Строка с данными по которой надо осуществлять поиск</param>
    ''' <returns>Результат выборки DataTable</returns>
    Public Shared Function FilterString(ByVal input As String, ByVal data As DataTable) As DataTable

        ' list to hold split squence
        Dim result As List(Of String) = New List(Of String)()
        Dim searchList As List(Of String) = New List(Of String)()

        ' Regex pattern returning substring inside quotes
        Dim r As Regex = New Regex("""(?<InQuote>[^""]*)""")
        ' m walks the matches of the original input; reassigning input below does not change m, so
        ' every quoted phrase is still visited.
        Dim m As Match = r.Match(input)

        ' Search for input matching regex pattern
        Do While m.Success
            Dim str As String = m.Groups("InQuote").Value
            ' remove pattern from input string 
            input = Regex.Replace(input, """(?<InQuote>[^""]*)""", " ", RegexOptions.IgnoreCase)

            ' add matched pattern to list
            result.Add(str)

            ' move to next match
            m = m.NextMatch()
        Loop

        ' finally, add any remaining after pattern has been removed
        result.AddRange(input.Split(New Char() {" "c}))

        'удаляем пустые строки
        For Each itm In result
            ' Trace: a "b c" d leaves input as a, three spaces, d, so result holds b c, a, two
            ' empty strings and d; only b c, a and d reach SearchData, quoted phrases first.
            If itm <> "" Then
                searchList.Add(itm)
            End If
        Next

        Return SearchData(searchList, data)
    End Function

    ''' <summary>
    ''' Narrows data term by term: each term keeps the rows where at least one supported column
    ''' matches, so terms are ANDed and columns ORed. The caller's table is not merged into, since
    ''' Merge runs only after result has been replaced by a table from CopyToDataTable.
    ''' </summary>
    Public Shared Function SearchData(ByVal searchlist As List(Of String), ByVal data As DataTable) As DataTable

        Dim result As DataTable = data
        Dim lastData As DataTable

        For Each searchString As String In searchlist

            ' Flags whether a column has already matched this term; the first match replaces
            ' result, later ones merge into it.
            Dim matchedRows = 0
            ' Snapshot of the rows surviving earlier terms; every column is tested against it
            ' while result is being rebuilt. If no column matches the term, result keeps the rows
            ' from the previous term.
            lastData = result.Copy()

            ' Columns come from data but are looked up by name in lastData, which works because
            ' each copy keeps data's schema.
            For Each column As DataColumn In data.Columns

                If column.DataType.FullName = "System.Decimal" Then
                    Try

                        ' Decimal columns need exact equality, so 12 matches 12.00 but not 112; a
                        ' term Decimal.Parse rejects throws, the empty Catch skips the column, and
                        ' null cells never equal a value.
                        Dim query = From row In lastData.AsEnumerable() Where row.Field(Of Decimal?)(column.ColumnName).Equals(Decimal.Parse(searchString)) Select row

                        ' CopyToDataTable throws on an empty sequence, so rows are counted first;
                        ' the query is evaluated twice, once for the count and once for the copy.
                        If query.ToList.Count <> 0 Then

                            If matchedRows <> 0 Then
                                Dim matches As DataTable = query.CopyToDataTable
                                result.Merge(matches)
                            Else
                                result = query.CopyToDataTable
                                matchedRows = result.Rows.Count
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If

                If column.DataType.FullName = "System.Double" Then
                    Try
                        ' Double values are matched as a substring of their current-culture text;
                        ' a null cell becomes an empty string and never contains a non-empty term.
                        Dim query = From row In lastData.AsEnumerable() Where row.Field(Of Double?)(column.ColumnName).ToString.Contains(searchString) Select row
                        If query.ToList.Count <> 0 Then

                            If matchedRows = 0 Then
                                result = query.CopyToDataTable
                                matchedRows = result.Rows.Count
                            Else
                                Dim matches As DataTable = query.CopyToDataTable

                                result.Merge(matches)
                            End If

                        End If
                    Catch ex As Exception
                        ' Unlike the Decimal and DateTime branches, errors here reach the caller.
                        Throw
                    End Try
                End If
                If column.DataType.FullName = "System.Int16" OrElse column.DataType.FullName = "System.Int32" OrElse column.DataType.FullName = "System.Int64" Then
                    Try
                        ' Integer columns are read untyped, so DBNull turns into an empty string,
                        ' and 12 matches 112 and 412.
                        Dim query = From row In lastData.AsEnumerable() Where row(column.ColumnName).ToString.Contains(searchString) Select row
                        If query.ToList.Count <> 0 Then

                            If matchedRows = 0 Then
                                result = query.CopyToDataTable
                                matchedRows = result.Rows.Count
                            Else
                                Dim matches As DataTable = query.CopyToDataTable

                                result.Merge(matches)
                            End If

                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                End If

                If column.DataType.FullName = "System.DateTime" Then
                    Try
                        ' The date text follows the current culture, so the term must use that
                        ' same layout; exceptions here are swallowed.
                        Dim query = From row In lastData.AsEnumerable() Where row.Field(Of DateTime?)(column.ColumnName).ToString.Contains(searchString) Select row
                        If query.ToList.Count <> 0 Then

                            If matchedRows = 0 Then
                                result = query.CopyToDataTable
                                matchedRows = result.Rows.Count
                            Else
                                Dim matches As DataTable = query.CopyToDataTable

                                result.Merge(matches)
                            End If

                        End If
                    Catch ex As Exception

                    End Try
                End If

                If column.DataType.FullName = "System.String" Then
                    Try
                        ' Case-insensitive substring match via ToLower on both sides; null cells
                        ' are excluded before ToLower is called.
                        Dim query = From row In lastData.AsEnumerable() Where row.Field(Of String)(column.ColumnName) IsNot Nothing AndAlso row.Field(Of String)(column.ColumnName).ToLower.Contains(searchString.ToLower) Select row
                        If query.ToList.Count <> 0 Then

                            If matchedRows <> 0 Then
                                Dim matches As DataTable = query.CopyToDataTable
                                result.Merge(matches)
                            Else
                                result = query.CopyToDataTable
                                matchedRows = result.Rows.Count
                            End If
                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                End If

            Next
        Next

        ' Merge appends a row that matched in two columns twice, so each row comes back once.
        Return New DataView(result).ToTable(True)
    End Function

End Class
