Imports System.Web.Mvc
Namespace Controllers
    ''' <summary>
    ''' Serves the teacher-facing subject pages. Index, AddSubjecttoClass, RemoveSubjectFromClass
    ''' and ViewSubjects set Session("menuarea") to "subjects" and send visitors who fail the login
    ''' check to Home/Index. Each form page shows a SubjectsData model loaded with lists, and its
    ''' POST twin acts on the bound model, then redisplays the lists with a status message in
    ''' ViewBag. The AJAX actions return subject lists or a grade level as JSON so the forms can
    ''' refresh their dropdowns when the class or subject changes.
    ''' </summary>
    Public Class SubjectsController
        Inherits System.Web.Mvc.Controller
        '
        ' GET: /Subjects/ 
        Function Index() As ActionResult
            If ATeacherLoggedIn() Then
                Session("menuarea") = "subjects"
                ' Every session ID must parse to a number above zero. A missing or non-numeric
                ' value makes Integer.Parse throw, so it reaches the Catch and gets the same
                ' message and redirect as a zero value.
                Try
                    LoadActiveIDs()
                    ' AndAlso stops at the first failing test. For example, if CurrentClassID is
                    ' "0", the subject, school and grade IDs are never parsed.
                    If Integer.Parse(Session("CurrentClassID")) > 0 AndAlso Integer.Parse(Session("CurrentSubjectID")) > 0 AndAlso Integer.Parse(Session("SchoolID")) > 0 AndAlso Integer.Parse(Session("GradeLevelID")) > 0 Then
                        Return View()
                    Else
                        ' TempData survives the redirect, so the Welcome page can show this
                        ' message once.
                        TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting " & vbCrLf & "                        these first is required before using 'SUBJECTS' section.  Please click on 'Edit Profile' link on the right side menu" & vbCrLf & "                        to set these things"
                        Return RedirectToAction("Index", "Welcome")
                    End If
                Catch ex As Exception
                    TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting " & vbCrLf & "                        these first is required before using 'SUBJECTS' section.  Please click on 'Edit Profile' link on the right side menu" & vbCrLf & "                        to set these things"
                    Return RedirectToAction("Index", "Welcome")
                End Try

            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function

        '
        ' GET: /Subjects/AddSubjecttoClass
        'This view displays the form to allow SELECT SUBJECT AND ASSIGN TO CLASS(you want to teach)
        Public Function AddSubjecttoClass() As ActionResult
            Dim objSubjectsData As SubjectsData
            If Not Session("LoggedinteacherID") Is Nothing AndAlso (IsNumeric(Session("LoggedinteacherID"))) Then
                Session("menuarea") = "subjects"
                objSubjectsData = New SubjectsData
                objSubjectsData.LoadTaughtClassesList()
                Return View(objSubjectsData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function

        ' POST: /Subjects/AddSubjecttoClass
        <HttpPost()>
        Public Function AddSubjecttoClass(ByVal objSubjectsData As SubjectsData) As ActionResult
            If Not Session("LoggedinteacherID") Is Nothing AndAlso (IsNumeric(Session("LoggedinteacherID"))) Then
                Session("menuarea") = "subjects"
                ' The posted model carries only the form fields, so a fresh SubjectsData rebuilds
                ' the class list and the subjects of the chosen class for the redisplayed form.
                Dim objViewData As SubjectsData = New SubjectsData
                objViewData.LoadTaughtClassesList()

                objViewData.LoadSubjectsForClass(CInt(objSubjectsData.SelectedClass))
                Dim strClass, strsubject As String
                ' The selected IDs are kept as strings here so the success message can look up the
                ' subject, class and teacher names after the add.
                strsubject = objSubjectsData.SelectedSubject
                strClass = objSubjectsData.SelectedClass
                Dim tempErrormessage As String = ""
                ' AddSubjecttoClass reports success as its Boolean result. On failure it hands
                ' back its reason through tempErrormessage, which becomes the status text.
                If objSubjectsData.AddSubjecttoClass(tempErrormessage) Then
                    ViewBag.StatusMessage = String.Format("'{0}' will be taught in '{1}' CLASS by {2} from now on", GetSubjectName(CInt(strsubject)), GetClassName(CInt(strClass)), GetTeacherName)
                Else
                    ViewBag.StatusMessage = tempErrormessage
                End If
                Return View(objViewData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function

        '
        ' GET: /Subjects/RemoveSubjectFromClass
        Public Function RemoveSubjectFromClass() As ActionResult
            Dim objSubjectsData As SubjectsData
            If Not Session("LoggedinteacherID") Is Nothing AndAlso (IsNumeric(Session("LoggedinteacherID"))) Then
                Session("menuarea") = "subjects"
                objSubjectsData = New SubjectsData
                objSubjectsData.LoadClassesSubjectsTaughtList()
                Return View(objSubjectsData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function

        ' POST: /Subjects/RemoveSubjectFromClass
        <HttpPost()>
        Public Function RemoveSubjectFromClass(ByVal objSubjectsData As SubjectsData) As ActionResult
            If Not Session("LoggedinteacherID") Is Nothing AndAlso (IsNumeric(Session("LoggedinteacherID"))) Then
                Session("menuarea") = "subjects"
                ' Unlike the add action, this one reloads the taught-class list onto the posted
                ' model itself, and that same model is redisplayed.
                objSubjectsData.LoadClassesSubjectsTaughtList()
                Dim strClass, strsubject, strMessage As String
                strMessage = ""
                ' Both selections must be non-null, numeric and above zero before removal is
                ' attempted. An unselected dropdown, for example a value of "0" or Nothing, falls
                ' through to the "BOTH ... MUST be selected" message.
                If Not objSubjectsData.SelectedClass Is Nothing AndAlso IsNumeric(objSubjectsData.SelectedClass) AndAlso Integer.Parse(objSubjectsData.SelectedClass) > 0 AndAlso objSubjectsData.SelectedSubject IsNot Nothing AndAlso IsNumeric(objSubjectsData.SelectedSubject) AndAlso Integer.Parse(objSubjectsData.SelectedSubject) > 0 Then
                    strsubject = objSubjectsData.SelectedSubject
                    strClass = objSubjectsData.SelectedClass
                    objSubjectsData.SelectedClass = strClass
                    objSubjectsData.SelectedSubject = strsubject
                    ' RemoveSubjectFromClass returns False with its reason in strMessage. That
                    ' text is shown in place of the success sentence.
                    If objSubjectsData.RemoveSubjectFromClass(strMessage) Then
                        ViewBag.StatusMessage = String.Format("'{0}' will NO LONGER be taught in '{1}' CLASS by {2} from now on", GetSubjectName(CInt(strsubject)), GetClassName(CInt(strClass)), GetTeacherName)
                    Else
                        ViewBag.StatusMessage = strMessage
                    End If
                Else
                    ViewBag.StatusMessage = "BOTH Class AND Subject MUST be selected"
                End If

                Return View(objSubjectsData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
#Region "Show Information"


        ' GET: /Subjects/ViewSubjects
        'This view displays the subjects in a grid'
        Public Function ViewSubjects() As ActionResult
            If ATeacherLoggedIn() = True Then
                Session("menuarea") = "subjects"
                Dim objSubjectsData As New SubjectsData
                Dim lstSubjects As List(Of SubjectsData)
                ' The grid view is typed to a list of SubjectsData, one entry per taught subject,
                ' not to a single model.
                lstSubjects = objSubjectsData.GetTaughtSubjectsInfoList()
                Return View(lstSubjects)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
#End Region

#Region "AJAX ACTIONS"
        ''' <summary>
        ''' Called with a class ID to refill the subject dropdown. The class list is loaded first,
        ''' then the subjects for iClassID, and only SubjectsList is serialized.
        ''' </summary>
        Public Function GetSubjectsData(ByVal iClassID As Integer) As ActionResult
            Dim objSubjectsData As New SubjectsData
            objSubjectsData.LoadTaughtClassesList()
            objSubjectsData.LoadSubjectsForClass(iClassID)
            ' MVC refuses JSON on GET unless AllowGet is given, and these actions are meant to be
            ' fetched with GET.
            Return Json(objSubjectsData.SubjectsList, JsonRequestBehavior.AllowGet)
        End Function
        ''' <summary>
        ''' Same shape as GetSubjectsData, but the list comes from LoadTaughtSubjectsForClass. The
        ''' remove form uses it to offer only subjects already taught in the class.
        ''' </summary>
        Public Function GetTaughtSubjectsData(ByVal iClassID As Integer) As ActionResult

            Dim objSubjectsData As New SubjectsData
            objSubjectsData.LoadTaughtClassesList()
            objSubjectsData.LoadTaughtSubjectsForClass(iClassID)
            Return Json(objSubjectsData.SubjectsList, JsonRequestBehavior.AllowGet)
        End Function
        Public Function GetSubjectData(ByVal iSubjectID As Integer) As ActionResult
            Dim objSubjectsData As New SubjectsData
            objSubjectsData.LoadSubjectInfo(iSubjectID)
            ' The anonymous type gives the JSON a single property named GradeLevel, for example
            ' {"GradeLevel": ...}.
            Return Json(New With {objSubjectsData.GradeLevel}, JsonRequestBehavior.AllowGet)
        End Function
#End Region

    End Class
End Namespace
