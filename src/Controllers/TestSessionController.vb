Imports System.Data
Imports System.Web.Mvc

Namespace Controllers
Public Class TestSessionController
    Inherits System.Web.Mvc.Controller

    ' GET: TestSession
    Function Index() As ActionResult
        ' Every action in this controller starts with this check; when no student is logged in it
        ' sets two TempData values and redirects to Login's Index.
        If general.AStudentLoggedIn() Then
            '1 verify student login
            If Not TempData("TestQAData") Is Nothing AndAlso TypeOf (TempData("TestQAData")) Is TestQAData Then
                Dim objTestQAData As TestQAData = TempData("TestQAData")
                With objTestQAData
                    ' The selected test and assessment become the working IDs and are copied into
                    ' Session, because the POST actions rebuild their model from Session rather
                    ' than from TempData; Session keys are case-insensitive, so "Selectedtest"
                    ' here is read back as "SelectedTest" later.
                    .TestID = .SelectedTest
                    .AssessmentID = .SelectedAssessment
                    Session("Selectedtest") = .SelectedTest
                    Session("SelectedAssessment") = .SelectedAssessment
                    .StudentID = Session("LoggedinStudentID")

                    ' Test info, assessment info and the question list are loaded before
                    ' LoadQuestion(1), and lstQAs is read right after the list load to store the
                    ' question count as TotalQuestions.
                    .LoadTestInfo()
                    .LoadAssessmentInfo()
                    .LoadQuestionsDataForAssessment()
                    Session("TotalQuestions") = .lstQAs.Count
                    .LoadQuestion(1)
                    ' The answer data is loaded only when LoadQuestion left Errormessage null or
                    ' empty.
                    If String.IsNullOrEmpty(.Errormessage) Then
                        .LoadAnswerForQuestion()
                    End If
                End With
                ' Curpage tracks the page on screen; the POST reads it to know which page's
                ' answers it is receiving, so it must start at 1 to match the question just
                ' loaded.
                Session("Curpage") = 1
                Session("TestQAData") = objTestQAData

                ' Records page 1 in the Session answer table; on the very first visit this call
                ' only creates the empty table.
                InsertUpdateintoDataTable(objTestQAData)

                Return View(objTestQAData)
            Else
                TempData("LoginPageFor") = "STUDENTS"
                TempData("PostLoginDestination") = "TestTaking/Preliminaries"
                Return RedirectToAction("Index", "Login")
            End If
        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If
    End Function

    ''' <summary>
    ''' button is either "completed" in any letter case or a page number to move to; a missing
    ''' button value throws at ToLower before any work is done.
    ''' </summary>
    <HttpPost()>
    Function Index(ByVal objTestQAData As TestQAData, ByVal button As String) As ActionResult
        If general.AStudentLoggedIn() Then
            Select Case button.ToLower()
                Case "completed"
                    With objTestQAData
                        ' The IDs come from Session, not from the posted fields, and the same
                        ' three loads as in the GET rebuild the test data.
                        .TestID = Session("SelectedTest")
                        .AssessmentID = Session("SelectedAssessment")
                        .StudentID = Session("LoggedinStudentID")
                        .LoadTestInfo()
                        .LoadAssessmentInfo()
                        .LoadQuestionsDataForAssessment()
                        '2. question
                        If Not Session("Curpage") Is Nothing AndAlso Integer.Parse(CStr(Session("Curpage"))) > 0 Then

                            ' Saves the answers of the page being left, named by Curpage; if
                            ' Curpage is missing or not above 0 nothing is saved, and
                            ' Integer.Parse throws if it holds non-numeric text.
                            .LoadQuestion(Integer.Parse(CStr(Session("Curpage"))))
                            If String.IsNullOrEmpty(.Errormessage) Then
                                .LoadAnswerForQuestion()
                                InsertUpdateintoDataTable(objTestQAData)
                            End If
                        End If
                    End With
                    ' After the last page's answers are stored, the GET TestComplete reports on
                    ' the Session table.
                    Return RedirectToAction("TestComplete")
                Case Else
                    With objTestQAData
                        .TestID = Session("SelectedTest")
                        .AssessmentID = Session("SelectedAssessment")
                        .StudentID = Session("LoggedinStudentID")
                        .LoadTestInfo()
                        .LoadAssessmentInfo()
                        .LoadQuestionsDataForAssessment()
                        '2. question
                        If Not Session("Curpage") Is Nothing AndAlso Integer.Parse(CStr(Session("Curpage"))) > 0 Then

                            .LoadQuestion(Integer.Parse(CStr(Session("Curpage"))))
                            If String.IsNullOrEmpty(.Errormessage) Then
                                .LoadAnswerForQuestion()
                                InsertUpdateintoDataTable(objTestQAData)
                            End If
                        End If
                        ' Here button is the target page, so it becomes the new Curpage; e.g.
                        ' posting from Curpage 2 with button "3" saves page 2's rows, sets Curpage
                        ' to "3" and shows question 3.
                        Session("Curpage") = button
                        ' button is passed to LoadQuestion as it stands, so only a page number
                        ' value yields a question.
                        .LoadQuestion(button)
                        If String.IsNullOrEmpty(.Errormessage) Then
                            .LoadAnswerForQuestion()
                        End If
                    End With


                    ' The same view is rendered with the newly loaded question rather than
                    ' redirecting.
                    Return View(objTestQAData)

            End Select
        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If

    End Function

    ''' <summary>
    ''' Keeps a single DataTable in Session("data") holding one row per answer choice, grouped by
    ''' PageNo taken from SeqNo; when Session("data") is empty this call only creates and stores the
    ''' table, adding no rows for the current page.
    ''' </summary>
    Private Sub InsertUpdateintoDataTable(objTestQAData As TestQAData)
        '1.   if table doesn't exist, create it
        '2.   Insert data into table according to QType
        '3.   Saving to the data table into session

        If Session("data") Is Nothing Then
            'it is the first insert
            'create the schema
            Dim dtTestingData As New DataTable

            With dtTestingData
                ' Columns are added with no type, so each is a String column and values such as
                ' True or the page number are stored as text.
                .Columns.Add("PageNo")  'Equal to button click
                .Columns.Add("QuestionID")
                .Columns.Add("QuestionType")
                .Columns.Add("AnswerEntryID")
                .Columns.Add("AnswerText")
                .Columns.Add("IsSelected")

            End With
            Session("data") = dtTestingData
        Else
            ' If Session("data") holds anything other than a DataTable, nothing is recorded.
            If TypeOf Session("data") Is DataTable Then
                Dim dtTestingData As DataTable = Session("data")
                If dtTestingData.Rows.Count > 0 Then
                    ' Finds the rows stored earlier for this page, e.g. SeqNo 3 gives the filter
                    ' "PageNo=3"; when found they are removed and rewritten, so revisiting a page
                    ' replaces its answers instead of duplicating them.
                    Dim dtTestQADatarow() As DataRow = dtTestingData.Select(String.Format("PageNo={0}", objTestQAData.SeqNo))
                    If dtTestQADatarow.Length > 0 Then
                        'this is the case when a valid data row is found. 
                        'Let's start remove the corresponding rows in datatable first based on root question type
                        DeleteMatchedRows(dtTestingData, objTestQAData, dtTestQADatarow)
                        'Then insert the new answered rows
                        InsertIntoDataTable(dtTestingData, objTestQAData)
                    Else
                        InsertIntoDataTable(dtTestingData, objTestQAData)
                    End If
                Else
                    ' An empty table has nothing to match, so the rows go straight in.
                    InsertIntoDataTable(dtTestingData, objTestQAData)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes the rows for one question by QuestionType: type 1 adds two rows, type 2 one, types 3
    ''' and 4 four each, and any other type adds none; the counts must stay in step with
    ''' DeleteMatchedRows.
    ''' </summary>
    Private Sub InsertIntoDataTable(dtTestingData As DataTable, objTestQAData As TestQAData)
        With dtTestingData
            Select Case objTestQAData.QuestionType
                Case 1
                    ' For type 1, YesNo 1 marks the first answer entry selected and the second
                    ' not; any other value, e.g. 0, marks the second selected instead.
                    If objTestQAData.ProvidedAnswer.YesNo = 1 Then
                        Dim drNewRow As DataRow = .NewRow
                        drNewRow("PageNo") = objTestQAData.SeqNo
                        drNewRow("QuestionID") = objTestQAData.QuestionID
                        drNewRow("QuestionType") = objTestQAData.QuestionType
                        drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer1EntryID
                        drNewRow("AnswerText") = DBNull.Value
                        drNewRow("IsSelected") = True
                        dtTestingData.Rows.Add(drNewRow)
                        drNewRow = .NewRow
                        drNewRow("PageNo") = objTestQAData.SeqNo
                        drNewRow("QuestionID") = objTestQAData.QuestionID
                        drNewRow("QuestionType") = objTestQAData.QuestionType
                        drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer2EntryID
                        drNewRow("AnswerText") = DBNull.Value
                        drNewRow("IsSelected") = False
                        dtTestingData.Rows.Add(drNewRow)
                    Else
                        Dim drNewRow As DataRow = .NewRow
                        drNewRow("PageNo") = objTestQAData.SeqNo
                        drNewRow("QuestionID") = objTestQAData.QuestionID
                        drNewRow("QuestionType") = objTestQAData.QuestionType
                        drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer1EntryID
                        drNewRow("AnswerText") = DBNull.Value
                        drNewRow("IsSelected") = False
                        dtTestingData.Rows.Add(drNewRow)
                        drNewRow = .NewRow
                        drNewRow("PageNo") = objTestQAData.SeqNo
                        drNewRow("QuestionID") = objTestQAData.QuestionID
                        drNewRow("QuestionType") = objTestQAData.QuestionType
                        drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer2EntryID
                        drNewRow("AnswerText") = DBNull.Value
                        drNewRow("IsSelected") = True
                        dtTestingData.Rows.Add(drNewRow)
                    End If

                Case 2
                    ' Type 2 stores the typed short answer in AnswerText against the first answer
                    ' entry, always marked selected.
                    Dim drNewRow As DataRow = .NewRow
                    drNewRow("PageNo") = objTestQAData.SeqNo
                    drNewRow("QuestionID") = objTestQAData.QuestionID
                    drNewRow("QuestionType") = objTestQAData.QuestionType
                    drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer1EntryID
                    drNewRow("AnswerText") = objTestQAData.ProvidedAnswer.ShortAnswer
                    drNewRow("IsSelected") = True
                    dtTestingData.Rows.Add(drNewRow)

                Case 3
                    ' Type 3 is a single choice: MultipleChoiceSelectedAnswer 2 makes only the
                    ' Answer2 row True, and a value outside 1 to 4 leaves all four False.
                    For i As Integer = 1 To 4
                        Dim drNewRow As DataRow = .NewRow
                        drNewRow("PageNo") = objTestQAData.SeqNo
                        drNewRow("QuestionID") = objTestQAData.QuestionID
                        drNewRow("QuestionType") = objTestQAData.QuestionType
                        Select Case i
                            Case 1
                                drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer1EntryID
                                drNewRow("AnswerText") = DBNull.Value
                                If objTestQAData.ProvidedAnswer.MultipleChoiceSelectedAnswer = 1 Then
                                    drNewRow("IsSelected") = True
                                Else
                                    drNewRow("IsSelected") = False
                                End If
                            Case 2
                                drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer2EntryID
                                drNewRow("AnswerText") = DBNull.Value
                                If objTestQAData.ProvidedAnswer.MultipleChoiceSelectedAnswer = 2 Then
                                    drNewRow("IsSelected") = True
                                Else
                                    drNewRow("IsSelected") = False
                                End If
                            Case 3
                                drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer3EntryID
                                drNewRow("AnswerText") = DBNull.Value
                                If objTestQAData.ProvidedAnswer.MultipleChoiceSelectedAnswer = 3 Then
                                    drNewRow("IsSelected") = True
                                Else
                                    drNewRow("IsSelected") = False
                                End If
                            Case 4
                                drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer4EntryID
                                drNewRow("AnswerText") = DBNull.Value
                                If objTestQAData.ProvidedAnswer.MultipleChoiceSelectedAnswer = 4 Then
                                    drNewRow("IsSelected") = True
                                Else
                                    drNewRow("IsSelected") = False
                                End If
                        End Select
                        dtTestingData.Rows.Add(drNewRow)

                    Next
                Case 4 '4 MC


                    ' Type 4 takes each row's flag from the matching Choice n Correct property, so
                    ' any number of the four rows may be selected.
                    For i As Integer = 1 To 4
                        Dim drNewRow As DataRow = .NewRow
                        drNewRow("PageNo") = objTestQAData.SeqNo
                        drNewRow("QuestionID") = objTestQAData.QuestionID
                        drNewRow("QuestionType") = objTestQAData.QuestionType
                        Select Case i
                            Case 1
                                drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer1EntryID
                                drNewRow("AnswerText") = DBNull.Value
                                drNewRow("IsSelected") = objTestQAData.ProvidedAnswer.Choice1Correct
                            Case 2
                                drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer2EntryID
                                drNewRow("AnswerText") = DBNull.Value
                                drNewRow("IsSelected") = objTestQAData.ProvidedAnswer.Choice2Correct
                            Case 3
                                drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer3EntryID
                                drNewRow("AnswerText") = DBNull.Value
                                drNewRow("IsSelected") = objTestQAData.ProvidedAnswer.Choice3Correct
                            Case 4
                                drNewRow("AnswerEntryID") = objTestQAData.Answer.Answer4EntryID
                                drNewRow("AnswerText") = DBNull.Value
                                drNewRow("IsSelected") = objTestQAData.ProvidedAnswer.Choice4Correct
                        End Select
                        dtTestingData.Rows.Add(drNewRow)

                    Next
            End Select

        End With
        ' Stores the table back under Session("data") after every insert.
        Session("data") = dtTestingData

    End Sub

    ''' <summary>
    ''' Removes old rows by position in the matched array, taking 2, 1, 4 or 4 rows for types 1 to
    ''' 4, the same counts InsertIntoDataTable writes; fewer matched rows than that makes the
    ''' indexing throw IndexOutOfRangeException.
    ''' </summary>
    Private Sub DeleteMatchedRows(dtTestingData As DataTable, objTestQAData As TestQAData, dtTestQADatarow() As DataRow)
        With dtTestingData
            Select Case objTestQAData.QuestionType
                Case 1
                    '2 choices
                    .Rows.Remove(dtTestQADatarow(0))
                    .Rows.Remove(dtTestQADatarow(1))

                Case 2
                    '1 short answers
                    .Rows.Remove(dtTestQADatarow(0))
                Case 3
                    '4
                    .Rows.Remove(dtTestQADatarow(0))
                    .Rows.Remove(dtTestQADatarow(1))
                    .Rows.Remove(dtTestQADatarow(2))
                    .Rows.Remove(dtTestQADatarow(3))
                Case 4
                    '4
                    .Rows.Remove(dtTestQADatarow(0))
                    .Rows.Remove(dtTestQADatarow(1))
                    .Rows.Remove(dtTestQADatarow(2))
                    .Rows.Remove(dtTestQADatarow(3))
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Chooses the status message from whether Session("data") holds a DataTable and whether it has
    ''' rows, then renders with a new, empty TestQAData.
    ''' </summary>
    Function TestComplete() As ActionResult
        If general.AStudentLoggedIn() Then
            If Not Session("data") Is Nothing AndAlso TypeOf (Session("data")) Is DataTable Then
                If DirectCast(Session("data"), DataTable).Rows.Count > 0 Then
                    ViewBag.Result = "Answers have been received.  Please review and click submit"
                Else
                    ViewBag.Result = "Didn't receive your data OR it is lost"
                End If
            Else
                ViewBag.Result = "Didn't reeive your data"
            End If

            Dim objTestQAData = New TestQAData
            Return View(objTestQAData)
        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If

    End Function

    ''' <summary>
    ''' Final submit: the IDs come from Session, then SaveTest runs before
    ''' MarkTestCompletedbyStudent, so the IDs must be set before either call.
    ''' </summary>
    <HttpPost()>
    Function TestComplete(ByVal objTestQAData As TestQAData, ByVal button As String) As ActionResult
        If general.AStudentLoggedIn() Then
            With objTestQAData
                .TestID = Session("SelectedTest")
                .AssessmentID = Session("SelectedAssessment")
                .StudentID = Session("LoggedinStudentID")
                '1. insert data into DB
                .SaveTest()
                '2. Mark completed
                .MarkTestCompletedbyStudent()
            End With
            ' ViewBag is not kept in Session, so this flag still reaches the view after the
            ' session is cleared below.
            ViewBag.Submitted = True
            '3. Clear all sessions
            Session.Clear()
            ' Clear empties the session values at once, while Abandon ends the session after this
            ' request, so Session("data") and every stored ID are gone for any later request.
            Session.Abandon()
            Return View(objTestQAData)
        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If
    End Function
End Class
End Namespace
