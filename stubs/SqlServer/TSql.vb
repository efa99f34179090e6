' Turns the T-SQL this project writes into SQL that SQLite runs: a small tokenizer,
' a statement splitter and a one-pass rewriter (see Rewrite for the list of forms).
Option Strict On
Imports System.Text

Friend Enum TokKind
    Word    ' keyword or identifier; also [bracketed] and "quoted" identifiers
    Str     ' 'string' (an N prefix is dropped)
    Num
    Param   ' @name or @@name
    Op
End Enum

Friend Class Token
    Public Kind As TokKind
    Public Text As String
    Public Pre As String    ' whitespace before the token (comments become a space)

    Public Sub New(kind As TokKind, text As String, Optional pre As String = " ")
        Me.Kind = kind : Me.Text = text : Me.Pre = pre
    End Sub

    ' The identifier without its [ ] or " ".
    Public ReadOnly Property Name As String
        Get
            If Kind = TokKind.Word AndAlso Text.Length >= 2 AndAlso (Text(0) = "["c OrElse Text(0) = """"c) Then
                Return Text.Substring(1, Text.Length - 2)
            End If
            Return Text
        End Get
    End Property

    ' An unquoted word equal to w, in any case.
    Public Function IsWord(w As String) As Boolean
        Return Kind = TokKind.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsOp(o As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = o
    End Function
End Class

' One statement ready for SQLite.
Friend Class Statement
    Public Sql As String
    Public Verb As String = ""              ' first keyword, upper case (SELECT, INSERT, SET, ...)
    Public InsertTable As String            ' target table of an INSERT
    Public ReadOnly Params As New Dictionary(Of String, String)   ' lower-case name -> name as written
    Public UsesIdentity As Boolean          ' @@IDENTITY appears (bound as @__identity)
    Public ReadOnly IdentityAliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
End Class

Friend Module TSql
    Public Const IdentityParam As String = "@__identity"
    ' GETDATE(): local time in the text form every DATETIME value is stored in.
    Private Const NowSql As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private ReadOnly TextTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From
        {"NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT", "SYSNAME"}

    Private Function IsIdentChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c OrElse c = "@"c
    End Function

    Public Function Tokenize(sql As String) As List(Of Token)
        Dim toks As New List(Of Token)
        Dim pre As New StringBuilder()
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                pre.Append(c) : i += 1 : Continue While
            End If
            If c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> ChrW(10) : i += 1 : End While
                pre.Append(" "c) : Continue While
            End If
            If c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2) : pre.Append(" "c) : Continue While
            End If
            Dim start = i
            Dim kind As TokKind
            ' An N prefix is dropped here, so later code cannot tell N'..' from '..'; in SQL
            ' Server the prefix makes the literal nvarchar rather than varchar.
            If c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : start = i
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then i += 2 : Continue While
                        Exit While
                    End If
                    i += 1
                End While
                i += 1
                kind = TokKind.Str
            ElseIf c = "["c OrElse c = """"c Then
                ' The first ] ends a bracketed identifier. SQL Server reads ]] inside brackets as
                ' a literal ], so an identifier such as [a]]b] splits here where SQL Server keeps
                ' it whole.
                Dim e = sql.IndexOf(If(c = "["c, "]"c, """"c), i + 1)
                i = If(e < 0, n, e + 1)
                kind = TokKind.Word
            ElseIf c = "@"c Then
                i += 1
                While i < n AndAlso IsIdentChar(sql(i)) : i += 1 : End While
                kind = TokKind.Param
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c OrElse
                        ((sql(i) = "+"c OrElse sql(i) = "-"c) AndAlso (sql(i - 1) = "e"c OrElse sql(i - 1) = "E"c)))
                    i += 1
                End While
                kind = TokKind.Num
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < n AndAlso IsIdentChar(sql(i)) : i += 1 : End While
                kind = TokKind.Word
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                i += If(two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "||", 2, 1)
                kind = TokKind.Op
            End If
            toks.Add(New Token(kind, sql.Substring(start, Math.Min(i, n) - start), pre.ToString()))
            pre.Clear()
        End While
        Return toks
    End Function

    ' Statements end at ';' or at a GO alone on its line.
    Public Function SplitStatements(toks As List(Of Token)) As List(Of List(Of Token))
        Dim res As New List(Of List(Of Token))
        Dim cur As New List(Of Token)
        For k = 0 To toks.Count - 1
            Dim t = toks(k)
            ' SQL Server ends a statement without needing ';', but here only ';' or GO ends one,
            ' so two statements on separate lines stay a single statement. GO belongs to client
            ' tools such as sqlcmd and is not T-SQL, yet here it splits statements.
            Dim isGo = t.IsWord("GO") AndAlso (k = 0 OrElse t.Pre.Contains(ChrW(10))) AndAlso
                       (k = toks.Count - 1 OrElse toks(k + 1).Pre.Contains(ChrW(10)))
            If t.IsOp(";") OrElse isGo Then
                If cur.Count > 0 Then res.Add(cur) : cur = New List(Of Token)
            Else
                cur.Add(t)
            End If
        Next
        If cur.Count > 0 Then res.Add(cur)
        Return res
    End Function

    Public Function Join(toks As IEnumerable(Of Token)) As String
        Dim sb As New StringBuilder()
        Dim prevWordish = False
        For Each t In toks
            Dim wordish = t.Kind = TokKind.Word OrElse t.Kind = TokKind.Num OrElse t.Kind = TokKind.Param
            sb.Append(If(t.Pre = "" AndAlso wordish AndAlso prevWordish, " ", t.Pre)).Append(t.Text)
            prevWordish = wordish
        Next
        Return sb.ToString().Trim()
    End Function

    ' Rewrites one statement:
    '   GETDATE()                      -> local time as 'yyyy-MM-dd HH:mm:ss.fff'
    '   DATEADD(dd, ..) / DATEDIFF(dd, ..) -> the date part becomes a string for the functions of Engine
    '   SELECT [DISTINCT] TOP n ..     -> .. LIMIT n, at the end of its (sub-)query
    '   [db].[dbo].[t], dbo.t          -> [t]
    '   a + b                          -> a || b when an operand is a string literal, a text column or a text parameter
    '   @Param                         -> @param (names are matched without regard to case)
    '   @@IDENTITY                     -> @__identity (bound to the session's last identity)
    '   CLUSTERED / NONCLUSTERED       -> dropped; CREATE TABLE gets the rewrite of RewriteCreateTable
    Public Function Rewrite(src As List(Of Token), textParams As ICollection(Of String),
                            textColumns As ICollection(Of String)) As Statement
        Dim st As New Statement()
        If src(0).Kind = TokKind.Word Then st.Verb = src(0).Text.ToUpperInvariant()
        Dim o As New List(Of Token)
        Dim limits As New Dictionary(Of Integer, String)
        Dim depth = 0
        Dim i = 0
        While i < src.Count
            Dim t = src(i)
            Dim nx = If(i + 1 < src.Count, src(i + 1), Nothing)
            Dim nx2 = If(i + 2 < src.Count, src(i + 2), Nothing)
            Select Case If(t.Kind = TokKind.Word, t.Text.ToUpperInvariant(), "")
                Case "GETDATE"
                    If nx IsNot Nothing AndAlso nx.IsOp("(") AndAlso nx2 IsNot Nothing AndAlso nx2.IsOp(")") Then
                        o.Add(New Token(TokKind.Word, "(" & NowSql & ")", t.Pre)) : i += 3 : Continue While
                    End If
                Case "DATEADD", "DATEDIFF"
                    If nx IsNot Nothing AndAlso nx.IsOp("(") AndAlso nx2 IsNot Nothing AndAlso nx2.Kind = TokKind.Word Then
                        src(i + 2) = New Token(TokKind.Str, "'" & nx2.Name.ToLowerInvariant() & "'", nx2.Pre)
                    End If
                Case "TOP"
                    If o.Count > 0 AndAlso (o(o.Count - 1).IsWord("SELECT") OrElse o(o.Count - 1).IsWord("DISTINCT") OrElse
                                            o(o.Count - 1).IsWord("ALL")) AndAlso nx IsNot Nothing Then
                        Dim j = i + 1
                        If nx.IsOp("(") Then
                            Dim d = 0
                            Do
                                If src(j).IsOp("(") Then d += 1
                                If src(j).IsOp(")") Then d -= 1
                                j += 1
                            Loop While d > 0 AndAlso j < src.Count
                            j -= 1
                        End If
                        Dim limit = Rewrite(src.GetRange(i + 1, j - i), textParams, textColumns)
                        For Each p In limit.Params : st.Params(p.Key) = p.Value : Next
                        limits(depth) = limit.Sql
                        i = j + 1 : Continue While
                    End If
                Case "CLUSTERED", "NONCLUSTERED"
                    i += 1 : Continue While
            End Select
            If t.Kind = TokKind.Word AndAlso t.Name.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso
                    nx IsNot Nothing AndAlso nx.IsOp(".") AndAlso nx2 IsNot Nothing Then
                Dim pre = t.Pre
                If o.Count >= 2 AndAlso o(o.Count - 1).IsOp(".") AndAlso o(o.Count - 2).Kind = TokKind.Word Then
                    pre = o(o.Count - 2).Pre
                    o.RemoveRange(o.Count - 2, 2)
                End If
                nx2.Pre = pre
                i += 2 : Continue While
            End If
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then
                Dim lim As String = Nothing
                If limits.Remove(depth, lim) Then o.Add(New Token(TokKind.Word, "LIMIT " & lim))
                depth -= 1
            End If
            ' SQL Server decides between addition and concatenation from the operand types at run
            ' time. Here the choice rests only on the token just before the + or the named column
            ' after it, so a text value coming from a function or subquery is still added.
            If t.IsOp("+") AndAlso o.Count > 0 AndAlso IsOperand(o(o.Count - 1)) AndAlso
                    (IsText(o(o.Count - 1), textParams, textColumns) OrElse IsText(RightOperand(src, i + 1), textParams, textColumns)) Then
                o.Add(New Token(TokKind.Op, "||", t.Pre)) : i += 1 : Continue While
            End If
            If t.Kind = TokKind.Param Then
                If t.Text.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase) Then
                    st.UsesIdentity = True
                    o.Add(New Token(TokKind.Param, IdentityParam, t.Pre))
                    Dim j = i + 1
                    If j < src.Count AndAlso src(j).IsWord("AS") Then j += 1
                    If j < src.Count AndAlso src(j).Kind = TokKind.Word AndAlso Not src(j).IsWord("FROM") Then
                        st.IdentityAliases.Add(src(j).Name)
                    End If
                    i += 1 : Continue While
                End If
                If Not t.Text.StartsWith("@@", StringComparison.Ordinal) Then
                    Dim lower = t.Text.ToLowerInvariant()
                    st.Params(lower) = t.Text
                    o.Add(New Token(TokKind.Param, lower, t.Pre)) : i += 1 : Continue While
                End If
            End If
            o.Add(t)
            i += 1
        End While
        For Each lim In limits.Values : o.Add(New Token(TokKind.Word, "LIMIT " & lim)) : Next

        If st.Verb = "CREATE" AndAlso o.Count > 1 AndAlso o(1).IsWord("TABLE") Then o = RewriteCreateTable(o)
        If st.Verb = "INSERT" Then
            Dim k = If(o.Count > 1 AndAlso o(1).IsWord("INTO"), 2, 1)
            If k < o.Count Then st.InsertTable = o(k).Name
        End If
        st.Sql = Join(o)
        Return st
    End Function

    Private Function IsOperand(t As Token) As Boolean
        Return t.Kind <> TokKind.Op OrElse t.IsOp(")")
    End Function

    ' The token that names the right operand: the column of a qualified name t.c.
    Private Function RightOperand(src As List(Of Token), j As Integer) As Token
        If j >= src.Count Then Return Nothing
        While j + 2 < src.Count AndAlso src(j).Kind = TokKind.Word AndAlso src(j + 1).IsOp(".")
            j += 2
        End While
        Return src(j)
    End Function

    Private Function IsText(t As Token, textParams As ICollection(Of String), textColumns As ICollection(Of String)) As Boolean
        If t Is Nothing Then Return False
        Select Case t.Kind
            Case TokKind.Str : Return True
            Case TokKind.Param : Return textParams.Contains(t.Text.ToLowerInvariant())
            Case TokKind.Word : Return textColumns.Contains(t.Name)
        End Select
        Return False
    End Function

    ' CREATE TABLE: "INT IDENTITY(1,1) PRIMARY KEY" -> "INTEGER PRIMARY KEY AUTOINCREMENT" (a separate
    ' PRIMARY KEY constraint on that column is dropped), text types get COLLATE SQLSERVER (SQL
    ' Server's default collation ignores case and trailing blanks), (MAX) is dropped, and so is
    ' anything after the column list (ON [PRIMARY]). Other type names stay as written: SQLite keeps
    ' them as the declared type, which decides the type of the result columns.
    Private Function RewriteCreateTable(o As List(Of Token)) As List(Of Token)
        Dim open = o.FindIndex(Function(x) x.IsOp("("))
        If open < 0 Then Return o
        Dim items As New List(Of List(Of Token))
        Dim cur As New List(Of Token)
        Dim d = 0
        For k = open + 1 To o.Count - 1
            Dim t = o(k)
            If t.IsOp(")") AndAlso d = 0 Then Exit For
            If t.IsOp("(") Then d += 1
            If t.IsOp(")") Then d -= 1
            If t.IsOp(",") AndAlso d = 0 Then
                items.Add(cur) : cur = New List(Of Token)
            Else
                cur.Add(t)
            End If
        Next
        items.Add(cur)

        Dim identityCol As String = Nothing
        Dim outItems As New List(Of List(Of Token))
        For Each it In items
            If it.Count = 0 Then Continue For
            Dim first = it(0).Text.ToUpperInvariant()
            If first = "CONSTRAINT" OrElse first = "PRIMARY" OrElse first = "UNIQUE" OrElse first = "FOREIGN" OrElse
                    first = "CHECK" OrElse first = "INDEX" Then
                outItems.Add(it) : Continue For
            End If
            ' The seed and increment of IDENTITY(seed, increment) are dropped. SQLite's
            ' AUTOINCREMENT starts at 1 and steps by 1. The column also becomes INTEGER PRIMARY
            ' KEY even when SQL Server would declare it BIGINT or leave it out of the key.
            If it.Exists(Function(x) x.IsWord("IDENTITY")) Then
                identityCol = it(0).Name
                outItems.Add(New List(Of Token) From {it(0), New Token(TokKind.Word, "INTEGER PRIMARY KEY AUTOINCREMENT")})
                Continue For
            End If
            If it.Count > 1 Then it(1) = New Token(TokKind.Word, it(1).Name, it(1).Pre)   ' [int] -> int
            If it.Count > 1 AndAlso TextTypes.Contains(it(1).Name) Then
                Dim typeEnd = 2
                If it.Count > 2 AndAlso it(2).IsOp("(") Then
                    typeEnd = it.FindIndex(2, Function(x) x.IsOp(")")) + 1
                    If it(3).IsWord("MAX") Then it.RemoveRange(2, typeEnd - 2) : typeEnd = 2
                End If
                Dim ci = it.FindIndex(Function(x) x.IsWord("COLLATE"))
                If ci >= 0 AndAlso ci + 1 < it.Count Then
                    ' SQL Server collations also set accent and width sensitivity and the code
                    ' page. Here any name containing _CS maps to BINARY, and every other name maps
                    ' to SQLSERVER.
                    it(ci + 1) = New Token(TokKind.Word, If(it(ci + 1).Name.ToUpperInvariant().Contains("_CS"), "BINARY", "SQLSERVER"))
                Else
                    it.Insert(typeEnd, New Token(TokKind.Word, "COLLATE SQLSERVER"))
                End If
            End If
            outItems.Add(it)
        Next
        If identityCol IsNot Nothing Then
            outItems.RemoveAll(Function(it) it.Exists(Function(x) x.IsWord("PRIMARY")) AndAlso
                                   it.Exists(Function(x) x.Kind = TokKind.Word AndAlso x.Name.Equals(identityCol, StringComparison.OrdinalIgnoreCase)) AndAlso
                                   (it(0).IsWord("CONSTRAINT") OrElse it(0).IsWord("PRIMARY")))
        End If

        Dim res As New List(Of Token)(o.GetRange(0, open + 1))
        For k = 0 To outItems.Count - 1
            If k > 0 Then res.Add(New Token(TokKind.Op, ",", ""))
            res.AddRange(outItems(k))
        Next
        res.Add(New Token(TokKind.Op, ")", ChrW(10)))
        Return res
    End Function
End Module
