Imports System.Web.Mvc

Namespace Controllers
Public Class MultipleSubmitsController
    Inherits System.Web.Mvc.Controller

    '
    ' GET: /MultipleSubmits/

    Function Index() As ActionResult
        Return View()
    End Function
    ''' <summary>
    ''' MVC binds the posted form to a MultipleSubmits and the form field named button to the
    ''' string, then renders the view without passing a model.
    ''' </summary>
    <HttpPost()>
    Function Index(ByVal objMultiple As MultipleSubmits, ByVal button As String) As ActionResult
        Return View()
    End Function

End Class
End Namespace
