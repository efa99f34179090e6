Imports System.Net

''' <summary>The administrator's pages: teachers, students, subjects and schools.</summary>
Public Class AdminTests
    ''' <summary>The page's text with the HTML entities decoded, as a browser shows it.</summary>
    Private Shared Function Shown(page As String) As String
        ' Expected messages that contain quotes, such as '{name}', are checked against this
        ' decoded text, since the page source may carry those characters as entities and a raw
        ' Contains would then miss them.
        Return WebUtility.HtmlDecode(page)
    End Function

    ''' <summary>Adds a subject under the class (e.g. "Mathematics"); returns its name.</summary>
    Private Shared Async Function NewSubject(b As Browser, className As String) As Task(Of String)
        Dim name = Unique("Subj")
        Dim form = Await b.Get("/AdminSubjects/AddSubject")
        ' The class is posted as its option value, not its visible text, so the form must be
        ' fetched first to look that value up.
        Dim page = Await b.Post("/AdminSubjects/AddSubject", "Subjectname", name, "SelectedClass", OptionValue(form, className))
        ' The confirmation repeats both the new name and the class text, so this one check shows
        ' that the right subject went under the right class.
        Assert.Contains($"Successfully CREATED '{name}' subject in SYSTEM UNDER {className}", Shown(page))
        Return name
    End Function

    <Fact>
    Public Async Function AdminOpensEachAdminSection() As Task
        Dim b = Await Admin()
        ' Each pair is an admin section and a link that its index page must offer; comparing b.Url
        ' afterwards shows that the admin was not redirected, which is what happens to other users
        ' in TeachersAndStudentsCannotOpenAdminPages.
        Dim menus = {("AdminTeachers", "RemoveTeacher"), ("AdminStudents", "EditStudent"), ("AdminSubjects", "AddSubject"), ("AdminSchools", "UploadSchools")}
        For Each m In menus
            Dim page = Await b.Get($"/{m.Item1}/Index")
            Assert.Equal($"/{m.Item1}/Index", b.Url)
            Assert.Contains($"href=""/{m.Item1}/{m.Item2}""", page)
        Next
        ' CommunityBank is checked on its own because its link back goes to /AdminSchools without
        ' /Index.
        Dim bank = Await b.Get("/CommunityBank/Index")
        Assert.Equal("/CommunityBank/Index", b.Url)
        Assert.Contains("href=""/AdminSchools""", bank)
    End Function

    <Fact>
    Public Async Function AdminRemovesTeacher() As Task
        Dim lastname = Unique("Gone")
        Dim id = Await NewAccount("TEACHER", lastname)
        Dim b = Await Admin()
        Dim form = Await b.Get("/AdminTeachers/RemoveTeacher")
        ' In the remove form, the teacher's option value must be the account id and its text "Test
        ' " plus the last name.
        Assert.Equal(id.ToString(), OptionValue(form, "Test " & lastname))
        ' SelectedTeacher is posted twice, first the id and then "0", as a browser sends it with
        ' the hidden input that follows the select; the removal message below shows that the
        ' chosen id is the value acted on.
        Dim page = Await b.Post("/AdminTeachers/RemoveTeacher", "SelectedTeacher", id.ToString(), "SelectedTeacher", "0")
        ' The two spaces before "from" are part of the message text.
        Assert.Contains($"Selected TEACHER is REMOVED 'Test {lastname}'  from SYSTEM", Shown(page))
        Assert.DoesNotContain($">Test {lastname}</option>", page)
        ' A fresh Browser, with no admin session, tries the removed account's login, which must
        ' now be refused.
        Assert.Contains("No account matches", Await New Browser().LogIn("TEACHER", id, lastname))
    End Function

    <Fact>
    Public Async Function AdminEditsTeacher() As Task
        Dim id = Await NewAccount("TEACHER", Unique("Old"))
        Dim lastname = Unique("New")
        Dim b = Await Admin()
        Dim form = Await b.Get("/AdminTeachers/EditTeacher")
        ' The edit form must offer a Joindate field, since the post below sets one.
        Assert.Contains("name=""Joindate""", form)
        Dim page = Await b.Post("/AdminTeachers/EditTeacher", "SelectedTeacher", id.ToString(), "Firstname", "Nora", "Lastname", lastname, "Joindate", "3/4/2021")
        Assert.Contains("Successfully UPDATED selected teacher information", page)
        ' The row cells run id, first name, last name, an empty cell, then join date, so the
        ' edited names and date must all land in their own cells.
        Assert.Contains($"<td>{id}</td><td>Nora</td><td>{lastname}</td><td></td><td>3/4/2021</td>", Await b.Get("/AdminTeachers/ViewTeachers"))
        ' The form fills the join date from Classes/GetTeacherData when a teacher is picked.
        Assert.Contains("3/4/2021", Await b.Get($"/Classes/GetTeacherData?iTeacherID={id}"))
    End Function

    <Fact>
    Public Async Function AdminListsTeachers() As Task
        Dim lastname = Unique("Listed")
        Dim id = Await NewAccount("TEACHER", lastname)
        Dim page = Await (Await Admin()).Get("/AdminTeachers/ViewTeachers")
        Assert.Contains($"<td>{id}</td><td>Test</td><td>{lastname}</td>", page)
        ' This only shows that the school name appears somewhere on the listing, not that it sits
        ' on this teacher's row.
        Assert.Contains("<td>Lakeside High School</td>", page)
    End Function

    <Fact>
    Public Async Function AdminPreviewsTeachersFromSpreadsheet() As Task
        Dim b = Await Admin()
        Assert.Contains("name=""FileUpload1""", Await b.Get("/AdminTeachers/ImportExcel"))
        Dim lastname = Unique("Csv")
        ' A header row, then one data row, each ended by a line feed.
        Dim page = Await b.Upload("/AdminTeachers/ImportExcel", lastname & ".csv",
                                  "Firstname,Lastname,JoinDate,School" & vbLf & $"Ann,{lastname},1/2/2020,Lakeside High School" & vbLf)
        Assert.Contains("<th>JoinDate</th>", page)
        Assert.Contains($"<td>Ann</td><td>{lastname}</td><td>1/2/2020</td><td>Lakeside High School</td>", page)
        ' A .csv does not fill the list of teachers to create; after it the list is empty.
        page = Await b.Post("/AdminTeachers/BulkCreateTeachers")
        Assert.Contains("Nothing to upload.", page)
        ' After "Nothing to upload." the teacher from the .csv must not exist.
        Assert.DoesNotContain(lastname, (Await b.Get("/AdminTeachers/ViewTeachers")))
    End Function

    <Fact>
    Public Async Function AdminCreatesTeachersFromWorkbook() As Task
        Dim b = Await Admin()
        ' Two names from the same prefix; the row checks below can only tell the teachers apart if
        ' the names differ.
        Dim names = {Unique("Xls"), Unique("Xls")}
        Dim rows = {New String() {"Firstname", "Lastname", "JoinDate", "School"},
                    New String() {"Ann", names(0), "1/2/2020", "Lakeside High School"},
                    New String() {"Bob", names(1), "1/3/2020", "Central High School"}}
        ' True goes with the .xlsx file name and False with .xls, so the preview is checked for
        ' both workbook formats before anything is created.
        Dim page = Await b.Upload("/AdminTeachers/ImportExcel", names(0) & ".xlsx", Workbook(True, rows))
        Assert.Contains("<th>JoinDate</th>", page)
        Assert.Contains($"<td>Bob</td><td>{names(1)}</td><td>1/3/2020</td><td>Central High School</td>", page)
        page = Await b.Upload("/AdminTeachers/ImportExcel", names(0) & ".xls", Workbook(False, rows))
        Assert.Contains($"<td>Ann</td><td>{names(0)}</td><td>1/2/2020</td><td>Lakeside High School</td>", page)
        page = Await b.Post("/AdminTeachers/BulkCreateTeachers")
        Dim list = Await b.Get("/AdminTeachers/ViewTeachers")
        For Each row In rows.Skip(1)
            ' The login ID is read from the creation message for each row, and each row must have
            ' one, so both teachers were created.
            Dim m = Regex.Match(page, $"Teacher account created for {row(0)} {row(1)}. Login ID: (\d+)")
            Assert.True(m.Success, page)
            Dim teacher As New Browser()
            ' The new teacher logs in with the parsed id and the last name, and a first login must
            ' land on /Teachers/Firsttime.
            Await teacher.LogIn("TEACHER", Integer.Parse(m.Groups(1).Value), row(1))
            Assert.Equal("/Teachers/Firsttime", teacher.Url)
            ' The listing must show the new id with the row's names, an empty cell, then the join
            ' date and school exactly as uploaded.
            Assert.Contains($"<td>{m.Groups(1).Value}</td><td>{row(0)}</td><td>{row(1)}</td><td></td><td>{row(2)}</td><td>{row(3)}</td>", list)
        Next
    End Function

    <Fact>
    Public Async Function WorkbookWithoutTheColumnsListsNothing() As Task
        Dim b = Await Admin()
        ' The headers Name and Town match neither the teacher columns nor the school columns, so
        ' neither import should list the row.
        Dim book = Workbook(False, {"Name", "Town"}, {"Ann", "Austin"})
        ' Each pair is a section and the action that saves its uploaded list; after a refused
        ' workbook, that action must report nothing to save.
        For Each upload In {("AdminTeachers", "BulkCreateTeachers"), ("AdminSchools", "UploadSchools")}
            Dim page = Await b.Upload($"/{upload.Item1}/ImportExcel", Unique("Wrong") & ".xls", book)
            Assert.DoesNotContain("<td>Ann</td>", page)
            Assert.Contains("Nothing to upload.", Await b.Post($"/{upload.Item1}/{upload.Item2}"))
        Next
        ' The home page must still render for a visitor after the refused uploads.
        Assert.Contains("Log in as a teacher", Await New Browser().Get("/"))
    End Function

    <Fact>
    Public Async Function AdminRemovesStudent() As Task
        Dim b = Await Admin()
        Dim lastname = Unique("Gone")
        Dim id = Await NewAccount("STUDENT", lastname)
        Dim form = Await b.Get("/AdminStudents/RemoveStudent")
        ' The same double post as for teachers: the chosen option value, then the "0" of the
        ' hidden input.
        Dim page = Await b.Post("/AdminStudents/RemoveStudent", "SelectedStudent", OptionValue(form, "Test " & lastname), "SelectedStudent", "0")
        Assert.Contains("This student is removed from the system", page)
        Assert.Contains("No account matches", Await New Browser().LogIn("STUDENT", id, lastname))

        ' A new account is needed for the second section, since the first one has been deleted.
        lastname = Unique("Gone")
        id = Await NewAccount("STUDENT", lastname)
        form = Await b.Get("/AdminSchools/RemoveStudent")
        page = Await b.Post("/AdminSchools/RemoveStudent", "SelectedStudent", OptionValue(form, "Test " & lastname), "SelectedStudent", "0")
        Assert.Contains($"Selected SUBJECT is REMOVED 'Test {lastname}'  from SYSTEM", Shown(page))
        Assert.DoesNotContain($">Test {lastname}</option>", page)
        Assert.Contains("No account matches", Await New Browser().LogIn("STUDENT", id, lastname))
    End Function

    <Fact>
    Public Async Function RemovePagesPostNoneWhileTheirListIsEmpty() As Task
        Dim b = Await Admin()
        For Each remove In {("AdminTeachers/RemoveTeacher", "SelectedTeacher"), ("AdminStudents/RemoveStudent", "SelectedStudent"),
                            ("AdminSchools/RemoveStudent", "SelectedStudent")}
            ' A select without options posts nothing, so the 0 that follows it is all the form sends.
            Assert.Matches($"</select></p>\s*<input type=""hidden"" name=""{remove.Item2}"" value=""0"" />", Await b.Get("/" & remove.Item1))
            Dim page = Await b.Post("/" & remove.Item1, remove.Item2, "0")
            ' An empty status paragraph shows that posting "0" removed nothing and produced no
            ' message.
            Assert.Contains("<p class=""status""></p>", page)
        Next
    End Function

    <Fact>
    Public Async Function AdminEditsStudent() As Task
        Dim b = Await Admin()
        For Each section In {"AdminStudents", "AdminSchools"}
            ' Each round edits a fresh account, and the result is always read from
            ' AdminStudents/ViewStudents, so an edit made through AdminSchools must show up there
            ' as well.
            Dim id = Await NewAccount("STUDENT", Unique("Old"))
            Dim lastname = Unique("New")
            Dim form = Await b.Get($"/{section}/EditStudent")
            ' The edit form's option value for the student must be the account id, which is what
            ' the post then sends.
            Assert.Contains($"<option value=""{id}"">", form)
            Dim page = Await b.Post($"/{section}/EditStudent", "SelectedStudent", id.ToString(), "Firstname", "Sam", "Lastname", lastname, "Joindate", "9/1/2022")
            Assert.Contains("Successfully UPDATED selected student information", page)
            Assert.Contains($"<td>{id}</td><td>Sam</td><td>{lastname}</td><td>9/1/2022</td>", Await b.Get("/AdminStudents/ViewStudents"))
        Next
    End Function

    <Fact>
    Public Async Function AdminListsStudents() As Task
        Dim lastname = Unique("Listed")
        Dim id = Await NewAccount("STUDENT", lastname)
        Dim b = Await Admin()
        For Each section In {"AdminStudents", "AdminSchools"}
            Dim page = Await b.Get($"/{section}/ViewStudents")
            Assert.Contains($"<td>{id}</td><td>Test</td><td>{lastname}</td>", page)
        Next
    End Function

    <Fact>
    Public Async Function AdminAddsSubjectUnderClass() As Task
        Dim b = Await Admin()
        Dim name = Await NewSubject(b, "Mathematics")
        Assert.Contains($"<td>{name}</td><td>Mathematics</td>", Await b.Get("/AdminSubjects/ViewSubjects"))
    End Function

    <Fact>
    Public Async Function AdminRemovesSubject() As Task
        Dim b = Await Admin()
        Dim name = Await NewSubject(b, "Science")
        Dim form = Await b.Get("/AdminSubjects/RemoveSubject")
        Dim page = Await b.Post("/AdminSubjects/RemoveSubject", "SelectedSubject", OptionValue(form, name & " (Science)"))
        Assert.Contains($"Selected SUBJECT is REMOVED '{name}'  from SYSTEM", Shown(page))
        Assert.DoesNotContain(name, Await b.Get("/AdminSubjects/ViewSubjects"))
    End Function

    <Fact>
    Public Async Function AdminMovesSubjectToAnotherClass() As Task
        Dim b = Await Admin()
        Dim name = Await NewSubject(b, "English")
        Dim form = Await b.Get("/AdminSubjects/EditSubject")
        Dim page = Await b.Post("/AdminSubjects/EditSubject", "SelectedSubject", OptionValue(form, name & " (English)"),
                                "SelectedClass", OptionValue(form, "History"))
        Assert.Contains($"Successfully UPDATED '{name}' class in SYSTEM", Shown(page))
        Assert.Contains($"<td>{name}</td><td>History</td>", Await b.Get("/AdminSubjects/ViewSubjects"))
    End Function

    <Fact>
    Public Async Function AdminListsSubjects() As Task
        Dim page = Await (Await Admin()).Get("/AdminSubjects/ViewSubjects")
        ' These rows come from data already in the database, not from this test; Algebra must also
        ' show its grade.
        Assert.Contains("<td>Algebra</td><td>Mathematics</td><td>Grade 9</td>", page)
        Assert.Contains("<td>Civics</td><td>History</td>", page)
    End Function

    <Fact>
    Public Async Function AdminPreviewsSchoolsFromSpreadsheet() As Task
        Dim b = Await Admin()
        Assert.Contains("name=""FileUpload1""", Await b.Get("/AdminSchools/ImportExcel"))
        Dim school = Unique("School")
        Dim page = Await b.Upload("/AdminSchools/ImportExcel", school & ".csv",
                                  "School name,School district,State,City" & vbLf & $"{school},Lakeside District,Texas,Austin" & vbLf)
        ' The upload must stay on the ImportExcel page and show the preview there, not redirect.
        Assert.Equal("/AdminSchools/ImportExcel", b.Url)
        Assert.Contains("<th>School name</th>", page)
        Assert.Contains($"<td>{school}</td><td>Lakeside District</td>", page)
        ' A .csv does not fill the list of schools to save; after it the list is empty.
        Assert.Contains("Nothing to upload.", Await b.Post("/AdminSchools/UploadSchools"))
    End Function

    <Fact>
    Public Async Function AdminUploadsSchoolsFromWorkbook() As Task
        Dim b = Await Admin()
        Dim school = Unique("School"), lost = Unique("Lost")
        ' The second row names a state that the import does not find, so only the first school may
        ' be saved.
        Dim page = Await b.Upload("/AdminSchools/ImportExcel", school & ".xls", Workbook(False,
            {"School name", "School district", "State", "City"},
            {school, "Austin Independent School District", "Texas", "Austin"},
            {lost, "Austin Independent School District", "Atlantis", "Austin"}))
        Assert.Contains($"<td>{school}</td><td>Austin Independent School District</td><td>Texas</td><td>Austin</td>", page)
        page = Shown(Await b.Post("/AdminSchools/UploadSchools"))
        ' One post of UploadSchools must report the first school saved and the second not found.
        Assert.Contains($"School '{school}' saved", page)
        Assert.Contains($"School '{lost}' not saved, not found:", page)
        Dim form = Await b.Get("/Home/CreateTeacherAccount")
        ' OptionValue is called only to look up the saved school among the options of the teacher
        ' sign-up form; its result is unused.
        OptionValue(form, school)
        ' The school that was not saved must not be offered at sign-up.
        Assert.DoesNotContain(lost, form)
    End Function

    <Fact>
    Public Async Function XlsxListIsSavedOnce() As Task
        Dim b = Await Admin()
        Dim name = Unique("Xlsx")
        ' Each tuple holds the section, its save action, the header row, one data row and the
        ' message that a successful save shows.
        For Each upload In {("AdminSchools", "UploadSchools", {"School name", "School district", "State", "City"}, {name, "Austin Independent School District", "Texas", "Austin"}, $"School '{name}' saved"),
                            ("AdminTeachers", "BulkCreateTeachers", {"Firstname", "Lastname", "JoinDate", "School"}, {"Ann", name, "1/2/2020", "Lakeside High School"}, $"Teacher account created for Ann {name}.")}
            Await b.Upload($"/{upload.Item1}/ImportExcel", name & ".xlsx", Workbook(True, upload.Item3, upload.Item4))
            Assert.Contains(upload.Item5, Shown(Await b.Post($"/{upload.Item1}/{upload.Item2}")))
            ' The saved list is cleared, so a second post saves nothing again.
            Assert.DoesNotContain(upload.Item5, Shown(Await b.Post($"/{upload.Item1}/{upload.Item2}")))
        Next
    End Function

    <Fact>
    Public Async Function DuplicateOrEmptySubjectIsRefused() As Task
        Dim b = Await Admin()
        Dim name = Await NewSubject(b, "Mathematics")
        Dim form = Await b.Get("/AdminSubjects/AddSubject")
        Dim page = Await b.Post("/AdminSubjects/AddSubject", "Subjectname", name, "SelectedClass", OptionValue(form, "Mathematics"))
        Assert.Contains($"'{name}' <u>is already being</u> taught in 'Mathematics' class", Shown(page))
        ' As in SQL Server, names compare without regard to case or trailing blanks.
        page = Await b.Post("/AdminSubjects/AddSubject", "Subjectname", name.ToUpper() & " ", "SelectedClass", OptionValue(form, "Mathematics"))
        Assert.Contains($"'{name.ToUpper()} ' <u>is already being</u> taught in 'Mathematics' class", Shown(page))
        ' The same name under another class is a new subject.
        page = Await b.Post("/AdminSubjects/AddSubject", "Subjectname", name, "SelectedClass", OptionValue(form, "Science"))
        Assert.Contains($"Successfully CREATED '{name}' subject in SYSTEM UNDER Science", Shown(page))

        ' An empty name must fail field validation and create nothing.
        page = Await b.Post("/AdminSubjects/AddSubject", "Subjectname", "", "SelectedClass", OptionValue(form, "Science"))
        Assert.Contains("The Subjectname field is required.", page)
        Assert.DoesNotContain("Successfully CREATED", page)
    End Function

    <Fact>
    Public Async Function WrongFileTypeIsRefused() As Task
        Dim b = Await Admin()
        For Each section In {"AdminTeachers", "AdminSchools"}
            ' A .txt file with column-like content must be refused before any preview table is
            ' built.
            Dim page = Await b.Upload($"/{section}/ImportExcel", "list.txt", "Firstname,Lastname" & vbLf & "A,B" & vbLf)
            Assert.Contains("Please Upload Files in .xls, .xlsx or .csv format", page)
            Assert.DoesNotContain("<table>", page)
        Next
    End Function

    <Fact>
    Public Async Function TeachersAndStudentsCannotOpenAdminPages() As Task
        Dim teacher = Await NewTeacher()
        ' Item1 of the tuple from NewStudent is the student's browser.
        Dim student = (Await NewStudent()).Item1
        For Each visitor In {teacher, student}
            For Each section In {"AdminTeachers", "AdminStudents", "AdminSubjects", "AdminSchools", "CommunityBank"}
                Dim page = Await visitor.Get($"/{section}/Index")
                ' Each admin index page sends these users to /Login with ADMIN already chosen in
                ' the role list.
                Assert.Equal("/Login", visitor.Url)
                Assert.Contains("<option selected=""selected"" value=""ADMIN"">", page)
            Next
            ' Deeper admin pages, and the post below, send them to the site root instead of the
            ' login page.
            For Each path In {"/AdminTeachers/RemoveTeacher", "/AdminStudents/ViewStudents", "/AdminSubjects/ViewSubjects", "/AdminSchools/ImportExcel"}
                Dim page = Await visitor.Get(path)
                Assert.Equal("/", visitor.Url)
            Next
            Await visitor.Post("/AdminTeachers/BulkCreateTeachers")
            Assert.Equal("/", visitor.Url)
        Next
    End Function
End Class
