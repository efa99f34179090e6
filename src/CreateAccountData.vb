Imports System.Web.Mvc
Imports System.Data.SqlClient
Imports System.Configuration
''' <summary>
''' One new teacher or student account, as the administrator enters it: names and the name of
''' the school.
''' </summary>
Public Class CreateAccountData
    Public Property Firstname As String
    Public Property Lastname As String
    Public Property SelectedSchool As String
    Public Property SchoolsList As New List(Of SelectListItem)

    ''' <summary>
    ''' The school pick list: text and value are both the school's name.
    ''' </summary>
    Public Sub LoadSchoolsList()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT Schoolname FROM Schools
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    While reader.Read()
                        SchoolsList.Add(New SelectListItem With {
                        .Text = reader("Schoolname").ToString,
                        .Value = reader("Schoolname").ToString
                    })
                    End While
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Adds the Teachers row. strStatus gets the new login ID, or the reason it failed.
    ''' </summary>
    Public Function CreateTeacherAccount(ByRef strStatus As String) As Boolean
        Dim iNewID As Integer = CreateAccount(<![CDATA[
                          INSERT INTO Teachers(Firstname, Lastname, SchoolID, Joindate) VALUES(@Firstname, @Lastname, @SchoolID, @Joindate)
                    ]]>.Value, strStatus)
        If iNewID > 0 Then
            strStatus = $"Teacher account created for {Firstname} {Lastname}. Login ID: {iNewID}"
        End If
        Return iNewID > 0
    End Function

    ''' <summary>
    ''' Adds the Students row. strStatus gets the new login ID, or a line naming the student and
    ''' the reason it failed, ending in "&lt;br/&gt;".
    ''' </summary>
    Public Function CreateStudentAccount(ByRef strStatus As String) As Boolean
        Dim iNewID As Integer = CreateAccount(<![CDATA[
                          INSERT INTO Students(Firstname, Lastname, SchoolID, Joindate) VALUES(@Firstname, @Lastname, @SchoolID, @Joindate)
                    ]]>.Value, strStatus)
        If iNewID > 0 Then
            strStatus = $"Student account created for {Firstname} {Lastname}. Login ID: {iNewID}"
        Else
            strStatus = $"Account for : {Firstname} {Lastname}, Reason: {strStatus}<br/>"
        End If
        Return iNewID > 0
    End Function

    ''' <summary>
    ''' Checks the names and the school, then runs the INSERT (parameters @Firstname, @Lastname,
    ''' @SchoolID, @Joindate) and returns the new id, or 0 with the reason in strError.
    ''' </summary>
    Private Function CreateAccount(ByVal strInsertSQL As String, ByRef strError As String) As Integer
        Dim iNewID As Integer = 0
        If String.IsNullOrWhiteSpace(Firstname) OrElse String.IsNullOrWhiteSpace(Lastname) Then
            strError = "First name and last name are required"
            Return 0
        End If
        Dim iSchoolID As Integer = general.GetSchoolID(SelectedSchool)
        If iSchoolID = 0 Then
            strError = $"School '{SelectedSchool}' was not found"
            Return 0
        End If
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = strInsertSQL
                        .Parameters.AddWithValue("@Firstname", Firstname.Trim())
                        .Parameters.AddWithValue("@Lastname", Lastname.Trim())
                        .Parameters.AddWithValue("@SchoolID", iSchoolID)
                        .Parameters.AddWithValue("@Joindate", Date.Today)
                        .ExecuteNonQuery()
                    End With
                End Using
                ' @@Identity belongs to the connection, so it is read on the same open one.
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .CommandText = "SELECT @@Identity"
                        iNewID = CInt(.ExecuteScalar())
                    End With
                End Using
            End Using
        Catch ex As Exception
            iNewID = 0
            strError = "The account could not be saved"
        End Try
        Return iNewID
    End Function
End Class
