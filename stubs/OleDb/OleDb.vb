' A stand-in for the Windows Jet/ACE Excel OLE DB providers, which Mono lacks (its OleDb throws
' "not implemented", and the half-built connection's finalizer then ends the site's process).
' Only the members the spreadsheet readers call: the workbook named by the connection string's
' Data Source is read with ExcelDataReader, and the two queries the code sends are answered,
' SELECT * FROM [Sheet1$] and SELECT DISTINCT [Question Stem] FROM [Sheet1$].
' A type declared here takes precedence over System.Data's, so the readers stay as written.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports ExcelDataReader

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' A workbook: "Data Source" names the file; HDR=Yes in "Extended Properties" makes the first
    ''' row of a sheet the column names (else they are F1, F2, ...).
    ''' </summary>
    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly connectionString As String
        Private sheets As DataSet

        Public Sub New(ByVal connectionString As String)
            Me.connectionString = connectionString
        End Sub

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return sheets IsNot Nothing
            End Get
        End Property

        ''' <summary>Reads every sheet of the workbook; a missing or unreadable file throws.</summary>
        Public Sub Open()
            Dim settings As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Dim properties As String = If(settings.ContainsKey("Extended Properties"), settings("Extended Properties").ToString(), "")
            Dim hasHeaders As Boolean = Not Regex.IsMatch(properties, "HDR\s*=\s*No", RegexOptions.IgnoreCase)
            Dim workbook As New DataSet()
            Using stream As FileStream = System.IO.File.Open(settings("Data Source").ToString(), FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                    Do
                        workbook.Tables.Add(ReadSheet(reader, hasHeaders))
                    Loop While reader.NextResult()
                End Using
            End Using
            sheets = workbook
        End Sub

        Public Sub Close()
            sheets = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>
        ''' Answers SELECT [DISTINCT] * | [Column], ... FROM [Sheet$]. A missing sheet or column
        ''' throws, as the provider does.
        ''' </summary>
        Friend Function Query(ByVal commandText As String) As DataTable
            If Not IsOpen Then Throw New InvalidOperationException("The connection is not open.")
            Dim m As Match = Regex.Match(commandText, "^\s*SELECT\s+(DISTINCT\s+)?(.+?)\s+FROM\s+\[([^\]]+)\$\]\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New InvalidOperationException("Syntax error in query: " & commandText)
            If Not sheets.Tables.Contains(m.Groups(3).Value) Then
                Throw New InvalidOperationException($"'{m.Groups(3).Value}$' is not a valid name.")
            End If
            Dim sheet As DataTable = sheets.Tables(m.Groups(3).Value)
            Dim columns As String() = Regex.Split(m.Groups(2).Value.Trim(), "\s*,\s*").Select(Function(c) c.Trim("["c, "]"c)).ToArray()
            If columns.Length = 1 AndAlso columns(0) = "*" Then
                columns = sheet.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()
            End If
            Dim result As DataTable = New DataView(sheet).ToTable(m.Groups(1).Success, columns)
            result.TableName = "Table"
            Return result
        End Function

        ' One sheet as a table named after it; an empty cell is DBNull. A column whose cells hold
        ' one type keeps it, a mixed column reads as text. Rows with no value are left out.
        Private Shared Function ReadSheet(ByVal reader As IExcelDataReader, ByVal hasHeaders As Boolean) As DataTable
            Dim rows As New List(Of Object())
            While reader.Read()
                Dim cells(reader.FieldCount - 1) As Object
                reader.GetValues(cells)
                If cells.Any(Function(c) c IsNot Nothing) Then rows.Add(cells)
            End While
            Dim table As New DataTable(reader.Name)
            Dim width As Integer = If(rows.Count = 0, 0, rows.Max(Function(r) r.Length))
            Dim header As Object() = If(hasHeaders AndAlso rows.Count > 0, rows(0), New Object() {})
            If hasHeaders AndAlso rows.Count > 0 Then rows.RemoveAt(0)
            For c As Integer = 0 To width - 1
                Dim name As String = If(c < header.Length AndAlso header(c) IsNot Nothing, header(c).ToString(), "F" & (c + 1))
                Dim types = rows.Where(Function(r) c < r.Length AndAlso r(c) IsNot Nothing).Select(Function(r) r(c).GetType()).Distinct().ToList()
                table.Columns.Add(name, If(types.Count = 1, types(0), GetType(String)))
            Next
            For Each cells As Object() In rows
                Dim row As DataRow = table.NewRow()
                For c As Integer = 0 To cells.Length - 1
                    If cells(c) IsNot Nothing Then row(c) = If(table.Columns(c).DataType Is GetType(String), cells(c).ToString(), cells(c))
                Next
                table.Rows.Add(row)
            Next
            Return table
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property Connection As OleDbConnection
        Public Property CommandText As String

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Connection.Query(CommandText))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The rows of a query, read forward; Item(name) throws for a missing column.</summary>
    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly result As DataTable
        Private position As Integer = -1

        Friend Sub New(ByVal result As DataTable)
            Me.result = result
        End Sub

        Public Function Read() As Boolean
            position += 1
            Return position < result.Rows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return result.Rows(position)(name)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly command As OleDbCommand

        Public Sub New(ByVal command As OleDbCommand)
            Me.command = command
        End Sub

        Public Sub New(ByVal selectText As String, ByVal connection As OleDbConnection)
            command = New OleDbCommand With {.Connection = connection, .CommandText = selectText}
        End Sub

        ''' <summary>Adds the query's rows as the table "Table".</summary>
        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Dim result As DataTable = Run()
            dataSet.Tables.Add(result)
            Return result.Rows.Count
        End Function

        ''' <summary>Adds the query's columns and rows to the table.</summary>
        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Dim result As DataTable = Run()
            dataTable.Load(result.CreateDataReader())
            Return result.Rows.Count
        End Function

        ' The provider's adapter opens a closed connection for the query and closes it again.
        Private Function Run() As DataTable
            If command.Connection.IsOpen Then Return command.Connection.Query(command.CommandText)
            command.Connection.Open()
            Try
                Return command.Connection.Query(command.CommandText)
            Finally
                command.Connection.Close()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
