Imports System.Web.Mvc

Namespace Controllers
''' <summary>
''' Shows the assessment list only to users who pass the teacher check. Everyone else is redirected
''' to the Home index.
''' </summary>
Public Class AssessmentBoxController
    Inherits System.Web.Mvc.Controller

    ' GET: AssessmentBox
    Function Index() As ActionResult
        If ATeacherLoggedIn() = True Then
            Session("menuarea") = "courses"
            Dim objAssessment As New AssessmentData
            ' TeacherID must be set before LoadAssessments, which fills AssessmentsList. The view
            ' gets that list, not the AssessmentData object.
            objAssessment.TeacherID = Session("LoggedinTeacherID")
            objAssessment.LoadAssessments()
            Return View(objAssessment.AssessmentsList)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

End Class
End Namespace
