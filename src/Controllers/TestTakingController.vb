Imports System.Web.Mvc

Namespace Controllers
''' <summary>
''' Student-facing test flow: choose a test and enter its code, start it, page through questions,
''' and leave. Every action except LeaveTest first calls AStudentLoggedIn. When that fails, it puts
''' LoginPageFor and PostLoginDestination into TempData so the Login controller can show the student
''' form and send the student back to Preliminaries afterwards.
''' </summary>
Public Class TestTakingController
    Inherits System.Web.Mvc.Controller

    ' GET: TestTaking
    Function Index() As ActionResult

        ' Index is only an entry point. A logged-in student goes straight to Preliminaries, so no
        ' view of its own is rendered.
        If AStudentLoggedIn() Then
            Return RedirectToAction("Preliminaries")

        Else

            ' TempData lasts for one following request, so these two values reach the Login action
            ' across the redirect and are then dropped.
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If
    End Function

    Function Preliminaries() As ActionResult
        If AStudentLoggedIn() Then
            ' A fresh model only needs the list of tests for this student; assessments are loaded
            ' after a test has been picked and posted back.
            Dim objTestQAData As New TestQAData

            objTestQAData.LoadTestsforStudent()
            Return View(objTestQAData)
        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If
    End Function

    <HttpPost()>
    Function Preliminaries(ByVal objTestQAData As TestQAData) As ActionResult
        If AStudentLoggedIn() Then

            ' TestID is copied from SelectedTest before LoadTestInfo, so the stored test code for
            ' the chosen test is available for the comparison below.
            With objTestQAData
                .TestID = .SelectedTest
                .StudentID = Session("LoggedinStudentID")
                .LoadTestInfo()

                'If it has actually selected a test by clicking on the test
                If .SelectedTest > 0 Then
                    'Check test no input..if it's empty
                    If Not String.IsNullOrEmpty(.TestNoEntered.TestNo) Then
                        'Explicitly check if the passcode entered by student is the one stored for the test
                        If String.Compare(.TestNoEntered.TestNo, .TestNo.TestNo) = 0 Then
                            ' String.Compare with no options is case-sensitive, so a code matching
                            ' the stored one except for letter case goes to the "not valid"
                            ' branch.
                            If Not .EnteredTestNoExpiredORDeactivaed() Then
                                .TestNoValid = True
                                ' The student leaves this page only when the code is valid, not
                                ' expired or deactivated, and an assessment is selected. A valid
                                ' code with no assessment yet falls through and redisplays the
                                ' page with TestNoValid set, so the student can pick an assessment
                                ' on the next post.
                                If .SelectedAssessment > 0 Then         'Now check if an ASSESSMENT has actually been selected by clicking on it
                                    'We are done here..send the data to the session controller/view
                                    TempData("TestQAData") = objTestQAData
                                    Return RedirectToAction("Index", "TestSession")

                                End If
                            Else
                                ViewBag.StatusMessage = "The entered test code appears deactivated or expired.  Please ask for new code from your teacher"
                                .TestNoValid = False
                            End If
                        Else
                            ViewBag.StatusMessage = "The entered test code is not valid.  Please verify from your teacher"
                            .TestNoValid = False
                        End If

                    Else  'it's empty
                        ' An empty code sets no status message; the page is simply shown again.
                        .TestNoValid = False
                    End If
                End If

                ' The dropdown lists are not part of the posted form, so they are rebuilt on every
                ' redisplay, whichever branch ran above.
                .LoadTestsforStudent()
                .LoadAssessmentsforTest()
            End With

            Return View(objTestQAData)

        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If

    End Function
    Function TestStart() As ActionResult
        If AStudentLoggedIn() Then
            ' These are defaults for the question window. qEnd is replaced below by the real
            ' question count once the model is available.
            Session("qStart") = 1
            Session("qEnd") = 10
            ' Both a missing TempData entry and an object of another type send the student back to
            ' Preliminaries.
            If Not TempData("TestQAData") Is Nothing Then
                If TypeOf TempData("TestQAData") Is TestQAData Then
                    Dim objTestQAData As TestQAData = TempData("TestQAData")
                    With objTestQAData

                        .TestID = .SelectedTest
                        .AssessmentID = .SelectedAssessment
                        .StudentID = Session("LoggedinStudentID")
                        .LoadTestInfo()
                        .LoadAssessmentInfo()
                        .LoadQuestionsDataForAssessment()
                        ' qEnd becomes the total number of questions, for example 7 for a
                        ' seven-question assessment, rather than the default 10.
                        Session("qEnd") = .lstQAs.Count

                        ' The first question is always shown first. Its saved answer is loaded
                        ' only when LoadQuestion left Errormessage empty.
                        .LoadQuestion(1)
                        If String.IsNullOrEmpty(.Errormessage) Then
                            .LoadAnswerForQuestion()
                        End If
                    End With
                    ' CurrentS and CurrentE keep a copy of the window so the page-number post in
                    ' TestPage can restore qstart and qEnd.
                    Session("CurrentS") = Session("qStart")
                    Session("CurrentE") = Session("qEnd")
                    ' TestPage's GET reads this session copy; it is the only place the GET action
                    ' gets its model from.
                    Session("TestQAData") = objTestQAData
                    Return View("TestPage", objTestQAData)
                Else
                    Return RedirectToAction("Preliminaries")
                End If

            Else
                Return RedirectToAction("Preliminaries")

            End If
        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If
    End Function

    <HttpPost()>
    Function TestStart(ByVal objTestQAData As TestQAData) As ActionResult
        If AStudentLoggedIn() Then

            ' Unlike the GET version, qEnd stays at 10 and the question list is not loaded. The
            ' test and assessment IDs come from session keys, not from the posted model.
            Session("qStart") = 1
            Session("qEnd") = 10
            Session("CurrentS") = Session("qstart")
            Session("CurrentE") = Session("qEnd")

            With objTestQAData
                .TestID = Session("SelectedTest")
                .AssessmentID = Session("SelectedAssessment")
                .StudentID = Session("LoggedinStudentID")
                .LoadTestInfo()
                .LoadAssessmentInfo()

                .LoadQuestion(1)
                If String.IsNullOrEmpty(.Errormessage) Then
                    .LoadAnswerForQuestion()
                End If
            End With

            Session("TestQAData") = objTestQAData
            Return View("TestPage", objTestQAData)
        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If
    End Function

    Function TestPage() As ActionResult
        If AStudentLoggedIn() Then
            Dim oTestQA As TestQAData = Session("TestQAData")
            If oTestQA Is Nothing Then Return RedirectToAction("Preliminaries")

            ' A "button" value takes priority over "page"; a request carrying both only moves the
            ' window.
            If Not Request("button") Is Nothing Then
                Select Case Request("button").ToString.ToLower
                    Case "prev"
                        If Session("qStart") <> 1 Then
                            Session("qstart") -= 10
                        End If
                        ' Example with TotalQuestions = 25 and qStart = 21: Prev sets qstart to 11
                        ' and qEnd to Min(20, 25) = 20. When qStart is already 1, qstart is left
                        ' unchanged and only qEnd is recomputed.
                        Session("qEnd") = Math.Min(Session("qstart") + 9, Session("TotalQuestions"))
                    Case "next"
                        ' The window advances only if its new start would still be a valid
                        ' question. With 25 questions, 11 moves to 21 and qEnd becomes Min(30, 25)
                        ' = 25; at 21, 31 > 25, so the window stays.
                        If Session("qStart") + 10 <= Session("TotalQuestions") Then Session("qstart") += 10
                        Session("qEnd") = Math.Min(Session("qstart") + 9, Session("TotalQuestions"))

                End Select

                Session("CurrentS") = Session("qstart")
                Session("CurrentE") = Session("qEnd")

            ElseIf Not Request("page") Is Nothing Then
                ' Integer.Parse throws on a non-numeric page value; there is no handling for that
                ' here.
                Dim iPageNo As Integer = Integer.Parse(Request("page"))
                With oTestQA
                    ' Loading a question mutates the session-held model in place, so the chosen
                    ' question persists for later requests.
                    .LoadQuestion(iPageNo)
                    If String.IsNullOrEmpty(.Errormessage) Then
                        .LoadAnswerForQuestion()
                    End If
                End With

            End If

            Return View(oTestQA)
        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If
    End Function

    <HttpPost()>
    Function TestPage(ByVal objTestQAData As TestQAData) As ActionResult

        If AStudentLoggedIn() Then
            If Not Request("button") Is Nothing Then
                Select Case Request("button").ToString.ToLower
                    Case "prev"
                        If Session("qStart") <> 1 Then
                            Session("qstart") -= 10
                        End If
                        Session("qEnd") = Math.Min(Session("qstart") + 9, Session("TotalQuestions"))
                    Case "next"
                        If Session("qStart") + 10 <= Session("TotalQuestions") Then Session("qstart") += 10
                        Session("qEnd") = Math.Min(Session("qstart") + 9, Session("TotalQuestions"))
                End Select

                Session("CurrentS") = Session("qstart")
                Session("CurrentE") = Session("qEnd")

            ElseIf Not Request("page") Is Nothing Then
                ' Restores the window saved by the last button move or by TestStart, so jumping to
                ' a question keeps the current range of page links.
                Session("qstart") = Session("CurrentS")
                Session("qEnd") = Session("CurrentE")

                Dim iPageNo As Integer = Integer.Parse(Request("page"))
                With objTestQAData
                    ' The posted model does not carry the assessment ID, so it is taken from the
                    ' session before the question lookup.
                    .AssessmentID = Session("SelectedAssessment")
                    .LoadQuestion(iPageNo)
                    If String.IsNullOrEmpty(.Errormessage) Then
                        .LoadAnswerForQuestion()
                    End If
                End With
                Return View(objTestQAData)

            End If

            ' This return is reached only by the button path or a post with neither field, and it
            ' renders the view without a model.
            Return View()

        Else
            TempData("LoginPageFor") = "STUDENTS"
            TempData("PostLoginDestination") = "TestTaking/Preliminaries"
            Return RedirectToAction("Index", "Login")
        End If

    End Function

    Public Function LeaveTest() As ActionResult
        ' Only the student ID is cleared. Other session keys such as TestQAData and the window
        ' values remain, but AStudentLoggedIn-guarded actions now send the student to Login.
        Session("LoggedinStudentID") = Nothing

        Return RedirectToAction("Index", "Home")
    End Function
End Class
End Namespace
