' Two helpers live here. One builds a two-way Swedish/English lookup from a database table and
' applies it to combo box items. The other keeps settings in a table stored as an XML file, with
' an XSD schema file beside it. Settings are read and written by name through a default property.
' Each write rewrites the XML, and each column added or removed also rewrites the schema. Stored
' text is read back and converted by CheckType into a Size, Point, Date, number, Boolean or
' string.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Management
Imports System.Windows.Forms

#Region "TranslateHelper"

Public Class TranslateObject

#Region "Enums"

    Public Enum TranslationType
        Table
        Field
    End Enum

#End Region

#Region "Functions"

    Public Shared Function GetTranslationCollection(ByVal connectionString As String, ByVal type As TranslationType) As Microsoft.VisualBasic.Collection

        Try
            Dim MyCollection As New Microsoft.VisualBasic.Collection

            ' The filter compares the Type column with the lowercased enum name, so only "table"
            ' or "field" rows are loaded.
            Dim dt As SqlTable = New SqlTable(connectionString, "DatabaseTranslationTable", True, "*", "Type='" & type.ToString.ToLower & "'", "", False)

            For Each dr As DataRow In dt.Rows
                ' Each row is stored both ways: the Swedish term is the key for the English
                ' item, and the English term is the key for the Swedish item. A key that is
                ' already in the collection keeps its first item.
                If Not MyCollection.Contains(dr.Item("sv").ToString) Then MyCollection.Add(dr.Item("en-us"), dr.Item("sv").ToString)
                If Not MyCollection.Contains(dr.Item("en-us").ToString) Then MyCollection.Add(dr.Item("sv"), dr.Item("en-us").ToString)
            Next
            Return MyCollection
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Each item is replaced in place by the collection entry keyed by that item. Because the
    ''' collection holds both directions, a second call with the same collection turns a translated
    ''' item back, unless a duplicate key kept another entry.
    ''' </summary>
    Public Shared Sub Translate(ByVal translationCollection As Microsoft.VisualBasic.Collection, ByRef comboBox As ComboBox)
        Try
            For i As Integer = 0 To comboBox.Items.Count - 1
                Try
                    ' A key that is not in the collection throws, and the empty Catch leaves that
                    ' item unchanged while the loop goes on.
                    comboBox.Items(i) = translationCollection.Item(comboBox.Items(i))
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

End Class


#End Region

#Region "XmlSettings"
Public Class XmlSettings

    ''' <summary>
    ''' Every read and write uses row 0, and each setting name is one column of that row.
    ''' </summary>
    Private mySettingsTable As DataTable = Nothing
    Private mySettingsXmlFile As String = ""
    Private mySettingsXsdFile As String = ""

    Public Class SettingException
        Inherits Exception
        Public Sub New(ByVal message As String, ByVal InnerException As Exception)
            MyBase.New("""" & message & """", InnerException)
        End Sub
    End Class

    Public Class SettingNotFoundException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New("""" & message & """")
        End Sub
    End Class

    ''' <summary>
    ''' The schema path swaps the extension, so "conf/app.xml" gives "conf/app.xsd". A new file
    ''' starts with one row whose Created column holds the current time.
    ''' </summary>
    Public Sub New(ByVal SettingsXmlFile As String)
        mySettingsXmlFile = SettingsXmlFile
        mySettingsXsdFile = Path.ChangeExtension(SettingsXmlFile, "xsd")

        ' A bare file name lies in the current folder, which exists.
        If Path.GetDirectoryName(mySettingsXmlFile) <> "" AndAlso Not Directory.Exists(Path.GetDirectoryName(mySettingsXmlFile)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(mySettingsXmlFile))
        End If


        If Not File.Exists(mySettingsXmlFile) Then
            mySettingsTable = New DataTable("Settings")

            mySettingsTable.Columns.Add(New DataColumn("Created", GetType(DateTime)))

            Dim mySettingsRow As DataRow = mySettingsTable.NewRow
            mySettingsRow.Item("Created") = DateTime.Now
            mySettingsTable.Rows.Add(mySettingsRow)

            mySettingsTable.WriteXml(mySettingsXmlFile)
            mySettingsTable.WriteXmlSchema(mySettingsXsdFile)

        Else
            mySettingsTable = New DataTable()
            ' The schema is read before the data so the columns and their types exist when ReadXml
            ' runs. An XML file with no XSD beside it makes the constructor throw.
            mySettingsTable.ReadXmlSchema(mySettingsXsdFile)
            mySettingsTable.ReadXml(mySettingsXmlFile)
        End If
    End Sub

    ''' <summary>
    ''' A DBNull, a missing column or any conversion failure all return String.Empty, so an unset
    ''' setting looks the same as a failed one.
    ''' </summary>
    Default Property Value(ByVal Name As String) As Object
        Get
            Try
                If mySettingsTable.Rows(0).Item(Name) Is DBNull.Value Then
                    Return String.Empty
                End If
                Return CheckType(CStr(mySettingsTable.Rows(0).Item(Name)))
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
        Set(ByVal value As Object)
            Try
                ' An empty value removes the whole column from the table and from the schema. A
                ' Nothing value fails in ToString and comes out as SettingException.
                If value.ToString.Length = 0 Then
                    Try
                        mySettingsTable.Columns.Remove(Name)
                        mySettingsTable.WriteXmlSchema(mySettingsXsdFile)
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        mySettingsTable.Rows(0).Item(Name) = value
                    Catch ex As Exception
                        ' An unknown name throws on the first assignment. A String column is then
                        ' added and the assignment retried, so a Size is stored as text like
                        ' "{Width=10, Height=20}".
                        mySettingsTable.Columns.Add(New DataColumn(Name, GetType(String)))
                        mySettingsTable.WriteXmlSchema(mySettingsXsdFile)
                        mySettingsTable.Rows(0).Item(Name) = value
                    End Try
                End If

                mySettingsTable.WriteXml(mySettingsXmlFile)

            Catch ex As Exception
                Throw New XmlSettings.SettingException(Name, ex)
            End Try
        End Set
    End Property

    Private Function CheckType(ByVal value As String) As Object
        Try
            ' The check ignores case, but Replace does not. "{Width=10, Height=20}" loses its
            ' spaces and labels, giving "10,20" and Size(10,20).
            If value.ToLower.IndexOf("{width=") > -1 Then
                value = value.Replace(" ", "").Replace("{Width=", "").Replace("Height=", "").Replace("}", "")
                Return New Size(CInt(value.Split(CChar(","))(0)), CInt(value.Split(CChar(","))(1)))
            End If

            ' "{X=3, Y=4}" is reduced the same way to "3,4", giving Point(3,4).
            If value.ToLower.IndexOf("{x=") > -1 Then
                value = value.Replace(" ", "").Replace("{X=", "").Replace("Y=", "").Replace("}", "")
                Return New Point(CInt(value.Split(CChar(","))(0)), CInt(value.Split(CChar(","))(1)))
            End If

            ' A number such as 1.5 could also be read as a date, and stays a number.
            If IsDate(value) AndAlso Not IsNumeric(value) Then Return CDate(value)

            If IsNumeric(value) Then
                ' The culture's decimal separator gives a Single. A failed CSng or CInt falls
                ' back to Double.
                If value.IndexOf(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) > -1 Then
                    Try
                        Return CSng(value)
                    Catch ex As Exception
                        Return CDbl(value)
                    End Try
                Else
                    ' "42" gives an Integer, while "3000000000" overflows CInt and is returned as
                    ' a Double.
                    Try
                        Return CInt(value)
                    Catch ex As Exception
                        Return CDbl(value)
                    End Try
                End If
            End If

            ' Only the whole word true or false, in any case, is a Boolean.
            If value.ToLower = "false" Or value.ToLower = "true" Then Return CBool(value)

            Return value.ToString

        Catch ex As Exception
            ' The Value getter catches this and returns String.Empty.
            Throw New XmlSettings.SettingException(ex.Message, ex)
        End Try
    End Function
End Class
#End Region
