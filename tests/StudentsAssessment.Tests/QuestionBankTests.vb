Imports System.Net

''' <summary>The question bank, as a teacher whose profile is set uses it.</summary>
Public Class QuestionBankTests
    ''' <summary>(QuestionID, stem) of each row of a bank list page.</summary>
    Private Shared Function Rows(page As String) As List(Of (Integer, String))
        ' The first cell is the QuestionID as "QUES" plus digits, parsed so "QUES000042" gives 42;
        ' the stem is HTML-decoded so "Is 2 &lt; 3?" returns as "Is 2 < 3?".
        Return Regex.Matches(page, "QUES(\d+)</td>\s*<td>([^<]*)</td>").Select(
            Function(m) (Integer.Parse(m.Groups(1).Value), WebUtility.HtmlDecode(m.Groups(2).Value))).ToList()
    End Function

    ''' <summary>The question's answers as the assessment bank shows them ("text ✓" when correct).</summary>
    Private Shared Async Function Answers(b As Browser, id As Integer) As Task(Of String)
        Dim page = Await b.Get($"/AssessmentBank/ViewAnswers?iQuestionID={id}")
        Dim list = Regex.Match(page, "<ul id=""answerslist"">(.*?)</ul>", RegexOptions.Singleline).Groups(1).Value
        ' Each <li> is decoded and trimmed, then joined with "|", e.g. "Yes ✓|No"; a question with
        ' no answers or no list gives "".
        Return String.Join("|", Regex.Matches(list, "<li>(.*?)</li>").Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value).Trim()))
    End Function

    Private Shared Async Function Message(b As Browser, path As String) As Task(Of String)
        ' Returns the text of the first element with class status or error, or "" when the page
        ' has none.
        Return Regex.Match(Await b.Get(path), "class=""(?:status|error)"">([^<]+)<").Groups(1).Value
    End Function

    <Fact>
    Public Async Function WritesAQuestionWithItsAnswers() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim form = Await b.Get("/QuestionBank/CreateQuestion")
        For Each field In {"SelectedStandard", "SelectedQType", "QuestionStem", "YesNo", "ShortAnswer", "Choice4Text", "SelectedChoice", "Choice4Text_MCH", "Choice4Checked"}
            Assert.Contains($"name=""{field}""", form)
        Next
        Dim stem = Unique("Which is two? ")
        ' SelectedChoice "2" marks the second of the four choices correct, as the answers check
        ' below shows.
        Dim page = Await b.Post("/QuestionBank/CreateQuestion", "SelectedStandard", OptionValue(form, "Algebraic Reasoning"),
                                "SelectedQType", OptionValue(form, "Single Choice"), "QuestionStem", stem,
                                "Choice1Text", "one", "Choice2Text", "two", "Choice3Text", "three", "Choice4Text", "four", "SelectedChoice", "2")
        Assert.Equal("/QuestionBank", b.Url)
        Assert.Contains($"<td>{stem}</td>", page)
        ' Regex.Escape is needed because the stem ends in "?"; the row lists stem, type and
        ' standard in that order.
        Assert.Matches($"<td>{Regex.Escape(stem)}</td>\s*<td>Single Choice</td>\s*<td>Algebraic Reasoning</td>", page)
        ' The bank holds just this question, so Single finds its id.
        Assert.Equal("one|two ✓|three|four", Await Answers(b, Rows(page).Single().Item1))
        ' The create panel on the bank page is the same form.
        Assert.Contains("<form action=""/QuestionBank/CreateQuestion""", page)
        ' A single choice question with no choice marked saves no answers, and the bank says so.
        page = Await b.Post("/QuestionBank/CreateQuestion", "SelectedStandard", "1", "SelectedQType", "3", "QuestionStem", Unique("Which is one? "),
                            "Choice1Text", "one", "Choice2Text", "two", "Choice3Text", "three", "Choice4Text", "four")
        Assert.Contains("Problem adding answers to question", page)
    End Function

    <Fact>
    Public Async Function EachQuestionTypeSavesItsAnswersAndAStemOnlyOnce() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        ' Type codes map to answers: 1 Yes/No, 2 Short Answer with one correct answer, 4 Multiple
        ' Choices with choices 1 and 3 correct.
        Assert.Equal("Yes ✓|No", Await Answers(b, Await NewQuestion(b, 1, Unique("Yes? "))))
        Assert.Equal("Answer ✓", Await Answers(b, Await NewQuestion(b, 2, Unique("Short? "))))
        Assert.Equal("Choice 1 ✓|Choice 2|Choice 3 ✓|Choice 4", Await Answers(b, Await NewQuestion(b, 4, Unique("Many? "))))
        Dim stem = Unique("No? ")
        ' YesNo "0" marks No correct instead of Yes.
        Await b.Post("/QuestionBank/CreateQuestion", "SelectedStandard", "1", "SelectedQType", "1", "QuestionStem", stem, "YesNo", "0")
        ' Posting button "1" shows the first page of the list, where the stem is found.
        Dim noId = Rows(Await b.Post("/QuestionBank/Index", "button", "1")).Single(Function(r) r.Item2 = stem).Item1
        Assert.Equal("Yes|No ✓", Await Answers(b, noId))

        ' The same stem again is refused, and the form comes back with its lists.
        Dim page = Await b.Post("/QuestionBank/CreateQuestion", "SelectedStandard", "1", "SelectedQType", "1", "QuestionStem", stem, "YesNo", "1")
        ' A refused stem leaves the browser on the create form.
        Assert.Equal("/QuestionBank/CreateQuestion", b.Url)
        Assert.Contains($"Question {stem} already exists", page)
        Assert.Contains(">Multiple Choices</option>", page)
        ' Four questions remain (three by NewQuestion plus the No one), so the refused stem saved
        ' nothing.
        Assert.Equal(4, Rows(Await b.Post("/QuestionBank/Index", "button", "1")).Count)
    End Function

    <Fact>
    Public Async Function BrowsesAndPagesTheBank() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        For i = 1 To 6
            Await b.Post("/QuestionBank/CreateQuestion", "SelectedStandard", "1", "SelectedQType", "2", "QuestionStem", $"Question {i}", "ShortAnswer", "x")
        Next
        Dim page = Await b.Get("/QuestionBank/Index")
        ' With six questions the list shows five per page: five rows here, two page buttons, and
        ' the sixth alone on page 2.
        Assert.Contains("My questions (6 in all)", page)
        Assert.Equal({"Question 1", "Question 2", "Question 3", "Question 4", "Question 5"}, Rows(page).Select(Function(r) r.Item2))
        Assert.Equal(2, Regex.Matches(page, "name=""button""").Count)
        Dim last = Rows(Await b.Post("/QuestionBank/Index", "button", "2")).Single()
        Assert.Equal("Question 6", last.Item2)

        ' The panels toggle: create shows first, then the filter replaces it, then neither.
        Assert.Contains("<h3>Write a question</h3>", page)
        ' The filter panel replaces the create panel; asking for it a second time closes it.
        page = Await b.Get("/QuestionBank/FilterQuestionListPanel")
        Assert.Contains("<h3>Filter my questions</h3>", page)
        Assert.DoesNotContain("<h3>Write a question</h3>", page)
        page = Await b.Get("/QuestionBank/FilterQuestionListPanel")
        Assert.DoesNotContain("<h3>Filter my questions</h3>", page)
        Assert.Contains("<h3>Write a question</h3>", Await b.Get("/QuestionBank/CreateQuestionPanel"))

        Dim info = Await b.Get($"/QuestionBank/GetQuestionInfo?iQuestionID={last.Item1}")
        ' The id is shown zero-padded to six digits, so 42 becomes "QUES000042".
        Assert.Contains($"""QuestionID"":""QUES{last.Item1:000000}""", info)
        Assert.Contains("""QuestionStem"":""Question 6"",""QuestionType"":""Short Answer""", info)
    End Function

    <Fact>
    Public Async Function FiltersTheBank() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim yes = Await NewQuestion(b, 1, Unique("Yes? "))
        Dim many = Await NewQuestion(b, 4, Unique("Many? "))
        Await b.Get("/Teachers/FilterQuestions")
        ' The teachers' filter link redirects to the question bank's filter form.
        Assert.Equal("/QuestionBank/FilterQuestion", b.Url)
        Dim form = Await b.Get("/QuestionBank/FilterQuestion")
        Dim page = Await b.Post("/QuestionBank/FilterQuestion", "SelectedFilter", OptionValue(form, "Question Type"),
                                "SelectedQType", OptionValue(form, "Multiple Choices"))
        Assert.Equal("/QuestionBank", b.Url)
        ' Only the Multiple Choices question passes, and the browser returns to the bank list.
        Assert.Equal({many}, Rows(page).Select(Function(r) r.Item1))
    End Function

    <Fact>
    Public Async Function EachFilterTypeWorksFromTheFilterPanel() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim yes = Await NewQuestion(b, 1, Unique("Yes? "))
        Dim form = Await b.Get("/QuestionBank/CreateQuestion")
        ' This question uses the Writing standard, so that filter can tell it apart from the other
        ' question.
        Await b.Post("/QuestionBank/CreateQuestion", "SelectedStandard", OptionValue(form, "Writing"), "SelectedQType", "2",
                     "QuestionStem", Unique("Short? "), "ShortAnswer", "x")
        Dim panel = Await b.Get("/QuestionBank/FilterQuestionListPanel")
        ' Each tuple is (filter label, form field, value label, expected rows): both questions
        ' match the class, subject and grade level, while the type, ID and standard each match
        ' one.
        Dim filters = {("Class", "SelectedClass", "Mathematics", 2), ("Subject", "SelectedSubject", "Algebra", 2),
                       ("Grade Level", "SelectedGradelevel", "Grade 9", 2), ("Question Type", "SelectedQType", "Yes/No", 1),
                       ("Question ID", "SelectedQID", $"QUES{yes:000000}", 1), ("Standard", "SelectedStandard", "Writing", 1)}
        For Each f In filters
            Dim page = Await b.Post("/QuestionBank/FilterQuestion", "SelectedFilter", OptionValue(panel, f.Item1), f.Item2, OptionValue(panel, f.Item3))
            ' f.Item1 is the failure message, so a failing case names its filter.
            Assert.True(Rows(page).Count = f.Item4, f.Item1)
        Next
    End Function

    <Fact>
    Public Async Function EditsAQuestionStem() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim stem = Unique("Old? ")
        Dim id = Await NewQuestion(b, 2, stem)
        ' The edit form shows the current stem in a textarea.
        Assert.Contains($">{stem}</textarea>", Await b.Get($"/QuestionBank/EditQuestion/{id}"))
        ' The post carries no id, so it edits the question last opened; its id stays the same.
        Dim page = Await b.Post("/QuestionBank/EditQuestion", "QuestionStem_Updated", stem & " new")
        Assert.Equal("/QuestionBank", b.Url)
        Assert.Equal((id, stem & " new"), Rows(page).Single())
        ' An empty stem is refused.
        Await b.Get($"/QuestionBank/EditQuestion/{id}")
        ' An empty stem is refused, and the list below still shows the last saved stem.
        Assert.Contains("The stem must not be empty", Await b.Post("/QuestionBank/EditQuestion", "QuestionStem_Updated", ""))
        Assert.Equal(stem & " new", Rows(Await b.Get("/QuestionBank/Index")).Single().Item2)
    End Function

    <Fact>
    Public Async Function DeletesAQuestion() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim id = Await NewQuestion(b, 3, Unique("Gone? "))
        Dim kept = Await NewQuestion(b, 1, Unique("Kept? "))
        ' The expected message is quoted exactly as the page words it.
        Assert.Equal("Successfully removed the question And answers", Await Message(b, $"/QuestionBank/TrashQuestionAnswers/{id}"))
        Assert.Equal({kept}, Rows(Await b.Get("/QuestionBank/Index")).Select(Function(r) r.Item1))
        ' Deleting a question also deletes its answers, so none are listed.
        Assert.Equal("", Await Answers(b, id))
        ' Id 0 is refused as not a valid question.
        Assert.Equal("This is not a valid question.", Await Message(b, "/QuestionBank/TrashQuestionAnswers/0"))
    End Function

    <Fact>
    Public Async Function DuplicatesAQuestion() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim stem = Unique("Twice? ")
        Dim id = Await NewQuestion(b, 3, stem)
        Assert.Equal("Successfully duplicated the selected question", Await Message(b, $"/QuestionBank/DuplicateQuestion/{id}"))
        Dim list = Rows(Await b.Get("/QuestionBank/Index"))
        ' The copy keeps the stem, so it appears twice.
        Assert.Equal({stem, stem}, list.Select(Function(r) r.Item2))
        ' The copy has the original's answers, with the second choice marked correct.
        Assert.Equal("Choice 1|Choice 2 ✓|Choice 3|Choice 4", Await Answers(b, list(1).Item1))
    End Function

    <Fact>
    Public Async Function PreviewsQuestionsFromASpreadsheet() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Assert.Contains("name=""FileUpload1""", Await b.Get("/QuestionBank/ImportExcel"))
        ' The CSV has a header and two rows for one Yes/No question, one row per answer.
        Dim page = Await b.Upload("/QuestionBank/ImportExcel", Unique("Questions") & ".csv",
            "Question Stem,Description,QuestionType,Standard,Answer,Correct?" & vbLf & "Is it?,About it,Yes/No,Writing,Yes,yes" & vbLf & "Is it?,About it,Yes/No,Writing,No,no" & vbLf)
        Assert.Contains("<th>Question Stem</th>", page)
        Assert.Contains("<td>Is it?</td>", page)
        Assert.Contains("<form action=""/QuestionBank/BulkUploadQAs""", page)
        ' A .csv only previews: its list is empty, so the upload has nothing to save.
        Assert.Contains("Nothing to upload.  Questions/Answers list empty", Await b.Post("/QuestionBank/BulkUploadQAs"))
        Assert.Contains("Upload error", Await b.Post("/QuestionBank/BulkUploadQAs"))
        Assert.Empty(Rows(Await b.Get("/QuestionBank/Index")))
        page = Await b.Upload("/QuestionBank/ImportExcel", "questions.txt", "text")
        ' Other file types are refused.
        Assert.Contains("Please Upload Files in .xls, .xlsx or .csv format", page)
    End Function

    <Fact>
    Public Async Function UploadsQuestionsFromAWorkbook() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim had = Unique("Had? ")
        Dim id = Await NewQuestion(b, 1, had)
        Dim choice = Unique("Pick? "), yesNo = Unique("Odd? ")
        Dim header = {"Question Stem", "Description", "QuestionType", "Standard", "Answer", "Correct?"}
        ' Two rows give one question with answers 3 and 4, only 4 correct; the last row repeats an
        ' existing stem.
        Dim page = Await b.Upload("/QuestionBank/ImportExcel", Unique("Questions") & ".xls", Workbook(False, header,
            {choice, "Sums", "Single Choice", "Writing", "3", Nothing},
            {choice, "Sums", "Single Choice", "Writing", "4", "Yes"},
            {yesNo, "Odd numbers", "Yes/No", "Writing", "Yes", "yes"},
            {had, "Again", "Yes/No", "Writing", "No", "yes"}))
        Assert.Contains($"<td>{choice}</td>", page)
        Await b.Post("/QuestionBank/BulkUploadQAs")
        Assert.Equal("/QuestionBank", b.Url)
        Dim list = Rows(Await b.Get("/QuestionBank/Index"))
        ' The repeated stem is not added again, and new questions follow it in the list.
        Assert.Equal({had, choice, yesNo}, list.Select(Function(r) r.Item2))
        Assert.StartsWith("3|4 ✓", Await Answers(b, list(1).Item1))
        Assert.StartsWith("Yes ✓", Await Answers(b, list(2).Item1))
        ' The existing question keeps its own answers although its repeated row marked No as
        ' correct.
        Assert.Equal("Yes ✓|No", Await Answers(b, id))
    End Function

    <Fact>
    Public Async Function UploadsQuestionsFromAnXlsxWorkbook() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim stem = Unique("Pick? ")
        Dim header = {"Question Stem", "Description", "QuestionType", "Standard", "Answer", "Correct?"}
        ' The middle row has no answer and the first has none marked correct.
        Await b.Upload("/QuestionBank/ImportExcel", Unique("Questions") & ".xlsx", Workbook(True, header,
            {stem, "Sums", "Single Choice", "Writing", "3", Nothing},
            {stem, "Sums", "Single Choice", "Writing", Nothing, Nothing},
            {stem, "Sums", "Single Choice", "Writing", "4", "Yes"}))
        Await b.Post("/QuestionBank/BulkUploadQAs")
        Dim list = Rows(Await b.Get("/QuestionBank/Index"))
        Assert.Equal({stem}, list.Select(Function(r) r.Item2))
        ' A question with fewer than four choices saves just its choices.
        Assert.Equal("3|4 ✓", Await Answers(b, list(0).Item1))
    End Function

    <Fact>
    Public Async Function AddsAQuestionToAnAssessment() As Task
        Dim b = (Await TeacherWithProfile()).Item1
        Dim stem = Unique("Assessed? ")
        Dim id = Await NewQuestion(b, 1, stem)
        ' A teacher with no assessments is told so instead of being shown a select.
        Assert.Contains("You have no assessments yet", Await b.Get($"/QuestionBank/AddtoAssessment/{id}"))
        Dim assessment = Unique("Quiz")
        Await b.Post("/AssessmentBank/CreateAssessment", "Assessmentname", assessment, "Description", "A quiz")
        Dim form = Await b.Get($"/QuestionBank/AddtoAssessment/{id}")
        Assert.Contains("Question: " & stem, form)
        Dim page = Await b.Post("/QuestionBank/AddtoAssessment", "SelectedAssessment", OptionValue(form, assessment))
        Assert.Equal("/QuestionBank", b.Url)
        Assert.Contains("Question has been added to assessment", page)
        ' Posting the same assessment again is refused.
        page = Await b.Post("/QuestionBank/AddtoAssessment", "SelectedAssessment", OptionValue(form, assessment))
        Assert.Contains("Question is already there in assessment", page)
        ' Option "0" is no assessment and is refused.
        Assert.Contains("Choose one of your assessments", Await b.Post("/QuestionBank/AddtoAssessment", "SelectedAssessment", "0"))
    End Function

    <Fact>
    Public Async Function BankNeedsATeacherWithProfile() As Task
        Dim visitor As New Browser()
        ' A visitor is sent to "/" from the form and from the JSON info.
        Await visitor.Get("/QuestionBank/CreateQuestion")
        Assert.Equal("/", visitor.Url)
        Await visitor.Get("/QuestionBank/GetQuestionInfo?iQuestionID=1")
        Assert.Equal("/", visitor.Url)
        Dim b = Await NewTeacher()
        ' A teacher without a profile reaches /Welcome with a note that no current class is set.
        Dim page = Await b.Get("/QuestionBank/Index")
        Assert.Equal("/Welcome", b.Url)
        Assert.Contains("not yet set current class", page)
    End Function
End Class
