' Part of the SQL Server stand-in: TDS token writing and reading of typed values.
Imports System.Globalization
Imports System.Numerics

''' <summary>The SQL Server data types the stand-in sends and receives.</summary>
Friend Enum SqlKind
    Int
    BigInt
    Bit
    NVarChar
    [Decimal]
    [Date]
    DateTime
End Enum

Friend Class ColumnInfo
    Public Name As String
    Public Kind As SqlKind
    Public Size As Integer = 4000
    Public Precision As Integer = 38
    Public Scale As Integer = 2
End Class

''' <summary>An error sent to the client as an ERROR token, with SQL Server's number.</summary>
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Byte
    Public Sub New(number As Integer, message As String, Optional severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

''' <summary>Builds a token stream; all numbers little-endian unless said otherwise.</summary>
Friend Class TokenWriter
    Private ReadOnly ms As New MemoryStream()
    ' Latin1_General_CI_AS
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub B(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub Bytes(data As Byte())
        ms.Write(data, 0, data.Length)
    End Sub
    Public Sub BVarChar(s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    ' A token whose body is preceded by its 16-bit length
    Public Sub WithLength(token As Integer, body As Action(Of TokenWriter))
        Dim inner As New TokenWriter()
        body(inner)
        Dim data = inner.ToArray()
        B(token) : U16(data.Length) : Bytes(data)
    End Sub

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, rowCount As Long)
        B(token) : U16(status) : U16(curCmd) : I64(rowCount)
    End Sub

    Public Sub ErrorToken(e As SqlError)
        WithLength(&HAA, Sub(w)
                             w.I32(e.Number) : w.B(1) : w.B(e.Severity)
                             ' The state and line number are always 1 and the procedure name is
                             ' empty, whatever failed, unlike SQL Server, which reports the actual
                             ' ones.
                             w.UsVarChar(e.Message) : w.BVarChar(Environment.MachineName) : w.BVarChar("") : w.I32(1)
                         End Sub)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        WithLength(&HE3, Sub(w)
                             w.B(type) : w.BVarChar(newValue) : w.BVarChar(oldValue)
                         End Sub)
    End Sub

    Public Sub ColMetadata(columns As List(Of ColumnInfo))
        B(&H81) : U16(columns.Count)
        For Each c In columns
            ' Every column is declared nullable with user type 0, whatever the stored column
            ' allows, unlike SQL Server.
            I32(0) : U16(&H9) ' nullable, updatability unknown
            Select Case c.Kind
                Case SqlKind.Int : B(&H26) : B(4)
                Case SqlKind.BigInt : B(&H26) : B(8)
                Case SqlKind.Bit : B(&H68) : B(1)
                ' A column wider than 4000 characters is still declared with at most 8000 bytes,
                ' never as nvarchar(max) with a 0xFFFF length as SQL Server sends it.
                Case SqlKind.NVarChar : B(&HE7) : U16(Math.Min(c.Size * 2, 8000)) : Bytes(Collation)
                Case SqlKind.Decimal : B(&H6A) : B(DecimalLength(c.Precision)) : B(c.Precision) : B(c.Scale)
                Case SqlKind.Date : B(&H28)
                Case SqlKind.DateTime : B(&H6F) : B(8)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    Public Sub Row(columns As List(Of ColumnInfo), values As Object())
        B(&HD1)
        For i = 0 To columns.Count - 1
            Dim v = values(i)
            Dim c = columns(i)
            If v Is Nothing OrElse v Is DBNull.Value Then
                If c.Kind = SqlKind.NVarChar Then U16(&HFFFF) Else B(0)
                Continue For
            End If
            Select Case c.Kind
                Case SqlKind.Int : B(4) : I32(CInt(v))
                Case SqlKind.BigInt : B(8) : I64(CLng(v))
                Case SqlKind.Bit : B(1) : B(If(CBool(v), 1, 0))
                Case SqlKind.NVarChar
                    Dim data = Encoding.Unicode.GetBytes(CStr(v))
                    U16(data.Length) : Bytes(data)
                Case SqlKind.Decimal
                    Dim len = DecimalLength(c.Precision)
                    Dim d = Math.Round(CDec(v), c.Scale)
                    Dim scaled = BigInteger.Abs(New BigInteger(d * CDec(Math.Pow(10, c.Scale))))
                    Dim mag = scaled.ToByteArray()
                    Array.Resize(mag, len - 1)
                    B(len) : B(If(d < 0, 0, 1)) : Bytes(mag)
                Case SqlKind.Date
                    Dim days = CInt((CDate(v).Date - Date.MinValue).TotalDays)
                    B(3) : B(days) : B(days >> 8) : B(days >> 16)
                Case SqlKind.DateTime
                    Dim t = CDate(v)
                    B(8) : I32(CInt((t.Date - New Date(1900, 1, 1)).TotalDays))
                    I32(CInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3)))
            End Select
        Next
    End Sub

    Private Shared Function DecimalLength(precision As Integer) As Integer
        Return If(precision <= 9, 5, If(precision <= 19, 9, If(precision <= 28, 13, 17)))
    End Function
End Class

''' <summary>Reads a message body: RPC parameters and LOGIN7 fields.</summary>
Friend Class TokenReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte(), Optional pos As Integer = 0)
        Me.Data = data
        Me.Pos = pos
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property
    Public Function B() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function Take(count As Integer) As Byte()
        Dim r = Data.Skip(Pos).Take(count).ToArray()
        Pos += count
        Return r
    End Function
    Public Function BVarChar() As String
        Return Encoding.Unicode.GetString(Take(B() * 2))
    End Function

    ''' <summary>Reads TYPE_INFO and the value after it, as a value for SQLite.</summary>
    Public Function TypedValue() As Object
        Dim type = B()
        Select Case type
            Case &H26, &H68 ' INTN, BITN
                B()
                Dim len = B()
                If len = 0 Then Return DBNull.Value
                Dim raw = Take(len)
                Select Case len
                    Case 1 : Return CLng(raw(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(raw, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(raw, 0))
                    Case Else : Return BitConverter.ToInt64(raw, 0)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                B() : B()
                Dim scale = B()
                Dim len = B()
                If len = 0 Then Return DBNull.Value
                Dim sign = B()
                Dim mag = New BigInteger(Take(len - 1).Concat({CByte(0)}).ToArray())
                Dim d = CDec(mag) / CDec(Math.Pow(10, scale))
                ' Decimal and numeric parameters come back as Double, so digits beyond Double's
                ' precision are lost, which SQL Server would keep.
                Return CDbl(If(sign = 0, -d, d))
            Case &H6F ' DATETIMN
                B()
                Dim len = B()
                If len = 0 Then Return DBNull.Value
                Dim days = I32()
                Dim ticks = CUInt(I32() And &HFFFFFFFFL)
                Dim t = New Date(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks / 0.3))
                Return t.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Case &H28 ' DATEN
                If B() = 0 Then Return DBNull.Value
                Dim days = B() Or (B() << 8) Or (B() << 16)
                Return Date.MinValue.AddDays(days).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case &HE7 ' NVARCHAR
                Dim maxLen = U16()
                Take(5)
                Dim raw As Byte()
                If maxLen = &HFFFF Then
                    raw = Plp()
                Else
                    Dim len = U16()
                    raw = If(len = &HFFFF, Nothing, Take(len))
                End If
                If raw Is Nothing Then Return DBNull.Value
                Return Encoding.Unicode.GetString(raw)
            Case Else
                ' Parameter types other than the ones listed above are refused with error 8016,
                ' though SQL Server accepts them.
                Throw New SqlError(8016, $"The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter type 0x{type:X2} is not supported here.")
        End Select
    End Function

    ' Partially length-prefixed data: total length, then chunks until a zero length
    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(Take(8), 0)
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim result As New List(Of Byte)
        Do
            Dim chunk = I32()
            If chunk = 0 Then Exit Do
            result.AddRange(Take(chunk))
        Loop
        Return result.ToArray()
    End Function
End Class
