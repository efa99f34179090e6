Imports System.Web.Mvc

Namespace Controllers
    ''' <summary>
    ''' Logs administrators, teachers and students in by their ID number and last name, and out
    ''' again. A login writes Session("LoggedinAdminID"), ("LoggedinTeacherID") or
    ''' ("LoggedinStudentID"), the keys the pages' guards read.
    ''' </summary>
    Public Class LoginController
        Inherits System.Web.Mvc.Controller

        '
        ' GET: /Login/  (id: ADMINISTRATORS, TEACHERS or STUDENTS; else TempData("LoginPageFor"))
        Function Index(Optional ByVal id As String = Nothing) As ActionResult
            ' An id in the URL takes priority; otherwise the value a guard left in TempData picks
            ' the form, and reading it here marks it for removal after this request.
            Dim strFor As String = If(id, TempData("LoginPageFor"))
            Dim objLogin As New ProfileData
            ' Any other value, including none, falls to Case Else and shows the teacher login.
            Select Case UCase(strFor)
                Case "ADMINISTRATORS"
                    objLogin.Status = "ADMIN"
                Case "STUDENTS"
                    objLogin.Status = "STUDENT"
                Case Else
                    objLogin.Status = "TEACHER"
            End Select
            Return View(objLogin)
        End Function

        '
        ' POST: /Login/  (Status: ADMIN, TEACHER or STUDENT; IDNo; Lastname)
        <HttpPost()>
        Function Index(ByVal objLogin As ProfileData) As ActionResult
            Dim strLastname As String = Trim(objLogin.Lastname)
            Dim strStatus As String = objLogin.Status
            ' A zero or negative ID, or a last name that is blank after trimming, skips the lookup
            ' and goes straight to the failure message.
            If objLogin.IDNo > 0 AndAlso Not String.IsNullOrEmpty(strLastname) Then
                Select Case strStatus
                    Case "ADMIN"
                        objLogin.AdminID = objLogin.IDNo
                        objLogin.LoadAdminInfo()
                    Case "STUDENT"
                        objLogin.StudentID = objLogin.IDNo
                        objLogin.LoadStudentInfo()
                    Case Else
                        objLogin.TeacherID = objLogin.IDNo
                        objLogin.LoadTeacherInfo()
                End Select
                ' The login counts only when, after the load, Status still equals the posted role
                ' and the stored last name equals the entered one, ignoring case.
                If objLogin.Status = strStatus AndAlso String.Equals(objLogin.Lastname, strLastname, StringComparison.OrdinalIgnoreCase) Then
                    ' This is read before Session.Clear because TempData is kept in session state
                    ' by default, so clearing first would lose the destination.
                    Dim strDestination As String = TempData("PostLoginDestination")
                    ' Clearing drops any other role's login key, so the session ends up holding
                    ' only the one id written below.
                    Session.Clear()
                    Select Case strStatus
                        Case "ADMIN"
                            Session("LoggedinAdminID") = objLogin.IDNo
                            ' A stored destination is made application-relative by prefixing "~/".
                            Return Redirect(If(strDestination Is Nothing, Url.Action("Index", "CommunityBank"), "~/" & strDestination))
                        Case "STUDENT"
                            Session("LoggedinStudentID") = objLogin.IDNo
                            Return Redirect(If(strDestination Is Nothing, Url.Action("Index", "Students"), "~/" & strDestination))
                        Case Else
                            Session("LoggedinTeacherID") = objLogin.IDNo
                            Return Redirect(If(strDestination Is Nothing, Url.Action("Index", "Teachers"), "~/" & strDestination))
                    End Select
                End If
            End If
            ' Keeps the destination for the next login attempt.
            TempData.Keep("PostLoginDestination")
            ViewBag.StatusMessage = "No account matches this ID number and last name"
            ' Puts back the posted role and the trimmed name, because the load above worked on
            ' this same object.
            objLogin.Status = strStatus
            objLogin.Lastname = strLastname
            Return View(objLogin)
        End Function

        '
        ' GET: /Login/Logout
        Function Logout() As ActionResult
            ' Clear empties the session for the rest of this request; Abandon ends it, so the next
            ' request starts a new one.
            Session.Clear()
            Session.Abandon()
            Return RedirectToAction("Index", "Home")
        End Function
    End Class
End Namespace
