Imports System.Web.Mvc

Namespace Controllers
    ''' <summary>
    ''' The public start page, and the administrator's page for adding one teacher account.
    ''' </summary>
    Public Class HomeController
        Inherits System.Web.Mvc.Controller

        '
        ' GET: /Home/
        Function Index() As ActionResult
            ' A guard that sent the visitor here names the login it wants, so go straight there.
            If TempData("LoginPageFor") IsNot Nothing Then
                TempData.Keep("LoginPageFor")
                Return RedirectToAction("Index", "Login")
            End If
            Return View()
        End Function

        '
        ' GET: /Home/CreateTeacherAccount
        Function CreateTeacherAccount() As ActionResult
            If general.AnAdminLoggedIn Then
                Dim objAccount As New CreateAccountData
                objAccount.LoadSchoolsList()
                Return View(objAccount)
            Else
                Session("For") = "ADMINISTRATORS"
                TempData("LoginPageFor") = Session("For")
                Return RedirectToAction("Index", "Login")
            End If
        End Function

        '
        ' POST: /Home/CreateTeacherAccount
        <HttpPost()>
        Function CreateTeacherAccount(ByVal objAccount As CreateAccountData) As ActionResult
            If general.AnAdminLoggedIn Then
                Dim strStatus As String = ""
                objAccount.CreateTeacherAccount(strStatus)
                ViewBag.StatusMessage = strStatus
                objAccount.LoadSchoolsList()
                Return View(objAccount)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
    End Class
End Namespace
