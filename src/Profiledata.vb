' Holds one user's profile and the option lists for a profile page, read from and written to a SQL
' Server database. The caller sets TeacherID, StudentID or AdminID and calls the matching
' Load*Info method, which fills names and ids from one row and sets Status. It then calls the
' Load*List methods to fill dropdown items. Every method opens its own connection from the
' "myConnectionString" setting, and all of them share state only through this object's properties.
' Some list loaders turn a SchoolID, CurrentClassID or CurrentSubjectID of 0 into 1, so run
' Load*Info first or it will overwrite that default. The two update methods write edited values
' back and copy them into the session.
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.Mvc
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Every property is public and settable. The list properties created with New start empty, but
''' EnrolledClassesList, EnrolledCoursesList and TeachingClassesList stay Nothing until their
''' loaders assign them.
''' </summary>
Public Class ProfileData
    Public Property GradeLevelname As String
    Public Property Successmessage As String
    ''' <summary>
    ''' In this class, only CheckTeacherData and the Catch in UpdateTeacherProfile write this
    ''' message.
    ''' </summary>
    Public Property Errormessage As String
    Public Property StudentID As Integer
    Public Property TeacherID As Integer
    Public Property AdminID As Integer
    Public Property Firstname As String
    Public Property Middlename As String
    Public Property Lastname As String
    Public Property Emailaddress As String
    ''' <summary>
    ''' Taken from the id column of the row read by the last Load*Info call. It is left unchanged
    ''' when no row matches.
    ''' </summary>
    Public Property IDNo As Integer
    ''' <summary>
    ''' Set to "TEACHER", "STUDENT" or "ADMIN" when the row is found and "ERROR" when it is not. It
    ''' is Nothing until a Load*Info method runs.
    ''' </summary>
    Public Property Status As String
    Public Property CurrentClassID As Integer
    Public Property CurrentSubjectID As Integer
    Public Property CurrentCourseID As Integer
    Public Property CityID As Integer
    Public Property StateID As Integer
    Public Property SchoolID As Integer
    Public Property SchoolDistrictID As Integer
    Public Property GradeLevelID As Integer
    ''' <summary>
    ''' Kept as text. LoadStudentInfo fills it in the current culture's short date form, and
    ''' CheckTeacherData parses it back with Date.Parse.
    ''' </summary>
    Public Property Joindate As String
    ''' <summary>
    ''' The list loaders append and never clear, so calling one twice on the same instance lists
    ''' every item twice.
    ''' </summary>
    Public Property ClassesList As New List(Of SelectListItem)
    Public Property SubjectsList As New List(Of SelectListItem)
    Public Property SchoolsList As New List(Of SelectListItem)
    Public Property EnrolledClassesList As List(Of ClassData)
    Public Property EnrolledCoursesList As List(Of CourseData)
    Public Property TeachingClassesList1 As New List(Of SelectListItem)
    Public Property TeachingSubjectsList As New List(Of SelectListItem)
    Public Property TeachingGradeLevelsList As New List(Of SelectListItem)
    Public Property TeachingSchoolsList As New List(Of SelectListItem)
    Public Property TeachingClassesList As List(Of ClassData)
    Public Property TeachingCoursesList1 As New List(Of CourseData)
    Public Property GradeLevelsList As New List(Of SelectListItem)
    Public Property Teachermessages As New TeachermessageData
    Public Property TeachingCoursesList As New List(Of SelectListItem)
    ''' <summary>
    ''' SelectedCourse and SelectedSubject are inputs to UpdateTeacherProfile, which stores them as
    ''' the current course and subject. No loader in this class sets them.
    ''' </summary>
    Public Property SelectedCourse As Integer
    Public Property SelectedSubject As Integer

    ''' <summary>
    ''' Reads the Teachers row for TeacherID. Each nullable column becomes "" or 0, so later code
    ''' never sees DBNull. When no row matches, only Status changes and every other property keeps
    ''' its earlier value.
    ''' </summary>
    Public Sub LoadTeacherInfo()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT TeacherID,Firstname, Middlename, Emailaddress, Lastname, CurrentCourseID,CurrentClassID, CurrentSubjectID, SchoolID,GradeLevelID FROM Teachers WHERE TeacherID=@TeacherID
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    ' The connection is opened through the command before ExecuteReader. The
                    ' nested Using blocks close the reader, command and connection in reverse
                    ' order, even when an exception is thrown.
                    .Connection.Open()
                    .CommandText = str
                    ' AddWithValue infers an int parameter from the Integer property. A TeacherID
                    ' left at its default of 0 finds a row only if a teacher has id 0; otherwise
                    ' Status becomes "ERROR".
                    .Parameters.AddWithValue("@TeacherID", TeacherID)
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    If reader.Read() Then
                        ' DBNull.ToString returns an empty string, so a NULL name becomes "" here
                        ' without an explicit check.
                        Firstname = reader("Firstname").ToString
                        Lastname = reader("Lastname").ToString()
                        ' The row matched TeacherID=@TeacherID, so this value equals TeacherID.
                        ' The column value is converted to a string before Integer.Parse reads it.
                        IDNo = Integer.Parse(reader("TeacherID"))
                        If IsDBNull(reader("Middlename")) Then
                            Middlename = ""
                        Else
                            ' The Object from the reader is assigned straight to a String property
                            ' through implicit conversion.
                            Middlename = reader("Middlename")
                        End If
                        If IsDBNull(reader("Emailaddress")) Then
                            Emailaddress = ""
                        Else
                            Emailaddress = reader("Emailaddress")
                        End If
                        ' From here on, 0 means "none" for each id column, so a NULL column and a
                        ' stored 0 look the same afterwards.
                        If IsDBNull(reader("CurrentCourseID")) Then
                            CurrentCourseID = 0
                        Else
                            CurrentCourseID = Integer.Parse(reader("CurrentCourseID"))
                        End If
                        If IsDBNull(reader("CurrentClassID")) Then
                            CurrentClassID = 0
                        Else
                            CurrentClassID = Integer.Parse(reader("CurrentClassID"))
                        End If
                        If IsDBNull(reader("CurrentSubjectID")) Then
                            CurrentSubjectID = 0
                        Else
                            CurrentSubjectID = Integer.Parse(reader("CurrentSubjectID"))
                        End If
                        If IsDBNull(reader("SchoolID")) Then
                            SchoolID = 0
                        Else
                            SchoolID = Integer.Parse(reader("SchoolID"))
                        End If
                        If IsDBNull(reader("GradeLevelID")) Then
                            GradeLevelID = 0
                        Else
                            GradeLevelID = Integer.Parse(reader("GradeLevelID"))
                            ' The grade level name is only looked up when an id is present.
                            ' With no grade level, GradeLevelname keeps whatever it held
                            ' before.
                            GradeLevelname = general.GetGradeLevelname(GradeLevelID)
                        End If
                        Status = "TEACHER"
                    Else
                        Status = "ERROR"
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern as LoadTeacherInfo, against Students. It also reads the join date. The middle
    ''' name, email and current course, class and subject ids are left untouched.
    ''' </summary>
    Public Sub LoadStudentInfo()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT StudentID,Firstname, Lastname, Joindate, SchoolID,GradeLevelID FROM Students WHERE StudentID=@StudentID
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    .Parameters.AddWithValue("@StudentID", StudentID)
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    If reader.Read() Then
                        Firstname = reader("Firstname").ToString
                        Lastname = reader("Lastname").ToString()
                        IDNo = Integer.Parse(reader("StudentID"))
                        ' The query selects Joindate but this reads "JoinDate". SqlDataReader
                        ' falls back to a case-insensitive name match when the exact case is not
                        ' found.
                        If Not IsDBNull(reader("JoinDate")) Then
                            ' The value is parsed and reformatted with the current culture's short
                            ' date pattern, which drops the time of day.
                            Joindate = DateTime.Parse(reader("JoinDate")).ToShortDateString
                        Else
                            Joindate = ""
                        End If
                        If IsDBNull(reader("SchoolID")) Then
                            SchoolID = 0
                        Else
                            SchoolID = Integer.Parse(reader("SchoolID"))
                        End If
                        If IsDBNull(reader("GradeLevelID")) Then
                            GradeLevelID = 0
                        Else
                            GradeLevelID = Integer.Parse(reader("GradeLevelID"))
                            GradeLevelname = general.GetGradeLevelname(GradeLevelID)
                        End If
                        Status = "STUDENT"
                    Else
                        Status = "ERROR"
                    End If
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Reads only the name and id of the Admins row for AdminID. School, grade level and the other
    ''' ids keep their earlier values.
    ''' </summary>
    Public Sub LoadAdminInfo()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT AdminID,Firstname, Lastname FROM Admins WHERE AdminID=@AdminID
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    .Parameters.AddWithValue("@AdminID", AdminID)
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    If reader.Read() Then
                        Firstname = reader("Firstname").ToString
                        Lastname = reader("Lastname").ToString()
                        IDNo = Integer.Parse(reader("AdminID"))
                        Status = "ADMIN"
                    Else
                        Status = "ERROR"
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Appends one item per grade level, in the order the database returns them. Value is the id as
    ''' a string, so a view can match it against GradeLevelID's string form.
    ''' </summary>
    Public Sub LoadGradeLevelsList()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT GradeLevelID,GradeLevelname FROM GradeLevels 
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    Dim hasRows As Boolean = False
                    While reader.Read()
                        hasRows = True
                        GradeLevelsList.Add(New SelectListItem With {
                        .Text = reader("GradeLevelname").ToString,
                        .Value = reader("GradeLevelID").ToString
                    })
                    End While
                    ' Gives SchoolID a default of 1 only when at least one grade level exists. For
                    ' example, a student with a NULL SchoolID gets 0 from LoadStudentInfo and then
                    ' 1 here. An empty table leaves the 0 in place.
                    If hasRows AndAlso SchoolID <= 0 Then
                        SchoolID = 1
                    End If
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The inner join returns the single grade level stored on the teacher's row. If reads only one
    ''' row, so at most one item is added, and none when the teacher's GradeLevelID is NULL or has
    ''' no match in GradeLevels.
    ''' </summary>
    Public Sub LoadTeachingGradeLevelsList()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT Teachers.GradeLevelID, GradeLevelname FROM Teachers INNER JOIN GradeLevels ON Teachers.GradeLevelID=
                                GradeLevels.GradeLevelID WHERE TeacherID=@TeacherID
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    .Parameters.AddWithValue("@TeacherID", TeacherID)
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    Dim hasRows As Boolean = False
                    If reader.Read() Then
                        hasRows = True
                        TeachingGradeLevelsList.Add(New SelectListItem With {
                        .Text = reader("GradeLevelname").ToString,
                        .Value = reader("GradeLevelID").ToString
                    })
                    End If
                    If hasRows AndAlso SchoolID <= 0 Then
                        SchoolID = 1
                    End If
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Appends one item per school, with the id as the string Value, and applies the same SchoolID
    ''' default of 1 as the grade level loader.
    ''' </summary>
    Public Sub LoadSchoolsList()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT SchoolID,Schoolname FROM Schools 
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    Dim hasRows As Boolean = False
                    While reader.Read()
                        hasRows = True
                        SchoolsList.Add(New SelectListItem With {
                        .Text = reader("Schoolname").ToString,
                        .Value = reader("SchoolID").ToString
                    })
                    End While
                    If hasRows AndAlso SchoolID <= 0 Then
                        SchoolID = 1
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites SchoolID, SchoolDistrictID, CityID and StateID from the teacher's row. No row
    ''' leaves all four unchanged. Unlike LoadTeacherInfo, a NULL in any of these columns reaches
    ''' Integer.Parse and throws.
    ''' </summary>
    Public Sub LoadCurrentTeacherSchoolInfo()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT SchoolID,DistrictID, CityID, StateID FROM teachers
                                WHERE TeacherID=@TeacherID
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    .Parameters.AddWithValue("TeacherID", TeacherID)
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    If reader.Read() Then
                        SchoolID = Integer.Parse(reader("SchoolID"))
                        SchoolDistrictID = Integer.Parse(reader("DistrictID"))
                        CityID = Integer.Parse(reader("CityID"))
                        StateID = Integer.Parse(reader("StateID"))
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the list rather than appending to it, using a StudentData built only from
    ''' StudentID.
    ''' </summary>
    Public Sub LoadEnrolledClassesList()
        Dim mystudData As New StudentData With {.StudentID = StudentID}

        EnrolledClassesList = mystudData.GetEnrolledClasses
    End Sub
    Public Sub LoadEnrolledCoursesList()
        Dim mystudData As New StudentData With {.StudentID = StudentID}

        EnrolledCoursesList = mystudData.GetEnrolledCourses
    End Sub
    ''' <summary>
    ''' Stores the ClassData objects themselves. LoadTeachingClassesList1 makes dropdown items from
    ''' the same call.
    ''' </summary>
    Public Sub LoadTeachingClassesList()
        Dim myTeacherData As New TeacherData With {.TeacherID = TeacherID}
        Me.TeachingClassesList = myTeacherData.GetTeachingClasses
    End Sub

    Public Sub LoadTeachingClassesList1()
        Dim myTeacherData As New TeacherData With {.TeacherID = TeacherID}
        Dim plst As List(Of ClassData)
        plst = myTeacherData.GetTeachingClasses
        Dim selitem As SelectListItem
        For Each myClassData In plst
            selitem = New SelectListItem
            selitem.Text = myClassData.Classname
            ' ClassID is converted to a string implicitly, because SelectListItem.Value is a
            ' String.
            selitem.Value = myClassData.ClassID
            TeachingClassesList1.Add(selitem)
        Next
    End Sub

    ''' <summary>
    ''' LoadCoursesTaughtByTeacher must run before lstCoursesTaught is read, because that list is
    ''' only read afterwards. Each course's Classname becomes the item text and its CourseID the
    ''' value.
    ''' </summary>
    Public Sub LoadCoursesTaughtbyTeacher()
        Dim plst As List(Of CourseData)
        Dim myteachData As New TeacherData With {.TeacherID = TeacherID}
        myteachData.TeacherID = TeacherID
        myteachData.LoadCoursesTaughtByTeacher()
        plst = myteachData.lstCoursesTaught
        Dim selitem As SelectListItem
        For Each myCourseData In plst
            selitem = New SelectListItem
            selitem.Text = myCourseData.Classname
            selitem.Value = myCourseData.CourseID
            TeachingCoursesList.Add(selitem)
        Next
        myteachData = Nothing
    End Sub
    ''' <summary>
    ''' Replaces TeachingCoursesList1, dropping the empty list it was created with, and replaces
    ''' TeachingClassesList with CourseData and ClassData objects rather than dropdown items.
    ''' </summary>
    Public Sub LoadCoursesTaughtbyTeacherReg()
        Dim myteachData As New TeacherData With {.TeacherID = TeacherID}
        With myteachData
            .LoadCoursesTaughtByTeacher()
            TeachingCoursesList1 = .lstCoursesTaught
        End With
        TeachingClassesList = myteachData.GetTeachingClasses
    End Sub
    Public Sub LoadClassesList()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT ClassID,Classname FROM Classes 
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    Dim hasRows As Boolean = False
                    While reader.Read()
                        hasRows = True
                        ' One item per class. CurrentClassID defaults to 1 below only when at
                        ' least one class exists and no current class is set.
                        ClassesList.Add(New SelectListItem With {
                        .Text = reader("Classname").ToString,
                        .Value = reader("ClassID").ToString
                    })
                    End While
                    If hasRows AndAlso CurrentClassID <= 0 Then
                        CurrentClassID = 1
                    End If
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The ClassID parameter is the constant 1, so this lists the subjects of class 1 whatever
    ''' CurrentClassID holds. CurrentSubjectID then defaults to 1 if it is not already positive.
    ''' </summary>
    Public Sub LoadSubjectsList()
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT SubjectID,SubjectName FROM Subjects WHERE ClassID=@ClassID 
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    .Parameters.AddWithValue("@ClassID", 1)
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    Dim hasRows As Boolean = False
                    While reader.Read()
                        hasRows = True
                        SubjectsList.Add(New SelectListItem With {
                        .Text = reader("Subjectname").ToString,
                        .Value = reader("SubjectID").ToString
                    })
                    End While
                    If hasRows AndAlso CurrentSubjectID <= 0 Then
                        CurrentSubjectID = 1
                    End If
                End Using
            End Using
        End Using
    End Sub

    Public Function IsValidEmailFormat(ByVal s As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(s, "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$")
    End Function

    ''' <summary>
    ''' Runs its checks only when an email is present. An empty or Nothing email returns True
    ''' without checking anything, and the join date is checked only after the email passes.
    ''' </summary>
    Private Function CheckTeacherData() As Boolean
        Dim NoError As Boolean = True
        If Me.Emailaddress IsNot Nothing AndAlso Me.Emailaddress.Length > 0 Then
            If Not IsValidEmailFormat(Me.Emailaddress) Then
                NoError = False
                Me.Errormessage = "Email address is invalid"
            ElseIf Me.Joindate IsNot Nothing Then
                ' Compares dates only, so today passes and yesterday fails. A Joindate that
                ' Date.Parse cannot read throws. Inside UpdateTeacherProfile that becomes
                ' False with its error message.
                If Date.Parse(Me.Joindate).Date < Date.Now.Date Then
                    NoError = False
                    Me.Errormessage = "Join date cannot be in the past"
                End If
            End If
        End If


        Return NoError
    End Function

    ''' <summary>
    ''' Saves the teacher's email, current course, class and subject, school and grade level. It
    ''' returns False when the entries fail CheckTeacherData (Errormessage says why), when no
    ''' row was updated, or when any exception is thrown (Errormessage then says the profile
    ''' could not be updated).
    ''' </summary>
    Friend Function UpdateTeacherProfile() As Boolean
        ' Starts as False, so returning early from a failed check, an exception or zero updated
        ' rows all give False.
        Dim success As Boolean = False
        Dim str As String
        Try
            If CheckTeacherData() Then
                Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
                Using conn As New SqlConnection(connecstr)
                    str = <![CDATA[
                          UPDATE Teachers SET Emailaddress=@Emailaddress,CurrentCourseID=@CurrentCourseID,CurrentClassID=@CurrentClassID,CurrentSubjectID=@CurrentSubjectID,SchoolID=@SchoolID,GradeLevelID=@GradeLevelID WHERE TeacherID=@TeacherID 
                    ]]>.Value
                    Using comm As New SqlCommand()
                        With comm
                            .Connection = conn
                            .Connection.Open()
                            .CommandText = str
                            ' The row to update comes from the "LoggedinTeacherID" session value,
                            ' not from the TeacherID property. If Integer.Parse cannot read that
                            ' value, it throws and the Catch below turns that into False.
                            .Parameters.AddWithValue("@TeacherID", Integer.Parse(Current.Session("LoggedinTeacherID")))
                            ' IsNullOrEmpty already covers Nothing. Either way the column is set
                            ' to NULL rather than an empty string.
                            If Me.Emailaddress Is Nothing OrElse String.IsNullOrEmpty(Me.Emailaddress) Then
                                .Parameters.AddWithValue("@Emailaddress", DBNull.Value)
                            Else
                                .Parameters.AddWithValue("@Emailaddress", Me.Emailaddress)
                            End If
                            .Parameters.AddWithValue("@CurrentCourseID", Me.SelectedCourse)
                            ' The class id is not taken from CurrentClassID. It comes from looking
                            ' up the class of the selected subject, so the stored class always
                            ' follows the subject.
                            Dim mySubjectData = New SubjectsData With {.SubjectID = Me.SelectedSubject}
                            mySubjectData.GetClassIDForSubjectID()
                            .Parameters.AddWithValue("@CurrentClassID", mySubjectData.ClassID)
                            .Parameters.AddWithValue("@CurrentSubjectID", Me.SelectedSubject)

                            .Parameters.AddWithValue("@SchoolID", Me.SchoolID)
                            .Parameters.AddWithValue("@GradeLevelID", Me.GradeLevelID)

                        End With
                        ' Zero affected rows means no teacher has the session's id. The result is
                        ' then False and the session is left unchanged.
                        If comm.ExecuteNonQuery > 0 Then
                            success = True
                            ' The session gets the same class id that was written to the row, read
                            ' back from the command parameter.
                            Current.Session("CurrentClassID") = comm.Parameters("@CurrentClassID").Value
                            Current.Session("CurrentSubjectID") = Me.SelectedSubject
                            Current.Session("CurrentGradeLevelID") = Me.GradeLevelID
                            Current.Session("SchoolID") = Me.SchoolID
                        Else
                            success = False
                        End If
                    End Using
                End Using
            End If

        Catch ex As Exception
            success = False
            Errormessage = "Problem updating the profile"
        End Try


        Return success
    End Function
    ''' <summary>
    ''' Writes only the student's school and grade level. Unlike UpdateTeacherProfile, it has no Try
    ''' and no checks, so a bad session id or a database error reaches the caller instead of
    ''' becoming False.
    ''' </summary>
    Friend Function UpdateStudentProfile() As Boolean
        Dim success As Boolean = False
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                          UPDATE Students SET SchoolID=@SchoolID,GradeLevelID=@GradeLevelID WHERE StudentID=@StudentID 
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    ' The row is chosen by the "LoggedInStudentID" session value, not by the
                    ' StudentID property.
                    .Parameters.AddWithValue("@StudentID", Integer.Parse(Current.Session("LoggedInStudentID")))
                    .Parameters.AddWithValue("@SchoolID", Me.SchoolID)
                    .Parameters.AddWithValue("@GradeLevelID", Me.GradeLevelID)
                End With
                ' The session copies of SchoolID and the grade level change only when a row was
                ' actually updated.
                If comm.ExecuteNonQuery > 0 Then
                    success = True
                    Current.Session("SchoolID") = Me.SchoolID
                    Current.Session("CurrentGradeLevelID") = Me.GradeLevelID
                Else
                    success = False
                End If
            End Using
        End Using

        Return success
    End Function

End Class
