Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web

''' <summary>
''' Holds one assessment's fields and the lists that its load methods fill in, and performs all of
''' the assessment's database work. Most methods read the input they need, such as AssessmentID or
''' TeacherID, from this instance and write their results back into its properties. Some methods
''' filter on TeacherID from the instance and others take the teacher ID from the session value
''' "LoggedinTeacherID", so callers must set whichever one the method reads. Failures are reported
''' through Errormessage, or are swallowed, rather than thrown.
''' </summary>
Public Class AssessmentData
    Public Property AssessmentID As Integer
    ''' <summary>
    ''' ID of the new row created by DuplicateAssessment. DuplicateAssessmentQuestionsLink reads it
    ''' as the target of the copied question links, so it stays 0 until DuplicateAssessment has run
    ''' and succeeded.
    ''' </summary>
    Public Property AssessmentID_Duplicated As Integer
    Public Property TeacherID As Integer
    ''' <summary>
    ''' Display code of the form "ASSESS" followed by the ID padded to six digits, for example ID 42
    ''' gives "ASSESS000042". The methods that load rows for display fill it in.
    ''' </summary>
    Public Property AssessmentIDStr As String
    Public Property Description As String
    Public Property Assessmentname As String
    ''' <summary>
    ''' Filled by LoadQuestionsList, which appends to it. GetQuestionsList returns a separate list
    ''' instead.
    ''' </summary>
    Public Property ListofQuestions As New List(Of QuestionData)
    ''' <summary>
    ''' Dropdown items that LoadAllAvailableAssessmentsDDL appends, with the name as Text and the ID
    ''' as Value.
    ''' </summary>
    Public Property ListofAssessmentsDDL As New List(Of Web.Mvc.SelectListItem)
    ''' <summary>
    ''' Receives one standard name per linked question from LoadStandardsinAssessment, so a name can
    ''' appear more than once.
    ''' </summary>
    Public Property StandardsList As New List(Of String)
    ''' <summary>
    ''' Kept as a string, already formatted as a short date in the current culture from the Created
    ''' column.
    ''' </summary>
    Public Property CreateDate As String
    ''' <summary>
    ''' Only LoadAssessmentInfoForDisplay, LoadStandardsinAssessment and LoadAssessments5AtATime
    ''' clear this message before they run. Other methods only set it on failure, so an older
    ''' message can remain from an earlier call.
    ''' </summary>
    Public Property Errormessage As String
    Public Property Successmessage As String
    ''' <summary>
    ''' Question count, set only by LoadAssessmentInfoForDisplay from its subquery.
    ''' </summary>
    Public Property NoQuestions As Integer
    Public Property TestNo As TestNoData = New TestNoData
    ''' <summary>
    ''' Child assessments appended by LoadAssessments and LoadAssessments5AtATime. The list is never
    ''' cleared, so repeated calls add more entries.
    ''' </summary>
    Public Property AssessmentsList As New List(Of AssessmentData)
    ''' <summary>
    ''' Fills ListofAssessmentsDDL with every assessment of Me.TeacherID, so TeacherID must be set
    ''' first. Any exception stops the loop, keeps the items already added and sets Errormessage.
    ''' </summary>
    Friend Sub LoadAllAvailableAssessmentsDDL()
        Try
            ' Looks up the named connection string in the application configuration. A missing
            ' entry throws inside the Try, so it ends up as Errormessage like any database
            ' failure.
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                ' The CDATA XML literal keeps the SQL text verbatim across lines, and .Value
                ' returns it as a plain String.
                Dim sSQL As String = <![CDATA[
                SELECT AssessmentID,Assessmentname FROM Assessments WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        ' SqlClient binds the name "TeacherID", which has no @, to @TeacherID in
                        ' the query. Passing the value as a parameter keeps it out of the SQL
                        ' text.
                        .Parameters.AddWithValue("TeacherID", Me.TeacherID)
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objDataReader.Read = True
                                ' Both columns go through ToString, so the Value of each item is
                                ' the ID as text and must be parsed back by whoever reads the
                                ' selection.
                                Me.ListofAssessmentsDDL.Add(New Web.Mvc.SelectListItem With {.Text = objDataReader("Assessmentname").ToString, .Value = objDataReader("AssessmentID").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem in AssessmentData.LoadAssessmentInfo()"
        End Try
    End Sub
    ''' <summary>
    ''' Loads one assessment by AssessmentID without any teacher filter. It overwrites TeacherID
    ''' with the owner stored in the row. If no row matches, every field stays as it was and no
    ''' message is set.
    ''' </summary>
    Friend Sub LoadAssessmentInfo()
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                SELECT AssessmentID,Assessmentname,Created,TeacherID,Description FROM Assessments
                WHERE AssessmentID=@AssessmentID ORDER BY AssessmentId DESC
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("AssessmentID", Me.AssessmentID)
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            If objDataReader.Read = True Then
                                ' Integer.Parse receives the column value converted to a string.
                                ' This works for the integer ID column, but a DBNull value would
                                ' throw and end in the Catch.
                                Me.AssessmentID = Integer.Parse(objDataReader("AssessmentID"))
                                Me.TeacherID = Integer.Parse(objDataReader("TeacherID"))
                                Me.Assessmentname = objDataReader("Assessmentname").ToString
                                ' The Created value is turned into a Date and then into a
                                ' culture-dependent short date string, so CreateDate is meant for
                                ' display only.
                                Me.CreateDate = Date.Parse(objDataReader("Created")).ToShortDateString
                                ' A NULL Description becomes an empty string, so later code never
                                ' has to check for Nothing from this path.
                                If IsDBNull(objDataReader("Description")) Then
                                    Me.Description = ""
                                Else
                                    Me.Description = objDataReader("Description").ToString
                                End If
                            End If
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem in AssessmentData.LoadAssessmentInfo()"
        End Try
    End Sub
    ''' <summary>
    ''' Loads the header fields for display. The match requires both AssessmentID and Me.TeacherID,
    ''' so another teacher's ID yields "Failed to load information on this assessment". Both
    ''' messages are reset first so the view sees only this call's outcome.
    ''' </summary>
    Friend Sub LoadAssessmentInfoForDisplay()
        Me.Errormessage = ""
        Me.Successmessage = ""
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                ' The correlated subquery counts the rows in AssessmentsQuestions for the
                ' assessment, so NoQuestions comes back in the same round trip as the header
                ' fields.
                Dim sSQL As String = <![CDATA[
                SELECT Assessments.AssessmentID, Assessmentname,Created,
                (SELECT COUNT(EntryID) FROM AssessmentsQuestions WHERE AssessmentID=Assessments.AssessmentID) AS CntQuestions FROM Assessments  
                WHERE Assessments.AssessmentID=@AssessmentID AND Assessments.TeacherID=@TeacherID

                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("AssessmentID", Me.AssessmentID)
                        .Parameters.AddWithValue("TeacherID", Me.TeacherID)
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            If objDataReader.Read = True Then
                                Me.AssessmentID = Integer.Parse(objDataReader("AssessmentID"))
                                ' VB's + treats the ID string as a number, so ID 42 gives 1000042.
                                ' Right then keeps the last six characters, "000042". An ID of
                                ' seven or more digits keeps only its last six digits.
                                Me.AssessmentIDStr = "ASSESS" & Right(1000000 + Me.AssessmentID.ToString, 6)
                                Me.Assessmentname = objDataReader("Assessmentname").ToString
                                Me.CreateDate = Date.Parse(objDataReader("Created")).ToShortDateString
                                Me.NoQuestions = Integer.Parse(objDataReader("CntQuestions"))
                                ' A success message is set only when a row was found. The Else
                                ' branch and the Catch both set the same failure text, so a
                                ' missing row and a database error look alike to the caller.
                                Me.Successmessage = "Information loaded successfully"
                            Else
                                Me.Errormessage = "Failed to load information on this assessment"
                            End If
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Failed to load information on this assessment"
        End Try
    End Sub
    ''' <summary>
    ''' Appends the name of the standard behind each question linked to the assessment. The join
    ''' runs Assessments, AssessmentsQuestions, Questions and then Standards. Rows are limited to
    ''' questions whose own TeacherId equals Me.TeacherID. Without DISTINCT, three linked questions
    ''' sharing one standard add that name three times.
    ''' </summary>
    Friend Sub LoadStandardsinAssessment()
        Me.Errormessage = ""
        Me.Successmessage = ""
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                    SELECT Standardname FROM [AssessmentDB].[dbo].[Assessments] INNER JOIN AssessmentsQuestions ON 
                    Assessments.AssessmentID = AssessmentsQuestions.AssessmentID INNER JOIN Questions ON
                    AssessmentsQuestions.QuestionID=Questions.QuestionID inner join Standards on 
                    Questions.StandardID=Standards.StandardID WHERE Assessments.AssessmentID=@AssessmentID AND 
                    Questions.TeacherId=@TeacherID
              
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("AssessmentID", Me.AssessmentID)
                        .Parameters.AddWithValue("TeacherID", Me.TeacherID)
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objDataReader.Read = True
                                Me.StandardsList.Add(objDataReader("Standardname").ToString)
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "List of standards for this assessment could not be loaded"
        End Try
    End Sub
    ''' <summary>
    ''' Builds and returns a fresh list of the session teacher's assessments, newest ID first.
    ''' AssessmentsList on this instance is left untouched. If a read fails partway, the rows
    ''' already read are still returned and Errormessage is set.
    ''' </summary>
    Friend Function GetAssessmentsList() As List(Of AssessmentData)
        Dim objAssessmentList As New List(Of AssessmentData)
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                                  SELECT AssessmentID,Assessmentname,Created FROM Assessments
                WHERE TeacherID=@TeacherID ORDER BY AssessmentID DESC
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        ' The teacher comes from the session rather than Me.TeacherID. A missing
                        ' session value makes Integer.Parse throw, so the method returns an empty
                        ' list.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objDataReader.Read = True
                                ' Each row becomes a new AssessmentData carrying only its ID,
                                ' display code, name and date. Its other properties keep their
                                ' defaults.
                                Dim objAssessment As New AssessmentData
                                With objAssessment
                                    .AssessmentID = Integer.Parse(objDataReader("AssessmentID"))
                                    .AssessmentIDStr = "ASSESS" & Right(1000000 + .AssessmentID.ToString, 6)
                                    .Assessmentname = objDataReader("Assessmentname").ToString
                                    .CreateDate = Date.Parse(objDataReader("Created")).ToShortDateString
                                End With
                                objAssessmentList.Add(objAssessment)
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem in AssessmentData.GetAssessmentsList()"
        End Try
        Return objAssessmentList
    End Function
    ''' <summary>
    ''' Counts the question links for Me.AssessmentID that belong to the session teacher. It returns
    ''' 0 on any failure, which the caller cannot tell apart from an assessment with no questions.
    ''' </summary>
    Friend Function GetNoofQuestions() As Integer
        Dim iNoQuestions As Integer = 0
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                          SELECT COUNT(EntryID) FROM AssessmentsQuestions WHERE AssessmentID=@AssessmentID AND TeacherID=@TeacherID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@AssessmentID", Me.AssessmentID)
                        ' COUNT always returns one row, so ExecuteScalar gives a number that is
                        ' implicitly converted to Integer.
                        iNoQuestions = objCommand.ExecuteScalar
                    End With
                End Using
            End Using
        Catch ex As Exception
            iNoQuestions = 0
        End Try
        Return iNoQuestions
    End Function
    ''' <summary>
    ''' Returns a new list of the question ID and stem for each question linked to Me.AssessmentID.
    ''' The join through Assessments requires that the assessment belongs to the session teacher. An
    ''' assessment owned by someone else yields an empty list, not an error.
    ''' </summary>
    Friend Function GetQuestionsList() As List(Of QuestionData)
        Dim objQuestionsList As New List(Of QuestionData)
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                            SELECT AssessmentsQuestions.QuestionID, QuestionStem FROM Questions INNER JOIN AssessmentsQuestions ON
                            AssessmentsQuestions.QuestionID=Questions.QuestionID INNER JOIN Assessments ON
                            Assessments.AssessmentID=AssessmentsQuestions.AssessmentID
                            WHERE Assessments.AssessmentID=@AssessmentID AND Assessments.TeacherID=@TeacherID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@AssessmentID", Me.AssessmentID)
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objDataReader.Read = True
                                objQuestionsList.Add(New QuestionData With {.QuestionID = Integer.Parse(objDataReader("QuestionID")), .QuestionStem = objDataReader("QuestionStem").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem in AssessmentData.GetQuestionsList()"
        End Try
        Return objQuestionsList
    End Function
    ''' <summary>
    ''' Runs the same query as GetQuestionsList but appends the results to ListofQuestions. Calling
    ''' it twice on one instance lists every question twice.
    ''' </summary>
    Friend Sub LoadQuestionsList()
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                            SELECT AssessmentsQuestions.QuestionID, QuestionStem FROM Questions INNER JOIN AssessmentsQuestions ON
                            AssessmentsQuestions.QuestionID=Questions.QuestionID INNER JOIN Assessments ON
                            Assessments.AssessmentID=AssessmentsQuestions.AssessmentID
                            WHERE Assessments.AssessmentID=@AssessmentID AND Assessments.TeacherID=@TeacherID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@AssessmentID", Me.AssessmentID)
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objDataReader.Read = True
                                Me.ListofQuestions.Add(New QuestionData With {.QuestionID = Integer.Parse(objDataReader("QuestionID")), .QuestionStem = objDataReader("QuestionStem").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            ' The failure text names GetQuestionsList even though this method is
            ' LoadQuestionsList.
            Me.Errormessage = "Problem in AssessmentData.GetQuestionsList()"
        End Try
    End Sub
    ''' <summary>
    ''' Creates an assessment for the teacher in objTeacherData, not Me.TeacherID. It checks first
    ''' that the teacher has no assessment with the same name. After a successful insert it stores
    ''' the new identity in Me.AssessmentID and returns True. It returns False with Errormessage set
    ''' when the name exists, when no row is inserted, or on any exception.
    ''' </summary>
    Public Function AddAssessment(ByVal objTeacherData As TeacherData) As Boolean
        Try
            Dim sConnectString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectString)
                Dim sSQL As String = <![CDATA[
                    SELECT TOP 1 AssessmentID FROM Assessments WHERE TeacherID=@TeacherID AND Assessmentname=@Assessmentname
                    ]]>.Value
                Using objCommand As New SqlCommand()
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@TeacherID", objTeacherData.TeacherID)
                        .Parameters.AddWithValue("@Assessmentname", Me.Assessmentname)
                        ' The reader must be closed before the INSERT runs on the same connection,
                        ' because a SqlConnection allows only one open reader by default. The
                        ' Using block ends before objCommand2 executes.
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            If objDataReader.Read = True Then
                                Me.Errormessage = String.Format("Question {0} already exists", Me.Assessmentname)
                                ' Returning from inside the Using blocks still disposes the
                                ' reader, the command and the connection.
                                Return False
                            End If
                        End Using
                        Using objCommand2 As New SqlCommand
                            sSQL = <![CDATA[
                   INSERT INTO Assessments(TeacherID,Assessmentname,Description) 
                        VALUES(@TeacherID,@Assessmentname,@Description)
                    ]]>.Value
                            objCommand2.Connection = objConnection
                            objCommand2.CommandText = sSQL
                            With objCommand2
                                .Parameters.AddWithValue("@TeacherID", objTeacherData.TeacherID)
                                .Parameters.AddWithValue("@Assessmentname", Me.Assessmentname)
                                .Parameters.AddWithValue("@Description", Me.Description)
                                ' ExecuteNonQuery returns the affected row count, and the If
                                ' treats it as a Boolean. One inserted row counts as True and zero
                                ' as False.
                                If objCommand2.ExecuteNonQuery() Then
                                    ' get AssessmentID
                                    AddAssessment = True
                                    Errormessage = ""
                                    Me.Successmessage = "Successfully created assessment"
                                    Using objCommand3 As New SqlCommand()
                                        objCommand3.Connection = objConnection
                                        ' @@Identity is read on the same open connection right
                                        ' after the INSERT, so it returns the identity value
                                        ' generated in this session.
                                        objCommand3.CommandText = "SELECT @@Identity"
                                        Me.AssessmentID = CInt(objCommand3.ExecuteScalar)
                                    End Using
                                Else
                                    AddAssessment = False
                                    Me.Errormessage = "Assessment could not be created"
                                End If
                            End With
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            AddAssessment = False
            Me.Errormessage = "Problem in AssessmentData.AddAssessment()"
        End Try
    End Function

    ''' <summary>
    ''' Deletes the assessment only when it also belongs to the session teacher. When no row
    ''' matches, nothing happens and no message is set. Rows in other tables that refer to the
    ''' assessment are not touched here.
    ''' </summary>
    Friend Sub RemoveAssessment()
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                                DELETE FROM Assessments WHERE AssessmentID=@AssessmentID AND TeacherID=@TeacherID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@AssessmentID", Me.AssessmentID)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        objCommand.ExecuteNonQuery()
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem in AssessmentData.RemoveAssessment()"
        End Try
    End Sub
    ''' <summary>
    ''' Copies the name, description and owner of Me.AssessmentID into a new Assessments row and
    ''' stores the new ID in AssessmentID_Duplicated. The source row is not filtered by the session
    ''' teacher. Exceptions are discarded without a message, so on failure AssessmentID_Duplicated
    ''' keeps its previous value.
    ''' </summary>
    Friend Sub DuplicateAssessment()
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                               INSERT INTO Assessments(Assessmentname, Description,TeacherID)
                                SELECT Assessmentname, Description,TeacherID from Assessments where AssessmentID = @AssessmentID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@AssessmentID", Me.AssessmentID)
                        objCommand.ExecuteNonQuery()
                        Using objCommand2 As New SqlCommand()
                            objCommand2.Connection = objConnection
                            ' The identity lookup runs on the same connection right after the
                            ' copy, so it returns the ID of the new row. The INSERT's result is
                            ' not checked before this lookup.
                            objCommand2.CommandText = "SELECT @@Identity"
                            Me.AssessmentID_Duplicated = CInt(objCommand2.ExecuteScalar)
                        End Using


                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Must run after DuplicateAssessment, because it copies every question link of Me.AssessmentID
    ''' onto AssessmentID_Duplicated. Each copied link keeps the QuestionID and TeacherID of the
    ''' original link. When the ID is still 0, the new links point at assessment 0.
    ''' </summary>
    Friend Sub DuplicateAssessmentQuestionsLink()
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                               INSERT INTO AssessmentsQuestions(AssessmentID, QuestionID,TeacherID)
                                SELECT @AssessmentID_Duplicated,QuestionID,TeacherID from AssessmentsQuestions where AssessmentID = @AssessmentID;
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@AssessmentID", Me.AssessmentID)
                        .Parameters.AddWithValue("@AssessmentID_Duplicated", Me.AssessmentID_Duplicated)
                        ' The inner Catch swallows errors from the insert itself, and the outer
                        ' Catch swallows connection and configuration errors. Either way the
                        ' caller gets no signal.
                        Try
                            objCommand.ExecuteNonQuery()
                        Catch ex As Exception
                        End Try
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saves Assessmentname and Description for Me.AssessmentID when the session teacher owns it.
    ''' Success requires at least one affected row. A wrong ID or another teacher's assessment
    ''' therefore gets the same error text as an exception.
    ''' </summary>
    Friend Sub UpdateAssessment()
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                                UPDATE Assessments SET Assessmentname=@Assessmentname, Description=@Description WHERE AssessmentID=@AssessmentID AND TeacherID=@TeacherID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        ' The parameter names in the SQL are bound by name, so the order of these
                        ' AddWithValue calls does not matter.
                        .Parameters.AddWithValue("@Assessmentname", Me.Assessmentname)
                        .Parameters.AddWithValue("@Description", Me.Description)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@AssessmentID", Me.AssessmentID)
                        If objCommand.ExecuteNonQuery > 0 Then
                            Me.Errormessage = ""
                            Me.Successmessage = "Successfully updated assessment"
                        Else
                            Me.Errormessage = "Problem  - AssessmentData.UpdateAssessment"
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Problem  - AssessmentData.UpdateAssessment"
        End Try
    End Sub
    ''' <summary>
    ''' Returns the session teacher's assessments that contain at least one question matching a
    ''' filter, newest ID first. iFiltertype selects the question column and iID supplies its value:
    ''' 1 is ClassID, 2 SubjectID, 3 GradeLevelID, 4 QuestionTypeID and 5 QuestionID. Any other type
    ''' returns all of the teacher's assessments without a join. Errors are swallowed and the rows
    ''' read so far are returned.
    ''' </summary>
    Public Function GetFilteredAssessmentsList(ByVal iFiltertype As Integer, ByVal iID As Integer, Optional bEditMode As Boolean = False, Optional iQID As Integer = 0) As List(Of AssessmentData)
        Dim objAssessmentList As New List(Of AssessmentData)
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = ""
                If iFiltertype = 1 Then
                    sSQL = <![CDATA[
                              SELECT DISTINCT Assessments.AssessmentID, Assessmentname from Assessments INNER JOIN 
                            AssessmentsQuestions ON Assessments.AssessmentID=
                            AssessmentsQuestions.AssessmentID INNER JOIN Questions ON 
                            AssessmentsQuestions.QuestionID=Questions.QuestionID 
                            WHERE Questions.ClassID=@ClassID and Assessments.TeacherID=@TeacherID
                            ORDER BY Assessments.AssessmentID DESC
                    ]]>.Value
                ElseIf iFiltertype = 2 Then
                    sSQL = <![CDATA[
                             SELECT DISTINCT Assessments.AssessmentID, Assessmentname from Assessments INNER JOIN 
                            AssessmentsQuestions ON Assessments.AssessmentID=
                            AssessmentsQuestions.AssessmentID INNER JOIN Questions ON 
                            AssessmentsQuestions.QuestionID=Questions.QuestionID 
                            WHERE Questions.SubjectID=@SubjectID and Assessments.TeacherID=@TeacherID
                            ORDER BY Assessments.AssessmentID DESC
                    ]]>.Value
                ElseIf iFiltertype = 3 Then
                    sSQL = <![CDATA[
                              SELECT DISTINCT Assessments.AssessmentID, Assessmentname from Assessments INNER JOIN 
                            AssessmentsQuestions ON Assessments.AssessmentID=
                            AssessmentsQuestions.AssessmentID INNER JOIN Questions ON 
                            AssessmentsQuestions.QuestionID=Questions.QuestionID 
                            WHERE Questions.GradeLevelID=@GradeLevelID and Assessments.TeacherID=@TeacherID
                            ORDER BY Assessments.AssessmentID DESC
                    ]]>.Value
                ElseIf iFiltertype = 4 Then
                    sSQL = <![CDATA[
                            SELECT DISTINCT Assessments.AssessmentID, Assessmentname from Assessments INNER JOIN 
                            AssessmentsQuestions ON Assessments.AssessmentID=
                            AssessmentsQuestions.AssessmentID INNER JOIN Questions ON 
                            AssessmentsQuestions.QuestionID=Questions.QuestionID 
                            WHERE Questions.QuestionTypeID=@QuestionType and Assessments.TeacherID=@TeacherID
                            ORDER BY Assessments.AssessmentID DESC
                    ]]>.Value
                ElseIf iFiltertype = 5 Then
                    sSQL = <![CDATA[
                            SELECT DISTINCT Assessments.AssessmentID, Assessmentname from Assessments INNER JOIN 
                            AssessmentsQuestions ON Assessments.AssessmentID=
                            AssessmentsQuestions.AssessmentID INNER JOIN Questions ON 
                            AssessmentsQuestions.QuestionID=Questions.QuestionID 
                            WHERE Questions.QuestionID=@QuestionID and Assessments.TeacherID=@TeacherID
                            ORDER BY Assessments.AssessmentID DESC
                    ]]>.Value
                Else
                    ' Without a join, this fallback also lists assessments that have no questions,
                    ' which filter types 1 to 5 can never return.
                    sSQL = <![CDATA[
                            SELECT AssessmentID, Assessmentname FROM Assessments
                            WHERE TeacherID=@TeacherID ORDER BY AssessmentID DESC
                    ]]>.Value
                End If
                Using objCommand As New SqlCommand
                    With objCommand
                        .Connection = objConnection
                        .Connection.Open()
                        .CommandText = sSQL
                        ' Only the parameter used by the chosen query is added. The fallback query
                        ' needs only @TeacherID, which is added below for every filter type.
                        If iFiltertype = 1 Then
                            .Parameters.AddWithValue("@ClassID", iID)
                        ElseIf iFiltertype = 2 Then
                            .Parameters.AddWithValue("@SubjectID", iID)
                        ElseIf iFiltertype = 3 Then
                            .Parameters.AddWithValue("@GradeLevelID", iID)
                        ElseIf iFiltertype = 4 Then
                            .Parameters.AddWithValue("@QuestionType", iID)
                        ElseIf iFiltertype = 5 Then
                            .Parameters.AddWithValue("@QuestionID", iID)
                        End If
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))

                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objDataReader.Read = True
                                ' Each result carries only the ID and name. Its other fields,
                                ' including AssessmentIDStr, stay at their defaults.
                                Dim objAssessment As New AssessmentData
                                objAssessment.AssessmentID = Integer.Parse(objDataReader("AssessmentID"))
                                objAssessment.Assessmentname = objDataReader("Assessmentname").ToString
                                objAssessmentList.Add(objAssessment)
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
           
        End Try
        Return objAssessmentList
    End Function
    ''' <summary>
    ''' Links Me.AssessmentID to the given test for the session teacher. It does not check for an
    ''' existing link, so calling IsAssessmentInTest first is how a duplicate can be avoided. Any
    ''' failure is silently ignored.
    ''' </summary>
    Friend Sub AddtoTest(ByVal iTestID As Integer)
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                               INSERT INTO TestsAssessments(AssessmentID, TestID,TeacherID)
                                VALUES (@AssessmentID, @TestID,@TeacherID)
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@TestID", iTestID)
                        .Parameters.AddWithValue("@AssessmentID", Me.AssessmentID)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        objCommand.ExecuteNonQuery()
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when a link for this assessment, test and session teacher exists. It returns
    ''' False both when no link exists and when the query fails.
    ''' </summary>
    Friend Function IsAssessmentInTest(ByVal iTestID As Integer) As Boolean
        Dim bFlag As Boolean = False
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                               SELECT COUNT(EntryID) FROM TestsAssessments WHERE AssessmentID=@AssessmentID
                               AND TestID=@TestID AND TeacherID=@TeacherID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@TestID", iTestID)
                        .Parameters.AddWithValue("@AssessmentID", Me.AssessmentID)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        ' ExecuteScalar returns the COUNT, and a count above 0 means at least one
                        ' link was found.
                        bFlag = (objCommand.ExecuteScalar > 0)
                    End With
                End Using
            End Using
        Catch ex As Exception
            bFlag = False
        End Try
        Return bFlag
    End Function
    ''' <summary>
    ''' Appends every assessment of Me.TeacherID to AssessmentsList in the order the database
    ''' returns them. Each item gets its display code, name, short date and a Description cut for
    ''' listing. Errors end the loop silently and keep the items already added.
    ''' </summary>
    Friend Sub LoadAssessments()
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                SELECT * FROM Assessments WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("TeacherID", Me.TeacherID)
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objDataReader.Read = True
                                Dim objAssessment As New AssessmentData
                                With objAssessment
                                    .AssessmentID = Integer.Parse(objDataReader("AssessmentID"))
                                    .AssessmentIDStr = "ASSESS" & Right(1000000 + .AssessmentID.ToString, 6)
                                    .Assessmentname = objDataReader("Assessmentname").ToString
                                    If Not IsDBNull(objDataReader("Description")) Then
                                        ' The description is cut to its first 50 characters, so a
                                        ' 120-character text keeps characters 0 to 49. A text of
                                        ' 50 characters or fewer is kept whole.
                                        If objDataReader("Description").ToString.Length > 50 Then
                                            .Description = objDataReader("Description").ToString.Substring(0, 50)
                                        Else
                                            .Description = objDataReader("Description").ToString
                                        End If
                                    Else
                                        ' A NULL description shows as "NOT PROVIDED" here, while
                                        ' LoadAssessmentInfo turns NULL into an empty string.
                                        .Description = "NOT PROVIDED"
                                    End If
                                    .CreateDate = Date.Parse(objDataReader("Created")).ToShortDateString
                                End With
                                Me.AssessmentsList.Add(objAssessment)
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception

        End Try
    End Sub
    Public Sub LoadTestNoForAssessment()

    End Sub
    ''' <summary>
    ''' Appends one page of five assessments of Me.TeacherID, numbered by ascending AssessmentID, to
    ''' AssessmentsList. Page 3 covers rows 11 to 15 (3*5-5+1 = 11 and 3*5 = 15). Page 0 or a
    ''' negative page gives a range below 1, so nothing is added.
    ''' </summary>
    Public Sub LoadAssessments5AtATime(ByVal iPageNo As Integer)
        Dim iPageNoBegin As Integer = iPageNo * 5 - 5 + 1
        Dim iPageNoEnd As Integer = iPageNo * 5
        Me.Errormessage = ""
        Me.Successmessage = ""
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                SELECT * FROM (
                SELECT Row_Number() OVER (ORDER BY AssessmentID) AS PageNo,*
                FROM Assessments WHERE TeacherID=@TeacherID) t2 WHERE PageNo BETWEEN @PageNoBegin AND @PageNoEnd
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("TeacherID", Me.TeacherID)
                        .Parameters.AddWithValue("PageNoBegin", iPageNoBegin)
                        .Parameters.AddWithValue("PageNoEnd", iPageNoEnd)
                        Using objDataReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objDataReader.Read = True
                                Dim objAssessment As New AssessmentData
                                With objAssessment
                                    .AssessmentID = Integer.Parse(objDataReader("AssessmentID"))
                                    .AssessmentIDStr = "ASSESS" & Right(1000000 + .AssessmentID.ToString, 6)
                                    .Assessmentname = objDataReader("Assessmentname").ToString
                                End With
                                ' Only the ID, display code and name are set on each item.
                                ' CreateDate and Description stay empty in paged results.
                                Me.AssessmentsList.Add(objAssessment)
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Errormessage = "Failed to load assessments list"
        End Try
    End Sub
    ''' <summary>
    ''' Counts the assessments of Me.TeacherID, for example to work out how many pages of five
    ''' LoadAssessments5AtATime can show: 12 assessments need three pages. Any failure returns 0.
    ''' </summary>
    Friend Function GetAssessmentsCount() As Integer
        Dim iCntAssessments As Integer = 0
        Try
            Dim sConnectstring As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(sConnectstring)
                Dim sSQL As String = <![CDATA[
                                SELECT COUNT(AssessmentID) FROM Assessments WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = sSQL
                        .Parameters.AddWithValue("@TeacherID", Me.TeacherID)
                        iCntAssessments = objCommand.ExecuteScalar
                    End With
                End Using
            End Using
        Catch ex As Exception
            iCntAssessments = 0
        End Try
        Return iCntAssessments
    End Function
End Class
