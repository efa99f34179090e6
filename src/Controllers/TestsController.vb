Imports System.Security.Cryptography
Imports System.Web.Mvc

Namespace Controllers
''' <summary>
''' Teacher-facing management of tests. Each action except GetTestData checks
''' general.ATeacherLoggedIn and sends anyone else to Home. Most POST actions copy SelectedTest into
''' TestID, run one TestData operation, put the outcome in a status or error message, and reload the
''' lists the view needs.
''' </summary>
Public Class TestsController
    Inherits System.Web.Mvc.Controller

    ' GET: Tests
    Function Index() As ActionResult
        If general.ATeacherLoggedIn() Then
            ' menuarea is set on every teacher action so the layout can highlight the matching
            ' menu section.
            Session("menuarea") = "tests"
            Try
                LoadActiveIDs()

                ' All four session values must parse to numbers greater than zero. A missing or
                ' non-numeric value makes Int32.Parse throw, and the Catch below shows the same
                ' setup message, so both cases redirect to Welcome.
                If Int32.Parse(Session("CurrentClassID")) > 0 AndAlso Int32.Parse(Session("CurrentSubjectID")) > 0 AndAlso Int32.Parse(Session("SchoolID")) > 0 AndAlso Int32.Parse(Session("GradeLevelID")) > 0 Then
                    Return View()
                Else
                    TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting 
                        these first is required before using 'TESTS' section.  Please click on 'Edit Profile' link on the right side menu
                        to set these things"
                    Return RedirectToAction("Index", "Welcome")
                End If
            Catch ex As Exception
                TempData("StatusMessage") = "It looks like you have not yet set current class, current subject, school and/or grade level.  Setting 
                        these first is required before using 'TESTS' section.  Please click on 'Edit Profile' link on the right side menu
                        to set these things"
                Return RedirectToAction("Index", "Welcome")
            End Try

        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'GET: CreateTest
    Function CreateTest() As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            Dim objTestData As New TestData

            Dim objAssessmentData As New AssessmentData
            ' The assessments dropdown is built from the logged-in teacher's available assessments
            ' and copied onto the test model the view binds to.
            objAssessmentData.TeacherID = Session("LoggedinTeacherID")
            objAssessmentData.LoadAllAvailableAssessmentsDDL()

            objTestData.ListofAssessmentsDDL = objAssessmentData.ListofAssessmentsDDL


            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'POST: CreateTest
    <HttpPost()>
    Function CreateTest(ByVal objTestData As TestData) As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            With objTestData
                ' Only the calendar date is compared, so any time on today's date passes.
                ' Date.Parse throws if Testdate is empty or unparseable.
                If Date.Parse(objTestData.Testdate).Date < Date.Now.Date Then
                    objTestData.Errormessage = "Test date cannot be earlier than today"
                Else
                    ''Entry date is alright
                    .CreateTest()
                End If

                ' The dropdown is rebuilt after the post whether or not the test was created,
                ' because the list is not posted back with the form.
                Dim objAssessmentData As New AssessmentData
                objAssessmentData.TeacherID = Session("LoggedinTeacherID")
                objAssessmentData.LoadAllAvailableAssessmentsDDL()

                .ListofAssessmentsDDL = objAssessmentData.ListofAssessmentsDDL
            End With

            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'GET: RemoveTest
    Function RemoveTest() As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            Dim objTestData As New TestData

            objTestData.LoadTestsList()

            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'POST: RemoveTest
    <HttpPost()>
    Function RemoveTest(ByVal objTestData As TestData) As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            With objTestData
                ' TestID must be set from the selected dropdown value before the validity check
                ' and the removal, since both run against TestID.
                .TestID = .SelectedTest
                .TeacherID = Session("LoggedinteacherID")
                ' Removal needs two steps to succeed. If either the eligibility check or the
                ' delete fails, the status shows the Errormessage that step set.
                If .TestValidforRemoval() = True Then
                    If .RemoveTest() = True Then
                        ViewBag.StatusMessage = "Removed this test from your list"
                    Else
                        ViewBag.StatusMessage = .Errormessage
                    End If
                Else
                    ViewBag.StatusMessage = objTestData.Errormessage
                End If
                ' The list is reloaded after the attempt, so a removed test no longer appears in
                ' the dropdown.
                .LoadTestsList()
            End With
            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'GET: EditTest
    Function EditTest() As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            Dim objTestData As New TestData

            objTestData.LoadTestsList()

            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'POST: EditTest
    <HttpPost()>
    Function EditTest(ByVal objTestData As TestData) As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            With objTestData
                .TestID = .SelectedTest
                .TeacherID = Session("LoggedinteacherID")
                ' The teacher ID comes from the session key "LoggedinteacherID", written here with
                ' a lower-case t.
                If .UpdateTest() = True Then
                    ViewBag.StatusMessage = "Test updated successfully"
                Else
                    ViewBag.StatusMessage = .Errormessage
                End If
                .LoadTestsList()
            End With
            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'GET: GenerateTestNo
    Function GenerateTestNo() As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            Dim objTestData As New TestData

            objTestData.LoadTestsList()

            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'POST: GenerateTestNo
    <HttpPost()>
    Function GenerateTestNo(ByVal objTestData As TestData) As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            With objTestData
                .TestID = .SelectedTest
                ' The list is loaded before the check so the view can redisplay the dropdown
                ' whether or not a code is generated.
                .LoadTestsList()
                If .TestHasActiveTestNo() = False Then   'Only one active test no at a time is allowed
                    ' A code is drawn at least once and drawn again for as long as
                    ' IsTestNoNumberGivenAlready reports a match, so the saved code differs from
                    ' every code that check knows about.
                    Do
                        .TestNo.TestNo = ReturnTestCode()
                    Loop While .IsTestNoNumberGivenAlready() = True

                    .SaveTestNo()

                Else
                    objTestData.Errormessage = "This test already has an active test number.  Only one ACITVE test number is allowed per test."
                End If
            End With
            Return View(objTestData)

        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Four bytes from the cryptographic generator form a UInt32 between 0 and 4,294,967,295. Mod
    ''' 999,999,999 maps that to 0 to 999,999,998, and adding 1 gives 1 to 999,999,999, which fits
    ''' in an Int32 so CInt does not overflow. For example, a raw value of 999,999,999 gives 0 + 1 =
    ''' 1, formatted as "000000001".
    ''' </summary>
    Private Function ReturnTestCode() As Integer
        ' Initiate the random number generator
        Dim randomBytes(3) As Byte
        Using objRandomGenerator As RandomNumberGenerator = RandomNumberGenerator.Create()
            objRandomGenerator.GetBytes(randomBytes)
        End Using

        Dim strTestCode As String = (CInt(BitConverter.ToUInt32(randomBytes, 0) Mod 999999999UI) + 1).ToString("000000000")
        Return strTestCode
    End Function


    'GET: AssignTest
    Function AssignTest() As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            Dim objTestData As New TestData

            With objTestData
                .LoadTestsList()
                .LoadStudentstoAssigntoList()
            End With

            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'POST: AssignTest
    <HttpPost()>
    Function AssignTest(ByVal objTestData As TestData) As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "tests"

            With objTestData
                ' Both dropdown lists are loaded first, so the view has them on every outcome,
                ' including validation errors.
                .LoadTestsList()
                .LoadStudentstoAssigntoList()

                objTestData.TestID = objTestData.SelectedTest

                Dim bIsValidtoAssign As Boolean = False


                ' A test can be assigned only if it has at least one assessment and every
                ' assessment has at least one question.
                .LoadAssessmentsList()
                If .ListofAssessments.Count > 0 Then
                    bIsValidtoAssign = True

                    ' The loop stops at the first empty assessment. For example, with three
                    ' assessments where the second has no questions, the third is never checked
                    ' and bIsValidtoAssign stays False.
                    For Each objAssessment As AssessmentData In .ListofAssessments
                        objAssessment.LoadQuestionsList()
                        If objAssessment.ListofQuestions.Count = 0 Then
                            bIsValidtoAssign = False
                            objTestData.Errormessage = "One of the assessments in this test is blank.  Please make sure there are questions added to that assessment"
                            Exit For
                        Else
                            bIsValidtoAssign = True
                        End If
                    Next
                Else
                    bIsValidtoAssign = False
                    objTestData.Errormessage = "This test does not have any assessments in it.  Please make sure assessments are added to it before assigning to students"
                End If

                If bIsValidtoAssign = True Then
                    ' Checks run in this order: the test must not already be assigned to this
                    ' student, it must have an active code, and only then is it assigned.
                    If Not .TestAlreadyAssignedToStudent(objTestData.SelectedStudent) Then  'Check that a test of this name has not already been assigned to this student
                        If Not .TestHasActiveTestNo() Then  'if the test has no active test number show an error, cannot assign a test which does not have a test number
                            objTestData.Errormessage = "This test either has no test number generated for it or has expired and/or has been deactivated."

                        Else
                            ' LoadTestInfo fills Testname and the current TestNo, which the
                            ' notification message below quotes.
                            .LoadTestInfo()

                            .AssignTesttoStudent(objTestData.SelectedStudent)

                            ' The student's message includes the test's active code, which
                            ' Preliminaries in the student flow requires before a test can be
                            ' taken.
                            Dim sMessage As String = $"{ .Testname} has been assigned to you by your teacher.  Please use code '{ .TestNo.TestNo}' when taking it "
                            SendMessagetoStudent(Session("LoggedinTeacherID"), objTestData.SelectedStudent, sMessage)
                        End If

                    Else
                        objTestData.Errormessage = "There is already an incomplete test by this name assigned to this student"
                    End If

                Else  ''Test is not valid to assign..show validation error
                    ' This default applies only when no earlier check has already set an
                    ' Errormessage.
                    If String.IsNullOrEmpty(objTestData.Errormessage) Then objTestData.Errormessage = "A test must have at least one assessments in it.  This test has none.  Please add some assessments to it first"
                End If
            End With

            Return View(objTestData)
        Else
            Return RedirectToAction("Index", "Home")
        End If

    End Function

    Public Function ViewTests() As ActionResult
        If general.ATeacherLoggedIn() = True Then
            Session("menuarea") = "teststypes"
            Dim objTestData As New TestData
            With objTestData
                .TeacherID = Session("LoggedinTeacherID")
                .LoadTestsListReg()

                ' Each listed test loads its own assessments, one call per test, so the view can
                ' show the assessments under every test.
                For Each tst As TestData In .TestsList1
                    tst.LoadAssessmentsList()
                Next

            End With
            Return View(objTestData.TestsList1)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' This action and the two below follow the same pattern as ViewTests and differ only in which
    ''' TestData loader fills TestsList1.
    ''' </summary>
    Public Function ViewCompletedUnScoredTests() As ActionResult
        If general.ATeacherLoggedIn() = True Then
            Session("menuarea") = "teststypes"
            Dim objTestData As New TestData
            With objTestData
                .TeacherID = Session("LoggedinTeacherID")
                .LoadCompletedUnScoredTests()

                For Each tst As TestData In .TestsList1
                    tst.LoadAssessmentsList()
                Next

            End With
            Return View(objTestData.TestsList1)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Public Function ViewIncompleteTests() As ActionResult
        If general.ATeacherLoggedIn() = True Then
            Session("menuarea") = "teststypes"
            Dim objTestData As New TestData
            With objTestData
                .TeacherID = Session("LoggedinTeacherID")
                .LoadIncompleteTests()
                For Each tst As TestData In .TestsList1
                    tst.LoadAssessmentsList()
                Next
            End With
            Return View(objTestData.TestsList1)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Public Function ViewUnassignedTests() As ActionResult
        If general.ATeacherLoggedIn() = True Then
            Session("menuarea") = "teststypes"
            Dim objTestData As New TestData
            With objTestData
                .TeacherID = Session("LoggedinTeacherID")
                .LoadUnassignedTests()
                For Each tst As TestData In .TestsList1
                    tst.LoadAssessmentsList()
                Next
            End With
            Return View(objTestData.TestsList1)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' ID comes from the route or query string and is used as the test whose assigned students are
    ''' listed.
    ''' </summary>
    Public Function ViewStudentsTaking(ID As Integer) As ActionResult
        If general.ATeacherLoggedIn() = True Then
            Session("menuarea") = "teststypes"
            Dim objTestData As New TestData
            With objTestData
                .TeacherID = Session("LoggedinTeacherID")
                .TestID = ID
                .LoadStudentsTakingTest()
            End With
            Return View(objTestData.ListofStudentsAssignedTest)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    'Ajax 
    Public Function GetTestData(ByVal iTestID As Integer) As ActionResult

        Dim oTestData As New TestData

        oTestData.LoadTestInfo(iTestID)

        ' The test's details come back as a small JSON object. AllowGet lets an Ajax GET request
        ' receive it, which MVC otherwise refuses for JSON results.
        Return Json(New With {
            .Testname = oTestData.Testname,
            .Description = oTestData.Description,
            .StartDate = oTestData.Testdate,
            .Starttime = oTestData.Starttime,
            .Endtime = oTestData.Endtime}, JsonRequestBehavior.AllowGet)
    End Function
End Class
End Namespace
