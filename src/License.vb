''' <summary>
''' Stores an encrypted license blob and its key through the Tools registry helpers, and turns that
''' blob into a LicenseInfo by decrypting it with ScramblerKey and reading the result as an XML
''' DataSet. Saving parses the bytes first, so the key stored beside the blob is the key taken from
''' it. IsValid compares a parsed license with the stored key and reports each failed check as a
''' specific exception instead of returning False. IsAppPresent and the default App property answer
''' questions about single applications from the app rows of the blob.
''' </summary>
Public Class License

    Private Const ScramblerKey As String = "SCRAMBLER_KEY_PLACEHOLDER"

    ''' <summary>
    ''' Does nothing when licenseByte is Nothing. The LicenseInfo is built before either write, so
    ''' bytes that fail to decrypt or parse raise LicenseException and nothing is written. The name
    ''' and argument pairs used here ("Info" with "License" for the bytes, "LicenseKey" with "" for
    ''' the key) match the pairs the two getters read.
    ''' </summary>
    Public Shared Function SaveLicenseKeyAndByteToRegistry(ByVal licenseByte() As Byte)
        Try
            If Not licenseByte Is Nothing Then
                Dim licenseKey As String = New LicenseInfo(licenseByte).LicenseKey
                Tools.SetRegistryValue("Info", licenseByte, "License")
                Tools.SetRegistryValue("LicenseKey", licenseKey, "")
            End If
        Catch e As Exception
            Throw New LicenseException("An error occured while creating/getting a LicenseKey!", e)
        End Try
    End Function

    Public Shared Function GetLicenseKeyInRegistry() As String
        Try
            Dim licenceKey As String = CStr(Tools.GetRegistryValue("LicenseKey", Nothing, ""))
            Return licenceKey
        Catch e As Exception
            Throw New LicenseException("An error occured while creating/getting a LicenseKey!", e)
        End Try
    End Function

    Public Shared Function GetLicenseByteInRegistry() As Byte()
        Try
            ' The stored value must be a Byte array or Nothing. Any other stored type fails the
            ' cast and surfaces as LicenseException.
            Dim licenceByte() As Byte = CType(Tools.GetRegistryValue("Info", Nothing, "License"), Byte())
            If licenceByte Is Nothing Then Return Nothing
            Return licenceByte
        Catch e As Exception
            Throw New LicenseException("An error occured while creating/getting a LicenseKey!", e)
        End Try
    End Function

    ''' <summary>
    ''' Values come from an integer in the license XML and are cast without a range check, so a
    ''' number outside 1 to 4 still gives a LicenseType that matches none of these members.
    ''' </summary>
    Enum LicenseType
        Normal = 1
        Free = 2
        Retail = 3
        Education = 4
    End Enum

    Class LicenseInfo
        Structure AppInfo
            Public AppKey As String
            Public AppName As String
            Public AppEnabled As Boolean
            Public AppStartDate As Date
            Public AppEndDate As Date
            Public AppPrice As Decimal
        End Structure

        Public LicenseKey As String
        Public Type As LicenseType
        Public StartDate As Date
        Public EndDate As Date
        Public Moved As Integer
        Public ComputerName As String
        Public Email As String
        Public LastFetched As Date
        Public Closed As Boolean
        Public BoundUntil As Date
        Public CountryCode As String
        Public AppDictionary As New Dictionary(Of String, AppInfo)
        Public AppTable As New DataTable("AppTable")
        ''' <summary>
        ''' The bytes are read as UTF-8 text, decrypted and loaded as XML. Table 0, row 0 holds the
        ''' license fields, and an optional second table holds one row per application. LicenseKey,
        ''' Type, StartDate, EndDate, Moved, ComputerName and LastFetchedDateTime must be present
        ''' and convertible, or the constructor throws. Email, Closed, BoundUntil and CountryCode
        ''' fall back to defaults.
        ''' </summary>
        Public Sub New(ByVal key() As Byte)
            Try
                Dim Decrypted As String = Tools.DecryptString128Bit(Text.Encoding.UTF8.GetString(key), ScramblerKey)
                Dim strReader As New System.IO.StringReader(Decrypted)
                Dim ds As New DataSet()
                ds.ReadXml(strReader)
                AppTable.Columns.Add("AppKey", GetType(String))
                AppTable.Columns.Add("AppName", GetType(String))
                AppTable.Columns.Add("AppEnabled", GetType(Boolean))
                AppTable.Columns.Add("AppStartDate", GetType(Date))
                AppTable.Columns.Add("AppEndDate", GetType(Date))
                AppTable.Columns.Add("AppPrice", GetType(Decimal))
                LicenseKey = CStr(ds.Tables(0).Rows(0)("LicenseKey"))
                Type = CType(CInt(ds.Tables(0).Rows(0)("Type")), LicenseType)
                StartDate = CDate(ds.Tables(0).Rows(0)("StartDate"))
                EndDate = CDate(ds.Tables(0).Rows(0)("EndDate"))
                Moved = CInt(ds.Tables(0).Rows(0)("Moved"))
                ComputerName = CStr(ds.Tables(0).Rows(0)("ComputerName"))
                ' A missing Email column is ignored, and Email stays Nothing.
                Try
                    Email = CStr(ds.Tables(0).Rows(0)("Email"))
                Catch ex As Exception
                End Try
                LastFetched = CDate(ds.Tables(0).Rows(0)("LastFetchedDateTime"))
                Try
                    ' A DBNull value means not closed, and a missing column also leaves Closed at
                    ' its default of False.
                    If Not ds.Tables(0).Rows(0)("Closed") Is DBNull.Value Then
                        Closed = CBool(ds.Tables(0).Rows(0)("Closed"))
                    Else
                        Closed = False
                    End If
                Catch ex As Exception
                End Try
                ' When BoundUntil is missing or not convertible, the field becomes Nothing, which
                ' for a Date is Date.MinValue.
                Try
                    BoundUntil = CDate(ds.Tables(0).Rows(0)("BoundUntil"))
                Catch ex As Exception
                    BoundUntil = Nothing
                End Try
                ' CountryCode is upper-cased and falls back to "SE" both when the column is
                ' missing and, through the next check, when it is empty. So "se" becomes "SE", and
                ' "" becomes "SE".
                Try
                    CountryCode = ds.Tables(0).Rows(0)("CountryCode").ToString.ToUpper
                Catch ex As Exception
                    CountryCode = "SE"
                End Try
                If CountryCode.Length = 0 Then CountryCode = "SE"
                If ds.Tables.Count > 1 Then
                    For Each dr As DataRow In ds.Tables(1).Rows
                        ' Rows whose AppKey is DBNull are skipped and appear in neither
                        ' AppDictionary nor AppTable.
                        If Not dr("AppKey") Is DBNull.Value Then
                            Dim AppInfo As AppInfo = Nothing
                            AppInfo.AppKey = CStr(dr("AppKey"))
                            AppInfo.AppName = CStr(dr("AppName"))
                            AppInfo.AppEnabled = CBool(dr("AppEnabled"))
                            AppInfo.AppStartDate = CDate(dr("AppStartDate"))
                            AppInfo.AppEndDate = CDate(dr("AppEndDate"))
                            ' The type of the price column decides the conversion. A String price
                            ' has its dot replaced by a comma before CDec, so "12.50" is parsed as
                            ' "12,50". If the column is neither Decimal nor String, the price
                            ' stays 0 here and DBNull in AppTable.
                            If ds.Tables(1).Columns("AppPrice").DataType Is GetType(Decimal) Then
                                AppInfo.AppPrice = CDec(dr("AppPrice"))
                            ElseIf ds.Tables(1).Columns("AppPrice").DataType Is GetType(String) Then
                                AppInfo.AppPrice = CDec(dr("AppPrice").ToString.Replace(".", ","))
                            End If
                            ' A duplicate AppKey makes Add throw, and the exception is swallowed.
                            ' The dictionary therefore keeps the first row's data, while AppTable
                            ' below still receives every row, duplicates included.
                            Try
                                AppDictionary.Add(dr("AppKey").ToString, AppInfo)
                            Catch ex As Exception
                            End Try

                            Dim row As DataRow = AppTable.NewRow
                            row("AppKey") = dr("AppKey")
                            row("AppName") = dr("AppName")
                            row("AppEnabled") = dr("AppEnabled")
                            row("AppStartDate") = dr("AppStartDate")
                            row("AppEndDate") = dr("AppEndDate")
                            If ds.Tables(1).Columns("AppPrice").DataType Is GetType(Decimal) Then
                                row("AppPrice") = dr("AppPrice")
                            ElseIf ds.Tables(1).Columns("AppPrice").DataType Is GetType(String) Then
                                row("AppPrice") = CDec(dr("AppPrice").ToString.Replace(".", ","))
                            End If

                            AppTable.Rows.Add(row)
                        End If
                    Next
                End If
                ds = Nothing
                strReader = Nothing
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Function IsValid() As Boolean
            ' Each path either returns True or throws. A key that differs from the stored one
            ' raises LicenseKeyNotSameOnComputerException, and Closed is checked before the dates.
            ' Now.Date is today at midnight, so when EndDate has no time of day the license
            ' already fails on the EndDate day itself.
            If LicenseKey = GetLicenseKeyInRegistry() Then
                If Closed Then Throw New LicenseClosedException("Kassa")
                If Now.Date < EndDate Then
                    Return True
                Else
                    Throw New LicenseOutOfDateException("Kassa")
                End If
            Else
                Throw New LicenseKeyNotSameOnComputerException("Kassa")
            End If
        End Function

        Public Function IsAppPresent(ByVal appKey As String) As Boolean
            Try
                ' Retail licenses report every app as present and Free licenses report none,
                ' without looking at AppDictionary. For other types, a missing or Nothing appKey
                ' makes the lookup throw, and the catch turns that into False.
                If Type = LicenseType.Retail Then Return True
                If Type = LicenseType.Free Then Return False
                Dim licInfo As AppInfo = AppDictionary.Item(appKey)
                If licInfo.AppKey = appKey Then
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try
            Return False
        End Function

        Default Public ReadOnly Property App(ByVal AppKey As Object) As AppInfo
            Get
                Try
                    ' Unlike IsAppPresent, this ignores the license type. A key not found in
                    ' AppDictionary is reported as LicenseAppNotExistsException, with the key as
                    ' its message.
                    Return AppDictionary.Item(CStr(AppKey))
                Catch ex As Exception
                    Throw New LicenseAppNotExistsException(CStr(AppKey))
                End Try
            End Get
        End Property
    End Class

    Public Class LicenseException
        Inherits Exception
        Public Sub New(ByVal message As String, ByVal InnerException As Exception)
            MyBase.New(message, InnerException)
        End Sub
    End Class

    Public Class LicenseKeyNotSameOnComputerException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LicenseOutOfDateException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LicenseClosedException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LicenseAppNotExistsException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Class
