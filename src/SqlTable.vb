Imports System.Data.SqlClient

''' <summary>
''' A DataTable that loads itself from SQL Server through its own SqlDataAdapter and writes changes
''' back through that adapter inside one transaction, remembering the SQL it was first loaded with
''' so later reloads can reuse it.
''' </summary>
Public Class SqlTable
	Inherits DataTable

	Public Transaction As SqlTransaction
	Public Connection As SqlConnection

	Public WithEvents Adapter As New SqlDataAdapter

	Dim ReturnID As Boolean = True
	''' <summary>
	''' Runs once for each inserted row during Save, on the table's connection and transaction, to
	''' read back the identity value that insert produced.
	''' </summary>
	Dim GetIDCommand As New SQLCommand("SELECT @@IDENTITY")

	''' <summary>
	''' Database holds a full connection string: PrepareTable adds "Data Source = " when the given
	''' text lacks "data source" in any case, so a bare server name like "srv1" becomes "Data Source
	''' = srv1".
	''' </summary>
	Public Database As String = "", Data As SQLData
	Private LoadedSQL As String = String.Empty 'This variable is used for internal usage
	Public InitiatingSQL As String = String.Empty 'This variable holds SQL that was used to load data to the table
	Public LastSQL As String = String.Empty 'This variable holds SQL that was used the last time
	''' <summary>
	''' Set to the identity of the last inserted row during Save; stays -1 until such an insert
	''' happens.
	''' </summary>
	Public ID As Integer = -1

	Public Sub New()
		If Debugger.IsAttached Then Console.WriteLine("Core.SqlTable.New()")
	End Sub

	Public Sub New(ByVal database As String, ByVal TableName As String, Optional ByVal getRows As Boolean = True, Optional ByVal fields As String = "*", Optional ByVal filter As String = "", Optional ByVal sort As String = "", Optional ByVal schemaOnly As Boolean = False)
		PrepareTable(database, TableName)
		' With getRows False but schemaOnly True the database is still queried, but FillSchema
		' loads only columns and keys.
		If getRows Or schemaOnly Then
			Me.GetRows(fields, filter, sort, schemaOnly)
		End If

		If Debugger.IsAttached Then Console.WriteLine("Core.SqlTable.New() TableName: " + TableName & IIf(schemaOnly, " SchemaOnly", "") & " " & filter)
	End Sub

	Public Sub New(ByVal database As String, ByVal TableName As String, ByVal sql As String, Optional ByVal schemaOnly As Boolean = False)
		PrepareTable(database, TableName)
		If sql.Length > 0 Then
			GetRows(sql, schemaOnly)
		End If

		If Debugger.IsAttached Then Console.WriteLine("Core.SqlTable.New() TableName: " + TableName & IIf(schemaOnly, " SchemaOnly", "") & " " & sql)
	End Sub

	Private Sub PrepareTable(ByVal source As String, ByVal TableName As String)
		Try
			Me.Database = IIf(source.ToLower.IndexOf("data source") = -1, "Data Source = " + source, source)
			Data = New SQLData(Me.Database)

			If TableName.Length > 0 Then Me.TableName = TableName
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

	Public Sub GetRows(Optional ByVal fields As String = "*", Optional ByVal filter As String = "", Optional ByVal sort As String = "", Optional ByVal schemaOnly As Boolean = False)
		Try
			Dim sql As String = String.Empty
			' With no field, filter or sort overrides, the first query is rerun unchanged.
			If fields = "*" And filter = String.Empty And sort = String.Empty And Not String.IsNullOrEmpty(InitiatingSQL) Then
				sql = InitiatingSQL
			ElseIf Not String.IsNullOrEmpty(InitiatingSQL) Then
				''Podem ser inciado isso por um sql com order/where, aí se chama getrows com outras condições.
				sql = InitiatingSQL
				Dim sortSQL As String = String.Empty
				Dim filterSQL As String = String.Empty
				Dim position As Integer = -1

				' ORDER BY is cut off first because it follows WHERE. For example, "SELECT * FROM
				' T WHERE A=1 ORDER BY B" with filter "C=2" and no sort becomes "SELECT * FROM T
				' WHERE A=1 AND (C=2) ORDER BY B". Only clauses with a space on each side are
				' found.
				position = sql.ToLower.IndexOf(" order by ")
				If position > -1 Then
					sortSQL = sql.Substring(position)
					sql = sql.Substring(0, position)
				End If
				position = sql.ToLower.IndexOf(" where ")
				If position > -1 Then
					filterSQL = sql.Substring(position)
					sql = sql.Substring(0, position)
				End If

				If Not String.IsNullOrEmpty(sort) Then
					sortSQL = " ORDER BY " + sort
				End If
				If Not String.IsNullOrEmpty(filter) Then
					If String.IsNullOrEmpty(filterSQL) Then
						filterSQL = " WHERE " + filter
					Else
						filterSQL &= " AND (" + filter + ")"
					End If
				End If

				sql &= filterSQL & sortSQL
			Else
				' Without a first query, this builds text such as "SELECT * From T WHERE A=1 ORDER
				' BY B".
				sql = "SELECT " + fields + " From " + TableName & IIf(filter.Length > 0, " WHERE " + filter, "") & IIf(sort.Length > 0, " ORDER BY " + sort, "")
			End If

			GetRows(sql, schemaOnly)
		Catch ex As Exception
			Throw ex

		End Try
	End Sub

	Public Sub GetRows(ByVal sql As String, ByVal schemaOnly As Boolean)
		If TableName.Length > 0 Then
			Try
				' A new connection is made on each load and kept in Connection. Save reopens it
				' and uses the adapter commands built below, so GetRows must run before Save.
				Connection = New SqlConnection(Database)
				Adapter.SelectCommand = New SqlCommand(sql, Connection)

				' Clearing first makes a reload replace the rows rather than add to them.
				If Rows.Count > 0 Then Rows.Clear()
				If Not schemaOnly Then
					Adapter.Fill(Me)
				Else
					Adapter.FillSchema(Me, SchemaType.Mapped)
				End If

				' The command builder is set up only when there is more than one column and
				' TableName has no "View" (case-sensitive). Otherwise the adapter has no insert,
				' update or delete commands.
				If Columns.Count > 1 And TableName.IndexOf("View") <= -1 Then
					Dim cb As New SqlCommandBuilder(Adapter)
					Adapter.InsertCommand = cb.GetInsertCommand()
					Adapter.UpdateCommand = cb.GetUpdateCommand()
					Adapter.DeleteCommand = cb.GetDeleteCommand()
				End If

				LoadedSQL = sql

				' InitiatingSQL is fixed by the first successful load. Later loads change only
				' LoadedSQL and LastSQL.
				If InitiatingSQL = String.Empty Then InitiatingSQL = sql
				LastSQL = sql

			Catch ex As Exception
				Throw New DataExceptionSQL("An error occured while getting rows!", sql, ex)
			Finally
				Connection.Close()
			End Try
		Else
			Throw New DataExceptionSQL("You have to specify a TableName!", Nothing, Nothing)
		End If
	End Sub

	Public Function Clone(Optional ByVal getSourceRows As Boolean = True) As SqlTable
		Try
			' The copy reruns the current query schema-only, so it gets the same columns and
			' adapter commands but no rows. ImportRow then copies each row with its values and
			' RowState.
			Dim newTable As New SqlTable(Database, TableName, LoadedSQL, True)
			If getSourceRows Then
				For Each row As DataRow In Rows
					newTable.ImportRow(row)
				Next
			End If
			Return newTable

		Catch ex As Exception
			Throw New DataExceptionSQL("An error occured while trying to clone table '" + TableName + "'!", Nothing, ex)
		End Try
	End Function

	Public Sub Save(Optional ByVal ReturnID As Boolean = True)
		If Columns.Count > 0 Then
			Try
				' Identity lookup in Adapter_RowUpdated is turned on only when rows exist and the
				' caller asks for it.
				If Rows.Count > 0 And ReturnID Then
					Me.ReturnID = True
				Else
					Me.ReturnID = False
				End If

				If Connection.State <> ConnectionState.Open Then
					Connection.Open()
				End If
				' All inserts, updates and deletes that Adapter.Update sends share this
				' transaction, so they are committed or rolled back together.
				Transaction = Connection.BeginTransaction
				Adapter.InsertCommand.Transaction = Transaction
				Adapter.DeleteCommand.Transaction = Transaction
				Adapter.UpdateCommand.Transaction = Transaction

				Adapter.Update(Me)

				Transaction.Commit()
			Catch ex As Exception
				' A transaction that has already been committed or rolled back has no Connection,
				' so Rollback is skipped for it.
				If Transaction IsNot Nothing AndAlso Transaction.Connection IsNot Nothing Then Transaction.Rollback()
				Throw New DataExceptionSQL("An error occured while saving table!", Nothing, ex)
			Finally
				If Connection IsNot Nothing Then Connection.Close()
			End Try
		Else
			Throw New DataExceptionSQL("You can not save a table '" + TableName + "' when schema only contains one column!", Nothing, Nothing)
		End If
	End Sub

	''' <summary>
	''' Maps each column name to the same name with a type mark: "{S}" for String and DateTime,
	''' "{N}" for all other types. For example, a Name column gives "Name" -&gt; "{S}Name".
	''' </summary>
	Public Function GetFields() As SortedList
		Dim fieldsList As New SortedList()
		Dim typeCode As String = ""
		For Each column As DataColumn In Columns
			If column.DataType Is Type.GetType("System.String") Or column.DataType Is Type.GetType("System.DateTime") Then
				typeCode = "{S}"
			Else
				typeCode = "{N}"
			End If
			fieldsList.Add(column.ColumnName, typeCode + column.ColumnName)
		Next
		Return fieldsList
	End Function

	Public Sub DeleteAllRows()
		Dim row As DataRow
		Try
			' Select gives the rows as an array, since deleting an added row removes it from Rows.
			For Each row In Me.Select()
				row.Delete()
			Next
		Catch ex As Exception
			Throw New DataExceptionSQL("An error occured while geting ID for inserted row!", Nothing, ex)
		End Try
	End Sub

	Private Sub Adapter_RowUpdated(ByVal sender As Object, ByVal e As SqlClient.SqlRowUpdatedEventArgs) Handles Adapter.RowUpdated
		Try
			' The row still reports Added while this event runs. Its identity is read with
			' @@IDENTITY on the same connection and transaction and written to the first column.
			' If that write fails, the error is ignored, but ID is still set.
			If Me.ReturnID And e.Row.RowState = DataRowState.Added Then
				GetIDCommand.Connection = Connection
				GetIDCommand.Transaction = Me.Transaction
				Try
					e.Row.Item(0) = GetIDCommand.ExecuteScalar
				Catch ex As Exception

				End Try
				ID = GetIDCommand.ExecuteScalar
			End If
		Catch ex As Exception
			Throw New DataExceptionSQL("An error occured while geting ID for inserted row!", Nothing, ex)
		End Try
	End Sub

	Public Function RunQuery(ByVal sql As String, Optional ByVal scalar As Boolean = False) As Object
		' Passes the query to the SQLData object built from this table's connection string.
		Return Data.RunQuery(sql, scalar, True)
	End Function

	Private Sub Adapter_RowUpdating(ByVal sender As Object, ByVal e As SqlClient.SqlRowUpdatingEventArgs) Handles Adapter.RowUpdating
		Try

		Catch ex As Exception

		End Try
	End Sub
End Class

Public Class DataExceptionSQL
	Inherits Exception

	Public Sub New(ByVal message As String, ByVal sql As String, ByVal InnerException As Exception)
		' The SQL is appended in brackets, e.g. "An error occured while getting rows! [SELECT
		' ...]". When sql is Nothing the brackets are empty.
		MyBase.New(message + " [" + sql + "]", InnerException)
	End Sub
End Class
