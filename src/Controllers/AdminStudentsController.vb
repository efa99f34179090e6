' Serves the admin-only student pages. Every action first checks general.AnAdminLoggedIn, and a
' non-admin is redirected to either Home or Login. The GET pages build a StudentData and load its
' student list for the view's selector. The POST actions receive the bound StudentData, call its
' remove or update method, and report the outcome through a ByRef error string and
' ViewBag.StatusMessage. They then re-render the same view with the list loaded again.
Imports System.Web.Mvc
Namespace Controllers
    Public Class AdminStudentsController
        Inherits System.Web.Mvc.Controller

        '
        ' GET: /AdminStudents/
        Function Index() As ActionResult
            If general.AnAdminLoggedIn Then
                Session("menuarea") = "adminstudents"
                Return View()
            Else
                ' Non-admins are marked as needing the administrators' login before the redirect;
                ' TempData carries that marker into the next request, where Session alone would
                ' also need to be read explicitly.
                ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
                Session("For") = "ADMINISTRATORS"
                TempData("LoginPageFor") = Session("For")
                Return RedirectToAction("Index", "Home")
            End If
        End Function

        '
        ' GET: /AdminStudents/AddStudent
        Function AddStudent() As ActionResult
            If general.AnAdminLoggedIn = True Then
                ' The account type is put in Session before the redirect so the shared creation
                ' action in TeachersController can see it on the next request.
                Session("AcctType") = "Student"
                Return RedirectToAction("CreateStudentAccount", "Teachers")
            Else
                ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
                Session("For") = "ADMINISTRATORS"
                TempData("LoginPageFor") = Session("For")
                Return RedirectToAction("Index", "Login")
            End If
        End Function
        '
        ' GET: /AdminStudents/RemoveStudent
        Function RemoveStudent() As ActionResult
            If general.AnAdminLoggedIn = True Then
                ' A fresh StudentData is used only as the carrier of the student list for the
                ' selector.
                Dim objStudentdata As New StudentData
                objStudentdata.LoadStudentsList()
                Return View(objStudentdata)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
        '
        ' POST: /AdminStudents/RemoveStudent
        <HttpPost> _
        Function RemoveStudent(ByVal objStudentData As StudentData) As ActionResult
            If general.AnAdminLoggedIn = True Then
                Dim strStudentName As String = general.GetStudentName(CInt(objStudentData.SelectedStudent))
                ' The removal only runs for a positive id, so a selection of "0" re-renders the
                ' list and a selection of "12" attempts removal of student 12.
                If Integer.Parse(objStudentData.SelectedStudent) > 0 Then
                    Dim strErr As String = ""
                    ' RemoveStudentFromSystem returns a success flag and fills strErr on failure;
                    ' that text is shown to the admin as is.
                    If objStudentData.RemoveStudentFromSystem(strErr) Then
                        ViewBag.StatusMessage = "This student is removed from the system"
                    Else
                        ViewBag.StatusMessage = strErr
                    End If
                End If
                ' The list is loaded after the removal attempt, so the view renders it from the
                ' data as it stands at that point.
                objStudentData.LoadStudentsList()
                Return View(objStudentData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
        '
        ' GET: /AdminStudents/EditStudent
        Function EditStudent() As ActionResult
            If general.AnAdminLoggedIn = True Then
                Dim objStudentdata As New StudentData
                objStudentdata.LoadStudentsList()
                Return View(objStudentdata)
            Else
                ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
                Session("For") = "ADMINISTRATORS"
                TempData("LoginPageFor") = Session("For")
                Return RedirectToAction("Index", "Login")
            End If
        End Function
        '
        ' POST: /AdminStudents/EditStudent
        <HttpPost> _
        Function EditStudent(ByVal objStudentData As StudentData) As ActionResult
            If general.AnAdminLoggedIn = True Then
                Dim strError As String = ""
                ' Here the list is loaded before the update runs, so the selector is read before
                ' the change is applied.
                objStudentData.LoadStudentsList()
                If objStudentData.UpdateStudentINSystem(strError) = True Then
                    ViewBag.StatusMessage = "Successfully UPDATED selected student information"
                Else
                    ViewBag.StatusMessage = strError
                End If
                Return View(objStudentData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
        '
        ' GET: /AdminStudents/ViewStudents
        Function ViewStudents() As ActionResult
            If general.AnAdminLoggedIn = True Then
                Dim objStudentModel As New StudentData
                ' The instance only serves to reach GetAllStudentsInfoList, whose List(Of
                ' StudentData) becomes the view model.
                Dim lstStudentsModel As List(Of StudentData) = objStudentModel.GetAllStudentsInfoList
                Return View(lstStudentsModel)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
    End Class
End Namespace
