Imports System.Web.Mvc

Namespace Controllers
''' <summary>
''' Each action first calls AnAdminLoggedIn; when it returns False, the action redirects away
''' instead of touching subject data, so no subject list is ever loaded for a request that fails the
''' check.
''' </summary>
Public Class AdminSubjectsController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' A passing check records "adminsubjects" in Session("menuarea") before the view is returned;
    ''' a failing one stores the login context and redirects to the Home controller.
    ''' </summary>
    Function Index() As ActionResult
        If AnAdminLoggedIn() Then
            Session("menuarea") = "adminsubjects"
            Return View()
        Else
            ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
            ' The same "ADMINISTRATORS" value goes to both stores: TempData("LoginPageFor") is
            ' readable by the next request after the redirect, while Session("For") keeps it
            ' beyond that request.
            Session("For") = "ADMINISTRATORS"
            TempData("LoginPageFor") = Session("For")
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' The new SubjectsData gets its class list filled before rendering, so the form can offer a
    ''' class for the new subject.
    ''' </summary>
    Function AddSubject() As ActionResult
        If AnAdminLoggedIn() Then
            Dim objSubjectsData As New SubjectsData
            objSubjectsData.LoadClassesTobeTaughtInList()
            Return View(objSubjectsData)
        Else
            ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
            Session("For") = "ADMINISTRATORS"
            TempData("LoginPageFor") = Session("For")
            Return RedirectToAction("Index", "Login")
        End If
    End Function


    ''' <summary>
    ''' The posted form sends back only the chosen values, not the list items, so the class list is
    ''' reloaded before the view is shown again.
    ''' </summary>
    <HttpPost> _
    Function AddSubject(ByVal objSubjectsData As SubjectsData) As ActionResult
        If AnAdminLoggedIn() Then
            Dim errormessage As String = ""
            objSubjectsData.LoadClassesTobeTaughtInList()

            ''first check if it's already in the database...
            Dim iSubjectID As Integer = GetSubjectID(objSubjectsData.Subjectname)
            ' A positive ID means the name already exists, so the subject is added only if it is
            ' not yet linked to the chosen class. Example: if "Math" has ID 7 and is linked to
            ' class 3, choosing class 3 shows "is already being taught", while choosing class 4
            ' goes on to AddSubjectToSystem.
            If iSubjectID > 0 Then
                ''Whelp, this subject is already in table of subjects...but must make sure
                ''that it is not slated to be taught to selected class before giving up...
                If SubjectAlreadyConnectedtoClass(objSubjectsData.SelectedClass, iSubjectID) = False Then
                    ''OK, this subject not even in selected class.  So okay to add it to selected 
                    ''subject
                    If ModelState.IsValid Then
                        ' AddSubjectToSystem returns True on success; on False, the text left in
                        ' errormessage becomes the status message.
                        If objSubjectsData.AddSubjectToSystem(errormessage) Then
                            ViewBag.StatusMessage = String.Format("Successfully CREATED '{0}' subject in SYSTEM UNDER {1}", objSubjectsData.Subjectname, GetClassName(objSubjectsData.SelectedClass))
                        Else
                            ViewBag.StatusMessage = errormessage
                        End If
                    Else
                        ViewBag.StatusMessage = errormessage
                    End If
                Else
                    ''Ooops...subject already being taught in given class...error to that effect
                    ViewBag.StatusMessage = String.Format("'{0}' <u>is already being</u> taught in '{1}' class", objSubjectsData.Subjectname, GetClassName(objSubjectsData.SelectedClass))
                End If
            Else
                ' A name with no existing ID (0 or less) skips the class-link check and goes
                ' straight to the validity check and the add.
                If ModelState.IsValid Then
                    If objSubjectsData.AddSubjectToSystem(errormessage) Then
                        ViewBag.StatusMessage = String.Format("Successfully CREATED '{0}' subject in SYSTEM UNDER {1}", objSubjectsData.Subjectname, GetClassName(objSubjectsData.SelectedClass))
                    Else
                        ViewBag.StatusMessage = errormessage
                    End If
                Else
                    ViewBag.StatusMessage = errormessage
                End If
            End If
            ' Every outcome re-renders the same view with the status message rather than
            ' redirecting.
            Return View(objSubjectsData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    ''' <summary>
    ''' The subject list is loaded so the view can offer a subject to remove.
    ''' </summary>
    Function RemoveSubject() As ActionResult
        If AnAdminLoggedIn() Then
            Dim objSubjectsData As New SubjectsData
            objSubjectsData.LoadSubjectsList()
            Return View(objSubjectsData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    <HttpPost> _
    Function RemoveSubject(ByVal objSubjectsData As SubjectsData) As ActionResult
        If AnAdminLoggedIn() Then
            ' The name is read before the removal, so the success message can still show it after
            ' the subject is gone.
            Dim sSubjectName As String = GetSubjectName(objSubjectsData.SelectedSubject)
            ' SelectedSubject is parsed as an integer, which throws if it is not numeric text; a
            ' value of 0 or less skips the removal and just shows the list again.
            If Integer.Parse(objSubjectsData.SelectedSubject) > 0 Then
                Dim errormessage As String = ""
                If objSubjectsData.RemoveSubjectFromSystem(errormessage) Then
                    ViewBag.StatusMessage = String.Format("Selected SUBJECT is REMOVED '{0}'  from SYSTEM", sSubjectName)
                Else
                    ViewBag.StatusMessage = errormessage
                End If
            End If
            ' The list is reloaded after the removal attempt, so the view shows the current
            ' subjects.
            objSubjectsData.LoadSubjectsList()
            Return View(objSubjectsData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    ''' <summary>
    ''' Both the subject list and the class list are loaded, because the edit form picks a subject
    ''' and the classes it is taught in.
    ''' </summary>
    Function EditSubject() As ActionResult
        If AnAdminLoggedIn() Then
            Dim objSubjectsData As New SubjectsData
            objSubjectsData.LoadSubjectsList()
            objSubjectsData.LoadClassesTobeTaughtInList()
            Return View(objSubjectsData)
        Else
            ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
            Session("For") = "ADMINISTRATORS"
            TempData("LoginPageFor") = Session("For")
            Return RedirectToAction("Index", "Login")
        End If
    End Function

    <HttpPost> _
    Function EditSubject(ByVal objSubjectsData As SubjectsData) As ActionResult
        If AnAdminLoggedIn() Then
            ' Both lists are reloaded because the posted model carries only the selected values.
            objSubjectsData.LoadSubjectsList()
            objSubjectsData.LoadClassesTobeTaughtInList()
            Dim errormessage As String = ""
            objSubjectsData.SelectedClass = objSubjectsData.SelectedClass

            ''added 8/25/2019
            objSubjectsData.Subjectname = GetSubjectName(objSubjectsData.SelectedSubject)

            ''added 8/27/2019..required to manage the many-to-many subject-class join table
            If objSubjectsData.UpdateSubjectINSystem(errormessage) Then
                ViewBag.StatusMessage = String.Format("Successfully UPDATED '{0}' class in SYSTEM", objSubjectsData.Subjectname)
            Else
                ViewBag.StatusMessage = errormessage
            End If
            Return View(objSubjectsData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' The fresh SubjectsData is used only to call GetAllSubjectsInfoList, and the returned list
    ''' becomes the view model.
    ''' </summary>
    Function ViewSubjects() As ActionResult
        If AnAdminLoggedIn() = True Then
            Dim objSubjectsData As New SubjectsData
            Dim objSubjectsDataList As List(Of SubjectsData) = objSubjectsData.GetAllSubjectsInfoList()
            Return View(objSubjectsDataList)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
End Class
End Namespace
