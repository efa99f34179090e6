''' <summary>
''' The assessment bank and adding an assessment to a test,
''' each as a teacher whose profile is set.
''' </summary>
Public Class AssessmentBankTests
    ''' <summary>The AssessmentIDs of the rows of AssessmentBank/Index showing this name.</summary>
    Private Shared Function RowIDs(page As String, name As String) As List(Of Integer)
        ' Each match runs lazily from a cell holding exactly this name to the first iAssessmentID
        ' after it, so a row "<td>Quiz</td>…AssessmentInfo?iAssessmentID=42" yields 42.
        ' Regex.Escape makes characters in the name match literally, and Singleline lets the match
        ' cross the line breaks inside a row.
        Return Regex.Matches(page, "<td>" & Regex.Escape(name) & "</td>.*?iAssessmentID=(\d+)", RegexOptions.Singleline).
            Select(Function(m) Integer.Parse(m.Groups(1).Value)).ToList()
    End Function

    ''' <summary>A test made on Tests/CreateTest (today, with its first assessment); returns its name.</summary>
    Private Shared Async Function NewTest(b As Browser, assessmentID As Integer) As Task(Of String)
        Dim name = Unique("Test")
        ' The test runs today from 09:00 to 10:00 and starts with the given assessment. Callers
        ' later pick this test by its name from a select (OptionValue(form, test)), so the name is
        ' what is returned.
        Await b.Post("/Tests/CreateTest", "Testname", name, "Description", "A test", "Testdate", Date.Today.ToString("yyyy-MM-dd"),
                     "Starttime", "09:00", "Endtime", "10:00", "SelectedAssessment", assessmentID.ToString())
        Return name
    End Function

    <Fact>
    Public Async Function CreatesAnAssessment() As Task
        ' Item1 of the tuple is the teacher's browser; every test here uses only that.
        Dim b = (Await TeacherWithProfile()).Item1
        ' The form is checked first so that a renamed input field fails here rather than as a
        ' silent mismatch in the post.
        Dim form = Await b.Get("/AssessmentBank/CreateAssessment")
        Assert.Contains("name=""Assessmentname""", form)
        Assert.Contains("name=""Description""", form)
        Dim name = Unique("Quiz")
        Dim page = Await b.Post("/AssessmentBank/CreateAssessment", "Assessmentname", name, "Description", "Week one")
        ' After the post the browser ends on the bank list, and the returned page is that list.
        Assert.Equal("/AssessmentBank", b.Url)
        ' Exactly one row carries the new name, so the post created one assessment, not two.
        Assert.Single(RowIDs(page, name))
        ' A created assessment also shows in the teacher's assessment box.
        Assert.Contains(name, Await b.Get("/AssessmentBox/Index"))
    End Function

    <Fact>
    Public Async Function InspectsAssessments() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        ' A student account is made before ViewStudents is fetched, whose page is expected to link
        ' to ViewStudentAssessmentQAs.
        Await NewAccount("STUDENT", Unique("Student"))
        Dim stem = Unique("Stem")
        ' Question type 1 is Yes/No (its answers read "Yes ✓|No"), so the assessment holds one
        ' question with two answers, one of them correct.
        Dim qid = Await NewQuestion(b, 1, stem)
        Dim name = Unique("Quiz")
        Dim q = "?iAssessmentID=" & Await NewAssessment(b, name, qid)

        ' The three dialogs: information, questions, standards.
        Dim page = Await b.Get("/AssessmentBank/AssessmentInfo" & q)
        ' The dialog is rendered into the bank page, so the URL stays /AssessmentBank.
        Assert.Equal("/AssessmentBank", b.Url)
        Assert.Contains("<div id=""dialog""", page)
        Assert.Contains("Number of questions:\u003c/strong\u003e1", page)
        Assert.Contains("$('#dialog').dialog();", page)
        page = Await b.Get("/AssessmentBank/ListQuestions" & q)
        ' The pattern escapes $, ( and ) because they are regex operators; the question's stem
        ' must appear in the text handed to #dialog1.
        Assert.Matches("\$\('#dialog1'\)\.html\('.*" & stem, page)
        page = Await b.Get("/AssessmentBank/ListofStandardsinAssessment" & q)
        ' The one question's standard is expected to be listed here as "Number and Quantity",
        ' followed by an escaped <br/>.
        Assert.Contains("$('#dialog2').html('Number and Quantity\u003cbr/\u003e');", page)

        ' The side panels: the assessment, its questions, a question's answers, the students.
        Assert.Contains(name & ": About " & name, Await b.Get("/AssessmentBank/ViewData1" & q))
        page = Await b.Get("/AssessmentBank/ViewQuestions" & q)
        Assert.Contains(stem, page)
        Assert.Contains("ViewAnswers?iQuestionID=" & qid, page)
        page = Await b.Get("/AssessmentBank/ViewAnswers?iQuestionID=" & qid)
        ' Only the answers list is searched, so a "Yes" or "No" elsewhere on the page cannot
        ' satisfy the checks below.
        Dim answers = Regex.Match(page, "<ul id=""answerslist"">(.*?)</ul>", RegexOptions.Singleline).Groups(1).Value
        Assert.Contains("Yes", answers)
        Assert.Contains("No", answers)
        ' ChrW(&H2713) is the ✓ mark the page adds to a correct answer; a Yes/No question has
        ' exactly one.
        Assert.Single(Regex.Matches(answers, ChrW(&H2713)))
        page = Await b.Get("/AssessmentBank/ViewStudents" & q)
        Assert.Contains("ViewStudentAssessmentQAs?iStudentID=", page)
        ' The students panel must not also render the questions list.
        Assert.DoesNotContain("id=""questionslist""", page)
    End Function

    <Fact>
    Public Async Function ListsAQuestionStemAsText() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        ' The stem holds a "<", so a correctly listed stem appears HTML-encoded, e.g. "Is 2 &lt;
        ' 3?".
        Dim stem = "Is 2 < 3? " & Unique("Stem")
        Dim q = "?iAssessmentID=" & Await NewAssessment(b, Unique("Quiz"), Await NewQuestion(b, 1, stem))
        Dim page = Await b.Get("/AssessmentBank/ListQuestions" & q)
        Assert.Contains(System.Net.WebUtility.HtmlEncode(stem), page)
    End Function

    <Fact>
    Public Async Function FiltersAssessments() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        ' Type 2 is Short Answer.
        Dim qid = Await NewQuestion(b, 2, Unique("Stem"))
        Dim withQuestion = Unique("Quiz"), empty = Unique("Quiz")
        ' Two questions of the same class, subject and grade level: the assessment is listed once.
        Await NewAssessment(b, withQuestion, qid, Await NewQuestion(b, 1, Unique("Stem")))
        ' This assessment has no questions, so no question-based filter can match it.
        Await NewAssessment(b, empty)
        Dim form = Await b.Get("/AssessmentBank/FilterAssessments")
        ' Each tuple is (filter code, form field, value); codes 1, 2, 3 and 5 pick class, subject,
        ' grade level and question ID. The values are read from the filter form by their labels,
        ' so option ids are never hard-coded.
        For Each f In {("1", "SelectedClass", OptionValue(form, "Mathematics")), ("2", "SelectedSubject", OptionValue(form, "Algebra")),
                       ("3", "SelectedGradelevel", OptionValue(form, "Grade 9")), ("5", "SelectedQID", qid.ToString())}
            Dim page = Await b.Post("/AssessmentBank/FilterAssessments", "SelectedFilter", f.Item1, f.Item2, f.Item3)
            Assert.Equal("/AssessmentBank", b.Url)
            Assert.Single(RowIDs(page, withQuestion))
            Assert.Empty(RowIDs(page, empty))
        Next
        ' FetchAssessmentsList drops the filter, so the question-less assessment is listed again.
        Assert.Single(RowIDs(Await b.Get("/AssessmentBank/FetchAssessmentsList"), empty))
    End Function

    <Fact>
    Public Async Function FiltersAssessmentsByQuestionType() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim yesNo = Unique("Quiz"), singleChoice = Unique("Quiz")
        Await NewAssessment(b, yesNo, Await NewQuestion(b, 1, Unique("Stem")))
        Await NewAssessment(b, singleChoice, Await NewQuestion(b, 3, Unique("Stem")))
        ' Each tuple is (question type code, assessment expected, assessment excluded): code 1
        ' must keep only the Yes/No quiz and code 3 only the Single Choice quiz.
        For Each f In {("1", yesNo, singleChoice), ("3", singleChoice, yesNo)}
            ' Filter code 4 filters by question type.
            Dim page = Await b.Post("/AssessmentBank/FilterAssessments", "SelectedFilter", "4", "SelectedQType", f.Item1)
            Assert.Single(RowIDs(page, f.Item2))
            Assert.Empty(RowIDs(page, f.Item3))
        Next
    End Function

    <Fact>
    Public Async Function EditsAnAssessment() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim name = Unique("Quiz")
        Dim id = Await NewAssessment(b, name)
        ' Opening the edit form picks the assessment; the post below carries no id, so the change
        ' lands on the assessment last opened here.
        Dim form = Await b.Get("/AssessmentBank/UpdateAssessment?iAssessmentID=" & id)
        Assert.Contains($"value=""{name}""", form)
        Dim renamed = Unique("Quiz")
        Dim page = Await b.Post("/AssessmentBank/UpdateAssessment", "Assessmentname", renamed, "Description", "Changed")
        Assert.Equal("/AssessmentBank", b.Url)
        Assert.Contains("Successfully updated assessment", page)
        ' The id stays the same while only the name changes.
        Assert.Equal({id}, RowIDs(page, renamed))
        Assert.Empty(RowIDs(page, name))
        ' ViewData1 shows the assessment as "name: description".
        Assert.Contains(renamed & ": Changed", Await b.Get("/AssessmentBank/ViewData1?iAssessmentID=" & id))
    End Function

    <Fact>
    Public Async Function DuplicatesAnAssessmentWithItsQuestions() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim stem = Unique("Stem")
        Dim name = Unique("Quiz")
        Dim id = Await NewAssessment(b, name, Await NewQuestion(b, 1, stem))
        Dim page = Await b.Get("/AssessmentBank/DuplicateAssessment?iAssessmentID=" & id)
        Assert.Equal("/AssessmentBank", b.Url)
        Assert.Contains("Successfully duplicated the selected assessment", page)
        ' The copy keeps the name, so the page holds two rows for it; Single picks the one whose
        ' id differs and throws if there is not exactly one such row.
        Dim copy = RowIDs(page, name).Single(Function(i) i <> id)
        ' The copy's questions panel shows the original's stem, so its questions were copied too.
        Assert.Contains(stem, Await b.Get("/AssessmentBank/ViewQuestions?iAssessmentID=" & copy))
    End Function

    <Fact>
    Public Async Function DeletesAnAssessmentOnlyWithoutQuestions() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim empty = Unique("Quiz"), full = Unique("Quiz")
        Dim emptyID = Await NewAssessment(b, empty)
        Dim fullID = Await NewAssessment(b, full, Await NewQuestion(b, 2, Unique("Stem")))
        ' Removal is a plain Get with the id and returns to the bank list.
        Dim page = Await b.Get("/AssessmentBank/RemoveAssessments?iAssessmentID=" & emptyID)
        Assert.Equal("/AssessmentBank", b.Url)
        Assert.Empty(RowIDs(page, empty))
        page = Await b.Get("/AssessmentBank/RemoveAssessments?iAssessmentID=" & fullID)
        ' An assessment that still holds questions is refused and its row remains.
        Assert.Contains("This assessments already has questions added to it", page)
        Assert.Single(RowIDs(page, full))
    End Function

    <Fact>
    Public Async Function AddsAnAssessmentToATest() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim qid = Await NewQuestion(b, 1, Unique("Stem"))
        ' The test already contains one assessment; the assessment added below is a second one
        ' that shares the same question.
        Dim test = Await NewTest(b, Await NewAssessment(b, Unique("Quiz"), qid))
        Dim name = Unique("Quiz")
        ' The AddtoTest form names the assessment being added.
        Dim form = Await b.Get("/AssessmentBank/AddtoTest?iAssessmentID=" & Await NewAssessment(b, name, qid))
        Assert.Contains("Add assessment " & name, form)
        Dim page = Await b.Post("/AssessmentBank/AddtoTest", "SelectedTest", OptionValue(form, test))
        Assert.Contains("Assessment successfully added to selected test", page)
    End Function

    <Fact>
    Public Async Function RepeatsEmptyAssessmentsAndMissingFieldsAreRefused() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim name = Unique("Quiz")
        Dim id = Await NewAssessment(b, name, Await NewQuestion(b, 1, Unique("Stem")))
        ' A second create with an existing name is refused; the expected message is quoted exactly
        ' as the page words it.
        Dim page = Await b.Post("/AssessmentBank/CreateAssessment", "Assessmentname", name, "Description", "Again")
        Assert.Contains($"Question {name} already exists", page)

        ' Renaming needs both the name and the description.
        Await b.Get("/AssessmentBank/UpdateAssessment?iAssessmentID=" & id)
        ' Each array is (name, description) with one of the two left empty.
        For Each fields In {({"", "A description"}), ({Unique("Quiz"), ""})}
            page = Await b.Post("/AssessmentBank/UpdateAssessment", "Assessmentname", fields(0), "Description", fields(1))
            Assert.Contains("Both the name and the description are required.", page)
        Next
        ' After both refusals the assessment still has its original name, once.
        Assert.Single(RowIDs(Await b.Get("/AssessmentBank/Index"), name))

        ' A test takes an assessment once, and only one that holds questions.
        Dim test = Await NewTest(b, id)
        Dim form = Await b.Get("/AssessmentBank/AddtoTest?iAssessmentID=" & id)
        page = Await b.Post("/AssessmentBank/AddtoTest", "SelectedTest", OptionValue(form, test))
        Assert.Contains("Assessment is already in selected test", page)
        ' This Get opens AddtoTest for a new assessment with no questions. The post below carries
        ' only the test, so it applies to this latest assessment, and the test's option value from
        ' the earlier form still selects the same test.
        Await b.Get("/AssessmentBank/AddtoTest?iAssessmentID=" & Await NewAssessment(b, Unique("Quiz")))
        page = Await b.Post("/AssessmentBank/AddtoTest", "SelectedTest", OptionValue(form, test))
        Assert.Contains("This assessment has no questions in in yet", page)
    End Function

    <Fact>
    Public Async Function BankNeedsATeacherWhoseProfileIsSet() As Task
        ' A fresh Browser has no login and is sent back to the start page.
        Dim visitor As New Browser()
        Await visitor.Get("/AssessmentBank/Index")
        Assert.Equal("/", visitor.Url)
        ' A teacher without a set profile reaches /Welcome with a note that no current class is
        ' set.
        Dim teacher = Await NewTeacher()
        Dim page = Await teacher.Get("/AssessmentBank/Index")
        Assert.Equal("/Welcome", teacher.Url)
        Assert.Contains("not yet set current class", page)
    End Function
End Class
