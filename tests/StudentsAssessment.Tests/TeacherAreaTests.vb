''' <summary>The teacher's own profile, classes and subjects (Teachers/EditProfile, Classes, Subjects).</summary>
Public Class TeacherAreaTests
    ''' <summary>Adds the class on Classes/AddClass as the teacher would; returns the result page.</summary>
    Private Async Function AddClass(b As Browser, classname As String, Optional hours As String = "3") As Task(Of String)
        ' The form is fetched first because the POST needs the class's option value, not its name,
        ' and OptionValue reads it from this page. `hours` is passed as text so callers can also
        ' send a non-numeric value such as "three".
        Dim form = Await b.Get("/Classes/AddClass")
        Return Await b.Post("/Classes/AddClass", "SelectedClass", OptionValue(form, classname), "NumCreditHrs", hours,
                            "ClassDuration", "1 hour", "StartDate", "2025-09-01", "EndDate", "2026-01-31", "Starttime", "09:00", "Endtime", "10:00")
    End Function

    ''' <summary>Teaches the subject in the class (already added) on Subjects/AddSubjecttoClass; returns the result page.</summary>
    Private Async Function TeachSubject(b As Browser, classname As String, subject As String) As Task(Of String)
        ' The class id comes from this page's dropdown. Subjects for that class are then loaded as
        ' JSON Text/Value pairs. The subject name goes into the pattern as it stands, so the match
        ' relies on "Text" coming straight before "Value".
        Dim classID = OptionValue(Await b.Get("/Subjects/AddSubjecttoClass"), classname)
        Dim subjects = Await b.Get("/Subjects/GetSubjectsData?iClassID=" & classID)
        Dim subjectID = Regex.Match(subjects, """Text"":""" & subject & """,""Value"":""(\d+)""").Groups(1).Value
        Return Await b.Post("/Subjects/AddSubjecttoClass", "SelectedClass", classID, "SelectedSubject", subjectID)
    End Function

    <Fact>
    Public Async Function TeacherEditsOwnProfile() As Task
        ' TeacherWithProfile gives the browser as Item1. Item2 is the course name, which
        ' OptionValue looks up in the profile form. The profile starts at Grade 9, as the next
        ' assertion checks.
        Dim teacher = Await TeacherWithProfile()
        Dim b = teacher.Item1
        Dim page = Await b.Get("/Teachers/EditProfile")
        Assert.Matches("<p>Test Teacher\w+, ID \d+, grade level: Grade 9</p>", page)
        Dim courseID = OptionValue(page, teacher.Item2)
        ' Subjects depend on the course and come from a separate JSON call. This pattern expects
        ' "SubjectID" to come before "Subjectname", the reverse of the Subjects endpoints.
        Dim subjects = Await b.Get("/Teachers/LoadSubjectsForCourse?iCourseID=" & courseID)
        Dim subjectID = Regex.Match(subjects, """SubjectID"":(\d+),""Subjectname"":""Algebra""").Groups(1).Value
        ' School and grade level both change here. The checks below confirm that the result page
        ' shows the new grade and marks the new school option as selected.
        page = Await b.Post("/Teachers/EditProfile", "SelectedCourse", courseID, "SelectedSubject", subjectID,
                            "SchoolID", OptionValue(page, "Central High School"), "GradeLevelID", OptionValue(page, "Grade 10"),
                            "Emailaddress", "teacher@school.org")
        Assert.Contains("Profile updated", page)
        Assert.Contains("grade level: Grade 10", page)
        Assert.Contains("<option selected=""selected"" value=""" & OptionValue(page, "Central High School") & """>", page)
        Assert.Contains("value=""teacher@school.org""", page)
    End Function

    <Fact>
    Public Async Function SectionPagesOpenOnlyOnceTheProfileIsSet() As Task
        ' NewTeacher has no profile yet, so EditProfile asks for a course to be added.
        Dim newcomer = Await NewTeacher()
        Assert.Contains("add a course", Await newcomer.Get("/Teachers/EditProfile"))
        For Each section In {"Classes", "Subjects", "Tests", "QuestionBank", "AssessmentBank"}
            Dim page = Await newcomer.Get("/" & section & "/Index")
            ' Each section index ends at /Welcome with the missing-profile message, not on its own
            ' page.
            Assert.Equal("/Welcome", newcomer.Url)
            Assert.Contains("not yet set current class, current subject, school and/or grade level", page)
        Next

        ' A teacher with a profile stays on the section pages.
        Dim b = (Await TeacherWithProfile()).Item1
        Await b.Get("/Classes/Index")
        Assert.Equal("/Classes/Index", b.Url)
        Await b.Get("/Subjects/Index")
        Assert.Equal("/Subjects/Index", b.Url)
    End Function

    <Fact>
    Public Async Function InvalidEmailIsRefused() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim page = Await b.Get("/Teachers/EditProfile")
        ' The course is the first option of the SelectedCourse list. Grade 12 is posted with a bad
        ' email, and the page still shows Grade 9, so nothing in the profile was saved.
        page = Await b.Post("/Teachers/EditProfile", "SelectedCourse", Regex.Match(page, "name=""SelectedCourse""><option[^>]*value=""(\d+)""").Groups(1).Value,
                            "SelectedSubject", "1", "SchoolID", OptionValue(page, "Central High School"),
                            "GradeLevelID", OptionValue(page, "Grade 12"), "Emailaddress", "not an address@")
        Assert.Contains("Email address is invalid", page)
        Assert.Contains("grade level: Grade 9", page)
    End Function

    <Fact>
    Public Async Function TeacherAddsClass() As Task
        ' A teacher without a profile can still use AddClass, although Classes/Index would send
        ' them to /Welcome.
        Dim b = Await NewTeacher()
        Dim form = Await b.Get("/Classes/AddClass")
        For Each field In {"SelectedClass", "NumCreditHrs", "ClassDuration", "StartDate", "EndDate", "Starttime", "Endtime"}
            Assert.Contains($"name=""{field}""", form)
        Next
        Dim page = Await AddClass(b, "Science", "4")
        Assert.Matches("Successfully ADDED &#39;Science&#39; CLASS to Test Teacher\w+&#39;s list of CLASSES", page)
        ' The same option value used in the AddClass form is also the id GetClassData accepts.
        ' That is why `form`, fetched before adding, still works here.
        Dim details = Await b.Get("/Classes/GetClassData?iClassID=" & OptionValue(form, "Science"))
        Assert.Contains("""NumCreditHrs"":""4"",""ClassDuration"":""1 hour""", details)
        ' A second add of the same class with the default hours is refused as a duplicate.
        Assert.Contains("&#39;Science&#39; is already in your list of CLASSES", Await AddClass(b, "Science"))
    End Function

    <Fact>
    Public Async Function TeacherRemovesClass() As Task
        Dim b = Await NewTeacher()
        Await AddClass(b, "History", "2")
        ' The RemoveClass form carries a NumCreditHrs field. The test reads the stored hours from
        ' GetClassData and posts them back, here "2".
        Dim form = Await b.Get("/Classes/RemoveClass")
        Dim classID = OptionValue(form, "History")
        Assert.Contains("name=""NumCreditHrs""", form)
        Dim hours = Regex.Match(Await b.Get("/Classes/GetClassData?iClassID=" & classID), """NumCreditHrs"":""([^""]*)""").Groups(1).Value
        Assert.Equal("2", hours)
        Dim page = Await b.Post("/Classes/RemoveClass", "SelectedClass", classID, "NumCreditHrs", hours)
        Assert.Matches("Successfully REMOVED &#39;History&#39; CLASS FROM Test Teacher\w+&#39;s list of CLASSES", page)
        ' After removal, the result page's dropdown no longer offers History, and ViewClasses no
        ' longer lists it.
        Assert.DoesNotContain(">History</option>", page)
        Assert.DoesNotContain("History", Await b.Get("/Classes/ViewClasses"))
    End Function

    <Fact>
    Public Async Function TeacherListsOwnClasses() As Task
        Dim b = Await NewTeacher()
        Assert.Contains("You have no classes", Await b.Get("/Classes/ViewClasses"))
        Await AddClass(b, "English", "5")
        Dim page = Await b.Get("/Classes/ViewClasses")
        ' The two date cells are matched loosely, so only their presence is checked, not their
        ' format.
        Assert.Matches("<td>English</td><td>5</td><td>1 hour</td><td>[^<]+</td><td>[^<]+</td><td>09:00</td><td>10:00</td>", page)
    End Function

    <Fact>
    Public Async Function TeacherTeachesSubjectInClass() As Task
        Dim b = Await NewTeacher()
        ' Before any class is added, the subject form shows a message instead of choices.
        Assert.Contains("You have no classes yet", Await b.Get("/Subjects/AddSubjecttoClass"))
        Await AddClass(b, "Science")
        Dim form = Await b.Get("/Subjects/AddSubjecttoClass")
        Assert.Contains("name=""SelectedSubject""", form)
        ' The subjects offered depend on the class: Science lists Biology but not Algebra.
        Dim subjects = Await b.Get("/Subjects/GetSubjectsData?iClassID=" & OptionValue(form, "Science"))
        Assert.Contains("""Text"":""Biology""", subjects)
        Assert.DoesNotContain("Algebra", subjects)
        ' GetSubjectData is given Biology's id and reports its grade level.
        Assert.Contains("""GradeLevel"":""Grade 9""", Await b.Get("/Subjects/GetSubjectData?iSubjectID=" &
                        Regex.Match(subjects, """Text"":""Biology"",""Value"":""(\d+)""").Groups(1).Value))
        Dim page = Await TeachSubject(b, "Science", "Biology")
        Assert.Matches("&#39;Biology&#39; will be taught in &#39;Science&#39; CLASS by Test Teacher\w+ from now on", page)
        ' Teaching the same subject in the same class a second time is refused.
        Assert.Contains("&#39;Biology&#39; is already taught in &#39;Science&#39; class by you", Await TeachSubject(b, "Science", "Biology"))
    End Function

    <Fact>
    Public Async Function TeacherStopsTeachingSubjectInClass() As Task
        Dim b = Await NewTeacher()
        Await AddClass(b, "Mathematics")
        Await TeachSubject(b, "Mathematics", "Geometry")
        ' The class id comes from the RemoveSubjectFromClass dropdown. GetTaughtSubjectsData
        ' returns only subjects this teacher teaches in that class, so Algebra is absent.
        Dim classID = OptionValue(Await b.Get("/Subjects/RemoveSubjectFromClass"), "Mathematics")
        Dim taught = Await b.Get("/Subjects/GetTaughtSubjectsData?iClassID=" & classID)
        Dim subjectID = Regex.Match(taught, """Text"":""Geometry"",""Value"":""(\d+)""").Groups(1).Value
        Assert.DoesNotContain("Algebra", taught)
        Dim page = Await b.Post("/Subjects/RemoveSubjectFromClass", "SelectedClass", classID, "SelectedSubject", subjectID)
        Assert.Matches("&#39;Geometry&#39; will NO LONGER be taught in &#39;Mathematics&#39; CLASS by Test Teacher\w+ from now on", page)
        Assert.DoesNotContain("Geometry", Await b.Get("/Subjects/ViewSubjects"))
        ' A blank subject id is refused with a message that both fields are required.
        page = Await b.Post("/Subjects/RemoveSubjectFromClass", "SelectedClass", classID, "SelectedSubject", "")
        Assert.Contains("BOTH Class AND Subject MUST be selected", page)
    End Function

    <Fact>
    Public Async Function TeacherListsTaughtSubjects() As Task
        Dim b = Await NewTeacher()
        Assert.Contains("You teach no subjects yet", Await b.Get("/Subjects/ViewSubjects"))
        Await AddClass(b, "English")
        Await TeachSubject(b, "English", "Literature")
        ' The row lists subject, class, then the subject's grade level (Grade 10 for Literature).
        Assert.Contains("<td>Literature</td><td>English</td><td>Grade 10</td>", Await b.Get("/Subjects/ViewSubjects"))
    End Function

    <Fact>
    Public Async Function TeacherOpensClassesAndSubjectsSections() As Task
        ' Each section index links to its three actions.
        Dim b = (Await TeacherWithProfile()).Item1
        Dim page = Await b.Get("/Classes/Index")
        For Each action In {"AddClass", "RemoveClass", "ViewClasses"}
            Assert.Contains($"href=""/Classes/{action}""", page)
        Next
        page = Await b.Get("/Subjects/Index")
        For Each action In {"AddSubjecttoClass", "RemoveSubjectFromClass", "ViewSubjects"}
            Assert.Contains($"href=""/Subjects/{action}""", page)
        Next
    End Function

    <Fact>
    Public Async Function CreditHoursMustBeNumeric() As Task
        Dim b = Await NewTeacher()
        ' Non-numeric hours are refused and no class is created. A later removal with blank hours
        ' is refused the same way, and the class stays.
        Assert.Contains("Number of credit hours must be numeric", Await AddClass(b, "History", "three"))
        Assert.Contains("You have no classes", Await b.Get("/Classes/ViewClasses"))
        Await AddClass(b, "History")
        Dim page = Await b.Post("/Classes/RemoveClass", "SelectedClass", OptionValue(Await b.Get("/Classes/RemoveClass"), "History"), "NumCreditHrs", "")
        Assert.Contains("Number of credit hours must be numeric", page)
        Assert.Contains("<td>History</td>", Await b.Get("/Classes/ViewClasses"))
    End Function

    <Fact>
    Public Async Function ClassWithSubjectsTaughtCannotBeRemoved() As Task
        Dim b = Await NewTeacher()
        Await AddClass(b, "Science")
        Await TeachSubject(b, "Science", "Chemistry")
        ' Science has Chemistry taught in it, so removal fails even with the correct hours.
        Dim page = Await b.Post("/Classes/RemoveClass", "SelectedClass", OptionValue(Await b.Get("/Classes/RemoveClass"), "Science"), "NumCreditHrs", "3")
        Assert.Contains("This class already has subjects being taught in it", page)
        Assert.Contains("<td>Science</td>", Await b.Get("/Classes/ViewClasses"))
    End Function

    <Fact>
    Public Async Function PagesRefuseVisitorsWhoAreNotTeachers() As Task
        ' An anonymous browser and a logged-in student are both checked. The assertion message
        ' carries the path and where the browser landed, so a failure shows which page let them
        ' through.
        Dim student = (Await NewStudent()).Item1
        For Each visitor In {New Browser(), student}
            For Each path In {"/Teachers/EditProfile", "/Classes/Index", "/Classes/AddClass", "/Classes/RemoveClass", "/Classes/ViewClasses",
                              "/Subjects/Index", "/Subjects/AddSubjecttoClass", "/Subjects/RemoveSubjectFromClass", "/Subjects/ViewSubjects"}
                Await visitor.Get(path)
                Assert.True(visitor.Url = "/", path & " -> " & visitor.Url)
            Next
            ' POSTs are also refused and end at "/".
            Await visitor.Post("/Classes/AddClass", "SelectedClass", "1", "NumCreditHrs", "3")
            Assert.Equal("/", visitor.Url)
        Next
    End Function
End Class
