Imports System.Web.Mvc
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
''' <summary>
''' One teacher: the admin pages' model for listing, editing and removing teachers, one row of
''' a bulk upload, and the teacher's current class, subject, school and grade level.
''' </summary>
Public Class TeacherData
    ''' <summary>
    ''' Key for LoadTeacherInfo, LoadCoursesTaughtByTeacher and GetTeachingClasses.
    ''' CreateTeacherAccount overwrites it with the new row's identity, and its success message
    ''' shows that value as the login ID. RemoveTeacherFromSystem and UpdateTeacherINSystem ignore
    ''' it and use SelectedTeacher instead.
    ''' </summary>
    Public Property TeacherID As Integer
    Public Property Firstname As String
    Public Property Lastname As String
    Public Property Emailaddress As String
    ''' <summary>
    ''' Stays text in both directions. Loads write the current culture's short date or "", uploads
    ''' and forms put raw text here, and JoindateValue turns it back into a date or NULL when
    ''' saving.
    ''' </summary>
    Public Property Joindate As String
    Public Property Schoolname As String
    Public Property CurrentClassID As Integer
    Public Property CurrentSubjectID As Integer
    Public Property GradeLevelID As Integer
    Public Property SchoolID As Integer
    ''' <summary>
    ''' Methods report through Successmessage and Errormessage instead of throwing. None of them
    ''' clears either one first, so a message from an earlier call on the same instance stays until
    ''' the caller resets it.
    ''' </summary>
    Public Property Successmessage As String
    Public Property Errormessage As String
    ''' <summary>
    ''' The teacher id as text, as posted from a TeachersList choice; LoadTeachersList fills each
    ''' item's Value with the TeacherID.
    ''' </summary>
    Public Property SelectedTeacher As String
    Public Property TeachersList As New List(Of SelectListItem)
    ''' <summary>
    ''' Filled by LoadTeachersFromXLSandXLSX, which sets only Firstname, Lastname, Joindate and
    ''' Schoolname on each item and appends without clearing.
    ''' </summary>
    Public Property TeachersDataList As New List(Of TeacherData)
    Public Property lstCoursesTaught As New List(Of CourseData)

    ''' <summary>
    ''' Loads the Teachers row for TeacherID. NULL ids become 0 and NULL text "". When no row
    ''' matches, the properties keep their values.
    ''' </summary>
    Public Sub LoadTeacherInfo()
        Dim str As String
        Try
            ' If the connection string is missing from configuration, reading ConnectionString
            ' fails here and ends in the catch below like any database error.
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                SELECT Firstname, Lastname, Emailaddress, Joindate, CurrentClassID, CurrentSubjectID, GradeLevelID, SchoolID
                                FROM Teachers WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        ' The connection is opened through the command before the text and
                        ' parameter are set. Using disposes the reader, command and connection in
                        ' reverse order even when a read throws.
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@TeacherID", TeacherID)
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        ' Only the first row is read and any further row is ignored. Properties
                        ' are assigned one by one, so an exception partway through, such as a
                        ' Joindate that Parse rejects, leaves the earlier fields already
                        ' overwritten.
                        If reader.Read() Then
                            ' ToString of a DBNull is "", which is how NULL text columns become
                            ' empty strings.
                            Firstname = reader("Firstname").ToString
                            Lastname = reader("Lastname").ToString
                            Emailaddress = reader("Emailaddress").ToString
                            ' The column value is turned into text and parsed again, then shown
                            ' with ToShortDateString in the current culture, so any stored time of
                            ' day is dropped.
                            Joindate = If(IsDBNull(reader("Joindate")), "", DateTime.Parse(reader("Joindate")).ToShortDateString)
                            ' Each of the four ids falls back to 0, the value LoadActiveIDs also
                            ' treats as "not set".
                            CurrentClassID = If(IsDBNull(reader("CurrentClassID")), 0, CInt(reader("CurrentClassID")))
                            CurrentSubjectID = If(IsDBNull(reader("CurrentSubjectID")), 0, CInt(reader("CurrentSubjectID")))
                            GradeLevelID = If(IsDBNull(reader("GradeLevelID")), 0, CInt(reader("GradeLevelID")))
                            SchoolID = If(IsDBNull(reader("SchoolID")), 0, CInt(reader("SchoolID")))
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure ends here with a fixed text, including a missing connection string or a
            ' bad stored date; the exception itself is not kept.
            Errormessage = "Problem loading the teacher's information"
        End Try
    End Sub

    ''' <summary>
    ''' Fills lstCoursesTaught with the courses (CourseID, Classname) taught by TeacherID.
    ''' </summary>
    Public Sub LoadCoursesTaughtByTeacher()
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                SELECT Courses.CourseID, Classname FROM Courses INNER JOIN TeachersCourses ON Courses.CourseID=
                                TeachersCourses.CourseID WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@TeacherID", TeacherID)
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        While reader.Read()
                            ' The list is never cleared, so a second call on the same instance
                            ' repeats every course. CInt throws on a NULL CourseID, and the catch
                            ' then leaves the courses read so far in the list.
                            lstCoursesTaught.Add(New CourseData With {
                                .CourseID = CInt(reader("CourseID")),
                                .Classname = reader("Classname").ToString
                            })
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading the courses taught"
        End Try
    End Sub

    ''' <summary>
    ''' The classes (ClassID, Classname) TeacherID teaches, from TeachersClasses.
    ''' </summary>
    Public Function GetTeachingClasses() As List(Of ClassData)
        ' A new list on each call, so nothing accumulates across calls. On failure the classes
        ' read before the error are still returned, with Errormessage set.
        Dim lst As New List(Of ClassData)
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                SELECT Classes.ClassID, Classname FROM TeachersClasses INNER JOIN Classes ON TeachersClasses.ClassID=
                                Classes.ClassID WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@TeacherID", TeacherID)
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        While reader.Read()
                            lst.Add(New ClassData With {
                                .ClassID = CInt(reader("ClassID")),
                                .Classname = reader("Classname").ToString
                            })
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading the classes taught"
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Creates the account of one bulk-upload row. Refuses (Errormessage) a row without a first
    ''' or last name, with an unknown school, or whose name a teacher already has.
    ''' </summary>
    Public Sub CreateTeacherAccount()
        ' Built before the checks so every message can name the row. Trim removes the space when
        ' one part is missing: "Ann" and "" give "Ann".
        Dim strName As String = (Firstname & " " & Lastname).Trim
        Dim str As String
        Try
            ' Only Nothing and "" are refused here; a name made of spaces passes this check.
            If String.IsNullOrEmpty(Firstname) OrElse String.IsNullOrEmpty(Lastname) Then
                Errormessage = String.Format("Teacher account not created for {0}: first and last name are required", strName)
                Return
            End If
            ' SchoolID is overwritten by the look-up before the test, so a refused row leaves 0 in
            ' it. An unmatched name, or a look-up that fails, gives 0.
            SchoolID = general.GetSchoolID(Schoolname)
            If SchoolID <= 0 Then
                Errormessage = String.Format("Teacher account not created for {0}: the school '{1}' is not known", strName, Schoolname)
                Return
            End If
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                ' The duplicate test compares first and last name as the database compares text;
                ' email and school play no part.
                str = <![CDATA[
                                SELECT COUNT(TeacherID) FROM Teachers WHERE Firstname=@Firstname AND Lastname=@Lastname
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@Firstname", Firstname)
                        .Parameters.AddWithValue("@Lastname", Lastname)
                        ' Return inside the Using blocks still disposes the command and
                        ' connection. Successmessage is not set on this path.
                        If CInt(.ExecuteScalar()) > 0 Then
                            Errormessage = String.Format("Teacher account not created for {0}: a teacher with this name already exists", strName)
                            Return
                        End If
                        ' The same command is reused. @Firstname and @Lastname from the count
                        ' query stay attached and feed the INSERT, so only @Joindate and @SchoolID
                        ' are added.
                        .CommandText = <![CDATA[
                                INSERT INTO Teachers (Firstname, Lastname, Joindate, SchoolID) VALUES (@Firstname, @Lastname, @Joindate, @SchoolID)
                    ]]>.Value
                        ' JoindateValue gives DBNull for a blank join date. Text that Date.Parse
                        ' cannot read throws here, before the INSERT runs, and the row ends with
                        ' the general catch message.
                        .Parameters.AddWithValue("@Joindate", JoindateValue())
                        .Parameters.AddWithValue("@SchoolID", SchoolID)
                        .ExecuteNonQuery()
                        ' @@Identity is kept per connection, so it must run on the same open
                        ' connection as the INSERT. Parameters are cleared because this query
                        ' takes none.
                        .CommandText = "SELECT @@Identity"
                        .Parameters.Clear()
                        TeacherID = CInt(.ExecuteScalar())
                    End With
                End Using
            End Using
            ' Reached only after the insert and the identity read, with TeacherID now holding the
            ' new id, e.g. "Teacher account created for Ann Lee. Login ID: 57".
            Successmessage = String.Format("Teacher account created for {0}. Login ID: {1}", strName, TeacherID)
        Catch ex As Exception
            Errormessage = String.Format("Teacher account could not be created for {0}", strName)
        End Try
    End Sub

    ''' <summary>
    ''' TeachersList = every teacher, "Firstname Lastname" with the TeacherID as value.
    ''' </summary>
    Public Sub LoadTeachersList()
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                SELECT TeacherID, Firstname + ' ' + Lastname AS Teachername FROM Teachers
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        ' Cleared only once the query has run. A failure to connect or query keeps
                        ' the previous list, and a failure mid-read leaves a partial one.
                        TeachersList.Clear()
                        While reader.Read()
                            ' In the SQL, a NULL first or last name makes the whole Teachername
                            ' NULL, which ToString shows as "". Value is the id text that
                            ' SelectedTeacher later carries back.
                            TeachersList.Add(New SelectListItem With {
                                .Text = reader("Teachername").ToString,
                                .Value = reader("TeacherID").ToString
                            })
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading the teachers list"
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the teacher SelectedTeacher and the teacher's courses, classes and subjects links.
    ''' False with strError when no teacher row was removed.
    ''' </summary>
    Public Function RemoveTeacherFromSystem(ByRef strError As String) As Boolean
        ' strError is ByRef and written only on failure; on success the caller's value is left as
        ' it was.
        Dim success As Boolean = False
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = "DELETE FROM Teachers WHERE TeacherID=@TeacherID"
                        ' Integer.Parse throws on empty or non-numeric SelectedTeacher, which
                        ' lands in the catch and returns False with the general message. The one
                        ' @TeacherID parameter serves all four DELETE statements.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(SelectedTeacher))
                        ' The link tables are cleared only when a teacher row was actually
                        ' removed. Each DELETE runs on its own, so an exception after the first
                        ' one returns False with the teacher row already gone.
                        If .ExecuteNonQuery() > 0 Then
                            .CommandText = "DELETE FROM TeachersCourses WHERE TeacherID=@TeacherID"
                            .ExecuteNonQuery()
                            .CommandText = "DELETE FROM TeachersClasses WHERE TeacherID=@TeacherID"
                            .ExecuteNonQuery()
                            .CommandText = "DELETE FROM TeachersSubjects WHERE TeacherID=@TeacherID"
                            .ExecuteNonQuery()
                            success = True
                        Else
                            strError = "No teacher was removed: the selected teacher was not found"
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            success = False
            strError = "Problem removing the selected teacher"
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Saves the posted Firstname, Lastname and Joindate (NULL when empty) of SelectedTeacher.
    ''' False with strError when the entries are wrong or no row was updated.
    ''' </summary>
    Public Function UpdateTeacherINSystem(ByRef strError As String) As Boolean
        Dim success As Boolean = False
        Dim iTeacherID As Integer
        Dim dtJoin As Date
        ' The checks run in order, and the first one that fails sets strError; no database work
        ' happens unless all pass. "0", "-3" and "abc" all count as no selection.
        If Not Integer.TryParse(SelectedTeacher, iTeacherID) OrElse iTeacherID <= 0 Then
            strError = "Please select a teacher"
        ElseIf String.IsNullOrWhiteSpace(Firstname) OrElse String.IsNullOrWhiteSpace(Lastname) Then
            strError = "First name and last name are required"
        ElseIf Not String.IsNullOrWhiteSpace(Joindate) AndAlso Not Date.TryParse(Joindate, dtJoin) Then
            strError = "Join date is not a valid date"
        Else
            Try
                Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
                Using conn As New SqlConnection(connecstr)
                    Using comm As New SqlCommand()
                        With comm
                            .Connection = conn
                            .Connection.Open()
                            .CommandText = <![CDATA[
                                UPDATE Teachers SET Firstname=@Firstname, Lastname=@Lastname, Joindate=@Joindate WHERE TeacherID=@TeacherID
                    ]]>.Value
                            .Parameters.AddWithValue("@Firstname", Firstname)
                            .Parameters.AddWithValue("@Lastname", Lastname)
                            .Parameters.AddWithValue("@Joindate", JoindateValue())
                            .Parameters.AddWithValue("@TeacherID", iTeacherID)
                            ' ExecuteNonQuery gives the affected row count. A count of 0 means no
                            ' teacher has iTeacherID, and that case is reported after the
                            ' connection is closed.
                            success = .ExecuteNonQuery() > 0
                        End With
                    End Using
                End Using
                If Not success Then
                    strError = "No teacher was updated: the selected teacher was not found"
                End If
            Catch ex As Exception
                success = False
                strError = "Problem updating the selected teacher"
            End Try
        End If
        Return success
    End Function

    ''' <summary>
    ''' Every teacher with id, names, email, join date (short date) and school name, for the
    ''' admin grid.
    ''' </summary>
    Public Function GetAllTeachersInfoList() As List(Of TeacherData)
        ' Builds fresh TeacherData objects that carry only display fields. Problems set
        ' Errormessage on this instance, not on the items.
        Dim lst As New List(Of TeacherData)
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                ' LEFT JOIN keeps teachers whose SchoolID is NULL or matches no school; their NULL
                ' Schoolname becomes "" through ToString.
                str = <![CDATA[
                                SELECT TeacherID, Firstname, Lastname, Emailaddress, Joindate, Schoolname
                                FROM Teachers LEFT JOIN Schools ON Teachers.SchoolID=Schools.SchoolID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        While reader.Read()
                            lst.Add(New TeacherData With {
                                .TeacherID = CInt(reader("TeacherID")),
                                .Firstname = reader("Firstname").ToString,
                                .Lastname = reader("Lastname").ToString,
                                .Emailaddress = reader("Emailaddress").ToString,
                                .Joindate = If(IsDBNull(reader("Joindate")), "", DateTime.Parse(reader("Joindate")).ToShortDateString),
                                .Schoolname = reader("Schoolname").ToString
                            })
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading the teachers"
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Appends one TeacherData per row of the workbook's Sheet1 (columns Firstname, Lastname,
    ''' JoinDate, School) to TeachersDataList. Needs the Jet/ACE OLE DB providers (Windows).
    ''' </summary>
    Public Sub LoadTeachersFromXLSandXLSX(ByVal strFilePath As String, ByVal connString As String)
        Try
            ' The outer Try catches a bad connection string, a missing provider or a workbook that
            ' cannot be opened. The inner one catches failures while reading rows.
            Using connA As OleDbConnection = New OleDbConnection(connString)
                Dim strXLSsql As String = <![CDATA[
                                SELECT * FROM [Sheet1$]
                    ]]>.Value
                Using cmdA As OleDbCommand = New OleDbCommand()
                    cmdA.Connection = connA
                    With cmdA
                        .Connection.Open()
                        .CommandText = strXLSsql
                        Try
                            ' Columns are looked up by name, so a sheet without a column called
                            ' Firstname, Lastname, JoinDate or School throws on its first row.
                            ' Rows added before a failing row stay in TeachersDataList.
                            Using drA As OleDbDataReader = cmdA.ExecuteReader()
                                While drA.Read()
                                    Me.TeachersDataList.Add(New TeacherData With {
                                        .Firstname = drA("Firstname").ToString(),
                                        .Lastname = drA("Lastname").ToString(),
                                        .Joindate = drA("JoinDate").ToString(),
                                        .Schoolname = drA("School").ToString()
                                    })
                                End While
                            End Using
                        Catch ex As Exception
                            Me.Errormessage = "The data in the teachers' spreadsheet looks like it is not correct.  Please revise and retry."
                        End Try
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem reading data from the teachers' spreadsheet"
        End Try
    End Sub

    ''' <summary>
    ''' Joindate as a parameter value: NULL when empty, else the parsed date.
    ''' </summary>
    Private Function JoindateValue() As Object
        ' Whitespace counts as empty, matching the blank-date rule in UpdateTeacherINSystem.
        If String.IsNullOrWhiteSpace(Joindate) Then
            Return DBNull.Value
        End If
        ' Date.Parse follows the current culture and throws FormatException on unreadable text;
        ' both callers run it inside their Try blocks.
        Return Date.Parse(Joindate)
    End Function
End Class
