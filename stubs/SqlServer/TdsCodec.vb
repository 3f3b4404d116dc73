' Stand-in for SQL Server (the real product can't be had here): TDS byte reading, token writing and type encoding.

' Reads a request message (little-endian TDS fields).
Public Class TdsReader
    Private ReadOnly _data As Byte()
    Public Position As Integer

    Public Sub New(data As Byte())
        _data = data
    End Sub

    Public ReadOnly Property Remaining As Integer
        Get
            Return _data.Length - Position
        End Get
    End Property

    Public Function PeekByte() As Byte
        Return _data(Position)
    End Function

    Public Function ReadByte() As Byte
        Need(1)
        Position += 1
        Return _data(Position - 1)
    End Function

    Public Function ReadBytes(count As Integer) As Byte()
        Need(count)
        Dim result(count - 1) As Byte
        Buffer.BlockCopy(_data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    Public Function ReadUInt16() As Integer
        Need(2)
        Position += 2
        Return BitConverter.ToUInt16(_data, Position - 2)
    End Function

    Public Function ReadInt32() As Integer
        Need(4)
        Position += 4
        Return BitConverter.ToInt32(_data, Position - 4)
    End Function

    Public Function ReadInt64() As Long
        Need(8)
        Position += 8
        Return BitConverter.ToInt64(_data, Position - 8)
    End Function

    Public Function ReadUnicode(chars As Integer) As String
        Need(chars * 2)
        Position += chars * 2
        Return Encoding.Unicode.GetString(_data, Position - chars * 2, chars * 2)
    End Function

    Public Function ReadBVarChar() As String
        Return ReadUnicode(ReadByte())
    End Function

    ' ALL_HEADERS: total length including its own 4 bytes.
    Public Sub SkipAllHeaders()
        If Remaining < 4 Then Return
        Dim total = BitConverter.ToInt32(_data, Position)
        If total >= 4 AndAlso total <= Remaining Then Position += total
    End Sub

    Private Sub Need(count As Integer)
        If count < 0 OrElse Position + count > _data.Length Then Throw New InvalidDataException("Truncated TDS message.")
    End Sub

    ' Partially length-prefixed bytes: total length, then chunks up to a zero terminator.
    Public Function ReadPlp() As Byte()
        Dim total = ReadInt64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim chunk = ReadInt32()
            If chunk = 0 Then Exit Do
            Need(chunk)
            ms.Write(_data, Position, chunk)
            Position += chunk
        Loop
        Return ms.ToArray()
    End Function

    ' TYPE_INFO then value of an RPC parameter; gives the .NET value (DBNull for NULL) and the T-SQL type.
    Public Function ReadTypedValue(ByRef typeName As String) As Object
        Dim t = ReadByte()
        Select Case t
            Case &H1F : typeName = "int" : Return DBNull.Value
            Case &H30 : typeName = "tinyint" : Return ReadByte()
            Case &H32 : typeName = "bit" : Return ReadByte() <> 0
            Case &H34 : typeName = "smallint" : Return CShort(BitConverter.ToInt16(ReadBytes(2), 0))
            Case &H38 : typeName = "int" : Return ReadInt32()
            Case &H7F : typeName = "bigint" : Return ReadInt64()
            Case &H3B : typeName = "real" : Return BitConverter.ToSingle(ReadBytes(4), 0)
            Case &H3E : typeName = "float" : Return BitConverter.ToDouble(ReadBytes(8), 0)
            Case &H3C : typeName = "money" : Return DecodeFixed(&H6E, ReadBytes(8))
            Case &H7A : typeName = "smallmoney" : Return DecodeFixed(&H6E, ReadBytes(4))
            Case &H3D : typeName = "datetime" : Return DecodeFixed(&H6F, ReadBytes(8))
            Case &H3A : typeName = "smalldatetime" : Return DecodeFixed(&H6F, ReadBytes(4))
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                Dim maxLen = ReadByte()
                typeName = FixedTypeName(t, maxLen)
                Dim len = ReadByte()
                If len = 0 Then Return DBNull.Value
                Return DecodeFixed(t, ReadBytes(len))
            Case &H6A, &H6C, &H37, &H3F
                ReadByte()
                Dim precision = ReadByte(), scale = ReadByte()
                typeName = $"decimal({precision},{scale})"
                Dim len = ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim raw = ReadBytes(len)
                Dim magnitude(raw.Length - 1) As Byte
                Buffer.BlockCopy(raw, 1, magnitude, 0, raw.Length - 1)
                Dim n As New Numerics.BigInteger(magnitude)
                If raw(0) = 0 Then n = -n
                ' Values with more digits than .NET Decimal holds (about 28) overflow in this
                ' conversion, though SQL Server's decimal parameters allow a precision of up to
                ' 38.
                Return CDec(n) / CDec(Numerics.BigInteger.Pow(10, scale))
            Case &H28
                typeName = "date"
                Dim len = ReadByte()
                If len = 0 Then Return DBNull.Value
                Return New DateTime(0).AddDays(ReadLittle(ReadBytes(3)))
            Case &H29, &H2A, &H2B
                Dim scale = ReadByte()
                typeName = If(t = &H29, "time", If(t = &H2A, "datetime2", "datetimeoffset")) & $"({scale})"
                Dim len = ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim raw = ReadBytes(len)
                Dim timeLen = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim time = TimeSpan.FromTicks(ReadLittle(raw.Take(timeLen).ToArray()) * CLng(10 ^ (7 - scale)))
                If t = &H29 Then Return time
                Dim value = New DateTime(0).AddDays(ReadLittle(raw.Skip(timeLen).Take(3).ToArray())).Add(time)
                If t = &H2A Then Return value
                Dim offset = TimeSpan.FromMinutes(BitConverter.ToInt16(raw, timeLen + 3))
                Return New DateTimeOffset(value.Add(offset), offset)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim maxLen = ReadUInt16()
                Dim isText = t <> &HA5 AndAlso t <> &HAD
                If isText Then ReadBytes(5)
                Dim unicode = t = &HE7 OrElse t = &HEF
                Dim baseName = BaseTypeName(t)
                Dim raw As Byte()
                If maxLen = &HFFFF Then
                    typeName = baseName & "(max)"
                    raw = ReadPlp()
                Else
                    typeName = $"{baseName}({Math.Max(1, If(unicode, maxLen \ 2, maxLen))})"
                    Dim len = ReadUInt16()
                    raw = If(len = &HFFFF, Nothing, ReadBytes(len))
                End If
                Return DecodeVariable(raw, isText, unicode)
            Case &H23, &H63, &H22
                ReadInt32()
                Dim isText = t <> &H22
                If isText Then ReadBytes(5)
                typeName = If(t = &H23, "text", If(t = &H63, "ntext", "image"))
                Dim len = ReadInt32()
                Return DecodeVariable(If(len = -1, Nothing, ReadBytes(len)), isText, t = &H63)
            Case &H27, &H2F, &H25, &H2D
                Dim maxLen = ReadByte()
                Dim isText = t = &H27 OrElse t = &H2F
                typeName = $"{BaseTypeName(t)}({Math.Max(1, CInt(maxLen))})"
                Dim len = ReadByte()
                Return DecodeVariable(If(len = &HFF, Nothing, ReadBytes(len)), isText, False)
            Case Else
                ' Other type codes, such as xml or sql_variant, are rejected here, while SQL
                ' Server accepts them as RPC parameter types.
                Throw New EngineException($"Parameter type 0x{t:X2} is not supported.")
        End Select
    End Function

    Private Shared Function BaseTypeName(t As Byte) As String
        Select Case t
            Case &HA7, &H27 : Return "varchar"
            Case &HAF, &H2F : Return "char"
            Case &HE7 : Return "nvarchar"
            Case &HEF : Return "nchar"
            Case &HA5, &H25 : Return "varbinary"
            Case Else : Return "binary"
        End Select
    End Function

    Private Shared Function FixedTypeName(t As Byte, len As Integer) As String
        Select Case t
            Case &H26 : Return If(len = 1, "tinyint", If(len = 2, "smallint", If(len = 8, "bigint", "int")))
            Case &H68 : Return "bit"
            Case &H6D : Return If(len = 4, "real", "float")
            Case &H6E : Return If(len = 4, "smallmoney", "money")
            Case &H6F : Return If(len = 4, "smalldatetime", "datetime")
            Case Else : Return "uniqueidentifier"
        End Select
    End Function

    Private Shared Function DecodeFixed(t As Byte, raw As Byte()) As Object
        Select Case t
            Case &H26
                Select Case raw.Length
                    Case 1 : Return raw(0)
                    Case 2 : Return BitConverter.ToInt16(raw, 0)
                    Case 4 : Return BitConverter.ToInt32(raw, 0)
                    Case Else : Return BitConverter.ToInt64(raw, 0)
                End Select
            Case &H68 : Return raw(0) <> 0
            Case &H6D : Return If(raw.Length = 4, CDbl(BitConverter.ToSingle(raw, 0)), BitConverter.ToDouble(raw, 0))
            Case &H6E
                If raw.Length = 4 Then Return BitConverter.ToInt32(raw, 0) / 10000D
                Return (CLng(BitConverter.ToInt32(raw, 0)) << 32 Or BitConverter.ToUInt32(raw, 4)) / 10000D
            Case &H6F
                If raw.Length = 4 Then Return TdsTypes.BaseDate.AddDays(BitConverter.ToUInt16(raw, 0)).AddMinutes(BitConverter.ToUInt16(raw, 2))
                Dim days = BitConverter.ToInt32(raw, 0)
                Dim ticks = BitConverter.ToUInt32(raw, 4)
                Return TdsTypes.BaseDate.AddDays(days).AddMilliseconds(Math.Floor(ticks / 0.3 + 0.5))
            Case Else : Return New Guid(raw)
        End Select
    End Function

    Private Shared Function DecodeVariable(raw As Byte(), isText As Boolean, unicode As Boolean) As Object
        If raw Is Nothing Then Return DBNull.Value
        If Not isText Then Return raw
        If unicode Then Return Encoding.Unicode.GetString(raw)
        Return TdsTypes.Ansi.GetString(raw)
    End Function

    Private Shared Function ReadLittle(raw As Byte()) As Long
        Dim value As Long = 0
        For i = raw.Length - 1 To 0 Step -1
            value = value << 8 Or raw(i)
        Next
        Return value
    End Function
End Class

' Builds a response token stream.
Public Class TdsWriter
    Public ReadOnly Stream As New MemoryStream()

    Public Sub WriteByte(value As Integer)
        Stream.WriteByte(CByte(value And &HFF))
    End Sub

    Public Sub WriteBytes(value As Byte())
        Stream.Write(value, 0, value.Length)
    End Sub

    Public Sub WriteUInt16(value As Integer)
        WriteBytes(BitConverter.GetBytes(CUShort(value And &HFFFF)))
    End Sub

    Public Sub WriteInt32(value As Integer)
        WriteBytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub WriteInt64(value As Long)
        WriteBytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub WriteBVarChar(value As String)
        If value.Length > 255 Then value = value.Substring(0, 255)
        WriteByte(value.Length)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub WriteUsVarChar(value As String)
        If value.Length > 4000 Then value = value.Substring(0, 4000)
        WriteUInt16(value.Length)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    ' DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF).
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        WriteByte(token)
        WriteUInt16(status)
        WriteUInt16(curCmd)
        WriteInt64(count)
    End Sub

    Public Sub ErrorToken(number As Integer, message As String, serverName As String)
        Dim body As New TdsWriter()
        body.WriteInt32(number)
        ' State is fixed at 1, severity at 16, the procedure name is left empty and the line
        ' number is set to 1, whereas SQL Server reports these from the actual error.
        body.WriteByte(1)
        body.WriteByte(16)
        body.WriteUsVarChar(If(message, "Error"))
        body.WriteBVarChar(serverName)
        body.WriteBVarChar("")
        body.WriteInt32(1)
        WriteByte(&HAA)
        WriteUInt16(CInt(body.Stream.Length))
        WriteBytes(body.Stream.ToArray())
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim body As New TdsWriter()
        body.WriteByte(type)
        body.WriteBVarChar(newValue)
        body.WriteBVarChar(oldValue)
        WriteEnv(body)
    End Sub

    Public Sub EnvChangeBinary(type As Integer, newValue As Byte(), oldValue As Byte())
        Dim body As New TdsWriter()
        body.WriteByte(type)
        body.WriteByte(newValue.Length)
        body.WriteBytes(newValue)
        body.WriteByte(oldValue.Length)
        body.WriteBytes(oldValue)
        WriteEnv(body)
    End Sub

    Private Sub WriteEnv(body As TdsWriter)
        WriteByte(&HE3)
        WriteUInt16(CInt(body.Stream.Length))
        WriteBytes(body.Stream.ToArray())
    End Sub

    Public Sub LoginAck(tdsVersion As Byte(), programName As String)
        Dim body As New TdsWriter()
        body.WriteByte(1)
        body.WriteBytes(tdsVersion)
        body.WriteBVarChar(programName)
        body.WriteBytes({12, 0, 7, &HD0})
        WriteByte(&HAD)
        WriteUInt16(CInt(body.Stream.Length))
        WriteBytes(body.Stream.ToArray())
    End Sub

    Public Sub ReturnStatus(value As Integer)
        WriteByte(&H79)
        WriteInt32(value)
    End Sub

    Public Sub ColMetadata(columns As List(Of ResultColumn))
        WriteByte(&H81)
        WriteUInt16(columns.Count)
        For Each c In columns
            WriteInt32(0)
            ' Each column gets user type 0 and flags marking it nullable, whereas SQL Server sets
            ' the flags from the column's real nullability, identity and updatability.
            WriteUInt16(1)
            Select Case c.Kind
                Case ColumnKind.Bit : WriteBytes({&H68, 1})
                Case ColumnKind.TinyInt : WriteBytes({&H26, 1})
                Case ColumnKind.SmallInt : WriteBytes({&H26, 2})
                Case ColumnKind.Int : WriteBytes({&H26, 4})
                Case ColumnKind.BigInt : WriteBytes({&H26, 8})
                Case ColumnKind.Money : WriteBytes({&H6E, 8})
                ' Precision is always sent as 38, whereas SQL Server reports the column's declared
                ' precision.
                Case ColumnKind.Decimal : WriteBytes({&H6A, 17, 38, CByte(Math.Min(Math.Max(c.Scale, 0), 28))})
                Case ColumnKind.Float : WriteBytes({&H6D, 8})
                Case ColumnKind.DateTime : WriteBytes({&H6F, 8})
                Case ColumnKind.NVarChar
                    ' Every text column is described as nvarchar(max), so its values always travel
                    ' as PLP, whereas SQL Server sends the column's declared length.
                    WriteBytes({&HE7, &HFF, &HFF})
                    ' One fixed collation is sent for every text column, whereas SQL Server sends
                    ' each column's own collation.
                    WriteBytes(TdsTypes.Collation)
                ' Every kind not listed above, including binary data, is described as
                ' varbinary(max), whereas SQL Server describes each column by its real type and
                ' length.
                Case Else : WriteBytes({&HA5, &HFF, &HFF})
            End Select
            WriteBVarChar(If(c.Name, ""))
        Next
    End Sub

    Public Sub Row(columns As List(Of ResultColumn), values As Object())
        WriteByte(&HD1)
        For i = 0 To columns.Count - 1
            Dim value = If(values IsNot Nothing AndAlso i < values.Length, values(i), Nothing)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                If columns(i).Kind = ColumnKind.NVarChar OrElse columns(i).Kind = ColumnKind.VarBinary Then
                    WriteInt64(-1)
                Else
                    WriteByte(0)
                End If
                Continue For
            End If
            Dim inv = CultureInfo.InvariantCulture
            Select Case columns(i).Kind
                Case ColumnKind.Bit
                    WriteByte(1)
                    WriteByte(If(ToBoolean(value), 1, 0))
                Case ColumnKind.TinyInt
                    WriteByte(1)
                    WriteByte(Convert.ToByte(value, inv))
                Case ColumnKind.SmallInt
                    WriteByte(2)
                    WriteBytes(BitConverter.GetBytes(Convert.ToInt16(value, inv)))
                Case ColumnKind.Int
                    WriteByte(4)
                    WriteInt32(Convert.ToInt32(value, inv))
                Case ColumnKind.BigInt
                    WriteByte(8)
                    WriteInt64(Convert.ToInt64(value, inv))
                Case ColumnKind.Money
                    Dim money = CLng(Decimal.Round(Convert.ToDecimal(value, inv) * 10000D, 0, MidpointRounding.AwayFromZero))
                    WriteByte(8)
                    WriteInt32(CInt(money >> 32))
                    WriteBytes(BitConverter.GetBytes(CUInt(money And &HFFFFFFFFL)))
                Case ColumnKind.Decimal
                    WriteByte(17)
                    WriteBytes(TdsTypes.EncodeDecimal(Convert.ToDecimal(value, inv), Math.Min(Math.Max(columns(i).Scale, 0), 28)))
                Case ColumnKind.Float
                    WriteByte(8)
                    WriteBytes(BitConverter.GetBytes(Convert.ToDouble(value, inv)))
                Case ColumnKind.DateTime
                    WriteByte(8)
                    WriteBytes(TdsTypes.EncodeDateTime(Convert.ToDateTime(value, inv)))
                Case ColumnKind.NVarChar
                    Dim text = If(TypeOf value Is String, DirectCast(value, String), Convert.ToString(value, inv))
                    WritePlp(Encoding.Unicode.GetBytes(text))
                Case Else
                    WritePlp(If(TypeOf value Is Byte(), DirectCast(value, Byte()), Encoding.UTF8.GetBytes(Convert.ToString(value, inv))))
            End Select
        Next
    End Sub

    Private Shared Function ToBoolean(value As Object) As Boolean
        If TypeOf value Is String Then
            Dim s = DirectCast(value, String).Trim()
            Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase)
        End If
        Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
    End Function

    Private Sub WritePlp(data As Byte())
        WriteInt64(data.Length)
        If data.Length > 0 Then
            WriteInt32(data.Length)
            WriteBytes(data)
        End If
        WriteInt32(0)
    End Sub
End Class

Public Module TdsTypes
    Public ReadOnly BaseDate As New DateTime(1900, 1, 1)
    ' LCID 0x0409, case-insensitive, sort id 52: SQL_Latin1_General_CP1_CI_AS.
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public ReadOnly Ansi As Encoding = GetAnsi()

    Private Function GetAnsi() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(1252)
    End Function

    ' Days since 1900-01-01 and 1/300 s ticks; out-of-range values are clamped to datetime's range.
    Public Function EncodeDateTime(value As DateTime) As Byte()
        Dim min As New DateTime(1753, 1, 1)
        ' Values before 1753 are clamped to the minimum here, and values on the last representable
        ' day are clamped to its final tick, whereas SQL Server raises an out-of-range conversion
        ' error for a datetime outside its range.
        If value < min Then value = min
        Dim days = CInt((value.Date - BaseDate).TotalDays)
        Dim ticks = CLng(Math.Round(value.TimeOfDay.Ticks / TimeSpan.TicksPerMillisecond * 0.3, MidpointRounding.AwayFromZero))
        If ticks >= 300L * 86400 Then
            If value.Date = DateTime.MaxValue.Date Then
                ticks = 300L * 86400 - 1
            Else
                days += 1
                ticks = 0
            End If
        End If
        Dim result(7) As Byte
        BitConverter.GetBytes(days).CopyTo(result, 0)
        BitConverter.GetBytes(CUInt(ticks)).CopyTo(result, 4)
        Return result
    End Function

    ' Sign byte (1 = positive) and a 16-byte little-endian magnitude at the given scale.
    Public Function EncodeDecimal(value As Decimal, scale As Integer) As Byte()
        value = Decimal.Round(value, scale, MidpointRounding.AwayFromZero)
        Dim bits = Decimal.GetBits(value)
        Dim current = (bits(3) >> 16) And &HFF
        Dim magnitude As New Numerics.BigInteger(New Byte() {
            CByte(bits(0) And &HFF), CByte(bits(0) >> 8 And &HFF), CByte(bits(0) >> 16 And &HFF), CByte(bits(0) >> 24 And &HFF),
            CByte(bits(1) And &HFF), CByte(bits(1) >> 8 And &HFF), CByte(bits(1) >> 16 And &HFF), CByte(bits(1) >> 24 And &HFF),
            CByte(bits(2) And &HFF), CByte(bits(2) >> 8 And &HFF), CByte(bits(2) >> 16 And &HFF), CByte(bits(2) >> 24 And &HFF), 0})
        magnitude *= Numerics.BigInteger.Pow(10, scale - current)
        Dim raw = magnitude.ToByteArray()
        If raw.Length > 17 OrElse (raw.Length = 17 AndAlso raw(16) <> 0) Then Throw New EngineException("Arithmetic overflow converting a value to decimal.", 8115)
        Dim result(16) As Byte
        result(0) = If(value < 0, CByte(0), CByte(1))
        Buffer.BlockCopy(raw, 0, result, 1, Math.Min(raw.Length, 16))
        Return result
    End Function
End Module
