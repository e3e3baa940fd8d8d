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
        Dim m = RegularExpressions.Regex.Match(If(declared, "").ToLowerInvariant(), "^\s*(\w+)\s*(?:\(\s*(\d+|max|-1)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim args As String = m.Groups(2).Value
        Dim size As Integer = If(args = "max", -1, If(args = "", 0, CInt(args)))
        Select Case m.Groups(1).Value
            Case "int", "integer" : Kind = "int"
            Case "bigint", "smallint", "tinyint", "bit", "money", "datetime", "ntext", "text", "real"
                Kind = m.Groups(1).Value
            Case "smallmoney" : Kind = "money"
            Case "smalldatetime", "date", "datetime2" : Kind = "datetime"
            Case "float", "double" : Kind = "float"
            Case "decimal", "numeric"
                Kind = "decimal"
                Precision = If(size > 0, size, 18)
                Scale = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
            Case "nvarchar", "varchar", "nchar", "char", "varbinary", "binary"
                Kind = If(m.Groups(1).Value.EndsWith("binary"), "varbinary", m.Groups(1).Value)
                Me.Size = If(size = 0, 1, size)
            Case "image" : Kind = "varbinary" : Me.Size = -1
            Case Else : Return False
        End Select
        Return True
    End Function

    ''' <summary>The type of an expression column, from the kind of its first value.</summary>
    Public Sub SetValueType(value As Object)
        If TypeOf value Is Long Then
            Kind = "bigint"
        ElseIf TypeOf value Is Double Then
            Kind = "float"
        ElseIf TypeOf value Is Byte() Then
            Kind = "varbinary" : Size = -1
        Else
            Kind = "nvarchar" : Size = -1
        End If
    End Sub

    Private ReadOnly Property IsText As Boolean
        Get
            Return Kind = "nvarchar" OrElse Kind = "nchar" OrElse Kind = "varchar" OrElse Kind = "char"
        End Get
    End Property

    Public Sub WriteMetadata(w As TokenWriter)
        w.Write(0)
        w.Write(CUShort(If(Nullable, 1, 0) Or If(IsIdentity, &H10, 8)))
        ' A column that allows no NULL has its fixed-length type, as SQL Server sends it.
        Dim fixedType As Integer = Select1(Kind, "int", &H38, "bigint", &H7F, "smallint", &H34, "tinyint", &H30, "bit", &H32, "money", &H3C, "float", &H3E, "real", &H3B, "datetime", &H3D)
        If Not Nullable AndAlso fixedType <> 0 Then
            w.Write(CByte(fixedType))
            w.WriteBVarChar(Name)
            Return
        End If
        Select Case Kind
            Case "int", "bigint", "smallint", "tinyint"
                w.Write(CByte(&H26)) : w.Write(CByte(ByteSize()))
            Case "bit" : w.Write(CByte(&H68)) : w.Write(CByte(1))
            Case "money" : w.Write(CByte(&H6E)) : w.Write(CByte(8))
            Case "float" : w.Write(CByte(&H6D)) : w.Write(CByte(8))
            Case "real" : w.Write(CByte(&H6D)) : w.Write(CByte(4))
            Case "datetime" : w.Write(CByte(&H6F)) : w.Write(CByte(8))
            Case "decimal" : w.Write(CByte(&H6A)) : w.Write(CByte(17)) : w.Write(CByte(Precision)) : w.Write(CByte(Scale))
            Case "ntext", "text"
                w.Write(CByte(If(Kind = "ntext", &H63, &H23)))
                w.Write(&H7FFFFFFF)
                w.Write(Server.Collation)
                w.Write(CByte(1))
                w.WriteUsVarChar(If(BaseTable, ""))
            Case "varbinary"
                w.Write(CByte(&HA5)) : w.Write(CUShort(If(Size < 0, &HFFFF, Size)))
            Case Else
                w.Write(CByte(Select1(Kind, "nvarchar", &HE7, "nchar", &HEF, "varchar", &HA7, "char", &HAF)))
                w.Write(CUShort(If(Size < 0, &HFFFF, If(Kind.StartsWith("n"), Size * 2, Size))))
                w.Write(Server.Collation)
        End Select
        w.WriteBVarChar(Name)
    End Sub

    Private Shared Function Select1(kind As String, ParamArray pairs As Object()) As Integer
        For i As Integer = 0 To pairs.Length - 1 Step 2
            If CStr(pairs(i)) = kind Then Return CInt(pairs(i + 1))
        Next
        Return 0
    End Function

    Private Function ByteSize() As Integer
        Return Select1(Kind, "int", 4, "bigint", 8, "smallint", 2, "tinyint", 1)
    End Function

    ''' <summary>Writes a value that SQLite gave back, in this column's type.</summary>
    Public Sub WriteValue(w As TokenWriter, value As Object)
        Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case Kind
            Case "int", "bigint", "smallint", "tinyint", "bit", "money", "float", "real", "datetime", "decimal"
                If isNull Then w.Write(CByte(0)) : Return
                Dim data As Byte() = FixedBytes(value)
                If Nullable OrElse Kind = "decimal" Then w.Write(CByte(data.Length))
                w.Write(data)
            Case "ntext", "text"
                If isNull Then w.Write(CByte(0)) : Return
                Dim data As Byte() = TextBytes(value)
                w.Write(CByte(16)) : w.Write(New Byte(15) {}) : w.Write(New Byte(7) {})
                w.Write(data.Length)
                w.Write(data)
            Case Else
                Dim data As Byte() = If(isNull, Nothing, If(Kind = "varbinary", If(TryCast(value, Byte()), Encoding.UTF8.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))), TextBytes(value)))
                If Size >= 0 Then
                    w.Write(CUShort(If(isNull, &HFFFF, data.Length)))
                    If Not isNull Then w.Write(data)
                ElseIf isNull Then
                    w.Write(ULong.MaxValue)
                Else
                    w.Write(CULng(data.Length))
                    If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                    w.Write(0)
                End If
        End Select
    End Sub

    Private Function TextBytes(value As Object) As Byte()
        Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
        If Kind.StartsWith("n") Then Return Encoding.Unicode.GetBytes(text)
        Return Encoding.Latin1.GetBytes(text)
    End Function

    Private Function FixedBytes(value As Object) As Byte()
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Select Case Kind
            Case "int" : Return BitConverter.GetBytes(Convert.ToInt32(value, inv))
            Case "bigint" : Return BitConverter.GetBytes(Convert.ToInt64(value, inv))
            Case "smallint" : Return BitConverter.GetBytes(Convert.ToInt16(value, inv))
            Case "tinyint" : Return {Convert.ToByte(value, inv)}
            Case "bit" : Return {CByte(If(Convert.ToBoolean(If(TypeOf value Is String, CStr(value) = "1" OrElse CStr(value).ToLowerInvariant() = "true", value), inv), 1, 0))}
            Case "float" : Return BitConverter.GetBytes(Convert.ToDouble(value, inv))
            Case "real" : Return BitConverter.GetBytes(Convert.ToSingle(value, inv))
            Case "money"
                Dim units As Long = CLng(Math.Round(Convert.ToDecimal(value, inv) * 10000D))
                Return BitConverter.GetBytes(CInt(units >> 32)).Concat(BitConverter.GetBytes(CUInt(units And &HFFFFFFFFL))).ToArray()
            Case "datetime"
                Dim d As DateTime = If(TypeOf value Is String, DateTime.Parse(CStr(value), inv), Convert.ToDateTime(value, inv))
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
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN, BITN, FLTN, MONEYN, DATETIMN, GUID
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(length)
                Select Case type
                    Case &H26
                        If length = 1 Then Return CLng(data(0))
                        If length = 2 Then Return CLng(BitConverter.ToInt16(data, 0))
                        If length = 4 Then Return CLng(BitConverter.ToInt32(data, 0))
                        Return BitConverter.ToInt64(data, 0)
                    Case &H68 : Return data(0) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                    Case &H6E
                        If length = 4 Then Return BitConverter.ToInt32(data, 0) / 10000D
                        Return ((CLng(BitConverter.ToInt32(data, 0)) << 32) Or BitConverter.ToUInt32(data, 4)) / 10000D
                    Case &H6F
                        If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
                    Case Else : Return New Guid(data).ToString()
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale As Integer = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude As New BigInteger(r.ReadBytes(length - 1).Concat({CByte(0)}).ToArray())
                Dim value As Decimal = CDec(magnitude) / CDec(Math.Pow(10, scale))
                Return If(positive, value, -value)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim maxLength As Integer = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim length As Integer = r.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If data Is Nothing Then Return DBNull.Value
                If type = &HA5 OrElse type = &HAD Then Return data
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
            Case &H63, &H23, &H22 ' NTEXT, TEXT, IMAGE
                r.ReadInt32()
                If type <> &H22 Then r.ReadBytes(5)
                Dim length As Integer = r.ReadInt32()
                If length = -1 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(length)
                If type = &H22 Then Return data
                Return If(type = &H63, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
            Case Else
                Throw New InvalidDataException("Parameter type 0x" & type.ToString("X2") & " is not supported.")
        End Select
    End Function

    Private Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(chunk))
        Loop
    End Function

    ''' <summary>A parameter's value as SQLite stores it: dates as text, decimals as numbers.</summary>
    Public Function ToSqlite(value As Object) As Object
        If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf value Is Decimal Then Return CDbl(value)
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        Return value
    End Function

End Module
