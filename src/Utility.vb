Imports System.Data.OleDb

''' <summary>
''' Reads uploaded spreadsheet files into a DataTable for the upload preview pages.
''' </summary>
Public Module Utility
    ''' <summary>
    ''' The first line gives the column names; every later non-empty line is a row. Fields may be
    ''' quoted to hold commas, with "" for a quote inside. Missing fields are "", extra ones are
    ''' dropped.
    ''' </summary>
    Public Function ConvertCSVtoDataTable(ByVal strFilePath As String) As DataTable
        Dim dt As New DataTable()
        Dim lines() As String = System.IO.File.ReadAllLines(strFilePath)
        If lines.Length = 0 Then Return dt
        For Each strHeader As String In SplitCSVLine(lines(0))
            dt.Columns.Add(strHeader.Trim())
        Next
        For i As Integer = 1 To lines.Length - 1
            If lines(i).Trim() = "" Then Continue For
            Dim fields As List(Of String) = SplitCSVLine(lines(i))
            Dim row As DataRow = dt.NewRow()
            For c As Integer = 0 To dt.Columns.Count - 1
                row(c) = If(c < fields.Count, fields(c), "")
            Next
            dt.Rows.Add(row)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Reads the worksheet Sheet1 through the Excel OLE DB provider named in connString. An
    ''' unreadable workbook gives an empty table.
    ''' </summary>
    Public Function ConvertXLSXtoDataTable(ByVal strFilePath As String, ByVal connString As String) As DataTable
        Dim dt As New DataTable()
        Try
            Using conn As New OleDbConnection(connString)
                Dim strXLSsql As String = <![CDATA[
                                SELECT * FROM [Sheet1$]
                    ]]>.Value
                Using adapter As New OleDbDataAdapter(strXLSsql, conn)
                    adapter.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return dt
    End Function

    Private Function SplitCSVLine(ByVal strLine As String) As List(Of String)
        Dim fields As New List(Of String)
        Dim field As New System.Text.StringBuilder()
        Dim inQuotes As Boolean = False
        Dim i As Integer = 0
        While i < strLine.Length
            Dim ch As Char = strLine(i)
            If inQuotes Then
                If ch <> """"c Then
                    field.Append(ch)
                ElseIf i + 1 < strLine.Length AndAlso strLine(i + 1) = """"c Then
                    field.Append(""""c)
                    i += 1
                Else
                    inQuotes = False
                End If
            ElseIf ch = """"c Then
                inQuotes = True
            ElseIf ch = ","c Then
                fields.Add(field.ToString())
                field.Clear()
            Else
                field.Append(ch)
            End If
            i += 1
        End While
        fields.Add(field.ToString())
        Return fields
    End Function
End Module
