' A stand-in for SQL Server for this project's own code: the T-SQL rewriter. It splits a batch into
' statements the way SQL Server does (no separators needed) and turns each T-SQL statement that
' 002_ValdeNorDB and 004_cam send into PostgreSQL 15 SQL. It knows only the constructs that code
' uses (see ../../../shared/notes/tsql.md); anything else goes through unchanged.
Imports System.Text
Imports System.Text.RegularExpressions

Public Enum K
    Word    ' identifier or keyword; Q when it was [bracketed] or "quoted"
    Str     ' string literal, Text without the quotes (an N prefix is dropped)
    Num
    Param   ' @name
    Op
End Enum

Public Class Tok
    Public Kind As K
    Public Text As String
    Public Q As Boolean
    Public Sub New(ByVal Kind As K, ByVal Text As String, Optional ByVal Q As Boolean = False)
        Me.Kind = Kind : Me.Text = Text : Me.Q = Q
    End Sub
    ''' <summary>An unquoted keyword (or name) spelled Word, any case.</summary>
    Public Function IsW(ByVal ParamArray Words() As String) As Boolean
        If Kind <> K.Word OrElse Q Then Return False
        For Each w As String In Words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    Public Function IsOp(ByVal s As String) As Boolean
        Return Kind = K.Op AndAlso Text = s
    End Function
End Class

''' <summary>What a statement turns into: PostgreSQL text and, for a query, the column names SQL
''' Server would give (Nothing where the name comes from the table's DDL or is unknown).</summary>
Public Class Rewritten
    Public Sql As String
    Public Names As List(Of String)          ' by position; "" for an unnamed expression
    Public ColRefs As List(Of String)        ' by position; a plain column reference's name
    Public Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
End Class

Public Module TSql
    ReadOnly TimeOnly As New Regex("^\s*\d{1,2}:\d{2}(:\d{2}(\.\d+)?)?\s*$")
    ReadOnly PgReserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "all", "analyse", "analyze", "and", "any", "array", "as", "asc", "both", "case", "cast", "check", "collate", "column",
        "constraint", "create", "default", "desc", "distinct", "do", "else", "end", "except", "false", "fetch", "for",
        "foreign", "from", "grant", "group", "having", "in", "initially", "intersect", "into", "leading", "limit", "not",
        "null", "offset", "on", "only", "or", "order", "placing", "primary", "references", "returning", "select", "some",
        "symmetric", "table", "then", "to", "trailing", "true", "union", "unique", "user", "using", "when", "where", "window", "with"}

    ' ---------------------------------------------------------------- lexer

    Public Function Lex(ByVal s As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i As Integer = 0
        Dim n As Integer = s.Length
        While i < n
            Dim c As Char = s(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso s(i + 1) = "-"c Then
                While i < n AndAlso s(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                Dim e As Integer = s.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso s(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                r.Add(New Tok(K.Str, Quoted(s, i, "'"c)))
            ElseIf c = "["c Then
                r.Add(New Tok(K.Word, Quoted(s, i, "]"c), True))
            ElseIf c = """"c Then
                r.Add(New Tok(K.Word, Quoted(s, i, """"c), True))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(s(i + 1))) Then
                Dim st As Integer = i
                While i < n AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                If i + 1 < n AndAlso (s(i) = "e"c OrElse s(i) = "E"c) AndAlso (Char.IsDigit(s(i + 1)) OrElse ((s(i + 1) = "-"c OrElse s(i + 1) = "+"c) AndAlso i + 2 < n AndAlso Char.IsDigit(s(i + 2)))) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(s(i)) : i += 1 : End While
                End If
                r.Add(New Tok(K.Num, s.Substring(st, i - st)))
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim st As Integer = i
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c OrElse s(i) = "@"c OrElse s(i) = "#"c OrElse s(i) = "$"c) : i += 1 : End While
                r.Add(New Tok(If(c = "@"c, K.Param, K.Word), s.Substring(st, i - st)))
            Else
                Dim two As String = If(i + 1 < n, s.Substring(i, 2), "")
                If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" OrElse two = "||" OrElse two = "::" Then
                    r.Add(New Tok(K.Op, two)) : i += 2
                Else
                    r.Add(New Tok(K.Op, c.ToString())) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    ''' <summary>Reads a quoted run starting at s(i) (the opening quote), where a doubled closing
    ''' quote stands for itself; leaves i after the closing quote.</summary>
    Private Function Quoted(ByVal s As String, ByRef i As Integer, ByVal close As Char) As String
        Dim sb As New StringBuilder
        i += 1
        While i < s.Length
            If s(i) = close Then
                If i + 1 < s.Length AndAlso s(i + 1) = close Then
                    sb.Append(close) : i += 2 : Continue While
                End If
                i += 1
                Return sb.ToString()
            End If
            sb.Append(s(i)) : i += 1
        End While
        Return sb.ToString()
    End Function

    Public Function Emit(ByVal t As List(Of Tok)) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To t.Count - 1
            Dim x As Tok = t(i)
            If i > 0 AndAlso Not (x.IsOp(".") OrElse x.IsOp(",") OrElse x.IsOp(")") OrElse t(i - 1).IsOp(".") OrElse t(i - 1).IsOp("(")) Then sb.Append(" "c)
            Select Case x.Kind
                Case K.Str : sb.Append("'"c).Append(x.Text.Replace("'", "''")).Append("'"c)
                Case K.Word : sb.Append(Ident(x))
                Case Else : sb.Append(x.Text)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>A [bracketed] name becomes a plain one, so PostgreSQL folds it like every other.</summary>
    Private Function Ident(ByVal x As Tok) As String
        If Not x.Q Then Return x.Text
        Dim plain As Boolean = x.Text.Length > 0 AndAlso Not Char.IsDigit(x.Text(0))
        For Each c As Char In x.Text
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then plain = False
        Next
        If plain AndAlso Not PgReserved.Contains(x.Text) Then Return x.Text
        Return """" & If(plain, x.Text.ToLowerInvariant(), x.Text).Replace("""", """""") & """"
    End Function

    ' ---------------------------------------------------------------- batches

    ''' <summary>Splits a batch into statements: at ";" and where a new statement's keyword
    ''' starts at the outer level, as SQL Server reads "...)INSERT INTO ..." or "use [x] exec ...".</summary>
    Public Function Split(ByVal t As List(Of Tok)) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth As Integer = 0
        For i As Integer = 0 To t.Count - 1
            Dim x As Tok = t(i)
            If depth = 0 AndAlso x.IsOp(";") Then
                If cur.Count > 0 Then r.Add(cur)
                cur = New List(Of Tok)
                Continue For
            End If
            If depth = 0 AndAlso cur.Count > 0 AndAlso Starts(t, i, cur) Then
                r.Add(cur)
                cur = New List(Of Tok)
            End If
            If x.IsOp("(") Then depth += 1
            If x.IsOp(")") Then depth = Math.Max(0, depth - 1)
            cur.Add(x)
        Next
        If cur.Count > 0 Then r.Add(cur)
        Return r
    End Function

    Private Function Starts(ByVal t As List(Of Tok), ByVal i As Integer, ByVal cur As List(Of Tok)) As Boolean
        Dim x As Tok = t(i)
        Dim prev As Tok = cur(cur.Count - 1)
        Dim nxt As Tok = If(i + 1 < t.Count, t(i + 1), New Tok(K.Op, ""))
        If x.IsW("INSERT", "USE", "EXEC", "EXECUTE", "TRUNCATE", "COMMIT") Then Return True
        If x.IsW("ROLLBACK") Then Return Not prev.IsW("ON")
        If x.IsW("UPDATE", "DELETE") Then Return Not prev.IsW("ON", "FOR")
        If x.IsW("BEGIN") Then Return nxt.IsW("TRAN", "TRANSACTION")
        If x.IsW("CREATE", "ALTER", "DROP") Then
            Return nxt.IsW("TABLE", "DATABASE", "INDEX", "UNIQUE", "CLUSTERED", "NONCLUSTERED", "VIEW", "PROCEDURE", "PROC",
                           "FUNCTION", "TRIGGER", "LOGIN", "USER", "ROLE", "SCHEMA")
        End If
        If x.IsW("SELECT") Then
            If prev.IsW("UNION", "ALL", "EXCEPT", "INTERSECT", "AS") Then Return False
            If cur(0).IsW("INSERT") Then
                For Each y As Tok In cur
                    If y.IsW("VALUES") Then Return True
                Next
                Return False
            End If
            Return True
        End If
        Return False
    End Function

    ' ---------------------------------------------------------------- helpers on token lists

    ''' <summary>Index of the ")" that closes the "(" at t(i).</summary>
    Public Function Close(ByVal t As List(Of Tok), ByVal i As Integer) As Integer
        Dim d As Integer = 0
        For j As Integer = i To t.Count - 1
            If t(j).IsOp("(") Then d += 1
            If t(j).IsOp(")") Then
                d -= 1
                If d = 0 Then Return j
            End If
        Next
        Return t.Count - 1
    End Function

    ''' <summary>The comma-separated parts of t(a..b) at the outer level, as index ranges.</summary>
    Private Function Parts(ByVal t As List(Of Tok), ByVal a As Integer, ByVal b As Integer) As List(Of Integer())
        Dim r As New List(Of Integer())
        Dim d As Integer = 0
        Dim st As Integer = a
        For j As Integer = a To b
            If t(j).IsOp("(") Then d += 1
            If t(j).IsOp(")") Then d -= 1
            If d = 0 AndAlso t(j).IsOp(",") Then
                r.Add(New Integer() {st, j - 1}) : st = j + 1
            End If
        Next
        If st <= b Then r.Add(New Integer() {st, b})
        Return r
    End Function

    ''' <summary>Where the level that t(i) is on ends: before the ")" closing it, or the end.</summary>
    Private Function LevelEnd(ByVal t As List(Of Tok), ByVal i As Integer) As Integer
        Dim d As Integer = 0
        For j As Integer = i To t.Count - 1
            If t(j).IsOp("(") Then d += 1
            If t(j).IsOp(")") Then
                If d = 0 Then Return j - 1
                d -= 1
            End If
        Next
        Return t.Count - 1
    End Function

    Private Function W(ByVal s As String) As Tok
        Return New Tok(K.Word, s)
    End Function

    ' ---------------------------------------------------------------- statements

    ''' <summary>Rewrites one T-SQL statement. Types gives the kind of each table.column of the
    ''' database ("d" datetime, "n" number), for literals written into them.</summary>
    Public Function Rewrite(ByVal src As List(Of Tok), ByVal Types As Dictionary(Of String, Char)) As Rewritten
        Dim t As New List(Of Tok)(src)
        Dim r As New Rewritten
        For Each x As Tok In src
            If x.Kind = K.Word AndAlso Not r.Words.ContainsKey(x.Text) Then r.Words(x.Text) = x.Text
        Next
        ' Words that mean nothing to PostgreSQL: dbo., ON [PRIMARY], CLUSTERED, FILLFACTOR, COLLATE.
        Dim i As Integer = 0
        While i < t.Count
            Dim nx As Tok = If(i + 1 < t.Count, t(i + 1), New Tok(K.Op, ""))
            If t(i).Kind = K.Word AndAlso String.Equals(t(i).Text, "dbo", StringComparison.OrdinalIgnoreCase) AndAlso nx.IsOp(".") Then
                t.RemoveRange(i, 2)
            ElseIf t(i).IsW("ON") AndAlso nx.Q AndAlso nx.Text.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) Then
                t.RemoveRange(i, 2)
            ElseIf t(i).IsW("CLUSTERED", "NONCLUSTERED") Then
                t.RemoveAt(i)
            ElseIf t(i).IsW("WITH") AndAlso nx.IsW("FILLFACTOR") AndAlso i + 3 < t.Count Then
                t.RemoveRange(i, 4)
            ElseIf t(i).IsW("COLLATE") AndAlso i + 1 < t.Count Then
                t.RemoveRange(i, 2)
            Else
                i += 1
            End If
        End While
        If t.Count = 0 Then r.Sql = "" : Return r

        If t(0).IsW("CREATE") AndAlso t.Count > 1 AndAlso t(1).IsW("TABLE") Then
            ColumnTypes(t)
        ElseIf t(0).IsW("ALTER") AndAlso t.Count > 1 AndAlso t(1).IsW("TABLE") Then
            AddDefaults(t)
        ElseIf t(0).IsW("SELECT", "INSERT", "UPDATE", "DELETE") Then
            Functions(t)
            If t(0).IsW("INSERT", "UPDATE") Then Literals(t, Types)
            If t(0).IsW("SELECT") Then SelectNames(t, r)
            Dim limit As String = Top(t)
            OrderBy(t)
            If t(0).IsW("SELECT") AndAlso r.Names IsNot Nothing Then OrderSets(t, r.Names.Count)
            If limit IsNot Nothing Then t.Add(W("LIMIT")) : t.Add(New Tok(K.Num, limit))
        End If
        r.Sql = Emit(t)
        Return r
    End Function

    ''' <summary>CREATE TABLE: SQL Server column types to PostgreSQL ones. Strings compare without
    ''' case (citext), as under SQL_Latin1_General_CP1_CI_AS; bit stays 0/1 but is sent as bit.</summary>
    Private Sub ColumnTypes(ByVal t As List(Of Tok))
        Dim open As Integer = t.FindIndex(Function(x) x.IsOp("("))
        If open < 0 Then Return
        Dim cols As List(Of Integer()) = Parts(t, open + 1, Close(t, open) - 1)
        For p As Integer = cols.Count - 1 To 0 Step -1
            Dim a As Integer = cols(p)(0)
            If a + 1 > cols(p)(1) OrElse t(a).IsW("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then Continue For
            Dim ty As Tok = t(a + 1)
            Dim hasLen As Boolean = a + 2 <= cols(p)(1) AndAlso t(a + 2).IsOp("(")
            Select Case ty.Text.ToLowerInvariant()
                Case "nvarchar", "varchar", "ntext", "text", "sysname"
                    If hasLen Then t.RemoveRange(a + 2, Close(t, a + 2) - a - 1)
                    t(a + 1) = W("citext")
                Case "nchar", "char" : t(a + 1) = W("char")
                Case "bit" : t(a + 1) = W("tsql_bit")
                Case "datetime", "smalldatetime" : t(a + 1) = W("tsql_datetime")
                Case "float" : t(a + 1) = W("float8")
                Case Else : t(a + 1) = W(ty.Text)
            End Select
        Next
    End Sub

    ''' <summary>ALTER TABLE t ADD CONSTRAINT c DEFAULT (x) FOR col [, ...] sets column defaults.</summary>
    Private Sub AddDefaults(ByVal t As List(Of Tok))
        Dim add As Integer = t.FindIndex(Function(x) x.IsW("ADD"))
        If add < 0 OrElse add + 3 >= t.Count OrElse Not t(add + 1).IsW("CONSTRAINT") OrElse Not t(add + 3).IsW("DEFAULT") Then Return
        Dim outp As New List(Of Tok)(t.GetRange(0, add))
        For Each p As Integer() In Parts(t, add + 1, t.Count - 1)
            Dim f As Integer = -1
            For j As Integer = p(0) To p(1)
                If t(j).IsW("FOR") Then f = j
            Next
            If f < 0 OrElse Not t(p(0) + 2).IsW("DEFAULT") Then Return
            If outp.Count > add Then outp.Add(New Tok(K.Op, ","))
            outp.AddRange({W("ALTER"), W("COLUMN"), t(f + 1), W("SET"), W("DEFAULT")})
            outp.AddRange(t.GetRange(p(0) + 3, f - p(0) - 3))
        Next
        t.Clear() : t.AddRange(outp)
    End Sub

    ''' <summary>ISNULL, CHAR(n), CONVERT(type, x[, 120]), CAST types, and LIKE (case-insensitive,
    ''' with no escape character, as in T-SQL).</summary>
    Private Sub Functions(ByVal t As List(Of Tok))
        For i As Integer = t.Count - 2 To 0 Step -1
            If Not t(i + 1).IsOp("(") Then Continue For
            If t(i).IsW("ISNULL") Then
                t(i) = W("COALESCE")
            ElseIf t(i).IsW("CHAR") AndAlso Not (i > 0 AndAlso t(i - 1).IsW("AS")) AndAlso Not (i > 1 AndAlso t(i - 2).IsW("CONVERT")) Then
                t(i) = W("chr")
            ElseIf t(i).IsW("CONVERT") Then
                Dim e As Integer = Close(t, i + 1)
                Dim args As List(Of Integer()) = Parts(t, i + 2, e - 1)
                If args.Count < 2 Then Continue For
                Dim ty As List(Of Tok) = t.GetRange(args(0)(0), args(0)(1) - args(0)(0) + 1)
                Dim x As List(Of Tok) = t.GetRange(args(1)(0), args(1)(1) - args(1)(0) + 1)
                Dim style As String = If(args.Count > 2, t(args(2)(0)).Text, "")
                Dim o As New List(Of Tok) From {W("CAST"), New Tok(K.Op, "(")}
                If style = "120" OrElse style = "20" OrElse style = "121" Then
                    o.AddRange({W("to_char"), New Tok(K.Op, "(")})
                    o.AddRange(x)
                    o.AddRange({New Tok(K.Op, ","), New Tok(K.Str, "YYYY-MM-DD HH24:MI:SS"), New Tok(K.Op, ")")})
                Else
                    o.AddRange(x)
                End If
                o.Add(W("AS"))
                o.AddRange(ty)
                o.Add(New Tok(K.Op, ")"))
                t.RemoveRange(i, e - i + 1)
                t.InsertRange(i, o)
            End If
        Next
        For i As Integer = t.Count - 1 To 1 Step -1
            If t(i - 1).IsW("AS") AndAlso t(i).IsW("NVARCHAR", "NCHAR", "DATETIME") Then
                t(i) = W(If(t(i).IsW("DATETIME"), "timestamp(3)", t(i).Text.Substring(1)))
            End If
        Next
        For i As Integer = t.Count - 1 To 0 Step -1
            If Not t(i).IsW("LIKE") Then Continue For
            t(i) = W("ILIKE")
            Dim e As Integer = Operand(t, i + 1)
            While e + 1 < t.Count AndAlso (t(e + 1).IsOp("+") OrElse t(e + 1).IsOp("||"))
                e = Operand(t, e + 2)
            End While
            If e + 1 >= t.Count OrElse Not t(e + 1).IsW("ESCAPE") Then t.InsertRange(e + 1, {W("ESCAPE"), New Tok(K.Str, "")})
        Next
    End Sub

    ''' <summary>The last index of the simple operand that starts at t(i): a literal, a name (a.b),
    ''' a call or a parenthesised expression.</summary>
    Private Function Operand(ByVal t As List(Of Tok), ByVal i As Integer) As Integer
        If i >= t.Count Then Return t.Count - 1
        If t(i).IsOp("(") Then Return Close(t, i)
        If t(i).Kind = K.Word AndAlso i + 1 < t.Count AndAlso t(i + 1).IsOp("(") Then Return Close(t, i + 1)
        While i + 2 < t.Count AndAlso t(i + 1).IsOp(".") : i += 2 : End While
        Return i
    End Function

    ''' <summary>Literals written into a column of INSERT or UPDATE, converted as SQL Server does:
    ''' a time alone ('13:45') into datetime is that time on 1900-01-01; a blank into a number is 0.</summary>
    Private Sub Literals(ByVal t As List(Of Tok), ByVal Types As Dictionary(Of String, Char))
        If Types Is Nothing OrElse t.Count < 4 Then Return
        Dim table As String = If(t(0).IsW("UPDATE"), t(1).Text, If(t(1).IsW("INTO"), t(2).Text, t(1).Text))
        If t(0).IsW("UPDATE") Then
            For i As Integer = 4 To t.Count - 1
                If t(i).Kind = K.Str AndAlso t(i - 1).IsOp("=") AndAlso t(i - 2).Kind = K.Word Then t(i) = Fix(Types, table, t(i - 2).Text, t(i))
            Next
            Return
        End If
        Dim c As Integer = t.FindIndex(Function(x) x.IsOp("("))
        Dim v As Integer = t.FindIndex(Function(x) x.IsW("VALUES"))
        If c < 0 OrElse v < c OrElse v + 1 >= t.Count OrElse Not t(v + 1).IsOp("(") Then Return
        Dim cols As List(Of Integer()) = Parts(t, c + 1, Close(t, c) - 1)
        Dim vals As List(Of Integer()) = Parts(t, v + 2, Close(t, v + 1) - 1)
        For j As Integer = 0 To Math.Min(cols.Count, vals.Count) - 1
            If vals(j)(0) = vals(j)(1) AndAlso t(vals(j)(0)).Kind = K.Str Then t(vals(j)(0)) = Fix(Types, table, t(cols(j)(1)).Text, t(vals(j)(0)))
        Next
    End Sub

    Private Function Fix(ByVal Types As Dictionary(Of String, Char), ByVal Table As String, ByVal Col As String, ByVal x As Tok) As Tok
        Dim kind As Char
        If Not Types.TryGetValue(Table & "." & Col, kind) Then Return x
        If kind = "d"c AndAlso TimeOnly.IsMatch(x.Text) Then Return New Tok(K.Str, "1900-01-01 " & x.Text.Trim())
        If kind = "n"c AndAlso x.Text.Trim() = "" Then Return New Tok(K.Num, "0")
        Return x
    End Function

    ''' <summary>SELECT [DISTINCT] TOP n: removes it; returns n for a LIMIT at the end (outer
    ''' query), or puts the LIMIT at the end of its subquery.</summary>
    Private Function Top(ByVal t As List(Of Tok)) As String
        Dim outer As String = Nothing
        For i As Integer = t.Count - 2 To 0 Step -1
            If Not t(i).IsW("SELECT") Then Continue For
            Dim j As Integer = i + 1
            If t(j).IsW("DISTINCT", "ALL") Then j += 1
            If j + 1 >= t.Count OrElse Not t(j).IsW("TOP") Then Continue For
            Dim n As String = t(j + 1).Text
            Dim len As Integer = 2
            If t(j + 1).IsOp("(") Then n = t(j + 2).Text : len = 4
            t.RemoveRange(j, len)
            Dim e As Integer = LevelEnd(t, i)
            If e = t.Count - 1 AndAlso Depth(t, i) = 0 Then
                outer = n
            Else
                t.InsertRange(e + 1, {W("LIMIT"), New Tok(K.Num, n)})
            End If
        Next
        Return outer
    End Function

    Private Function Depth(ByVal t As List(Of Tok), ByVal i As Integer) As Integer
        Dim d As Integer = 0
        For j As Integer = 0 To i - 1
            If t(j).IsOp("(") Then d += 1
            If t(j).IsOp(")") Then d -= 1
        Next
        Return d
    End Function

    ''' <summary>SQL Server sorts NULL first going up and last going down; PostgreSQL the other way.</summary>
    Private Sub OrderBy(ByVal t As List(Of Tok))
        For i As Integer = t.Count - 2 To 0 Step -1
            If Not (t(i).IsW("ORDER") AndAlso t(i + 1).IsW("BY")) Then Continue For
            Dim e As Integer = LevelEnd(t, i)
            Dim d As Integer = 0
            For j As Integer = i + 2 To e
                If t(j).IsOp("(") Then d += 1
                If t(j).IsOp(")") Then d -= 1
                If d = 0 AndAlso t(j).IsW("LIMIT", "OFFSET", "FOR", "OPTION") Then e = j - 1 : Exit For
            Next
            Dim items As List(Of Integer()) = Parts(t, i + 2, e)
            For p As Integer = items.Count - 1 To 0 Step -1
                Dim last As Tok = t(items(p)(1))
                If last.IsW("FIRST", "LAST") Then Continue For
                t.InsertRange(items(p)(1) + 1, {W("NULLS"), W(If(last.IsW("DESC"), "LAST", "FIRST"))})
            Next
        Next
    End Sub

    ''' <summary>SQL Server hands back DISTINCT and UNION results sorted; PostgreSQL in hash order.</summary>
    Private Sub OrderSets(ByVal t As List(Of Tok), ByVal Columns As Integer)
        Dim d As Integer = 0
        Dim sets As Boolean = t.Count > 1 AndAlso t(1).IsW("DISTINCT")
        For Each x As Tok In t
            If x.IsOp("(") Then d += 1
            If x.IsOp(")") Then d -= 1
            If d = 0 AndAlso x.IsW("ORDER") Then Return
            If d = 0 AndAlso x.IsW("UNION", "EXCEPT", "INTERSECT") Then sets = True
        Next
        If Not sets OrElse Columns = 0 Then Return
        t.AddRange({W("ORDER"), W("BY")})
        For c As Integer = 1 To Columns
            If c > 1 Then t.Add(New Tok(K.Op, ","))
            t.AddRange({New Tok(K.Num, c.ToString()), W("NULLS"), W("FIRST")})
        Next
    End Sub

    ''' <summary>The names SQL Server gives the columns of a query, from its first select list:
    ''' an alias as written, a column's own name, or none for an expression.</summary>
    Private Sub SelectNames(ByVal t As List(Of Tok), ByVal r As Rewritten)
        For i As Integer = 0 To t.Count - 2
            If t(i).IsW("AS") AndAlso t(i + 1).Kind = K.Word Then r.Aliases(t(i + 1).Text) = t(i + 1).Text
        Next
        Dim a As Integer = 1
        If t.Count > 1 AndAlso t(1).IsW("DISTINCT", "ALL") Then a = 2
        If a < t.Count AndAlso t(a).IsW("TOP") Then a += If(t(a + 1).IsOp("("), 4, 2)
        Dim b As Integer = t.Count - 1
        Dim d As Integer = 0
        For j As Integer = a To t.Count - 1
            If t(j).IsOp("(") Then d += 1
            If t(j).IsOp(")") Then d -= 1
            If d = 0 AndAlso t(j).IsW("FROM", "WHERE", "UNION", "ORDER", "GROUP", "HAVING", "INTO", "EXCEPT", "INTERSECT") Then b = j - 1 : Exit For
        Next
        Dim names As New List(Of String)
        Dim refs As New List(Of String)
        For Each p As Integer() In Parts(t, a, b)
            Dim f As Tok = t(p(0))
            Dim l As Tok = t(p(1))
            If l.IsOp("*") Then Return
            If p(1) > p(0) AndAlso t(p(1) - 1).IsW("AS") Then
                names.Add(l.Text) : refs.Add(Nothing)
            Else
                Dim colref As Boolean = f.Kind = K.Word AndAlso Not f.IsW("NULL", "CASE")
                For j As Integer = p(0) + 1 To p(1)
                    If Not (t(j).IsOp(".") OrElse (t(j).Kind = K.Word AndAlso t(j - 1).IsOp("."))) Then colref = False
                Next
                If colref Then
                    names.Add(Nothing) : refs.Add(l.Text)
                ElseIf p(1) > p(0) AndAlso l.Kind = K.Word AndAlso Not l.IsW("END", "NULL") AndAlso Not t(p(1) - 1).IsOp(".") AndAlso
                       (t(p(1) - 1).IsOp(")") OrElse t(p(1) - 1).Kind = K.Word OrElse t(p(1) - 1).Kind = K.Str OrElse t(p(1) - 1).Kind = K.Num) Then
                    names.Add(l.Text) : refs.Add(Nothing)    ' expression followed by a bare alias
                Else
                    names.Add("") : refs.Add(Nothing)
                End If
            End If
        Next
        r.Names = names
        r.ColRefs = refs
    End Sub
End Module
