' SQL Server stand-in for this project: a small replacement for SQL Server, which these machines
' cannot have.
' This file: turns the T-SQL that LINQ to SQL sends into PostgreSQL. It splits the text into
' tokens and rewrites only what the two sites produce:
'   [x] -> "x", N'..' -> '..', @p0 -> $1 (numbered in order of first use),
'   TOP (n) -> LIMIT n at the end of its own SELECT (TOP may be nested),
'   CONVERT(Type, x) -> CAST(x AS pgtype), string + -> ||,
'   = 1 / = 0 -> = '1' / = '0' (an untyped literal also fits a boolean column),
'   LIKE -> ILIKE (SQL Server's Japanese_CI_AS collation ignores case),
'   EXEC @RETURN_VALUE = [dbo].[p] @a = @p0 OUTPUT, @b = @p1 -> CALL "dbo"."p"("a" => $1, "b" => $2).
' ROW_NUMBER() OVER (..) paging, ESCAPE '~', JOINs, CASE and dbo functions pass unchanged.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Translation
    Public Sql As String
    ''' <summary>The T-SQL parameter behind $1, $2, ...</summary>
    Public ParamOrder As New List(Of String)
    ''' <summary>For a procedure call: procedure argument name -> T-SQL parameter; else Nothing.</summary>
    Public ProcArgs As Dictionary(Of String, String)
End Class

Public Module Translator
    ' Kinds: w space, s string literal, i identifier ([x] or "x"), p @parameter, n number, k word, o operator.
    Private Class Tok
        Public Kind As Char
        Public Text As String
        Public Sub New(kind As Char, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub
    End Class

    Private ReadOnly ExecPattern As New Regex("^\s*EXEC(UTE)?\s+@RETURN_VALUE\s*=\s*(?<proc>\S+)(?<args>.*)$",
                                              RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private ReadOnly ArgPattern As New Regex("@(?<arg>\w+)\s*=\s*(?<param>@\w+)", RegexOptions.IgnoreCase)

    Public Function ToPostgres(tsql As String, params As Dictionary(Of String, RpcParam)) As Translation
        Dim result As New Translation()
        Dim m As Match = ExecPattern.Match(tsql)
        If m.Success Then
            ' Procedure: INOUT parameters come back as the one result row of CALL.
            result.ProcArgs = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim args As New List(Of String)
            For Each a As Match In ArgPattern.Matches(m.Groups("args").Value)
                result.ProcArgs(a.Groups("arg").Value) = a.Groups("param").Value
                args.Add("[" & a.Groups("arg").Value & "] => " & a.Groups("param").Value)
            Next
            tsql = "CALL " & m.Groups("proc").Value & "(" & String.Join(", ", args) & ")"
        End If

        Dim toks As List(Of Tok) = Tokenize(tsql)
        RewriteTop(toks)
        RewriteConvert(toks)
        For i As Integer = 0 To toks.Count - 1
            Dim t As Tok = toks(i)
            ' LIKE becomes ILIKE, but = and <> stay case-sensitive in PostgreSQL, whereas under
            ' Japanese_CI_AS SQL Server compares them ignoring case too. ILIKE also does not
            ' ignore kana type or width.
            If IsWord(t, "LIKE") Then t.Text = "ILIKE"
            If t.Kind <> "o"c Then Continue For
            Dim prev As Tok = Sig(toks, i, -1), nxt As Tok = Sig(toks, i, 1)
            If t.Text = "+" AndAlso Not IsNumber(prev, params) AndAlso Not IsNumber(nxt, params) Then
                t.Text = "||"
            ElseIf (t.Text = "=" OrElse t.Text = "<>" OrElse t.Text = "!=") AndAlso nxt IsNot Nothing AndAlso
                    nxt.Kind = "n"c AndAlso (nxt.Text = "1" OrElse nxt.Text = "0") Then
                Dim after As Tok = Sig(toks, toks.IndexOf(nxt), 1)
                If after Is Nothing OrElse "+-*/%".IndexOf(after.Text) < 0 Then
                    nxt.Kind = "s"c : nxt.Text = "'" & nxt.Text & "'"
                End If
            End If
        Next

        Dim sb As New StringBuilder()
        For Each t As Tok In toks
            Select Case t.Kind
                Case "i"c
                    sb.Append(""""c).Append(t.Text.Replace("""", """""")).Append(""""c)
                Case "p"c
                    If params.ContainsKey(t.Text) Then
                        Dim k As Integer = result.ParamOrder.IndexOf(t.Text)
                        If k < 0 Then result.ParamOrder.Add(t.Text) : k = result.ParamOrder.Count - 1
                        sb.Append("$"c).Append(k + 1)
                    Else
                        sb.Append(t.Text)
                    End If
                Case Else
                    sb.Append(t.Text)
            End Select
        Next
        result.Sql = sb.ToString()
        Return result
    End Function

    Private Function Tokenize(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim start As Integer = i
            If Char.IsWhiteSpace(c) Then
                While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i)) : i += 1 : End While
                toks.Add(New Tok("w"c, sql.Substring(start, i - start)))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : start = i
                i += 1
                While i < sql.Length
                    If sql(i) = "'"c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    i += 1
                End While
                toks.Add(New Tok("s"c, sql.Substring(start, i - start)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close As Char = If(c = "["c, "]"c, """"c)
                Dim name As New StringBuilder()
                i += 1
                While i < sql.Length
                    If sql(i) = close Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = close Then name.Append(close) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    name.Append(sql(i)) : i += 1
                End While
                toks.Add(New Tok("i"c, name.ToString()))
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_#$@".IndexOf(sql(i)) >= 0) : i += 1 : End While
                toks.Add(New Tok(If(c = "@"c, "p"c, "k"c), sql.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) Then
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                toks.Add(New Tok("n"c, sql.Substring(start, i - start)))
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
                toks.Add(New Tok("w"c, " "))
            ElseIf i + 1 < sql.Length AndAlso "<>!".IndexOf(c) >= 0 AndAlso "=>".IndexOf(sql(i + 1)) >= 0 Then
                i += 2
                toks.Add(New Tok("o"c, sql.Substring(start, 2)))
            Else
                i += 1
                toks.Add(New Tok("o"c, c.ToString()))
            End If
        End While
        Return toks
    End Function

    ''' <summary>The next (dir 1) or previous (dir -1) token that is not white space.</summary>
    Private Function Sig(toks As List(Of Tok), i As Integer, dir As Integer) As Tok
        Dim j As Integer = SigIndex(toks, i, dir)
        Return If(j < 0, Nothing, toks(j))
    End Function

    Private Function SigIndex(toks As List(Of Tok), i As Integer, dir As Integer) As Integer
        i += dir
        While i >= 0 AndAlso i < toks.Count
            If toks(i).Kind <> "w"c Then Return i
            i += dir
        End While
        Return -1
    End Function

    Private Function IsWord(t As Tok, word As String) As Boolean
        Return t IsNot Nothing AndAlso t.Kind = "k"c AndAlso String.Equals(t.Text, word, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsNumber(t As Tok, params As Dictionary(Of String, RpcParam)) As Boolean
        If t Is Nothing Then Return False
        If t.Kind = "n"c Then Return True
        Return t.Kind = "p"c AndAlso params.ContainsKey(t.Text) AndAlso params(t.Text).Type.IsNumeric
    End Function

    ''' <summary>Index of the ")" that closes the "(" at open.</summary>
    Private Function Closing(toks As List(Of Tok), open As Integer) As Integer
        Dim depth As Integer = 0
        For i As Integer = open To toks.Count - 1
            If toks(i).Kind <> "o"c Then Continue For
            If toks(i).Text = "(" Then depth += 1
            If toks(i).Text = ")" Then depth -= 1 : If depth = 0 Then Return i
        Next
        Throw New InvalidOperationException("unbalanced parentheses")
    End Function

    Private Sub RewriteTop(toks As List(Of Tok))
        Do
            Dim t As Integer = toks.FindIndex(Function(x) IsWord(x, "TOP"))
            If t < 0 Then Return
            Dim j As Integer = SigIndex(toks, t, 1)
            Dim last As Integer = If(toks(j).Text = "(", Closing(toks, j), j)
            Dim limit As List(Of Tok) = toks.GetRange(j, last - j + 1)
            toks.RemoveRange(t, last - t + 1)
            ' The SELECT ends at the ")" around it, or at the end of the text.
            Dim e As Integer = t, depth As Integer = 0
            While e < toks.Count
                If toks(e).Kind = "o"c AndAlso toks(e).Text = "(" Then depth += 1
                If toks(e).Kind = "o"c AndAlso toks(e).Text = ")" Then
                    If depth = 0 Then Exit While
                    depth -= 1
                End If
                e += 1
            End While
            limit.InsertRange(0, {New Tok("w"c, " "), New Tok("k"c, "LIMIT"), New Tok("w"c, " ")})
            toks.InsertRange(e, limit)
        Loop
    End Sub

    Private Sub RewriteConvert(toks As List(Of Tok))
        Do
            Dim c As Integer = toks.FindLastIndex(Function(x) IsWord(x, "CONVERT"))
            If c < 0 Then Return
            Dim open As Integer = SigIndex(toks, c, 1)
            Dim close As Integer = Closing(toks, open)
            ' Split the arguments at the commas outside inner parentheses: type, value[, style].
            Dim parts As New List(Of List(Of Tok)) From {New List(Of Tok)}
            Dim depth As Integer = 0
            For i As Integer = open + 1 To close - 1
                Dim x As Tok = toks(i)
                If x.Kind = "o"c AndAlso x.Text = "(" Then depth += 1
                If x.Kind = "o"c AndAlso x.Text = ")" Then depth -= 1
                If depth = 0 AndAlso x.Kind = "o"c AndAlso x.Text = "," Then parts.Add(New List(Of Tok)) : Continue For
                parts(parts.Count - 1).Add(x)
            Next
            Dim typeText As String = String.Concat(parts(0).Select(Function(x) x.Text)).Trim()
            Dim cast As New List(Of Tok) From {New Tok("k"c, "CAST"), New Tok("o"c, "(")}
            cast.AddRange(parts(1))
            ' Any third style argument is dropped, so a CONVERT whose output SQL Server formats by
            ' style gives PostgreSQL's default text form here.
            cast.Add(New Tok("k"c, " AS " & PgType(typeText)))
            cast.Add(New Tok("o"c, ")"))
            toks.RemoveRange(c, close - c + 1)
            toks.InsertRange(c, cast)
        Loop
    End Sub

    Private Function PgType(sqlType As String) As String
        Dim name As String = sqlType.ToLowerInvariant()
        Dim args As String = ""
        Dim p As Integer = name.IndexOf("("c)
        If p >= 0 Then args = name.Substring(p) : name = name.Substring(0, p).Trim()
        Select Case name
            ' float(n) maps to double precision whatever n is, although SQL Server stores float(1)
            ' to float(24) as real.
            Case "float" : Return "double precision"
            Case "real" : Return "real"
            Case "int" : Return "integer"
            Case "bigint" : Return "bigint"
            ' tinyint becomes smallint, so negative values or values above 255, which SQL Server's
            ' tinyint rejects, pass here.
            Case "smallint", "tinyint" : Return "smallint"
            Case "bit" : Return "boolean"
            ' money becomes numeric without a scale, so SQL Server's fixed four decimal places are
            ' not kept.
            Case "decimal", "numeric", "money" : Return "numeric" & args
            ' timestamp keeps microseconds, whereas SQL Server's datetime rounds to 1/300 second
            ' and smalldatetime to the minute.
            Case "datetime", "datetime2", "smalldatetime" : Return "timestamp"
            Case "date" : Return "date"
            ' Lengths are dropped, so CONVERT(NVARCHAR(3), x) does not truncate the way SQL Server
            ' does.
            Case "nvarchar", "varchar", "nchar", "char", "ntext", "text" : Return "text"
        End Select
        Return sqlType
    End Function
End Module
