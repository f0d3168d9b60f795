' SQL Server stand-in for this project: a small replacement for SQL Server, which these machines
' cannot have.
' This file: one client TCP connection and its own PostgreSQL session. It reads TDS messages
' (PRELOGIN, LOGIN7, SQLBatch, RPC sp_executesql, transaction manager requests), runs the
' translated statements through Npgsql and answers with the tokens SQL Server would send.
Imports System.IO
Imports System.Net.Sockets
Imports Npgsql
Imports NpgsqlTypes

Public Class RpcParam
    Public Name As String
    Public Ordinal As Integer
    Public Type As TdsType
    Public Value As Object
End Class

Public Class Session
    Private ReadOnly client As TcpClient
    Private stream As NetworkStream
    Private pg As NpgsqlConnection
    Private packetSize As Integer = 4096
    Private inTransaction As Boolean
    Private transactionId As Long
    Private lastSql As String

    Public Sub New(client As TcpClient)
        Me.client = client
    End Sub

    Public Sub Run()
        Try
            stream = client.GetStream()
            Do
                Dim type, status As Integer
                Dim payload As Byte() = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                Select Case type
                    Case &H12
                        Send(PreloginAnswer())
                    Case &H10
                        If Not Login(payload) Then Exit Do
                    Case &H1, &H3, &HE
                        ' A pooled connection is reset before its next use; inside a TransactionScope
                        ' (RESETCONNECTIONSKIPTRAN) the transaction stays.
                        If (status And &H8) <> 0 AndAlso (status And &H10) = 0 AndAlso inTransaction Then
                            PgExec("ROLLBACK") : inTransaction = False
                        End If
                        Send(Answer(type, payload))
                    Case &H6
                        Dim attention As New TdsBuffer()
                        attention.Done(&HFD, &H20, 0)
                        Send(attention)
                    Case Else
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            LogError(ex.Message)
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function Answer(type As Integer, payload As Byte()) As TdsBuffer
        Dim buf As New TdsBuffer()
        lastSql = Nothing
        Try
            ' Every request starts with ALL_HEADERS; its first DWORD is its length.
            Dim r As New TdsReader(payload, BitConverter.ToInt32(payload, 0))
            Select Case type
                Case &H1 : Execute(System.Text.Encoding.Unicode.GetString(payload, r.Pos, payload.Length - r.Pos), New List(Of RpcParam), "", buf, False)
                Case &H3 : Rpc(r, buf)
                Case Else : TransactionRequest(r, buf)
            End Select
        Catch ex As Exception When Not TypeOf ex Is IOException
            Dim message As String = If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message)
            LogError(message & If(lastSql Is Nothing, "", " -- " & lastSql))
            buf = New TdsBuffer()
            ' Any failure becomes error number 50000, severity 16, with the PostgreSQL message
            ' text, unlike SQL Server, which sends each error's own number, state and severity.
            buf.ErrorToken(50000, 16, message)
            buf.Done(If(type = &H3, &HFE, &HFD), &H2, 0)
        End Try
        Return buf
    End Function

    ' ---- packets ----

    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim all As New MemoryStream()
        Dim header(7) As Byte
        Dim first As Boolean = True
        Do
            If Not ReadFull(header) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            all.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return all.ToArray()
        Loop
    End Function

    Private Function ReadFull(buffer As Byte()) As Boolean
        Dim got As Integer = 0
        While got < buffer.Length
            Dim n As Integer = stream.Read(buffer, got, buffer.Length - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends a tabular result (type 4), split into packets of the negotiated size.</summary>
    Private Sub Send(buf As TdsBuffer)
        Dim data As Byte() = buf.Data.ToArray()
        Dim output As New MemoryStream()
        Dim pos As Integer = 0, id As Integer = 1
        Do
            Dim n As Integer = Math.Min(packetSize - 8, data.Length - pos)
            Dim last As Boolean = pos + n >= data.Length
            output.Write({4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}, 0, 8)
            output.Write(data, pos, n)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        stream.Write(output.ToArray(), 0, CInt(output.Length))
    End Sub

    ' ---- login ----

    Private Function PreloginAnswer() As TdsBuffer
        ' VERSION (6 bytes), ENCRYPTION = NOT_SUP, MARS = off; the option table is 3 * 5 + 1 bytes.
        Dim buf As New TdsBuffer()
        buf.Bytes({0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF})
        buf.Bytes({10, 50, &H6, &H40, 0, 0, 2, 0})
        Return buf
    End Function

    Private Function Login(p As Byte()) As Boolean
        Dim user As String = LoginText(p, 40), database As String = LoginText(p, 68)
        ' The password is obfuscated: every byte had its nibbles swapped and was XORed with 0xA5.
        Dim pw As Byte() = New TdsReader(p, BitConverter.ToUInt16(p, 44)).Bytes(2 * BitConverter.ToUInt16(p, 46))
        For i As Integer = 0 To pw.Length - 1
            Dim b As Integer = pw(i) Xor &HA5
            pw(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim requested As Integer = BitConverter.ToInt32(p, 8)
        If requested >= 512 AndAlso requested <= 32767 Then packetSize = requested
        Dim buf As New TdsBuffer()
        Try
            ' User and password are checked by PostgreSQL, not against SQL Server logins, and an
            ' empty database name falls back to the user name, unlike SQL Server, which then uses
            ' the login's default database.
            Dim csb As New NpgsqlConnectionStringBuilder() With {
                .Host = PgHost, .Port = PgPort, .Username = user,
                .Password = System.Text.Encoding.Unicode.GetString(pw),
                .Database = If(database = "", user, database), .Pooling = False}
            pg = New NpgsqlConnection(csb.ConnectionString)
            pg.Open()
        Catch ex As Exception
            LogError("login of " & user & " to " & database & " failed: " & ex.Message)
            buf.ErrorToken(18456, 14, "Login failed for user '" & user & "'. " & ex.Message)
            buf.Done(&HFD, &H2, 0)
            Send(buf)
            Return False
        End Try
        buf.EnvChange(1, database, "master")
        buf.EnvChange(7, TdsType.JapaneseCollation, {})
        buf.EnvChange(4, packetSize.ToString(), "4096")
        ' LOGINACK: interface T-SQL, TDS 7.4, program name, server version 10.50.1600.
        Const program As String = "Microsoft SQL Server"
        buf.B(&HAD) : buf.U16(1 + 4 + 1 + 2 * program.Length + 4)
        buf.B(1) : buf.Bytes({&H74, 0, 0, 4}) : buf.BVarChar(program) : buf.Bytes({10, 50, &H6, &H40})
        buf.Done(&HFD, 0, 0)
        Send(buf)
        Return True
    End Function

    Private Function LoginText(p As Byte(), offsetField As Integer) As String
        Return System.Text.Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, offsetField), 2 * BitConverter.ToUInt16(p, offsetField + 2))
    End Function

    ' ---- requests ----

    Private Sub Rpc(r As TdsReader, buf As TdsBuffer)
        ' Only sp_executesql, sent by its number 10, is run; SQL Server also runs procedures
        ' called by name and its other numbered system procedures.
        If r.U16() <> &HFFFF Then Throw New NotSupportedException("only sp_executesql is supported")
        If r.U16() <> 10 Then Throw New NotSupportedException("only sp_executesql is supported")
        r.U16() ' option flags
        Dim params As New List(Of RpcParam)
        While r.Pos < r.Data.Length AndAlso r.Data(r.Pos) <> &HFF AndAlso r.Data(r.Pos) <> &H80
            Dim prm As New RpcParam With {.Ordinal = params.Count, .Name = r.BVarChar()}
            r.B() ' status: output parameters are told by @params
            prm.Type = r.TypeInfo()
            prm.Value = r.Value(prm.Type)
            params.Add(prm)
        End While
        Dim declared As String = If(params.Count > 1, Convert.ToString(params(1).Value), "")
        Execute(Convert.ToString(params(0).Value), params.Skip(2).ToList(), declared, buf, True)
    End Sub

    ''' <summary>Runs one statement. For an RPC the answer ends with RETURNSTATUS, a RETURNVALUE
    ''' for every output parameter in the order of @params, and DONEPROC.</summary>
    Private Sub Execute(tsql As String, values As List(Of RpcParam), declared As String, buf As TdsBuffer, isRpc As Boolean)
        Dim byName As New Dictionary(Of String, RpcParam)(StringComparer.OrdinalIgnoreCase)
        For Each v As RpcParam In values : byName(v.Name) = v : Next
        lastSql = tsql
        Dim tr As Translation = Translator.ToPostgres(tsql, byName)
        lastSql = tr.Sql
        Dim outputs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New NpgsqlCommand(tr.Sql, pg)
            For Each name As String In tr.ParamOrder
                cmd.Parameters.Add(ToNpgsql(byName(name)))
            Next
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                If tr.ProcArgs IsNot Nothing Then
                    ' CALL answers with one row holding the INOUT parameters, by their names.
                    If rd.FieldCount > 0 AndAlso rd.Read() Then
                        For i As Integer = 0 To rd.FieldCount - 1
                            If tr.ProcArgs.ContainsKey(rd.GetName(i)) Then outputs(tr.ProcArgs(rd.GetName(i))) = rd.GetValue(i)
                        Next
                    End If
                    buf.Done(If(isRpc, &HFF, &HFD), If(isRpc, &H1, 0), 0)
                ElseIf rd.FieldCount > 0 Then
                    Dim types(rd.FieldCount - 1) As TdsType
                    buf.B(&H81) : buf.U16(rd.FieldCount)
                    For i As Integer = 0 To rd.FieldCount - 1
                        types(i) = ColumnType(rd.GetFieldType(i))
                        ' Every column is flagged nullable whatever the PostgreSQL column allows,
                        ' unlike SQL Server, which sets that flag from the column's definition.
                        buf.I32(0) : buf.U16(&H1) : buf.TypeInfo(types(i)) : buf.BVarChar(rd.GetName(i))
                    Next
                    Dim count As Long = 0
                    While rd.Read()
                        buf.B(&HD1)
                        For i As Integer = 0 To rd.FieldCount - 1
                            buf.Value(types(i), rd.GetValue(i))
                        Next
                        count += 1
                    End While
                    buf.Done(If(isRpc, &HFF, &HFD), If(isRpc, &H11, &H10), count)
                Else
                    buf.Done(If(isRpc, &HFF, &HFD), If(isRpc, &H11, &H10), Math.Max(rd.RecordsAffected, 0))
                End If
            End Using
        End Using
        If Not isRpc Then Return
        buf.B(&H79) : buf.I32(0)
        For Each decl As String In SplitDeclarations(declared)
            Dim parts As String() = decl.Trim().Split({" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length < 3 OrElse Not parts(parts.Length - 1).StartsWith("out", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim prm As RpcParam = byName(parts(0))
            Dim value As Object = prm.Value
            If String.Equals(prm.Name, "@RETURN_VALUE", StringComparison.OrdinalIgnoreCase) Then value = 0
            If outputs.ContainsKey(prm.Name) Then value = outputs(prm.Name)
            buf.B(&HAC) : buf.U16(prm.Ordinal) : buf.BVarChar(prm.Name) : buf.B(1)
            buf.I32(0) : buf.U16(&H1) : buf.TypeInfo(prm.Type) : buf.Value(prm.Type, value)
        Next
        buf.Done(&HFE, 0, 0)
    End Sub

    ''' <summary>"@p0 bit output,@p1 decimal(9,2)" split at the commas outside parentheses.</summary>
    Private Function SplitDeclarations(declared As String) As List(Of String)
        Dim result As New List(Of String)
        Dim depth As Integer = 0, start As Integer = 0
        For i As Integer = 0 To declared.Length - 1
            If declared(i) = "("c Then depth += 1
            If declared(i) = ")"c Then depth -= 1
            If declared(i) = ","c AndAlso depth = 0 Then result.Add(declared.Substring(start, i - start)) : start = i + 1
        Next
        If declared.Trim() <> "" Then result.Add(declared.Substring(start))
        Return result
    End Function

    Private Function ToNpgsql(prm As RpcParam) As NpgsqlParameter
        Dim p As New NpgsqlParameter()
        Dim isNull As Boolean = TypeOf prm.Value Is DBNull
        p.Value = prm.Value
        Select Case prm.Type.Code
            Case TdsType.IntN
                p.NpgsqlDbType = If(prm.Type.Length = 8, NpgsqlDbType.Bigint, NpgsqlDbType.Integer)
                If Not isNull AndAlso prm.Type.Length < 8 Then p.Value = Convert.ToInt32(prm.Value)
            Case TdsType.BitN
                ' Sent untyped, so PostgreSQL reads it as boolean or as integer as the statement needs.
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                If Not isNull Then p.Value = If(CBool(prm.Value), "1", "0")
            Case TdsType.FltN
                p.NpgsqlDbType = NpgsqlDbType.Double
            Case TdsType.DateTimN
                p.NpgsqlDbType = NpgsqlDbType.Timestamp
            Case Else
                p.NpgsqlDbType = NpgsqlDbType.Text
        End Select
        Return p
    End Function

    ''' <summary>
    ''' Integer columns of any size go out as 4-byte int, Decimal and Single as 8-byte float, and
    ''' all but Boolean and DateTime as NVarChar of 8000 bytes, unlike SQL Server, which describes
    ''' each column with its own type, length, precision and scale.
    ''' </summary>
    Private Function ColumnType(t As Type) As TdsType
        If t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short) OrElse t Is GetType(Byte) Then Return New TdsType(TdsType.IntN, 4)
        If t Is GetType(Boolean) Then Return New TdsType(TdsType.BitN, 1)
        If t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) Then Return New TdsType(TdsType.FltN, 8)
        If t Is GetType(DateTime) Then Return New TdsType(TdsType.DateTimN, 8)
        Return New TdsType(TdsType.NVarChar, 8000)
    End Function

    ' ---- transactions ----

    Private Sub TransactionRequest(r As TdsReader, buf As TdsBuffer)
        Dim descriptor As Byte() = BitConverter.GetBytes(transactionId)
        Select Case r.U16()
            Case 5 ' TM_BEGIN_XACT
                PgExec("BEGIN") : inTransaction = True
                transactionId += 1
                buf.EnvChange(8, BitConverter.GetBytes(transactionId), {})
            Case 7 ' TM_COMMIT_XACT
                PgExec("COMMIT") : inTransaction = False
                buf.EnvChange(9, {}, descriptor)
            Case 8 ' TM_ROLLBACK_XACT
                PgExec("ROLLBACK") : inTransaction = False
                buf.EnvChange(10, {}, descriptor)
            ' Only begin, commit and rollback are handled; SQL Server also answers save-point and
            ' distributed-transaction requests.
            Case Else
                Throw New NotSupportedException("transaction manager request not supported")
        End Select
        buf.Done(&HFD, 0, 0)
    End Sub

    Private Sub PgExec(sql As String)
        Using cmd As New NpgsqlCommand(sql, pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
