Imports System.IO
Imports System.Web.Mvc
Namespace Controllers
Public Class QuestionBankController
    Inherits System.Web.Mvc.Controller

    'GET: QuestionBank
    Function Index() As ActionResult
        If (general.ATeacherLoggedIn = True) Then
            Try
                general.LoadActiveIDs()
                If Integer.Parse(Session("CurrentClassID")) > 0 AndAlso Integer.Parse(Session("CurrentSubjectID")) > 0 AndAlso Integer.Parse(Session("SchoolID")) > 0 AndAlso Integer.Parse(Session("GradeLevelID")) > 0 Then
                    'Before this View was being shown, the ATeacherLoggedIn may have been called to see if teacher is logged in or not
                    'Therefore, if user clicked on panel button to toggle the entry/filter list then the first time View is shown as a result 
                    'of Session("CreateQuestionShowPanel"), it will be with Entry/filter panel True/False whatever it is set at the time by user
                    'However, if user selects question list, question ata gets loaded and the View is returned (see below) and reloaded which
                    'calls ATeacherLoggedIn() again, which checks to see if Session("PanelButtonclicked") is nothing which is true at this point
                    'thus Session("CreateQuestionShowPanel") is toggled back to default which is show panel.  This is definitely not desired.  If
                    'user likes to have panel not displayed, each time they select a question from list, it will switch panel button back to default
                    'which in this App is display panel.  Therefore, we have to block ATeacherLoggedIn() method from running for 2nd time(after
                    'the initial display of entire page) a question is clicked providing the value to ViewData
                    If Session("PanelButtonclicked") Is Nothing Then
                        'Default Page load display Entry panel by setting up Class/Subject etc.. dropdowns.  
                        'This is true when Page gets first loaded and also when user comes back to this page
                        'This Page can also get loaded when user clicks to see the Filtered Question or the entire list
                        Session.Item("CreateQuestionShowPanel") = True
                        Dim objQuestions As New QuestionData
                        general.LoadQuestionBankLists(objQuestions)
                        Session("QuestionsData") = objQuestions
                        Session("PanelButtonclicked") = Nothing
                    End If
                    'Note  that, when we get back to here, oQuestionData is completely loaded with selections and lists
                    'of appropriate dropdowns.  
                    'Here we handle the Question list differently.  This is basically for display of what gets loaded
                    'when page first loads, when filtered list needs to be displayed instead or when page gets refreshed
                    If TempData("FilteredQList") Is Nothing Then
                        'Default list load and Refresh page call this branch
                        Dim objQuestions As New QuestionData
                        With objQuestions
                            .TeacherID = Session("LoggedinTeacherID")
                            'Yea, we got the question count also even for the total list
                            Session("TotalQuestionsCnt") = .GetQuestionsCount
                            'If user clicks on question list button (up/down/top/bottom), this routine does it all for us
                            ' right here.  It also reloads and shows appropriate List.
                            .LoadQuestion5AtATime(1)
                        End With
                        Return View(objQuestions.QuestionsList)
                    Else
                        'Control comes here only when a filtered list has to be displayed
                        'Here we are going to pass a particular filtered list from FilterData.aspx page
                        'To Index from QuestionBank controller
                        Dim lstQuestions = DirectCast(TempData("FilteredQList"), List(Of QuestionData))
                        Return View(lstQuestions)
                    End If
                Else
                    TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting 
                        these first is required before using 'Question Bank' section.  Please click on 'Edit Profile' link on the right side menu
                        to set these things"
                    Return RedirectToAction("Index", "Welcome")
                End If
            Catch ex As Exception
                TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting 
                        these first is required before using 'Question Bank' section.  Please click on 'Edit Profile' link on the right side menu
                        to set these things"
                Return RedirectToAction("Index", "Welcome")
            End Try
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    'Different posts to this page come from it's calling page.  FilterData.aspx page filters data and redircts to this page.  However, 5 at a
    'time list can be called from here itself.
    <HttpPost>
    Function Index(lstQAs As QuestionData, button As String) As ActionResult
        Dim objQuestions As New QuestionData
        With objQuestions
            .TeacherID = Session("LoggedinTeacherID")
            'Yea, we got the question count also even for the total list
            Session("TotalQuestionsCnt") = .GetQuestionsCount
            'If user clicks on question list button (up/down/top/bottom), this routine does it all for us
            ' right here.  It also reloads and shows appropriate List.
            .LoadQuestion5AtATime(button)
        End With
        Return View(objQuestions.QuestionsList)
    End Function
    Function TrashQuestionAnswers(ID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            Dim oQuestionData As New QuestionData
            If ID > 0 Then
                general.LoadQuestionBankLists(oQuestionData)
                oQuestionData.QuestionID = ID
                oQuestionData.RemoveQuestion()
                oQuestionData.RemoveAnswers()
                TempData("Message") = "Successfully removed the question And answers"
                Return RedirectToAction("Index")
            Else
                Return View()
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    Function DuplicateQuestion(ID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            Dim oQuestionData As New QuestionData
            If ID > 0 Then
                general.LoadQuestionBankLists(oQuestionData)
                oQuestionData.QuestionID = ID
                oQuestionData.DuplicateQuestion()
                'Duplicated QID is stored in QuestionID_Duplicated
                oQuestionData.DuplicateAnswers(oQuestionData.QuestionID_Duplicated)
                TempData("Message") = "Successfully duplicated the selected question"
                Return RedirectToAction("Index")
            Else
                Return RedirectToAction("Index", "QuestionBank", oQuestionData)
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    'These are getting values from the link in Index.  This routine is only for display purpose
    Function AddtoAssessment(ID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            Dim oQuestionData As New QuestionData With {.QuestionID = ID}
            'Even though I could have passed TeacherID as parameter to LoadAssessmentsForTeacher, storing in Session is most useful for multi tasking which Client wants. 
            oQuestionData.TeacherID = Session("LoggedinTeacherID")
            Session("QuestionID") = ID
            oQuestionData.LoadAssessmentsForTeacher()
            ViewBag.Question = GetQuestionStem(ID)
            Return View(oQuestionData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost>
    Function AddtoAssessment(objQuestionData As QuestionData) As ActionResult
        If ATeacherLoggedIn() Then
            Dim iQuestionID As Integer = Integer.Parse(Session("QuestionID"))

            If objQuestionData.SelectedAssessment > 0 AndAlso iQuestionID > 0 Then
                general.LoadQuestionBankLists(objQuestionData)
                objQuestionData.QuestionID = iQuestionID
                'This checks to see if the question is already in the assessment or not
                If Not objQuestionData.AlreadyInAssessment Then
                    objQuestionData.AddtoAssessment()
                    TempData("Message") = "Question has been added to assessment"
                Else
                    TempData("Message") = "Question is already there in assessment"
                End If
                Return RedirectToAction("Index")
            Else
                Return View()
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    Function EditQuestion(ID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            Dim oQuestionData As New QuestionData With {.QuestionID = ID}
            Session("QuestionID") = ID
            oQuestionData.LoadAssessments()
            general.LoadQuestionBankLists(oQuestionData)
            ViewBag.Question = GetQuestionStem(ID)
            Return View(oQuestionData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost>
    Function EditQuestion(objQuestionData As QuestionData) As ActionResult
        If ATeacherLoggedIn() Then
            'Remember one thing Really important.  After all our hard work to populate before this 
            'thing with sending form values and events between controllers, if on the First page from 
            'which this get called, we don't use form at all and everything is right there.  Don't bother with
            'sending values through Controller actions.  If we use big object like here, basically it takes 
            'whatever is needed from form or from code must patiently sent and back between chain of actions
            Dim iQuestionID As Integer = Integer.Parse(Session("QuestionID"))
            If objQuestionData.QuestionStem_Updated <> "" AndAlso iQuestionID > 0 Then
                objQuestionData.QuestionID = iQuestionID
                objQuestionData.New_UpdateQuestion()
                Return RedirectToAction("Index")
            Else
                Return View()
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    Function CreateQuestion() As ActionResult
        If ATeacherLoggedIn() Then
            If LoadActiveIDs() = False Then
                ViewBag.Script = "<script>alert('Active CLASS AND SUBJECT must be set. Go to Profile page to do that');</script>"
            End If
            Dim objQuestionData As New QuestionData
            general.LoadQuestionBankLists(objQuestionData)
            Return View(objQuestionData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost>
    Function CreateQuestion(objQuestionData As QuestionData) As ActionResult
        If ATeacherLoggedIn() Then
            Dim strStatusMessage As String = ""
            Dim objTeacherData As New TeacherData With {.TeacherID = Session("LoggedinTeacherID")}
            objTeacherData.LoadTeacherInfo()
            If objQuestionData.AddQuestion(objTeacherData) Then
                objQuestionData.AddAnswer()
                TempData("Message") = objQuestionData.ErrorMessage
                general.LoadQuestionBankLists(objQuestionData)
                Return RedirectToAction("Index")
            Else
                ViewBag.StatusMessage = strStatusMessage
                general.LoadQuestionBankLists(objQuestionData)
                Return View(objQuestionData)
            End If
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    Function FilterQuestion() As ActionResult
        If ATeacherLoggedIn() Then
            Dim objFilterData As New FilterData With {.TeacherID = Session("LoggedinTeacherID")}
            objFilterData.LoadFilterTypes()
            objFilterData.LoadQuestionTypes()
            objFilterData.LoadClasses()
            objFilterData.LoadSubjects()
            objFilterData.LoadGradeLevels()
            objFilterData.LoadQuestionIDs()
            objFilterData.LoadStandards()
            Return View(objFilterData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost>
    Function FilterQuestion(objFilterData As FilterData) As ActionResult
        If ATeacherLoggedIn() Then
            Dim objQuestionData As New QuestionData

            Select Case objFilterData.SelectedFilter
                Case 1
                    TempData("FilteredQList") = objQuestionData.GetFilteredQuestionsList(1, objFilterData.SelectedClass, False, 0)
                Case 2
                    TempData("FilteredQList") = objQuestionData.GetFilteredQuestionsList(2, objFilterData.SelectedSubject, False, 0)
                Case 3
                    TempData("FilteredQList") = objQuestionData.GetFilteredQuestionsList(3, objFilterData.SelectedGradelevel, False, 0)
                Case 4
                    TempData("FilteredQList") = objQuestionData.GetFilteredQuestionsList(4, objFilterData.SelectedQType, False, 0)
                Case 5
                    TempData("FilteredQList") = objQuestionData.GetFilteredQuestionsList(5, objFilterData.SelectedQID, False, 0)
                Case 6
                    TempData("FilteredQList") = objQuestionData.GetFilteredQuestionsList(6, objFilterData.SelectedStandard, False, 0)
            End Select
            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    ' GET: /QuestionBank/NewList
    ' BulkUploadQAs comes here after an upload: the teacher's question list
    Function NewList() As ActionResult
        If ATeacherLoggedIn() Then
            Return RedirectToAction("Index")
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    Function BulkUploadQAs() As ActionResult
        If ATeacherLoggedIn() Then
            Return View()
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost>
    Function BulkUploadQAs(lstQAs As List(Of BulkLoadQuestionAnswers)) As ActionResult
        If Session("lstQAs") IsNot Nothing Then
            Dim lstUploadQAs = DirectCast(Session("lstQAs"), List(Of BulkLoadQuestionAnswers))
            If lstUploadQAs.Count > 0 Then
                Dim objTeacherData As New TeacherData With {.TeacherID = Integer.Parse(Session("LoggedinTeacherID"))}
                objTeacherData.LoadTeacherInfo()
                For Each BQA In lstUploadQAs
                    BQA.TeacherID = objTeacherData.TeacherID
                    BQA.ClassID = objTeacherData.CurrentClassID
                    BQA.SubjectID = objTeacherData.CurrentSubjectID
                    BQA.GradeLevelID = objTeacherData.GradeLevelID
                    BQA.SaveQuestionAnswer()
                Next
                ViewBag.Statusmessage = "Uploaded successfully"
                Session("lstQAs") = Nothing
                Return RedirectToAction("NewList")
            Else
                ViewBag.Statusmessage = "Nothing to upload.  Questions/Answers list empty"
                Session("lstQAs") = Nothing
                Return View()
            End If
        Else
            ViewBag.Statusmessage = "Upload error"
            Session("lstQAs") = Nothing
            Return View()
        End If
    End Function
    Function ImportExcel() As ActionResult
        If ATeacherLoggedIn() Then
            Return View()
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost>
    <ActionName("ImportExcel")>
    Function ImportExcel1() As ActionResult
        If ATeacherLoggedIn() Then
            Dim objBulkLoadQAs As New BulkLoadQuestionAnswers
            If Request.Files("FileUpload1").ContentLength > 0 Then
                Dim fileExtension As String = System.IO.Path.GetExtension(Request.Files("FileUpload1").FileName).ToLower()
                Dim excel_connection_string As String = ""

                'This array holds the different kind of file 
                Dim allowedExtensions() As String = {".xls", ".xlsx", ".csv"}

                'save the file to server path
                Dim fileLocation As String = String.Format("{0}/{1}", Server.MapPath("~/Content/Uploads"), System.IO.Path.GetFileName(Request.Files("FileUpload1").FileName))
                'create directory "Uploads" if it doesn't exist
                If Not Directory.Exists(fileLocation) Then
                    Directory.CreateDirectory(Server.MapPath("~/Content/Uploads"))
                End If
                'Now check if the file has the specific valid format
                If allowedExtensions.Contains(fileExtension) Then
                    If System.IO.File.Exists(fileLocation) Then
                        'If File already exist in location, then delete the existing file first, and then put the new uploaded file
                        System.IO.File.Delete(fileLocation)
                    End If
                    Request.Files("FileUpload1").SaveAs(fileLocation)
                    If fileExtension = ".csv" Then
                        'We have a good method in Utility converting csv file to a client side datatable so that user can view whether data is correct or not. converts csvt file to data table
                        Dim dttable As DataTable = Utility.ConvertCSVtoDataTable(fileLocation)
                        ViewBag.Data = dttable
                    ElseIf fileExtension.Trim = ".xls" Then
                        'connection String for xls file format.
                        excel_connection_string = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fileLocation & ";Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""
                        'Even though the purpose is to save into Questions and Answers, convert Excel to Datatable then reformat here so that the user can see it and select appropriate format before uploading
                        Dim dtTable As DataTable = Utility.ConvertXLSXtoDataTable(fileLocation, excel_connection_string)
                        Session("QuestionsAnswersTable") = dtTable
                        objBulkLoadQAs.LoadQuestionsFromXLSandXLSX(fileLocation, excel_connection_string)
                        objBulkLoadQAs.LoadQuestionsFromXLSandXLSX1(fileLocation, excel_connection_string)

                    ElseIf fileExtension.Trim = ".xlsx" Then
                        'connection String for xlsx file format.
                        excel_connection_string = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fileLocation & ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2"""
                        'Even though the purpose is to save into Questions and Answers, convert Excel to Datatable then reformat here so that the user can see it and select appropriate format before uploading
                        Dim dtTable As DataTable = Utility.ConvertXLSXtoDataTable(fileLocation, excel_connection_string)
                        ViewBag.Data = dtTable
                        objBulkLoadQAs.LoadQuestionsFromXLSandXLSX1(fileLocation, excel_connection_string)
                    End If
                Else
                    ViewBag.Error = "Please Upload Files in .xls, .xlsx or .csv format"
                End If
            End If
            Session("lstQAs") = objBulkLoadQAs.lstBulkQAs1
            Return View("BulkUploadQAs", objBulkLoadQAs.lstBulkQAs1)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    Function CreateQuestionPanel() As ActionResult
        Session("PanelButtonclicked") = 1
        If Session("CreateQuestionShowPanel") Is Nothing OrElse Session("CreateQuestionShowPanel") = False Then
            Session.Item("CreateQuestionShowPanel") = True
            Session.Item("FilterListPanel") = False
            Dim objQuestions As New QuestionData
            general.LoadQuestionBankLists(objQuestions)
            Session("QuestionsData") = objQuestions
        Else
            Session.Item("CreateQuestionShowPanel") = False
        End If
        Return RedirectToAction("Index")
    End Function
    Function FilterQuestionListPanel() As ActionResult
        Session("PanelButtonclicked") = 1
        If Session("FilterListPanel") Is Nothing OrElse Session("FilterListPanel") = False Then
            Dim objFilterData As New FilterData With {.TeacherID = Session("LoggedinteacherID")}
            With objFilterData
                .LoadFilterTypes()
                .LoadQuestionTypes()
                .LoadClasses()
                .LoadSubjects()
                .LoadGradeLevels()
                .LoadQuestionIDs()
                .LoadStandards()
            End With
            Session("FilterData") = objFilterData
            Session.Item("FilterListPanel") = True
            Session.Item("CreateQuestionShowPanel") = False
        Else
            Session.Item("FilterListPanel") = False
        End If
        Return RedirectToAction("Index")
    End Function
    Function GetQuestionInfo(iQuestionID As Integer) As ActionResult
        If ATeacherLoggedIn() Then
            Dim objQuestionData As New QuestionData With {.QuestionID = iQuestionID}
            objQuestionData.LoadQuestionInfoForDisplay()
            Return Json(New With {.QuestionID = objQuestionData.QuestionIDStr, .QuestionStem = objQuestionData.QuestionStem, .QuestionType = objQuestionData.QuestionTypename}, JsonRequestBehavior.AllowGet)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
End Class
End Namespace
