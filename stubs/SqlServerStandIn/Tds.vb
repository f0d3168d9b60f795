' SQL Server stand-in for this project: a small replacement for SQL Server, which these machines
' cannot have.
' This file: the TDS byte formats. TdsType is one TYPE_INFO, TdsBuffer writes the tokens of an
' answer (little-endian, strings UTF-16), TdsReader reads the fields of a request, and both
' encode or decode values of the types the two sites use: INTN, BITN, FLTN, DATETIMN, NVARCHAR,
' BIGVARCHR (code page 932), NTEXT/TEXT and PLP (MAX) strings.
Imports System.IO
Imports System.Text

Public Class TdsType
    Public Const IntN As Byte = &H26, BitN As Byte = &H68, FltN As Byte = &H6D, DateTimN As Byte = &H6F
    Public Const NVarChar As Byte = &HE7, NChar As Byte = &HEF, BigVarChr As Byte = &HA7, BigChar As Byte = &HAF
    Public Const NText As Byte = &H63, Text As Byte = &H23

    ''' <summary>Japanese_CI_AS: LCID 0x0411 with ignore case, kana type and width; the client
    ''' derives code page 932 from it for VarChar parameters.</summary>
    Public Shared ReadOnly JapaneseCollation As Byte() = {&H11, &H4, &HD0, &H0, &H0}

    Public Code As Byte
    Public Length As Integer
    ''' <summary>
    ''' Every type made here starts with the Japanese collation, whatever the column, while SQL
    ''' Server sends each column's own collation.
    ''' </summary>
    Public Collation As Byte() = JapaneseCollation

    Public Sub New(code As Byte, length As Integer)
        Me.Code = code
        Me.Length = length
    End Sub

    Public ReadOnly Property IsUnicode As Boolean
        Get
            Return Code = NVarChar OrElse Code = NChar OrElse Code = NText
        End Get
    End Property

    Public ReadOnly Property IsNumeric As Boolean
        Get
            Return Code = IntN OrElse Code = FltN
        End Get
    End Property

    Public Shared ReadOnly Property Sjis As Encoding
        Get
            Return Encoding.GetEncoding(932)
        End Get
    End Property

    Public Function Encoder() As Encoding
        Return If(IsUnicode, Encoding.Unicode, Sjis)
    End Function
End Class

Public Class TdsBuffer
    Public ReadOnly Data As New MemoryStream()
    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)

    Public Sub B(v As Integer)
        Data.WriteByte(CByte(v And &HFF))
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

    Public Sub Bytes(v As Byte())
        Data.Write(v, 0, v.Length)
    End Sub

    Public Sub BVarChar(s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Done(token As Integer, status As Integer, count As Long)
        ' CurCmd is always written as 0, while SQL Server puts the token of the finished statement
        ' there.
        B(token) : U16(status) : U16(0) : I64(count)
    End Sub

    ''' <summary>ENVCHANGE with B_VARBYTE values (collation, transaction descriptors).</summary>
    Public Sub EnvChange(type As Integer, newValue As Byte(), oldValue As Byte())
        B(&HE3) : U16(3 + newValue.Length + oldValue.Length) : B(type)
        B(newValue.Length) : Bytes(newValue) : B(oldValue.Length) : Bytes(oldValue)
    End Sub

    ''' <summary>ENVCHANGE with B_VARCHAR values (database, packet size).</summary>
    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        B(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length)) : B(type)
        BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    Public Sub ErrorToken(number As Integer, severity As Integer, message As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Const server As String = "SqlServerStandIn"
        B(&HAA) : U16(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4)
        I32(number) : B(1) : B(severity)
        U16(message.Length) : Bytes(Encoding.Unicode.GetBytes(message))
        ' State is fixed at 1, the procedure name is empty and the line number is 1. SQL Server
        ' reports the failing statement's own values instead.
        BVarChar(server) : B(0) : I32(1)
    End Sub

    Public Sub TypeInfo(t As TdsType)
        B(t.Code)
        Select Case t.Code
            Case TdsType.IntN, TdsType.BitN, TdsType.FltN, TdsType.DateTimN
                B(t.Length)
            Case Else
                U16(t.Length) : Bytes(t.Collation)
        End Select
    End Sub

    Public Sub Value(t As TdsType, v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case t.Code
            Case TdsType.IntN
                If isNull Then B(0) : Return
                B(t.Length)
                Dim n As Long = Convert.ToInt64(v)
                Select Case t.Length
                    Case 1 : B(CInt(n))
                    Case 2 : U16(CInt(n))
                    Case 4 : I32(CInt(n))
                    Case Else : I64(n)
                End Select
            Case TdsType.BitN
                If isNull Then B(0) : Return
                B(1) : B(If(Convert.ToBoolean(v), 1, 0))
            Case TdsType.FltN
                If isNull Then B(0) : Return
                B(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case TdsType.DateTimN
                If isNull Then B(0) : Return
                Dim d As DateTime = CDate(v)
                If d.Kind = DateTimeKind.Utc Then d = d.ToLocalTime()
                Dim days As Integer = (d.Date - BaseDate).Days
                ' The time of day counts 1/300 seconds.
                Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                If ticks >= 300L * 86400 Then days += 1 : ticks = 0
                B(8) : I32(days) : I32(CInt(ticks))
            Case Else
                If isNull Then U16(&HFFFF) : Return
                ' VARCHAR values are always encoded in code page 932 whatever the collation bytes
                ' say, while SQL Server uses the code page of the column's collation.
                Dim data As Byte() = t.Encoder().GetBytes(Convert.ToString(v))
                U16(data.Length) : Bytes(data)
        End Select
    End Sub
End Class

Public Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer
    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)

    Public Sub New(data As Byte(), pos As Integer)
        Me.Data = data
        Me.Pos = pos
    End Sub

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

    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(Data, Pos, r, 0, n)
        Pos += n
        Return r
    End Function

    Public Function BVarChar() As String
        Return Encoding.Unicode.GetString(Bytes(2 * B()))
    End Function

    Public Function TypeInfo() As TdsType
        Dim code As Byte = CByte(B())
        Select Case code
            Case TdsType.IntN, TdsType.BitN, TdsType.FltN, TdsType.DateTimN
                Return New TdsType(code, B())
            Case TdsType.NVarChar, TdsType.NChar, TdsType.BigVarChr, TdsType.BigChar
                Dim t As New TdsType(code, U16())
                t.Collation = Bytes(5)
                Return t
            Case TdsType.NText, TdsType.Text
                Dim t As New TdsType(code, I32())
                t.Collation = Bytes(5)
                Return t
        End Select
        ' Any other parameter type, such as decimal or varbinary, is refused here, though SQL
        ' Server accepts them.
        Throw New NotSupportedException("parameter type 0x" & code.ToString("X2") & " is not supported")
    End Function

    Public Function Value(t As TdsType) As Object
        Select Case t.Code
            Case TdsType.IntN
                Select Case B()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return B()
                    Case 2 : Return CShort(BitConverter.ToInt16(Bytes(2), 0))
                    Case 4 : Return I32()
                    Case Else : Return I64()
                End Select
            Case TdsType.BitN
                If B() = 0 Then Return DBNull.Value
                Return B() <> 0
            Case TdsType.FltN
                Select Case B()
                    Case 0 : Return DBNull.Value
                    Case 4 : Return CDbl(BitConverter.ToSingle(Bytes(4), 0))
                    Case Else : Return BitConverter.ToDouble(Bytes(8), 0)
                End Select
            Case TdsType.DateTimN
                Select Case B()
                    Case 0 : Return DBNull.Value
                    Case 4
                        Dim days As Integer = U16()
                        Return BaseDate.AddDays(days).AddMinutes(U16())
                    Case Else
                        Dim days As Integer = I32()
                        Dim ticks As Long = I32() And &HFFFFFFFFL
                        Return BaseDate.AddDays(days).AddTicks(CLng(Math.Round(ticks * TimeSpan.TicksPerSecond / 300.0)))
                End Select
            Case TdsType.NText, TdsType.Text
                Dim n As Integer = I32()
                If n = -1 Then Return DBNull.Value
                Return t.Encoder().GetString(Bytes(n))
            Case Else
                If t.Length = &HFFFF Then Return Plp(t)
                Dim n As Integer = U16()
                If n = &HFFFF Then Return DBNull.Value
                Return t.Encoder().GetString(Bytes(n))
        End Select
    End Function

    ''' <summary>A (MAX) value: total length, then chunks until a zero-length one.</summary>
    Private Function Plp(t As TdsType) As Object
        If I64() = -1 Then Return DBNull.Value
        Dim all As New MemoryStream()
        Do
            Dim n As Integer = I32()
            If n = 0 Then Exit Do
            all.Write(Bytes(n), 0, n)
        Loop
        Return t.Encoder().GetString(all.ToArray())
    End Function
End Class
