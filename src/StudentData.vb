Imports System.Web.HttpContext
Imports System.Web.Mvc
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
''' <summary>
''' One student: the model of the admin, teacher and student pages that create, list, edit,
''' enrol and remove students, and one row of a bulk upload.
''' </summary>
Public Class StudentData
    ''' <summary>
    ''' Set by LoadStudentInfo, AddStudenttoCourse, RemoveStudentFromCourse and CreateStudentAccount
    ''' (the new id); the enrolment queries read it, so it must be set before they run.
    ''' </summary>
    Public Property StudentID As Integer
    Public Property Firstname As String
    Public Property Lastname As String
    Public Property Joindate As String
    Public Property Schoolname As String
    ''' <summary>
    ''' Methods report outcomes by setting Errormessage or Successmessage rather than throwing; no
    ''' method clears them, so an earlier message stays until it is overwritten.
    ''' </summary>
    Public Property Errormessage As String
    Public Property Successmessage As String
    ''' <summary>
    ''' Text value from the student pick list: UpdateStudentINSystem parses it with TryParse, while
    ''' RemoveStudentFromSystem, AddStudenttoCourse and RemoveStudentFromCourse use Integer.Parse,
    ''' which throws on non-numeric text.
    ''' </summary>
    Public Property SelectedStudent As String
    Public Property SelectedCourse As Integer
    ''' <summary>
    ''' A SchoolID bound from the school pick list, whose values are ids; 0 means none chosen, which
    ''' lets CreateStudentAccount look the school up by Schoolname instead.
    ''' </summary>
    Public Property SelectedSchool As Integer
    ''' <summary>
    ''' 0 means no grade level and is stored as NULL when the account is created.
    ''' </summary>
    Public Property SelectedGradeLevel As Integer
    Public Property StudentsList As New List(Of SelectListItem)
    Public Property CoursesList As New List(Of SelectListItem)
    Public Property ClassesList As New List(Of SelectListItem)
    Public Property SchoolsList As New List(Of SelectListItem)
    Public Property GradeLevelsList As New List(Of SelectListItem)
    ''' <summary>
    ''' Filled by LoadStudentsFromXLSandXLSX with one object per spreadsheet row, each ready for its
    ''' own CreateStudentAccount call.
    ''' </summary>
    Public Property StudentsDataList As New List(Of StudentData)

    ''' <summary>
    ''' StudentsList = every student.
    ''' </summary>
    Public Sub LoadStudentsList()
        ' In SQL Server a NULL first or last name makes the concatenated name NULL, which the pick
        ' list then shows as empty text.
        LoadPickList(StudentsList, <![CDATA[
                                SELECT StudentID, Firstname + ' ' + Lastname AS Studentname FROM Students
                    ]]>.Value)
    End Sub

    ''' <summary>
    ''' Deletes the student SelectedStudent with the student's enrolments and tests. False with
    ''' strError when no student row was removed.
    ''' </summary>
    Public Function RemoveStudentFromSystem(ByRef strError As String) As Boolean
        Dim success As Boolean = False
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = "DELETE FROM Students WHERE StudentID=@StudentID"
                        ' The parse is inside the Try, so a non-numeric selection ends in the
                        ' Catch's message.
                        .Parameters.AddWithValue("@StudentID", Integer.Parse(SelectedStudent))
                        ' Enrolments and tests are deleted only when the Students row was; the
                        ' same command and its @StudentID parameter are reused for both
                        ' statements.
                        If .ExecuteNonQuery() > 0 Then
                            .CommandText = "DELETE FROM CoursesStudents WHERE StudentID=@StudentID"
                            ' The deletes run one after another as separate statements; an error
                            ' after the first leaves what was already deleted and the call returns
                            ' False through the Catch.
                            .ExecuteNonQuery()
                            .CommandText = "DELETE FROM StudentsTests WHERE StudentID=@StudentID"
                            .ExecuteNonQuery()
                            success = True
                        Else
                            strError = "No student was removed: the selected student was not found"
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            success = False
            strError = "Problem removing the selected student"
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Saves the posted Firstname, Lastname and Joindate (NULL when empty) of SelectedStudent.
    ''' False with strError when the entries are wrong or no row was updated.
    ''' </summary>
    Public Function UpdateStudentINSystem(ByRef strError As String) As Boolean
        Dim success As Boolean = False
        Dim iStudentID As Integer
        Dim dtJoin As Date
        ' The checks run in this order and stop at the first failure: selection, then names, then
        ' join date, so only one message is returned.
        If Not Integer.TryParse(SelectedStudent, iStudentID) OrElse iStudentID <= 0 Then
            strError = "Please select a student"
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
                                UPDATE Students SET Firstname=@Firstname, Lastname=@Lastname, Joindate=@Joindate WHERE StudentID=@StudentID
                    ]]>.Value
                            ' Names are saved as entered, without trimming, unlike in
                            ' CreateAccountData.
                            .Parameters.AddWithValue("@Firstname", Firstname)
                            .Parameters.AddWithValue("@Lastname", Lastname)
                            .Parameters.AddWithValue("@Joindate", JoindateValue())
                            .Parameters.AddWithValue("@StudentID", iStudentID)
                            ' Zero rows means no student has that id; this is handled below as a
                            ' message, not as an error.
                            success = .ExecuteNonQuery() > 0
                        End With
                    End Using
                End Using
                If Not success Then
                    strError = "No student was updated: the selected student was not found"
                End If
            Catch ex As Exception
                success = False
                strError = "Problem updating the selected student"
            End Try
        End If
        Return success
    End Function

    ''' <summary>
    ''' Every student with id, names, join date (short date) and school name.
    ''' </summary>
    Public Function GetAllStudentsInfoList() As List(Of StudentData)
        ' The LEFT JOIN keeps students without a matching school row; their Schoolname is NULL and
        ' becomes "".
        Return ReadStudents(<![CDATA[
                                SELECT StudentID, Firstname, Lastname, Joindate, Schoolname
                                FROM Students LEFT JOIN Schools ON Students.SchoolID=Schools.SchoolID
                    ]]>.Value)
    End Function

    ''' <summary>
    ''' The distinct classes of the subjects of the courses StudentID is enrolled in.
    ''' </summary>
    Public Function GetEnrolledClasses() As List(Of ClassData)
        Dim lst As New List(Of ClassData)
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                ' Walks from enrolment to course, course to subject and subject to class; DISTINCT
                ' collapses a class reached through several enrolled courses into one entry.
                ' StudentID must be set before the call.
                str = <![CDATA[
                                SELECT DISTINCT Classes.ClassID, Classes.Classname FROM CoursesStudents
                                INNER JOIN Courses ON CoursesStudents.CourseID=Courses.CourseID
                                INNER JOIN Subjects ON Courses.SubjectID=Subjects.SubjectID
                                INNER JOIN Classes ON Subjects.ClassID=Classes.ClassID
                                WHERE CoursesStudents.StudentID=@StudentID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@StudentID", StudentID)
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        While reader.Read()
                            ' Only ClassID and Classname are filled; the schedule fields of these
                            ' ClassData objects stay Nothing.
                            lst.Add(New ClassData With {
                                .ClassID = CInt(reader("ClassID")),
                                .Classname = reader("Classname").ToString
                            })
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Rows read before the error stay in the returned list.
            Errormessage = "Problem loading the enrolled classes"
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' The courses StudentID is enrolled in. Start and end dates stay unset when NULL.
    ''' </summary>
    Public Function GetEnrolledCourses() As List(Of CourseData)
        Dim lst As New List(Of CourseData)
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                SELECT Courses.CourseID, Classname, Description, Startdate, Enddate FROM Courses
                                INNER JOIN CoursesStudents ON Courses.CourseID=CoursesStudents.CourseID
                                WHERE StudentID=@StudentID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@StudentID", StudentID)
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        While reader.Read()
                            Dim cou As New CourseData With {
                                .CourseID = CInt(reader("CourseID")),
                                .Classname = reader("Classname").ToString,
                                .CourseDescription = reader("Description").ToString
                            }
                            ' CDate needs a non-NULL value, hence the check before each date.
                            If Not IsDBNull(reader("Startdate")) Then
                                cou.Startdate = CDate(reader("Startdate"))
                            End If
                            If Not IsDBNull(reader("Enddate")) Then
                                cou.Enddate = CDate(reader("Enddate"))
                            End If
                            lst.Add(cou)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading the enrolled courses"
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' CoursesList = every course.
    ''' </summary>
    Public Sub LoadAvailableCoursesForDDL()
        LoadPickList(CoursesList, <![CDATA[
                                SELECT CourseID, Classname FROM Courses
                    ]]>.Value)
    End Sub

    Public Sub LoadCurrentStudentInfo()
        ' Uses the StudentID already set on this object, so it must be assigned first.
        LoadStudentInfo(StudentID)
    End Sub

    ''' <summary>
    ''' True when StudentID is enrolled in the course.
    ''' </summary>
    Public Function IsStudentRegisteredinCourse(ByVal iCourseID As Integer) As Boolean
        Dim exists As Boolean = False
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                SELECT COUNT(EntryID) FROM CoursesStudents WHERE StudentID=@StudentID AND CourseID=@CourseID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@StudentID", StudentID)
                        .Parameters.AddWithValue("@CourseID", iCourseID)
                        ' COUNT returns a row even with no matches, so ExecuteScalar gives 0 here
                        ' rather than Nothing.
                        exists = CInt(.ExecuteScalar()) > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            ' An error answers False, so AddStudenttoCourse then goes on to attempt the enrolment.
            exists = False
        End Try
        Return exists
    End Function

    ''' <summary>
    ''' Enrols StudentID in the course; False when no such course exists or on an error.
    ''' </summary>
    Public Function RegisterStudentinCourse(ByVal iCourseID As Integer) As Boolean
        ' No check for an existing enrolment happens here; AddStudenttoCourse calls
        ' IsStudentRegisteredinCourse first.
        Dim success As Boolean = False
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                ' Selecting from Courses inserts nothing for a course id that does not exist.
                str = <![CDATA[
                                INSERT INTO CoursesStudents (StudentID, CourseID)
                                SELECT @StudentID, CourseID FROM Courses WHERE CourseID=@CourseID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@StudentID", StudentID)
                        .Parameters.AddWithValue("@CourseID", iCourseID)
                        ' One row is inserted when the course exists and none when it does not,
                        ' which makes success False.
                        success = .ExecuteNonQuery() > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            success = False
        End Try
        Return success
    End Function

    ''' <summary>
    ''' CoursesList = the courses StudentID is enrolled in.
    ''' </summary>
    Public Sub LoadCoursesEnrolledInDDL()
        LoadPickList(CoursesList, <![CDATA[
                                SELECT Courses.CourseID, Classname FROM Courses INNER JOIN CoursesStudents ON Courses.CourseID=
                                CoursesStudents.CourseID WHERE StudentID=@ID
                    ]]>.Value, StudentID)
    End Sub

    ''' <summary>
    ''' Removes the student's enrolment in the course; True when a row was removed.
    ''' </summary>
    Public Function DeRegisterStudentFromClass(ByVal iCourseID As Integer, ByVal iStudentID As Integer) As Boolean
        ' Takes the student id as an argument rather than reading StudentID.
        Dim success As Boolean = False
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                DELETE FROM CoursesStudents WHERE CourseID=@CourseID AND StudentID=@StudentID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@CourseID", iCourseID)
                        .Parameters.AddWithValue("@StudentID", iStudentID)
                        success = .ExecuteNonQuery() > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            success = False
        End Try
        Return success
    End Function

    Public Sub LoadSchoolsList()
        ' Unlike CreateAccountData's school list, Value here is the SchoolID, which binds to the
        ' Integer SelectedSchool.
        LoadPickList(SchoolsList, <![CDATA[
                                SELECT SchoolID, Schoolname FROM Schools
                    ]]>.Value)
    End Sub

    Public Sub LoadGradeLevelsList()
        ' Value is the GradeLevelID, which binds to SelectedGradeLevel.
        LoadPickList(GradeLevelsList, <![CDATA[
                                SELECT GradeLevelID, GradeLevelname FROM GradeLevels
                    ]]>.Value)
    End Sub

    ''' <summary>
    ''' Creates the account from the create form (SelectedSchool) or a bulk-upload row (Schoolname,
    ''' resolved here). Refuses (Errormessage) an unknown school or a student of the same name
    ''' already at that school.
    ''' </summary>
    Public Sub CreateStudentAccount()
        ' Trim removes the separating space when a name part is missing, so empty first and last
        ' names give "".
        Dim strName As String = (Firstname & " " & Lastname).Trim
        Dim str As String
        Try
            ' A create-form post with SelectedSchool 5 is used as is; a row with SelectedSchool 0
            ' and Schoolname set is resolved here by name.
            If SelectedSchool = 0 AndAlso Not String.IsNullOrEmpty(Schoolname) Then
                SelectedSchool = general.GetSchoolID(Schoolname)
            End If
            ' Any id of 0 or below, from the form or the lookup, refuses the account before the
            ' duplicate check runs.
            If SelectedSchool <= 0 Then
                Errormessage = String.Format("Student account not created for {0}: the school is not known", strName)
                Return
            End If
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                SELECT COUNT(StudentID) FROM Students WHERE Firstname=@Firstname AND Lastname=@Lastname AND SchoolID=@SchoolID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        ' The duplicate check binds the names exactly as entered, untrimmed.
                        .Parameters.AddWithValue("@Firstname", Firstname)
                        .Parameters.AddWithValue("@Lastname", Lastname)
                        .Parameters.AddWithValue("@SchoolID", SelectedSchool)
                        ' A match on first name, last name and school stops the call with only
                        ' Errormessage set.
                        If CInt(.ExecuteScalar()) > 0 Then
                            Errormessage = String.Format("Student account not created for {0}: this student already exists at the school", strName)
                            Return
                        End If
                        ' Reuses the command, so the three parameters of the check stay bound and
                        ' only @Joindate and @GradeLevelID are added.
                        .CommandText = <![CDATA[
                                INSERT INTO Students (Firstname, Lastname, Joindate, SchoolID, GradeLevelID)
                                VALUES (@Firstname, @Lastname, @Joindate, @SchoolID, @GradeLevelID)
                    ]]>.Value
                        ' JoindateValue throws on a join date that is not a date, which ends in
                        ' the Catch.
                        .Parameters.AddWithValue("@Joindate", JoindateValue())
                        ' CObj gives both branches of If the type Object, so either the id or
                        ' DBNull can be passed.
                        .Parameters.AddWithValue("@GradeLevelID", If(SelectedGradeLevel > 0, CObj(SelectedGradeLevel), DBNull.Value))
                        .ExecuteNonQuery()
                        ' @@Identity is per connection, so it is read on the same open connection
                        ' right after the INSERT; clearing the parameters leaves the plain SELECT
                        ' with none bound.
                        .CommandText = "SELECT @@Identity"
                        .Parameters.Clear()
                        ' StudentID now holds the new id, which the success message shows as the
                        ' login ID.
                        StudentID = CInt(.ExecuteScalar())
                    End With
                End Using
            End Using
            Successmessage = String.Format("Student account created for {0}. Login ID: {1}", strName, StudentID)
        Catch ex As Exception
            Errormessage = String.Format("Student account could not be created for {0}", strName)
        End Try
    End Sub

    ''' <summary>
    ''' CoursesList = the logged-in teacher's courses.
    ''' </summary>
    Public Sub LoadCoursesTaughtbyTeacher()
        ' LoggedinTeacherID gives 0 when no teacher is in the session, and that 0 is still bound
        ' to @ID.
        LoadPickList(CoursesList, <![CDATA[
                                SELECT Courses.CourseID, Classname FROM Courses INNER JOIN TeachersCourses ON Courses.CourseID=
                                TeachersCourses.CourseID WHERE TeacherID=@ID
                    ]]>.Value, LoggedinTeacherID())
    End Sub

    ''' <summary>
    ''' Enrols SelectedStudent in SelectedCourse unless already enrolled.
    ''' </summary>
    Public Function AddStudenttoCourse() As Boolean
        ' Integer.Parse is outside any Try here, so a non-numeric selection throws to the caller;
        ' StudentID is set because the enrolment helpers read it.
        StudentID = Integer.Parse(SelectedStudent)
        Dim strStudent As String = general.GetStudentName(StudentID)
        ' The names are looked up first, for the messages; an unknown course gives "" here.
        Dim strCourse As String = GetCourseName(SelectedCourse)
        If IsStudentRegisteredinCourse(SelectedCourse) Then
            Errormessage = String.Format("{0} is already enrolled in {1}", strStudent, strCourse)
            Return False
        End If
        If RegisterStudentinCourse(SelectedCourse) Then
            Successmessage = String.Format("{0} has been enrolled in {1}", strStudent, strCourse)
            Return True
        End If
        Errormessage = String.Format("Problem enrolling {0} in {1}", strStudent, strCourse)
        Return False
    End Function

    ''' <summary>
    ''' Removes SelectedStudent's enrolment in SelectedCourse.
    ''' </summary>
    Public Function RemoveStudentFromCourse() As Boolean
        ' Same parse and name lookups as AddStudenttoCourse, with the same throw on a non-numeric
        ' selection.
        StudentID = Integer.Parse(SelectedStudent)
        Dim strStudent As String = general.GetStudentName(StudentID)
        Dim strCourse As String = GetCourseName(SelectedCourse)
        If DeRegisterStudentFromClass(SelectedCourse, StudentID) Then
            Successmessage = String.Format("{0} has been removed from {1}", strStudent, strCourse)
            Return True
        End If
        ' DeRegisterStudentFromClass returns False both when no row matched and on an error, and
        ' either case gives this message.
        Errormessage = String.Format("{0} is not enrolled in {1}", strStudent, strCourse)
        Return False
    End Function

    ''' <summary>
    ''' The distinct students enrolled in any course of the logged-in teacher.
    ''' </summary>
    Public Function GetStudentsinTeacherCourses() As List(Of StudentData)
        ' Students.StudentID is qualified because CoursesStudents has the same column; DISTINCT
        ' keeps a student enrolled in two of the teacher's courses to one entry.
        Return ReadStudents(<![CDATA[
                                SELECT DISTINCT Students.StudentID, Firstname, Lastname, Joindate, Schoolname FROM Students
                                INNER JOIN CoursesStudents ON Students.StudentID=CoursesStudents.StudentID
                                INNER JOIN TeachersCourses ON CoursesStudents.CourseID=TeachersCourses.CourseID
                                LEFT JOIN Schools ON Students.SchoolID=Schools.SchoolID
                                WHERE TeachersCourses.TeacherID=@ID
                    ]]>.Value, LoggedinTeacherID())
    End Function

    ''' <summary>
    ''' Appends one StudentData per row of the workbook's Sheet1 (columns Firstname, Lastname,
    ''' JoinDate, School) to StudentsDataList. Needs the Jet/ACE OLE DB providers (Windows).
    ''' </summary>
    Public Sub LoadStudentsFromXLSandXLSX(ByVal strFilePath As String, ByVal connString As String)
        Try
            ' connString is opened as given, so it must name the workbook and a matching OLE DB
            ' provider.
            Using connA As OleDbConnection = New OleDbConnection(connString)
                ' "Sheet1$" with the dollar sign is how the Jet/ACE providers address a whole
                ' worksheet; the columns are then read by their header names.
                Dim strXLSsql As String = <![CDATA[
                                SELECT * FROM [Sheet1$]
                    ]]>.Value
                Using cmdA As OleDbCommand = New OleDbCommand()
                    cmdA.Connection = connA
                    With cmdA
                        .Connection.Open()
                        .CommandText = strXLSsql
                        ' This inner Try catches errors while reading rows, such as a missing
                        ' column, and gives the data message; the outer one catches a failure to
                        ' open the workbook.
                        Try
                            Using drA As OleDbDataReader = cmdA.ExecuteReader()
                                While drA.Read()
                                    ' A date cell converted by ToString comes out in the current
                                    ' culture, which JoindateValue later parses back with the same
                                    ' culture; an empty cell gives "".
                                    Dim objStudent As New StudentData With {
                                        .Firstname = drA("Firstname").ToString(),
                                        .Lastname = drA("Lastname").ToString(),
                                        .Joindate = drA("JoinDate").ToString(),
                                        .Schoolname = drA("School").ToString()
                                    }
                                    ' The school is resolved per row here; CreateStudentAccount
                                    ' refuses rows where this gave 0 or less.
                                    objStudent.SelectedSchool = general.GetSchoolID(objStudent.Schoolname)
                                    ' Rows are appended to whatever the list already holds, and
                                    ' rows read before an error stay in it.
                                    Me.StudentsDataList.Add(objStudent)
                                End While
                            End Using
                        Catch ex As Exception
                            Me.Errormessage = "The data in the students' spreadsheet looks like it is not correct.  Please revise and retry."
                        End Try
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem reading data from the students' spreadsheet"
        End Try
    End Sub

    ''' <summary>
    ''' ClassesList = the logged-in teacher's classes.
    ''' </summary>
    Public Sub LoadTaughtClassesList()
        LoadPickList(ClassesList, <![CDATA[
                                SELECT Classes.ClassID, Classname FROM TeachersClasses INNER JOIN Classes ON TeachersClasses.ClassID=
                                Classes.ClassID WHERE TeacherID=@ID
                    ]]>.Value, LoggedinTeacherID())
    End Sub

    ''' <summary>
    ''' StudentsList = the students of the school.
    ''' </summary>
    Public Sub LoadStudentsFromThisSchoolList(ByVal iSchoolID As Integer)
        LoadPickList(StudentsList, <![CDATA[
                                SELECT StudentID, Firstname + ' ' + Lastname AS Studentname FROM Students WHERE SchoolID=@ID
                    ]]>.Value, iSchoolID)
    End Sub

    ''' <summary>
    ''' StudentsList = the students enrolled in course iClassID (a CourseID).
    ''' </summary>
    Public Sub LoadStudentsAlreadyinClass(ByVal iClassID As Integer)
        LoadPickList(StudentsList, <![CDATA[
                                SELECT Students.StudentID, Firstname + ' ' + Lastname AS Studentname FROM Students INNER JOIN CoursesStudents ON Students.StudentID=
                                CoursesStudents.StudentID WHERE CourseID=@ID
                    ]]>.Value, iClassID)
    End Sub

    ''' <summary>
    ''' Loads the student's names, join date (short date, "" when NULL), school and grade level
    ''' (0 when NULL).
    ''' </summary>
    Public Sub LoadStudentInfo(ByVal iStudentID As Integer)
        ' Set before the Try, so StudentID holds the requested id even when the load fails.
        StudentID = iStudentID
        Try
            Dim objProfile As New ProfileData With {.StudentID = iStudentID}
            objProfile.LoadStudentInfo()
            ' Fields are copied only when ProfileData reports "STUDENT"; otherwise they keep their
            ' earlier values and no message is set.
            If objProfile.Status = "STUDENT" Then
                Firstname = objProfile.Firstname
                Lastname = objProfile.Lastname
                Joindate = objProfile.Joindate
                SelectedSchool = objProfile.SchoolID
                SelectedGradeLevel = objProfile.GradeLevelID
            End If
        Catch ex As Exception
            Errormessage = "Problem loading the student's information"
        End Try
    End Sub

    ''' <summary>
    ''' Replaces lst with the rows of the query: first column the id (Value), second the name
    ''' (Text). When iID is given it is bound to @ID.
    ''' </summary>
    Private Sub LoadPickList(ByVal lst As List(Of SelectListItem), ByVal str As String, Optional ByVal iID As Integer? = Nothing)
        Try
            ' lst is the property's own list object, so clearing and filling it changes whichever
            ' list was passed; Clear runs first so a reload does not duplicate items.
            lst.Clear()
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        ' Nullable so that 0 can still be bound: LoadCoursesTaughtbyTeacher with
                        ' no teacher in session passes 0, HasValue is True, and @ID is bound to 0.
                        If iID.HasValue Then
                            .Parameters.AddWithValue("@ID", iID.Value)
                        End If
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        While reader.Read()
                            ' Columns are read by position, 0 as Value and 1 as Text, so each
                            ' query must select the id first and the name second.
                            lst.Add(New SelectListItem With {
                                .Text = reader(1).ToString,
                                .Value = reader(0).ToString
                            })
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Items added before the error stay in the list.
            Errormessage = "Problem loading a selection list"
        End Try
    End Sub

    ''' <summary>
    ''' The students (StudentID, Firstname, Lastname, Joindate, Schoolname) the query returns.
    ''' When iID is given it is bound to @ID.
    ''' </summary>
    Private Function ReadStudents(ByVal str As String, Optional ByVal iID As Integer? = Nothing) As List(Of StudentData)
        Dim lst As New List(Of StudentData)
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        If iID.HasValue Then
                            .Parameters.AddWithValue("@ID", iID.Value)
                        End If
                    End With
                    Using reader As SqlDataReader = comm.ExecuteReader()
                        While reader.Read()
                            ' NULL join dates become ""; other dates are parsed from the column
                            ' and written as a short date in the current culture.
                            lst.Add(New StudentData With {
                                .StudentID = CInt(reader("StudentID")),
                                .Firstname = reader("Firstname").ToString,
                                .Lastname = reader("Lastname").ToString,
                                .Joindate = If(IsDBNull(reader("Joindate")), "", DateTime.Parse(reader("Joindate")).ToShortDateString),
                                .Schoolname = reader("Schoolname").ToString
                            })
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading the students"
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' The course's Classname, "" when not found.
    ''' </summary>
    Private Function GetCourseName(ByVal iCourseID As Integer) As String
        Dim strName As String = ""
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = "SELECT Classname FROM Courses WHERE CourseID=@CourseID"
                        .Parameters.AddWithValue("@CourseID", iCourseID)
                        ' ExecuteScalar gives Nothing when no course matches and DBNull when
                        ' Classname is NULL; both leave the name "".
                        Dim result = .ExecuteScalar()
                        If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                            strName = result.ToString
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            strName = ""
        End Try
        Return strName
    End Function

    ''' <summary>
    ''' The logged-in teacher's id from the session, 0 when none.
    ''' </summary>
    Private Function LoggedinTeacherID() As Integer
        ' IsNumeric is False for Nothing, so a session without a teacher gives 0; otherwise CInt
        ' converts the stored value, for example "12" gives 12.
        If IsNumeric(Current.Session("LoggedinTeacherID")) Then
            Return CInt(Current.Session("LoggedinTeacherID"))
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Joindate as a parameter value: NULL when empty, else the parsed date.
    ''' </summary>
    Private Function JoindateValue() As Object
        If String.IsNullOrWhiteSpace(Joindate) Then
            Return DBNull.Value
        End If
        ' Date.Parse uses the current culture and throws for text that is not a date;
        ' UpdateStudentINSystem has already checked it with TryParse, while CreateStudentAccount
        ' catches the throw.
        Return Date.Parse(Joindate)
    End Function
End Class
