' Runs statements on SQLite the way SQL Server would answer them: parameters, @@IDENTITY,
' row counts, result column types and SQL Server's error numbers.
Option Strict On
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

' An error to send to the client as an ERROR token (class 16).
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

' A parameter of an RPC, with its value as bound to SQLite (Long, Double, String, Byte() or DBNull).
Friend Class Param
    Public Name As String           ' lower case, with '@'
    Public Value As Object
    Public IsText As Boolean        ' sent as a character type
    Public NotSupplied As Boolean   ' sent with the "default value" flag (a Nothing value in .NET)
End Class

Friend Enum ColKind
    Int
    BigInt
    Bit
    Float
    DateTime
    NVarChar
    NVarCharMax
    Numeric
    VarBinary
End Enum

Friend Class ResultSet
    Public Names As String()
    Public Kinds As ColKind()
    Public ReadOnly Rows As New List(Of Object())   ' .NET values matching Kinds, or DBNull
End Class

Friend Class StmtResult
    Public Data As ResultSet        ' Nothing when the statement returns no rows
    Public Count As Long = -1       ' rows selected or affected; -1 = no count (DDL, SET)
    Public CurCmd As UShort
End Class

' What one client connection remembers.
Friend Class Session
    Public Conn As SqliteConnection
    Public Identity As Long?        ' @@IDENTITY
    Public InTransaction As Boolean
End Class

Friend Module Engine
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private ReadOnly BaseDate As New DateTime(1900, 1, 1)
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly CanonicalDate As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")
    Private ReadOnly LikeCache As New ConcurrentDictionary(Of String, Regex)
    Private ConnString, DbPath As String
    Private ReadOnly Signals As New List(Of PosixSignalRegistration)

    ' Filled from the SQLite schema after every CREATE/ALTER/DROP.
    Private TextColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private IdentityTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ' A fresh database file (in the temp folder, one per port), shared by every connection.
    Public Sub CreateDatabase(port As Integer)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), $"sqlserver-standin-{port}.db")
        For Each f In {path, path & "-wal", path & "-shm", path & "-journal"}
            If File.Exists(f) Then File.Delete(f)
        Next
        ConnString = $"Data Source={path};Pooling=False;Default Timeout=30"
        Using c = Open(), cmd = New SqliteCommand("PRAGMA journal_mode=WAL", c)
            cmd.ExecuteNonQuery()
        End Using
        DbPath = path
        ' Remove the files when stopped with SIGTERM or Ctrl+C (the process then ends as usual).
        For Each sig In {PosixSignal.SIGTERM, PosixSignal.SIGINT}
            Signals.Add(PosixSignalRegistration.Create(sig, Sub(ctx) DeleteDatabase()))
        Next
    End Sub

    Public Sub DeleteDatabase()
        If DbPath Is Nothing Then Return
        For Each f In {DbPath, DbPath & "-wal", DbPath & "-shm"}
            Try : File.Delete(f) : Catch : End Try
        Next
    End Sub

    Public Function Open() As SqliteConnection
        Dim c As New SqliteConnection(ConnString)
        c.Open()
        c.CreateFunction(Of Object, Object)("__bit", Function(v) If(IsNull(v), DBNull.Value, CObj(If(ToBool(v), 1L, 0L))), True)
        c.CreateFunction(Of Object, Object)("__int", Function(v) If(IsNull(v), DBNull.Value, CObj(ToLong(v))), True)
        c.CreateFunction(Of Object, Object)("__dt", Function(v) If(IsNull(v), DBNull.Value, CObj(ToDate(v).ToString(DateFormat, Inv))), True)
        c.CreateFunction(Of Object, Object, Object, Object)("dateadd", AddressOf DateAdd, True)
        c.CreateFunction(Of Object, Object, Object, Object)("datediff", AddressOf DateDiff, True)
        c.CreateFunction(Of Object, Object, Object)("like", AddressOf SqlLike, True)
        ' SQL Server's default collation: case-insensitive, trailing blanks ignored.
        c.CreateCollation("SQLSERVER", Function(a, b) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        Using cmd = New SqliteCommand("PRAGMA foreign_keys=ON", c)
            cmd.ExecuteNonQuery()
        End Using
        Return c
    End Function

    ' Runs the schema script; any failing statement stops the program.
    Public Sub RunScript(path As String)
        Dim ses As New Session With {.Conn = Open()}
        Using ses.Conn
            For Each stmt In TSql.SplitStatements(TSql.Tokenize(File.ReadAllText(path)))
                Try
                    Execute(ses, stmt, New Dictionary(Of String, Param), "")
                Catch e As SqlError
                    Throw New SqlError(e.Number, $"{path}: {e.Message}{vbLf}in: {TSql.Join(stmt)}")
                End Try
            Next
        End Using
    End Sub

    ' ---------------------------------------------------------------- execution

    Public Function Execute(ses As Session, toks As List(Of Token), prms As Dictionary(Of String, Param), decls As String) As StmtResult
        Dim textParams = prms.Values.Where(Function(p) p.IsText).Select(Function(p) p.Name).ToList()
        Dim st = TSql.Rewrite(toks, textParams, TextColumns)
        Dim res As New StmtResult()
        Select Case st.Verb
            ' SET options change no state here, so SET DATEFORMAT, NOCOUNT or IDENTITY_INSERT
            ' leave later statements unaffected, unlike SQL Server, where they hold for the
            ' session; USE switches no database.
            Case "SET", "USE", "GO" : Return res    ' SET IDENTITY_INSERT / NOCOUNT etc.: nothing to do
            ' CREATE DATABASE succeeds without doing anything, where SQL Server would create the
            ' database or fail if it already exists.
            Case "CREATE" : If toks.Count > 1 AndAlso toks(1).IsWord("DATABASE") Then Return res
        End Select
        For Each p In st.Params
            Dim prm As Param = Nothing
            If Not prms.TryGetValue(p.Key, prm) OrElse prm.NotSupplied Then
                If prm Is Nothing AndAlso Not Regex.IsMatch(decls, "(^|,)\s*" & Regex.Escape(p.Key) & "\s", RegexOptions.IgnoreCase) Then
                    Throw New SqlError(137, $"Must declare the scalar variable ""{p.Value}"".")
                End If
                Throw New SqlError(8178, $"The parameterized query '({decls}){TSql.Join(toks)}' expects the parameter '{p.Value}', which was not supplied.")
            End If
        Next
        Try
            Using cmd = New SqliteCommand(st.Sql, ses.Conn)
                For Each p In st.Params.Keys
                    cmd.Parameters.AddWithValue(p, prms(p).Value)
                Next
                If st.UsesIdentity Then
                    cmd.Parameters.AddWithValue(IdentityParam, If(ses.Identity.HasValue, CObj(ses.Identity.Value), DBNull.Value))
                End If
                Using rd = cmd.ExecuteReader()
                    If rd.FieldCount > 0 Then
                        res.Data = ReadResult(rd, st)
                        res.Count = res.Data.Rows.Count
                        res.CurCmd = &HC1
                    ElseIf st.Verb = "INSERT" OrElse st.Verb = "UPDATE" OrElse st.Verb = "DELETE" Then
                        res.Count = Math.Max(rd.RecordsAffected, 0)
                        res.CurCmd = If(st.Verb = "INSERT", &HC3US, If(st.Verb = "DELETE", &HC4US, &HC5US))
                    End If
                End Using
            End Using
            If st.Verb = "INSERT" Then
                ses.Identity = Nothing
                If res.Count > 0 AndAlso st.InsertTable IsNot Nothing AndAlso IdentityTables.Contains(st.InsertTable) Then
                    Using cmd = New SqliteCommand("SELECT last_insert_rowid()", ses.Conn)
                        ses.Identity = CLng(cmd.ExecuteScalar())
                    End Using
                End If
            ElseIf st.Verb = "CREATE" OrElse st.Verb = "ALTER" OrElse st.Verb = "DROP" Then
                RefreshSchema(ses.Conn)
            End If
        Catch e As SqliteException
            Throw MapError(e)
        End Try
        Return res
    End Function

    ' SQLite's messages as SQL Server's errors.
    Private Function MapError(e As SqliteException) As SqlError
        Dim m = Regex.Match(e.Message, "^SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline)
        Dim msg = If(m.Success, m.Groups(1).Value, e.Message)
        Dim Rx = Function(p As String) Regex.Match(msg, p)
        Dim g As Match
        g = Rx("^no such table: (?:main\.)?(.+)$")
        If g.Success Then Return New SqlError(208, $"Invalid object name '{g.Groups(1).Value}'.")
        g = Rx("^no such column: (?:.*\.)?(.+)$")
        If g.Success Then Return New SqlError(207, $"Invalid column name '{g.Groups(1).Value.Trim(""""c)}'.")
        g = Rx("^ambiguous column name: (?:.*\.)?(.+)$")
        If g.Success Then Return New SqlError(209, $"Ambiguous column name '{g.Groups(1).Value}'.")
        g = Rx("^near ""(.*)"": syntax error$")
        If g.Success Then Return New SqlError(102, $"Incorrect syntax near '{g.Groups(1).Value}'.")
        If msg = "incomplete input" Then Return New SqlError(102, "Incorrect syntax near the end of the input.")
        g = Rx("^NOT NULL constraint failed: (.+)\.(.+)$")
        If g.Success Then Return New SqlError(515, $"Cannot insert the value NULL into column '{g.Groups(2).Value}', table 'AssessmentDB.dbo.{g.Groups(1).Value}'; column does not allow nulls.")
        ' Every uniqueness failure becomes 2627, even those SQL Server reports as 2601 for a
        ' unique index, and the message holds SQLite's text instead of the constraint name and
        ' duplicate value.
        If msg.StartsWith("UNIQUE constraint failed", StringComparison.Ordinal) Then Return New SqlError(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key. (" & msg & ")")
        If msg.StartsWith("FOREIGN KEY constraint failed", StringComparison.Ordinal) Then Return New SqlError(547, "The statement conflicted with a FOREIGN KEY constraint.")
        If msg.StartsWith("Conversion failed when converting date", StringComparison.Ordinal) Then Return New SqlError(241, msg)
        If msg.StartsWith("Conversion failed", StringComparison.Ordinal) Then Return New SqlError(245, msg)
        ' A busy database fails once the connection string's 30-second default timeout runs out,
        ' while SQL Server's default LOCK_TIMEOUT of -1 waits for a lock without limit.
        If msg.StartsWith("database is locked", StringComparison.Ordinal) Then Return New SqlError(1222, "Lock request time out period exceeded.")
        ' Any other SQLite error gets 50000, the number SQL Server gives messages raised without
        ' one, not the number SQL Server would raise for that failure.
        Return New SqlError(50000, msg)
    End Function

    ' Reads every row, then gives each column SQL Server's type: from the declared type when the
    ' column comes from a table, from the values otherwise.
    Private Function ReadResult(rd As SqliteDataReader, st As Statement) As ResultSet
        Dim n = rd.FieldCount
        Dim rs As New ResultSet With {.Names = New String(n - 1) {}, .Kinds = New ColKind(n - 1) {}}
        Dim decl(n - 1) As String
        For i = 0 To n - 1
            rs.Names(i) = rd.GetName(i)
            decl(i) = rd.GetDataTypeName(i).ToUpperInvariant()
        Next
        Dim raw As New List(Of Object())
        While rd.Read()
            Dim vals(n - 1) As Object
            rd.GetValues(vals)
            raw.Add(vals)
        End While
        For i = 0 To n - 1
            Dim col = i
            Dim values = raw.Select(Function(r) r(col)).Where(Function(v) Not IsNull(v)).ToList()
            Dim name = rs.Names(i)
            If name = IdentityParam OrElse st.IdentityAliases.Contains(name) Then
                rs.Kinds(i) = ColKind.Numeric
            Else
                rs.Kinds(i) = KindOf(decl(i), values)
            End If
            ' SQL Server leaves expressions without an alias unnamed.
            If name = IdentityParam OrElse Not Regex.IsMatch(name, "^[A-Za-z_#][\w#$@ ]*$") Then rs.Names(i) = ""
        Next
        For Each r In raw
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                row(i) = If(IsNull(r(i)), DBNull.Value, ConvertTo(r(i), rs.Kinds(i)))
            Next
            rs.Rows.Add(row)
        Next
        Return rs
    End Function

    Private Function KindOf(decl As String, values As List(Of Object)) As ColKind
        Select Case decl
            ' SMALLINT and TINYINT come back as int, not as SQL Server's smallint or tinyint, and
            ' an int column holding a value outside int range comes back as bigint.
            Case "INT", "SMALLINT", "TINYINT", "MEDIUMINT"
                Return If(values.All(Function(v) FitsInt(v)), ColKind.Int, ColKind.BigInt)
            Case "BIGINT" : Return ColKind.BigInt
            Case "BIT", "BOOLEAN" : Return ColKind.Bit
            ' DATE, DATETIME2 and SMALLDATETIME all come back as datetime, not as SQL Server's
            ' date or datetime2, and TIMESTAMP, a binary rowversion in SQL Server, comes back as a
            ' date.
            Case "DATETIME", "DATETIME2", "DATE", "SMALLDATETIME", "TIMESTAMP" : Return ColKind.DateTime
            ' These come back as float, whereas SQL Server returns decimal, numeric and money as
            ' exact values, so fractions can show binary rounding.
            Case "FLOAT", "DOUBLE", "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return ColKind.Float
            ' VARCHAR and CHAR come back as Unicode nvarchar, and TIME and UNIQUEIDENTIFIER as
            ' text rather than their own SQL Server types; nvarchar versus nvarchar(max) follows
            ' the longest value returned, not the declared length.
            Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "CLOB", "SYSNAME", "TIME", "UNIQUEIDENTIFIER"
                Return If(values.Any(Function(v) ToText(v).Length > 4000), ColKind.NVarCharMax, ColKind.NVarChar)
            Case "VARBINARY", "BINARY", "IMAGE" : Return ColKind.VarBinary
        End Select
        ' INTEGER (the identity columns), REAL, TEXT, BLOB or an expression: decide by the values.
        If values.Any(Function(v) TypeOf v Is Byte()) Then Return ColKind.VarBinary
        If values.Any(Function(v) TypeOf v Is String) Then
            If values.All(Function(v) TypeOf v Is String AndAlso CanonicalDate.IsMatch(CStr(v))) Then Return ColKind.DateTime
            Return If(values.Any(Function(v) ToText(v).Length > 4000), ColKind.NVarCharMax, ColKind.NVarChar)
        End If
        If values.Any(Function(v) TypeOf v Is Double) Then Return ColKind.Float
        Return If(values.All(Function(v) FitsInt(v)), ColKind.Int, ColKind.BigInt)
    End Function

    Private Function FitsInt(v As Object) As Boolean
        Return Not (TypeOf v Is Long) OrElse (CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue)
    End Function

    Private Function ConvertTo(v As Object, kind As ColKind) As Object
        Select Case kind
            Case ColKind.Int
                Dim l = ToLong(v)
                If l < Integer.MinValue OrElse l > Integer.MaxValue Then Throw New SqlError(248, $"The conversion of the value '{l}' overflowed an int column.")
                Return CInt(l)
            Case ColKind.BigInt : Return ToLong(v)
            Case ColKind.Bit : Return ToBool(v)
            Case ColKind.Float : Return ToDouble(v)
            Case ColKind.DateTime : Return ToDate(v)
            Case ColKind.Numeric : Return CDec(ToLong(v))
            Case ColKind.VarBinary : Return If(TypeOf v Is Byte(), v, Text.Encoding.Unicode.GetBytes(ToText(v)))
            Case Else : Return ToText(v)
        End Select
    End Function

    ' ---------------------------------------------------------------- schema

    ' Learns the text columns and identity tables, and gives every table with BIT, DATETIME or INT
    ' columns triggers that store values as SQL Server would convert them: 'True'/'False' and
    ' numbers -> 1/0, dates in any accepted text form -> 'yyyy-MM-dd HH:mm:ss.fff', '' -> 0.
    Private Sub RefreshSchema(c As SqliteConnection)
        Dim texts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim idents As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim tables As New List(Of String)
        Using cmd = New SqliteCommand("SELECT name, sql FROM sqlite_master WHERE type = 'table' AND substr(name, 1, 7) <> 'sqlite_'", c),
              rd = cmd.ExecuteReader()
            While rd.Read()
                tables.Add(rd.GetString(0))
                If rd.GetString(1).ToUpperInvariant().Contains("AUTOINCREMENT") Then idents.Add(rd.GetString(0))
            End While
        End Using
        For Each t In tables
            Dim sets As New List(Of String), cols As New List(Of String)
            Using cmd = New SqliteCommand($"PRAGMA table_info([{t}])", c), rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim col = rd.GetString(1)
                    Dim type = rd.GetString(2).ToUpperInvariant().Split("("c)(0).Trim()
                    Dim fn As String = Nothing
                    Select Case type
                        Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT" : texts.Add(col)
                        Case "BIT" : fn = "__bit"
                        Case "DATETIME", "DATETIME2", "DATE", "SMALLDATETIME" : fn = "__dt"
                        Case "INT", "SMALLINT", "TINYINT", "BIGINT" : fn = "__int"
                    End Select
                    If fn IsNot Nothing Then sets.Add($"[{col}] = {fn}([{col}])") : cols.Add($"[{col}]")
                End While
            End Using
            If sets.Count = 0 Then Continue For
            Dim body = $"BEGIN UPDATE [{t}] SET {String.Join(", ", sets)} WHERE rowid = NEW.rowid; END"
            Using cmd = New SqliteCommand($"CREATE TRIGGER IF NOT EXISTS [__ins_{t}] AFTER INSERT ON [{t}] {body};" &
                                          $"CREATE TRIGGER IF NOT EXISTS [__upd_{t}] AFTER UPDATE OF {String.Join(", ", cols)} ON [{t}] {body}", c)
                cmd.ExecuteNonQuery()
            End Using
        Next
        TextColumns = texts
        IdentityTables = idents
    End Sub

    ' ---------------------------------------------------------------- values

    Public Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Public Function ToText(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is Byte() Then Return System.Convert.ToHexString(CType(v, Byte()))
        Return System.Convert.ToString(v, Inv)
    End Function

    Public Function ToLong(v As Object) As Long
        If TypeOf v Is Long Then Return CLng(v)
        If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
        Dim s = ToText(v).Trim()
        Dim l As Long
        If s = "" Then Return 0
        If Long.TryParse(s, NumberStyles.Integer, Inv, l) Then Return l
        Throw New SqlError(245, $"Conversion failed when converting the nvarchar value '{s}' to data type int.")
    End Function

    Public Function ToDouble(v As Object) As Double
        If TypeOf v Is Double Then Return CDbl(v)
        If TypeOf v Is Long Then Return CLng(v)
        Dim d As Double
        If Double.TryParse(ToText(v).Trim(), NumberStyles.Float, Inv, d) Then Return d
        Throw New SqlError(8114, $"Error converting data type nvarchar to float.")
    End Function

    Public Function ToBool(v As Object) As Boolean
        If TypeOf v Is Long Then Return CLng(v) <> 0
        If TypeOf v Is Double Then Return CDbl(v) <> 0
        Dim s = ToText(v).Trim()
        Dim d As Double
        If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
        If s.Equals("false", StringComparison.OrdinalIgnoreCase) OrElse s = "" Then Return False
        If Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return d <> 0
        Throw New SqlError(245, $"Conversion failed when converting the nvarchar value '{s}' to data type bit.")
    End Function

    ' Numbers count days from 1900-01-01, as in SQL Server; text may be in any usual form
    ' (us_english reads 12/20/2026 as December 20).
    Public Function ToDate(v As Object) As DateTime
        If TypeOf v Is Long Then Return BaseDate.AddDays(CLng(v))
        If TypeOf v Is Double Then Return BaseDate.AddDays(CDbl(v))
        Dim s = ToText(v).Trim()
        If s = "" Then Return BaseDate
        Dim d As DateTime
        If DateTime.TryParseExact(s, {DateFormat, "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm",
                                      "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss.FFF"}, Inv, DateTimeStyles.None, d) OrElse
           DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        Throw New SqlError(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    ' ---------------------------------------------------------------- SQL functions

    Private Function DateAdd(part As Object, number As Object, value As Object) As Object
        If IsNull(number) OrElse IsNull(value) Then Return DBNull.Value
        Dim d = ToDate(value), n = ToLong(number)
        Dim r As DateTime
        Select Case CStr(part)
            Case "yy", "yyyy", "year" : r = d.AddYears(CInt(n))
            Case "mm", "m", "month" : r = d.AddMonths(CInt(n))
            Case "wk", "ww", "week" : r = d.AddDays(7 * n)
            Case "dd", "d", "day", "dy", "y", "dayofyear", "dw", "weekday" : r = d.AddDays(n)
            Case "hh", "hour" : r = d.AddHours(n)
            Case "mi", "n", "minute" : r = d.AddMinutes(n)
            Case "ss", "s", "second" : r = d.AddSeconds(n)
            ' Quarter, millisecond and finer parts, which SQL Server's DATEADD accepts, raise 155
            ' here.
            Case Else : Throw New SqlError(155, $"'{part}' is not a recognized dateadd option.")
        End Select
        Return r.ToString(DateFormat, Inv)
    End Function

    ' Counts the boundaries crossed between the two dates, as SQL Server does.
    Private Function DateDiff(part As Object, a As Object, b As Object) As Object
        If IsNull(a) OrElse IsNull(b) Then Return DBNull.Value
        Dim x = ToDate(a), y = ToDate(b)
        ' Counts are returned as 64-bit values, while SQL Server's DATEDIFF returns int and raises
        ' an overflow error when the count leaves that range.
        Select Case CStr(part)
            Case "yy", "yyyy", "year" : Return CLng(y.Year - x.Year)
            Case "mm", "m", "month" : Return CLng((y.Year - x.Year) * 12 + y.Month - x.Month)
            Case "dd", "d", "day", "dy", "y", "dayofyear" : Return CLng((y.Date - x.Date).TotalDays)
            Case "hh", "hour" : Return CLng(Math.Floor((y - x.Date).TotalHours) - Math.Floor((x - x.Date).TotalHours))
            Case "mi", "n", "minute" : Return CLng(Math.Floor((y - x.Date).TotalMinutes) - Math.Floor((x - x.Date).TotalMinutes))
            Case "ss", "s", "second" : Return CLng(Math.Floor((y - x.Date).TotalSeconds) - Math.Floor((x - x.Date).TotalSeconds))
            ' Week, quarter and millisecond, which SQL Server's DATEDIFF accepts, raise 155 here.
            Case Else : Throw New SqlError(155, $"'{part}' is not a recognized datediff option.")
        End Select
    End Function

    ' T-SQL LIKE: % _ [abc] [a-z] [^a], case-insensitive. SQLite calls like(pattern, value).
    Private Function SqlLike(pattern As Object, value As Object) As Object
        If IsNull(pattern) OrElse IsNull(value) Then Return DBNull.Value
        Dim rx = LikeCache.GetOrAdd(ToText(pattern), AddressOf LikeRegex)
        Return If(rx.IsMatch(ToText(value)), 1L, 0L)
    End Function

    Private Function LikeRegex(p As String) As Regex
        Dim sb As New Text.StringBuilder("^")
        Dim i = 0
        While i < p.Length
            Dim c = p(i)
            Dim close = If(c = "["c, p.IndexOf("]"c, i + 1), -1)
            If c = "%"c Then
                sb.Append(".*")
            ElseIf c = "_"c Then
                sb.Append("."c)
            ElseIf close > i + 1 Then
                Dim body = p.Substring(i + 1, close - i - 1)
                Dim neg = body.StartsWith("^"c)
                If neg Then body = body.Substring(1)
                sb.Append(If(neg, "[^", "[")).Append(body.Replace("\", "\\").Replace("[", "\[")).Append("]"c)
                i = close
            Else
                sb.Append(Regex.Escape(c.ToString()))
            End If
            i += 1
        End While
        Return New Regex(sb.Append("$"c).ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
    End Function
End Module
