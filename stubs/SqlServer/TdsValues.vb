' Stand-in for Microsoft SQL Server: the TDS data types, read from the parameters of an RPC call and
' written in COLMETADATA and ROW tokens (MS-TDS 2.2.5.4).
Imports System.Globalization
Imports System.Numerics

''' <summary>A result column with the SQL Server type that its declared type names.</summary>
Public Class ResultColumn
    Public Name, BaseTable, BaseColumn As String
    Public Kind As String = "nvarchar"
    Public Size As Integer = 4000
    Public Precision As Integer = 18, Scale As Integer
    Public Nullable As Boolean = True, IsKey, IsIdentity As Boolean

    ''' <summary>Takes the type from a declared type such as "nvarchar(50)" or "decimal(18,2)".</summary>
    Public Function SetDeclaredType(declared As String) As Boolean
        Dim m = RegularExpressions.Regex.Match(If(declared, "").ToLowerInvariant(), "^\s*(\w+)\s*(?:\(\s*(\d+|-1)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim size As Integer = If(m.Groups(2).Value = "", 0, CInt(m.Groups(2).Value))
        Select Case m.Groups(1).Value
            Case "int", "integer"
                Kind = "int"
            Case "bit", "datetime"
                Kind = m.Groups(1).Value
            Case "decimal"
                Kind = "decimal"
                Precision = If(size > 0, size, 18)
                Scale = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
            Case "nvarchar"
                Kind = "nvarchar"
                Me.Size = size
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>The type of an expression column, from the kind of its first value: a count is a
    ''' bigint, anything else text.</summary>
    Public Sub SetValueType(value As Object)
        If TypeOf value Is Long Then
            Kind = "bigint"
        Else
            Kind = "nvarchar"
            Size = -1
        End If
    End Sub

    Public Sub WriteMetadata(w As TokenWriter)
        w.Write(0)
        w.Write(CUShort(If(Nullable, 1, 0) Or If(IsIdentity, &H10, 8)))
        ' An int column that allows no NULL has the fixed-length type INT4, as SQL Server sends it.
        If Not Nullable AndAlso Kind = "int" Then
            w.Write(CByte(&H38))
            w.WriteBVarChar(Name)
            Return
        End If
        Select Case Kind
            Case "int", "bigint"
                w.Write(CByte(&H26))
                w.Write(CByte(ByteSize()))
            Case "bit"
                w.Write(CByte(&H68))
                w.Write(CByte(1))
            Case "datetime"
                w.Write(CByte(&H6F))
                w.Write(CByte(8))
            Case "decimal"
                w.Write(CByte(&H6A))
                ' The length is always 17 whatever the precision, where SQL Server sends 5, 9, 13
                ' or 17 bytes according to the precision.
                w.Write(CByte(17))
                w.Write(CByte(Precision))
                w.Write(CByte(Scale))
            Case Else
                w.Write(CByte(If(Kind = "nvarchar", &HE7, &HAF)))
                w.Write(CUShort(If(Size < 0, &HFFFF, If(Kind = "nvarchar", Size * 2, Size))))
                w.Write(Server.Collation)
        End Select
        w.WriteBVarChar(Name)
    End Sub

    Private Function ByteSize() As Integer
        Return If(Kind = "int", 4, 8)
    End Function

    ''' <summary>Writes a value that SQLite gave back, in this column's type.</summary>
    Public Sub WriteValue(w As TokenWriter, value As Object)
        Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case Kind
            Case "int", "bigint", "bit", "datetime", "decimal"
                If isNull Then
                    w.Write(CByte(0))
                    Return
                End If
                Dim data As Byte() = FixedBytes(value)
                If Nullable OrElse Kind = "decimal" Then w.Write(CByte(data.Length))
                w.Write(data)
            Case Else
                Dim data As Byte() = If(isNull, Nothing, TextBytes(value))
                If Size >= 0 Then
                    w.Write(CUShort(If(isNull, &HFFFF, data.Length)))
                    If Not isNull Then w.Write(data)
                ElseIf isNull Then
                    w.Write(ULong.MaxValue)
                Else
                    w.Write(CULng(data.Length))
                    If data.Length > 0 Then
                        w.Write(data.Length)
                        w.Write(data)
                    End If
                    w.Write(0)
                End If
        End Select
    End Sub

    ''' <summary>nvarchar in UTF-16, char (the Type of RESTORE FILELISTONLY) in one byte a character.</summary>
    Private Function TextBytes(value As Object) As Byte()
        Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
        If Kind = "nvarchar" Then Return Encoding.Unicode.GetBytes(text)
        Return Encoding.Latin1.GetBytes(text)
    End Function

    Private Function FixedBytes(value As Object) As Byte()
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Select Case Kind
            Case "int"
                Return BitConverter.GetBytes(Convert.ToInt32(value, inv))
            Case "bigint"
                Return BitConverter.GetBytes(Convert.ToInt64(value, inv))
            Case "bit"
                Return {CByte(If(Convert.ToBoolean(value, inv), 1, 0))}
            Case "datetime"
                Dim d As DateTime = Convert.ToDateTime(value, inv)
                Dim days As Integer = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim ticks As UInteger = CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                Return BitConverter.GetBytes(days).Concat(BitConverter.GetBytes(ticks)).ToArray()
            Case Else
                Dim number As Decimal = Math.Round(Convert.ToDecimal(value, inv), Scale)
                Dim scaled As BigInteger = New BigInteger(Math.Abs(number) * CDec(Math.Pow(10, Scale)))
                Dim bytes(15) As Byte
                Dim raw As Byte() = scaled.ToByteArray()
                Array.Copy(raw, bytes, Math.Min(16, raw.Length))
                Return {CByte(If(number < 0, 0, 1))}.Concat(bytes).ToArray()
        End Select
    End Function
End Class

Public Module TdsValues

    ''' <summary>Reads TYPE_INFO and the value of one RPC parameter.</summary>
    Public Function ReadParameter(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6F ' INTN (an int), BITN, DATETIMN
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(length)
                Select Case type
                    Case &H26
                        ' Only four bytes are read whatever the length, so an 8-byte bigint keeps
                        ' just its low half and a 1- or 2-byte tinyint or smallint throws; a
                        ' 4-byte smalldatetime throws below too, while SQL Server takes each of
                        ' these sizes.
                        Return CLng(BitConverter.ToInt32(data, 0))
                    Case &H68
                        Return data(0) <> 0
                    Case Else
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
                End Select
            ' Only NUMERICN is read; a DECIMALN (0x6A) parameter falls to the error below, though
            ' SQL Server accepts both.
            Case &H6C ' NUMERICN
                r.ReadByte()
                r.ReadByte()
                Dim scale As Integer = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude As New BigInteger(r.ReadBytes(length - 1).Concat({CByte(0)}).ToArray())
                Dim value As Decimal = CDec(magnitude) / CDec(Math.Pow(10, scale))
                Return If(positive, value, -value)
            Case &HE7 ' NVARCHAR
                ' The maximum length and collation are skipped; an nvarchar(max) parameter, sent
                ' with maximum length 0xFFFF as PLP chunks, is misread here, unlike SQL Server.
                r.ReadUInt16()
                r.ReadBytes(5)
                Dim length As Integer = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
            Case Else
                ' Any other type, varchar, varbinary, float or uniqueidentifier among them, throws
                ' here, where SQL Server accepts it.
                Throw New InvalidDataException("Parameter type 0x" & type.ToString("X2") & " is not supported.")
        End Select
    End Function

    ''' <summary>A parameter's value as SQLite stores it: dates as text, decimals as numbers.</summary>
    Public Function ToSqlite(value As Object) As Object
        If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf value Is Decimal Then Return CDbl(value)
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        Return value
    End Function

End Module
