' Serves the admin-only teacher pages, using the same admin gate and load, act and reload pattern
' as the student pages. It also runs a two-step bulk import. First, the ImportExcel POST saves an
' uploaded spreadsheet under ~/Content/Uploads, loads the teachers into
' TeacherData.TeachersDataList, and keeps that list in Session("lstTeachers") for a preview. Then
' the BulkCreateTeachers POST reads the list back from Session, creates each account, and collects
' one message per teacher. The two private helpers check a DataTable's columns and schools and
' create accounts row by row, choosing by Session("AccountType").
Imports System.Web.Mvc
Imports System.IO
Namespace Controllers
    Public Class AdminTeachersController
        Inherits System.Web.Mvc.Controller

        '
        ' GET: /AdminTeachers/
        Function Index() As ActionResult
            If general.AnAdminLoggedIn Then
                Session("menuarea") = "adminteachers"
                Return View()
            Else
                ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
                Session("For") = "ADMINISTRATORS"
                TempData("LoginPageFor") = Session("For")
                Return RedirectToAction("Index", "Home")
            End If
        End Function
        ''' <summary>
        ''' Shows the bulk-creation page only to admins; other users go to Home.
        ''' </summary>
        Function BulkCreateTeachers() As ActionResult
            'This action should strictly be for administrators.  other users should be axed
            If general.AnAdminLoggedIn Then
                Return View()
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
        <HttpPost> _
        Function BulkCreateTeachers(ByVal lstQAs As List(Of BulkLoadQuestionAnswers)) As ActionResult
            If Not general.AnAdminLoggedIn Then
                Return RedirectToAction("Index", "Home")
            End If
            ' The teachers to create come from Session("lstTeachers"), not from the posted
            ' parameter. ImportExcel's POST must have run earlier in the same session, or the
            ' "Upload error" branch is taken.
            If Not Session("lstTeachers") Is Nothing Then
                Dim lstTeachers As List(Of TeacherData) = CType(Session("lstTeachers"), List(Of TeacherData))
                If lstTeachers.Count > 0 Then
                    Dim strOutput(lstTeachers.Count) As String
                    Dim i As Integer = 0
                    For Each objTeacher As TeacherData In lstTeachers
                        ' CreateTeacherAccount reports through the Successmessage and Errormessage
                        ' properties rather than a return value. A non-empty success message is
                        ' preferred, so each teacher adds one line, and i keeps those lines in
                        ' list order.
                        objTeacher.CreateTeacherAccount()
                        If Not String.IsNullOrEmpty(objTeacher.Successmessage) Then
                            strOutput(i) = objTeacher.Successmessage
                        Else
                            strOutput(i) = objTeacher.Errormessage
                        End If
                        objTeacher = Nothing
                        i += 1
                    Next
                    ViewBag.output = strOutput
                    ' Clearing the stored list means that posting again finds nothing in Session
                    ' and shows "Upload error" instead of creating the same accounts a second
                    ' time.
                    Session("lstTeachers") = Nothing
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
        '
        ' GET: /AdminTeachers/AddTeacher
        Function AddTeacher() As ActionResult
            If general.AnAdminLoggedIn = True Then
                ' The account type is put in Session before the redirect so it is available to the
                ' creation page on the next request.
                Session("AcctType") = "teacher"
                Return RedirectToAction("CreateTeacherAccount", "Home")
            Else
                ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
                Session("For") = "ADMINISTRATORS"
                TempData("LoginPageFor") = Session("For")
                Return RedirectToAction("Index", "Login")
            End If
        End Function
        '
        ' GET: /AdminTeachers/RemoveTeacher
        Function RemoveTeacher() As ActionResult
            If general.AnAdminLoggedIn = True Then
                Dim objTeacherdata As New TeacherData
                objTeacherdata.LoadTeachersList()
                Return View(objTeacherdata)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
        '
        ' POST: /AdminTeachers/RemoveTeacher
        <HttpPost> _
        Function RemoveTeacher(ByVal objTeacherData As TeacherData) As ActionResult
            If general.AnAdminLoggedIn = True Then
                ' The name is looked up before the removal so it can still be shown in the status
                ' message once the record is gone.
                Dim strTeacherName As String = general.GetTeacherName(CInt(objTeacherData.SelectedTeacher))
                ' Only a positive selected id leads to a removal attempt; a zero selection just
                ' re-renders the list.
                If Integer.Parse(objTeacherData.SelectedTeacher) > 0 Then
                    Dim strErr As String = ""
                    If objTeacherData.RemoveTeacherFromSystem(strErr) Then
                        ViewBag.StatusMessage = String.Format("Selected TEACHER is REMOVED '{0}'  from SYSTEM", strTeacherName)
                    Else
                        ViewBag.StatusMessage = strErr
                    End If
                End If
                ' The posted model does not carry the teacher list, so it is reloaded for the
                ' view's selection list, after the removal.
                objTeacherData.LoadTeachersList()
                Return View(objTeacherData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
        '
        ' GET: /AdminTeachers/EditTeacher
        Function EditTeacher() As ActionResult
            If general.AnAdminLoggedIn = True Then
                Dim objTeacherdata As New TeacherData
                objTeacherdata.LoadTeachersList()
                Return View(objTeacherdata)
            Else
                ViewBag.LoginPageHeader = "The admin area of the site needs you to have admin priveleges.  Please log in as admin"
                Session("For") = "ADMINISTRATORS"
                TempData("LoginPageFor") = Session("For")
                Return RedirectToAction("Index", "Login")
            End If
        End Function
        '
        ' POST: /AdminTeachers/EditTeacher
        <HttpPost> _
        Function EditTeacher(ByVal objTeacherData As TeacherData) As ActionResult
            If general.AnAdminLoggedIn = True Then
                Dim strError As String = ""
                ' The list is loaded before the update, so the selector is read before the edited
                ' values are applied.
                objTeacherData.LoadTeachersList()
                If objTeacherData.UpdateTeacherINSystem(strError) = True Then
                    ViewBag.StatusMessage = "Successfully UPDATED selected teacher information"
                Else
                    ViewBag.StatusMessage = strError
                End If
                Return View(objTeacherData)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
        '
        ' GET: /AdminTeachers/ViewTeachers
        Function ViewTeachers() As ActionResult
            If general.AnAdminLoggedIn = True Then
                Dim teacher As New TeacherData
                ' GetAllTeachersInfoList is reached through a new instance, and its List(Of
                ' TeacherData) is the view model.
                Dim lstTeachers As List(Of TeacherData) = teacher.GetAllTeachersInfoList
                Return View(lstTeachers)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function
        '
        ' GET: /AdminTeachers/ImportExcel
        Function ImportExcel() As ActionResult
            If general.AnAdminLoggedIn Then 'For folks with admin account
                Return View()
            Else
                Return RedirectToAction("Index", "Home")
            End If

        End Function
        '
        ' POST: /AdminTeachers/ImportExcel
        <HttpPost()> _
        <ActionName("ImportExcel")> _
        Function ImportExcel1() As ActionResult
            If general.AnAdminLoggedIn Then 'For folks with admin account
                Dim objTeacher As New TeacherData
                ' If the upload is empty (ContentLength 0), all file handling is skipped, but the
                ' code still falls through to store objTeacher's list in Session and render the
                ' preview.
                If Request.Files("FileUpload1").ContentLength > 0 Then
                    Dim fileExtension As String = System.IO.Path.GetExtension(Request.Files("FileUpload1").FileName).ToLower()
                    Dim connectionString As String = ""
                    Dim allowedExtensions() As String = {".xls", ".xlsx", ".csv"}
                    ' GetFileName keeps only the client's file name without any path, so two
                    ' uploads with the same name end up at the same location.
                    Dim fileLocation As String = String.Format("{0}/{1}", Server.MapPath("~/Content/Uploads"), System.IO.Path.GetFileName(Request.Files("FileUpload1").FileName))
                    If Not Directory.Exists(fileLocation) Then
                        ' CreateDirectory does nothing when the Uploads folder already exists.
                        Directory.CreateDirectory(Server.MapPath("~/Content/Uploads"))
                    End If
                    ' The extension was lowercased above, so "Teachers.XLSX" matches ".xlsx".
                    If allowedExtensions.Contains(fileExtension) Then
                        ' Any earlier file at this location is deleted first, so SaveAs writes a
                        ' fresh copy.
                        If System.IO.File.Exists(fileLocation) Then
                            System.IO.File.Delete(fileLocation)
                        End If
                        Request.Files("FileUpload1").SaveAs(fileLocation)
                        If fileExtension = ".csv" Then
                            ' The .csv branch does not fill objTeacher.TeachersDataList. It builds a
                            ' DataTable for the view instead.
                            Dim csvData As DataTable = Utility.ConvertCSVtoDataTable(fileLocation)
                            ViewBag.Data = csvData
                        ElseIf fileExtension.Trim = ".xls" Then
                            ' HDR=Yes makes the first sheet row supply the column names. The .xls
                            ' branch uses the Excel 8.0 OLE DB provider and the .xlsx branch the
                            ' Excel 12.0 one.
                            connectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fileLocation & ";Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""
                            objTeacher.LoadTeachersFromXLSandXLSX(fileLocation, connectionString)
                        ElseIf fileExtension.Trim = ".xlsx" Then
                            connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fileLocation & ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2"""
                            objTeacher.LoadTeachersFromXLSandXLSX(fileLocation, connectionString)
                            ' For .xlsx the file is read a second time into a DataTable for
                            ' display; the .xls branch sets no ViewBag.Data.
                            Dim dt As DataTable = Utility.ConvertXLSXtoDataTable(fileLocation, connectionString)
                            ViewBag.Data = dt
                        End If
                    Else
                        ViewBag.Error = "Please Upload Files in .xls, .xlsx or .csv format"
                    End If
                End If
                ' The same list is both kept in Session for the later BulkCreateTeachers POST and
                ' passed to the preview view, so the admin sees exactly what will be created.
                Session("lstTeachers") = objTeacher.TeachersDataList
                Return View("BulkCreateTeachers", objTeacher.TeachersDataList)
            Else
                Return RedirectToAction("Index", "Home")
            End If
        End Function

        ''' <summary>
        ''' Checks an uploaded table in three stages and stops at the first failure, putting the
        ''' reason in strformatError. First, Session("AccountType") must be "student" or "teacher".
        ''' Second, there must be exactly four columns, named firstname, lastname, joindate and
        ''' school in that order, ignoring case. Third, every row's School must resolve through
        ''' general.GetSchoolID to an id above zero.
        ''' </summary>
        Private Function CheckInputDataDT(ByVal dt As DataTable, ByRef strformatError As String) As Boolean
            Dim result As Boolean = False
            If Not Session("AccountType").ToString = "student" AndAlso Not Session("AccountType").ToString = "teacher" Then
                strformatError = "Unknown account type"
                Return False
            End If
            If dt.Columns.Count <> 4 Then
                result = False
                strformatError = "In the excel file, there must be exactly 4 columns of data only."
            Else
                ' counter holds the column's position because order matters: a sheet whose columns
                ' are Lastname, Firstname, JoinDate, School fails at position 0.
                Dim counter As Integer = 0
                For Each col As DataColumn In dt.Columns
                    Select Case counter
                        Case 0
                            If col.ColumnName.ToLower = "firstname" Then
                                result = True
                            Else
                                result = False
                                strformatError = "Second column in this excel sheet must be 'Firstname'"
                                Exit For
                            End If
                        Case 1
                            If col.ColumnName.ToLower = "lastname" Then
                                result = True
                            Else
                                result = False
                                strformatError = "Third column in this excel sheet must be 'Lastname'"
                                Exit For
                            End If
                        Case 2
                            If col.ColumnName.ToLower = "joindate" Then
                                result = True
                            Else
                                result = False
                                strformatError = "Third column in this excel sheet must be 'JoinDate'"
                                Exit For
                            End If
                        Case 3
                            If col.ColumnName.ToLower = "school" Then
                                result = True
                            Else
                                result = False
                                strformatError = "Third column in this excel sheet must be 'School'"
                                Exit For
                            End If
                    End Select
                    counter += 1
                Next
            End If
            ' The row check only runs when all four columns matched. A table with no rows keeps
            ' result True. The first row whose school id is zero or less sets the message, naming
            ' that row's person.
            If result = True Then
                For Each dr As DataRow In dt.Rows
                    Dim schoolID As Integer = general.GetSchoolID(dr("School").ToString)
                    If schoolID > 0 Then
                        result = True
                    Else
                        result = False
                        strformatError = String.Format("The School given for {0} is not valid<br/>", dr("Firstname").ToString & " " & dr("Lastname").ToString)
                        Exit For
                    End If
                Next
            End If
            Return result
        End Function
        'go through the datatable and create the teacher or student accounts
        Private Sub CreateAccountsFromDT(ByVal dt As DataTable, ByRef strErrors As String)
            Dim strError As String = ""
            For Each dr As DataRow In dt.Rows
                Dim createData As New CreateAccountData()
                createData.Firstname = dr("Firstname")
                createData.Lastname = dr("Lastname")
                createData.SelectedSchool = dr("School")
                ' Only an AccountType of exactly "teacher" or "student" creates an account; with
                ' any other value the rows are walked but nothing is created.
                If Session("AccountType") = "teacher" Then
                    If createData.CreateTeacherAccount(strError) = False Then
                        strErrors &= String.Format("Account for : {0}, Reason: {1}", createData.Firstname + " " + createData.Lastname, strError) + "<br/>"
                    End If
                ElseIf Session("AccountType") = "student" Then
                    If createData.CreateStudentAccount(strError) = False Then
                        strErrors &= strError
                    End If
                End If
            Next
        End Sub
    End Class
End Namespace
