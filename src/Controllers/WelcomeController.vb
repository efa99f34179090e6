Imports System.Web.Mvc

Namespace Controllers
    ''' <summary>
    ''' The teacher's start page. The section pages send a teacher here, with the reason in
    ''' TempData("StatusMessage"), while the current class, subject, school or grade level is unset.
    ''' </summary>
    Public Class WelcomeController
        Inherits System.Web.Mvc.Controller

        '
        ' GET: /Welcome/
        Function Index() As ActionResult
            If general.ATeacherLoggedIn Then
                ViewBag.Teachername = general.GetTeacherName()
                Return View()
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
    End Class
End Namespace
