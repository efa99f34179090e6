Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports System.Web
Imports System.Web.Mvc
Imports StudentsAssessment.general
Imports System.Configuration
''' <summary>
''' Holds one course's fields, the lists that views bind to, and the database operations on courses.
''' Every method opens its own connection from the "myConnectionString" entry, runs its SQL with
''' parameters taken from this object's properties, and catches every exception. Failures are
''' reported through Errormessage, a False return, or an unchanged or partly filled list; nothing is
''' thrown to the caller. Callers must set CourseID, TeacherID, the selected subject or the
''' logged-in teacher in session before calling the methods that read them.
''' </summary>
Public Class CourseData
    ''' <summary>
    ''' Set only in catch blocks or by UpdateCourse. No method here clears it, so a message from an
    ''' earlier failed call stays even after a later call succeeds.
    ''' </summary>
    Property Errormessage As String
    ''' <summary>
    ''' Each successful step overwrites it. After AddCourse, for example, it holds the message of
    ''' the last nested step that completed, not the message that AddCourse itself set.
    ''' </summary>
    Property Successmessage As String
    ''' <summary>
    ''' Key used by most queries. AddCourse overwrites it with the new row's identity, and
    ''' LoadCourseInfo reloads it from the row it reads.
    ''' </summary>
    Property CourseID As Integer
    Property Classname As String
    Property CourseDescription As String
    ''' <summary>
    ''' Its SelectedSubject supplies the subject ID for AddCourse, SetDefaultSubject,
    ''' AddCoursesSubjectsEntry and AddSubjecttoCourse. LoadTaughtSubject replaces this object with
    ''' a newly built one.
    ''' </summary>
    Property Subjects As New SubjectsData
    ''' <summary>
    ''' Only its SelectedPeriod is read, by AddCourse, as the course's PeriodID.
    ''' </summary>
    Property Period As New PeriodData
    Property Startdate As Date
    Property Enddate As Date
    ''' <summary>
    ''' Passed to the database as text, without parsing or validation.
    ''' </summary>
    Property Starttime As String
    Property Endtime As String
    Property NoCreditHours As Double
    ''' <summary>
    ''' Read by SetDefaultCourse, SetDefaultSubject, AddCoursesSubjectsEntry and AddSubjecttoCourse.
    ''' The other teacher-specific methods read the session's LoggedInTeacherID instead, so the two
    ''' can differ if a caller sets them differently.
    ''' </summary>
    Property TeacherID As Integer
    ''' <summary>
    ''' Filled by LoadTaughtCourses. Each item also has its own lstTaughtSubjects loaded.
    ''' </summary>
    Property lstTaughtCourses As New List(Of CourseData)
    Property lstAllCourses As New List(Of CourseData)
    ''' <summary>
    ''' The DDL lists are only appended to and never cleared, so calling a ForDDL loader twice on
    ''' one instance adds every entry a second time.
    ''' </summary>
    Property lstAllCoursesDDL As New List(Of SelectListItem)
    Property lstTaughtCoursesForDDL As New List(Of SelectListItem)
    Property SelectedCourse As Integer
    Property lstTaughtSubjects As New List(Of SubjectsData)
    Property lstSubjectsForDDL As New List(Of SelectListItem)
    Property lstTaughtSubjectsForDDL As New List(Of SelectListItem)
    ''' <summary>
    ''' Read by SubjectAlreadyTaughtInCourse and RemoveSubjectFromCourse. It is separate from
    ''' Subjects.SelectedSubject, which the insert methods read.
    ''' </summary>
    Property SelectedSubject As Integer
    ''' <summary>
    ''' Filled by LoadStudentsTaking.
    ''' </summary>
    Property studentsList As New List(Of StudentData)
    Property DefaultCourse As Boolean
    Property DefaultSubject As Boolean

    ''' <summary>
    ''' Inserts the course, then reads its identity, then links it to the subject and, if needed, to
    ''' the logged-in teacher. The two link inserts open their own connections and catch their own
    ''' errors. A failed link therefore does not undo the course row; it only sets Errormessage. If
    ''' the identity read fails after the insert, both Successmessage and Errormessage end up set.
    ''' </summary>
    Sub AddCourse()
        Try
            Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using connection As New SqlClient.SqlConnection(cs)
                Using cmd As New SqlClient.SqlCommand
                    ' XCData is used only to hold a multi-line SQL literal; .Value returns the
                    ' plain text.
                    Dim query As String = New XCData("
                   INSERT INTO Courses(Classname,Description,SubjectID,PeriodID,Startdate, Enddate, starttime, Endtime,NoOfCreditHrs) 
                    VALUES(@Classname, @Description, @SubjectID,@PeriodID,@Startdate, @Enddate, @Starttime, @Endtime,@NoOfCreditHrs)
                    ").Value
                    cmd.Connection = connection
                    With cmd
                        ' The connection is opened through the command it was just attached to.
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@Classname", Classname)
                        .Parameters.AddWithValue("@Description", CourseDescription)
                        .Parameters.AddWithValue("@SubjectID", Subjects.SelectedSubject)
                        .Parameters.AddWithValue("@PeriodID", Period.SelectedPeriod)
                        .Parameters.AddWithValue("@Startdate", Startdate)
                        .Parameters.AddWithValue("@Enddate", Enddate)
                        .Parameters.AddWithValue("@Starttime", Starttime)
                        .Parameters.AddWithValue("@Endtime", Endtime)
                        .Parameters.AddWithValue("@NoOfCreditHrs", NoCreditHours)
                    End With
                    cmd.ExecuteNonQuery()
                    Successmessage = "Course has been added successfully"
                    Using cmdIdentity As New SqlClient.SqlCommand
                        With cmdIdentity
                            .Connection = connection
                            ' @@Identity returns the last identity value generated on this
                            ' session. That is why it runs on the same still-open connection as
                            ' the insert; a fresh connection would not see the new ID.
                            .CommandText = "SELECT @@Identity"
                            ' The scalar is converted implicitly to Integer. The link entries
                            ' written next depend on this value.
                            CourseID = .ExecuteScalar
                            'add courses subjects entry
                            AddCoursesSubjectsEntry()
                            'now check if teacher already teaches the course. If not, enter into
                            'teacherscourses table
                            If TeacherAlreadyTeachesCourse() = False Then
                                ' Runs only when no TeachersCourses row exists yet for the session
                                ' teacher and this course, so AddCourse adds at most one such link
                                ' per call. Both the check and this insert use the session
                                ' teacher, not TeacherID.
                                AddTeachersCoursesEntry()
                            End If
                        End With
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Covers only failures in the course insert and identity read; errors in the nested
            ' link methods are handled inside those methods.
            Errormessage = "Course could not be added"
        End Try
    End Sub
    ''' <summary>
    ''' Writes CourseID as Teachers.CurrentCourseID for the TeacherID property. The rows-affected
    ''' count is not checked, so an unknown TeacherID still yields the success message.
    ''' </summary>
    Sub SetDefaultCourse()
        Try
            Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using connection As New SqlClient.SqlConnection(cs)
                Using cmd As New SqlClient.SqlCommand
                    Dim query As String = New XCData("
                   UPDATE Teachers SET CurrentCourseID=@CurrentCourseID  WHERE TeacherID=@TeacherID
                    ").Value
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@TeacherID", TeacherID)
                        .Parameters.AddWithValue("@CurrentCourseID", CourseID)
                    End With
                    cmd.ExecuteNonQuery()
                    Successmessage = "Course set as default"
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Default course could not be set"
        End Try
    End Sub
    ''' <summary>
    ''' Stores the selected subject and that subject's class as the teacher's current ones, in a
    ''' single UPDATE.
    ''' </summary>
    Sub SetDefaultSubject()
        Try
            Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using connection As New SqlClient.SqlConnection(cs)
                Using cmd As New SqlClient.SqlCommand
                    Dim query As String = New XCData("
                   UPDATE Teachers SET CurrentSubjectID=@CurrentSubjectID,CurrentClassID=@CurrentClassID WHERE TeacherID=@TeacherID
                    ").Value
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@TeacherID", TeacherID)
                        .Parameters.AddWithValue("@CurrentSubjectID", Subjects.SelectedSubject)
                        'get classID for subjects
                        Dim subject As New SubjectsData
                        With subject
                            ' The class ID is looked up from the same Subjects.SelectedSubject
                            ' that is written as CurrentSubjectID, so the two stored values stay
                            ' paired.
                            .SubjectID = Subjects.SelectedSubject
                            ' Runs while this method's connection is already open; any exception
                            ' it raises lands in this method's catch, and no update happens.
                            .GetClassIDForSubjectID()
                        End With
                        ' Whatever ClassID the lookup leaves on the temporary subject is what gets
                        ' stored.
                        .Parameters.AddWithValue("@CurrentClassID", subject.ClassID)

                    End With
                    cmd.ExecuteNonQuery()
                    Successmessage = "subject set as default"
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Default sbject could not be set"
        End Try
    End Sub
    ''' <summary>
    ''' Links CourseID to the logged-in teacher. A missing or non-integer session value makes the
    ''' parse throw, which is caught and reported as "Course could not be added".
    ''' </summary>
    Sub AddTeachersCoursesEntry()
        Try
            Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using connection As New SqlClient.SqlConnection(cs)
                Using cmd As New SqlClient.SqlCommand
                    Dim query As String = New XCData("
                   INSERT INTO TeachersCourses(TeacherID,CourseID) VALUES(@TeacherID,@CourseID)
                    ").Value
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@CourseID", CourseID)
                    End With
                    cmd.ExecuteNonQuery()
                    Successmessage = "Course has been added to teacher's list successfully"
                End Using
            End Using
        Catch ex As Exception
            ' Shares its text with AddCourse's failure message, so the message alone does not show
            ' which step failed.
            Errormessage = "Course could not be added"
        End Try
    End Sub
    ''' <summary>
    ''' Records that the course teaches the selected subject. It uses the TeacherID property, unlike
    ''' AddTeachersCoursesEntry, which uses the session teacher.
    ''' </summary>
    Sub AddCoursesSubjectsEntry()
        Try
            Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using connection As New SqlClient.SqlConnection(cs)
                Using cmd As New SqlClient.SqlCommand
                    Dim query As String = New XCData("
                   INSERT INTO CoursesSubjects(CourseID,SubjectID,TeacherID) VALUES(@CourseID,@SubjectID,@TeacherID)
                    ").Value
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@SubjectID", Subjects.SelectedSubject)
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        .Parameters.AddWithValue("@TeacherID", TeacherID)

                    End With
                    cmd.ExecuteNonQuery()
                    Successmessage = "Subject has been added to course"
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Course could not be added"
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the course only if the logged-in teacher has a TeachersCourses row for it. For
    ''' example, if teacher 5 has no link to course 12, no row is deleted, False is returned and the
    ''' link tables are left as they were. No Errormessage is set on any path.
    ''' </summary>
    Function RemoveCourse() As Boolean
        Dim succ As Boolean = False
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    DELETE FROM Courses WHERE CourseId=@CourseID and 
                    @TeacherID IN (SELECT TeacherID FROM TeachersCourses WHERE CourseID=@CourseID)
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        ' Integer.Parse runs inside the Try, so a missing login ends up as a False
                        ' return rather than an exception.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        'remove from teachercourses and courses subjects if it exists
                        If .ExecuteNonQuery > 0 Then
                            RemoveTeachersCoursesEntry()
                            RemoveCoursesSubjectsEntry()
                            ' True reflects only the course deletion, even if either link removal
                            ' matched no rows.
                            succ = True
                        Else
                            succ = False
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            succ = False
        End Try
        Return succ
    End Function
    ''' <summary>
    ''' Applies the same ownership guard as RemoveCourse. Only the name, description and dates
    ''' change; subject, period, times and credit hours keep their stored values. Returns True when
    ''' at least one row was updated.
    ''' </summary>
    Function UpdateCourse() As Boolean
        Dim succ As Boolean = False
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    UPDATE Courses SET Classname=@Classname, Description=@Description, Startdate=@Startdate, Enddate=@Enddate
                    WHERE CourseId=@CourseID and @TeacherID IN (SELECT TeacherID FROM TeachersCourses WHERE CourseID=@CourseID)
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        .Parameters.AddWithValue("@Classname", Classname)
                        .Parameters.AddWithValue("@Description", CourseDescription)
                        .Parameters.AddWithValue("@Startdate", Startdate)
                        .Parameters.AddWithValue("@Enddate", Enddate)
                        succ = .ExecuteNonQuery > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            succ = False
        End Try
        ' Covers both a failed query and a guard that matched nothing, so a course not owned by
        ' the teacher gets the same message as a database error.
        If Not succ Then Errormessage = "Course could not be updated"
        Return succ
    End Function
    ''' <summary>
    ''' Removes only the session teacher's link to CourseID; links of other teachers to the same
    ''' course remain.
    ''' </summary>
    Private Function RemoveTeachersCoursesEntry() As Boolean
        Dim succ As Boolean = False
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    DELETE FROM TeachersCourses WHERE CourseID=@CourseID and TeacherID=@TeacherID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        'remove from teachercourses and courses  if it exists
                        succ = .ExecuteNonQuery() > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            succ = False
        End Try
        Return succ
    End Function
    ''' <summary>
    ''' Deletes only rows whose TeacherID equals the session teacher. Rows added under a different
    ''' TeacherID value stay in CoursesSubjects.
    ''' </summary>
    Private Function RemoveCoursesSubjectsEntry() As Boolean
        Dim succ As Boolean = False
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    DELETE FROM CoursesSubjects WHERE CourseID=@CourseID AND TeacherID=@TeacherID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        succ = .ExecuteNonQuery() > 0

                    End With
                End Using
            End Using
        Catch ex As Exception
            succ = False
        End Try
        Return succ
    End Function
    ''' <summary>
    ''' Checks for an existing course by name, matched by the database's comparison rules. A query
    ''' error is reported as False, the same as "no such course".
    ''' </summary>
    Function CourseExists() As Boolean
        Dim exists As Boolean = False
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT COUNT(CourseID) FROM Courses WHERE Classname = @Coursename
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@Coursename", Classname)
                        ' COUNT always returns exactly one row, so ExecuteScalar is never empty
                        ' here.
                        exists = CInt(.ExecuteScalar()) > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            exists = False
        End Try
        Return exists
    End Function

    ''' <summary>
    ''' Same check by CourseID; an error again reads as "does not exist".
    ''' </summary>
    Function CourseExistsByID() As Boolean
        Dim exists As Boolean = False
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT COUNT(CourseID) FROM Courses WHERE CourseID = @CourseID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        exists = CInt(.ExecuteScalar()) > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            exists = False
        End Try
        Return exists
    End Function

    ''' <summary>
    ''' Checks the CourseID and SelectedSubject pair, not Subjects.SelectedSubject. Callers that
    ''' fill only Subjects will query with SelectedSubject's default of zero.
    ''' </summary>
    Function SubjectAlreadyTaughtInCourse() As Boolean
        Dim exists As Boolean = False
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT COUNT(EntryID) FROM CoursesSubjects WHERE CourseID = @CourseID AND SubjectID = @SubjectID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        .Parameters.AddWithValue("@SubjectID", SelectedSubject)
                        exists = CInt(.ExecuteScalar()) > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            exists = False
        End Try
        Return exists
    End Function

    ''' <summary>
    ''' Runs the same insert as AddCoursesSubjectsEntry but with its own messages. It does not check
    ''' for an existing pair itself; SubjectAlreadyTaughtInCourse is the separate check for that.
    ''' </summary>
    Sub AddSubjecttoCourse()
        Try
            Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using connection As New SqlClient.SqlConnection(cs)
                Using cmd As New SqlClient.SqlCommand
                    Dim query As String = New XCData("
                   INSERT INTO CoursesSubjects(CourseID,SubjectID,TeacherID) VALUES(@CourseID,@SubjectID,@TeacherID)
                    ").Value
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        .Parameters.AddWithValue("@TeacherID", TeacherID)
                        .Parameters.AddWithValue("@SubjectId", Subjects.SelectedSubject)
                    End With
                    cmd.ExecuteNonQuery()
                    Successmessage = "Subject has been added successfully to course"
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Subject could not be added to course"
        End Try
    End Sub

    ''' <summary>
    ''' Counts TeachersCourses rows for the session teacher and CourseID. AddCourse relies on this
    ''' to avoid a duplicate link; any error reads as "not taught".
    ''' </summary>
    Function TeacherAlreadyTeachesCourse() As Boolean
        Dim exists As Boolean = False
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT COUNT(EntryID) FROM TeachersCourses WHERE TeacherID = @TeacherID AND CourseID=@CourseID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        exists = CInt(.ExecuteScalar()) > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            exists = False
        End Try
        Return exists
    End Function
    ''' <summary>
    ''' Adds one CourseData per course linked to the logged-in teacher, and each one runs its own
    ''' subject query. A teacher with 3 courses therefore causes 4 queries. A failure part-way keeps
    ''' the courses already added and sets Errormessage.
    ''' </summary>
    Sub LoadTaughtCourses()
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT Courses.CourseID, Classname FROM Courses INNER JOIN TeachersCourses ON Courses.CourseID=
                    TeachersCourses.CourseID WHERE TeacherID = @TeacherID
                    ").Value

                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        Using DR As SqlClient.SqlDataReader = cmd.ExecuteReader
                            While DR.Read
                                Dim cou As CourseData = New CourseData
                                With cou
                                    .CourseID = CInt(DR("CourseID"))
                                    ' Assigned through implicit conversion; a NULL Classname would
                                    ' throw, which stops the loop and lands in the catch.
                                    .Classname = DR("Classname")
                                    ' Opens a second connection while this reader is still open,
                                    ' so the subjects load runs independently of the outer query.
                                    .LoadTaughtSubjects()
                                End With
                                lstTaughtCourses.Add(cou)
                            End While
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading taught courses"
        End Try
    End Sub

    ''' <summary>
    ''' Same as LoadTaughtCourses but for every course, with no teacher filter; each course still
    ''' loads its subject list.
    ''' </summary>
    Sub LoadAllCourses()
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT Courses.CourseID, Classname FROM Courses
                    ").Value

                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query

                        Using DR As SqlClient.SqlDataReader = cmd.ExecuteReader
                            While DR.Read
                                Dim cou As CourseData = New CourseData
                                With cou
                                    .CourseID = CInt(DR("CourseID"))
                                    .Classname = DR("Classname")
                                    .LoadTaughtSubjects()
                                End With
                                lstAllCourses.Add(cou)
                            End While
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading taught courses"
        End Try
    End Sub
    Sub LoadAllCoursesForDDL()
        ' Fills lstAllCourses first; the dropdown entries are then built from that list.
        LoadAllCourses()
        For Each item In lstAllCourses
            ' The Value is CourseID converted to text, which is what a posted dropdown value will
            ' contain.
            lstAllCoursesDDL.Add(New SelectListItem With {.Text = item.Classname, .Value = item.CourseID})
        Next
    End Sub

    Sub LoadTaughtCoursesForDDL()
        ' Runs the full taught-course load, including the per-course subject queries, even though
        ' the dropdown needs only ID and name.
        LoadTaughtCourses()
        For Each item In lstTaughtCourses
            lstTaughtCoursesForDDL.Add(New SelectListItem With {.Text = item.Classname, .Value = item.CourseID})
        Next
    End Sub
    ''' <summary>
    ''' Lists every subject, with no filter. The session teacher ID is still parsed when the
    ''' parameter is added, so a missing login makes the load fail and set Errormessage.
    ''' </summary>
    Sub LoadSubjectsForDDL()
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT SubjectID, Subjectname FROM Subjects 
                    ").Value

                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        Using DR As SqlClient.SqlDataReader = cmd.ExecuteReader
                            ' One SubjectsData is reused for every row; each SelectListItem takes
                            ' the name and ID as they are at that row.
                            Dim subject As New SubjectsData
                            With subject
                                While DR.Read
                                    .SubjectID = CInt(DR("SubjectID"))
                                    .Subjectname = DR("Subjectname")
                                    lstSubjectsForDDL.Add(New SelectListItem With {.Text = subject.Subjectname, .Value = subject.SubjectID})
                                End While
                            End With
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading subjects list for course"
        End Try
    End Sub

    ''' <summary>
    ''' Reads the single subject stored on the Courses row, which is different from the
    ''' CoursesSubjects links that LoadTaughtSubjects reads. If no row matches, Subjects keeps its
    ''' previous object.
    ''' </summary>
    Sub LoadTaughtSubject()
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT SUBJECTS.SubjectID,Subjectname FROM SUBJECTS INNER JOIN Courses ON Courses.SubjectID=
                    Subjects.SubjectID WHERE CourseID = @CourseID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        Using DR As SqlClient.SqlDataReader = cmd.ExecuteReader
                            Dim subject As New SubjectsData
                            With subject

                                While DR.Read
                                    .SubjectID = CInt(DR("SubjectID"))
                                    .Subjectname = DR("Subjectname")
                                    ' Assigned inside the loop; with several rows, the same object
                                    ' ends up holding the last row's values.
                                    Me.Subjects = subject
                                End While
                            End With
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading taught subject"
        End Try
    End Sub

    ''' <summary>
    ''' Appends to lstTaughtSubjects one entry per CoursesSubjects link of CourseID, each with its
    ''' ClassID and a class name resolved by GetClassName, one call per row.
    ''' </summary>
    Sub LoadTaughtSubjects()
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT SUBJECTS.SubjectID,Subjectname,ClassID FROM SUBJECTS INNER JOIN CoursesSubjects ON CoursesSubjects.SubjectID=
                    Subjects.SubjectID WHERE CourseID = @CourseID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        Using DR As SqlClient.SqlDataReader = cmd.ExecuteReader
                            While DR.Read
                                Dim subject As New SubjectsData
                                With subject
                                    .SubjectID = CInt(DR("SubjectID"))
                                    .Subjectname = DR("Subjectname")
                                    ' Integer.Parse on the column value means a NULL ClassID
                                    ' throws; the rows read before it stay in the list.
                                    .ClassID = Integer.Parse(DR("ClassID"))
                                    .Classname = GetClassName(.ClassID)
                                End With
                                lstTaughtSubjects.Add(subject)
                            End While
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading taught subject"
        End Try
    End Sub

    Sub LoadTaughtSubjectsForDDL()
        ' Uses the full subject load, including the class-name lookup for each row, before
        ' building the dropdown entries.
        LoadTaughtSubjects()
        For Each item In lstTaughtSubjects
            lstTaughtSubjectsForDDL.Add(New SelectListItem With {.Text = item.Subjectname, .Value = item.SubjectID})
        Next
    End Sub
    ''' <summary>
    ''' Appends the students enrolled in CourseID through CoursesStudents to studentsList. Existing
    ''' entries are kept, so repeated calls duplicate students.
    ''' </summary>
    Sub LoadStudentsTaking()
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT Students.StudentID,firstname,Lastname FROM Students INNER JOIN CoursesStudents ON Students.StudentID=
                    CoursesStudents.StudentID WHERE CourseID = @CourseID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        Using DR As SqlClient.SqlDataReader = cmd.ExecuteReader
                            While DR.Read
                                Dim student As New StudentData
                                With student
                                    .StudentID = CInt(DR("StudentID"))
                                    .Firstname = DR("Firstname")
                                    .Lastname = DR("Lastname")
                                End With
                                studentsList.Add(student)
                            End While
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading taught subject"
        End Try
    End Sub

    ''' <summary>
    ''' Reloads name, description and dates for CourseID. If no row matches, every field keeps its
    ''' previous value. A NULL description throws on assignment, which is caught, leaving the fields
    ''' already set.
    ''' </summary>
    Sub LoadCourseInfo()
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    SELECT CourseID, Classname,Description,Startdate,Enddate FROM Courses WHERE CourseID = @CourseID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        Using DR As SqlClient.SqlDataReader = cmd.ExecuteReader
                            If DR.Read Then
                                CourseID = CInt(DR("CourseID"))
                                Classname = DR("Classname")
                                CourseDescription = DR("Description")
                                If IsDBNull(DR("Startdate")) Then
                                    ' A NULL date becomes the default Date value (Date.MinValue);
                                    ' callers can test for that to detect a missing date.
                                    Startdate = Nothing
                                Else
                                    ' The column value is converted to text and parsed back under
                                    ' the current culture.
                                    Startdate = Date.Parse(DR("Startdate"))
                                End If
                                If IsDBNull(DR("enddate")) Then
                                    Enddate = Nothing
                                Else
                                    Enddate = Date.Parse(DR("Enddate"))
                                End If

                            End If
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem loading courses info"
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every link between CourseID and SelectedSubject, whatever TeacherID was stored on
    ''' them. The success message is set even when no row matched.
    ''' </summary>
    Sub RemoveSubjectFromCourse()
        Dim cs = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Try
            Using connection As New SqlClient.SqlConnection(cs)
                Dim query As String = New XCData("
                    DELETE  FROM CoursesSubjects WHERE CourseID = @CourseID AND SubjectID = @SubjectID
                    ").Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = connection
                    With cmd
                        .Connection.Open()
                        .CommandText = query
                        .Parameters.AddWithValue("@CourseID", CourseID)
                        .Parameters.AddWithValue("@SubjectID", SelectedSubject)
                        cmd.ExecuteNonQuery()
                        Successmessage = "Successfully removed subject from course"
                    End With
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Problem removing subject from course"
        End Try
    End Sub
End Class
