' Encoding and decoding of TDS tokens and values (little-endian unless noted).

''' <summary>The TDS types the stand-in uses for result columns and output values.</summary>
Public Enum ColumnKind
    Bool
    Int
    BigInt
    Float
    DateTime
    NVarChar
    NVarCharMax
    VarBinary
    VarBinaryMax
    Guid
End Enum

''' <summary>Builds a response message (token stream) in memory.</summary>
Public Class TdsWriter
    ' Latin1_General_CI_AS: LCID 0x0409, flags 0xD0, sort id 0x34.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly buffer As New MemoryStream()

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(buffer.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return buffer.ToArray()
    End Function

    Public Sub Byte1(value As Integer)
        buffer.WriteByte(CByte(value And &HFF))
    End Sub

    Public Sub Bytes(data As Byte())
        buffer.Write(data, 0, data.Length)
    End Sub

    Public Sub UShort2(value As Integer)
        Bytes(BitConverter.GetBytes(CUShort(value And &HFFFF)))
    End Sub

    Public Sub Int4(value As Integer)
        Bytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub Long8(value As Long)
        Bytes(BitConverter.GetBytes(value))
    End Sub

    ''' <summary>B_VARCHAR: a character count in one byte, then UCS-2.</summary>
    Public Sub BVarChar(text As String)
        text = If(text, "")
        If text.Length > 255 Then text = text.Substring(0, 255)
        Byte1(text.Length)
        Bytes(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>US_VARCHAR: a character count in two bytes, then UCS-2.</summary>
    Public Sub USVarChar(text As String)
        text = If(text, "")
        UShort2(text.Length)
        Bytes(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>A token with a USHORT length in front of its body.</summary>
    Public Sub Token(tokenType As Integer, body As TdsWriter)
        Byte1(tokenType)
        UShort2(body.Length)
        Bytes(body.ToArray())
    End Sub

    Public Sub EnvChange(changeType As Integer, newValue As String, oldValue As String)
        Dim body As New TdsWriter()
        body.Byte1(changeType)
        body.BVarChar(newValue)
        body.BVarChar(oldValue)
        Token(&HE3, body)
    End Sub

    Public Sub EnvChangeBytes(changeType As Integer, newValue As Byte(), oldValue As Byte())
        Dim body As New TdsWriter()
        body.Byte1(changeType)
        body.Byte1(newValue.Length)
        body.Bytes(newValue)
        body.Byte1(oldValue.Length)
        body.Bytes(oldValue)
        Token(&HE3, body)
    End Sub

    Public Sub LoginAck(progName As String, major As Integer, minor As Integer, build As Integer)
        Dim body As New TdsWriter()
        body.Byte1(1)                                  ' interface SQL_TSQL
        body.Bytes(New Byte() {&H74, 0, 0, 4})          ' TDS 7.4, high byte first
        body.BVarChar(progName)
        body.Byte1(major)
        body.Byte1(minor)
        body.Byte1(build >> 8)
        body.Byte1(build)
        Token(&HAD, body)
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
    Public Sub Done(tokenType As Integer, status As Integer, curCmd As Integer, rowCount As Long)
        Byte1(tokenType)
        UShort2(status)
        UShort2(curCmd)
        Long8(rowCount)
    End Sub

    Public Sub ErrorToken(number As Integer, state As Integer, severity As Integer, message As String, procName As String)
        Dim body As New TdsWriter()
        body.Int4(number)
        body.Byte1(state)
        body.Byte1(severity)
        body.USVarChar(message)
        ' The server name is fixed and the line number below is always 1, where SQL Server reports
        ' its own name and the batch line of the error.
        body.BVarChar("SqlServerStandIn")
        body.BVarChar(procName)
        body.Int4(1)
        Token(&HAA, body)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        Byte1(&H79)
        Int4(value)
    End Sub

    Public Sub ReturnValue(ordinal As Integer, name As String, kind As ColumnKind, outValue As Object)
        Byte1(&HAC)
        UShort2(ordinal)
        BVarChar(name)
        Byte1(1)        ' output parameter
        Int4(0)         ' user type
        UShort2(1)      ' flags: nullable
        TypeInfo(kind)
        Value(kind, outValue)
    End Sub

    Public Sub ColMetadata(names As String(), kinds As ColumnKind())
        Byte1(&H81)
        UShort2(names.Length)
        For i = 0 To names.Length - 1
            Int4(0)                 ' user type
            ' Every column is declared nullable here, while SQL Server clears the nullable flag
            ' for NOT NULL columns.
            UShort2(&H9)            ' flags: nullable, updateable unknown
            TypeInfo(kinds(i))
            BVarChar(names(i))
        Next
    End Sub

    Public Sub Row(kinds As ColumnKind(), values As Object())
        Byte1(&HD1)
        For i = 0 To kinds.Length - 1
            Value(kinds(i), values(i))
        Next
    End Sub

    Public Sub TypeInfo(kind As ColumnKind)
        Select Case kind
            Case ColumnKind.Bool : Byte1(&H68) : Byte1(1)
            Case ColumnKind.Int : Byte1(&H26) : Byte1(4)
            Case ColumnKind.BigInt : Byte1(&H26) : Byte1(8)
            Case ColumnKind.Float : Byte1(&H6D) : Byte1(8)
            Case ColumnKind.DateTime : Byte1(&H6F) : Byte1(8)
            Case ColumnKind.Guid : Byte1(&H24) : Byte1(16)
            ' Every string column gets the fixed 8000-byte length and the Latin1_General_CI_AS
            ' collation, where SQL Server sends the column's declared length and its own
            ' collation.
            Case ColumnKind.NVarChar : Byte1(&HE7) : UShort2(8000) : Bytes(Collation)
            Case ColumnKind.NVarCharMax : Byte1(&HE7) : UShort2(&HFFFF) : Bytes(Collation)
            Case ColumnKind.VarBinary : Byte1(&HA5) : UShort2(8000)
            Case ColumnKind.VarBinaryMax : Byte1(&HA5) : UShort2(&HFFFF)
        End Select
    End Sub

    Public Sub Value(kind As ColumnKind, value As Object)
        Dim isNull = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case kind
            Case ColumnKind.NVarChar, ColumnKind.VarBinary
                If isNull Then UShort2(&HFFFF) : Return
                Dim data = ValueBytes(kind, value)
                UShort2(data.Length)
                Bytes(data)
            Case ColumnKind.NVarCharMax, ColumnKind.VarBinaryMax
                If isNull Then Long8(-1) : Return
                Dim data = ValueBytes(kind, value)
                Long8(data.Length)
                If data.Length > 0 Then Int4(data.Length) : Bytes(data)
                Int4(0)         ' PLP terminator
            Case Else
                If isNull Then Byte1(0) : Return
                Dim data = ValueBytes(kind, value)
                Byte1(data.Length)
                Bytes(data)
        End Select
    End Sub

    Private Shared Function ValueBytes(kind As ColumnKind, value As Object) As Byte()
        Select Case kind
            Case ColumnKind.Bool
                Return New Byte() {If(Convert.ToBoolean(value), CByte(1), CByte(0))}
            Case ColumnKind.Int
                Return BitConverter.GetBytes(Convert.ToInt32(value))
            Case ColumnKind.BigInt
                Return BitConverter.GetBytes(Convert.ToInt64(value))
            Case ColumnKind.Float
                Return BitConverter.GetBytes(Convert.ToDouble(value))
            Case ColumnKind.DateTime
                Dim d = Convert.ToDateTime(value)
                Dim days = CInt((d.Date - New Date(1900, 1, 1)).TotalDays)
                Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))   ' 1/300 s
                If ticks >= 25920000 Then days += 1 : ticks = 0
                Dim result(7) As Byte
                Array.Copy(BitConverter.GetBytes(days), 0, result, 0, 4)
                Array.Copy(BitConverter.GetBytes(CUInt(ticks)), 0, result, 4, 4)
                Return result
            Case ColumnKind.Guid
                Return If(TypeOf value Is Guid, DirectCast(value, Guid), Guid.Parse(value.ToString())).ToByteArray()
            Case ColumnKind.VarBinary, ColumnKind.VarBinaryMax
                Return If(TryCast(value, Byte()), Encoding.UTF8.GetBytes(value.ToString()))
            Case Else
                Return Encoding.Unicode.GetBytes(AsText(value))
        End Select
    End Function

    Public Shared Function AsText(value As Object) As String
        If TypeOf value Is Date Then Return DirectCast(value, Date).ToString("yyyy-MM-dd HH:mm:ss.fff")
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Picks the TDS type for a MariaDB result column from its type and all its values.</summary>
    Public Shared Function KindFor(fieldType As Type, dataTypeName As String, values As IEnumerable(Of Object)) As ColumnKind
        ' Types are chosen from the values of each result, so one query can report int on one run
        ' and bigint on another, whereas SQL Server's types follow the schema alone.
        Dim present = values.Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
        If String.Equals(dataTypeName, "BIT", StringComparison.OrdinalIgnoreCase) OrElse fieldType Is GetType(Boolean) Then Return ColumnKind.Bool
        Select Case Type.GetTypeCode(fieldType)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                Return ColumnKind.Int
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                ' MariaDB gives BIGINT for COUNT(*) and the like, where SQL Server gives int.
                Dim fits = present.All(Function(v) Convert.ToDecimal(v) >= Integer.MinValue AndAlso Convert.ToDecimal(v) <= Integer.MaxValue)
                Return If(fits, ColumnKind.Int, ColumnKind.BigInt)
            Case TypeCode.Decimal
                ' SUM/AVG of integers are DECIMAL in MariaDB and int in SQL Server.
                Dim integral = present.Count > 0 AndAlso present.All(Function(v) Convert.ToDecimal(v) = Decimal.Truncate(Convert.ToDecimal(v)) AndAlso Math.Abs(Convert.ToDecimal(v)) <= Integer.MaxValue)
                Return If(integral, ColumnKind.Int, ColumnKind.Float)
            Case TypeCode.Single, TypeCode.Double
                Return ColumnKind.Float
            Case TypeCode.DateTime
                Return ColumnKind.DateTime
        End Select
        If fieldType Is GetType(Guid) Then Return ColumnKind.Guid
        If fieldType Is GetType(Byte()) Then
            Return If(present.Any(Function(v) DirectCast(v, Byte()).Length > 8000), ColumnKind.VarBinaryMax, ColumnKind.VarBinary)
        End If
        Return If(present.Any(Function(v) AsText(v).Length > 4000), ColumnKind.NVarCharMax, ColumnKind.NVarChar)
    End Function
End Class

''' <summary>TYPE_INFO of a parameter in an RPC request.</summary>
Public Class TdsTypeInfo
    Public TypeCode As Integer
    Public Length As Integer
    Public Scale As Integer
    Public IsPlp As Boolean
End Class

''' <summary>Reads a request message.</summary>
Public Class TdsReader
    Private ReadOnly data As Byte()
    Public Position As Integer

    Public Sub New(message As Byte())
        data = message
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= data.Length
        End Get
    End Property

    Public Function Byte1() As Integer
        Position += 1
        Return data(Position - 1)
    End Function

    Public Function Bytes(count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    Public Function UShort2() As Integer
        Position += 2
        Return BitConverter.ToUInt16(data, Position - 2)
    End Function

    Public Function Int4() As Integer
        Position += 4
        Return BitConverter.ToInt32(data, Position - 4)
    End Function

    Public Function Long8() As Long
        Position += 8
        Return BitConverter.ToInt64(data, Position - 8)
    End Function

    Public Function Ucs2(chars As Integer) As String
        Position += chars * 2
        Return Encoding.Unicode.GetString(data, Position - chars * 2, chars * 2)
    End Function

    Public Function BVarChar() As String
        Return Ucs2(Byte1())
    End Function

    ''' <summary>Skips the ALL_HEADERS block at the start of a SQL batch, RPC or TM request.</summary>
    Public Sub SkipAllHeaders()
        Dim total = BitConverter.ToInt32(data, Position)
        If total >= 4 AndAlso total <= data.Length Then Position += total
    End Sub

    Public Function TypeInfo() As TdsTypeInfo
        Dim ti As New TdsTypeInfo With {.TypeCode = Byte1()}
        Select Case ti.TypeCode
            Case &H1F : ti.Length = 0
            Case &H30, &H32 : ti.Length = 1
            Case &H34 : ti.Length = 2
            Case &H38, &H3A, &H3B, &H7A : ti.Length = 4
            Case &H3C, &H3D, &H3E, &H7F : ti.Length = 8
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H25, &H2D
                ti.Length = Byte1()
            Case &H27, &H2F
                ti.Length = Byte1() : Bytes(5)
            Case &H37, &H3F, &H6A, &H6C
                ti.Length = Byte1() : Byte1() : ti.Scale = Byte1()
            Case &H28 : ti.Length = 3
            Case &H29, &H2A, &H2B : ti.Scale = Byte1()
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                ti.Length = UShort2()
                ti.IsPlp = ti.Length = &HFFFF
                ' The collation bytes of a varchar parameter are skipped, and Decode always reads
                ' such text as code page 1252 (or ISO-8859-1); SQL Server uses the code page of
                ' the collation sent.
                If ti.TypeCode = &HA7 OrElse ti.TypeCode = &HAF OrElse ti.TypeCode = &HE7 OrElse ti.TypeCode = &HEF Then Bytes(5)
            Case &H22, &H23, &H63
                ti.Length = Int4()
                If ti.TypeCode <> &H22 Then Bytes(5)
            Case &HF1
                ti.IsPlp = True
                If Byte1() <> 0 Then BVarChar() : BVarChar() : Ucs2(UShort2())
            Case Else
                Throw New NotSupportedException("TDS type 0x" & ti.TypeCode.ToString("X2") & " is not supported by the stand-in")
        End Select
        Return ti
    End Function

    ''' <summary>Reads one parameter value and returns it as a .NET value (DBNull for NULL).</summary>
    Public Function Value(ti As TdsTypeInfo) As Object
        Dim raw As Byte()
        Select Case ti.TypeCode
            Case &H1F
                Return DBNull.Value
            Case &H30, &H32, &H34, &H38, &H3A, &H3B, &H3C, &H3D, &H3E, &H7A, &H7F
                raw = Bytes(ti.Length)
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF, &HF1
                If ti.IsPlp Then
                    Dim total = Long8()
                    If total = -1 Then Return DBNull.Value
                    Dim parts As New MemoryStream()
                    Do
                        Dim chunk = Int4()
                        If chunk = 0 Then Exit Do
                        parts.Write(Bytes(chunk), 0, chunk)
                    Loop
                    raw = parts.ToArray()
                Else
                    Dim size = UShort2()
                    If size = &HFFFF Then Return DBNull.Value
                    raw = Bytes(size)
                End If
            Case &H22, &H23, &H63
                Dim size = Int4()
                If size = -1 Then Return DBNull.Value
                raw = Bytes(size)
            Case Else
                Dim size = Byte1()
                If size = 0 Then Return DBNull.Value
                raw = Bytes(size)
        End Select
        Return Decode(ti, raw)
    End Function

    Private Shared Function Decode(ti As TdsTypeInfo, raw As Byte()) As Object
        Select Case ti.TypeCode
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case raw.Length
                    Case 1 : Return CInt(raw(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(raw, 0))
                    Case 4 : Return BitConverter.ToInt32(raw, 0)
                    Case Else : Return BitConverter.ToInt64(raw, 0)
                End Select
            Case &H32, &H68
                Return raw(0) <> 0
            Case &H3B, &H3E, &H6D
                If raw.Length = 4 Then Return CDbl(BitConverter.ToSingle(raw, 0))
                Return BitConverter.ToDouble(raw, 0)
            Case &H3C, &H7A, &H6E
                If raw.Length = 4 Then Return BitConverter.ToInt32(raw, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(raw, 0)) << 32) Or BitConverter.ToUInt32(raw, 4)) / 10000D
            Case &H3A, &H3D, &H6F
                If raw.Length = 4 Then
                    Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(raw, 0)).AddMinutes(BitConverter.ToUInt16(raw, 2))
                End If
                Dim ms = Math.Round(BitConverter.ToUInt32(raw, 4) * 10.0 / 3.0)
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(raw, 0)).AddMilliseconds(ms)
            Case &H37, &H3F, &H6A, &H6C
                Dim magnitude(11) As Byte
                ' Only 12 magnitude bytes are kept, so a decimal or numeric wider than 96 bits,
                ' which SQL Server accepts up to precision 38, loses its high bytes.
                Array.Copy(raw, 1, magnitude, 0, Math.Min(12, raw.Length - 1))
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4),
                                   BitConverter.ToInt32(magnitude, 8), raw(0) = 0, CByte(ti.Scale))
            Case &H24
                Return New Guid(raw)
            Case &H28
                Return DatePart(raw, 0)
            Case &H29, &H2A, &H2B
                Dim timeLength = If(ti.Scale <= 2, 3, If(ti.Scale <= 4, 4, 5))
                Dim timeOfDay = TimePart(raw, timeLength, ti.Scale)
                If ti.TypeCode = &H29 Then Return timeOfDay
                ' For datetimeoffset the trailing two-byte offset is ignored and the UTC date and
                ' time come back as a plain Date, whereas SQL Server keeps the offset.
                Return DatePart(raw, timeLength).Add(timeOfDay)
            Case &HE7, &HEF, &H63, &HF1
                Return Encoding.Unicode.GetString(raw)
            Case &HA7, &HAF, &H23, &H27, &H2F
                Return AnsiEncoding.GetString(raw)
            Case Else
                Return raw
        End Select
    End Function

    Private Shared Function DatePart(raw As Byte(), offset As Integer) As Date
        Dim days = raw(offset) Or (CInt(raw(offset + 1)) << 8) Or (CInt(raw(offset + 2)) << 16)
        Return New Date(1, 1, 1).AddDays(days)
    End Function

    Private Shared Function TimePart(raw As Byte(), length As Integer, scale As Integer) As TimeSpan
        Dim units As Long = 0
        For i = length - 1 To 0 Step -1
            units = (units << 8) Or raw(i)
        Next
        For i = scale To 6
            units *= 10
        Next
        Return TimeSpan.FromTicks(units)
    End Function

    Private Shared ReadOnly AnsiEncoding As Encoding = GetAnsiEncoding()

    Private Shared Function GetAnsiEncoding() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch ex As Exception
            Return Encoding.GetEncoding("iso-8859-1")
        End Try
    End Function
End Class
