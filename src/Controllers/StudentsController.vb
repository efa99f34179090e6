Imports System.Web.Mvc
Namespace Controllers
''' <summary>
''' Serves the student dashboard and profile editing. Each action runs only when AStudentLoggedIn()
''' is true and otherwise redirects to Home's Index. Every action builds a ProfileData whose
''' StudentID comes from the LoggedinStudentID session value, loads what its view needs, and renders
''' it. The POST edit saves the profile first and reports the outcome through ViewBag.StatusMessage.
''' </summary>
Public Class StudentsController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult
        If AStudentLoggedIn() Then
            Dim objProfileData As New ProfileData With {.StudentID = Integer.Parse(Session("LoggedinStudentID"))}
            objProfileData.Teachermessages.LoadMessages(objProfileData.StudentID)
            Return View(objProfileData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    Function EditProfile() As ActionResult
        If AStudentLoggedIn() = True Then
            Dim objProfileData As New ProfileData With {.StudentID = Integer.Parse(Session("LoggedinStudentID"))}
            With objProfileData
                .LoadStudentInfo()
                .LoadSchoolsList()
                .LoadGradeLevelsList()
            End With
            Return View(objProfileData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost>
    Function EditProfile(objProfileData As ProfileData) As ActionResult
        If AStudentLoggedIn() Then
            With objProfileData

                ' The session ID overwrites any posted StudentID, so the update always targets the
                ' logged-in student.
                .StudentID = Integer.Parse(Session("LoggedinStudentID"))
                If .UpdateStudentProfile() Then
                    ViewBag.StatusMessage = "Profile updated"
                Else
                    ViewBag.StatusMessage = "Profile NOT updated"
                End If

                ' Reloading after the update refills the stored info and both dropdown lists the
                ' re-rendered form needs.
                .LoadStudentInfo()
                .LoadSchoolsList()
                .LoadGradeLevelsList()
            End With
            Return View(objProfileData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
End Class
End Namespace
