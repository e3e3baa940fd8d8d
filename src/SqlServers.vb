' Finds SQL Server instances and related settings on this machine or network; each Shared function
' stands alone with no shared state. Instance names come either from the registry's
' InstalledInstances value, read from both the 64-bit and 32-bit views, or from the
' SqlDataSourceEnumerator network query, and both paths give names as server or server\instance.
' Other functions read a data root path from the registry, test whether a server answers a
' connection, and list installed ADO.NET providers. Every function catches its own exceptions and
' returns an empty list, an empty string or False instead of throwing.
Imports System.Runtime.InteropServices
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Win32

Public Class SqlServers
	Public Shared Function GetSqlServersInRegistry() As List(Of String)
		Try
			Dim retrievedList As New List(Of String)		'A list to store the found registry keys in.
			Dim errorStr As String = String.Empty			'Any errors reading the registry, append to this string.

			'Enumerate all registry location that SQL instances can be found in.
			Try
				' The 64-bit and 32-bit reads each sit in their own Try, so a failure in one view
				' still lets the other be read; a missing key makes OpenSubKey give Nothing and
				' GetValue throw, which only drops that view's names.
				Using registryKey64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
					Using sqlKey64 As RegistryKey = registryKey64.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server", False)
						Dim installedInstances As String() = CType(sqlKey64.GetValue("InstalledInstances"), String())
						If (installedInstances IsNot Nothing) Then
							retrievedList.AddRange(installedInstances)
						End If
					End Using
				End Using
			Catch ex As Exception
				errorStr &= ex.ToString
			End Try
			Try
				Using registryKey32 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
					Using sqlKey32 As RegistryKey = registryKey32.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server", False)
						Dim installedInstances As String() = CType(sqlKey32.GetValue("InstalledInstances"), String())
						If (installedInstances IsNot Nothing) Then
							retrievedList.AddRange(installedInstances)
						End If
					End Using
				End Using
			Catch ex As Exception
				errorStr &= ex.ToString
			End Try

			'Format the list of each SQL instance in the specific SQL Server instance name syntax.
			Dim formattedList As New List(Of String)
			If (retrievedList IsNot Nothing) Then
				For Each instance As String In retrievedList
                    ' The default instance "MSSQLSERVER" is addressed by machine name alone, and
                    ' others get "machine\instance", e.g. SQLEXPRESS on PC1 becomes
                    ' "PC1\SQLEXPRESS". An instance listed in both views is added twice.
                    If instance = "MSSQLSERVER" Then
                        formattedList.Add(Environment.MachineName)
                    Else
                        formattedList.Add(Environment.MachineName + "\" + instance)
                    End If
                Next
			End If

			Return formattedList

		Catch ex As Exception
			Return New List(Of String)
		End Try
	End Function
	Public Shared Function GetSqlDataPath(ByVal serverName As String) As String
		Try
			Dim datapath As String = ""
			' An empty serverName selects the default instance, e.g. "" reads
			' ...\MSSQL10.MSSQLSERVER\Setup and "SQLEXPRESS" reads ...\MSSQL10.SQLEXPRESS\Setup. A
			' Nothing serverName throws on Length and ends in "".
			Dim regKey As RegistryKey = Tools.OpenRegistrySubKey(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\MSSQL10." & IIf(serverName.Length = 0, "MSSQLSERVER", serverName) & "\Setup", True)
			If regKey IsNot Nothing Then
				datapath = CStr(regKey.GetValue("SQLDataRoot"))
				regKey.Close()
			Else
				Return ""
			End If

			Globals.Logg("BelvoDex.Core.Servers.GetSqlDataPath: " + datapath)

			Return datapath
		Catch ex As Exception
			Return ""
		End Try
	End Function
	Public Shared Function CheckIfSqlServerIsRunning(ByVal dataSource As String) As Boolean
		Try

			Dim sqlConnection As New SqlConnection()
			With sqlConnection
				' Uses a one-second timeout and Windows authentication; any failure to open,
				' whether the server is down or the login is refused, returns False, so False does
				' not tell those cases apart.
				.ConnectionString = "Initial Catalog=master;Connection Timeout=1;" & _
									"Data Source=" & dataSource & ";" & _
									"Integrated Security=SSPI;"
				.Open()
				.Close()
			End With

			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function
	Public Shared Function GetSqlServersBySqlDataSourceEnumerator(Optional ByVal shouldSortList As Boolean = False) As List(Of String)
        Try
            Dim retrievedList As New List(Of String)
            Dim sdsEnumerator As SqlDataSourceEnumerator = SqlDataSourceEnumerator.Instance
            Dim sources As DataTable = sdsEnumerator.GetDataSources

            For Each source As DataRow In sources.Rows
                Dim sourceName As String = source("ServerName").ToString()

                Dim instanceName As String = source("InstanceName").ToString()
                ' An empty InstanceName marks a default instance, so only the server name is kept.
                If (Not instanceName.Equals(String.Empty)) Then
                    sourceName += String.Format("\{0}", instanceName)
                End If

                retrievedList.Add(sourceName)
            Next

            If shouldSortList Then
                retrievedList.Sort()
            End If

            Return retrievedList

        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function
    Public Shared Function GetDataProvidersByDbProviderFactories() As List(Of String)
        Try
            Dim retrievedList As New List(Of String)
            Dim providers As DataTable = DbProviderFactories.GetFactoryClasses()

            For Each row As DataRow In providers.Rows
                For Each column As DataColumn In providers.Columns
                    ' Each provider row is flattened into one "Column: value" entry per column, so
                    ' the list holds rows times columns entries with nothing marking where one
                    ' provider ends.
                    retrievedList.Add(column.ColumnName & ": " & row(column).ToString)
                Next
            Next

            Return retrievedList

        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function

End Class
