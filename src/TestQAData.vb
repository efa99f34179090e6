' Holds the state of one student's test session (chosen test, assessment, current question and its
' answer choices, drop-down lists and status messages) and loads and saves it against SQL Server.
' Each method opens its own connection from the "myConnectionString" setting and runs one
' parameterized statement built from fields already set on the instance or from session values
' such as LoggedinStudentID. Results are written back onto the same instance. Errors are never
' thrown to the caller; they become a fixed Errormessage. Calls depend on order: AssessmentID must
' be set before LoadQuestion, and LoadQuestion supplies the QuestionID and QuestionType that
' LoadAnswerForQuestion reads.
Imports System.Data.SqlClient
Imports System.Web.Mvc
Imports System.Web
Imports System.Data.OleDb
Imports System.Data

''' <summary>
''' The same type serves as the page model and as the item type of lstQAs; child items built by
''' LoadQuestionsDataForAssessment only get QuestionID, QuestionStem and QuestionType filled.
''' </summary>
Public Class TestQAData

    Public Property EntryID As Integer
    Public Property TestID As Integer
    Public Property Testname As String

    ''' <summary>
    ''' Filled by LoadTestInfo with the TestNo and TestNoID joined to the student's assigned test.
    ''' </summary>
    Public Property TestNo As TestNoData
    Public Property StudentID As Integer
    ''' <summary>
    ''' Its TestNo is the value EnteredTestNoExpiredORDeactivaed checks against TestNumbers.
    ''' </summary>
    Public Property TestNoEntered As TestNoData
    Public Property TestNoValid As Boolean
    Public Property AssessmentID As Integer
    Public Property Assessmentname As String
    ''' <summary>
    ''' Set to the page number passed to LoadQuestion, and only when that page exists.
    ''' </summary>
    Public Property SeqNo As Integer
    Public Property QuestionID As Integer
    Public Property QuestionStem As String
    ''' <summary>
    ''' Values 1 to 4 decide how many answer rows LoadAnswerForQuestion reads and where they go; any
    ''' other value leaves Answer untouched.
    ''' </summary>
    Public Property QuestionType As Integer
    ''' <summary>
    ''' Filled by LoadAnswerForQuestion with the stored choices and which of them are correct.
    ''' </summary>
    Public Property Answer As AnswersData = New AnswersData
    Public Property ProvidedAnswer As AnswersData = New AnswersData
    Public Property TestsList As List(Of SelectListItem)
    Public Property SelectedTest As Integer
    Public Property AssessmentsList As List(Of SelectListItem)
    Public Property SelectedAssessment As Integer
    ''' <summary>
    ''' LoadQuestionsDataForAssessment appends to this list without clearing it, so a second call on
    ''' the same instance duplicates every question.
    ''' </summary>
    Public Property lstQAs As New List(Of TestQAData)

    ''' <summary>
    ''' Callers must check this after each call, because failures set this text and do not raise an
    ''' exception.
    ''' </summary>
    Public Property Errormessage As String
    Public Property Successmessage As String

    ''' <summary>
    ''' Creating the nested objects and lists up front lets the Load methods add to lists and set
    ''' nested fields such as TestNo.TestNo without null checks.
    ''' </summary>
    Public Sub New()

        TestsList = New List(Of SelectListItem)
        Answer = New AnswersData
        TestNo = New TestNoData
        TestNoEntered = New TestNoData
        ProvidedAnswer = New AnswersData
        AssessmentsList = New List(Of SelectListItem)
    End Sub


    ''' <summary>
    ''' Loads the question at a 1-based position within the assessment, with questions ordered by
    ''' QuestionID. For an assessment holding questions 7, 12 and 30, page 2 yields question 12;
    ''' page 4 finds no row and sets "Data not found for this question".
    ''' </summary>
    Public Sub LoadQuestion(ByVal iPageNo As Integer)

        Errormessage = ""
        Successmessage = ""
        Try
            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(constr)
                Dim sqlquery As String
                ' Row_Number is computed after the AssessmentID filter, so page numbers run 1..n
                ' without gaps for each assessment regardless of QuestionID values.
                sqlquery = <![CDATA[
                SELECT * FROM (
                SELECT Row_Number() OVER (ORDER BY AssessmentsQuestions.QuestionID) AS PageNo,qUESTIONS.qUESTIONid,QuestionTypeID,QuestionStem
                FROM Questions INNER JOIN AssessmentsQuestions ON
                Questions.QuestionID=AssessmentsQuestions.QuestionID WHERE AssessmentID=@AssessmentID) t2
                WHERE PageNo=@PageNo
                    ]]>.Value
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sqlquery
                        .Parameters.AddWithValue("AssessmentID", Me.AssessmentID)
                        .Parameters.AddWithValue("PageNo", iPageNo)
                    End With
                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        If rdr.Read() = True Then
                            ' A NULL column cannot convert to the string Integer.Parse needs, so
                            ' it throws and lands in the catch as a load failure.
                            Me.QuestionID = Integer.Parse(rdr("QuestionID"))
                            Me.QuestionStem = rdr("QuestionStem").ToString()
                            Me.QuestionType = Integer.Parse(rdr("QuestionTypeID"))

                            ' On a missing page this line is skipped, so SeqNo and the question
                            ' fields keep their previous values.
                            Me.SeqNo = iPageNo

                        Else
                            Errormessage = "Data not found for this question"
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' One message covers every failure in the block, including a missing connection
            ' string, a failed open and a bad conversion.
            Errormessage = "Failed to load questions for this assessment"
        End Try
    End Sub
    ''' <summary>
    ''' The student comes from the session value LoggedinStudentID, not from the StudentID property.
    ''' Only tests with IsActive = 1 and no TestCompletedDate are listed, and items are appended to
    ''' whatever TestsList already holds.
    ''' </summary>
    Friend Sub LoadTestsforStudent()
        Errormessage = ""
        Successmessage = ""
        Try
            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(constr)
                Dim sqlquery As String
                sqlquery = <![CDATA[
                    SELECT Tests.TestID,Testname FROM Tests INNER JOIN StudentsTests ON StudentsTests.TestID=Tests.TestID AND StudentID=@StudentID
                    WHERE IsActive=1 AND TestCompletedDate IS NULL
                    ]]>.Value
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sqlquery
                        ' A missing or non-numeric session value makes Integer.Parse throw before
                        ' the query runs, giving the "Failed to load tests" message.
                        .Parameters.AddWithValue("StudentID", Integer.Parse(HttpContext.Current.Session("LoggedinStudentID")))
                    End With
                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        While rdr.Read() = True
                            With TestsList
                                ' The ID goes into Value as text, so the drop-down posts the
                                ' TestID back as the selected value.
                                .Add(New SelectListItem With {
                                          .Text = rdr("Testname").ToString(),
                                          .Value = rdr("TestID").ToString()
                                         })
                            End With

                        End While

                    End Using

                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Failed to load tests for this student"
        End Try
    End Sub
    ''' <summary>
    ''' Needs TestID and StudentID set first. The join only matches when the TestNoID assigned to
    ''' the student in StudentsTests equals the test's own TestNoID.
    ''' </summary>
    Public Sub LoadTestInfo()
        Errormessage = ""
        Successmessage = ""
        Try
            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(constr)
                Dim sqlquery As String
                sqlquery = <![CDATA[
                   SELECT Tests.TestID,Testname,TestNo,TestNumbers.TestNoID FROM Tests INNER Join TestNumbers ON
                   Tests.TestNoID=TestNumbers.TestNoID INNER JOIN StudentsTests ON Tests.TestID=StudentsTests.TestID 
                    WHERE Tests.TestID=@TestID AND StudentID=@StudentID AND Testnumbers.TestNoID=StudentsTests.TestNoID
                    ]]>.Value
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sqlquery
                        .Parameters.AddWithValue("TestID", Me.TestID)
                        .Parameters.AddWithValue("StudentID", Me.StudentID)
                    End With
                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        ' With no matching row nothing changes and Errormessage stays empty, so a
                        ' mismatch cannot be told apart from success by the message alone.
                        If rdr.Read() = True Then
                            Me.TestID = Integer.Parse(rdr("TestID"))
                            Me.Testname = rdr("Testname")
                            ' The raw column value is assigned through implicit conversion; a NULL
                            ' TestNo or Testname throws and is reported through the catch.
                            Me.TestNo.TestNo = rdr("TestNo")
                            Me.TestNo.TestNoID = Integer.Parse(rdr("TestNoID"))
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Failed to load info for this test"
        End Try
    End Sub
    ''' <summary>
    ''' Needs AssessmentID set. Fills only Assessmentname; an unknown ID leaves the name unchanged
    ''' with no error.
    ''' </summary>
    Public Sub LoadAssessmentInfo()
        Errormessage = ""
        Successmessage = ""
        Try
            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(constr)
                Dim sqlquery As String
                sqlquery = <![CDATA[
                   SELECT Assessmentname FROM Assessments WHERE AssessmentID=@AssessmentID
                    ]]>.Value
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sqlquery
                        .Parameters.AddWithValue("AssessmentID", Me.AssessmentID)
                    End With
                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        If rdr.Read() = True Then
                            ' Assessmentname is assigned from the column object directly, so a
                            ' NULL value fails conversion and ends in the catch.
                            Me.Assessmentname = rdr("Assessmentname")
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Failed to load info for this test"
        End Try
    End Sub
    ''' <summary>
    ''' Needs TestID set. Each assessment linked to the test through TestsAssessments is appended to
    ''' AssessmentsList as a name/ID pair for a drop-down.
    ''' </summary>
    Friend Sub LoadAssessmentsforTest()
        Errormessage = ""
        Successmessage = ""
        Try
            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(constr)
                Dim sqlquery As String
                sqlquery = <![CDATA[
                    SELECT Assessments.AssessmentID, Assessmentname FROM Assessments INNER JOIN TestsAssessments ON
                    Assessments.AssessmentID=TestsAssessments.AssessmentID 
                    WHERE TestsAssessments.TestID=@TestID
                    ]]>.Value
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sqlquery
                        .Parameters.AddWithValue("TestID", Me.TestID)
                    End With
                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        While rdr.Read() = True
                            With AssessmentsList
                                .Add(New SelectListItem With {
                                          .Text = rdr("Assessmentname").ToString(),
                                          .Value = rdr("AssessmentID").ToString()
                                         })
                            End With

                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Failed to load assessments for this test"
        End Try
    End Sub
    ''' <summary>
    ''' Builds one child TestQAData per question of AssessmentID. The query has no ORDER BY, so the
    ''' list order need not match the page numbering LoadQuestion uses.
    ''' </summary>
    Public Sub LoadQuestionsDataForAssessment()
        Errormessage = ""
        Successmessage = ""
        Try
            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(constr)
                Dim sqlquery As String
                sqlquery = <![CDATA[
               SELECT Questions.Questionid,QuestionStem,QuestionTypeID FROM Questions INNER JOIN AssessmentsQuestions ON 
                Questions.QuestionID=AssessmentsQuestions.QuestioniD WHERE AssessmentId=@AssessmentID 
                    ]]>.Value
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sqlquery
                        .Parameters.AddWithValue("AssessmentID", Me.AssessmentID)
                    End With
                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        While rdr.Read
                            ' Each child runs the full constructor, so its own lists and answer
                            ' objects exist but stay empty.
                            Dim Q As New TestQAData
                            Q.QuestionID = Integer.Parse(rdr("QuestionID"))
                            Q.QuestionStem = rdr("QuestionStem").ToString()
                            Q.QuestionType = Integer.Parse(rdr("QuestionTypeID"))
                            Me.lstQAs.Add(Q)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Failed to load questions for this assessment"
        End Try
    End Sub
    ''' <summary>
    ''' Needs QuestionID and QuestionType, normally set by LoadQuestion. The answer rows come back
    ''' without an ORDER BY, so which row becomes Choice1, Choice2 and so on follows the server's
    ''' return order. The value returned by each further rdr.Read() is not checked, so a question
    ''' with fewer rows than its type expects fails on the next column access and reports through
    ''' the catch.
    ''' </summary>
    Public Sub LoadAnswerForQuestion()
        Errormessage = ""
        Successmessage = ""
        Try
            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(constr)
                Dim sqlquery As String
                sqlquery = <![CDATA[
               SELECT * FROM Answers WHERE QuestionID=@QuestionID
                    ]]>.Value
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sqlquery
                        .Parameters.AddWithValue("QuestionID", Me.QuestionID)
                    End With
                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        ' If the question has no answer rows, Answer keeps whatever it held
                        ' before.
                        If rdr.Read Then
                            Select Case QuestionType

                                ' Type 1 reads two rows. YesNo becomes 1 when the first row is
                                ' correct and 2 otherwise; for example a first row with IsCorrect
                                ' = 0 and a second with IsCorrect = 1 gives 2, and two incorrect
                                ' rows also give 2.
                                Case 1
                                    With Me.Answer
                                        .Choice1Text = rdr("AnswerText").ToString
                                        ' CBool and CInt on the column values throw on NULL, which
                                        ' the catch reports as a load failure.
                                        .Choice1Correct = CBool(rdr("IsCorrect"))
                                        .Answer1EntryID = CInt(rdr("AnswerID"))

                                        rdr.Read()
                                        .Choice2Text = rdr("AnswerText").ToString
                                        .Choice2Correct = CBool(rdr("IsCorrect"))
                                        .Answer2EntryID = CInt(rdr("AnswerID"))


                                        If .Choice1Correct = True Then
                                            Me.Answer.YesNo = 1
                                        Else
                                            Me.Answer.YesNo = 2
                                        End If

                                    End With

                                ' Type 2 reads a single row and places its text both in
                                ' Choice1Text and in ShortAnswer; any further rows are ignored.
                                Case 2
                                    With Me.Answer
                                        .Choice1Text = rdr("AnswerText").ToString
                                        .Choice1Correct = CBool(rdr("IsCorrect"))
                                        .Answer1EntryID = CInt(rdr("AnswerID"))
                                        .ShortAnswer = rdr("AnswerText").ToString
                                    End With
                                ' Type 3 reads four rows in order. MultipleChoiceSelectedAnswer is
                                ' overwritten after each row, so once all four are read it holds 4
                                ' whichever row is marked correct.
                                Case 3
                                    With Me.Answer
                                        .Choice1Text = rdr("AnswerText").ToString
                                        .Choice1Correct = CBool(rdr("IsCorrect"))
                                        .Answer1EntryID = CInt(rdr("AnswerID"))
                                        .MultipleChoiceSelectedAnswer = 1
                                        rdr.Read()
                                        .Choice2Text = rdr("AnswerText").ToString
                                        .Choice2Correct = CBool(rdr("IsCorrect"))
                                        .Answer2EntryID = CInt(rdr("AnswerID"))
                                        .MultipleChoiceSelectedAnswer = 2
                                        rdr.Read()
                                        .Choice3Text = rdr("AnswerText").ToString
                                        .Choice3Correct = CBool(rdr("IsCorrect"))
                                        .Answer3EntryID = CInt(rdr("AnswerID"))
                                        .MultipleChoiceSelectedAnswer = 3
                                        rdr.Read()
                                        .Choice4Text = rdr("AnswerText").ToString
                                        .Choice4Correct = CBool(rdr("IsCorrect"))
                                        .Answer4EntryID = CInt(rdr("AnswerID"))
                                        .MultipleChoiceSelectedAnswer = 4
                                    End With

                                ' Type 4 reads four rows like type 3 but leaves
                                ' MultipleChoiceSelectedAnswer as it was.
                                Case 4
                                    With Me.Answer
                                        .Choice1Text = rdr("AnswerText").ToString
                                        .Choice1Correct = CBool(rdr("IsCorrect"))
                                        .Answer1EntryID = CInt(rdr("AnswerID"))

                                        rdr.Read()
                                        .Choice2Text = rdr("AnswerText").ToString
                                        .Choice2Correct = CBool(rdr("IsCorrect"))
                                        .Answer2EntryID = CInt(rdr("AnswerID"))

                                        rdr.Read()
                                        .Choice3Text = rdr("AnswerText").ToString
                                        .Choice3Correct = CBool(rdr("IsCorrect"))
                                        .Answer3EntryID = CInt(rdr("AnswerID"))

                                        rdr.Read()
                                        .Choice4Text = rdr("AnswerText").ToString
                                        .Choice4Correct = CBool(rdr("IsCorrect"))
                                        .Answer4EntryID = CInt(rdr("AnswerID"))
                                    End With

                            End Select

                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Failed to load questions for this assessment"
        End Try
    End Sub
    ''' <summary>
    ''' Writes the answers held in a DataTable under Session("data"), one TestingData row per
    ''' DataRow. The test, assessment and student come from the session keys SelectedTest,
    ''' SelectedAssessment and LoggedinStudentID, not from this instance's properties. Each row must
    ''' carry the columns QuestionID, QuestionType, AnswerEntryID, AnswerText and IsSelected.
    ''' </summary>
    Public Sub SaveTest()
        Dim dt As System.Data.DataTable
        ' Without session data, or with an empty table, the method returns before clearing the
        ' messages, so earlier Errormessage and Successmessage values remain.
        If HttpContext.Current.Session("data") IsNot Nothing Then
            dt = HttpContext.Current.Session("data")
            If dt.Rows.Count = 0 Then
                Exit Sub
            End If

            Errormessage = ""
            Successmessage = ""

            Try

                Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
                Using oConn As New SqlConnection(constr)
                    ' There is one INSERT per row on a single connection, in one transaction. If
                    ' a row fails, the loop stops at the catch before the commit, so no row stays.
                    Dim oTrans As SqlTransaction = Nothing
                    For Each dr As System.Data.DataRow In dt.Rows
                        Dim sqlquery As String
                        sqlquery = <![CDATA[
                INSERT INTO TestingData(TestID,AssessmentID,StudentID, QuestionID,QuestionType, AnswerEntryID, AnswerText,isSelected) VALUES(
               @TestID,@AssessmentID,@StudentID, @QuestionID,@QuestionType, @AnswerEntryID, @AnswerText,@isSelected)
                    ]]>.Value
                        Using cmd As New SqlCommand()
                            With cmd
                                .Connection = oConn
                                ' The connection and its transaction are opened on the first row
                                ' only and reused for the rest.
                                If .Connection.State = ConnectionState.Closed Then
                                    .Connection.Open()
                                    ' Because an empty table already returned above, the first row
                                    ' always opens the connection and sets oTrans, so oTrans is
                                    ' not Nothing when Commit is reached.
                                    oTrans = oConn.BeginTransaction()
                                End If
                                .Transaction = oTrans
                                .CommandText = sqlquery
                                ' Session values are passed as they are; AddWithValue takes the
                                ' SQL type from each value's runtime type.
                                .Parameters.AddWithValue("TestID", HttpContext.Current.Session("SelectedTest"))
                                .Parameters.AddWithValue("AssessmentID", HttpContext.Current.Session("SelectedAssessment"))
                                .Parameters.AddWithValue("StudentID", HttpContext.Current.Session("LoggedinStudentID"))
                                .Parameters.AddWithValue("QuestionID", dr("QuestionID"))
                                .Parameters.AddWithValue("QuestionType", dr("QuestionType"))
                                .Parameters.AddWithValue("AnswerEntryID", dr("AnswerEntryID"))
                                ' DataRow column lookup ignores case here, so this tests the same
                                ' AnswerText column read below; a DBNull is sent as SQL NULL.
                                If IsDBNull(dr("Answertext")) Then
                                    .Parameters.AddWithValue("AnswerText", DBNull.Value)
                                Else
                                    .Parameters.AddWithValue("AnswerText", dr("AnswerText"))
                                End If

                                .Parameters.AddWithValue("isSelected", dr("IsSelected"))
                            End With
                            Dim entryID = CInt(cmd.ExecuteScalar())


                        End Using
                    Next
                    oTrans.Commit()

                End Using

            Catch ex As Exception
                Errormessage = "Failed to load questions for this assessment"
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True, boxed as Object, when at least one TestNumbers row with the entered number is
    ''' inactive or past its expiry day. An unknown number gives a count of 0 and so returns False,
    ''' the same as a valid one, and a database failure also returns False with Errormessage set.
    ''' </summary>
    Function EnteredTestNoExpiredORDeactivaed() As Object
        Dim result As Boolean = False
        Errormessage = ""
        Successmessage = ""

        Try

            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using oConn As New SqlConnection(constr)
                Dim sqlquery As String
                ' DATEADD(dd, 0, DATEDIFF(dd, 0, x)) strips the time of day from both sides, so a
                ' number whose Expirydate is at 15:00 on some day stays valid for all of that day
                ' and counts as expired from the next day.
                sqlquery = <![CDATA[
                SELECT COUNT(*) FROM TestNumbers WHERE TestNo=@TestNo AND (IsActive=0 OR (DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())) > DATEADD(dd, 0, DATEDIFF(dd, 0, 
                      Testnumbers.Expirydate))))
                    ]]>.Value
                Using cmd As New SqlCommand()
                    With cmd
                        .Connection = oConn
                        .Connection.Open()

                        .CommandText = sqlquery
                        .Parameters.AddWithValue("TestNo", Me.TestNoEntered.TestNo)
                    End With
                    ' Any count above zero means expired or deactivated, even if other rows with
                    ' the same TestNo are still active.
                    result = CInt(cmd.ExecuteScalar()) > 0
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Failed to load questions for this assessment"
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Closes the student's assignment for TestID and StudentID by stamping today's date, setting
    ''' IsActive to NULL and resetting TestNoID to 0. With TestCompletedDate set,
    ''' LoadTestsforStudent no longer lists this test, and LoadTestInfo's match on the student's
    ''' TestNoID now needs a TestNumbers row with TestNoID 0.
    ''' </summary>
    Public Sub MarkTestCompletedbyStudent()
        Errormessage = ""
        Successmessage = ""

        Try

            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using oConn As New SqlConnection(constr)
                Dim sqlquery As String
                sqlquery = <![CDATA[
                UPDATE StudentsTests SET TestCompletedDate=@TestCompletedDate,IsActive=null,TestNoID=0 WHERE TestID=@TestID
                AND StudentID=@StudentID

                    ]]>.Value
                Using cmd As New SqlCommand()
                    With cmd
                        .Connection = oConn
                        .Connection.Open()

                        .CommandText = sqlquery
                        .Parameters.AddWithValue("TestID", Me.TestID)
                        .Parameters.AddWithValue("StudentID", Me.StudentID)
                        ' Date.Now.Date drops the time, so TestCompletedDate is stored as midnight
                        ' of the server's local day.
                        .Parameters.AddWithValue("TestCompletedDate", Date.Now.Date)
                    End With
                    ' ExecuteScalar on an UPDATE returns no row, so result is 0 here and not the
                    ' number of rows changed; an UPDATE that matches no row is not reported.
                    Dim result = CInt(cmd.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            Errormessage = "Failed to load questions for this assessment"
        End Try

    End Sub
End Class
