' Stand-in for SQL Server (stubs/SqlServer): runs one T-SQL batch statement by statement on PostgreSQL.
' Variables live here (their values are put into each statement as literals), table variables become
' temp tables, IF runs its condition first, EXEC calls the PostgreSQL function of the same name
' (procedure convention: INOUT parameters for OUTPUT, integer return = rows affected).
Imports System.Globalization
Imports Npgsql

' A scalar T-SQL variable: its type (as PostgreSQL's) and its value (Nothing = NULL).
Public Class SqlVar
    Public Type As String
    Public Value As Object

    Private Function IsText() As Boolean
        Return Type.StartsWith("varchar") OrElse Type = "text"
    End Function

    Private Function ValueText() As String
        If TypeOf Value Is Boolean Then Return If(CBool(Value), If(Type = "boolean", "true", "1"), If(Type = "boolean", "false", "0"))
        If TypeOf Value Is DateTime Then Return CDate(Value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Return Convert.ToString(Value, CultureInfo.InvariantCulture)
    End Function

    ' The value as a literal in an expression: strings stay untyped ('..', so they compare as the column's
    ' type, e.g. citext), other types are cast to the declared type.
    Public Function Literal() As String
        If IsText() Then Return If(Value Is Nothing, "NULL", Quote(ValueText()))
        Return "cast(" & If(Value Is Nothing, "NULL", Quote(ValueText())) & " as " & Type & ")"
    End Function

    ' The value as a procedure argument: always untyped, PostgreSQL fits it to the parameter's type.
    Public Function ArgLiteral() As String
        Return If(Value Is Nothing, "NULL", Quote(ValueText()))
    End Function
End Class

Public Class Batch
    Private ReadOnly S As TdsSession
    Public ReadOnly Vars As New Dictionary(Of String, SqlVar)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Tables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)  ' @t -> temp table
    Private LastSql As String = ""

    Public Sub New(session As TdsSession)
        S = session
    End Sub

    ' Runs every statement of the batch. A failing statement sends an SQL error and the batch goes on with
    ' the next one (SQL Server's behaviour for statement errors). IF makes the next statement conditional.
    Public Sub Run(sql As String)
        Dim skip = False
        Try
            For Each st In Statements(Lex(sql))
                If skip Then skip = False : Continue For
                LastSql = Render(st)
                Try
                    If st(0).IsWord("IF") Then
                        skip = True     ' stays so when the condition fails
                        skip = Not Truth(st.GetRange(1, st.Count - 1))
                    Else
                        Statement(st)
                    End If
                Catch ex As Exception
                    Dim msg = If(TypeOf ex Is Npgsql.PostgresException, CType(ex, Npgsql.PostgresException).MessageText, ex.Message)
                    Console.Error.WriteLine("error: " & msg & " | in: " & LastSql.Replace(vbCr, " ").Replace(vbLf, " "))
                    S.Out.SqlError(msg)
                    ' A column type Npgsql doesn't know: db/ was reloaded while the stand-in ran (new type OIDs,
                    ' e.g. citext). Reload the type information so that the next batch works.
                    If TypeOf ex Is InvalidCastException AndAlso S.Pg.State = Data.ConnectionState.Open Then S.Pg.ReloadTypes()
                End Try
            Next
        Finally
            For Each name In Tables.Values
                Try
                    Pg("DROP TABLE IF EXISTS " & name).ExecuteNonQuery()
                Catch
                End Try
            Next
        End Try
    End Sub

    ' Splits a batch into statements: at ";" and where a statement keyword starts a new one outside
    ' parentheses (T-SQL lets statements follow without ";", e.g. "IF EXISTS (..)INSERT ..").
    Private Shared Function Statements(t As List(Of Tok)) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For Each x In t
            If x.IsSym("(") Then d += 1
            If x.IsSym(")") Then d -= 1
            If d = 0 AndAlso cur.Count > 0 AndAlso (x.IsSym(";") OrElse StartsStatement(x, cur)) Then
                r.Add(cur)
                cur = New List(Of Tok)
            End If
            If Not x.IsSym(";") Then cur.Add(x)
        Next
        If cur.Count > 0 Then r.Add(cur)
        Return r
    End Function

    Private Shared Function StartsStatement(x As Tok, cur As List(Of Tok)) As Boolean
        If x.Kind <> TK.Word Then Return False
        Select Case x.Text.ToUpperInvariant()
            Case "DECLARE", "IF", "EXEC", "EXECUTE", "INSERT", "UPDATE", "DELETE"
                Return True
            Case "SET"      ' not the SET of an UPDATE
                Return Not cur(0).IsWord("UPDATE")
            Case "SELECT"   ' not INSERT .. SELECT, nor the SELECT after UNION [ALL]
                Dim p = cur(cur.Count - 1)
                Return Not (cur(0).IsWord("INSERT") OrElse p.IsWord("UNION") OrElse p.IsWord("ALL") OrElse p.IsWord("EXCEPT") OrElse p.IsWord("INTERSECT"))
        End Select
        Return False
    End Function

    ' One statement, by its first word.
    Private Sub Statement(st As List(Of Tok))
        Select Case If(st(0).Kind = TK.Word, st(0).Text.ToUpperInvariant(), "")
            Case "DECLARE"
                DeclareVars(st.GetRange(1, st.Count - 1))
            Case "SET"
                If st.Count > 3 AndAlso st(1).Kind = TK.Var AndAlso st(2).IsSym("=") Then       ' SET @v = expr
                    GetVar(st(1).Text).Value = Eval(st.GetRange(3, st.Count - 3))
                ElseIf st.Count > 2 AndAlso st(1).IsWord("NOCOUNT") Then                     ' SET NOCOUNT ON|OFF; other options are ignored
                    S.NoCount = st(2).IsWord("ON")
                End If
            Case "EXEC", "EXECUTE"
                Exec(st)
            Case "SELECT"
                If st.Count > 2 AndAlso st(1).Kind = TK.Var AndAlso st(2).IsSym("=") Then
                    SelectAssign(st)
                Else
                    Query(st)
                End If
            Case Else
                Query(st)
        End Select
    End Sub

    ' A statement for PostgreSQL: variables as literals, table variables as their temp tables, rewritten.
    Private Function PgText(t As List(Of Tok)) As String
        Dim r As New List(Of Tok)
        For Each x In t
            If x.Kind <> TK.Var Then
                r.Add(x)
            ElseIf Tables.ContainsKey(x.Text) Then
                r.Add(New Tok(TK.Word, Tables(x.Text), x.Sp))
            Else
                Dim lit = Lex(GetVar(x.Text).Literal())
                lit(0).Sp = x.Sp
                r.AddRange(lit)
            End If
        Next
        LastSql = Render(ToPg(r))
        Return LastSql
    End Function

    Private Function GetVar(name As String) As SqlVar
        If Not Vars.ContainsKey(name) Then Throw New Exception("Must declare the scalar variable """ & name & """.")
        Return Vars(name)
    End Function

    Private Function Pg(sql As String) As NpgsqlCommand
        Return New NpgsqlCommand(sql, S.Pg)
    End Function

    Private Shared Function Value(r As NpgsqlDataReader, i As Integer) As Object
        Return If(r.IsDBNull(i), Nothing, r.GetValue(i))
    End Function

    ' The value of an expression (Nothing for NULL).
    Private Function Eval(expr As List(Of Tok)) As Object
        Using c = Pg("SELECT " & PgText(expr))
            Dim v = c.ExecuteScalar()
            Return If(IsDBNull(v), Nothing, v)
        End Using
    End Function

    ' An IF condition: [NOT] EXISTS (..) [AND|OR ..], evaluated on PostgreSQL.
    Private Function Truth(cond As List(Of Tok)) As Boolean
        Return CInt(Eval(Build("CASE WHEN (", cond, ") THEN 1 ELSE 0 END"))) = 1
    End Function

    ' DECLARE @a type [= expr], @t TABLE (cols), ...
    Private Sub DeclareVars(t As List(Of Tok))
        For Each d In SplitTop(t, ",")
            Dim name = d(0).Text, k = 1
            If d(k).IsWord("AS") Then k += 1
            If d(k).IsWord("TABLE") Then
                Dim table = "tv_" & name.Substring(1).ToLowerInvariant()
                Dim cols = SplitTop(d.GetRange(k + 2, d.Count - k - 3), ",").Select(AddressOf ColumnDef)
                Pg("CREATE TEMP TABLE " & table & " (" & String.Join(", ", cols) & ")").ExecuteNonQuery()
                Tables(name) = table
            Else
                Dim eq = d.FindIndex(Function(x) x.IsSym("="))
                Vars(name) = New SqlVar With {.Type = PgType(d.GetRange(k, If(eq < 0, d.Count, eq) - k))}
                If eq > 0 Then Vars(name).Value = Eval(d.GetRange(eq + 1, d.Count - eq - 1))
            End If
        Next
    End Sub

    ' A table variable's column "name type [(n)] constraints" with the type in PostgreSQL's terms.
    Private Function ColumnDef(c As List(Of Tok)) As String
        If c(0).IsWord("PRIMARY") OrElse c(0).IsWord("UNIQUE") OrElse c(0).IsWord("CONSTRAINT") Then Return Render(c)
        Dim e = If(c.Count > 2 AndAlso c(2).IsSym("("), CloseOf(c, 2), 1)
        Return c(0).Text & " " & PgType(c.GetRange(1, e)) & " " & Render(c.Skip(e + 1))
    End Function

    ' SELECT @v = expr [, @w = expr] [FROM ...]: one query gives every row, and each assignment runs per row
    ' as SQL Server does. Self-referencing accumulation is folded here: "@v + x" and "COALESCE(@v + s, d) + x"
    ' (x, s and d come from PostgreSQL per row); other expressions just take the last row's value.
    Private Sub SelectAssign(st As List(Of Tok))
        Dim f = IndexTop(st, "FROM", 1)
        Dim cols As New List(Of List(Of Tok)), plan As New List(Of (v As SqlVar, kind As Integer))
        For Each item In SplitTop(st.GetRange(1, If(f < 0, st.Count, f) - 1), ",")
            Dim target = item(0).Text, expr = item.GetRange(2, item.Count - 2)
            Dim terms = SplitTop(expr, "+")
            Dim rest = If(terms.Count > 1, JoinTop(terms.Skip(1), "+"), Lex("''"))
            Dim head = terms(0)
            If head.Count = 1 AndAlso String.Equals(head(0).Text, target, StringComparison.OrdinalIgnoreCase) Then
                plan.Add((GetVar(target), 1))                       ' @v + x
                cols.Add(rest)
            ElseIf SelfCoalesce(head, target) IsNot Nothing Then
                Dim args = SelfCoalesce(head, target)
                plan.Add((GetVar(target), 2))                       ' COALESCE(@v + s, d) + x
                cols.Add(JoinTop(SplitTop(args(0), "+").Skip(1), "+")) : cols.Add(args(1)) : cols.Add(rest)
            Else
                plan.Add((GetVar(target), 0))                       ' plain value
                cols.Add(expr)
            End If
        Next
        Dim q = Build("SELECT ", JoinTop(cols, ","), If(f < 0, New List(Of Tok), st.GetRange(f, st.Count - f)))
        Using c = Pg(PgText(q)), r = c.ExecuteReader()
            While r.Read()
                Dim k = 0
                For Each p In plan
                    Select Case p.kind
                        Case 0
                            p.v.Value = Value(r, k) : k += 1
                        Case 1
                            p.v.Value = Cat(p.v.Value, Value(r, k)) : k += 1
                        Case 2
                            Dim pre = If(p.v.Value Is Nothing OrElse Value(r, k) Is Nothing, Value(r, k + 1), Cat(p.v.Value, Value(r, k)))
                            p.v.Value = Cat(pre, Value(r, k + 2)) : k += 3
                    End Select
                Next
            End While
        End Using
    End Sub

    ' The two arguments of "COALESCE(@v + s, d)" (or ISNULL), or Nothing when head is not of that shape.
    Private Shared Function SelfCoalesce(head As List(Of Tok), target As String) As List(Of List(Of Tok))
        If head.Count < 4 OrElse Not (head(0).IsWord("COALESCE") OrElse head(0).IsWord("ISNULL")) OrElse CloseOf(head, 1) <> head.Count - 1 Then Return Nothing
        Dim args = SplitTop(head.GetRange(2, head.Count - 3), ",")
        Dim inner = SplitTop(args(0), "+")
        If args.Count <> 2 OrElse inner.Count < 2 OrElse inner(0).Count <> 1 OrElse Not String.Equals(inner(0)(0).Text, target, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return args
    End Function

    ' String + under SQL Server: NULL if either side is NULL.
    Private Shared Function Cat(a As Object, b As Object) As Object
        If a Is Nothing OrElse b Is Nothing Then Return Nothing
        Return Convert.ToString(a, CultureInfo.InvariantCulture) & Convert.ToString(b, CultureInfo.InvariantCulture)
    End Function

    ' EXEC[UTE] [dbo.]proc arg, @name = arg, @v OUTPUT, ...  ->  SELECT * FROM proc(arg, name => arg, ...).
    ' OUTPUT variables take the INOUT results (by parameter name when named, else in order); without
    ' OUTPUT arguments a non-NULL integer result is the statement's rows affected. No result set is sent.
    Private Sub Exec(st As List(Of Tok))
        Dim i = 1
        While i + 2 < st.Count AndAlso st(i + 1).IsSym(".") : i += 2 : End While
        Dim name = st(i).Text
        Dim args As New List(Of String), outs As New List(Of (v As SqlVar, param As String))
        If i + 1 < st.Count Then
            For Each a In SplitTop(st.GetRange(i + 1, st.Count - i - 1), ",")
                Dim param As String = Nothing
                If a.Count > 2 AndAlso a(0).Kind = TK.Var AndAlso a(1).IsSym("=") Then
                    param = a(0).Text.Substring(1)
                    a = a.GetRange(2, a.Count - 2)
                End If
                Dim isOut = a(a.Count - 1).IsWord("OUTPUT") OrElse a(a.Count - 1).IsWord("OUT")
                If isOut Then a = a.GetRange(0, a.Count - 1)
                Dim lit As String
                If a.Count = 1 AndAlso a(0).Kind = TK.Var Then
                    lit = GetVar(a(0).Text).ArgLiteral()
                    If isOut Then outs.Add((GetVar(a(0).Text), param))
                Else
                    lit = PgText(a)
                End If
                args.Add(If(param Is Nothing, "", param & " => ") & lit)
            Next
        End If
        LastSql = "SELECT * FROM " & name & "(" & String.Join(", ", args) & ")"
        Using c = Pg(LastSql), r = c.ExecuteReader()
            If Not r.Read() Then Return
            If outs.Count > 0 Then
                For k = 0 To outs.Count - 1
                    outs(k).v.Value = Value(r, If(outs(k).param Is Nothing, k, r.GetOrdinal(outs(k).param)))
                Next
            ElseIf r.FieldCount = 1 AndAlso (TypeOf Value(r, 0) Is Integer OrElse TypeOf Value(r, 0) Is Long) Then
                S.Out.Done(&H1 Or If(S.NoCount, 0, &H10), &HE0, CLng(Value(r, 0)))
            End If
        End Using
    End Sub

    ' Any other statement: run it; a result set goes to the client (DONE without a count, so it never adds
    ' to ExecuteNonQuery), INSERT/UPDATE/DELETE send their rows affected.
    Private Sub Query(st As List(Of Tok))
        Using c = Pg(PgText(st)), r = c.ExecuteReader()
            If r.FieldCount > 0 Then
                S.Out.ResultSet(r, Spelling(st))
            Else
                Dim cmd = 0
                If st(0).IsWord("INSERT") Then cmd = &HC3
                If st(0).IsWord("DELETE") Then cmd = &HC4
                If st(0).IsWord("UPDATE") Then cmd = &HC5
                If cmd <> 0 Then S.Out.Done(&H1 Or If(S.NoCount, 0, &H10), cmd, r.RecordsAffected)
            End If
        End Using
    End Sub

    ' Result column names as the statement spelled them: PostgreSQL lower-cases unquoted names, so each
    ' is looked up by lower case among the aliases after AS, then among all words of the statement, then
    ' among the names in db/ (for SELECT *). Unnamed columns ("?column?") get no name, as in SQL Server.
    Private Shared Function Spelling(st As List(Of Tok)) As Func(Of String, String)
        Dim names As New Dictionary(Of String, String)
        For pass = 1 To 2
            For i = 0 To st.Count - 1
                If st(i).Kind = TK.Word AndAlso (pass = 2 OrElse (i > 0 AndAlso st(i - 1).IsWord("AS"))) Then
                    names.TryAdd(st(i).Text.ToLowerInvariant(), st(i).Text)
                End If
            Next
        Next
        Return Function(n)
                   If n = "?column?" Then Return ""
                   If n <> n.ToLowerInvariant() Then Return n
                   If names.ContainsKey(n) Then Return names(n)
                   If DbWords.ContainsKey(n) Then Return DbWords(n)
                   Return n
               End Function
    End Function

End Class
