Imports System.Web.Mvc

Namespace Controllers
Public Class CommunityBankController
    Inherits System.Web.Mvc.Controller

    ' GET: CommunityBank
    Function Index() As ActionResult
        ' Uses the admin check, not the teacher check used by the other controllers here.
        If AnAdminLoggedIn() Then


            Session("menuarea") = "communitybank"
            Return View()
        Else
            ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
            ' Session("For") records which login is wanted, and TempData carries the same value
            ' across the redirect to Home.
            Session("For") = "ADMINISTRATORS"
            TempData("LoginPageFor") = Session("For")
            Return RedirectToAction("Index", "Home")
        End If
    End Function
End Class
End Namespace
