Imports System.Web.Mvc
Namespace Controllers
    ''' <summary>
    ''' Routes a logged-in teacher from the default page to Firsttime and handles the teacher's
    ''' profile form and an admin-only student-account form. It also forwards question filtering to
    ''' QuestionBank and returns a course's taught subjects as JSON. Each form follows one cycle:
    ''' check the login, act on the posted model, reload the model's dropdown lists and redisplay it
    ''' with a ViewBag status. HandleError shows the shared error view for unhandled exceptions when
    ''' custom errors are on.
    ''' </summary>
    <HandleError()>
    Public Class TeachersController
        Inherits System.Web.Mvc.Controller

        '
        ' GET: /Teachers/
        'This is the default page when logged in is CONTROLLER OF AREA
        <HandleError()>
        Function Index() As ActionResult

            If ATeacherLoggedIn() Then
                ' Teachers always land on Firsttime, so this action has no view of its own.
                Return RedirectToAction("Firsttime")
            Else
                Return RedirectToAction("Index", "Home")
            End If

        End Function


        '
        ' GET: /Teachers/Firsttime
        'The teacher's first page after logging in
        Function Firsttime() As ActionResult
            If ATeacherLoggedIn() Then
                ViewBag.Teachername = GetTeacherName()
                Return View()
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function

        '
        ' GET: /Teachers/CreateStudentAccount
        'The administrator adds one student account (AdminStudents and AdminSchools AddStudent lead here)
        Function CreateStudentAccount() As ActionResult
            If AnAdminLoggedIn() Then
                Dim objAccount As New CreateAccountData
                objAccount.LoadSchoolsList()
                Return View(objAccount)
            Else
                ' Session("For") and TempData("LoginPageFor") tell the login page to present
                ' itself for administrators. The POST action below sends non-admins to Home
                ' instead.
                Session("For") = "ADMINISTRATORS"
                TempData("LoginPageFor") = Session("For")
                Return RedirectToAction("Index", "Login")
            End If
        End Function

        '
        ' POST: /Teachers/CreateStudentAccount
        <HttpPost()>
        Function CreateStudentAccount(ByVal objAccount As CreateAccountData) As ActionResult
            If AnAdminLoggedIn() Then
                Dim strStatus As String = ""
                objAccount.CreateStudentAccount(strStatus)
                ViewBag.StatusMessage = strStatus
                ' The schools list is not posted back, so it is reloaded after the create attempt.
                ' Otherwise the redisplayed form would have an empty school dropdown.
                objAccount.LoadSchoolsList()
                Return View(objAccount)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function

#Region "MY PROFILE"

        '
        ' GET: /Teachers/EditProfile
        'This view allows teacher to change his/her user profile'
        Public Function EditProfile() As ActionResult

            If ATeacherLoggedIn() = True Then
                Dim objProfileData As New ProfileData
                ' The teacher ID always comes from the session, never from the request. The four
                ' loads then fill the teacher's details, courses, schools and grade levels used by
                ' the form.
                objProfileData.TeacherID = Integer.Parse(Session("LoggedinteacherID"))
                With objProfileData

                    .LoadTeacherInfo()
                    .LoadCoursesTaughtbyTeacher()
                    .LoadSchoolsList()
                    .LoadGradeLevelsList()
                End With
                Return View(objProfileData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function

        '
        ' POST: /Teachers/EditProfile
        'This view allows current logged in teacher to change his/her user profile'
        <HttpPost()>
        Public Function EditProfile(ByVal objProfileData As ProfileData) As ActionResult
            If ATeacherLoggedIn() Then
                With objProfileData
                    ' The session ID overwrites any bound TeacherID, so the update can only touch
                    ' the logged-in teacher's profile.
                    .TeacherID = Integer.Parse(Session("LoggedinteacherID"))
                End With
                ' UpdateTeacherProfile returns False on failure and leaves its reason in
                ' Errormessage.
                If objProfileData.UpdateTeacherProfile Then
                    ViewBag.StatusMessage = "Profile updated"
                Else
                    ViewBag.StatusMessage = objProfileData.Errormessage
                End If

                ' Reloading after the update shows the stored values and refills the dropdown
                ' lists, which the posted model does not carry.
                With objProfileData
                    .LoadTeacherInfo()
                    .LoadCoursesTaughtbyTeacher()
                    .LoadSchoolsList()
                    .LoadGradeLevelsList()

                End With
                Return View(objProfileData)
            Else
                Return RedirectToAction("Index", "Home")
            End If

        End Function

        Function FilterQuestions(ByVal objQuestionData As QuestionData) As ActionResult
            If ATeacherLoggedIn() Then
                ' The model's public properties become route values, for example query-string
                ' parameters on QuestionBank/FilterQuestion.
                Return RedirectToAction("FilterQuestion", "QuestionBank", objQuestionData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
#Region "AJAX ACTIONS"
        Public Function LoadSubjectsForCourse(ByVal iCourseID As Integer) As ActionResult

            Dim objcourseData As New CourseData
            ' The course ID is set on the CourseData before LoadTaughtSubjects runs. The result is
            ' then read back from lstTaughtSubjects and returned as JSON, with AllowGet so a GET
            ' request is answered.
            objcourseData.CourseID = iCourseID

            objcourseData.LoadTaughtSubjects()
            Return Json(objcourseData.lstTaughtSubjects, JsonRequestBehavior.AllowGet)
        End Function


#End Region
#End Region

    End Class
End Namespace
