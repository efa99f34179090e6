Imports System.Net

''' <summary>
''' A browser on the running site (SITE_URL, default http://127.0.0.1:8080): keeps its cookies,
''' follows redirects, posts forms. Each test makes its own users and data through the pages.
''' </summary>
Public Class Browser
    Private ReadOnly client As HttpClient
    ''' <summary>The address of the last page, after redirects.</summary>
    Public Property Url As String

    Public Shared ReadOnly Property Root As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080").TrimEnd("/"c)

    Public Sub New()
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = True}) With {
            .BaseAddress = New Uri(Root), .Timeout = TimeSpan.FromMinutes(3)}
    End Sub

    Public Async Function [Get](path As String) As Task(Of String)
        Return Await Read(Await client.GetAsync(path))
    End Function

    ''' <summary>Posts the fields as a form (name, value, name, value, ...).</summary>
    Public Async Function Post(path As String, ParamArray fields As String()) As Task(Of String)
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        For i = 0 To fields.Length - 2 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Await Read(Await client.PostAsync(path, New FormUrlEncodedContent(pairs)))
    End Function

    ''' <summary>Posts one file as FileUpload1, as the upload pages do.</summary>
    Public Async Function Upload(path As String, fileName As String, content As String) As Task(Of String)
        Return Await Upload(path, fileName, New StringContent(content))
    End Function

    Public Async Function Upload(path As String, fileName As String, content As Byte()) As Task(Of String)
        Return Await Upload(path, fileName, New ByteArrayContent(content))
    End Function

    Private Async Function Upload(path As String, fileName As String, content As HttpContent) As Task(Of String)
        Dim form As New MultipartFormDataContent()
        form.Add(content, "FileUpload1", fileName)
        Return Await Read(Await client.PostAsync(path, form))
    End Function

    Private Async Function Read(response As HttpResponseMessage) As Task(Of String)
        Url = response.RequestMessage.RequestUri.AbsolutePath
        Dim body = Await response.Content.ReadAsStringAsync()
        Assert.True(response.IsSuccessStatusCode, $"{Url}: {CInt(response.StatusCode)}{vbLf}{body}")
        Return body
    End Function

    Public Async Function LogIn(accountType As String, id As Integer, lastname As String) As Task(Of String)
        Return Await Post("/Login/Index", "Status", accountType, "IDNo", id.ToString(), "Lastname", lastname)
    End Function
End Class

''' <summary>Users and data made through the pages, for the tests to start from.</summary>
Public Module Site
    ''' <summary>A name no other test uses.</summary>
    Public Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' A workbook (.xlsx when xlsx, else .xls) whose sheet Sheet1 holds these rows of text cells;
    ''' Nothing leaves a cell empty.
    ''' </summary>
    Public Function Workbook(xlsx As Boolean, ParamArray rows As String()()) As Byte()
        Dim book As NPOI.SS.UserModel.IWorkbook = If(xlsx, New NPOI.XSSF.UserModel.XSSFWorkbook(), CType(New NPOI.HSSF.UserModel.HSSFWorkbook(), NPOI.SS.UserModel.IWorkbook))
        Dim sheet = book.CreateSheet("Sheet1")
        For r = 0 To rows.Length - 1
            Dim row = sheet.CreateRow(r)
            For c = 0 To rows(r).Length - 1
                If rows(r)(c) IsNot Nothing Then row.CreateCell(c).SetCellValue(rows(r)(c))
            Next
        Next
        Using stream As New IO.MemoryStream()
            book.Write(stream)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>The value of the option showing this text, in any select of the page.</summary>
    Public Function OptionValue(html As String, text As String) As String
        Dim m = Regex.Match(html, "<option[^>]*value=""([^""]*)""[^>]*>" & Regex.Escape(WebUtility.HtmlEncode(text)) & "</option>")
        Assert.True(m.Success, $"no option '{text}'")
        Return m.Groups(1).Value
    End Function

    ''' <summary>The seeded administrator (ID 1, last name Administrator), logged in.</summary>
    Public Async Function Admin() As Task(Of Browser)
        Dim b As New Browser()
        Await b.LogIn("ADMIN", 1, "Administrator")
        Return b
    End Function

    ''' <summary>Creates an account on the administrator's page; returns its login ID.</summary>
    Public Async Function NewAccount(kind As String, lastname As String) As Task(Of Integer)
        Dim b = Await Admin()
        Dim page = Await b.Post(If(kind = "TEACHER", "/Home/CreateTeacherAccount", "/Teachers/CreateStudentAccount"),
                                "Firstname", "Test", "Lastname", lastname, "SelectedSchool", "Lakeside High School")
        Dim m = Regex.Match(page, "Login ID: (\d+)")
        Assert.True(m.Success, page)
        Return Integer.Parse(m.Groups(1).Value)
    End Function

    ''' <summary>A new teacher, logged in.</summary>
    Public Async Function NewTeacher() As Task(Of Browser)
        Dim lastname = Unique("Teacher")
        Dim b As New Browser()
        Await b.LogIn("TEACHER", Await NewAccount("TEACHER", lastname), lastname)
        Return b
    End Function

    ''' <summary>A new student, logged in; its ID is in studentID.</summary>
    Public Async Function NewStudent() As Task(Of (Browser, Integer))
        Dim lastname = Unique("Student")
        Dim id = Await NewAccount("STUDENT", lastname)
        Dim b As New Browser()
        Await b.LogIn("STUDENT", id, lastname)
        Return (b, id)
    End Function

    ''' <summary>
    ''' A new teacher, logged in, whose profile is set: a course (the name returned) teaching
    ''' Algebra as the current course and subject, Lakeside High School, Grade 9. The section
    ''' pages open only for such a teacher.
    ''' </summary>
    Public Async Function TeacherWithProfile() As Task(Of (Browser, String))
        Dim b = Await NewTeacher()
        Dim course = Unique("Course")
        Dim form = Await b.Get("/Courses/AddCourses")
        Await b.Post("/Courses/AddCourses", "Classname", course, "CourseDescription", "A course",
                     "Subjects.SelectedSubject", OptionValue(form, "Mathematics - Algebra"), "Period.SelectedPeriod", "1",
                     "Startdate", Date.Today.ToString("yyyy-MM-dd"), "Enddate", Date.Today.AddMonths(4).ToString("yyyy-MM-dd"),
                     "Starttime", "09:00", "Endtime", "10:00", "NoCreditHours", "3", "DefaultCourse", "true", "DefaultSubject", "true")
        Dim profile = Await b.Get("/Teachers/EditProfile")
        Await b.Post("/Teachers/EditProfile", "SelectedCourse", OptionValue(profile, course),
                     "SelectedSubject", OptionValue(form, "Mathematics - Algebra"),
                     "SchoolID", OptionValue(profile, "Lakeside High School"), "GradeLevelID", OptionValue(profile, "Grade 9"))
        Return (b, course)
    End Function

    ''' <summary>
    ''' Writes a question on QuestionBank/CreateQuestion as the teacher b (profile set) would, with
    ''' the standard "Number and Quantity"; returns its QuestionID, read from the bank list. Answers
    ''' by type: 1 Yes/No, "Yes" correct; 2 short answer "Answer"; 3 single choice "Choice 1".."Choice 4",
    ''' choice 2 correct; 4 multiple choices "Choice 1".."Choice 4", choices 1 and 3 correct.
    ''' </summary>
    Public Async Function NewQuestion(b As Browser, questionType As Integer, stem As String) As Task(Of Integer)
        Dim form = Await b.Get("/QuestionBank/CreateQuestion")
        Dim fields As New List(Of String) From {"SelectedStandard", OptionValue(form, "Number and Quantity"),
            "SelectedQType", questionType.ToString(), "QuestionStem", stem, "YesNo", "1", "ShortAnswer", "Answer", "SelectedChoice", "2",
            "Choice1Checked", (questionType = 4).ToString(), "Choice3Checked", (questionType = 4).ToString()}
        For i = 1 To 4
            fields.AddRange({$"Choice{i}Text", $"Choice {i}", $"Choice{i}Text_MCH", $"Choice {i}"})
        Next
        Dim page = Await b.Post("/QuestionBank/CreateQuestion", fields.ToArray())
        Assert.Equal("/QuestionBank", b.Url)
        ' The list shows 5 questions a page, oldest first: the new one is on the last page.
        Dim pages = Regex.Matches(page, "name=""button"" value=""(\d+)""")
        page = Await b.Post("/QuestionBank/Index", "button", pages(pages.Count - 1).Groups(1).Value)
        Dim m = Regex.Match(page, "QUES(\d+)</td>\s*<td>" & Regex.Escape(WebUtility.HtmlEncode(stem)) & "</td>")
        Assert.True(m.Success, page)
        Return Integer.Parse(m.Groups(1).Value)
    End Function

    ''' <summary>
    ''' An assessment made on AssessmentBank/CreateAssessment (description "About " + name) by a teacher
    ''' whose profile is set, holding these questions (each added on QuestionBank/AddtoAssessment);
    ''' returns its AssessmentID.
    ''' </summary>
    Public Async Function NewAssessment(b As Browser, name As String, ParamArray questionIDs As Integer()) As Task(Of Integer)
        Dim page = Await b.Post("/AssessmentBank/CreateAssessment", "Assessmentname", name, "Description", "About " & name)
        Dim m = Regex.Match(page, "<td>" & Regex.Escape(WebUtility.HtmlEncode(name)) & "</td>.*?iAssessmentID=(\d+)", RegexOptions.Singleline)
        Assert.True(m.Success, page)
        Dim id = Integer.Parse(m.Groups(1).Value)
        For Each q In questionIDs
            Await b.Get("/QuestionBank/AddtoAssessment/" & q)
            Assert.Contains("Question has been added to assessment", Await b.Post("/QuestionBank/AddtoAssessment", "SelectedAssessment", id.ToString()))
        Next
        Return id
    End Function
End Module
