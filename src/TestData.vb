Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlTypes
Imports System.Web.Mvc


''' <summary>
''' Model and data access for one teacher's tests, with no overview of its own because the file
''' opens with unnumbered Imports lines. Each public or Friend method opens its own connection from
''' the "myConnectionString" entry. Most methods scope their SQL to the teacher whose ID is in the
''' "LoggedInTeacherID" session value. Results go back through the instance's own properties
''' (TestID, the lists, Errormessage, Successmessage) rather than through return values, so callers
''' read those properties after a call.
''' </summary>
Public Class TestData

    ''' <summary>
    ''' Set by most methods when a query fails or a rule is broken, instead of raising the
    ''' exception. CreateTest checks this to decide whether a later step failed, so a stale value
    ''' left from an earlier call would suppress its success message.
    ''' </summary>
    Public Property Errormessage As String
    Public Property Successmessage As String
    ''' <summary>
    ''' Shared input and output: the update, remove, assign and lookup methods read it as the key of
    ''' the test, while CreateTest, TestAlreadyExists and LoadTestInfo() overwrite it.
    ''' </summary>
    Public Property TestID As Integer
    ''' <summary>
    ''' The Required attributes feed MVC model validation only; CreateTest and UpdateTest send these
    ''' values as they are and do not check them again.
    ''' </summary>
    <Required> Public Property Testname As String
    Public Property Description As String
    ''' <summary>
    ''' Held as text and handed to SQL Server as the Startdate parameter, so it must be in a form
    ''' the server can convert to a date.
    ''' </summary>
    <Required> Public Property Testdate As String
    <Required> Public Property Starttime As String
    <Required> Public Property Endtime As String
    ''' <summary>
    ''' Holds the test-number text and its TestNoID; SaveTestNo fills the ID, and
    ''' AssignTesttoStudent writes that ID into each StudentsTests row.
    ''' </summary>
    Public Property TestNo As New TestNoData
    Public Property TeacherID As Integer
    ''' <summary>
    ''' Dropdown items filled by LoadTestsList, with TestID as each item's Value and Testname as its
    ''' Text.
    ''' </summary>
    Public Property TestsList As New List(Of SelectListItem)
    ''' <summary>
    ''' Filled by LoadTestsListReg, LoadCompletedUnScoredTests, LoadIncompleteTests and
    ''' LoadUnassignedTests; none of them clears it first, so calling two of them on one instance
    ''' adds both result sets to the same list.
    ''' </summary>
    Public Property TestsList1 As New List(Of TestData)
    Public Property SelectedTest As Integer
    ''' <summary>
    ''' Every list property starts as an empty list, so the loaders can add to it without a null
    ''' check, and a view gets an empty list rather than Nothing when a load fails.
    ''' </summary>
    Public Property StudentstoAssigntoList As New List(Of SelectListItem)
    Public Property SelectedStudent As Integer
    Public Property ListofAssessments As New List(Of AssessmentData)
    Public Property ListofAssessmentsDDL As New List(Of SelectListItem)
    ''' <summary>
    ''' Assessment linked to a new test by AddTestsAssessmentsEntry during CreateTest.
    ''' </summary>
    Public Property SelectedAssessment As Integer
    Public Property ListofStudentsAssignedTest As New List(Of StudentData)

    ''' <summary>
    ''' Adds a Tests row for the logged-in teacher, reads its identity into TestID, then links it to
    ''' SelectedAssessment. Success is reported only when Errormessage is still empty after that
    ''' link step. The Tests insert and the link insert are not in one transaction, so a failed link
    ''' leaves the new Tests row in place.
    ''' </summary>
    Public Sub CreateTest()

        ' TestAlreadyExists matches on Testname plus the session teacher ID, so two teachers may
        ' each have a test with the same name.
        If TestAlreadyExists() Then
            Me.Errormessage = "This test already exists"
            Exit Sub
        End If

        Try
            ' A missing or non-numeric LoggedInTeacherID session value makes Integer.Parse throw
            ' below, which ends in the generic Catch message rather than an insert.
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)


                Using oCommand As New SqlClient.SqlCommand
                    Dim sQuery As String = <![CDATA[
                   INSERT INTO Tests(Testname,Description,Startdate,Starttime,Endtime,TeacherID,TestNoID,Created,Updated) VALUES(@Testname,@Description,@Startdate,@Starttime,@Endtime,@TeacherID,@TestNoID,@Created,@Updated)
                    ]]>.Value

                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        ' A null Description is sent as DBNull because AddWithValue cannot take
                        ' Nothing as a value; an empty string is stored as an empty string, not as
                        ' NULL.
                        If Me.Description Is Nothing Then
                            .Parameters.AddWithValue("@Description", DBNull.Value)
                        Else
                            .Parameters.AddWithValue("@Description", Me.Description)
                        End If

                        .Parameters.AddWithValue("@Testname", Me.Testname)

                        .Parameters.AddWithValue("@Startdate", Me.Testdate)
                        .Parameters.AddWithValue("@Starttime", Me.Starttime)
                        .Parameters.AddWithValue("@Endtime", Me.Endtime)
                        ' New tests start with TestNoID 0; SaveTestNo later replaces it with the
                        ' ID of a real TestNumbers row.
                        .Parameters.AddWithValue("@TestNoID", 0)
                        ' DateTime.Today has no time part, so Created and Updated hold midnight of
                        ' the server's current day.
                        .Parameters.AddWithValue("@Created", DateTime.Today.Date)
                        .Parameters.AddWithValue("@Updated", DateTime.Today.Date)

                    End With


                    ' A non-zero row count means the insert took effect; if it is zero, no message
                    ' is set at all.
                    If oCommand.ExecuteNonQuery <> 0 Then

                        ' The identity read runs on the same open connection as the insert,
                        ' because @@Identity is scoped to the session; a new connection would not
                        ' see the value.
                        Using oCommand1 As New SqlClient.SqlCommand

                            With oCommand1
                                .Connection = oConnection
                                .CommandText = "SELECT @@Identity"
                                ' ExecuteScalar returns an Object that is converted to Integer
                                ' here; a NULL identity would throw and fall to the Catch.
                                Me.TestID = .ExecuteScalar()
                                If Me.TestID > 0 Then
                                    ' Uses its own connection, so TestID and SelectedAssessment
                                    ' must already be set, which the previous line and the caller
                                    ' ensure.
                                    AddTestsAssessmentsEntry()
                                    If String.IsNullOrEmpty(Me.Errormessage) Then Me.Successmessage = "Test created successfully"
                                Else
                                    Me.Errormessage = "Problem while creating test"
                                End If
                            End With
                        End Using

                    End If

                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem while creating test"
        End Try

    End Sub
    ''' <summary>
    ''' Inserts the TestsAssessments row that joins the newly created test to the chosen assessment
    ''' for the current teacher. On failure it only sets Errormessage, which CreateTest then reads.
    ''' </summary>
    Private Sub AddTestsAssessmentsEntry()
        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)


                Using oCommand As New SqlClient.SqlCommand
                    Dim sQuery As String = <![CDATA[
                   INSERT INTO TestsAssessments(TestID, AssessmentID, TeacherID) VALUES(@TestID, @AssessmentID, @TeacherID)
                    ]]>.Value

                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@TestID", Me.TestID)
                        ' When the caller never set SelectedAssessment, 0 is stored.
                        ' TestHasAssessmentsByTeacher does not count such rows because it only
                        ' counts AssessmentID > 0.
                        .Parameters.AddWithValue("@AssessmentID", Me.SelectedAssessment)
                        .ExecuteNonQuery()

                    End With


                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem while creating test"
        End Try

    End Sub
    ''' <summary>
    ''' Returns True when the current teacher already has a test with this Testname, and leaves that
    ''' test's ID in TestID as a side effect.
    ''' </summary>
    Public Function TestAlreadyExists() As Boolean

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                    SELECT TestID FROM Tests WHERE Testname=@Testname AND TeacherID=@TeacherID
                    ]]>.Value


                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@Testname", Me.Testname)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader
                            ' Only the first matching row is read. When no row matches, TestID is
                            ' not written and keeps its prior value, which then decides the result
                            ' on the return line.
                            If oDatareader.Read Then
                                If Not IsDBNull(oDatareader("TestID")) Then
                                    Me.TestID = Integer.Parse(oDatareader("TestID"))
                                Else
                                    Me.TestID = 0
                                End If

                            End If
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including a missing session value, is reported as "does not exist".
            Me.TestID = 0
        End Try

        ' Example: a matching row with TestID 42 gives 42 > 0, so the result is True; a NULL
        ' TestID gives 0, so the result is False.
        Return Me.TestID > 0
    End Function

    ''' <summary>
    ''' Reports whether iStudentID already holds an incomplete assignment of TestID from this
    ''' teacher. A completed earlier attempt does not count, so the test may be assigned again.
    ''' </summary>
    Public Function TestAlreadyAssignedToStudent(iStudentID As Integer) As Boolean
        ' Default result, returned when the query throws before reaching the Return inside the
        ' With block.
        TestAlreadyAssignedToStudent = False

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                    SELECT COUNT(EntryID) FROM StudentsTests WHERE TestID=@TestID AND StudentID=@StudentID AND (IsComplete=0 OR isComplete is NULL) AND TeacherID=@TeacherID
                    ]]>.Value

                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TestID", Me.TestID)
                        .Parameters.AddWithValue("@StudentID", iStudentID)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))

                        ' COUNT always yields one row, so ExecuteScalar returns a number and never
                        ' Nothing here.
                        Return If(.ExecuteScalar > 0, True, False)

                    End With
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True when TestID belongs to this teacher and is joined to an active TestNumbers row whose
    ''' expiry day is today or later.
    ''' </summary>
    Public Function TestHasActiveTestNo() As Boolean

        TestHasActiveTestNo = False

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                   SELECT COUNT(TestID) FROM tests INNER JOIN testnumbers ON tests.testnoid=testnumbers.testnoID
                    WHERE IsActive=1 AND TeacherId=@TeacherID AND testID=@TestID 
                    AND (DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())) <= DATEADD(dd, 0, DATEDIFF(dd, 0, 
                      Testnumbers.Expirydate)))
                    ]]>.Value

                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TestID", Me.TestID)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))

                        ' A test whose TestNoID is still 0 has no matching TestNumbers row through
                        ' the join, so it counts as having no active number.
                        Return If(.ExecuteScalar > 0, True, False)


                    End With
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' True when this teacher has linked TestID to at least one real assessment; rows with a NULL
    ''' or zero AssessmentID are not counted.
    ''' </summary>
    Public Function TestHasAssessmentsByTeacher() As Boolean

        TestHasAssessmentsByTeacher = False

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                   SELECT COUNT(EntryID) FROM TestsAssessments WHERE TestID=@TestID AND TeacherId=@TeacherID
                    AND (AssessmentID IS NOT NULL AND AssessmentID>0)
                    ]]>.Value

                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TestID", Me.TestID)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))

                        Return If(.ExecuteScalar > 0, True, False)


                    End With
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Appends one dropdown item per test owned by the session teacher, with no ordering given in
    ''' the SQL.
    ''' </summary>
    Friend Sub LoadTestsList()

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                                SELECT TestID,Testname FROM Tests WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                            While oDatareader.Read
                                Me.TestsList.Add(
                                    New SelectListItem With {.Text = oDatareader("Testname").ToString,
                                    .Value = oDatareader("TestID").ToString}
                                    )
                            End While
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception
            ' Items read before the failure stay in TestsList.
            Me.Errormessage = "Problem while getting list of tests"
        End Try

    End Sub

    ''' <summary>
    ''' Same query as LoadTestsList, but each row becomes a TestData in TestsList1 instead of a
    ''' SelectListItem. Errors are swallowed, so an empty list is the only sign of failure.
    ''' </summary>
    Friend Sub LoadTestsListReg()

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                                SELECT TestID,Testname FROM Tests WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                            While oDatareader.Read
                                Me.TestsList1.Add(
                                    New TestData With {.Testname = oDatareader("Testname").ToString,
                                    .TestID = oDatareader("TestID").ToString}
                                    )
                            End While
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Allows removal only when no StudentsTests row for this teacher references TestID, whether
    ''' the assignment is complete or not. RemoveTest does not repeat this check, so callers are
    ''' expected to call this first.
    ''' </summary>
    Public Function TestValidforRemoval() As Boolean
        Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        TestValidforRemoval = False
        Try

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                    SELECT COUNT(EntryID) FROM StudentsTests WHERE TestID=@TestID AND TeacherID=@TeacherID 
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery

                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@TestID", Me.TestID)
                        ' Example: two students assigned give a count of 2, so the result is False
                        ' and the message is set; a count of 0 gives True.
                        If .ExecuteScalar > 0 Then
                            TestValidforRemoval = False
                            Me.Errormessage = "This test is already assigned to atleast one student.  It cannot be removed."
                        Else
                            TestValidforRemoval = True
                        End If

                    End With
                End Using
            End Using
        Catch ex As Exception
            ' A query failure leaves Errormessage untouched, so the caller sees False with no
            ' explanation.
            TestValidforRemoval = False

        End Try

    End Function

    ''' <summary>
    ''' Deletes the Tests row only when it belongs to the session teacher, and returns True only
    ''' when a row was actually removed. Related TestsAssessments and TestNumbers rows are not
    ''' touched here.
    ''' </summary>
    Public Function RemoveTest() As Boolean
        Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        RemoveTest = False
        Try

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                    DELETE FROM Tests WHERE TestID=@TestID AND TeacherID=@TeacherID 
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery

                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@TestID", Me.TestID)


                        ' Zero rows means the ID did not exist or belonged to another teacher;
                        ' both give False with no message.
                        If .ExecuteNonQuery > 0 Then

                            RemoveTest = True
                        Else

                            RemoveTest = False
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            RemoveTest = False

        End Try

    End Function
    ''' <summary>
    ''' Rewrites the editable fields of this teacher's test TestID and stamps Updated with today's
    ''' date. TestNoID, TeacherID and Created are left as they were.
    ''' </summary>
    Public Function UpdateTest() As Boolean
        Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        UpdateTest = False
        Try

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                    UPDATE Tests SET Testname=@Testname,Description=@Description,Startdate=@Startdate,Starttime=@Starttime,Endtime=@Endtime,Updated=@Updated WHERE TestID=@TestID AND TeacherID=@TeacherID 
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery

                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@TestID", Me.TestID)
                        .Parameters.AddWithValue("@Testname", Me.Testname)
                        If Me.Description Is Nothing Then
                            .Parameters.AddWithValue("@Description", DBNull.Value)
                        Else
                            .Parameters.AddWithValue("@Description", Me.Description)
                        End If
                        .Parameters.AddWithValue("@Startdate", Me.Testdate)
                        .Parameters.AddWithValue("@Starttime", Me.Starttime)
                        .Parameters.AddWithValue("@Endtime", Me.Endtime)
                        .Parameters.AddWithValue("@Updated", DateTime.Today.Date)

                        ' Zero affected rows means no test with this ID belongs to the current
                        ' teacher; that case sets the same message as an exception.
                        If .ExecuteNonQuery > 0 Then

                            UpdateTest = True
                        Else

                            Me.Errormessage = "Problem while updating test"
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem while updating test"

        End Try

    End Function
    ''' <summary>
    ''' Appends to TestsList1 each of the teacher's tests that has at least one finished attempt
    ''' with no score yet. A score of exactly 0.0 is treated the same as a missing score.
    ''' </summary>
    Friend Sub LoadCompletedUnScoredTests()

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                                SELECT DISTINCT Tests.TestID,Testname FROM Tests INNER JOIN StudentsTests
                                ON Tests.TestID=StudentsTests.TestID WHERE StudentsTests.TeacherID=@TeacherID
                                AND (TestCompletedDate IS NOT NULL) AND 
                                (ScoreOutof100 IS NULL OR ScoreOutof100=0.0)
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                            While oDatareader.Read
                                Me.TestsList1.Add(
                                    New TestData With {.Testname = oDatareader("Testname").ToString,
                                    .TestID = oDatareader("TestID").ToString}
                                    )
                            End While
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends to TestsList1 each of the teacher's tests that has been assigned at least once and
    ''' still has at least one attempt with no completion date.
    ''' </summary>
    Friend Sub LoadIncompleteTests()

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                    SELECT * FROM tests WHERE teacherID=@TeacherID AND 
(SELECT COUNT(entryid) FROM StudentsTests WHERE testid=tests.testid)>0 AND
(SELECT count(entryid) FROM StudentsTests WHERE testid=tests.testid
AND TestCompletedDate IS  NULL)>=1
 ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                            While oDatareader.Read
                                Me.TestsList1.Add(
                                    New TestData With {.Testname = oDatareader("Testname").ToString,
                                    .TestID = oDatareader("TestID").ToString}
                                    )
                            End While
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends to TestsList1 each of the teacher's tests that no student has been assigned yet,
    ''' which is the set TestValidforRemoval would accept.
    ''' </summary>
    Friend Sub LoadUnassignedTests()

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                                SELECT TestID, Testname FROM Tests WHERE 
                                (SELECT COUNT(EntryID) FROM StudentsTests WHERE StudentsTests.TestID=
                                Tests.TestID)=0 AND TeacherID=@TeacherID   
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                            While oDatareader.Read
                                Me.TestsList1.Add(
                                    New TestData With {.Testname = oDatareader("Testname").ToString,
                                    .TestID = oDatareader("TestID").ToString}
                                    )
                            End While
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fills the student dropdown with every row in Students, not only students linked to the
    ''' current teacher, using "Firstname Lastname" as the text.
    ''' </summary>
    Friend Sub LoadStudentstoAssigntoList()

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                                SELECT StudentID,Firstname+' '+Lastname AS Studentname FROM Students
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery

                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                            While oDatareader.Read
                                Me.StudentstoAssigntoList.Add(
                                    New SelectListItem With {.Text = oDatareader("Studentname").ToString,
                                    .Value = oDatareader("StudentID").ToString}
                                    )
                            End While
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem while getting list of students to assign"
        End Try

    End Sub

    ''' <summary>
    ''' Checks whether TestNo.TestNo is already stored in TestNumbers. It returns True only when a
    ''' matching row has a non-null, non-zero TestNoID. The function has no declared return type, so
    ''' it returns Object holding a Boolean.
    ''' </summary>
    Public Function IsTestNoNumberGivenAlready()
        IsTestNoNumberGivenAlready = False

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)


                Using oCommand As New SqlClient.SqlCommand
                    Dim sQuery As String = <![CDATA[
                   SELECT TestNoID FROM TestNumbers WHERE TestNo=@TestNo
                    ]]>.Value

                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TestNo", Me.TestNo.TestNo)

                    End With


                    ' For a SELECT statement, SqlCommand.ExecuteNonQuery returns -1, so this
                    ' branch is taken. The reader below then runs the query a second time to get
                    ' the row.
                    If oCommand.ExecuteNonQuery <> 0 Then

                        Using oDatareader As SqlClient.SqlDataReader = oCommand.ExecuteReader
                            If oDatareader.Read Then
                                If Not IsDBNull(oDatareader("TestNoID")) Then
                                    If Integer.Parse(oDatareader("TestNoID")) <> 0 Then
                                        IsTestNoNumberGivenAlready = True
                                    Else
                                        IsTestNoNumberGivenAlready = False
                                    End If

                                End If

                            End If
                        End Using

                    End If

                End Using
            End Using
        Catch ex As Exception
            ' Shares CreateTest's wording, so a caller cannot tell from the message which step
            ' failed.
            Me.Errormessage = "Problem while creating test"
            IsTestNoNumberGivenAlready = False

        End Try
    End Function

    ''' <summary>
    ''' Creates an active TestNumbers row for TestNo.TestNo that expires one month from now, stores
    ''' its identity in TestNo.TestNoID, and points test TestID at it. TestID must be set before the
    ''' call.
    ''' </summary>
    Friend Sub SaveTestNo()
        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)


                Using oCommand As New SqlClient.SqlCommand
                    Dim sQuery As String = <![CDATA[
                   INSERT INTO TestNumbers(TestNo,IsActive,Expirydate) VALUES(@TestNo,@IsActive,@Expirydate)
                    ]]>.Value

                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@TestNo", Me.TestNo.TestNo)
                        .Parameters.AddWithValue("@IsActive", 1)
                        ' DateTime.Now keeps the time of day, but TestHasActiveTestNo compares
                        ' whole days only. A number created at 10:00 therefore stays active
                        ' through the whole of the same calendar day next month.
                        .Parameters.AddWithValue("@Expirydate", DateTime.Now.AddMonths(1))

                    End With


                    If oCommand.ExecuteNonQuery <> 0 Then

                        Using oCommand1 As New SqlClient.SqlCommand

                            With oCommand1
                                .Connection = oConnection
                                .CommandText = "SELECT @@Identity"
                                ' Read on the same connection as the insert so that @@Identity
                                ' returns the TestNumbers identity just generated.
                                Me.TestNo.TestNoID = .ExecuteScalar()
                                ' When TestID is 0 the new TestNumbers row is still kept, but no
                                ' test refers to it.
                                If Me.TestID > 0 Then
                                    Using oCommand2 As New SqlClient.SqlCommand
                                        With oCommand2
                                            ' Reuses sQuery only as a text holder; oCommand2 is a
                                            ' separate command with its own parameters.
                                            sQuery = <![CDATA[
                   UPDATE Tests SET TestNoID=@TestNoID WHERE TestID=@TestID
                    ]]>.Value

                                            .Connection = oConnection
                                            .CommandText = sQuery
                                            .Parameters.AddWithValue("@TestID", Me.TestID)
                                            .Parameters.AddWithValue("@TestNoID", Me.TestNo.TestNoID)
                                            .ExecuteNonQuery()

                                        End With
                                    End Using


                                Else
                                    Me.Errormessage = "Problem while creating test"
                                End If
                            End With
                        End Using

                    End If

                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem while creating test"
        End Try

    End Sub

    ''' <summary>
    ''' Inserts an active StudentsTests row that links iStudentID to TestID under the current
    ''' teacher and the test number in TestNo.TestNoID. TestNo.TestNoID must be filled first, by
    ''' SaveTestNo or LoadTestInfo().
    ''' </summary>
    Public Sub AssignTesttoStudent(iStudentID As Integer)

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Using oCommand As New SqlClient.SqlCommand
                    Dim sQuery As String = <![CDATA[
                   INSERT INTO StudentsTests(StudentID,TestID,TeacherID,TestNoID,IsActive) VALUES(@StudentID,@TestID,@TeacherID,@TestNoID,@IsActive)
                    ]]>.Value

                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@StudentID", iStudentID)
                        .Parameters.AddWithValue("@TestID", Me.TestID)
                        .Parameters.AddWithValue("@TestNoID", Me.TestNo.TestNoID)

                        .Parameters.AddWithValue("@IsActive", 1)

                    End With


                    ' When the insert reports zero rows, neither message is set.
                    If oCommand.ExecuteNonQuery <> 0 Then

                        Using oCommand1 As New SqlClient.SqlCommand

                            With oCommand1
                                .Connection = oConnection
                                .CommandText = "SELECT @@Identity"

                                ' A positive identity from the just-inserted StudentsTests row is
                                ' taken as proof of success.
                                If .ExecuteScalar > 0 Then
                                    Me.Successmessage = "This test is successfully assigned to this student.
                                The test number will be sent to student shortly and will be seen when
                                the student logs in."
                                Else
                                    Me.Errormessage = "Problem while assigning test to student"
                                End If
                            End With
                        End Using

                    End If

                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem while assigning test to student"
        End Try

    End Sub
    ''' <summary>
    ''' Appends to ListofAssessments each assessment that this teacher has linked to TestID. Rows
    ''' with AssessmentID 0 are dropped by the inner join with Assessments, unless an Assessments
    ''' row with that ID exists.
    ''' </summary>
    Friend Sub LoadAssessmentsList()
        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                            SELECT TestsAssessments.AssessmentID, Assessmentname FROM TestsAssessments INNER JOIN Assessments ON TestsAssessments.AssessmentID =
                            Assessments.AssessmentID WHERE TestID=@TestID AND TestsAssessments.TeacherID=@TeacherID
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        ' The session key is written with a lower-case "in" here, unlike the
                        ' "LoggedInTeacherID" used everywhere else in this class.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(System.Web.HttpContext.Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@TestID", Me.TestID)
                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                            While oDatareader.Read
                                Me.ListofAssessments.Add(
                                    New AssessmentData With {.AssessmentID = Integer.Parse(oDatareader("AssessmentID")),
                                    .Assessmentname = oDatareader("Assessmentname").ToString}
                                    )
                            End While
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem while getting list of assessments for test"

        End Try
    End Sub
    ''' <summary>
    ''' Appends to ListofStudentsAssignedTest one entry per StudentsTests row for TestID, so a
    ''' student assigned twice appears twice.
    ''' </summary>
    Friend Sub LoadStudentsTakingTest()
        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                            SELECT Testname,Studentstests.StudentID,Firstname, Lastname FROM tests INNER JOIN StudentsTests ON 
                        tests.testid=Studentstests.testid INNER JOIN Students ON                            
                        StudentsTests.StudentID=Students.StudentID WHERE Tests.TestID=@TestID AND Tests.TeacherID=@TeacherID

                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        ' Unlike the other methods, this one filters on the TeacherID property
                        ' rather than the session value, so the caller must set TeacherID or the
                        ' filter uses 0.
                        .Parameters.AddWithValue("@TeacherID", Me.TeacherID)
                        .Parameters.AddWithValue("@TestID", Me.TestID)
                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                            While oDatareader.Read
                                Me.ListofStudentsAssignedTest.Add(
                                    New StudentData With {.StudentID = Integer.Parse(oDatareader("StudentID")),
                                    .Firstname = oDatareader("Firstname").ToString,
                                    .Lastname = oDatareader("Lastname").ToString}
                                    )
                            End While
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem while getting list of students assigned to test"

        End Try
    End Sub
    ''' <summary>
    ''' Loads the name and current test number of test TestID into TestID, Testname and TestNo. It
    ''' first clears both message properties so that later checks start from a clean state.
    ''' </summary>
    Public Sub LoadTestInfo()
        Me.Errormessage = ""
        Me.Successmessage = ""

        Try
            Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using oConnection As New SqlClient.SqlConnection(sConnection)

                Dim sQuery As String = <![CDATA[
                   SELECT TestID,Testname,TestNo,TestNumbers.TestNoID FROM Tests INNER Join TestNumbers ON
                   Tests.TestNoID=TestNumbers.TestNoID WHERE TestID=@TestID
                    ]]>.Value
                Using oCommand As New SqlClient.SqlCommand
                    With oCommand
                        .Connection = oConnection
                        .Connection.Open()
                        .CommandText = sQuery
                        ' Only the first row is read; TestID is the key of Tests, so the join
                        ' yields at most one row per TestNumbers match.
                        .Parameters.AddWithValue("TestID", Me.TestID)
                        Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                            If oDatareader.Read Then

                                Me.TestID = Integer.Parse(oDatareader("TestID"))
                                Me.Testname = oDatareader("Testname")
                                Me.TestNo.TestNo = oDatareader("TestNo")
                                Me.TestNo.TestNoID = Integer.Parse(oDatareader("TestNoID"))

                            End If
                        End Using

                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Failed to load info for this test"
        End Try

    End Sub
    ''' <summary>
    ''' Loads the editable fields of test iTestID for an edit form. It writes the ID to
    ''' SelectedTest, not to TestID, and has no Try block, so database or session errors reach the
    ''' caller.
    ''' </summary>
    Public Sub LoadTestInfo(iTestID As Integer)

        Dim sConnection As String = Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

        Using oConnection As New SqlClient.SqlConnection(sConnection)

            Dim sQuery As String = <![CDATA[
                    SELECT TestID,Testname,Description, Startdate, Starttime,Endtime FROM Tests
                    WHERE TestID=@TestID
                    ]]>.Value
            Using oCommand As New SqlClient.SqlCommand
                With oCommand
                    .Connection = oConnection
                    .Connection.Open()
                    .CommandText = sQuery
                    .Parameters.AddWithValue("@TestID", iTestID)
                    Using oDatareader As SqlClient.SqlDataReader = .ExecuteReader()

                        If oDatareader.Read Then

                            ' The ID string is converted to Integer by the implicit conversion
                            ' allowed when Option Strict is off.
                            Me.SelectedTest = oDatareader("TestID").ToString
                            Me.Testname = oDatareader("Testname").ToString

                            If IsDBNull(oDatareader("Startdate")) Then
                                Me.Testdate = ""

                            Else
                                ' The parsed DateTime is turned back into a string in the current
                                ' culture's format, and usually includes a time part.
                                Me.Testdate = DateTime.Parse(oDatareader("Startdate"))
                            End If
                            ' For a NULL column, DBNull.ToString returns an empty string, so
                            ' Description, Starttime and Endtime become "" rather than Nothing.
                            Me.Description = oDatareader("Description").ToString
                            Me.Starttime = oDatareader("Starttime").ToString
                            Me.Endtime = oDatareader("Endtime").ToString
                        End If

                    End Using

                End With
            End Using
        End Using

    End Sub
End Class
