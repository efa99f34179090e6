Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Text

Namespace Controllers
''' <summary>
''' Most actions check ATeacherLoggedIn, do their work and then redirect to Index. They leave their
''' results for the next request in TempData ("Script", "StatusMessage", "FilteredAList") or in the
''' Session keys that ClearViewDataButtonSessionVars resets.
''' </summary>
Public Class AssessmentBankController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Index needs the class, subject, school and grade-level session values to be positive after
    ''' LoadActiveIDs runs. Example: CurrentSubjectID of 0 sends the user to Welcome with the
    ''' profile message; a missing value makes Integer.Parse throw, and the Catch shows the same
    ''' message.
    ''' </summary>
    Function Index() As ActionResult
        If ATeacherLoggedIn() Then
            Try
                ''New 7/2/2019
                LoadActiveIDs()
                If Integer.Parse(Session("CurrentClassID")) > 0 AndAlso _
                        Integer.Parse(Session("CurrentSubjectID")) > 0 AndAlso _
                        Integer.Parse(Session("SchoolID")) > 0 AndAlso _
                        Integer.Parse(Session("GradeLevelID")) > 0 Then
                    Dim objAssessmentDataList As New List(Of AssessmentData)
                    Dim objAssessmentData As New AssessmentData
                    ' A filtered list left by the POST FilterAssessments takes precedence over the
                    ' full list. TempData entries are removed once read, so a later Index request
                    ' shows the full list again.
                    If TempData("FilteredAList") IsNot Nothing AndAlso TypeOf TempData("FilteredAList") Is List(Of AssessmentData) Then
                        objAssessmentDataList = TempData("FilteredAList")
                    Else
                        objAssessmentDataList = objAssessmentData.GetAssessmentsList()
                    End If

                    Return View(objAssessmentDataList)
                Else
                    TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting 
                        these first is required before using 'Assessment Bank' section.  Please click on 'Edit Profile' link on the right side menu
                        to set these things"
                    Return RedirectToAction("Index", "Welcome")
                End If
            Catch ex As Exception
                TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting 
                        these first is required before using 'Assessment Bank' section.  Please click on 'Edit Profile' link on the right side menu
                        to set these things"
                Return RedirectToAction("Index", "Welcome")
            End Try
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    ''' <summary>
    ''' The question table is built as HTML and handed to the next Index request as a script that
    ''' fills #dialog1 and opens it as a jQuery UI dialog.
    ''' </summary>
    Function ListQuestions(ByVal iAssessmentID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            Dim objAssessmentData As New AssessmentData
            objAssessmentData.AssessmentID = iAssessmentID
            Dim sbuilder As New StringBuilder
            With objAssessmentData
                ' GetNoofQuestions decides the branch: zero gives the "no questions yet" text,
                ' while a positive count paired with an empty list gives the error text instead.
                If .GetNoofQuestions > 0 Then
                    .LoadAssessmentInfo()
                    ViewBag.Assessmentname = .Assessmentname
                    Dim objQuestionDataList As New List(Of QuestionData)
                    objQuestionDataList = .GetQuestionsList
                    If objQuestionDataList.Count > 0 Then
                        sbuilder.Append("<table cellpadding=""2"" cellspacing=""2"">")
                        sbuilder.Append("<tr>")
                        sbuilder.Append("<td colspan=""2"" align=""center"">")
                        ' The assessment name and each question stem are HTML-encoded before being
                        ' placed in the table cells.
                        sbuilder.Append(String.Format("<strong>{0}</strong>", HttpUtility.HtmlEncode(objAssessmentData.Assessmentname)))
                        sbuilder.Append("</td>")
                        sbuilder.Append("</tr>")
                        For Each ques As QuestionData In objQuestionDataList
                            sbuilder.Append("<tr>")
                            sbuilder.Append("<td>")
                            sbuilder.Append(ques.QuestionID.ToString)
                            sbuilder.Append("</td>")
                            sbuilder.Append("<td>")
                            sbuilder.Append(HttpUtility.HtmlEncode(ques.QuestionStem))
                            sbuilder.Append("</td>")
                            sbuilder.Append("</tr>")
                        Next
                        sbuilder.Append("</table>")
                    Else
                        sbuilder.Append("Error getting list of questions in assessment")
                    End If
                Else
                    sbuilder.Append("There are no questions in this assessment yet")
                End If
            End With
            ' The whole markup is JavaScript-string-encoded so that quotes and line breaks cannot
            ' end the single-quoted literal passed to html().
            TempData("Script") = String.Format("<script>$('#dialog1').html('{0}');$('#dialog1').dialog();</script>", HttpUtility.JavaScriptStringEncode(sbuilder.ToString))
            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''this reduces the likelihood of user accidentally overwriting an assessment
    Function DuplicateAssessment(ByVal iAssessmentID As Integer) As ActionResult
        ' The question links are copied only when DuplicateAssessment leaves a positive
        ' AssessmentID_Duplicated, so a failed copy never receives links. An ID of 0 or less is
        ' rejected before any copy is attempted.
        If ATeacherLoggedIn() Then
            Dim objAssessmentData As New AssessmentData
            If iAssessmentID > 0 Then
                With objAssessmentData
                    .AssessmentID = iAssessmentID
                    .DuplicateAssessment()
                    If .AssessmentID_Duplicated > 0 Then
                        ''Now duplicate the assessment-question links....
                        .DuplicateAssessmentQuestionsLink()
                        TempData("StatusMessage") = "Successfully duplicated the selected assessment"
                    Else
                        TempData("StatusMessage") = "Could not duplicate this assessment"
                    End If
                End With
                Return RedirectToAction("Index", objAssessmentData)
            Else
                TempData("StatusMessage") = "Invalid assessment"
                Return RedirectToAction("Index", objAssessmentData)
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' TeacherID is taken from the session before the standards are loaded. Standards are read only
    ''' when the assessment has questions, and each one is HTML-encoded and placed on its own line.
    ''' </summary>
    Function ListofStandardsinAssessment(ByVal iAssessmentID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            Dim objAssessmentData As New AssessmentData
            objAssessmentData.AssessmentID = iAssessmentID
            Dim sbuilder As New StringBuilder
            With objAssessmentData
                .TeacherID = Session("LoggedinTeacherID")

                If .GetNoofQuestions > 0 Then
                    .LoadStandardsinAssessment()
                    If .StandardsList.Count > 0 Then
                        For Each sStandard As String In .StandardsList
                            sbuilder.Append(HttpUtility.HtmlEncode(sStandard) + "<br/>")
                        Next
                    Else
                        ' An empty standards list shows whatever LoadStandardsinAssessment left in
                        ' Errormessage.
                        sbuilder.Append(String.Format("<div>{0}</div>", .Errormessage))
                    End If

                Else
                    sbuilder.Append("<div>The standards contained in this assessment could not be determined because there are no questions in this assessment yet.</div>")
                End If
            End With
            ' This uses the same TempData("Script") handoff as ListQuestions, but targets
            ' #dialog2.
            TempData("Script") = String.Format("<script>$('#dialog2').html('{0}');$('#dialog2').dialog();</script>", HttpUtility.JavaScriptStringEncode(sbuilder.ToString))
            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' The assessment ID is kept in Session("AssessmentID") because the POST receives only a
    ''' TestData, and it reads the ID back from there.
    ''' </summary>
    Function AddtoTest(ByVal iAssessmentID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            Dim objTestData As New TestData
            Session("AssessmentID") = iAssessmentID
            objTestData.LoadTestsList()

            ''added 2/17/2020
            Dim objAssessmentData As New AssessmentData
            objAssessmentData.AssessmentID = iAssessmentID
            objAssessmentData.LoadAssessmentInfo()
            ViewBag.Assessmentname = objAssessmentData.Assessmentname

            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    <HttpPost> _
    Function AddtoTest(ByVal objTestData As TestData) As ActionResult
        If ATeacherLoggedIn() Then
            ' Integer.Parse throws if the GET never stored an ID in this session.
            Dim iAssessmentID As Integer = Integer.Parse(Session("AssessmentID"))
            If iAssessmentID > 0 Then
                Dim objAssessmentData As New AssessmentData
                objAssessmentData.AssessmentID = iAssessmentID
                With objAssessmentData

                    ''added 2/17/2020
                    .LoadAssessmentInfo()
                    ViewBag.Assessmentname = .Assessmentname
                    ' The checks run in a fixed order: first whether the assessment is already in
                    ' the chosen test, then whether it has questions. Example: an assessment with
                    ' 0 questions that is not yet in the test gets the "no questions" error and
                    ' AddtoTest is never called.
                    If Not .IsAssessmentInTest(objTestData.SelectedTest) Then
                        objTestData.TestID = objTestData.SelectedTest
                        If .GetNoofQuestions > 0 Then
                            .AddtoTest(objTestData.SelectedTest)
                            objTestData.Successmessage = "Assessment successfully added to selected test"
                        Else
                            objTestData.Errormessage = "This assessment has no questions in in yet and hence cannot be added to a test.  Please add some questions to the assessment first."
                        End If
                    Else
                        objTestData.Errormessage = "Assessment is already in selected test"
                    End If
                    ' The tests list is reloaded because the posted form does not carry its items.
                    objTestData.LoadTestsList()
                    Return View(objTestData)
                End With
            Else
                Return View()
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

#Region "All Assessment Code acting as QuestionAssessments.cshtml tab sub-view"
    ''' <summary>
    ''' The assessment is loaded, then loaded again for display, and the result is formatted as HTML
    ''' for #dialog. An empty Errormessage is taken as success.
    ''' </summary>
    Function AssessmentInfo(ByVal iAssessmentID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            Dim objAssessmentData As New AssessmentData
            objAssessmentData.AssessmentID = iAssessmentID
            objAssessmentData.LoadAssessmentInfo()

            objAssessmentData.LoadAssessmentInfoForDisplay()
            Dim sbuilder As New StringBuilder
            With objAssessmentData
                If String.IsNullOrEmpty(.Errormessage) Then
                    sbuilder.Append(String.Format("<strong>Assessment ID:</strong>{0}", .AssessmentID.ToString + "<br/>"))
                    sbuilder.Append(String.Format("<strong>Assessment name:</strong>{0}", HttpUtility.HtmlEncode(.Assessmentname) + "<br/>"))
                    sbuilder.Append(String.Format("<strong>Description:</strong>{0}", HttpUtility.HtmlEncode(.Description) + "<br/>"))
                    sbuilder.Append(String.Format("<strong>Number of questions:</strong>{0}", .NoQuestions.ToString + "<br/>"))
                    ' Date.Parse throws FormatException if CreateDate is not text that parses as a
                    ' date.
                    sbuilder.Append(String.Format("<strong>Created on:</strong>{0}", Date.Parse(.CreateDate).ToShortDateString) + "<br/>")
                Else
                    sbuilder.Append(String.Format("<div>{0}</div>", .Errormessage))
                End If
            End With
            TempData("Script") = String.Format("<script>$('#dialog').html('{0}');$('#dialog').dialog();</script>", HttpUtility.JavaScriptStringEncode(sbuilder.ToString))
            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Function CreateAssessment() As ActionResult
        If ATeacherLoggedIn() Then
            Dim objAssessmentData As New AssessmentData
            Return View(objAssessmentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' The teacher is loaded from Session("LoggedinTeacherID") and passed to AddAssessment. A True
    ''' result redirects to the bank; False redisplays the form with the posted values.
    ''' </summary>
    <HttpPost> _
    Function CreateAssessment(ByVal objAssessmentData As AssessmentData) As ActionResult
        If ATeacherLoggedIn() Then
            Dim errormessage As String = ""
            ''Add details of teacher who added it (for security reasons)
            Dim objTeacherData As New TeacherData
            objTeacherData.TeacherID = Session("LoggedinTeacherID")
            objTeacherData.LoadTeacherInfo()

            If objAssessmentData.AddAssessment(objTeacherData) Then
                Return RedirectToAction("Index", "AssessmentBank")
            Else
                ViewBag.StatusMessage = errormessage
                Return View(objAssessmentData)
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' The filter form needs six lists, all loaded for the logged-in teacher.
    ''' </summary>
    Function FilterAssessments() As ActionResult
        If ATeacherLoggedIn() Then
            Dim objFilterData As New FilterData With {.TeacherID = Session("LoggedinTeacherID")}
            With objFilterData
                .LoadFilterTypes()
                .LoadQuestionTypes()
                .LoadClasses()
                .LoadSubjects()
                .LoadGradeLevels()
                .LoadQuestionIDs()
            End With
            Return View(objFilterData)

        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    <HttpPost> _
    Function FilterAssessments(ByVal objFilterData As FilterData) As ActionResult
        If ATeacherLoggedIn() Then
            Dim objAssessmentData As New AssessmentData

            ' SelectedFilter picks which posted value is passed on, and its own number is passed
            ' as the first argument. Example: filter 3 with SelectedGradelevel 5 calls
            ' GetFilteredAssessmentsList(3, 5, False, 0). Any other filter value stores nothing,
            ' so Index shows the full list.
            Select Case objFilterData.SelectedFilter
                Case 1  ''Filtering by Class
                    ''Pass the list to a global TempData variable that Index() can access (Index is the 'Main' 
                    ''system view)
                    TempData("FilteredAList") = objAssessmentData.GetFilteredAssessmentsList(1, objFilterData.SelectedClass, False, 0)
                Case 2  ''Filtering by Subject
                    TempData("FilteredAList") = objAssessmentData.GetFilteredAssessmentsList(2, objFilterData.SelectedSubject, False, 0)
                Case 3  ''Filtering by GradeLevel
                    TempData("FilteredAList") = objAssessmentData.GetFilteredAssessmentsList(3, objFilterData.SelectedGradelevel, False, 0)
                Case 4  ''Filtering by Question Type
                    TempData("FilteredAList") = objAssessmentData.GetFilteredAssessmentsList(4, objFilterData.SelectedQType, False, 0)
                Case 5  ''Filtering by Question ID
                    TempData("FilteredAList") = objAssessmentData.GetFilteredAssessmentsList(5, objFilterData.SelectedQID, False, 0)
            End Select
            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' This only redirects, so Index shows the full list unless a filtered list is still waiting in
    ''' TempData.
    ''' </summary>
    Function FetchAssessmentsList() As ActionResult
        If ATeacherLoggedIn() Then
            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    ''' <summary>
    ''' An assessment that still has questions is not removed; the user is told to remove the
    ''' questions first. An ID of 0 or less is skipped silently.
    ''' </summary>
    Function RemoveAssessments(ByVal iAssessmentID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            ClearViewDataButtonSessionVars()

            ''Don't delete if there are already questions within it.
            If AssessmentHasQuestions(iAssessmentID) = False Then
                Dim objAssessmentData As New AssessmentData
                If iAssessmentID > 0 Then
                    objAssessmentData.AssessmentID = iAssessmentID
                    objAssessmentData.RemoveAssessment()
                End If
                Return RedirectToAction("Index")
            Else
                TempData("StatusMessage") = "This assessments already has questions added to it.  Please remove those questions first before deleting the assessment"
                Return RedirectToAction("Index")
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' The answer comes from the count of the list returned by GetQuestionsList, not from
    ''' GetNoofQuestions.
    ''' </summary>
    Private Function AssessmentHasQuestions(ByVal iAssessmentID As Integer) As Boolean
        Dim objQuestionDataList As New List(Of QuestionData)
        Dim objAssessmentData As New AssessmentData
        objAssessmentData.AssessmentID = iAssessmentID
        objQuestionDataList = objAssessmentData.GetQuestionsList()
        If objQuestionDataList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''this basically is also CreateAssessment().  The difference is that it's doing
    ''creating from scratch for new assessment, and here we are just updating existing
    Function UpdateAssessment(ByVal iAssessmentID As Integer) As ActionResult
        ' The ID is stored in Session("AssessmentID") so the POST knows which assessment to
        ' update, since the posted model's own ID is overwritten from the session.
        If ATeacherLoggedIn() Then
            ClearViewDataButtonSessionVars()
            Dim objAssessmentData As New AssessmentData
            objAssessmentData.AssessmentID = iAssessmentID
            objAssessmentData.LoadAssessmentInfo()
            Session("AssessmentID") = iAssessmentID
            Return View(objAssessmentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    <HttpPost> _
    Function UpdateAssessment(ByVal objAssessmentData As AssessmentData) As ActionResult
        If ATeacherLoggedIn() Then
            Dim iAssessmentID As Integer = Integer.Parse(Session("AssessmentID"))
            ' Both name and description must be non-empty; otherwise the view is returned with no
            ' model and nothing is saved.
            If (Not String.IsNullOrEmpty(objAssessmentData.Assessmentname)) AndAlso _
                (Not String.IsNullOrEmpty(objAssessmentData.Description)) Then
                objAssessmentData.AssessmentID = iAssessmentID
                objAssessmentData.UpdateAssessment()
                ' An empty Errormessage after UpdateAssessment means success, and Successmessage
                ' is shown instead.
                If String.IsNullOrEmpty(objAssessmentData.Errormessage) Then
                    TempData("StatusMessage") = objAssessmentData.Successmessage
                Else
                    TempData("StatusMessage") = objAssessmentData.Errormessage
                End If
                Return RedirectToAction("Index")
            Else
                Return View()
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' The other view-data keys are cleared first, so Index holds only this assessment's info in
    ''' Session("AssessmentData").
    ''' </summary>
    Function ViewData1(ByVal iAssessmentID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            ClearViewDataButtonSessionVars()
            Dim objAssessmentData As New AssessmentData
            objAssessmentData.AssessmentID = iAssessmentID
            objAssessmentData.LoadAssessmentInfo()
            Session("AssessmentData") = objAssessmentData
            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Only StudentsList is cleared here. AssessmentData and QuestionsList are then replaced, while
    ''' Questionstem and AnswersList keep any earlier values.
    ''' </summary>
    Function ViewQuestions(ByVal iAssessmentID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            ''First, clear all global session variables that hold lists of other data
            Session("StudentsList") = Nothing

            ''first load the assessmentdata
            Dim objAssessmentData As New AssessmentData
            objAssessmentData.AssessmentID = iAssessmentID
            objAssessmentData.LoadAssessmentInfo()


            Session("AssessmentData") = objAssessmentData

            ''load the list of questions in the assessment
            objAssessmentData.LoadQuestionsList()
            Session("QuestionsList") = objAssessmentData.ListofQuestions

            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' The question's stem and its answers prepared for display are placed in session for Index;
    ''' the student list is dropped so it does not show alongside them.
    ''' </summary>
    Function ViewAnswers(ByVal iQuestionID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            ''First, clear session variables that may hold data that conflicts while displaying
            ''questions and answer options
            Session("StudentsList") = Nothing
            Dim objQuestionData As New QuestionData
            objQuestionData.QuestionID = iQuestionID
            objQuestionData.LoadQuestionInfo()

            ''added 7/29/2019. ''added 8/22/2019
            objQuestionData.LoadAnswersForDisplay1()

            ''now set the session variables that will be displayed on page
            Session("Questionstem") = objQuestionData.QuestionStem

            Session("AnswersList") = objQuestionData.AnswersListforDisplay1

            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''NB. In this implementation, users can view lists of students from here, but not 
    ''view a particular student's test results for the assessment, like you can for question
    Function ViewStudents(iAssessmentID As Integer) As ActionResult
        ' Every student from GetAllStudentsInfoList goes into Session("StudentsList"), and the
        ' question and answer keys are emptied so only the student list remains for Index.
        ClearViewDataButtonSessionVars()
        Dim objStudentData As New StudentData
        Dim objStudentsData As List(Of StudentData) = objStudentData.GetAllStudentsInfoList()
        Session("StudentsList") = objStudentsData

        ''clear other session variables from other data lists 8/31/2019
        Session("QuestionsList") = Nothing
        Session("Questionstem") = Nothing
        Session("AnswersList") = Nothing

        Return RedirectToAction("Index")
    End Function


    Function ViewStudentAssessmentQAs(ByVal iStudentID As Integer) As ActionResult
        Return RedirectToAction("Index")
    End Function

    ''' <summary>
    ''' These five keys are the ones ViewData1, ViewQuestions, ViewAnswers and ViewStudents fill;
    ''' clearing them before a fill keeps one panel's data from showing with another's.
    ''' </summary>
    Private Sub ClearViewDataButtonSessionVars()
        Session("StudentsList") = Nothing
        Session("AssessmentData") = Nothing
        Session("QuestionsList") = Nothing
        Session("Questionstem") = Nothing
        Session("AnswersList") = Nothing
    End Sub

    Function GetAssessmentInfo(iAssessmentID As Integer) As JsonResult
        Return Json("This feature is not yet implemented", JsonRequestBehavior.AllowGet)
    End Function

#End Region
End Class
End Namespace
