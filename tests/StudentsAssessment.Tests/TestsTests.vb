''' <summary>
''' Tests: a teacher creates a test, generates its code, assigns, edits, removes
''' and reviews tests; a student takes a test, pages through its questions and leaves.
''' </summary>
Public Class TestsTests
    ''' <summary>
    ''' The date in yyyy-MM-dd form is computed once for the whole class and used as the default
    ''' test date.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Today.ToString("yyyy-MM-dd")

    ''' <summary>A teacher (profile set) with an assessment holding one question of each type, 1 to 4 in order.</summary>
    Private Class Setup
        ''' <summary>
        ''' Stems(t-1) is the stem of the type-t question. The question ids are passed in the same
        ''' order, so question n of the test has type n.
        ''' </summary>
        Public Teacher As Browser, Assessment As String, AssessmentID As Integer, Stems As New List(Of String)
        ' Once AssignTo has run:
        Public Test As String, TestID As String, Code As String, Student As Browser, StudentID As Integer

        ''' <summary>
        ''' Names are made unique so each test's data never meets the site's duplicate-name checks.
        ''' </summary>
        Public Shared Async Function Make() As Task(Of Setup)
            Dim s As New Setup With {.Teacher = (Await TeacherWithProfile()).Item1, .Assessment = Unique("Assessment")}
            Dim ids As New List(Of Integer)
            For t = 1 To 4
                s.Stems.Add(Unique($"Question{t} "))
                ' Each question is created with its type number and the stem just added.
                ids.Add(Await NewQuestion(s.Teacher, t, s.Stems.Last()))
            Next
            s.AssessmentID = Await NewAssessment(s.Teacher, s.Assessment, ids.ToArray())
            Return s
        End Function

        ''' <summary>A test of the assessment, with a code, assigned to a new student.</summary>
        Public Shared Async Function Assigned() As Task(Of Setup)
            ' The steps run in this order: create the test, read its id from the GenerateTestNo
            ' dropdown, generate a code, then assign. Assigning a test with no code is refused
            ' (see AssignTestRefusesTestsNotReadyOrAlreadyAssigned).
            Dim s = Await Make()
            s.Test = Unique("Test")
            Await CreateTest(s.Teacher, s.Test, s.AssessmentID)
            s.TestID = Await FindTestID(s.Teacher, s.Test)
            s.Code = Await GenerateCode(s.Teacher, s.TestID)
            Dim student = Await NewStudent()
            s.Student = student.Item1
            s.StudentID = student.Item2
            Assert.Contains("successfully assigned", Await Assign(s.Teacher, s.TestID, s.StudentID))
            Return s
        End Function

        ''' <summary>Opens the test on TestTaking/Preliminaries with its code and assessment; returns question 1.</summary>
        Public Function StartTest() As Task(Of String)
            ' Posts the test, the code and the assessment together. Posting only the first two
            ' returns the assessment choice instead, as StudentTakesATest shows.
            Return Student.Post("/TestTaking/Preliminaries", "SelectedTest", TestID, "TestNoEntered.TestNo", Code, "SelectedAssessment", AssessmentID.ToString())
        End Function
    End Class

    Private Shared Function CreateTest(b As Browser, name As String, assessmentID As Integer, Optional day As String = Nothing) As Task(Of String)
        ' With no `day` given, If falls back to Today.
        Return b.Post("/Tests/CreateTest", "Testname", name, "Description", "A test", "Testdate", If(day, Today),
                      "Starttime", "09:00", "Endtime", "10:00", "SelectedAssessment", assessmentID.ToString())
    End Function

    Private Shared Async Function FindTestID(b As Browser, name As String) As Task(Of String)
        ' The test id is the option value of the test's name in the GenerateTestNo dropdown.
        Return OptionValue(Await b.Get("/Tests/GenerateTestNo"), name)
    End Function

    Private Shared Async Function GenerateCode(b As Browser, id As String) As Task(Of String)
        ' The code is the digits inside the element with id "testcode". The assertion makes a
        ' missing code fail here rather than later.
        Dim m = Regex.Match(Await b.Post("/Tests/GenerateTestNo", "SelectedTest", id), "id=""testcode"">(\d+)<")
        Assert.True(m.Success)
        Return m.Groups(1).Value
    End Function

    Private Shared Function Assign(b As Browser, id As String, studentID As Integer) As Task(Of String)
        Return b.Post("/Tests/AssignTest", "SelectedTest", id, "SelectedStudent", studentID.ToString())
    End Function

    ''' <summary>The page's status and error messages.</summary>
    Private Shared Function Message(page As String) As String
        ' Takes the trimmed text of every status or error element and joins them with "|". With
        ' one message the result is just that text, so Assert.Equal also fails if an extra message
        ' appears.
        Return String.Join("|", Regex.Matches(page, "class=""(?:status|error)"">\s*([^<]+?)\s*<").Select(Function(m) m.Groups(1).Value))
    End Function

    <Fact>
    Public Async Function CreatesATest() As Task
        Dim s = Await Setup.Make()
        Dim form = Await s.Teacher.Get("/Tests/CreateTest")
        For Each field In {"Testname", "Description", "Testdate", "Starttime", "Endtime", "SelectedAssessment"}
            Assert.Contains($"name=""{field}""", form)
        Next
        Dim name = Unique("Test")
        ' The assessment id is read from the form's dropdown, which also proves the form lists the
        ' assessment.
        Assert.Equal("Test created successfully", Message(Await CreateTest(s.Teacher, name, Integer.Parse(OptionValue(form, s.Assessment)))))
        Assert.Matches($"<td>{name}</td>\s*<td>{s.Assessment}</td>", Await s.Teacher.Get("/Tests/ViewTests"))
    End Function

    <Fact>
    Public Async Function CreateTestRefusesAPastDateAndARepeatedName() As Task
        Dim s = Await Setup.Make()
        Dim name = Unique("Test")
        ' Yesterday's date is refused and no test is created.
        Assert.Equal("Test date cannot be earlier than today", Message(Await CreateTest(s.Teacher, name, s.AssessmentID, Date.Today.AddDays(-1).ToString("yyyy-MM-dd"))))
        Assert.DoesNotContain(name, Await s.Teacher.Get("/Tests/ViewTests"))
        ' Created a week ahead, so that the repeat below on today's date is refused only because
        ' of its name.
        Await CreateTest(s.Teacher, name, s.AssessmentID, Date.Today.AddDays(7).ToString("yyyy-MM-dd"))
        Assert.Equal("This test already exists", Message(Await CreateTest(s.Teacher, name, s.AssessmentID)))
        ' An upper-cased name with a trailing space is still a repeat, so the comparison ignores
        ' case and trailing space.
        Assert.Equal("This test already exists", Message(Await CreateTest(s.Teacher, name.ToUpper() & " ", s.AssessmentID)))
    End Function

    <Fact>
    Public Async Function StudentSeesTheMessagesOfAssignedTests() As Task
        Dim s = Await Setup.Assigned()
        Dim second = Unique("Test")
        Await CreateTest(s.Teacher, second, s.AssessmentID)
        Dim secondID = Await FindTestID(s.Teacher, second)
        Dim secondCode = Await GenerateCode(s.Teacher, secondID)
        Await Assign(s.Teacher, secondID, s.StudentID)
        ' Decoding the HTML turns entity quotes back into plain quotes so the code pattern can
        ' match.
        Dim page = Net.WebUtility.HtmlDecode(Await s.Student.Get("/Students/Index"))
        Dim messages = Regex.Matches(page, "<li>(\w+) has been assigned to you by your teacher\.  Please use code '(\d+)' when taking it").
            Select(Function(m) (m.Groups(1).Value, m.Groups(2).Value)).ToList()
        ' The later assignment is listed first, and each message carries its own test's code.
        Assert.Equal({(second, secondCode), (s.Test, s.Code)}, messages)
        ' Starting the test with the code read from the message proves that the shown code works.
        s.Code = messages(1).Item2
        Assert.Contains("Question 1 of 4", Await s.StartTest())
        Dim other = (Await NewStudent()).Item1
        ' A different student sees no assignment messages.
        Assert.DoesNotContain("has been assigned to you", Await other.Get("/Students/Index"))
    End Function

    <Fact>
    Public Async Function GeneratesATestCodeOnlyOneActiveAtATime() As Task
        Dim s = Await Setup.Make()
        Dim name = Unique("Test")
        Await CreateTest(s.Teacher, name, s.AssessmentID)
        Dim id = Await FindTestID(s.Teacher, name)
        ' The code is all digits. A second request while it is active is refused, and no code
        ' element is shown.
        Assert.Matches("^\d+$", Await GenerateCode(s.Teacher, id))
        Dim page = Await s.Teacher.Post("/Tests/GenerateTestNo", "SelectedTest", id)
        Assert.StartsWith("This test already has an active test number", Message(page))
        Assert.DoesNotContain("testcode", page)
    End Function

    <Fact>
    Public Async Function AssignsATestToAStudent() As Task
        Dim s = Await Setup.Make()
        Dim name = Unique("Test")
        Await CreateTest(s.Teacher, name, s.AssessmentID)
        Dim id = Await FindTestID(s.Teacher, name)
        Await GenerateCode(s.Teacher, id)
        Dim student = Await NewStudent()
        ' A new student appears at once as a choice on the assign page.
        Assert.Contains($"<option value=""{student.Item2}"">", Await s.Teacher.Get("/Tests/AssignTest"))
        Assert.StartsWith("This test is successfully assigned to this student.", Message(Await Assign(s.Teacher, id, student.Item2)))
        ' After assigning, the test shows in the student's Preliminaries list and in the teacher's
        ' incomplete tests.
        Assert.Contains($">{name}</option>", Await student.Item1.Get("/TestTaking/Preliminaries"))
        Assert.Contains($"<td>{name}</td>", Await s.Teacher.Get("/Tests/ViewIncompleteTests"))
    End Function

    <Fact>
    Public Async Function AssignTestRefusesTestsNotReadyOrAlreadyAssigned() As Task
        Dim s = Await Setup.Assigned()
        ' Assigning the same incomplete test to the same student again is refused.
        Assert.Equal("There is already an incomplete test by this name assigned to this student", Message(Await Assign(s.Teacher, s.TestID, s.StudentID)))

        Dim noCode = Unique("Test")
        Await CreateTest(s.Teacher, noCode, s.AssessmentID)
        ' A test without a generated code cannot be assigned.
        Assert.Equal("This test either has no test number generated for it or has expired and/or has been deactivated.",
                     Message(Await Assign(s.Teacher, Await FindTestID(s.Teacher, noCode), s.StudentID)))

        ' An assessment without questions, and (for a teacher with no assessment) a test without any.
        Dim emptyTest = Unique("Test")
        ' NewAssessment with no question ids gives an assessment with no questions. Its test still
        ' gets a code, so the refusal below is about the questions.
        Await CreateTest(s.Teacher, emptyTest, Await NewAssessment(s.Teacher, Unique("Empty")))
        Dim id = Await FindTestID(s.Teacher, emptyTest)
        Await GenerateCode(s.Teacher, id)
        ' A second teacher with no assessment has no choices on the CreateTest form. Their test is
        ' posted without SelectedAssessment or Description.
        Dim other = (Await TeacherWithProfile()).Item1
        Dim bare = Unique("Test")
        Assert.DoesNotContain("<option", Await other.Get("/Tests/CreateTest"))
        Await other.Post("/Tests/CreateTest", "Testname", bare, "Testdate", Today, "Starttime", "09:00", "Endtime", "10:00")
        ' Both refusals mention assessments, and neither test reaches the student's list.
        For Each page In {Await Assign(s.Teacher, id, s.StudentID), Await Assign(other, Await FindTestID(other, bare), s.StudentID)}
            Assert.Contains("assessments", Message(page))
            Assert.DoesNotContain("successfully", page)
        Next
        Dim tests = Await s.Student.Get("/TestTaking/Preliminaries")
        Assert.DoesNotContain(emptyTest, tests)
        Assert.DoesNotContain(bare, tests)
    End Function

    <Fact>
    Public Async Function RemovesAnUnassignedTestButNotAnAssignedOne() As Task
        Dim s = Await Setup.Assigned()
        ' The assigned test cannot be removed, and it stays in the result page's dropdown.
        Dim page = Await s.Teacher.Post("/Tests/RemoveTest", "SelectedTest", s.TestID)
        Assert.Equal("This test is already assigned to atleast one student.  It cannot be removed.", Message(page))
        Assert.Contains($">{s.Test}</option>", page)

        Dim name = Unique("Test")
        Await CreateTest(s.Teacher, name, s.AssessmentID)
        ' An unassigned test is removed and disappears from the result page.
        page = Await s.Teacher.Post("/Tests/RemoveTest", "SelectedTest", OptionValue(Await s.Teacher.Get("/Tests/RemoveTest"), name))
        Assert.Equal("Removed this test from your list", Message(page))
        Assert.DoesNotContain(name, page)
    End Function

    <Fact>
    Public Async Function EditsATest() As Task
        Dim s = Await Setup.Make()
        Dim name = Unique("Test"), edited = Unique("Test")
        Await CreateTest(s.Teacher, name, s.AssessmentID)
        Dim id = OptionValue(Await s.Teacher.Get("/Tests/EditTest"), name)
        ' Name, description and times all change. GetTestData then returns the new name and
        ' description.
        Dim page = Await s.Teacher.Post("/Tests/EditTest", "SelectedTest", id, "Testname", edited, "Description", "Edited", "Testdate", Today, "Starttime", "11:00", "Endtime", "12:00")
        Assert.Equal("Test updated successfully", Message(page))
        Assert.Contains($">{edited}</option>", page)
        Assert.Contains($"""Testname"":""{edited}"",""Description"":""Edited""", Await s.Teacher.Get($"/Tests/GetTestData?iTestID={id}"))
    End Function

    <Fact>
    Public Async Function ReviewsTests() As Task
        Dim s = Await Setup.Assigned()
        Dim unassigned = Unique("Test")
        Await CreateTest(s.Teacher, unassigned, s.AssessmentID)
        Assert.Contains("Tests</h2>", Await s.Teacher.Get("/Tests/Index"))
        ' A row is the test name cell, then the assessment name cell, with any whitespace between.
        Dim row = Function(name As String) $"<td>{name}</td>\s*<td>{s.Assessment}</td>"
        Dim page = Await s.Teacher.Get("/Tests/ViewTests")
        Assert.Matches(row(s.Test), page)
        Assert.Matches(row(unassigned), page)
        page = Await s.Teacher.Get("/Tests/ViewUnassignedTests")
        Assert.Matches(row(unassigned), page)
        Assert.DoesNotContain(s.Test, page)
        page = Await s.Teacher.Get("/Tests/ViewIncompleteTests")
        Assert.Matches(row(s.Test), page)
        Assert.DoesNotContain(unassigned, page)
        ' An assigned but untaken test is not yet in the completed unscored list.
        Assert.DoesNotContain(s.Test, Await s.Teacher.Get("/Tests/ViewCompletedUnScoredTests"))
        ' The student's id and name appear under the test's ViewStudentsTaking page.
        Assert.Matches($"<td>{s.StudentID}</td><td>Test Student", Await s.Teacher.Get($"/Tests/ViewStudentsTaking/{s.TestID}"))
        Assert.Contains($"""Testname"":""{s.Test}"",""Description"":""A test""", Await s.Teacher.Get($"/Tests/GetTestData?iTestID={s.TestID}"))
    End Function

    <Fact>
    Public Async Function StudentTakesATest() As Task
        Dim s = Await Setup.Assigned()
        ' TestTaking/Index forwards to Preliminaries.
        Dim page = Await s.Student.Get("/TestTaking/Index")
        Assert.Equal("/TestTaking/Preliminaries", s.Student.Url)
        Assert.Contains("name=""TestNoEntered.TestNo""", page)
        ' Test and code alone bring back the assessment choice.
        page = Await s.Student.Post("/TestTaking/Preliminaries", "SelectedTest", s.TestID, "TestNoEntered.TestNo", s.Code)
        Assert.Contains($"<option value=""{s.AssessmentID}"">{s.Assessment}</option>", page)
        ' StartTest opens the session on question 1, which already offers a button to complete.
        page = Await s.StartTest()
        Assert.Equal("/TestSession", s.Student.Url)
        Assert.Contains("Question 1 of 4", page)
        Assert.Contains(s.Stems(0), page)
        Assert.Contains("<button type=""submit"" name=""button"" value=""completed"">", page)

        ' One answer of each type, moving on to the next question each time.
        Dim answers As String()() = {New String() {"ProvidedAnswer.YesNo", "1"}, New String() {"ProvidedAnswer.ShortAnswer", "My answer"},
            New String() {"ProvidedAnswer.MultipleChoiceSelectedAnswer", "2"}, New String() {"ProvidedAnswer.Choice1Correct", "true", "ProvidedAnswer.Choice4Correct", "true"}}
        For i = 0 To 3
            ' Each post saves the current answer and moves by the button value. For i = 0 to 2 the
            ' button is i + 2, the next question; for the last it is "completed". For example, i =
            ' 0 answers Yes/No with "1" and moves to 2.
            page = Await s.Student.Post("/TestSession", answers(i).Concat({"button", If(i < 3, (i + 2).ToString(), "completed")}).ToArray())
            If i < 3 Then Assert.Contains(s.Stems(i + 1), page)
        Next
        Assert.Equal("/TestSession/TestComplete", s.Student.Url)
        Assert.Contains("Answers have been received", page)
        ' The summary shows answers in question order. Yes/No value "1" is shown as "choice 1",
        ' multiple choice "2" as "choice 2", and checkboxes 1 and 4 as "choice 1, 4".
        Assert.Equal({"choice 1", "My answer", "choice 2", "choice 1, 4"}, Regex.Matches(page, "<td>\d+</td>\s*<td>([^<]*)</td>").Select(Function(m) m.Groups(1).Value).ToArray())
        ' After submitting, the test moves from the incomplete list to the completed unscored
        ' list.
        Assert.Contains("Your answers have been submitted", Await s.Student.Post("/TestSession/TestComplete", "button", "submit"))
        Assert.Matches($"<td>{s.Test}</td>\s*<td>{s.Assessment}</td>", Await s.Teacher.Get("/Tests/ViewCompletedUnScoredTests"))
        Assert.DoesNotContain(s.Test, Await s.Teacher.Get("/Tests/ViewIncompleteTests"))
    End Function

    <Fact>
    Public Async Function TestPagesKeepEachAnswerAndRefuseAWrongCode() As Task
        Dim s = Await Setup.Assigned()
        ' A "1" is appended to make the code wrong. The student stays on Preliminaries with no
        ' assessment choice.
        Dim page = Await s.Student.Post("/TestTaking/Preliminaries", "SelectedTest", s.TestID, "TestNoEntered.TestNo", s.Code & "1", "SelectedAssessment", s.AssessmentID.ToString())
        Assert.Equal("/TestTaking/Preliminaries", s.Student.Url)
        Assert.Equal("The entered test code is not valid.  Please verify from your teacher", Message(page))
        Assert.DoesNotContain("SelectedAssessment", page)
        ' Nor do the questions open without the code.
        Assert.DoesNotContain(s.Stems(0), Await s.Student.Post("/TestTaking/TestStart", "TestID", s.TestID, "AssessmentID", s.AssessmentID.ToString(), "StudentID", s.StudentID.ToString()))

        ' Each question shows the answer given when the student comes back to it.
        Await s.StartTest()
        ' Each post saves that question's answer and goes to the question named by the button. The
        ' last post returns to question 1.
        Await s.Student.Post("/TestSession", "ProvidedAnswer.YesNo", "2", "button", "2")
        Await s.Student.Post("/TestSession", "ProvidedAnswer.ShortAnswer", "Kept", "button", "3")
        Await s.Student.Post("/TestSession", "ProvidedAnswer.MultipleChoiceSelectedAnswer", "3", "button", "4")
        Await s.Student.Post("/TestSession", "ProvidedAnswer.Choice2Correct", "true", "button", "1")
        ' Every answer field is posted with the same values already saved, so whichever question
        ' is current re-saves unchanged. The page for question n must then show its stored answer
        ' marked.
        Dim shown = Async Function(n As Integer, answered As String) As Task
                        Assert.Contains(answered, Await s.Student.Post("/TestSession", "ProvidedAnswer.YesNo", "2", "ProvidedAnswer.ShortAnswer", "Kept",
                            "ProvidedAnswer.MultipleChoiceSelectedAnswer", "3", "ProvidedAnswer.Choice2Correct", "true", "button", n.ToString()))
                    End Function
        ' The visits go 2, 3, 4 and back to 1, starting from question 1 where the posts above
        ' ended.
        Await shown(2, "value=""Kept""")
        Await shown(3, "value=""3"" checked")
        Await shown(4, "name=""ProvidedAnswer.Choice2Correct"" value=""true"" checked")
        Await shown(1, "value=""2"" checked")
    End Function

    ''' <summary>
    ''' No page turns a code off or lets it run out, so the test changes the code's row in the
    ''' database, as the site reaches it (STANDIN_SQL, default the stand-in on this machine).
    ''' </summary>
    <Fact>
    Public Async Function InactiveAndExpiredCodesAreRefused() As Task
        Dim s = Await Setup.Assigned()
        ' The connection string comes from the environment variable when it is set.
        Dim database = If(Environment.GetEnvironmentVariable("STANDIN_SQL"), "Data Source=127.0.0.1,1433;Initial Catalog=AssessmentDB;User ID=sa;Password=StandIn1;")
        For Each change In {"IsActive=0", "Expirydate='2000-01-01'"}
            Using connection As New System.Data.SqlClient.SqlConnection(database)
                connection.Open()
                Using command = connection.CreateCommand()
                    ' The first UPDATE makes the code active with a far-off expiry, so each pass
                    ' tests one change alone. Two affected rows in total means exactly one row
                    ' holds this code.
                    command.CommandText = $"UPDATE TestNumbers SET IsActive=1, Expirydate='2100-01-01' WHERE TestNo=@code; UPDATE TestNumbers SET {change} WHERE TestNo=@code"
                    command.Parameters.AddWithValue("@code", s.Code)
                    Assert.Equal(2, command.ExecuteNonQuery())
                End Using
            End Using
            ' With the code turned off or run out, the start stays on Preliminaries with the
            ' refusal message.
            Dim page = Await s.StartTest()
            Assert.Equal("/TestTaking/Preliminaries", s.Student.Url)
            Assert.Contains("deactivated or expired", Message(page))
        Next
    End Function

    <Fact>
    Public Async Function PagesThroughATestsQuestions() As Task
        Dim s = Await Setup.Assigned()
        Dim page = Await s.StartTest()
        ' Question 1's page holds a form posting to TestStart. Its numeric fields are gathered to
        ' open the browsing view.
        Dim browse = Regex.Match(page, "<form action=""/TestTaking/TestStart"".*?</form>", RegexOptions.Singleline).Value
        ' SelectMany flattens the pairs into name, value, name, value, the form Post takes.
        Dim fields = Regex.Matches(browse, "name=""(\w+)"" value=""(\d+)""").SelectMany(Function(m) {m.Groups(1).Value, m.Groups(2).Value}).ToArray()
        page = Await s.Student.Post("/TestTaking/TestStart", fields)
        Assert.Contains($"Question 1: <strong>{s.Stems(0)}</strong>", page)
        For i = 1 To 4
            ' The browsing view links one page per question, four in all.
            Assert.Contains($"href=""/TestTaking/TestPage?page={i}""", page)
        Next
        page = Await s.Student.Get("/TestTaking/TestPage?page=3")
        Assert.Contains($"Question 3: <strong>{s.Stems(2)}</strong>", page)
        Assert.Contains("<li>Choice 4</li>", page)
        ' A page can also be chosen by posting its number.
        Assert.Contains($"Question 2: <strong>{s.Stems(1)}</strong>", Await s.Student.Post("/TestTaking/TestPage", "page", "2"))
        ' Four questions fill the first range of ten, which next keeps.
        Assert.Contains("page=4""", Await s.Student.Get("/TestTaking/TestPage?button=next"))
        ' After next, prev goes back to a range that starts with page 1.
        Assert.Contains("page=1""", Await s.Student.Get("/TestTaking/TestPage?button=prev"))
    End Function

    <Fact>
    Public Async Function LeavesATest() As Task
        Dim b = (Await NewStudent()).Item1
        ' A new student has no assigned test.
        Assert.Contains("No test is assigned to you", Await b.Get("/TestTaking/Preliminaries"))
        ' LeaveTest ends at "/". Afterwards, completing a test and opening Preliminaries both end
        ' at /Login.
        Await b.Get("/TestTaking/LeaveTest")
        Assert.Equal("/", b.Url)
        Assert.DoesNotContain("Your answers have been submitted", Await b.Post("/TestSession/TestComplete", "button", "submit"))
        Assert.Equal("/Login", b.Url)
        Await b.Get("/TestTaking/Preliminaries")
        Assert.Equal("/Login", b.Url)
    End Function
End Class
