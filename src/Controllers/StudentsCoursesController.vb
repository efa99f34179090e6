Imports System.Web.Mvc

Namespace Controllers
Public Class StudentsCoursesController
    Inherits System.Web.Mvc.Controller

    ' GET: /StudentsCourses/
    ''' <summary>
    ''' Loads the main page that has the choices for the options available
    ''' to a student
    ''' </summary>
    Function Index() As ActionResult
        If general.AStudentLoggedIn Then
            Session("menuarea") = "studentscourses"
            Return View()
        Else
            ' TempData survives the redirect for one request only, so the home page can read which
            ' login to show.
            Session("For") = "STUDENTS"
            TempData("LoginPageFor") = Session("For")
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    ''' <summary>
    ''' Loads the courses enrolment view which shows a drop down list of 
    ''' available classes to enrol in.
    ''' </summary>
    Function EnrollinClasses() As ActionResult
        If general.AStudentLoggedIn Then
            Dim objStudentData As New StudentData
            objStudentData.LoadAvailableCoursesForDDL()
            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Receieves the Response from ""EnrollinClasses" view and
    ''' enrols the logged in student if they are not already enrolled
    ''' In the chosen class.
    ''' </summary>
    <HttpPost()>
    Function EnrollinClasses(objStudentData As StudentData) As ActionResult
        If general.AStudentLoggedIn Then
            With objStudentData
                ' StudentID always comes from the session and overwrites any value bound from the
                ' posted form, so a student can only enrol themselves.
                .StudentID = Integer.Parse(Session("LoggedinStudentID"))
                .LoadCurrentStudentInfo()

                ' Checking first keeps a second post of the same class from creating a duplicate
                ' enrolment.
                If Not .IsStudentRegisteredinCourse(.SelectedCourse) Then
                    'register student in class
                    If .RegisterStudentinCourse(.SelectedCourse) Then
                        ViewBag.StatusMessage = "You have successfully enrolled in this class"
                    Else
                        ViewBag.StatusMessage = "Problem while enrolling you in this class:"
                    End If
                Else
                    ViewBag.StatusMessage = "You are already registered in this class."
                End If
                'reload the drop down so that all the classes are available
                .LoadAvailableCoursesForDDL()

            End With
            ' The view gets back the posted model, whose drop-down list was refilled above because
            ' a form post carries only the selected value.
            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    ''' <summary>
    ''' Loads the class de-register view to enable logged
    ''' in student to de-register from a class that he/she has 
    ''' already registered for
    ''' </summary>
    Function DisenrollFromClasses() As ActionResult
        If general.AStudentLoggedIn Then
            ' The session value is converted to an integer implicitly here, while the post actions
            ' call Parse on it.
            Dim objStudentData As New StudentData With {.StudentID = Session("LoggedinStudentID")}
            objStudentData.LoadCoursesEnrolledInDDL()
            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' De-registers the student from the selected class
    ''' </summary>
    <HttpPost()>
    Function DisenrollFromClasses(objStudentData As StudentData) As ActionResult
        If general.AStudentLoggedIn Then
            With objStudentData
                .StudentID = Int32.Parse(Session("LoggedinStudentID"))
                ' Only a class the student is registered in can be dropped, whatever value was
                ' posted.
                If .IsStudentRegisteredinCourse(.SelectedCourse) Then
                    'deregister student
                    If .DeRegisterStudentFromClass(.SelectedCourse, .StudentID) Then
                        ViewBag.StatusMessage = "You have successfully dropped this class"
                    Else
                        ViewBag.StatusMessage = "Problem while dropping this class:"
                    End If
                Else
                    'student trying to deregister a class not registered in
                    ViewBag.StatusMessage = "You cannot drop a class that you have not registered for"
                End If
            End With
            ' The list is reloaded after the drop, so a class that was just dropped no longer
            ' appears as an option.
            objStudentData.LoadCoursesEnrolledInDDL()
            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Shows the classes that a logged in student has enrolled in
    ''' </summary>
    Function ViewEnrollments() As ActionResult
        If general.AStudentLoggedIn Then
            With New StudentData
                .StudentID = Session("LoggedinStudentID")
                Dim lstEnrolledClasses As List(Of CourseData) = .GetEnrolledCourses()
                Return View(lstEnrolledClasses)
            End With
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Function ViewCourseSubjects(ID As Integer) As ActionResult
        If general.AStudentLoggedIn = True Then
            Session("menuarea") = "courses"
            With New CourseData
                .CourseID = ID
                .LoadCourseInfo()
                ' The course name and description stay in the session after this request until
                ' another course overwrites them.
                Session("Coursename") = .Classname
                Session("CourseDesc") = .CourseDescription
                .LoadTaughtSubjects()
                Return View(.lstTaughtSubjects)
            End With

        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

End Class
End Namespace
