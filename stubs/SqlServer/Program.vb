' SqlServer stand-in: a stand-in for SQL Server, for the development and tests of
' StudentsAssessment only. It is not SQL Server. It speaks just the part of the TDS protocol
' that Mono's System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches,
' sp_executesql RPCs, attention and transaction requests) and runs every statement on SQLite,
' after rewriting the T-SQL forms this project's SQL uses.
'
' Usage: dotnet SqlServer.dll [port [schema.sql]]
'   port        default 1433 (listens on 127.0.0.1 only)
'   schema.sql  T-SQL script run on a fresh database at start; default src/App_Data/AssessmentDB.sql
'               of the repository (looked for from the current folder and from the program's folder)
' Prints "SqlServer stand-in listening on 127.0.0.1:PORT" once it accepts connections.
Option Strict On
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Dim schema = If(args.Length > 1, Path.GetFullPath(args(1)), FindSchema())
        If schema Is Nothing OrElse Not File.Exists(schema) Then
            Console.Error.WriteLine($"SqlServer stand-in: schema script not found ({If(schema, "src/App_Data/AssessmentDB.sql")})")
            Return 2
        End If
        Try
            Engine.CreateDatabase(port)
            Engine.RunScript(schema)
        Catch e As Exception
            Console.Error.WriteLine($"SqlServer stand-in: schema script failed: {e.Message}")
            Engine.DeleteDatabase()
            Return 1
        End Try
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SqlServer stand-in listening on 127.0.0.1:{port}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ' src/App_Data/AssessmentDB.sql, looked for upwards from the current folder, then from the program's folder.
    Private Function FindSchema() As String
        For Each start In {Directory.GetCurrentDirectory(), AppContext.BaseDirectory}
            Dim d = New DirectoryInfo(start)
            While d IsNot Nothing
                Dim f = Path.Combine(d.FullName, "src", "App_Data", "AssessmentDB.sql")
                If File.Exists(f) Then Return f
                d = d.Parent
            End While
        Next
        Return Nothing
    End Function

    ' One client connection: read a message, answer it, until the client closes the socket.
    Private Sub Serve(client As TcpClient)
        Dim ses As New Session()
        Dim txId = 0L
        Try
            client.NoDelay = True
            Dim io As New PacketIO(client.GetStream())
            Do
                Dim type, status As Byte
                Dim msg = io.Read(type, status)
                If msg Is Nothing Then Exit Do
                If (status And &H8) <> 0 AndAlso ses.InTransaction Then     ' pooled connection handed out again
                    Exec(ses, "ROLLBACK") : ses.InTransaction = False
                End If
                Dim w As New TokenWriter()
                Select Case type
                    Case &H12       ' PRELOGIN: VERSION 16.0.4096, ENCRYPTION = NOT_SUP (no TLS)
                        w.Raw({0, 0, &HB, 0, 6, 1, 0, &H11, 0, 1, &HFF, 16, 0, &H10, 0, 0, 0, 2})
                    Case &H10       ' LOGIN7: any user and password; Database at offset 68
                        Dim r As New ByteReader(msg, 68)
                        Dim off = r.U16(), len = r.U16()
                        Dim db = If(len > 0, Encoding.Unicode.GetString(msg, off, len * 2), "AssessmentDB")
                        ses.Conn = Engine.Open()
                        w.LoginReply(db)
                    Case &H1        ' SQL batch
                        Dim start = Tds.SkipAllHeaders(msg)
                        RunBatch(ses, w, Encoding.Unicode.GetString(msg, start, msg.Length - start), New Dictionary(Of String, Param), "")
                    Case &H3        ' RPC
                        Rpc(ses, w, msg)
                    Case &H6        ' ATTENTION: the reply has always gone out already
                        w.Done(&H20, 0, 0)
                    Case &HE        ' transaction manager
                        Transaction(ses, w, msg, txId)
                    Case Else
                        w.ErrorToken(4002, $"Unsupported TDS message type {type}.") : w.Done(2, 0, 0)
                End Select
                io.Send(w.ToArray())
            Loop
        Catch e As Exception When TypeOf e Is IOException OrElse TypeOf e Is SocketException OrElse TypeOf e Is ObjectDisposedException
            ' the client went away
        Catch e As Exception
            Console.Error.WriteLine($"SqlServer stand-in: connection dropped: {e}")
        Finally
            ses.Conn?.Dispose()
            client.Dispose()
        End Try
    End Sub

    ' Runs each statement of a batch in turn; one DONE per statement, DONE_MORE on all but the last.
    ' The first error ends the batch, as a compile or conversion error does in SQL Server.
    Private Sub RunBatch(ses As Session, w As TokenWriter, sql As String, prms As Dictionary(Of String, Param), decls As String)
        Dim stmts = TSql.SplitStatements(TSql.Tokenize(sql))
        If stmts.Count = 0 Then w.Done(0, 0, 0) : Return
        For k = 0 To stmts.Count - 1
            Try
                Dim res = Engine.Execute(ses, stmts(k), prms, decls)
                If res.Data IsNot Nothing Then w.Result(res.Data)
                w.Done(If(k < stmts.Count - 1, &H1, 0) Or If(res.Count >= 0, &H10, 0), res.CurCmd, Math.Max(res.Count, 0))
            Catch e As Exception
                w.ErrorToken(ErrorNumber(e), e.Message)
                w.Done(&H2, 0, 0)
                Return
            End Try
        Next
    End Sub

    ' RPC: only sp_executesql (ProcID 10 or by name): statement, declarations, then the parameters.
    Private Sub Rpc(ses As Session, w As TokenWriter, msg As Byte())
        Try
            Dim r As New ByteReader(msg, Tds.SkipAllHeaders(msg))
            Dim nameLen = r.U16()
            Dim proc = If(nameLen = &HFFFF, If(r.U16() = 10, "sp_executesql", "#proc"), r.UStr(nameLen))
            r.U16()                                 ' option flags
            Dim list As New List(Of Param)
            While Not r.AtEnd AndAlso r.Peek() <> &H80 AndAlso r.Peek() <> &HFF
                Dim p As New Param With {.Name = r.UStr(r.U8()).ToLowerInvariant()}
                p.NotSupplied = (r.U8() And &H2) <> 0
                p.Value = Tds.ReadValue(r, p.IsText)
                If p.Name <> "" AndAlso Not p.Name.StartsWith("@"c) Then p.Name = "@" & p.Name
                list.Add(p)
            End While
            If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlError(2812, $"Could not find stored procedure '{proc}'.")
            End If
            If list.Count = 0 OrElse Not TypeOf list(0).Value Is String Then
                Throw New SqlError(214, "Procedure expects parameter '@statement' of type 'ntext/nchar/nvarchar'.")
            End If
            Dim decls = If(list.Count > 1 AndAlso TypeOf list(1).Value Is String, CStr(list(1).Value), "")
            Dim prms As New Dictionary(Of String, Param)
            For Each p In list.Skip(2)
                prms(p.Name) = p
            Next
            RunBatch(ses, w, CStr(list(0).Value), prms, decls)
        Catch e As Exception
            w.ErrorToken(ErrorNumber(e), e.Message) : w.Done(&H2, 0, 0)
        End Try
    End Sub

    ' SQL Server's number for our own errors; 50000 for anything unexpected.
    Private Function ErrorNumber(e As Exception) As Integer
        Return If(TypeOf e Is SqlError, CType(e, SqlError).Number, 50000)
    End Function

    ' TM_BEGIN_XACT (5), TM_COMMIT_XACT (7), TM_ROLLBACK_XACT (8) -> ENVCHANGE 8 / 9 / 10 with the descriptor.
    Private Sub Transaction(ses As Session, w As TokenWriter, msg As Byte(), ByRef txId As Long)
        Dim r As New ByteReader(msg, Tds.SkipAllHeaders(msg))
        Dim request = r.U16()
        Try
            Select Case request
                Case 5
                    Exec(ses, "BEGIN") : ses.InTransaction = True : txId += 1
                    w.EnvChange(8, BitConverter.GetBytes(txId), {})
                Case 7, 8
                    Exec(ses, If(request = 7, "COMMIT", "ROLLBACK")) : ses.InTransaction = False
                    w.EnvChange(If(request = 7, 9, 10), {}, BitConverter.GetBytes(txId))
                Case Else
                    Throw New SqlError(4002, $"Unsupported transaction manager request {request}.")
            End Select
            w.Done(0, 0, 0)
        Catch e As Exception
            w.ErrorToken(If(TypeOf e Is SqlError, ErrorNumber(e), 3902), e.Message) : w.Done(&H2, 0, 0)
        End Try
    End Sub

    Private Sub Exec(ses As Session, sql As String)
        Using cmd = New Microsoft.Data.Sqlite.SqliteCommand(sql, ses.Conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
