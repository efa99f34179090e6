Imports System.Web.Mvc

Namespace Controllers
Public Class CoursesController
    Inherits System.Web.Mvc.Controller

    ' GET: Courses
    Function Index() As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "courses"
            Return View()
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    Public Function AddCourses() As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "courses"
            Dim objCrsdata As New CourseData
            With objCrsdata
                ' The GET form needs two dropdown sources: Subjects is filled by
                ' LoadClassesSubjectsList and Period by LoadPeriodsList.
                .Subjects.LoadClassesSubjectsList()
                .Period.LoadPeriodsList()
            End With
            Return View(objCrsdata)
        Else
            Return RedirectToAction("Index", "Home")
        End If

    End Function

    <HttpPost()>
    Function AddCourses(objCoursedata As CourseData) As ActionResult
        If ATeacherLoggedIn() Then
            With objCoursedata
                Session("menuarea") = "courses"
                ' The dropdowns are refilled before any validation, so the view returned at the
                ' end has them whichever branch runs.
                .Subjects.LoadSubjectsList()
                .Period.LoadPeriodsList()
                ' The date check comes before the duplicate check. A start date one day after the
                ' end date sets Errormessage and saves nothing. Equal dates pass, because only a
                ' strictly later start fails.
                If .Startdate > .Enddate Then

                    objCoursedata.Errormessage = "The start date must occur BEFORE the end date"

                Else
                    ' CourseExists is evaluated on the bound values before TeacherID is assigned
                    ' from the session.
                    If Not .CourseExists Then
                        .TeacherID = Session("LoggedinTeacherID")
                        .AddCourse()
                        ' The default flags are applied only after AddCourse, and independently of
                        ' each other. A form with both flags set runs SetDefaultCourse and then
                        ' SetDefaultSubject.
                        If .DefaultCourse Then
                            .SetDefaultCourse()
                        End If
                        If .DefaultSubject Then
                            .SetDefaultSubject()
                        End If
                    Else

                        objCoursedata.Errormessage = "A course by this class name already exists. Please specify a different name"
                    End If
                End If


            End With
        Else
            Return RedirectToAction("Index", "Home")
        End If
        ' Every path for a logged-in teacher reaches this line. Failures show through
        ' Errormessage, and success is not reported separately.
        Return View(objCoursedata)

    End Function

    Public Function AddSubjectstoCourses() As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "courses"
            Dim objCoursedata As New CourseData
            With objCoursedata
                ' The form offers two dropdowns: the teacher's taught courses and the subjects.
                .LoadTaughtCoursesForDDL()
                .LoadSubjectsForDDL
            End With
            Return View(objCoursedata)
        Else
            Return RedirectToAction("Index", "Home")
        End If

    End Function

    <HttpPost()>
    Function AddSubjectstoCourses(objCoursedata As CourseData) As ActionResult
        If ATeacherLoggedIn() Then
            With objCoursedata
                ' The selected course becomes CourseID, and the session teacher ID is assigned,
                ' before SubjectAlreadyTaughtInCourse runs.
                .CourseID = .SelectedCourse
                .TeacherID = Session("LoggedinTeacherID")
                Session("menuarea") = "courses"
                .LoadTaughtCoursesForDDL()
                .LoadSubjectsForDDL
                ' A subject already in the course changes nothing and sets Errormessage. Otherwise
                ' it is added and, if the flag is set, made the default subject.
                If Not .SubjectAlreadyTaughtInCourse() Then
                    .AddSubjecttoCourse()
                    
                    If .DefaultSubject Then
                            .SetDefaultSubject()
                        End If
                Else
                    objCoursedata.Errormessage = "This course already teaches this subject. Please select  a different class or subject"
                End If
            End With
        Else
            Return RedirectToAction("Index", "Home")
        End If
        Return View(objCoursedata)
    End Function
    Public Function RemoveCourses() As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "courses"
            Dim objCourseData As New CourseData
            objCourseData.LoadTaughtCoursesForDDL()
            Return View(objCourseData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    <HttpPost()>
    Function RemoveCourses(objCourseData As CourseData) As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "courses"
            With objCourseData
                .CourseID = .SelectedCourse
                ' The session key is spelled "LoggedinteacherID" here. ASP.NET session keys are
                ' case-insensitive, so this reads the same value as "LoggedinTeacherID".
                .TeacherID = Session("LoggedinteacherID")
                ' Removal passes three gates in order: the course exists by ID, it has no taught
                ' subjects, and RemoveCourse returns True. Each failed gate sets its own status;
                ' for example, a course with 1 taught subject stops at the second gate.
                If .CourseExistsByID Then
                    .LoadTaughtSubjects()
                    If .lstTaughtSubjects.Count = 0 Then
                        If .RemoveCourse Then
                            ViewBag.StatusMessage = "Removed this course from your list"
                        Else
                            ViewBag.StatusMessage = .Errormessage
                        End If
                    Else
                        ViewBag.StatusMessage = "This course has subjects in it which must be removed first before removing the course itself"
                    End If
                Else
                    ViewBag.StatusMessage = "The course you wanted to remove does not exist"
                End If
                ' The dropdown is refilled after every outcome, so a course removed just now drops
                ' out of the list.
                .LoadTaughtCoursesForDDL()
            End With
            Return View(objCourseData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    Public Function Editcourse() As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "courses"
            Dim objCourseData As New CourseData
            objCourseData.LoadTaughtCoursesForDDL()
            Return View(objCourseData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    <HttpPost()>
    Function Editcourse(objCourseData As CourseData) As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "courses"
            With objCourseData
                .CourseID = .SelectedCourse
                .TeacherID = Session("LoggedinteacherID")
                If .CourseExistsByID Then
                    ' Only a course found by ID reaches UpdateCourse. When UpdateCourse returns
                    ' False, the object's Errormessage becomes the status.
                    If .UpdateCourse Then
                        ViewBag.StatusMessage = "Course has been updated successfully"
                    Else
                        ViewBag.StatusMessage = .Errormessage
                    End If
                Else
                    ViewBag.StatusMessage = "The course you wanted to edit does not exist"
                End If
                .LoadTaughtCoursesForDDL()
            End With
            Return View(objCourseData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    Public Function RemoveSubjects() As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "courses"
            ' The buttoncaption session value tracks a two-step form: choose a course, then a
            ' subject to remove.
            Session("buttoncaption") = "SELECT COURSE"
            Dim objCourseData As New CourseData
            objCourseData.LoadTaughtCoursesForDDL()

            Return View(objCourseData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
        
    End Function

    <HttpPost()>
    Function RemoveSubjects(objCourseData As CourseData) As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "courses"

            With objCourseData
                .CourseID = .SelectedCourse
                ' A SelectedSubject of zero or less means only the course has been chosen so far.
                ' The caption becomes "SELECT SUBJECT" and that course's subjects are loaded for
                ' the second step. A positive value attempts the removal.
                If .SelectedSubject > 0 Then
                    Session("buttoncaption") = "REMOVE SUBJECT"
                    If .SubjectAlreadyTaughtInCourse Then
                        ' RemoveSubjectFromCourse runs only when the subject belongs to the
                        ' selected course. Both dropdowns are then reloaded from the updated data.
                        .RemoveSubjectFromCourse()
                        .LoadTaughtCoursesForDDL()
                        .LoadTaughtSubjectsForDDL
                        ViewBag.StatusMessage = "Subject has been removed successfully"
                    Else
                        ViewBag.StatusMessage = "The subject you wanted to remove from this course does not exist"
                    End If
                Else
                    Session("buttoncaption") = "SELECT SUBJECT"
                    .LoadTaughtCoursesForDDL()
                    .LoadTaughtSubjectsForDDL
                End If
            End With
            Return View(objCourseData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
        
    End Function

    Function ViewCourses() As ActionResult
        If ATeacherLoggedIn() = True Then
            Session("menuarea") = "courses"
            Dim objCrsData As New CourseData
            ' The session teacher ID scopes LoadTaughtCourses. The view receives lstTaughtCourses,
            ' not the CourseData object.
            objCrsData.TeacherID = Session("LoggedinTeacherID")
            objCrsData.LoadTaughtCourses()
            Return View(objCrsData.lstTaughtCourses)
        Else

            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Function ViewCourseStudents(ID As Integer) As ActionResult
        If ATeacherLoggedIn() = True Then
            Session("menuarea") = "courses"
            Dim objCourseData As New CourseData
            With objCourseData
                .CourseID = ID
                .LoadCourseInfo()
                ' The course name and description are stored in Session before the ownership
                ' check, so they are set even when no students are loaded.
                Session("Coursename") = .Classname
                Session("CourseDesc") = .CourseDescription
                ' Students are loaded only when TeacherAlreadyTeachesCourse is True. Otherwise the
                ' view gets studentsList without LoadStudentsTaking having run.
                If .TeacherAlreadyTeachesCourse() Then
                    .LoadStudentsTaking()
                End If
            End With
            Return View(objCourseData.studentsList)
        Else

            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Function GetCourseDetails(iCourseID As Integer) As ActionResult
        Dim objCourseData As New CourseData
        objCourseData.CourseID = iCourseID
        objCourseData.LoadCourseInfo()
        ' Returns course details as JSON with GET allowed. Both dates are formatted with
        ' ToShortDateString, which follows the current culture, and CourseDescription is renamed
        ' to Description.
        Return Json(New With {objCourseData.CourseID, objCourseData.Classname, .Startdate = objCourseData.Startdate.ToShortDateString, .Enddate = objCourseData.Enddate.ToShortDateString, .Description = objCourseData.CourseDescription}, JsonRequestBehavior.AllowGet)
    End Function
End Class
End Namespace
