Imports System.Web.Mvc

Namespace Controllers
Public Class jQueryUIController
    Inherits System.Web.Mvc.Controller

    ' GET: jQueryUI
    Function Index() As ActionResult
        ' Renders the default Index view, with no model and no login check.
        Return View()
    End Function


End Class
End Namespace
