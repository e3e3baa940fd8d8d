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
        Dim result As String = ""
        If searchText.Length > 0 Then
            Dim rows As String() = " ".Split(New Char() {" "c})
            If searchText.Contains("""") Then
                Dim columns As String() = searchText.Split(New Char() {""""c})
                Dim cell As String = ""
                If columns.Length > 0 Then
                    For n As Integer = 0 To columns.Length - 1
                        If columns(n).Trim.Length > 0 Then
                            cell = cell + If(n Mod 2 = 0, columns(n).Trim, columns(n)) + "#"
                        End If
                    Next
                    rows = cell.Split(New Char() {"#"c})
                End If
            Else
                rows = searchText.Split(New Char() {" "c})
            End If
            If rows(0).Length > 0 Then
                Dim where As String = ""
                Dim sep As String = ""
                For Each col As DataColumn In table.Columns
                    Dim type As String = col.DataType.ToString()
                    Select Case type
                        Case "System.String"
                            For n As Integer = 0 To rows.Length - 1
                                result = result + String.Format("{0}{1} LIKE '%{2}%'", _
                                  where, col.Caption, rows(n).Replace("'", "''"))
                                where = " AND "
                            Next

                            where = " OR "
                            Exit Select
                        Case "System.Int32", "System.Int64"
                            Dim outer As String = ""
                            For n As Integer = 0 To rows.Length - 1
                                If IsNumeric(rows(n)) Then
                                    outer = outer + String.Format("{0}{1}={2}", where, col.Caption, rows(n))
                                    where = " AND "
                                End If
                            Next
                            If outer.Length > 0 Then
                                where = " OR "
                                result = result + outer
                            End If
                            Exit Select
                        Case "System.Decimal"
                            Dim outer As String = ""
                            For n As Integer = 0 To rows.Length - 1
                                If IsNumeric(rows(n)) Then
                                    outer = outer + String.Format("{0}CONVERT(VarChar,{1}) LIKE '%{2}%'", where, col.Caption, rows(n).Replace("'", "''"))
                                    where = " AND "
                                End If
                            Next
                            If outer.Length > 0 Then
                                where = " OR "
                                result = result + outer
                            End If
                            Exit Select
                        Case "System.DateTime"
                            Dim outer As String = ""
                            For n As Integer = 0 To rows.Length - 1
                                If IsDate(rows(n)) Then
                                    outer = outer + String.Format("{0}convert(varchar(19),{1},120) like '%{2}%'", where, col.Caption, rows(n).Replace("'", "''"))
                                    where = " and "
                                End If
                            Next
                            If outer.Length > 0 Then
                                where = " OR "
                                result = result + outer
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
        Dim result2 As List(Of String) = New List(Of String)()

        ' Regex pattern returning substring inside quotes
        Dim r As Regex = New Regex("""(?<InQuote>[^""]*)""")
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
            If itm <> "" Then
                result2.Add(itm)
            End If
        Next

        Return SearchData(result2, data)
    End Function

    Public Shared Function SearchData(ByVal searchlist As List(Of String), ByVal data As DataTable) As DataTable

        Dim result As DataTable = New DataTable()
        result = data
        Dim lastData As DataTable = New DataTable

        For Each searchString As String In searchlist

            Dim a = 0
            lastData = result.Copy()

            For Each vColumn As DataColumn In data.Columns

                If vColumn.DataType.FullName = "System.Decimal" Then
                    Try

                        Dim query = From dt In lastData.AsEnumerable() Where dt.Field(Of Decimal?)(vColumn.ColumnName).Equals(Decimal.Parse(searchString)) Select dt

                        If query.ToList.Count <> 0 Then

                            If a <> 0 Then
                                Dim mm As DataTable = query.CopyToDataTable
                                result.Merge(mm)
                            Else
                                result = query.CopyToDataTable
                                a = result.Rows.Count
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If

                If vColumn.DataType.FullName = "System.Double" Then
                    Try
                        Dim query = From dt In lastData.AsEnumerable() Where dt.Field(Of Double?)(vColumn.ColumnName).ToString.Contains(searchString) Select dt
                        If query.ToList.Count <> 0 Then

                            If a = 0 Then
                                result = query.CopyToDataTable
                                a = result.Rows.Count
                            Else
                                Dim mm As DataTable = query.CopyToDataTable

                                result.Merge(mm)
                            End If

                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                End If
                If vColumn.DataType.FullName = "System.Int16" OrElse vColumn.DataType.FullName = "System.Int32" OrElse vColumn.DataType.FullName = "System.Int64" Then
                    Try
                        Dim query = From dt In lastData.AsEnumerable() Where dt(vColumn.ColumnName).ToString.Contains(searchString) Select dt
                        If query.ToList.Count <> 0 Then

                            If a = 0 Then
                                result = query.CopyToDataTable
                                a = result.Rows.Count
                            Else
                                Dim mm As DataTable = query.CopyToDataTable

                                result.Merge(mm)
                            End If

                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                End If

                If vColumn.DataType.FullName = "System.DateTime" Then
                    Try
                        Dim query = From dt In lastData.AsEnumerable() Where dt.Field(Of DateTime?)(vColumn.ColumnName).ToString.Contains(searchString) Select dt
                        If query.ToList.Count <> 0 Then

                            If a = 0 Then
                                result = query.CopyToDataTable
                                a = result.Rows.Count
                            Else
                                Dim mm As DataTable = query.CopyToDataTable

                                result.Merge(mm)
                            End If

                        End If
                    Catch ex As Exception

                    End Try
                End If

                If vColumn.DataType.FullName = "System.String" Then
                    Try
                        Dim query = From dt In lastData.AsEnumerable() Where dt.Field(Of String)(vColumn.ColumnName) IsNot Nothing AndAlso dt.Field(Of String)(vColumn.ColumnName).ToLower.Contains(searchString.ToLower) Select dt
                        If query.ToList.Count <> 0 Then

                            If a <> 0 Then
                                Dim mm As DataTable = query.CopyToDataTable
                                result.Merge(mm)
                            Else
                                result = query.CopyToDataTable
                                a = result.Rows.Count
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
