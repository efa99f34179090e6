''' <summary>The start page, logging in and out, and the administrator's pages that add one account.</summary>
Public Class LoginTests
    <Fact>
    Public Async Function StartPageOffersTheThreeLogins() As Task
        Dim page = Await New Browser().Get("/")
        Assert.Contains("Log in as a teacher", page)
        Assert.Contains("Log in as a student", page)
        Assert.Contains("Log in as an administrator", page)
    End Function

    <Fact>
    Public Async Function EachRoleLogsInToItsStartPage() As Task
        Dim administrator As New Browser()
        ' The administrator logs in with ID 1 and last name "administrator" and lands on
        ' /CommunityBank.
        Await administrator.LogIn("ADMIN", 1, "administrator")
        Assert.Equal("/CommunityBank", administrator.Url)

        Dim teacher = Await NewTeacher()
        ' A new teacher lands on Firsttime, the page shown before a profile is set.
        Assert.Equal("/Teachers/Firsttime", teacher.Url)

        Dim student = (Await NewStudent()).Item1
        Assert.Equal("/Students", student.Url)
        ' After logging out the same browser is turned away from the student pages.
        Await student.Get("/Login/Logout")
        Await student.Get("/Students/Index")
        Assert.Equal("/", student.Url)
    End Function

    <Fact>
    Public Async Function WrongIdLastnameOrAccountTypeIsRefused() As Task
        Dim lastname = Unique("Lee")
        Dim id = Await NewAccount("TEACHER", lastname)
        Dim b As New Browser()
        ' Each login changes one part of a valid teacher login: the last name, the id (1000
        ' higher), the account type, and finally an empty id and name.
        Assert.Contains("No account matches", Await b.LogIn("TEACHER", id, "Someoneelse"))
        Assert.Contains("No account matches", Await b.LogIn("TEACHER", id + 1000, lastname))
        Assert.Contains("No account matches", Await b.LogIn("STUDENT", id, lastname))
        Assert.Contains("No account matches", Await b.LogIn("TEACHER", 0, ""))
        ' Failed logins leave no session, so the welcome page redirects to "/".
        Await b.Get("/Welcome/Index")
        Assert.Equal("/", b.Url)
    End Function

    <Fact>
    Public Async Function GuardsSendVisitorsToTheirLogin() As Task
        Dim b As New Browser()
        ' Guarded admin pages send a visitor to /Login with ADMIN preselected.
        Dim page = Await b.Get("/AdminTeachers/Index")
        Assert.Equal("/Login", b.Url)
        Assert.Contains("<option selected=""selected"" value=""ADMIN"">", page)

        ' A student sent to the login from the test pages comes back to them after logging in.
        page = Await b.Get("/TestTaking/Preliminaries")
        Assert.Equal("/Login", b.Url)
        Assert.Contains("<option selected=""selected"" value=""STUDENT"">", page)
        Dim lastname = Unique("Student")
        Await b.LogIn("STUDENT", Await NewAccount("STUDENT", lastname), lastname)
        Assert.Equal("/TestTaking/Preliminaries", b.Url)
    End Function

    <Fact>
    Public Async Function AdminAddsTeacherAndStudentWhoCanLogIn() As Task
        Dim administrator = Await Admin()
        Dim form = Await administrator.Get("/AdminTeachers/AddTeacher")
        ' Asking for AddTeacher leads to /Home/CreateTeacherAccount.
        Assert.Equal("/Home/CreateTeacherAccount", administrator.Url)
        Dim lastname = Unique("Ng")
        Dim page = Await administrator.Post("/Home/CreateTeacherAccount", "Firstname", "Ann", "Lastname", lastname,
                                    "SelectedSchool", OptionValue(form, "Central High School"))
        ' The new account's login id is read from the "Login ID: n" text of the result page.
        Dim id = Regex.Match(page, "Login ID: (\d+)").Groups.Item(1).Value
        Dim teacher As New Browser()
        Await teacher.LogIn("TEACHER", Integer.Parse(id), lastname)
        Assert.Equal("/Teachers/Firsttime", teacher.Url)
        ' The welcome page shows the teacher's first and last name.
        Assert.Contains("Ann " & lastname, Await teacher.Get("/Welcome/Index"))

        Await administrator.Get("/AdminStudents/AddStudent")
        Assert.Equal("/Teachers/CreateStudentAccount", administrator.Url)
        ' Here the school is posted as its name text, not as an option value read from a form.
        page = Await administrator.Post("/Teachers/CreateStudentAccount", "Firstname", "Bo", "Lastname", lastname, "SelectedSchool", "Central High School")
        id = Regex.Match(page, "Login ID: (\d+)").Groups.Item(1).Value
        Dim student As New Browser()
        Await student.LogIn("STUDENT", Integer.Parse(id), lastname)
        Assert.Equal("/Students", student.Url)
    End Function

    <Fact>
    Public Async Function AccountPagesRefuseMissingNamesAndNonAdmins() As Task
        Dim administrator = Await Admin()
        ' An empty first name and an unknown school each give no "Login ID", so no account is
        ' made.
        Dim page = Await administrator.Post("/Home/CreateTeacherAccount", "Firstname", "", "Lastname", "X", "SelectedSchool", "Central High School")
        Assert.DoesNotContain("Login ID", page)
        page = Await administrator.Post("/Teachers/CreateStudentAccount", "Firstname", "A", "Lastname", "B", "SelectedSchool", "No Such School")
        Assert.DoesNotContain("Login ID", page)

        Dim teacher = Await NewTeacher()
        ' A teacher asking for an admin page is sent to /Login.
        Await teacher.Get("/Home/CreateTeacherAccount")
        Assert.Equal("/Login", teacher.Url)
    End Function

    <Fact>
    Public Async Function ErrorAndDemoPagesAnswer() As Task
        Dim b As New Browser()
        ' These pages need no login.
        Assert.Contains("an error occurred", Await b.Get("/Error"))
        Assert.Contains("does not exist", Await b.Get("/Error/NotFound"))
        Assert.Contains("datepicker", Await b.Get("/jQueryUI"))
        Assert.Contains("Button pressed: Delete", Await b.Post("/MultipleSubmits", "button", "Delete"))
    End Function
End Class
