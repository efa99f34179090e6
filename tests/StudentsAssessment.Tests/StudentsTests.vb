''' <summary>
''' A teacher's students (TeachersStudents) and the student's own profile and courses (Students,
''' StudentsCourses).
''' </summary>
Public Class StudentsTests
    ''' <summary>
    ''' The date fields are posted as yyyy-MM-dd. This value is shared by every test and fixed when
    ''' the class is first used.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Today.ToString("yyyy-MM-dd")

    ''' <summary>A new teacher, logged in, with a new course (its name returned).</summary>
    Private Shared Async Function TeacherWithCourse() As Task(Of (Browser, String))
        ' Unlike Site.TeacherWithProfile, this posts no DefaultCourse or DefaultSubject and never
        ' visits EditProfile, so the teacher's profile stays unset.
        Dim b = Await NewTeacher()
        Dim course = Unique("Course")
        ' The form is fetched only to read the option value of the Algebra subject, which the
        ' later subject checks rely on.
        Dim form = Await b.Get("/Courses/AddCourses")
        ' The description "About " plus the name is what StudentViewsEnrolmentsAndCourseSubjects
        ' looks for on the enrolments page.
        Await b.Post("/Courses/AddCourses", "Classname", course, "CourseDescription", "About " & course,
                     "Subjects.SelectedSubject", OptionValue(form, "Mathematics - Algebra"), "Period.SelectedPeriod", "1",
                     "Startdate", Today, "Enddate", Date.Today.AddMonths(4).ToString("yyyy-MM-dd"),
                     "Starttime", "09:00", "Endtime", "10:00", "NoCreditHours", "3")
        Return (b, course)
    End Function

    ''' <summary>Creates a student on the teacher's page; returns its login ID.</summary>
    Private Shared Async Function CreateStudent(teacher As Browser, lastname As String) As Task(Of Integer)
        ' School "1" and grade level "4" are posted as raw option values, not looked up by their
        ' text. No test here depends on which school or grade they are.
        Dim page = Await teacher.Post("/TeachersStudents/CreateStudentAccount", "Firstname", "Sam", "Lastname", lastname,
                                      "Joindate", Today, "SelectedSchool", "1", "SelectedGradeLevel", "4")
        ' The new ID is read from the confirmation text. The assert shows the whole page when that
        ' text is missing.
        Dim m = Regex.Match(page, "Login ID: (\d+)")
        Assert.True(m.Success, page)
        Return Integer.Parse(m.Groups(1).Value)
    End Function

    ''' <summary>Enrols the student in the course on the teacher's page; returns the course's ID.</summary>
    Private Shared Async Function Enrol(teacher As Browser, course As String, studentID As Integer) As Task(Of String)
        ' The enrolment form's course option carries the course ID as its value and the course
        ' name as its text. OptionValue fails the test if this teacher's form does not list the
        ' course.
        Dim courseID = OptionValue(Await teacher.Get("/TeachersStudents/AddStudenttoClass"), course)
        Dim page = Await teacher.Post("/TeachersStudents/AddStudenttoClass", "SelectedCourse", courseID, "SelectedStudent", studentID.ToString())
        ' The returned ID is a string, ready to be put straight into the lookup URLs and form
        ' fields of later requests.
        Assert.Contains("has been enrolled in " & course, page)
        Return courseID
    End Function

    <Fact>
    Public Async Function TeacherCreatesStudentAccount() As Task
        ' The teacher makes the account here, on TeachersStudents, and not on the administrator's
        ' page that Site.NewAccount uses.
        Dim teacher = Await NewTeacher()
        Dim form = Await teacher.Get("/TeachersStudents/CreateStudentAccount")
        For Each field In {"Firstname", "Lastname", "Joindate", "SelectedSchool", "SelectedGradeLevel"}
            Assert.Contains($"name=""{field}""", form)
        Next
        Dim lastname = Unique("Pupil")
        ' Unlike CreateStudent, the school and grade are looked up by their visible text, so the
        ' later profile checks can name them.
        Dim page = Await teacher.Post("/TeachersStudents/CreateStudentAccount", "Firstname", "Sam", "Lastname", lastname, "Joindate", Today,
                                      "SelectedSchool", OptionValue(form, "Central High School"), "SelectedGradeLevel", OptionValue(form, "Grade 8"))
        ' If the message does not match, Groups(1).Value is empty and Integer.Parse throws, which
        ' fails the test.
        Dim id = Integer.Parse(Regex.Match(page, $"Student account created for Sam {lastname}. Login ID: (\d+)").Groups(1).Value)

        Dim student As New Browser()
        Await student.LogIn("STUDENT", id, lastname)
        ' Url is the path after redirects, so this shows that a student login lands on the student
        ' area.
        Assert.Equal("/Students", student.Url)
        page = Await student.Get("/Students/EditProfile")
        Assert.Contains("grade level: Grade 8", page)
        ' The exact option markup shows that the teacher's choice of school is the one preselected
        ' in the student's own profile.
        Assert.Contains("<option selected=""selected"" value=""3"">Central High School</option>", page)
    End Function

    <Fact>
    Public Async Function CreateStudentAccountRefusesMissingNamesSchoolAndPastJoinDate() As Task
        Dim teacher = Await NewTeacher()
        Dim yesterday = Date.Today.AddDays(-1).ToString("yyyy-MM-dd")
        ' Each case posts Firstname, Lastname, Joindate and SelectedSchool in that order, with one
        ' field blanked or the date set to yesterday. SelectedGradeLevel is never sent.
        For Each c In {({"", "Lee", Today, "1"}, "First name is required"),
                       ({"Ann", "", Today, "1"}, "Last name is required"),
                       ({"Ann", "Lee", Today, ""}, "A school selection is required"),
                       ({"Ann", "Lee", yesterday, "1"}, "Join Date must Not be earlier than today")}
            Dim page = Await teacher.Post("/TeachersStudents/CreateStudentAccount", "Firstname", c.Item1(0), "Lastname", c.Item1(1),
                                          "Joindate", c.Item1(2), "SelectedSchool", c.Item1(3))
            ' The error text is matched exactly, capitalisation included.
            Assert.Contains($"<p class=""error"">{c.Item2}</p>", page)
            ' No login ID means no account was made for that case.
            Assert.DoesNotContain("Login ID", page)
        Next
    End Function

    <Fact>
    Public Async Function TeacherEnrolsStudentInCourse() As Task
        Dim t = Await TeacherWithCourse()
        Dim teacher = t.Item1
        Dim lastname = Unique("Pupil")
        Dim id = Await CreateStudent(teacher, lastname)
        Dim form = Await teacher.Get("/TeachersStudents/AddStudenttoClass")
        Assert.Contains("name=""SelectedCourse""", form)
        Assert.Contains("name=""SelectedStudent""", form)
        ' Student options use the login ID as value and "first last" as text.
        Assert.Equal(id.ToString(), OptionValue(form, "Sam " & lastname))
        ' The page's two lookups: the students of the teacher's school, and a student's join date.
        Assert.Contains($"""Text"":""Sam {lastname}"",""Value"":""{id}""", Await teacher.Get("/TeachersStudents/GetStudentsData?iClassID=0"))
        ' The pattern only requires the serialized join date to end with the current year.
        ' CreateStudent posted today's date, so the rest of the format is left unchecked.
        Assert.Matches($"""Joindate"":""[^""]*{Date.Today.Year}""", Await teacher.Get($"/TeachersStudents/GetstudentData?iStudentID={id}"))

        Dim courseID = Await Enrol(teacher, t.Item2, id)
        ' The trailing comma keeps, for example, ID 12 from matching a record for student 123.
        Assert.Contains($"""StudentID"":{id},", Await teacher.Get($"/TeachersStudents/GetStudentsTakingCourse?iCourseID={courseID}"))
        ' This checks the same enrolment through the course's own student list.
        Assert.Contains(lastname, Await teacher.Get($"/Courses/ViewCourseStudents/{courseID}"))
    End Function

    <Fact>
    Public Async Function TeacherRemovesStudentFromCourse() As Task
        Dim t = Await TeacherWithCourse()
        Dim teacher = t.Item1
        Dim id = Await CreateStudent(teacher, Unique("Pupil"))
        Dim courseID = Await Enrol(teacher, t.Item2, id)
        Dim form = Await teacher.Get("/TeachersStudents/RemoveStudentFromClass")
        ' The removal form lists the course under the same ID the enrolment form gave it.
        Assert.Equal(courseID, OptionValue(form, t.Item2))
        Assert.Contains("GetStudentsTakingCourse", form)
        Dim page = Await teacher.Post("/TeachersStudents/RemoveStudentFromClass", "SelectedCourse", courseID, "SelectedStudent", id.ToString())
        Assert.Contains("has been removed from " & t.Item2, page)
        ' The course had only this student, so after removal the lookup returns an empty JSON
        ' array.
        Assert.Equal("[]", Await teacher.Get($"/TeachersStudents/GetStudentsTakingCourse?iCourseID={courseID}"))
    End Function

    <Fact>
    Public Async Function EnrolmentByTeacherRefusesRepeatsAndMissingChoices() As Task
        Dim t = Await TeacherWithCourse()
        Dim teacher = t.Item1
        Dim id = Await CreateStudent(teacher, Unique("Pupil"))
        Dim courseID = Await Enrol(teacher, t.Item2, id)
        ' The same course and student are posted a second time, after Enrol has already succeeded
        ' once.
        Dim page = Await teacher.Post("/TeachersStudents/AddStudenttoClass", "SelectedCourse", courseID, "SelectedStudent", id.ToString())
        Assert.Contains("is already enrolled in " & t.Item2, page)

        ' Removing needs both a course and a student, and only an enrolled student can be removed.
        page = Await teacher.Post("/TeachersStudents/RemoveStudentFromClass", "SelectedCourse", courseID)
        ' That request omitted the SelectedStudent field entirely. The next one sends it but
        ' leaves the course empty.
        Assert.Contains("BOTH COURSE AND student MUST be selected", page)
        page = Await teacher.Post("/TeachersStudents/RemoveStudentFromClass", "SelectedCourse", "", "SelectedStudent", id.ToString())
        Assert.Contains("BOTH COURSE AND student MUST be selected", page)
        ' This is the real removal; its page is not checked. The repeat on the next line must then
        ' report the student as not enrolled.
        Await teacher.Post("/TeachersStudents/RemoveStudentFromClass", "SelectedCourse", courseID, "SelectedStudent", id.ToString())
        page = Await teacher.Post("/TeachersStudents/RemoveStudentFromClass", "SelectedCourse", courseID, "SelectedStudent", id.ToString())
        Assert.Contains("is not enrolled in " & t.Item2, page)
    End Function

    <Fact>
    Public Async Function StudentLookupsNeedTheCoursesTeacher() As Task
        Dim t = Await TeacherWithCourse()
        Dim id = Await CreateStudent(t.Item1, Unique("Pupil"))
        Dim courseID = Await Enrol(t.Item1, t.Item2, id)
        ' This browser never logs in, so it carries no session cookie.
        Dim visitor As New Browser()
        For Each path In {$"GetStudentsTakingCourse?iCourseID={courseID}", $"GetstudentData?iStudentID={id}",
                          "GetStudentsData?iClassID=0", $"GetStudentsAlreadyinClassData?iClassID={courseID}"}
            Await visitor.Get("/TeachersStudents/" & path)
            ' Read has already asserted a success status, so each lookup redirected an anonymous
            ' caller to the home page instead of failing.
            Assert.Equal("/", visitor.Url)
        Next
        ' A different, freshly made teacher gets an empty list for this course, even though a
        ' student is enrolled in it.
        Assert.Equal("[]", Await (Await NewTeacher()).Get($"/TeachersStudents/GetStudentsTakingCourse?iCourseID={courseID}"))
    End Function

    <Fact>
    Public Async Function TeacherListsStudentsInOwnCourses() As Task
        Dim t = Await TeacherWithCourse()
        Dim teacher = t.Item1
        ' Both students belong to this teacher, but only the first is enrolled in the course.
        Dim enrolled = Unique("Pupil"), other = Unique("Pupil")
        Dim id = Await CreateStudent(teacher, enrolled)
        Await CreateStudent(teacher, other)
        Await Enrol(teacher, t.Item2, id)
        Dim page = Await teacher.Get("/TeachersStudents/ViewStudents")
        Assert.Contains($"<td>{id}</td><td>Sam</td><td>{enrolled}</td>", page)
        ' The second student never appears, so the list holds only students enrolled in this
        ' teacher's courses.
        Assert.DoesNotContain(other, page)
    End Function

    <Fact>
    Public Async Function TeacherPreviewsStudentsFromSpreadsheet() As Task
        Dim teacher = Await NewTeacher()
        Assert.Contains("name=""FileUpload1""", Await teacher.Get("/TeachersStudents/ImportExcel"))
        Dim lastname = Unique("Csv")
        ' The CSV body is plain text with LF line breaks: a header row, then one student.
        Dim page = Await teacher.Upload("/TeachersStudents/ImportExcel", lastname & ".csv",
                                        $"Firstname,Lastname,JoinDate,School{vbLf}Amy,{lastname},{Today},Lakeside High School{vbLf}")
        ' A preview stays on the import page rather than redirecting. Its header cells come from
        ' the file's first row.
        Assert.Equal("/TeachersStudents/ImportExcel", teacher.Url)
        Assert.Contains("<th>JoinDate</th>", page)
        Assert.Contains($"<td>{lastname}</td>", page)
        ' The .txt file is refused by its extension; its content does not matter.
        page = Await teacher.Upload("/TeachersStudents/ImportExcel", lastname & ".txt", "Amy")
        Assert.Contains("Please Upload Files in .xls, .xlsx or .csv format", page)
    End Function

    <Fact>
    Public Async Function TeacherCreatesStudentsFromWorkbook() As Task
        Dim teacher = Await NewTeacher()
        ' Each pass uses two new last names, so the .xls and .xlsx runs never create the same
        ' student.
        For Each xlsx In {False, True}
            Dim names = {Unique("Xls"), Unique("Xls")}
            Dim page = Await teacher.Upload("/TeachersStudents/ImportExcel", names(0) & If(xlsx, ".xlsx", ".xls"), Workbook(xlsx,
                {"Firstname", "Lastname", "JoinDate", "School"},
                {"Amy", names(0), "9/1/2024", "Lakeside High School"},
                {"Ben", names(1), "9/2/2024", "Riverside Middle School"}))
            Assert.Contains($"<td>Amy</td><td>{names(0)}</td>", page)
            ' The post carries no fields, so the accounts come from the upload previewed just
            ' before in this same browser session.
            page = Await teacher.Post("/TeachersStudents/BulkCreateStudents")
            For Each lastname In names
                ' \w+ matches whichever first name the row had, Amy or Ben.
                Dim m = Regex.Match(page, $"Student account created for \w+ {lastname}. Login ID: (\d+)")
                Assert.True(m.Success, page)
                Dim student As New Browser()
                ' Logging in with the parsed ID and last name proves that each bulk-created
                ' account works.
                Await student.LogIn("STUDENT", Integer.Parse(m.Groups(1).Value), lastname)
                Assert.Equal("/Students", student.Url)
            Next
        Next
    End Function

    <Fact>
    Public Async Function StudentOpensStudentArea() As Task
        Dim student = (Await NewStudent()).Item1
        Assert.Contains("/Students/EditProfile", Await student.Get("/Students/Index"))
        Dim page = Await student.Get("/StudentsCourses/Index")
        For Each action In {"EnrollinClasses", "DisenrollFromClasses", "ViewEnrollments"}
            Assert.Contains($"/StudentsCourses/{action}", page)
        Next

        ' A visitor is sent to the student login; a teacher is kept out.
        Dim visitor As New Browser()
        ' A visitor is redirected to the login page with STUDENT preselected in the account type
        ' select.
        page = Await visitor.Get("/StudentsCourses/Index")
        Assert.Equal("/Login", visitor.Url)
        Assert.Contains("<option selected=""selected"" value=""STUDENT"">", page)
        Dim teacher = Await NewTeacher()
        ' A teacher on a student page is sent to "/", and the next loop checks the reverse.
        For Each path In {"/Students/Index", "/Students/EditProfile", "/StudentsCourses/EnrollinClasses", "/StudentsCourses/ViewEnrollments"}
            Await teacher.Get(path)
            Assert.Equal("/", teacher.Url)
        Next
        For Each path In {"/TeachersStudents/Index", "/TeachersStudents/AddStudenttoClass", "/TeachersStudents/ViewStudents"}
            Await student.Get(path)
            Assert.Equal("/", student.Url)
        Next
    End Function

    <Fact>
    Public Async Function StudentEditsOwnProfile() As Task
        Dim s = Await NewStudent()
        Dim student = s.Item1
        Dim form = Await student.Get("/Students/EditProfile")
        ' The ", ID n," fragment ties the profile page to this student's own login ID.
        Assert.Contains($", ID {s.Item2},", form)
        Dim page = Await student.Post("/Students/EditProfile", "SchoolID", OptionValue(form, "Riverside Middle School"),
                                      "GradeLevelID", OptionValue(form, "Grade 7"))
        Assert.Contains("Profile updated", page)
        Assert.Contains($", ID {s.Item2},", page)
        Assert.Contains("grade level: Grade 7", page)
        page = Await student.Get("/Students/EditProfile")
        ' The option value read from the first form is reused here, so values must match across
        ' renders. The saved school comes back preselected.
        Assert.Contains("selected=""selected"" value=""" & OptionValue(form, "Riverside Middle School") & """>Riverside Middle School", page)
        Assert.Contains("grade level: Grade 7", page)
    End Function

    <Fact>
    Public Async Function StudentEnrolsInCourse() As Task
        ' The course belongs to another teacher, yet the student's enrolment form still lists it.
        Dim course = (Await TeacherWithCourse()).Item2
        Dim student = (Await NewStudent()).Item1
        Dim courseID = OptionValue(Await student.Get("/StudentsCourses/EnrollinClasses"), course)
        Dim page = Await student.Post("/StudentsCourses/EnrollinClasses", "SelectedCourse", courseID)
        Assert.Contains("You have successfully enrolled in this class", page)
        ' A repeat enrolment in the same course is refused with its own message.
        page = Await student.Post("/StudentsCourses/EnrollinClasses", "SelectedCourse", courseID)
        Assert.Contains("You are already registered in this class.", page)
    End Function

    <Fact>
    Public Async Function StudentDropsCourse() As Task
        Dim course = (Await TeacherWithCourse()).Item2
        Dim student = (Await NewStudent()).Item1
        ' Before any enrolment, the drop page shows only this message.
        Assert.Contains("You are not enrolled in any course", Await student.Get("/StudentsCourses/DisenrollFromClasses"))
        Dim courseID = OptionValue(Await student.Get("/StudentsCourses/EnrollinClasses"), course)
        Await student.Post("/StudentsCourses/EnrollinClasses", "SelectedCourse", courseID)
        Assert.Equal(courseID, OptionValue(Await student.Get("/StudentsCourses/DisenrollFromClasses"), course))
        Dim page = Await student.Post("/StudentsCourses/DisenrollFromClasses", "SelectedCourse", courseID)
        Assert.Contains("You have successfully dropped this class", page)
        ' After the drop, the course name is gone from the page entirely.
        Assert.DoesNotContain(course, page)
        ' A second drop of the same course is refused.
        page = Await student.Post("/StudentsCourses/DisenrollFromClasses", "SelectedCourse", courseID)
        Assert.Contains("You cannot drop a class that you have not registered for", page)
    End Function

    <Fact>
    Public Async Function StudentViewsEnrolmentsAndCourseSubjects() As Task
        Dim course = (Await TeacherWithCourse()).Item2
        Dim student = (Await NewStudent()).Item1
        Dim courseID = OptionValue(Await student.Get("/StudentsCourses/EnrollinClasses"), course)
        Await student.Post("/StudentsCourses/EnrollinClasses", "SelectedCourse", courseID)
        Dim page = Await student.Get("/StudentsCourses/ViewEnrollments")
        ' The row shows the course name and the "About " description that TeacherWithCourse
        ' posted.
        Assert.Contains($"<td>{course}</td><td>About {course}</td>", page)
        Assert.Contains($"/StudentsCourses/ViewCourseSubjects/{courseID}", page)
        page = Await student.Get($"/StudentsCourses/ViewCourseSubjects/{courseID}")
        Assert.Contains($"<h2>{course}</h2>", page)
        ' Algebra under Mathematics comes from the "Mathematics - Algebra" subject chosen when the
        ' course was made.
        Assert.Contains("<td>Algebra</td><td>Mathematics</td>", page)
    End Function
End Class
