Imports System.Web.Mvc
Imports System.Web
Imports System.IO

Namespace Controllers
''' <summary>
''' Teacher-facing actions for creating student accounts, enrolling students in courses and
''' bulk-importing students from spreadsheets. Most actions first check general.ATeacherLoggedIn and
''' send anyone else to Home/Index, then record "teachersstudents" as the current menu area in
''' session.
''' </summary>
Public Class TeachersStudentsController
    Inherits System.Web.Mvc.Controller

    ' GET: TeacherStudents
    Function Index() As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "teachersstudents"
            ' The landing page needs no model; it is only a view reached once the teacher check
            ' passes.
            Return View()
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Function CreateStudentAccount() As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "teachersstudents"
            Dim objStudentData As StudentData
            ' A fresh model gets its school and grade-level lists before rendering, so the form's
            ' selection lists have data on first display.
            objStudentData = New StudentData()
            objStudentData.LoadSchoolsList()
            objStudentData.LoadGradeLevelsList()
            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Validation runs in a fixed order: the join date first, then CheckData, and the account is
    ''' created only if both pass. The school and grade lists are reloaded on every path before the
    ''' same view is redisplayed.
    ''' </summary>
    <HttpPost()>
    Function CreateStudentAccount(ByVal objStudentData As StudentData) As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "teachersstudents"
            With objStudentData
                ' Messages are cleared first so that only the outcome of this post is shown.
                .Errormessage = ""
                .Successmessage = ""
                ' Only the date parts are compared, so today is accepted and yesterday is
                ' rejected. Joindate must parse with Date.Parse or this line throws before any
                ' other check runs.
                If (Date.Parse(.Joindate).Date < Date.Now.Date) Then
                    objStudentData.Errormessage = "Join Date must Not be earlier than today"
                ElseIf (CheckData(objStudentData)) Then
                    objStudentData.CreateStudentAccount()
                    objStudentData.LoadSchoolsList()
                    objStudentData.LoadGradeLevelsList()
                Else
                    objStudentData.LoadSchoolsList()
                    objStudentData.LoadGradeLevelsList()
                End If
            End With

            ' The view is named explicitly because the form is redisplayed with its messages on
            ' every outcome rather than redirecting.
            Return View("CreateStudentAccount", objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Returns True only if every rule passes, and stops at the first failure, so the user sees one
    ''' message at a time. A missing last name is reported only after a first name is present.
    ''' IsNullOrEmpty lets whitespace-only names through. SelectedSchool = 0 is treated as "nothing
    ''' chosen".
    ''' </summary>
    Private Function CheckData(ByVal objStudentData As StudentData) As Boolean
        Dim blnretVal As Boolean = False
        Session("menuarea") = "teachersstudents"

        If String.IsNullOrEmpty(objStudentData.Firstname) Then
            blnretVal = False
            objStudentData.Errormessage = "First name is required"
        ElseIf String.IsNullOrEmpty(objStudentData.Lastname) Then
            blnretVal = False
            objStudentData.Errormessage = "Last name is required"
        ElseIf objStudentData.SelectedSchool = 0 Then
            blnretVal = False
            objStudentData.Errormessage = "A school selection is required"
        Else
            blnretVal = True
        End If
        Return blnretVal
    End Function

    Function AddStudenttoClass() As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "teachersstudents"
            ' The GET form needs the teacher's own courses and the student list for its two
            ' selectors.
            Dim objStudentData As New StudentData
            With objStudentData
                'get classes from this teacher
                .LoadCoursesTaughtbyTeacher()
                'get all students from their school (a student can be in more than 1 class)
                .LoadStudentsList()
            End With

            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Both lists are reloaded before anything else so the view can redraw its selectors whatever
    ''' happens next. If either selection is 0 no add is attempted and no status message is set.
    ''' Otherwise the status shows Successmessage or Errormessage depending on what
    ''' AddStudenttoCourse returns.
    ''' </summary>
    <HttpPost()>
    Function AddStudenttoClass(ByVal objStudentData As StudentData) As ActionResult
        If general.ATeacherLoggedIn Then
            Session("menuarea") = "teachersstudents"
            With objStudentData
                'get classes from this teacher
                .LoadCoursesTaughtbyTeacher()
                'get students
                .LoadStudentsList()
                'Have a student and a class been selected?
                If .SelectedStudent > 0 AndAlso .SelectedCourse > 0 Then
                    'Add the student to the class
                    If .AddStudenttoCourse Then
                        ViewBag.Statusmessage = .Successmessage
                    Else
                        ViewBag.Statusmessage = .Errormessage
                    End If
                End If
            End With
            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Function RemoveStudentFromClass() As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "teachersstudents"
            ' Only the teacher's courses are loaded here; students are not part of this model on
            ' the GET request.
            Dim objStudentData As New StudentData
            With objStudentData
                'get classes from this teacher
                .LoadCoursesTaughtbyTeacher()
                ' Returning from inside the With block ends both the block and the action.
                Return View(objStudentData)
            End With
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    ''' <summary>
    ''' The removal happens before the course list is reloaded, so the redisplayed view reflects the
    ''' state after the delete. A selection of 0 for either field gives the "both must be selected"
    ''' message and nothing is removed.
    ''' </summary>
    <HttpPost()>
    Function RemoveStudentFromClass(ByVal objStudentData As StudentData) As ActionResult
        If general.ATeacherLoggedIn() Then
            Session("menuarea") = "teachersstudents"
            With objStudentData
                'What class and student have been selected?
                If (.SelectedCourse > 0) And (.SelectedStudent > 0) Then
                    'Delete the student from class
                    If .RemoveStudentFromCourse Then
                        ViewBag.Statusmessage = .Successmessage
                    Else
                        ViewBag.Statusmessage = .Errormessage
                    End If
                Else
                    ViewBag.StatusMessage = "BOTH COURSE AND student MUST be selected"
                End If
                'get classes from this teacher
                .LoadCoursesTaughtbyTeacher()
            End With

            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Function ViewStudents() As ActionResult
        If general.ATeacherLoggedIn = True Then
            Session("menuarea") = "teachersstudents"
            ' The temporary StudentData exists only to call GetStudentsinTeacherCourses, and its
            ' list becomes the view's model.
            With New StudentData
                Dim students As List(Of StudentData) = .GetStudentsinTeacherCourses()
                Return View(students)
            End With
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    Function BulkCreateStudents() As ActionResult
        ' The menu area is recorded before the login check here, so it is set even for visitors
        ' who are redirected.
        Session("menuarea") = "teachersstudents"
        If general.ATeacherLoggedIn() Then
            Return View()
        Else
            Return RedirectToAction("Index", "Home")
        End If

    End Function

    ''' <summary>
    ''' Works only from the list that ImportExcel stored in Session("lstStudents"). Each student is
    ''' created in order, and one message per student is kept in an array at the same index as the
    ''' list. The session entry is cleared on every path so a later import starts fresh.
    ''' </summary>
    <HttpPost()>
    Function BulkCreateStudents(ByVal lstQAs As List(Of BulkLoadQuestionAnswers)) As ActionResult
        If Session("lstStudents") Is Nothing = False Then
            Session("menuarea") = "teachersstudents"
            'The list of new student accounts to create
            'a) Get the list of Student instances sent back from user's edits
            Dim lstStudents As List(Of StudentData) = Session("lstStudents")
            ' An empty stored list creates nothing and returns the empty-list message.
            If lstStudents.Count > 0 Then
                'strErrors stores all errors (even those generated from the database)
                Dim strErrors() As String
                ' ReDim takes the upper bound, so Count - 1 gives exactly one slot per student:
                ' three students give slots 0 to 2.
                ReDim strErrors(lstStudents.Count - 1)

                Dim iStudentIndex As Integer = 0
                'b) Loop through and create student accounts for those not yet created
                For Each objStudent As StudentData In lstStudents
                    objStudent.CreateStudentAccount()
                    'Store the error message associated with each student in list
                    If String.IsNullOrEmpty(objStudent.Successmessage) = False Then
                        strErrors(iStudentIndex) = objStudent.Successmessage
                    Else
                        strErrors(iStudentIndex) = objStudent.Errormessage
                    End If
                    iStudentIndex += 1
                Next
                'Send all the status messages back to the browser
                ViewBag.output = strErrors
                'Drop this variable so another file can be imported later
                Session("lstStudents") = Nothing
                Return View()
            Else
                ViewBag.Statusmessage = "Nothing to upload.  Questions/Answers list empty"
                'Drop this variable so another file can be imported later
                Session("lstStudents") = Nothing
                Return View()
            End If
        Else
            ViewBag.Statusmessage = "Upload error"
            'Drop this variable so another file can be imported later
            Session("lstStudents") = Nothing
            Return View()
        End If
    End Function

    Function ImportExcel() As ActionResult
        If general.ATeacherLoggedIn() Then
            Return View()
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    ''' <summary>
    ''' ActionName lets this parameterless POST handler answer to ImportExcel, since VB cannot
    ''' declare two parameterless ImportExcel functions.
    ''' </summary>
    <ActionName("ImportExcel"), HttpPost()>
    Function ImportExcel1() As ActionResult
        If general.ATeacherLoggedIn() Then
            Dim objStudentData As StudentData = New StudentData
            ' Nothing is parsed or saved when the posted file is empty; the action then falls
            ' through to storing the model's list unchanged.
            If Request.Files("FileUpload1").ContentLength > 0 Then
                Dim fileExtension As String = System.IO.Path.GetExtension(Request.Files("FileUpload1").FileName).ToLower()

                Dim conString As String = ""
                'You can only import these file formats
                Dim arFormats() As String = New String() {".xls", ".xlsx", ".csv"}
                'Check to see if a file of the same name is in the Uploads folder
                Dim strFilename As String = $"{Server.MapPath("~/Content/Uploads")}/{Path.GetFileName(Request.Files("FileUpload1").FileName) }"
                If (Directory.Exists(strFilename) = False) Then
                    'the File folder to store uploaded CSV file does not exist so create one.
                    Directory.CreateDirectory(Server.MapPath("~/Content/Uploads"))
                End If
                'Is the uploaded file of expected types?
                If arFormats.Contains(fileExtension) = True Then
                    'Yes
                    'Save the uploaded object
                    'Has a file of the same name already been uploaded?
                    If System.IO.File.Exists(strFilename) Then
                        'Yes so delete the file
                        System.IO.File.Delete(strFilename)
                    End If
                    'Save file
                    Request.Files("FileUpload1").SaveAs(strFilename)
                    ' The three formats are handled differently. A CSV only becomes a DataTable in
                    ' ViewBag.Data, .xls only loads students through OLE DB, and .xlsx does both.
                    ' HDR=Yes makes the first sheet row supply the column names.
                    If fileExtension = ".csv" Then
                        Dim dt As DataTable = Utility.ConvertCSVtoDataTable(strFilename)
                        ViewBag.Data = dt
                    ElseIf fileExtension.Trim = ".xls" Then
                        'Connection String to Excel Workbook
                        conString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFilename & ";Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""
                        objStudentData.LoadStudentsFromXLSandXLSX(strFilename, conString)
                    ElseIf fileExtension.Trim = ".xlsx" Then
                        conString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFilename & ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2"""
                        Dim dt As DataTable = Utility.ConvertXLSXtoDataTable(strFilename, conString)
                        ViewBag.Data = dt
                        objStudentData.LoadStudentsFromXLSandXLSX(strFilename, conString)
                    End If
                Else
                    ViewBag.Error = "Please Upload Files in .xls, .xlsx or .csv format"
                End If
            End If
            ' The list stored here is what the bulk-create POST later reads and creates accounts
            ' from. It is stored even when no file was sent or the format was rejected, in which
            ' case it holds whatever the new StudentData started with.
            Session("lstStudents") = objStudentData.StudentsDataList
            Return View("BulkCreateStudents", objStudentData.StudentsDataList)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Checks a DataTable before accounts are made from it, returning True or False and passing the
    ''' first problem back through strformatError. The session account type must be "student" or
    ''' "teacher". Then come the header checks, then a school lookup for each row.
    ''' </summary>
    Private Function CheckInputDataDT(ByVal dt As DataTable, ByRef strformatError As String) As Boolean
        Dim blnOKtoCreate As Boolean = False
        If Session("AccountType").ToString <> "student" AndAlso Session("AccountType").ToString <> "teacher" Then
            strformatError = "Unknown account type"
            Return False
        End If


        ' Headers must be exactly Firstname, Lastname, JoinDate and School, in that order,
        ' compared in lower case. For example, a sheet headed Firstname, Surname, ... fails at the
        ' second column with the Lastname message.
        If dt.Columns.Count <> 4 Then
            blnOKtoCreate = False
            strformatError = "In the excel file, there must be exactly 4 columns of data only."
        Else
            Dim iCol As Integer = 0
            For Each objColumn As DataColumn In dt.Columns
                Select Case iCol
                    Case 0
                        If objColumn.ColumnName.ToLower = "firstname" Then
                            blnOKtoCreate = True
                        Else
                            blnOKtoCreate = False
                            strformatError = "First column in this excel sheet must be 'Firstname'"
                            Exit For
                        End If
                    Case 1
                        If objColumn.ColumnName.ToLower = "lastname" Then
                            blnOKtoCreate = True
                        Else
                            blnOKtoCreate = False
                            strformatError = "Second column in this excel sheet must be 'Lastname'"
                            Exit For
                        End If
                    Case 2
                        If objColumn.ColumnName.ToLower = "joindate" Then
                            blnOKtoCreate = True
                        Else
                            blnOKtoCreate = False
                            strformatError = "Third column in this excel sheet must be 'JoinDate'"
                            Exit For
                        End If
                    Case 3
                        If objColumn.ColumnName.ToLower = "school" Then
                            blnOKtoCreate = True
                        Else
                            blnOKtoCreate = False
                            strformatError = "Fourth column in this excel sheet must be 'School'"
                            Exit For
                        End If
                End Select
                iCol += 1
            Next
        End If
        ' Rows are checked only after the headers pass. Each School cell must map to an ID above
        ' 0. The first bad row ends the loop, and its student's name goes into the message. A
        ' table with correct headers and no rows returns True.
        If blnOKtoCreate Then
            For Each objRow As DataRow In dt.Rows
                'Data must be valid for account to be created
                'Check Schools
                If general.GetSchoolID(objRow("School").ToString) > 0 Then
                    blnOKtoCreate = True
                Else
                    blnOKtoCreate = False
                    strformatError = $"The School given for {objRow("Firstname").ToString & " " & objRow("Lastname").ToString} is not valid<br/>"
                    Exit For
                End If
            Next
        End If
        Return blnOKtoCreate
    End Function


    ''' <summary>
    ''' Builds one CreateAccountData per row and creates a teacher or student account based on the
    ''' session account type. Failures are appended to the ByRef strErrors. Teacher failures are
    ''' prefixed with the person's name and end in &lt;br/&gt;, while student failures add the
    ''' returned text as is.
    ''' </summary>
    Private Sub CreateAccountsFromDT(ByVal dt As DataTable, ByRef strErrors As String)
        Dim strformatError As String = ""
        For Each objRow As DataRow In dt.Rows
            Dim objCreateAccountData As New CreateAccountData

            objCreateAccountData.Firstname = objRow("Firstname")
            objCreateAccountData.Lastname = objRow("Lastname")
            'School might be wrong
            objCreateAccountData.SelectedSchool = objRow("School")
            'Create the student account in the database
            If Session("AccountType") = "teacher" Then
                If objCreateAccountData.CreateTeacherAccount(strformatError) = False Then
                    strErrors = strErrors & $"Account for : {objCreateAccountData.Firstname & " " & objCreateAccountData.Lastname}, Reason: {strformatError}" & "<br/>"
                End If
            ElseIf Session("AccountType") = "student" Then
                If objCreateAccountData.CreateStudentAccount(strformatError) = False Then
                    strErrors = strErrors & strformatError
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns, as JSON, the students of the school that the logged-in teacher belongs to. The
    ''' teacher is loaded from Session("LoggedinTeacherID") to find that SchoolID. AllowGet is
    ''' needed because MVC refuses JSON on GET requests by default.
    ''' </summary>
    Function GetStudentsData(ByVal iClassID As Integer) As ActionResult
        If general.ATeacherLoggedIn() Then
            Dim objStudentData As StudentData = New StudentData
            'Get all the classes the teacher teaches
            objStudentData.LoadTaughtClassesList()
            Dim objTeacherData As TeacherData = New TeacherData()
            objTeacherData.TeacherID = CInt(Session("LoggedinTeacherID"))
            objTeacherData.LoadTeacherInfo()
            objStudentData.LoadStudentsFromThisSchoolList(objTeacherData.SchoolID)
            'JSON ACTIONRESULT
            Return Json(objStudentData.StudentsList, JsonRequestBehavior.AllowGet)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Class members are loaded only when TeacherAlreadyTeachesCourse confirms the course belongs
    ''' to this teacher. Otherwise StudentsList is returned without loading class members.
    ''' </summary>
    Function GetStudentsAlreadyinClassData(ByVal iClassID As Integer) As ActionResult
        If general.ATeacherLoggedIn() Then
            Dim objStudentData As StudentData = New StudentData
            'Get all the classes the teacher teaches
            objStudentData.LoadTaughtClassesList()
            If (New CourseData With {.CourseID = iClassID}).TeacherAlreadyTeachesCourse() Then
                objStudentData.LoadStudentsAlreadyinClass(iClassID)
            End If
            'JSON ACTIONRESULT
            Return Json(objStudentData.StudentsList, JsonRequestBehavior.AllowGet)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    ''' <summary>
    ''' Unlike the other JSON actions, this one also admits administrators. It returns only the join
    ''' date, wrapped in an anonymous object so the JSON has a single Joindate property.
    ''' </summary>
    Function GetstudentData(ByVal iStudentID As Integer) As ActionResult
        'The administrator's EditStudent page reads the join date here too
        If general.ATeacherLoggedIn() OrElse general.AnAdminLoggedIn() Then
            Dim objStudentData As StudentData = New StudentData()
            objStudentData.LoadStudentInfo(iStudentID)
            Return Json(New With {.Joindate = objStudentData.Joindate}, JsonRequestBehavior.AllowGet)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' The same course-ownership check guards the lookup. A course the teacher does not teach
    ''' returns studentsList without loading anyone. Visitors who are not teachers get a redirect
    ''' instead of JSON.
    ''' </summary>
    Function GetStudentsTakingCourse(ByVal iCourseID As Integer) As ActionResult
        If general.ATeacherLoggedIn() Then
            Dim objCourseData As CourseData = New CourseData()
            objCourseData.CourseID = iCourseID
            If objCourseData.TeacherAlreadyTeachesCourse() Then
                objCourseData.LoadStudentsTaking()
            End If
            Return Json(objCourseData.studentsList, JsonRequestBehavior.AllowGet)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
End Class
End Namespace
