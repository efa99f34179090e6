Imports System.Web.Mvc
Namespace Controllers
''' <summary>
''' MVC controller for the admin schools and students area. Every action except the POST
''' UploadSchools checks general.AnAdminLoggedIn first, and non-admins are redirected away.
''' </summary>
Public Class AdminSchoolsController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Marks "adminschools" as the current menu area for admins. For non-admins, it copies
    ''' Session("For") into TempData so the target action can still read it after the redirect.
    ''' </summary>
    Function Index() As ActionResult
        'Check for admin 
        If general.AnAdminLoggedIn Then
            Session("menuarea") = "adminschools"
            Return View()
        Else
            'Direct to admin login page
            ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
            Session("For") = "ADMINISTRATORS"
            TempData("LoginPageFor") = Session("For")
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    ''' <summary>
    ''' Shows the upload page to admins. In normal use, that page is reached already filled by the
    ''' POST ImportExcel action.
    ''' </summary>
    Function UploadSchools() As ActionResult
        If general.AnAdminLoggedIn Then
            Return View()
        Else
            Return RedirectToAction("Index", "Home")
        End If

    End Function
    ''' <summary>
    ''' Saves the schools that ImportExcel parsed and stored in Session("SchoolsList"). It reads
    ''' them from the session, not from the lstSchools parameter. A missing session list gives
    ''' "Upload error", and an empty list gives the "Nothing to upload" message.
    ''' </summary>
    <HttpPost>
    Function UploadSchools(lstSchools As List(Of SchoolData)) As ActionResult
        If Session("SchoolsList") IsNot Nothing Then
            Dim lstSchoolsList As List(Of SchoolData) = DirectCast(Session("SchoolsList"), List(Of SchoolData))

            If lstSchoolsList.Count > 0 Then
                ' A Visual Basic array declaration gives the upper bound, so for 3 schools this
                ' array has indexes 0 to 3, and slot 3 stays Nothing.
                Dim outputs(lstSchoolsList.Count) As String
                Dim i As Integer = 0
                For Each school In lstSchoolsList
                    school.SaveSchoolInfo()
                    ' Each school contributes exactly one line of output: its success message if
                    ' it has one, otherwise its error message.
                    If Not String.IsNullOrEmpty(school.Successmessage) Then
                        outputs(i) = school.Successmessage
                    Else
                        outputs(i) = school.Errormessage
                    End If
                    school = Nothing
                    i = i + 1
                Next

                ViewBag.output = outputs
                ' Clears the stored list after one save pass, so posting the page again takes the
                ' "Upload error" branch and does not save the same schools twice.
                Session("SchoolsList") = Nothing

                Return View()
            Else
                ViewBag.Statusmessage = "Nothing to upload.  Questions/Answers list empty"
                Session("lstStudents") = Nothing

                Return View()
            End If
        Else
            ViewBag.Statusmessage = "Upload error"
            Session("lstStudents") = Nothing

            Return View()
        End If
    End Function
    ''' <summary>
    ''' Shows the file-picker page for importing a schools sheet.
    ''' </summary>
    Function ImportExcel() As ActionResult

        If general.AnAdminLoggedIn Then
            Return View()
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    ''' <summary>
    ''' Saves the posted file under ~/Content/Uploads and reads it by extension. Then it stores the
    ''' parsed schools in the session for the later save POST and renders the UploadSchools view
    ''' with that list.
    ''' </summary>
    <HttpPost>
    <ActionName("ImportExcel")>
    Function ImportExcel1() As ActionResult

        If general.AnAdminLoggedIn Then
            ' Created before the file checks, so an empty or rejected upload still stores and
            ' displays this object's SchoolsList.
            Dim schoolsdata As SchoolData = New SchoolData() 'For Now we only need a list to load data, not to save it
            If Request.Files("FileUpload1").ContentLength > 0 Then
                ' Lower-cased, so "Schools.XLSX" gives ".xlsx" and matches validFileTypes.
                Dim extension As String = System.IO.Path.GetExtension(Request.Files("FileUpload1").FileName).ToLower()
                Dim connString As String = ""

                Dim validFileTypes As String() = {".xls", ".xlsx", ".csv"}

                ' GetFileName strips any client-side folders, so only the bare name is placed
                ' inside the uploads folder.
                Dim path1 As String = String.Format("{0}/{1}", Server.MapPath("~/Content/Uploads"), System.IO.Path.GetFileName(Request.Files("FileUpload1").FileName))
                If Not System.IO.Directory.Exists(path1) Then
                    ' CreateDirectory does nothing when the folder already exists, so this is
                    ' harmless on later uploads.
                    System.IO.Directory.CreateDirectory(Server.MapPath("~/Content/Uploads"))
                End If

                If validFileTypes.Contains(extension) Then
                    ' An earlier upload with the same file name is deleted before SaveAs, so the
                    ' new file replaces it.
                    If System.IO.File.Exists(path1) Then System.IO.File.Delete(path1)
                    Request.Files("FileUpload1").SaveAs(path1)
                    ' The CSV branch only builds a DataTable for display in ViewBag.Data;
                    ' schoolsdata is not loaded, so the session list comes from the fresh object.
                    If extension = ".csv" Then
                        Dim dt As DataTable = Utility.ConvertCSVtoDataTable(path1)
                        ViewBag.Data = dt
                    ElseIf extension.Trim() = ".xls" Then    'Connection String to Excel Workbook

                        ' The Jet provider reads the older Excel 8.0 format. HDR=Yes makes the
                        ' first sheet row the column names. This branch loads schools but sets no
                        ' ViewBag.Data.
                        connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & path1 & ";Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""
                        schoolsdata.LoadSchoolsFromXLSandXLSX(path1, connString)
                    ElseIf extension.Trim() = ".xlsx" Then
                        ' The .xlsx branch uses the ACE provider with the Excel 12.0 format. The
                        ' same file is read twice: once into schoolsdata and once into a DataTable
                        ' for display.
                        connString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & path1 & ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2"""
                        schoolsdata.LoadSchoolsFromXLSandXLSX(path1, connString)
                        Dim dt As DataTable = Utility.ConvertXLSXtoDataTable(path1, connString)
                        ViewBag.Data = dt
                    End If
                Else
                    ViewBag.Error = "Please Upload Files in .xls, .xlsx or .csv format"
                End If

            End If

            ' This session entry is the only link between this import and the POST UploadSchools
            ' save.
            Session("SchoolsList") = schoolsdata.SchoolsList

            Return View("UploadSchools", schoolsdata.SchoolsList)
        Else
            Return RedirectToAction("Index", "Home")
        End If


    End Function

    ''' <summary>
    ''' Returns True only when the session account type is "student" or "teacher", the table has
    ''' exactly the columns Firstname, Lastname, JoinDate and School in that order
    ''' (case-insensitive), and every row's School resolves to an ID above 0. On the first failure,
    ''' it writes a message to strformatError and stops.
    ''' </summary>
    Private Function CheckInputDataDT(dt As DataTable, ByRef strformatError As String) As Boolean

        Dim FormatOK As Boolean = False
        If Not (Session("AccountType").ToString = "student" OrElse Session("AccountType").ToString = "teacher") Then
            strformatError = "Unknown account type"
            Return False
        End If
        ' A sheet with 5 columns fails here, before any names are checked.
        If dt.Columns.Count <> 4 Then
            FormatOK = False
            strformatError = "In the excel file, there must be exactly 4 columns of data only."
        Else
            Dim i As Integer = 0
            For Each column As DataColumn In dt.Columns
                ' The index i ties each position to one expected name. For example, columns
                ' "Lastname, Firstname, ..." fail at i = 0 with the "First column" message.
                Select Case i
                    Case 0
                        If column.ColumnName.ToLower = "firstname" Then
                            FormatOK = True
                        Else
                            FormatOK = False
                            strformatError = "First column in this excel sheet must be 'Firstname'"
                            Exit For
                        End If

                    Case 1
                        If column.ColumnName.ToLower = "lastname" Then
                            FormatOK = True
                        Else
                            FormatOK = False
                            strformatError = "Second column in this excel sheet must be 'Lastname'"
                            Exit For
                        End If

                    Case 2
                        If column.ColumnName.ToLower = "joindate" Then
                            FormatOK = True
                        Else
                            FormatOK = False
                            strformatError = "Third column in this excel sheet must be 'JoinDate'"
                            Exit For
                        End If
                    Case 3
                        If column.ColumnName.ToLower = "school" Then
                            FormatOK = True
                        Else
                            FormatOK = False
                            strformatError = "Fourth column in this excel sheet must be 'School'"
                            Exit For
                        End If


                End Select
                i = i + 1
            Next
        End If

        ' The row check runs only when all headers passed. A table with correct headers and no
        ' rows returns True, because this loop never runs.
        If FormatOK Then
            For Each dr As DataRow In dt.Rows
                ' Each School value is looked up by name, and any ID of 0 or less rejects the
                ' whole table.
                If general.GetSchoolID(dr!School.ToString) > 0 Then
                    FormatOK = True
                Else
                    FormatOK = False
                    strformatError = $"The School given for {dr!Firstname.ToString & " " & dr!Lastname.ToString} is not valid<br/>"
                    Exit For
                End If
            Next
        End If

        Return FormatOK

    End Function

    ''' <summary>
    ''' Creates one account per row from Firstname, Lastname and School, choosing the teacher or
    ''' student creator from Session("AccountType"). JoinDate is not read, and other account types
    ''' create nothing. Failures are added to strErrors instead of stopping the loop.
    ''' </summary>
    Private Sub CreateAccountsFromDT(dt As DataTable, ByRef strErrors As String)

        Dim strCreationStatus As String = ""
        Dim newdata As CreateAccountData

        For Each dr As DataRow In dt.Rows
            newdata = New CreateAccountData
            newdata.Firstname = dr!Firstname
            newdata.Lastname = dr!Lastname
            newdata.SelectedSchool = dr!School
            If Session("AccountType") = "teacher" Then
                If Not newdata.CreateTeacherAccount(strCreationStatus) Then
                    ' Teacher failures name the person and end with a break tag. Student failures
                    ' below append only the raw status text.
                    strErrors = strErrors & $"Account for : {newdata.Firstname & " " & newdata.Lastname}, Reason: {strCreationStatus}" & "<br/>"
                End If
            ElseIf Session("AccountType") = "student" Then
                If Not newdata.CreateStudentAccount(strCreationStatus) Then
                    strErrors = strErrors & strCreationStatus
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Admins are sent to the Teachers controller's account creation page. Session("AcctType") =
    ''' "Student" is set first so that page knows which kind of account to create.
    ''' </summary>
    Function AddStudent() As ActionResult
        If general.AnAdminLoggedIn = True Then
            Session("AcctType") = "Student"
            Return RedirectToAction("CreateStudentAccount", "Teachers")
        Else
            'Direct to admin login page
            ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
            Session("For") = "ADMINISTRATORS"
            TempData("LoginPageFor") = Session("For")
            ' Unlike the checks that send users Home, this one sends non-admins to the Login
            ' controller, with the "ADMINISTRATORS" marker passed through TempData.
            Return RedirectToAction("Index", "Login")
        End If


    End Function

    Function RemoveStudent() As ActionResult

        If general.AnAdminLoggedIn = True Then
            ' Loads the student list into the model so the view can offer a selection.
            Dim objStudentData As StudentData = New StudentData()
            objStudentData.LoadStudentsList()
            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function
    <HttpPost>
    Function RemoveStudent(objStudentData As StudentData) As ActionResult
        If general.AnAdminLoggedIn = True Then
            ' The name is looked up before removal, so the status message can still show it after
            ' the student is gone.
            Dim studentname As String = general.GetStudentName(objStudentData.SelectedStudent)
            ' Integer.Parse throws on a non-numeric value. Only IDs above 0 lead to a removal
            ' attempt.
            Dim intStudentID As Integer = Integer.Parse(objStudentData.SelectedStudent)
            If intStudentID > 0 Then
                Dim strError As String = ""
                If objStudentData.RemoveStudentFromSystem(strError) Then
                    ViewBag.StatusMessage = $"Selected SUBJECT is REMOVED '{studentname}'  from SYSTEM"

                Else
                    ViewBag.StatusMessage = strError
                End If
            End If
            ' The list is reloaded after any removal, so the removed student no longer appears in
            ' the returned view.
            objStudentData.LoadStudentsList()
            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function


    Function EditStudent() As ActionResult
        If general.AnAdminLoggedIn = True Then
            Dim objStudentData As StudentData = New StudentData()
            objStudentData.LoadStudentsList()
            Return View(objStudentData)
        Else
            'Direct to admin login page
            ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
            Session("For") = "ADMINISTRATORS"
            TempData("LoginPageFor") = Session("For")
            Return RedirectToAction("Index", "Login")
        End If


    End Function
    <HttpPost>
    Function EditStudent(objStudentData As StudentData) As ActionResult
        If general.AnAdminLoggedIn = True Then
            Dim strErrorUpdate As String = ""
            ' The list is reloaded before the update because only the posted fields are bound, and
            ' the view needs its student choices whether the update succeeds or not.
            objStudentData.LoadStudentsList()
            If objStudentData.UpdateStudentINSystem(strErrorUpdate) Then
                ViewBag.StatusMessage = "Successfully UPDATED selected student information"
            Else
                ViewBag.StatusMessage = strErrorUpdate
            End If
            Return View(objStudentData)
        Else
            Return RedirectToAction("Index", "Home")
        End If

    End Function

    Function ViewStudents() As ActionResult
        If general.AnAdminLoggedIn = True Then
            Dim objStudentData As StudentData = New StudentData()

            ' Returns every student's information as a list, which the view uses as its model.
            Dim lstStudentsList As List(Of StudentData) = objStudentData.GetAllStudentsInfoList

            Return View(lstStudentsList)
        Else
            Return RedirectToAction("Index", "Home")
        End If

    End Function
End Class
End Namespace
