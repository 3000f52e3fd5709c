' Stand-in for SQL Server (stubs/SqlServer): the T-SQL tokenizer and the rewrites that turn the app's
' T-SQL statements into PostgreSQL (shared/notes/sql.md §2.1). Only what the app sends is rewritten.
Imports System.Text

' Token kinds: a word (identifier or keyword; [brackets] removed), a number, a string literal kept with
' its quotes (the N of N'..' dropped), an @variable, or a symbol (operator or punctuation).
Public Enum TK
    Word
    Num
    Str
    Var
    Sym
End Enum

Public Class Tok
    Public Kind As TK
    Public Text As String
    Public Sp As Boolean    ' white space or a comment stood before it

    Public Sub New(kind As TK, text As String, Optional sp As Boolean = False)
        Me.Kind = kind : Me.Text = text : Me.Sp = sp
    End Sub

    ' True for the keyword or name w (any case)
    Public Function IsWord(w As String) As Boolean
        Return Kind = TK.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsSym(s As String) As Boolean
        Return Kind = TK.Sym AndAlso Text = s
    End Function
End Class

Public Module Rewrite

    ' ---- tokenizer ----

    ' Splits T-SQL into tokens. Comments (-- and /* */) are dropped outside string literals only,
    ' [x] becomes the word x, N'..' becomes '..', and a number glued to a word ("5AND") gives two tokens.
    Public Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = sql.Length, sp = False
        While i < n
            Dim c = sql(i), start = i, kind As TK
            If Char.IsWhiteSpace(c) Then
                sp = True : i += 1 : Continue While
            ElseIf c = "-"c AndAlso At(sql, i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
                sp = True : Continue While
            ElseIf c = "/"c AndAlso At(sql, i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2) : sp = True : Continue While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso At(sql, i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : start = i
                i += 1
                Do    ' to the closing quote; '' is a quote inside the literal
                    Dim q = sql.IndexOf("'"c, i)
                    If q < 0 Then i = n : Exit Do
                    i = q + 1
                    If At(sql, i) = "'"c Then i += 1 Else Exit Do
                Loop
                kind = TK.Str
            ElseIf c = "["c Then
                Dim e = sql.IndexOf("]"c, i)
                If e < 0 Then e = n
                r.Add(New Tok(TK.Word, sql.Substring(i + 1, e - i - 1), sp))
                i = e + 1 : sp = False : Continue While
            ElseIf c = "@"c Then
                i += 1
                While i < n AndAlso (IsWordChar(sql(i)) OrElse sql(i) = "@"c) : i += 1 : End While
                kind = TK.Var
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(At(sql, i + 1))) Then
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                kind = TK.Num
            ElseIf IsWordChar(c) Then
                While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                kind = TK.Word
            Else
                i += 1
                If "<>!".IndexOf(c) >= 0 AndAlso "<>=".IndexOf(At(sql, i)) >= 0 Then i += 1
                kind = TK.Sym
            End If
            r.Add(New Tok(kind, sql.Substring(start, i - start), sp))
            sp = False
        End While
        Return r
    End Function

    Private Function At(s As String, i As Integer) As Char
        Return If(i < s.Length, s(i), ChrW(0))
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
    End Function

    ' Tokens back to text: a space where the source had one, and always between two words/literals
    ' (so "5AND" comes out as "5 AND").
    Public Function Render(toks As IEnumerable(Of Tok)) As String
        Dim sb As New StringBuilder, prev As Tok = Nothing
        For Each t In toks
            If prev IsNot Nothing AndAlso (t.Sp OrElse (prev.Kind <> TK.Sym AndAlso t.Kind <> TK.Sym)) Then sb.Append(" "c)
            sb.Append(t.Text)
            prev = t
        Next
        Return sb.ToString()
    End Function

    ' ---- helpers over token lists ----

    ' A token list from pieces: a String piece is tokenized, a Tok or a token list is copied.
    Public Function Build(ParamArray parts() As Object) As List(Of Tok)
        Dim r As New List(Of Tok)
        For Each p In parts
            If TypeOf p Is String Then
                r.AddRange(Lex(CStr(p)))
            ElseIf TypeOf p Is Tok Then
                r.Add(p)
            Else
                r.AddRange(CType(p, IEnumerable(Of Tok)))
            End If
        Next
        Return r
    End Function

    ' Index of the ")" closing the "(" at index i (t.Count when it is missing).
    Public Function CloseOf(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To t.Count - 1
            If t(j).IsSym("(") Then d += 1
            If t(j).IsSym(")") Then
                d -= 1
                If d = 0 Then Return j
            End If
        Next
        Return t.Count
    End Function

    ' Index of the first keyword w at or after start outside parentheses (-1 if none).
    Public Function IndexTop(t As List(Of Tok), w As String, start As Integer) As Integer
        Dim d = 0
        For j = start To t.Count - 1
            If t(j).IsSym("(") Then d += 1
            If t(j).IsSym(")") Then d -= 1
            If d = 0 AndAlso t(j).IsWord(w) Then Return j
        Next
        Return -1
    End Function

    ' Splits a token list at the symbol sep ("," or "+") where it stands outside parentheses.
    Public Function SplitTop(t As List(Of Tok), sep As String) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)) From {New List(Of Tok)}, d = 0
        For Each x In t
            If x.IsSym("(") Then d += 1
            If x.IsSym(")") Then d -= 1
            If d = 0 AndAlso x.IsSym(sep) Then
                r.Add(New List(Of Tok))
            Else
                r(r.Count - 1).Add(x)
            End If
        Next
        Return r
    End Function

    ' Token lists joined by a symbol.
    Public Function JoinTop(parts As IEnumerable(Of List(Of Tok)), sep As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        For Each p In parts
            If r.Count > 0 Then r.Add(New Tok(TK.Sym, sep))
            r.AddRange(p)
        Next
        Return r
    End Function

    ' A string as an SQL literal, and the text of a string literal token.
    Public Function Quote(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Public Function Unquote(t As Tok) As String
        Return t.Text.Substring(1, t.Text.Length - 2).Replace("''", "'")
    End Function

    ' ---- the rewrites ----

    ' A T-SQL statement (variables already replaced) as PostgreSQL.
    Public Function ToPg(t As List(Of Tok)) As List(Of Tok)
        Return UpdateFrom(TopToLimit(Calls(Concat(DropDbo(t)))))
    End Function

    ' dbo.x and [dbo].[x] -> x
    Private Function DropDbo(t As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok)
        For i = 0 To t.Count - 1
            If t(i).IsWord("dbo") AndAlso i + 1 < t.Count AndAlso t(i + 1).IsSym(".") Then Continue For
            If t(i).IsSym(".") AndAlso i > 0 AndAlso t(i - 1).IsWord("dbo") Then Continue For
            r.Add(t(i))
        Next
        Return r
    End Function

    ' a + b -> a || b: the app's SQL adds only numbers written as such (x+1); every other + joins strings.
    Private Function Concat(t As List(Of Tok)) As List(Of Tok)
        Return t.Select(Function(x, i) If(x.IsSym("+") AndAlso Not (i + 1 < t.Count AndAlso t(i + 1).Kind = TK.Num), New Tok(TK.Sym, "||", x.Sp), x)).ToList()
    End Function

    ' Function calls PostgreSQL lacks or spells differently; arguments are rewritten first.
    Private Function Calls(t As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0
        While i < t.Count
            If t(i).Kind = TK.Word AndAlso i + 1 < t.Count AndAlso t(i + 1).IsSym("(") Then
                Dim e = CloseOf(t, i + 1)
                If e < t.Count Then
                    Dim args = SplitTop(t.GetRange(i + 2, e - i - 2), ",").Select(Function(a) Calls(a)).ToList()
                    Dim rep = CallAsPg(t(i).Text.ToUpperInvariant(), args)
                    If rep IsNot Nothing Then
                        rep(0).Sp = t(i).Sp
                        r.AddRange(rep)
                        i = e + 1
                        Continue While
                    End If
                End If
            End If
            r.Add(t(i))
            i += 1
        End While
        Return r
    End Function

    ' One call in PostgreSQL's terms, or Nothing to keep it (LEFT, RIGHT, REVERSE, SUBSTRING, COALESCE... exist as they are).
    Private Function CallAsPg(name As String, a As List(Of List(Of Tok))) As List(Of Tok)
        Select Case name
            Case "ISNULL"       ' ISNULL(a,b) -> coalesce(a,b)
                Return Build("coalesce(", JoinTop(a, ","), ")")
            Case "LEN"          ' LEN ignores trailing spaces
                Return Build("length(rtrim(", a(0), "))")
            Case "CHARINDEX"    ' CHARINDEX(needle, hay) -> strpos(hay, needle)
                If a.Count = 2 Then Return Build("strpos(", a(1), ",", a(0), ")")
            Case "GETDATE"
                Return Build("localtimestamp")
            Case "REPLACE"      ' a literal pattern with letters is replaced case-insensitively, as under SQL Server's CI collation
                If a.Count = 3 AndAlso a(1).Count = 1 AndAlso a(1)(0).Kind = TK.Str AndAlso Unquote(a(1)(0)).Any(AddressOf Char.IsLetter) Then
                    Dim pattern = Quote(Text.RegularExpressions.Regex.Replace(Unquote(a(1)(0)), "[\\^$.|?*+()\[\]{}]", "\$0"))
                    Dim repl As Object = a(2)
                    If a(2).Count = 1 AndAlso a(2)(0).Kind = TK.Str Then repl = Quote(Unquote(a(2)(0)).Replace("\", "\\"))
                    Return Build("regexp_replace(", a(0), ",", pattern, ",", repl, ",'gi')")
                End If
            Case "CAST"         ' CAST(x AS type) with the type in PostgreSQL's terms
                Dim k = a(0).FindLastIndex(Function(x) x.IsWord("AS"))
                If k > 0 Then Return Build("cast(", a(0).GetRange(0, k), " as " & PgType(a(0).GetRange(k + 1, a(0).Count - k - 1)) & ")")
            Case "CONVERT"      ' CONVERT(type, x [, 106 | 113])
                Dim ty = PgType(a(0))
                If a.Count = 3 AndAlso a(2).Count = 1 AndAlso (a(2)(0).Text = "106" OrElse a(2)(0).Text = "113") Then
                    Dim fmt = If(a(2)(0).Text = "106", "'DD Mon YYYY'", "'DD Mon YYYY HH24:MI:SS:MS'")
                    Return Build("cast(to_char(", a(1), "," & fmt & ") as " & ty & ")")
                End If
                If a.Count = 2 Then Return Build("cast(", a(1), " as " & ty & ")")
            Case "DATEADD"      ' DATEADD(mm, n, d) -> d + n months
                Return Build("(cast(", a(2), " as timestamp) + (", a(1), ") * interval '1 " & DatePart(a(0)) & "')")
            Case "DATEPART"     ' DATEPART(yyyy, d) -> the year as an int
                Return Build("cast(extract(" & DatePart(a(0)) & " from cast(", a(1), " as timestamp)) as integer)")
        End Select
        Return Nothing
    End Function

    Private Function DatePart(t As List(Of Tok)) As String
        Select Case t(0).Text.ToLowerInvariant()
            Case "yyyy", "yy", "year" : Return "year"
            Case "mm", "m", "month" : Return "month"
            Case "dd", "d", "day" : Return "day"
            Case "hh", "hour" : Return "hour"
            Case "mi", "n", "minute" : Return "minute"
            Case "ss", "s", "second" : Return "second"
        End Select
        Throw New NotSupportedException("date part " & t(0).Text & " is not supported")
    End Function

    ' A T-SQL type as PostgreSQL's: nvarchar(n) -> varchar(n), nvarchar -> varchar(30) (SQL Server's default
    ' length in CAST/CONVERT), nvarchar(MAX) -> text, datetime -> timestamp, bit -> boolean.
    Public Function PgType(t As List(Of Tok)) As String
        Dim size = Render(t.Skip(1))
        Select Case t(0).Text.ToLowerInvariant()
            Case "nvarchar", "varchar", "nchar", "char"
                If size = "" Then Return "varchar(30)"
                If size.ToUpperInvariant().Contains("MAX") Then Return "text"
                Return "varchar" & size
            Case "ntext", "text", "sysname" : Return "text"
            Case "datetime", "smalldatetime", "datetime2" : Return "timestamp"
            Case "bit" : Return "boolean"
            Case "tinyint" : Return "smallint"
            Case "money", "smallmoney" : Return "numeric(19,4)"
            Case "float" : Return "double precision"
        End Select
        Return Render(t)    ' int, bigint, smallint, decimal(p,s), numeric, date, real
    End Function

    ' SELECT [DISTINCT] TOP n | TOP (n) -> LIMIT n at the end of that SELECT's own query: before the ")"
    ' closing its subquery, or at the end of the statement. Works from the last SELECT to the first.
    Private Function TopToLimit(t As List(Of Tok)) As List(Of Tok)
        t = New List(Of Tok)(t)
        For i = t.Count - 1 To 0 Step -1
            If Not t(i).IsWord("SELECT") Then Continue For
            Dim j = i + 1
            If j < t.Count AndAlso (t(j).IsWord("DISTINCT") OrElse t(j).IsWord("ALL")) Then j += 1
            If j + 1 >= t.Count OrElse Not t(j).IsWord("TOP") Then Continue For
            Dim n As List(Of Tok), len = 2
            If t(j + 1).IsSym("(") Then
                len = CloseOf(t, j + 1) - j + 1
                n = t.GetRange(j + 2, len - 3)
            Else
                n = t.GetRange(j + 1, 1)
            End If
            t.RemoveRange(j, len)
            Dim k = i + 1, d = 0
            While k < t.Count AndAlso Not (d = 0 AndAlso (t(k).IsSym(")") OrElse t(k).IsSym(";")))
                If t(k).IsSym("(") Then d += 1
                If t(k).IsSym(")") Then d -= 1
                k += 1
            End While
            t.InsertRange(k, Build(" LIMIT ", n))
        Next
        Return t
    End Function

    ' UPDATE t SET .. FROM t P [INNER] JOIN x S ON c [WHERE w]  ->  UPDATE t P SET .. FROM x S WHERE (c) [AND (w)]
    ' Passed through, PostgreSQL would join a second copy of t and update every row of t.
    Private Function UpdateFrom(t As List(Of Tok)) As List(Of Tok)
        If t.Count < 4 OrElse Not t(0).IsWord("UPDATE") Then Return t
        Dim f = IndexTop(t, "FROM", 2)
        If f < 0 OrElse f + 3 >= t.Count OrElse Not t(f + 1).IsWord(t(1).Text) Then Return t
        Dim a = f + 2
        If t(a).IsWord("AS") Then a += 1
        Dim j = a + 1
        If j < t.Count AndAlso t(j).IsWord("INNER") Then j += 1
        If j >= t.Count OrElse Not t(j).IsWord("JOIN") Then Return t
        Dim o = IndexTop(t, "ON", j)
        If o < 0 Then Return t
        Dim w = IndexTop(t, "WHERE", o)
        Dim r = Build(t(0), t(1), t(a), t.GetRange(2, f - 2), " FROM ", t.GetRange(j + 1, o - j - 1),
                      " WHERE (", t.GetRange(o + 1, If(w < 0, t.Count, w) - o - 1), ")")
        If w >= 0 Then r.AddRange(Build(" AND (", t.GetRange(w + 1, t.Count - w - 1), ")"))
        Return r
    End Function

End Module
