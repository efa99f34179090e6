''' <summary>A teacher's courses (Courses pages) and assessment box.</summary>
Public Class CoursesTests
    ''' <summary>Posts Courses/AddCourses for a new course of this subject; returns the page and the course name.</summary>
    Private Shared Async Function AddCourse(b As Browser, subject As String, Optional name As String = Nothing,
                                            Optional startdate As Date? = Nothing, Optional defaults As Boolean = False) As Task(Of (String, String))
        ' Without a name a unique one is used, so separate calls never collide unless a test
        ' passes the same name on purpose.
        Dim course = If(name, Unique("Course"))
        ' The start defaults to tomorrow and the end is always four months ahead, so a start one
        ' year ahead lies after the end: today + 12 months > today + 4 months.
        Dim start = If(startdate, Date.Today.AddDays(1))
        ' The form is fetched to turn the subject and period labels into their option values.
        Dim form = Await b.Get("/Courses/AddCourses")
        Dim page = Await b.Post("/Courses/AddCourses", "Classname", course, "CourseDescription", "About " & course,
                                "Subjects.SelectedSubject", OptionValue(form, subject), "Period.SelectedPeriod", OptionValue(form, "Period 2"),
                                "Startdate", start.ToString("yyyy-MM-dd"), "Enddate", Date.Today.AddMonths(4).ToString("yyyy-MM-dd"),
                                "Starttime", "09:00", "Endtime", "10:00", "NoCreditHours", "3",
                                "DefaultCourse", If(defaults, "true", "false"), "DefaultSubject", If(defaults, "true", "false"))
        ' The page holds any error message and the name is used to find the course afterwards.
        Return (page, course)
    End Function

    ''' <summary>The id of the teacher's course of this name, from the course select.</summary>
    Private Shared Async Function CourseID(b As Browser, course As String) As Task(Of String)
        ' The RemoveCourses page is used only as a source of the course select, whose option value
        ' is the course id.
        Return OptionValue(Await b.Get("/Courses/RemoveCourses"), course)
    End Function

    ''' <summary>The row of ViewCourses for this course ("" when it is not listed).</summary>
    Private Shared Async Function CourseRow(b As Browser, course As String) As Task(Of String)
        ' The match runs from the course's name cell lazily to the first </tr>, so it covers just
        ' that row; a missing course gives "", which callers assert to prove absence.
        Dim m = Regex.Match(Await b.Get("/Courses/ViewCourses"), "<td>" & course & "</td>.*?</tr>", RegexOptions.Singleline)
        Return If(m.Success, m.Value, "")
    End Function

    <Fact>
    Public Async Function TeacherCreatesCourse() As Task
        Dim b = Await NewTeacher()
        Dim form = Await b.Get("/Courses/AddCourses")
        For Each field In {"Classname", "CourseDescription", "Subjects.SelectedSubject", "Period.SelectedPeriod", "Startdate", "Enddate",
                           "Starttime", "Endtime", "NoCreditHours", "DefaultCourse", "DefaultSubject"}
            Assert.Contains($"name=""{field}""", form)
        Next
        ' defaults:=True ticks both default boxes, whose effect is checked on the profile page
        ' below.
        Dim result = Await AddCourse(b, "Science - Chemistry", defaults:=True)
        ' A refused course produces a "could not" message, so its absence means the save went
        ' through.
        Assert.DoesNotContain("could not", result.Item1)
        Assert.Contains("Science - Chemistry", Await CourseRow(b, result.Item2))
        ' The ticked defaults make it the teacher's current course and its subject the current subject.
        Dim profile = Await b.Get("/Teachers/EditProfile")
        ' The profile's course select must have the new course preselected, matched by the id read
        ' from RemoveCourses.
        Assert.Contains($"selected=""selected"" value=""{Await CourseID(b, result.Item2)}"">{result.Item2}<", profile)
        ' The subject's option value from AddCourses is expected as the profile's data-current
        ' value.
        Assert.Contains($"data-current=""{OptionValue(form, "Science - Chemistry")}""", profile)
    End Function

    <Fact>
    Public Async Function AddCoursesRefusesLateStartAndDuplicateName() As Task
        Dim b = Await NewTeacher()
        Dim late = Await AddCourse(b, "Mathematics - Algebra", startdate:=Date.Today.AddYears(1))
        Assert.Contains("The start date must occur BEFORE the end date", late.Item1)
        ' The refused course must not be listed at all.
        Assert.Equal("", Await CourseRow(b, late.Item2))

        Dim first = Await AddCourse(b, "Mathematics - Algebra")
        ' Passing the first course's name with a different subject makes the name the only clash.
        Dim again = Await AddCourse(b, "English - Grammar", first.Item2)
        Assert.Contains("A course by this class name already exists", again.Item1)
        ' The first course's row gains no Grammar, so the refused add did not merge a subject into
        ' it.
        Assert.DoesNotContain("Grammar", Await CourseRow(b, first.Item2))
    End Function

    <Fact>
    Public Async Function TeacherAddsSubjectToCourse() As Task
        Dim b = Await NewTeacher()
        Dim course = (Await AddCourse(b, "Mathematics - Algebra")).Item2
        Dim form = Await b.Get("/Courses/AddSubjectstoCourses")
        Assert.Contains("name=""Subjects.SelectedSubject""", form)
        Dim id = OptionValue(form, course)
        Dim geometry = OptionValue(form, "Geometry")
        ' The subject is posted under both SelectedSubject and Subjects.SelectedSubject.
        Dim page = Await b.Post("/Courses/AddSubjectstoCourses", "SelectedCourse", id, "SelectedSubject", geometry,
                                "Subjects.SelectedSubject", geometry, "DefaultSubject", "false")
        Assert.Contains("Subject has been added successfully to course", page)
        ' The row lists the course's subjects joined by ", " in the order added.
        Assert.Contains("Mathematics - Algebra, Mathematics - Geometry", Await CourseRow(b, course))

        ' Posting the same subject again is refused.
        page = Await b.Post("/Courses/AddSubjectstoCourses", "SelectedCourse", id, "SelectedSubject", geometry,
                            "Subjects.SelectedSubject", geometry, "DefaultSubject", "false")
        Assert.Contains("This course already teaches this subject", page)
    End Function

    <Fact>
    Public Async Function TeacherRemovesSubjectFromCourse() As Task
        Dim b = Await NewTeacher()
        Dim course = (Await AddCourse(b, "History - Civics")).Item2
        Dim page = Await b.Get("/Courses/RemoveSubjects")
        ' RemoveSubjects is a three-step form: the button reads SELECT COURSE, then SELECT SUBJECT
        ' once a course is posted, then REMOVE SUBJECT.
        Assert.Contains("value=""SELECT COURSE""", page)
        Dim id = OptionValue(page, course)
        page = Await b.Post("/Courses/RemoveSubjects", "SelectedCourse", id)
        Assert.Contains("value=""SELECT SUBJECT""", page)
        ' The subject's option value is read from the page returned for this course, since only
        ' then are its subjects listed.
        page = Await b.Post("/Courses/RemoveSubjects", "SelectedCourse", id, "SelectedSubject", OptionValue(page, "Civics"))
        Assert.Contains("Subject has been removed successfully", page)
        Assert.Contains("value=""REMOVE SUBJECT""", page)
        Assert.DoesNotContain("Civics", Await CourseRow(b, course))
    End Function

    <Fact>
    Public Async Function TeacherRemovesCourse() As Task
        Dim b = Await NewTeacher()
        Dim course = (Await AddCourse(b, "Science - Biology")).Item2
        Dim id = Await CourseID(b, course)
        ' A course that still teaches a subject stays.
        Assert.Contains("This course has subjects in it which must be removed first", Await b.Post("/Courses/RemoveCourses", "SelectedCourse", id))
        Dim subjects = Await b.Post("/Courses/RemoveSubjects", "SelectedCourse", id)
        ' Removing the course's only subject leaves it empty, which makes the next removal
        ' allowed.
        Await b.Post("/Courses/RemoveSubjects", "SelectedCourse", id, "SelectedSubject", OptionValue(subjects, "Biology"))
        Dim page = Await b.Post("/Courses/RemoveCourses", "SelectedCourse", id)
        Assert.Contains("Removed this course from your list", page)
        Assert.DoesNotContain(course, page)
        Assert.Equal("", Await CourseRow(b, course))
        ' Removing the same id a second time reports that the course no longer exists.
        Assert.Contains("The course you wanted to remove does not exist", Await b.Post("/Courses/RemoveCourses", "SelectedCourse", id))
    End Function

    <Fact>
    Public Async Function TeacherEditsCourse() As Task
        Dim b = Await NewTeacher()
        Dim course = (Await AddCourse(b, "Science - Biology")).Item2
        ' The course id comes from the Editcourse select itself.
        Dim id = OptionValue(Await b.Get("/Courses/Editcourse"), course)
        Dim edited = Unique("Course")
        Dim page = Await b.Post("/Courses/Editcourse", "SelectedCourse", id, "Classname", edited, "CourseDescription", "Edited",
                                "Startdate", "2027-01-04", "Enddate", "2027-05-28")
        Assert.Contains("Course has been updated successfully", page)
        Assert.Contains($">{edited}</option>", page)
        ' Renaming keeps the course's subject.
        Assert.Contains("Science - Biology", Await CourseRow(b, edited))
        ' GetCourseDetails answers with JSON, so the checks look for quoted "key":"value" pairs.
        Dim details = Await b.Get("/Courses/GetCourseDetails?iCourseID=" & id)
        Assert.Contains($"""Classname"":""{edited}""", details)
        Assert.Contains("""Description"":""Edited""", details)
        ' Another teacher cannot change it.
        Assert.Contains("Course could not be updated", Await (Await NewTeacher()).Post("/Courses/Editcourse", "SelectedCourse", id,
                        "Classname", "Other", "CourseDescription", "Other", "Startdate", "2027-01-04", "Enddate", "2027-05-28"))
    End Function

    <Fact>
    Public Async Function TeacherReviewsCoursesAndStudents() As Task
        Dim b = Await NewTeacher()
        Dim course = (Await AddCourse(b, "English - Literature")).Item2
        Dim id = Await CourseID(b, course)
        Assert.Contains("English - Literature", Await CourseRow(b, course))
        ' Each row links to the course's students page by its id.
        Assert.Contains($"href=""/Courses/ViewCourseStudents/{id}""", Await CourseRow(b, course))

        Dim lastname = Unique("Pupil")
        Dim studentID = Await NewAccount("STUDENT", lastname)
        ' Enrolling goes through TeachersStudents, not the Courses pages.
        Await b.Post("/TeachersStudents/AddStudenttoClass", "SelectedCourse", id, "SelectedStudent", studentID.ToString())
        Dim page = Await b.Get("/Courses/ViewCourseStudents/" & id)
        Assert.Contains("Students in " & course, page)
        Assert.Contains("About " & course, page)
        ' The student appears as id, first name "Test" and the unique last name in adjacent cells.
        Assert.Contains($"<td>{studentID}</td><td>Test</td><td>{lastname}</td>", page)
        ' Another teacher is not shown this course's students.
        Assert.DoesNotContain(lastname, Await (Await NewTeacher()).Get("/Courses/ViewCourseStudents/" & id))

        Dim details = Await b.Get("/Courses/GetCourseDetails?iCourseID=" & id)
        Assert.Contains($"""Classname"":""{course}""", details)
        Assert.Contains($"""Description"":""About {course}""", details)
    End Function

    <Fact>
    Public Async Function TeacherViewsOwnAssessments() As Task
        Dim b = Await NewTeacher()
        Dim name = Unique("Assessment")
        Await b.Post("/AssessmentBank/CreateAssessment", "Assessmentname", name, "Description", "Fractions and decimals")
        Dim page = Await b.Get("/AssessmentBox/Index")
        ' In an interpolated string {{6}} yields {6}, so the pattern wants "ASSESS" plus six
        ' digits, then name, description and a non-empty last cell.
        Assert.Matches($"<td>ASSESS\d{{6}}</td><td>{name}</td><td>Fractions and decimals</td><td>[^<]+</td>", page)
        ' A second teacher's box does not show the first teacher's assessment.
        Assert.DoesNotContain(name, Await (Await NewTeacher()).Get("/AssessmentBox/Index"))
    End Function

    <Fact>
    Public Async Function CoursePagesNeedATeacher() As Task
        Dim student = (Await NewStudent()).Item1
        ' For each path both a browser with no login and a logged-in student are sent back to "/".
        For Each path In {"/Courses/Index", "/Courses/AddCourses", "/Courses/ViewCourses", "/AssessmentBox/Index"}
            ' A new Browser per path keeps one redirect from affecting the next.
            Dim b As New Browser()
            Await b.Get(path)
            Assert.Equal("/", b.Url)
            Await student.Get(path)
            Assert.Equal("/", student.Url)
        Next
    End Function
End Class
