Imports System.Web.Mvc

Namespace Controllers
''' <summary>
''' Both actions render their default views with no model, one view for Index and one for NotFound.
''' </summary>
Public Class ErrorController
    Inherits System.Web.Mvc.Controller

    ' GET: Error
    Function Index() As ActionResult
        Return View()
    End Function

    Function NotFound() As ActionResult
        Return View()
    End Function
End Class
End Namespace
