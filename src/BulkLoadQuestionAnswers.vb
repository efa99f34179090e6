' Reads question-and-answer rows from the Sheet1 worksheet of an Excel workbook through OLE DB and
' saves one question with its answers to SQL Server. The loaders fill the instance's two lists
' with new BulkLoadQuestionAnswers objects, one per sheet row or one per distinct question stem,
' so a caller can set IDs on each item and call SaveQuestionAnswer on it. Saving first checks for
' a duplicate stem, inserts the Questions row, reads back its identity and then inserts up to four
' Answers rows on the same open connection. BulkAccounts only carries an account type and a file
' path.
Imports Microsoft.VisualBasic
Imports System.ComponentModel.DataAnnotations
Imports System.Configuration
Imports System.Web
Imports StudentsAssessment.general

''' <summary>
''' Plain data holder; the Display attribute gives TypeofAccount the label that
''' data-annotation-aware UI shows for it.
''' </summary>
Public Class BulkAccounts
    <Display(Name:="ACCOUNT TYPE")>
    Public Property TypeofAccount As String
    Public Property strFilePath As String

End Class
''' <summary>
''' An instance is both a single question record (stem, metadata and answers) and, when used as a
''' loader, a container whose two lists collect question records read from a sheet.
''' </summary>
Public Class BulkLoadQuestionAnswers
#Region "Properties"

    ''' <summary>
    ''' TeacherID, GradeLevelID, ClassID and SubjectID are sent as they are on insert; neither
    ''' loader sets them, so they stay 0 unless the caller assigns them.
    ''' </summary>
    Public Property TeacherID As Integer
    Public Property QuestionID As Integer
    ''' <summary>
    ''' Successmessage and Errormessage report the outcome of SaveQuestionAnswer;
    ''' QuestionAlreadyExists also writes Errormessage.
    ''' </summary>
    Public Property Successmessage As String
    Public Property Errormessage As String

    Public Property QuestionStem As String
    Public Property Description As String
    Public Property QuestionType As String
    Public Property Standard As String
    Public Property GradeLevelID As Integer
    Public Property ClassID As Integer
    Public Property SubjectID As Integer
    ''' <summary>
    ''' Answer and Correct hold one sheet row's values from the row-per-item loader;
    ''' SaveQuestionAnswer does not read them and takes choices from AnswerData instead.
    ''' </summary>
    Public Property Answer As String
    Public Property AnswerData As AnswersData
    Public Property Correct As String

    ''' <summary>
    ''' lstBulkQAs gets one item per sheet row; lstBulkQAs1 gets one item per distinct stem, with
    ''' that stem's answers grouped into AnswerData.
    ''' </summary>
    Public Property lstBulkQAs As List(Of BulkLoadQuestionAnswers)
    Public Property lstBulkQAs1 As List(Of BulkLoadQuestionAnswers)

#End Region

#Region "SharedMethods"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Both lists are created here so the loaders can append to them without null checks.
    ''' </summary>
    Sub New()
        lstBulkQAs = New List(Of BulkLoadQuestionAnswers)
        lstBulkQAs1 = New List(Of BulkLoadQuestionAnswers)
    End Sub

    ''' <summary>
    ''' Builds one item per row of Sheet1 and appends it to lstBulkQAs. connString must be an OLE DB
    ''' connection string that opens the workbook. An exception ends the loop with no message,
    ''' leaving the rows read so far in the list.
    ''' </summary>
    Sub LoadQuestionsFromXLSandXLSX(strFilePath As String, connString As String)
        Dim conn As New OleDb.OleDbConnection(connString)

        'Fetch Data from Excel Sheet.
        Try
            Using xconn As New OleDb.OleDbConnection(connString)
                ' The column names read below must match the sheet's header text exactly, or the
                ' reader indexer throws and loading stops.
                Dim cquery = <![CDATA[
                                SELECT * FROM [Sheet1$]
                    ]]>.Value

                Using xcmd As New OleDb.OleDbCommand
                    xcmd.Connection = xconn
                    With xcmd
                        .Connection.Open()
                        .CommandText = cquery
                    End With

                    Using rdr = xcmd.ExecuteReader
                        While rdr.Read()
                            Dim q As New BulkLoadQuestionAnswers

                            With q
                                .QuestionStem = rdr("Question Stem").ToString()
                                .Description = rdr("Description").ToString()
                                .QuestionType = rdr("QuestionType").ToString()
                                .Standard = rdr("Standard").ToString()
                                .Answer = rdr("Answer").ToString()


                                ' A blank Correct? cell comes back as DBNull; in that case Correct
                                ' stays Nothing rather than becoming an empty string.
                                If Not IsDBNull(rdr("Correct?")) Then
                                    .Correct = rdr("Correct?").ToString
                                End If

                            End With
                            lstBulkQAs.Add(q)

                        End While

                    End Using

                End Using
            End Using

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Groups the sheet into one item per distinct Question Stem in lstBulkQAs1. The whole sheet is
    ''' first copied into a DataSet, then a second query lists the distinct stems, and for each stem
    ''' the matching cached rows supply the description, type and standard (from the first match)
    ''' and up to four answer choices.
    ''' </summary>
    Sub LoadQuestionsFromXLSandXLSX1(strFilePath As String, connString As String)
        Dim conn As New OleDb.OleDbConnection(connString)
        Dim ds As New DataSet

        'Fetch Data from Excel Sheet.
        Try
            Dim cquery As String
            Using xconn As New OleDb.OleDbConnection(connString)
                cquery = <![CDATA[
                                SELECT * FROM [Sheet1$]
                    ]]>.Value

                Using xcmd As New OleDb.OleDbCommand
                    xcmd.Connection = xconn
                    With xcmd
                        .Connection.Open()
                        .CommandText = cquery
                    End With

                    ' Fill runs the command and copies every sheet row into ds.Tables(0), which is
                    ' filtered in memory for each stem below.
                    Dim da = New OleDb.OleDbDataAdapter(xcmd)

                    da.Fill(ds)

                End Using
            End Using

            ' DISTINCT returns each stem once, so all rows sharing a stem become one question.
            cquery = <![CDATA[
                                SELECT DISTINCT [Question Stem] FROM [Sheet1$]
                    ]]>.Value

            Using xconn As New OleDb.OleDbConnection(connString)
                Using cmd1 As New OleDb.OleDbCommand
                    cmd1.Connection = xconn

                    With cmd1
                        .Connection.Open()
                        .CommandText = cquery
                    End With

                    Using rdr = cmd1.ExecuteReader
                        While rdr.Read()
                            Dim q As New BulkLoadQuestionAnswers
                            ' A fresh AnswersData per stem keeps one question's choices out of the
                            ' next; it is stored in this instance's own AnswerData property and
                            ' then handed to q.
                            AnswerData = New AnswersData
                            With q
                                .QuestionStem = rdr("Question Stem").ToString()

                                ' Select from datatable rows
                                'where QuestionStem=
                                Dim rowIdx As Integer = 0
                                ' Single quotes are doubled for the DataTable filter syntax: a
                                ' stem It's becomes the filter [Question Stem]='It''s'.
                                Dim selectedRows As DataRow() = ds.Tables(0).Select("[Question Stem]='" & .QuestionStem.Replace("'", "''") & "'")
                                For Each resultDR As DataRow In selectedRows
                                    rowIdx = rowIdx + 1
                                    ' Rows are visited in table order, so the first matching row's
                                    ' metadata wins and later rows only add choices.
                                    If rowIdx = 1 Then ' first row
                                        .Description = resultDR("Description").ToString()
                                        .QuestionType = resultDR("QuestionType").ToString()
                                        .Standard = resultDR("Standard").ToString()


                                        With AnswerData
                                            .Choice1Text = resultDR("Answer").ToString()
                                            ' Correct? is compared case-insensitively: Yes or YES
                                            ' sets True, while No, any other text or an empty cell
                                            ' sets False.
                                            If Not IsDBNull(resultDR("Correct?")) AndAlso resultDR("Correct?").tolower = "yes" Then
                                                .Choice1Correct = True
                                            Else
                                                .Choice1Correct = False
                                            End If
                                        End With
                                    Else
                                        With AnswerData
                                            ' Row positions 2 to 4 fill choices 2 to 4. With five
                                            ' rows for one stem the fifth matches no Case and is
                                            ' dropped; with two rows, choices 3 and 4 stay unset.
                                            Select Case rowIdx
                                                Case 2
                                                    .Choice2Text = resultDR("Answer").ToString()
                                                    If Not IsDBNull(resultDR("Correct?")) AndAlso resultDR("Correct?").tolower = "yes" Then
                                                        .Choice2Correct = True
                                                    Else
                                                        .Choice2Correct = False
                                                    End If
                                                Case 3
                                                    .Choice3Text = resultDR("Answer").ToString()
                                                    If Not IsDBNull(resultDR("Correct?")) AndAlso resultDR("Correct?").tolower = "yes" Then
                                                        .Choice3Correct = True
                                                    Else
                                                        .Choice3Correct = False
                                                    End If
                                                Case 4
                                                    .Choice4Text = resultDR("Answer").ToString()
                                                    If Not IsDBNull(resultDR("Correct?")) AndAlso resultDR("Correct?").tolower = "yes" Then
                                                        .Choice4Correct = True
                                                    Else
                                                        .Choice4Correct = False
                                                    End If
                                            End Select

                                        End With
                                    End If
                                Next
                                q.AnswerData = AnswerData
                            End With
                            lstBulkQAs1.Add(q)

                        End While

                    End Using
                End Using
            End Using

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Saves the question and then its answers. Nothing is inserted when QuestionAlreadyExists
    ''' returns True. Any error clears Successmessage and sets Errormessage.
    ''' </summary>
    Sub SaveQuestionAnswer()
        ' Any exception, including one from an answer insert, lands in the Catch and overwrites
        ' both messages.
        Try
            ' QuestionAlreadyExists returns True both on a match and on its own failure, so in
            ' either case nothing is inserted.
            If Not QuestionAlreadyExists() Then
                Dim connString = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
                Using conn As New SqlClient.SqlConnection(connString)

                    Using cmd As New SqlClient.SqlCommand
                        Dim cquery = <![CDATA[
                   INSERT INTO Questions(TeacherID,StandardID,QuestionTypeID,GradeLevelID,QuestionStem,
                    ClassID, SubjectID,Description) VALUES(@TeacherID,@StandardID,@QuestionTypeID,@GradeLevelID,
                    @QuestionStem,@ClassID, @SubjectID,@Description)
                    ]]>.Value
                        cmd.Connection = conn
                        With cmd
                            .Connection.Open()
                            .CommandText = cquery
                            .Parameters.AddWithValue("@TeacherID", TeacherID)
                            .Parameters.AddWithValue("@StandardID", GetStandardID(Standard))
                            .Parameters.AddWithValue("@QuestionTypeID", GetQuestionTypeID(QuestionType))
                            .Parameters.AddWithValue("@GradeLevelID", GradeLevelID)
                            .Parameters.AddWithValue("@ClassID", ClassID)
                            .Parameters.AddWithValue("@SubjectID", SubjectID)
                            .Parameters.AddWithValue("@Description", Description)
                            .Parameters.AddWithValue("@QuestionStem", QuestionStem)
                            Dim i As Integer = .ExecuteNonQuery()
                            ' ExecuteNonQuery returns the affected row count; VB converts a
                            ' nonzero count to True, so one inserted row enters this branch.
                            If i Then
                                Errormessage = ""
                                Successmessage = "Successfully created question"
                                Using objCmd1 As New SqlClient.SqlCommand
                                    With objCmd1
                                        .Connection = conn
                                        ' @@Identity returns the last identity value generated in
                                        ' this session, here the new Questions key, so it must run
                                        ' on the same open connection as the insert above.
                                        .CommandText = "SELECT @@Identity"

                                        ' ExecuteScalar returns an Object; the assignment converts
                                        ' it to the Integer QuestionID used by each answer insert.
                                        QuestionID = .ExecuteScalar

                                        ' Each pass writes one Answers row that is linked to the
                                        ' new QuestionID. The choice is picked by answerID, and an
                                        ' empty choice is skipped.
                                        For answerID = 1 To 4

                                            ' Choose returns the argument at the 1-based position
                                            ' answerID, so answerID 3 tests Choice3Text.
                                            ' AnswerData must be assigned before saving; if it is
                                            ' Nothing this line throws and the Catch reports
                                            ' failure.
                                            If Not String.IsNullOrEmpty(Choose(answerID, AnswerData.Choice1Text, AnswerData.Choice2Text, AnswerData.Choice3Text, AnswerData.Choice4Text)) Then
                                                ' A new command per answer gives each insert its own
                                                ' parameter collection; reusing one command would
                                                ' add @QuestionID a second time.
                                                Using cmd1 As New SqlClient.SqlCommand
                                                    cquery = <![CDATA[
                                       INSERT INTO Answers(QuestionID,AnswerText,IsCorrect) VALUES(
                                        @QuestionID,@AnswerText,@IsCorrect)
                                        ]]>.Value

                                                    With cmd1
                                                        .Connection = conn
                                                        .CommandText = cquery
                                                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                                                        Select Case answerID
                                                            Case 1
                                                                .Parameters.AddWithValue("@AnswerText", AnswerData.Choice1Text)
                                                                .Parameters.AddWithValue("@IsCorrect", AnswerData.Choice1Correct)
                                                            Case 2
                                                                .Parameters.AddWithValue("@AnswerText", AnswerData.Choice2Text)
                                                                .Parameters.AddWithValue("@IsCorrect", AnswerData.Choice2Correct)
                                                            Case 3
                                                                .Parameters.AddWithValue("@AnswerText", AnswerData.Choice3Text)
                                                                .Parameters.AddWithValue("@IsCorrect", AnswerData.Choice3Correct)
                                                            Case 4
                                                                .Parameters.AddWithValue("@AnswerText", AnswerData.Choice4Text)
                                                                .Parameters.AddWithValue("@IsCorrect", AnswerData.Choice4Correct)
                                                        End Select


                                                    End With
                                                    cmd1.ExecuteNonQuery()
                                                End Using
                                            End If
                                        Next
                                    End With

                                End Using

                            Else
                                Errormessage = "Question could not be created"
                            End If
                        End With

                    End Using

                End Using
            Else
                Errormessage = "Question already exists"
            End If
        Catch ex As Exception
            Successmessage = ""
            Errormessage = "Question and answers could not be saved"
        End Try

    End Sub
    ''' <summary>
    ''' Looks for an existing question with the same stem for the teacher whose ID is in the session
    ''' key LoggedInTeacherID, not the TeacherID property. Returns True when a row matches and also
    ''' when anything fails, such as a missing or non-numeric session value, so the caller treats
    ''' errors as duplicates.
    ''' </summary>
    Private Function QuestionAlreadyExists() As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim connString = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlClient.SqlConnection(connString)

                Dim cquery = <![CDATA[
                    SELECT TOP 1 QuestionID FROM Questions WHERE TeacherID=@TeacherID AND QuestionStem=@QuestionStem
                    ]]>.Value

                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = conn
                    With cmd
                        .Connection.Open()
                        .CommandText = cquery
                        .Parameters.AddWithValue("@TeacherID", Int32.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@QuestionStem", QuestionStem)
                        Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                            If dr.Read Then
                                ' SaveQuestionAnswer later replaces this text with its shorter
                                ' "Question already exists" message.
                                Errormessage = String.Format("Question {0} already exists", QuestionStem)
                                bReturn = True
                            Else
                                bReturn = False

                            End If

                        End Using

                    End With

                End Using

            End Using
        Catch ex As Exception
            bReturn = True
        End Try
        Return bReturn
    End Function

#End Region
End Class
