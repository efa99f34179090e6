Imports System.Web.Mvc

Namespace Controllers
Public Class AssessmentBoxController
    Inherits System.Web.Mvc.Controller

    ' GET: AssessmentBox
    Function Index() As ActionResult
        If ATeacherLoggedIn() = True Then
            Session("menuarea") = "courses"
            Dim objAssessment As New AssessmentData
            Dim lstAssessments As New List(Of AssessmentData)
            objAssessment.TeacherID = Session("LoggedinTeacherID")
            objAssessment.LoadAssessments()
            lstAssessments = objAssessment.AssessmentsList
            Return View(lstAssessments)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

End Class
End Namespace
