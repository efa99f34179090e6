Imports System.Web.Mvc

Namespace Controllers
Public Class ClassesController
    Inherits System.Web.Mvc.Controller

    ' GET: Classes
    Public Function Index() As ActionResult
        If ATeacherLoggedIn() Then
            Session("menuarea") = "classes"
            Try
                ' LoadActiveIDs runs inside the Try, so an exception it raises also ends in the
                ' Welcome redirect below.
                LoadActiveIDs()
                ' All four session values must parse to integers greater than zero. Int32.Parse
                ' throws on a missing (Nothing) or non-numeric value, and the Catch turns that
                ' into the same redirect. For example, a CurrentClassID of "0" takes the Else
                ' branch, while an unset SchoolID throws and is caught.
                If Int32.Parse(Session("CurrentClassID")) > 0 AndAlso Int32.Parse(Session("CurrentSubjectID")) > 0 AndAlso Int32.Parse(Session("SchoolID")) > 0 AndAlso Int32.Parse(Session("GradeLevelID")) > 0 Then
                    Return View()
                Else
                    ' The message goes in TempData so that it is still available after the
                    ' redirect to the Welcome controller.
                    TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting 
                        these first is required before using 'CLASSES' section.  Please click on 'Edit Profile' link on the right side menu
                        to set these things"
                    Return RedirectToAction("Index", "Welcome")
                End If
            Catch ex As Exception
                TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting 
                        these first is required before using 'CLASSES' section.  Please click on 'Edit Profile' link on the right side menu
                        to set these things"
                Return RedirectToAction("Index", "Welcome")
            End Try
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    <HandleError()>
    Public Function AddClass() As ActionResult
        If ATeacherLoggedIn() Then
            Dim objClassData As New ClassData
            ' LoadClassesList fills the class choices that the AddClass form offers.
            objClassData.LoadClassesList()
            Return View(objClassData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost()>
    Public Function AddClass(objClassData As ClassData) As ActionResult
        If ATeacherLoggedIn() Then
            ' The choices are reloaded first, so the view returned at the end has them on every
            ' branch.
            objClassData.LoadClassesList()

            ' A non-numeric credit-hours value skips CreateClass entirely and only sets the status
            ' message.
            If IsNumeric(objClassData.NumCreditHrs) Then
                Dim strClassID As String = objClassData.SelectedClass
                Dim strMessage As String = ""
                ' When CreateClass returns False, strMessage (passed in empty) is shown as the
                ' status text.
                If objClassData.CreateClass(strMessage) Then
                    ' The class name is looked up from the selected class ID, which was captured
                    ' before CreateClass ran.
                    ViewBag.StatusMessage = $"Successfully ADDED '{GetClassName(strClassID)}' CLASS to {GetTeacherName()}'s list of CLASSES"
                Else
                    ViewBag.StatusMessage = strMessage

                End If
            Else
                ViewBag.StatusMessage = "Number of credit hours must be numeric"
            End If

            Return View(objClassData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    Public Function RemoveClass() As ActionResult
        If ATeacherLoggedIn() Then


            Dim objClassData As New ClassData
            ' The removal form lists only the classes returned by LoadTaughtClassesList.
            objClassData.LoadTaughtClassesList()
            Return View(objClassData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost()>
    Public Function RemoveClass(objClassData As ClassData) As ActionResult
        If ATeacherLoggedIn() Then

            ' Removal also requires a numeric credit-hours value before anything else is checked.
            If IsNumeric(objClassData.NumCreditHrs) Then
                Dim strClassID As String = objClassData.SelectedClass
                ' SelectedClass must hold a numeric ID for Int32.Parse. The class is removable
                ' only when this count is zero; for example, a count of 2 leaves the class in
                ' place and shows the "remove them first" message.
                Dim intsubjectscount As Integer = CountSubjectsForClass(Int32.Parse(strClassID))
                If intsubjectscount = 0 Then
                    Dim strMessage As String = ""
                    If objClassData.RemoveClass(strMessage) Then
                        ViewBag.StatusMessage = $"Successfully REMOVED '{GetClassName(strClassID)}' CLASS FROM {GetTeacherName()}'s list of CLASSES"
                    Else
                        ViewBag.StatusMessage = strMessage

                    End If
                Else
                    ViewBag.StatusMessage = "This class already has subjects being taught in it.  Please remove them first"
                End If
            Else
                ViewBag.StatusMessage = "Number of credit hours must be numeric"
            End If
            ' The list is reloaded after any outcome, so a class removed just now no longer
            ' appears in the returned form.
            objClassData.LoadTaughtClassesList()

            Return View(objClassData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Function ViewClasses() As ActionResult
        If ATeacherLoggedIn() = True Then
            Dim objClass As New ClassData
            Dim lstClasses As List(Of ClassData)
            ' GetTaughtClassesInfoList returns its list directly, and that list is the view's
            ' model.
            lstClasses = objClass.GetTaughtClassesInfoList
            Return View(lstClasses)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Public Function GetClassData(iClassID As Integer) As ActionResult
        Dim objClassData As New ClassData()
        objClassData.LoadClassInfo(iClassID)
        ' Returns the class's schedule and credit data as JSON, with GET allowed. NumCreditHrs
        ' appears twice: once under its own name and once as CreditHours.
        Return Json(New With {objClassData.NumCreditHrs, objClassData.ClassDuration, .CreditHours = objClassData.NumCreditHrs, objClassData.StartDate, objClassData.EndDate, objClassData.Starttime, objClassData.Endtime}, JsonRequestBehavior.AllowGet)
    End Function

    Public Function GetTeacherData(iTeacherID As Integer) As ActionResult
        Dim objTeacherData As New TeacherData
        objTeacherData.TeacherID = iTeacherID
        ' TeacherID is set before LoadTeacherInfo. Only Joindate is returned, as JSON that GET may
        ' fetch.
        objTeacherData.LoadTeacherInfo()
        Return Json(New With {objTeacherData.Joindate}, JsonRequestBehavior.AllowGet)

    End Function
End Class
End Namespace
