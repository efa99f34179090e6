Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' The messages teachers sent to one student (stored by general.SendMessagetoStudent).
''' </summary>
Public Class TeachermessageData
    ''' <summary>
    ''' LoadMessages appends to this list and never clears it, so an instance loaded twice holds
    ''' each message twice.
    ''' </summary>
    Public Property MessagesList As New List(Of String)

    ''' <summary>
    ''' MessagesList = the student's messages, newest first.
    ''' </summary>
    Public Sub LoadMessages(ByVal iStudentID As Integer)
        ' Every failure is swallowed: the caller gets whatever messages were read before the
        ' error, possibly none, and no error text.
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Dim str As String = <![CDATA[
                                SELECT Message FROM TeacherMessages WHERE StudentID=@StudentID ORDER BY MessageID DESC
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@StudentID", iStudentID)
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        While reader.Read()
                            ' ToString turns a NULL Message into "".
                            MessagesList.Add(reader("Message").ToString)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Class
