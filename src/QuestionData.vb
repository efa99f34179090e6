Imports System.Configuration
Imports System.Data.SqlClient
Imports StudentsAssessment.general
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.UI.WebControls.Image
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Serves both as the model for question forms and as the data-access object for questions, their
''' answers and their links to assessments in a SQL Server database. Each database method opens its
''' own connection from the "myConnectionString" entry and runs one parameterised statement or a
''' short sequence. It then either fills this instance's properties and lists or returns a fresh
''' list of new QuestionData objects. QuestionID is the key that most load, update, delete and
''' answer methods read, so callers set it first. Exceptions are caught inside every method and
''' surface only as messages, False results or empty lists.
''' </summary>
Public Class QuestionData
    ''' <summary>
    ''' Status text for the last operation that reports one. Methods such as AddImagetoQuestion and
    ''' LoadQuestionInfoForDisplay blank it before they start, while others leave an earlier value
    ''' in place, so read it right after the call it belongs to.
    ''' </summary>
    Public Property ErrorMessage As String
    Public Property SuccessMessage As String
    ''' <summary>
    ''' Key of the question this instance stands for. AddQuestion overwrites it with the new
    ''' identity value, the two LoadQuestionInfo methods overwrite it with the stored value, and
    ''' most other methods read it as their target row.
    ''' </summary>
    Public QuestionID As Integer
    ''' <summary>
    ''' Set only by DuplicateQuestion from the identity of the copy. QuestionID keeps naming the
    ''' source question, so both IDs are available for DuplicateAnswers afterwards.
    ''' </summary>
    Public QuestionID_Duplicated As Integer 'Usage: When question is duplicated then this gets populated

    ''' <summary>
    ''' Creates every list and the Standard object up front. The Load methods can then call Add
    ''' without null checks, and LoadQuestions and LoadQuestion5AtATime can set Standard.StandardID
    ''' on each newly built row object at once.
    ''' </summary>
    Public Sub New()
        StandardsList = New List(Of SelectListItem)
        QuestionTypesList = New List(Of SelectListItem)
        SubjectsList = New List(Of SelectListItem)
        GradeLevelsList = New List(Of SelectListItem)
        ClassesList = New List(Of SelectListItem)
        AssessmentsList = New List(Of SelectListItem)
        AssessmentsListforDisplay = New List(Of String)
        AnswersListforDisplay = New List(Of String)
        AnswersListforDisplay1 = New List(Of AnswersData)
        QuestionsList = New List(Of QuestionData)
        Standard = New StandardData
    End Sub

    Private _QuestionMode As String
    ''' <summary>
    ''' Set to "Edit" or "Display" only by GetQuestionsList; objects built by the other list methods
    ''' leave it Nothing.
    ''' </summary>
    Public Property QuestionMode() As String
        Get
            Return _QuestionMode
        End Get
        Set(ByVal Value As String)
            _QuestionMode = Value
        End Set
    End Property

    Private _QuestionIDStr As String
    ''' <summary>
    ''' Display form of QuestionID built by the loaders as "QUES" plus six digits. For ID 42, the
    ''' sum 1000000 + 42 is 1000042, whose last six characters are 000042, giving QUES000042.
    ''' </summary>
    Public Property QuestionIDStr() As String
        Get
            Return _QuestionIDStr
        End Get
        Set(ByVal Value As String)
            _QuestionIDStr = Value
        End Set
    End Property
    Private _ClassID As Integer
    ''' <summary>
    ''' ClassID, subjectID and GradeLevelID are filled from the Questions row by LoadQuestionInfo,
    ''' LoadQuestions and LoadQuestion5AtATime. AddQuestion does not read them; it takes those
    ''' values from its TeacherData argument.
    ''' </summary>
    Public Property ClassID() As Integer
        Get
            Return _ClassID
        End Get
        Set(ByVal Value As Integer)
            _ClassID = Value
        End Set
    End Property
    Private _Classname As String
    Public Property Classname() As String
        Get
            Return _Classname
        End Get
        Set(ByVal Value As String)
            _Classname = Value
        End Set
    End Property
    Private _subjectID As Integer
    Public Property subjectID() As Integer
        Get
            Return _subjectID
        End Get
        Set(ByVal Value As Integer)
            _subjectID = Value
        End Set
    End Property
    Private _Subjectname As String
    Public Property Subjectname() As String
        Get
            Return _Subjectname
        End Get
        Set(ByVal Value As String)
            _Subjectname = Value
        End Set
    End Property
    Private _GradeLevelID As Integer
    Public Property GradeLevelID() As Integer
        Get
            Return _GradeLevelID
        End Get
        Set(ByVal Value As Integer)
            _GradeLevelID = Value
        End Set
    End Property
    Private _GradeLevelname As String
    Public Property GradeLevelname() As String
        Get
            Return _GradeLevelname
        End Get
        Set(ByVal Value As String)
            _GradeLevelname = Value
        End Set
    End Property
    Private _TeacherID As Integer
    ''' <summary>
    ''' Read as the owning teacher by LoadQuestions, LoadQuestion5AtATime, LoadAssessmentsForTeacher
    ''' and GetQuestionsCount. Most other teacher-scoped methods read the LoggedInTeacherID session
    ''' value instead, so this property must be set by the caller before those four are used.
    ''' </summary>
    Public Property TeacherID() As Integer
        Get
            Return _TeacherID
        End Get
        Set(ByVal Value As Integer)
            _TeacherID = Value
        End Set
    End Property
    Private _Teachername As String
    Public Property Teachername() As String
        Get
            Return _Teachername
        End Get
        Set(ByVal Value As String)
            _Teachername = Value
        End Set
    End Property

    Private _QuestionTypeID As Integer
    ''' <summary>
    ''' Filled by LoadQuestionInfo, LoadQuestions, LoadQuestion5AtATime and GetQuestionsList1.
    ''' GetQuestionsList and both filtered list methods put the same column into SelectedQType
    ''' instead, so code reading this property on their results sees 0.
    ''' </summary>
    Public Property QuestionTypeID() As Integer
        Get
            Return _QuestionTypeID
        End Get
        Set(ByVal Value As Integer)
            _QuestionTypeID = Value
        End Set
    End Property
    Private _QuestionTypename As String
    ''' <summary>
    ''' Filled with the QuestionTypes.QuestionType text by LoadQuestionInfoForDisplay, and per row
    ''' through general.GetQuestionTypename in GetQuestionsList1.
    ''' </summary>
    Public Property QuestionTypename() As String
        Get
            Return _QuestionTypename
        End Get
        Set(ByVal Value As String)
            _QuestionTypename = Value
        End Set
    End Property
    Private _Standard As StandardData
    ''' <summary>
    ''' Created by the constructor. For each row they read, LoadQuestions and LoadQuestion5AtATime
    ''' set its StandardID and call its LoadStandardInfoForID.
    ''' </summary>
    Public Property Standard() As StandardData
        Get
            Return _Standard
        End Get
        Set(ByVal Value As StandardData)
            _Standard = Value
        End Set
    End Property

    Private _AssessmentsListforDisplay As List(Of String)
    ''' <summary>
    ''' Names of the assessments the question is linked to, appended by LoadAssessmentsForDisplay.
    ''' It is never cleared here, so loading the same instance twice repeats every name.
    ''' </summary>
    Public Property AssessmentsListforDisplay() As List(Of String)
        Get
            Return _AssessmentsListforDisplay
        End Get
        Set(ByVal Value As List(Of String))
            _AssessmentsListforDisplay = Value
        End Set
    End Property
    Private _AnswersListforDisplay As List(Of String)
    ''' <summary>
    ''' Answer texts appended by LoadAnswersForDisplay. A correct answer carries an appended HTML
    ''' img tag, so the check mark appears only where the text is written out without encoding.
    ''' </summary>
    Public Property AnswersListforDisplay() As List(Of String)
        Get
            Return _AnswersListforDisplay
        End Get
        Set(ByVal Value As List(Of String))
            _AnswersListforDisplay = Value
        End Set
    End Property
    Private _AnswersListforDisplay1 As List(Of AnswersData)
    ''' <summary>
    ''' Holds one AnswersData per answer row from LoadAnswersForDisplay1. Each entry carries only
    ''' the choice slot that matches its row position.
    ''' </summary>
    Public Property AnswersListforDisplay1() As List(Of AnswersData)
        Get
            Return _AnswersListforDisplay1
        End Get
        Set(ByVal Value As List(Of AnswersData))
            _AnswersListforDisplay1 = Value
        End Set
    End Property
    Private _Description As String
    ''' <summary>
    ''' Stored explanation as loaded by LoadQuestionInfoForDisplay, which puts "NOT PROVIDED" here
    ''' when the column is NULL. The write path, AddExplanationtoQuestion, uses Explanation rather
    ''' than this property.
    ''' </summary>
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property

    ''' <summary>
    ''' Standard dropdown options appended by LoadStandards. The chosen value returns in
    ''' SelectedStandard, which AddQuestion stores as the new row's StandardID.
    ''' </summary>
    Private _StandardsList As List(Of SelectListItem)
    <DisplayName("STANDARD:")>
    <Required(ErrorMessage:="A standard must be selected")>
    Public Property StandardsList() As List(Of SelectListItem)
        Get
            Return _StandardsList
        End Get
        Set(ByVal Value As List(Of SelectListItem))
            _StandardsList = Value
        End Set
    End Property
    Private _SelectedStandard As Integer
    Public Property SelectedStandard() As Integer
        Get
            Return _SelectedStandard
        End Get
        Set(ByVal Value As Integer)
            _SelectedStandard = Value
        End Set
    End Property
    ''' <summary>
    ''' Options appended by LoadQuestionTypes; the chosen ID comes back through SelectedQType.
    ''' </summary>
    Private _QuestionTypesList As List(Of SelectListItem)
    <DisplayName("QUESTION TYPE:")>
    <Required(ErrorMessage:="A question type must be selected")>
    Public Property QuestionTypesList() As List(Of SelectListItem)
        Get
            Return _QuestionTypesList
        End Get
        Set(ByVal Value As List(Of SelectListItem))
            _QuestionTypesList = Value
        End Set
    End Property
    Private _SelectedQType As Integer
    ''' <summary>
    ''' Drives AddAnswer, where 1 is Yes/No, 2 Short Answer, 3 Single Choice and 4 Multiple Choices.
    ''' AddQuestion stores it as QuestionTypeID, and GetQuestionsList and the filtered lists fill it
    ''' back from that column.
    ''' </summary>
    Public Property SelectedQType() As Integer
        Get
            Return _SelectedQType
        End Get
        Set(ByVal Value As Integer)
            _SelectedQType = Value
        End Set
    End Property

    Private _SubjectsList As List(Of SelectListItem)
    ''' <summary>
    ''' Options appended by Loadsubjects, with SubjectID as value and Subjectname as text.
    ''' </summary>
    Public Property SubjectsList() As List(Of SelectListItem)
        Get
            Return _SubjectsList
        End Get
        Set(ByVal Value As List(Of SelectListItem))
            _SubjectsList = Value
        End Set
    End Property
    Private _SelectedSubject As Integer
    Public Property SelectedSubject() As Integer
        Get
            Return _SelectedSubject
        End Get
        Set(ByVal Value As Integer)
            _SelectedSubject = Value
        End Set
    End Property

    Private _ImageURLorPath As String
    ''' <summary>
    ''' Value written to the ImageURLOrPath column by AddImagetoQuestion; SoundURLorPath does the
    ''' same for AddSoundtoQuestion. No loader in this class reads either column back.
    ''' </summary>
    Public Property ImageURLorPath() As String
        Get
            Return _ImageURLorPath
        End Get
        Set(ByVal Value As String)
            _ImageURLorPath = Value
        End Set
    End Property
    Private _SoundURLorPath As String
    Public Property SoundURLorPath() As String
        Get
            Return _SoundURLorPath
        End Get
        Set(ByVal Value As String)
            _SoundURLorPath = Value
        End Set
    End Property

    Private _ClassesList As List(Of SelectListItem)
    ''' <summary>
    ''' Options appended by LoadClasses. GradeLevelsList and AssessmentsList are built the same way
    ''' by LoadGradeLevels, and by LoadAssessments or LoadAssessmentsForTeacher.
    ''' </summary>
    Public Property ClassesList() As List(Of SelectListItem)
        Get
            Return _ClassesList
        End Get
        Set(ByVal Value As List(Of SelectListItem))
            _ClassesList = Value
        End Set
    End Property
    Private _SelectedClass As Integer
    Public Property SelectedClass() As Integer
        Get
            Return _SelectedClass
        End Get
        Set(ByVal Value As Integer)
            _SelectedClass = Value
        End Set
    End Property

    Private _GradeLevelsList As List(Of SelectListItem)
    Public Property GradeLevelsList() As List(Of SelectListItem)
        Get
            Return _GradeLevelsList
        End Get
        Set(ByVal Value As List(Of SelectListItem))
            _GradeLevelsList = Value
        End Set
    End Property
    Private _SelectedGradeLevel As Integer
    Public Property SelectedGradeLevel() As Integer
        Get
            Return _SelectedGradeLevel
        End Get
        Set(ByVal Value As Integer)
            _SelectedGradeLevel = Value
        End Set
    End Property

    Private _AssessmentsList As List(Of SelectListItem)
    Public Property AssessmentsList() As List(Of SelectListItem)
        Get
            Return _AssessmentsList
        End Get
        Set(ByVal Value As List(Of SelectListItem))
            _AssessmentsList = Value
        End Set
    End Property
    Private _SelectedAssessment As Integer
    ''' <summary>
    ''' Assessment ID that AddtoAssessment and AlreadyInAssessment pair with QuestionID and the
    ''' session teacher.
    ''' </summary>
    Public Property SelectedAssessment() As Integer
        Get
            Return _SelectedAssessment
        End Get
        Set(ByVal Value As Integer)
            _SelectedAssessment = Value
        End Set
    End Property

    Private _StatusMessage As String
    Public Property StatusMessage() As String
        Get
            Return _StatusMessage
        End Get
        Set(ByVal Value As String)
            _StatusMessage = Value
        End Set
    End Property
    Private _QuestionStem As String
    ''' <summary>
    ''' Required stem text. AddQuestion both searches for it in the duplicate check and inserts it,
    ''' so it must hold the final text before that call.
    ''' </summary>
    <DisplayName("QUESTION STEM:")>
    <Required(ErrorMessage:="A question stem must be provided")>
    Public Property QuestionStem() As String
        Get
            Return _QuestionStem
        End Get
        Set(ByVal Value As String)
            _QuestionStem = Value
        End Set
    End Property
    Private _QuestionStem_Updated As String
    ''' <summary>
    ''' Edited stem written by New_UpdateQuestion. The loaders copy QuestionStem into it, so an edit
    ''' form that leaves the field untouched writes the same text back.
    ''' </summary>
    Public Property QuestionStem_Updated() As String
        Get
            Return _QuestionStem_Updated
        End Get
        Set(ByVal Value As String)
            _QuestionStem_Updated = Value
        End Set
    End Property
    Private _ShortAnswer As String
    <DisplayName("SHORT ANSWER:")>
    <Required(ErrorMessage:="A short answer must be provided for this type of question")>
    Public Property ShortAnswer() As String
        Get
            Return _ShortAnswer
        End Get
        Set(ByVal Value As String)
            _ShortAnswer = Value
        End Set
    End Property

    Private _YesNo As Integer
    ''' <summary>
    ''' Used for type 1 only: 1 marks Yes as correct and 0 marks No. Any other number leaves
    ''' AddAnswer with no SQL to run.
    ''' </summary>
    Public Property YesNo() As Integer
        Get
            Return _YesNo
        End Get
        Set(ByVal Value As Integer)
            _YesNo = Value
        End Set
    End Property
    Private _Choice1Text As String
    ''' <summary>
    ''' Choice1Text to Choice4Text are the four options of a single-choice question (type 3);
    ''' SelectedChoice says which one is stored as correct.
    ''' </summary>
    Public Property Choice1Text() As String
        Get
            Return _Choice1Text
        End Get
        Set(ByVal Value As String)
            _Choice1Text = Value
        End Set
    End Property
    Private _Choice2Text As String
    Public Property Choice2Text() As String
        Get
            Return _Choice2Text
        End Get
        Set(ByVal Value As String)
            _Choice2Text = Value
        End Set
    End Property
    Private _Choice3Text As String
    Public Property Choice3Text() As String
        Get
            Return _Choice3Text
        End Get
        Set(ByVal Value As String)
            _Choice3Text = Value
        End Set
    End Property
    Private _Choice4Text As String
    Public Property Choice4Text() As String
        Get
            Return _Choice4Text
        End Get
        Set(ByVal Value As String)
            _Choice4Text = Value
        End Set
    End Property

    Private _SelectedChoice As Integer
    ''' <summary>
    ''' Position 1 to 4 of the correct single-choice option. AddAnswer picks one of four insert
    ''' batches from it; for example, 3 gives IsCorrect flags 0,0,1,0 for the four rows.
    ''' </summary>
    Public Property SelectedChoice() As Integer
        Get
            Return _SelectedChoice
        End Get
        Set(ByVal Value As Integer)
            _SelectedChoice = Value
        End Set
    End Property

    Private _Explanation As String
    ''' <summary>
    ''' Text that AddExplanationtoQuestion saves into the Description column.
    ''' </summary>
    Public Property Explanation() As String
        Get
            Return _Explanation
        End Get
        Set(ByVal Value As String)
            _Explanation = Value
        End Set
    End Property

    Private _Choice1Text_MCH As String
    ''' <summary>
    ''' The _MCH texts and the matching ChoiceNChecked flags serve type 4, where any number of
    ''' options may be correct. AddAnswer sends each flag as the IsCorrect value of its own option.
    ''' </summary>
    Public Property Choice1Text_MCH() As String
        Get
            Return _Choice1Text_MCH
        End Get
        Set(ByVal Value As String)
            _Choice1Text_MCH = Value
        End Set
    End Property

    Private _Choice1Checked As Boolean
    Public Property Choice1Checked() As Boolean
        Get
            Return _Choice1Checked
        End Get
        Set(ByVal Value As Boolean)
            _Choice1Checked = Value
        End Set
    End Property

    Private _Choice2Text_MCH As String
    Public Property Choice2Text_MCH() As String
        Get
            Return _Choice2Text_MCH
        End Get
        Set(ByVal Value As String)
            _Choice2Text_MCH = Value
        End Set
    End Property
    Private _Choice2Checked As Boolean
    Public Property Choice2Checked() As Boolean
        Get
            Return _Choice2Checked
        End Get
        Set(ByVal Value As Boolean)
            _Choice2Checked = Value
        End Set
    End Property

    Private _Choice3Text_MCH As String
    Public Property Choice3Text_MCH() As String
        Get
            Return _Choice3Text_MCH
        End Get
        Set(ByVal Value As String)
            _Choice3Text_MCH = Value
        End Set
    End Property
    Private _Choice3Checked As Boolean
    Public Property Choice3Checked() As Boolean
        Get
            Return _Choice3Checked
        End Get
        Set(ByVal Value As Boolean)
            _Choice3Checked = Value
        End Set
    End Property

    Private _Choice4Text_MCH As String
    Public Property Choice4Text_MCH() As String
        Get
            Return _Choice4Text_MCH
        End Get
        Set(ByVal Value As String)
            _Choice4Text_MCH = Value
        End Set
    End Property
    Private _Choice4Checked As Boolean
    Public Property Choice4Checked() As Boolean
        Get
            Return _Choice4Checked
        End Get
        Set(ByVal Value As Boolean)
            _Choice4Checked = Value
        End Set
    End Property

    Private _QuestionsList As List(Of QuestionData)
    ''' <summary>
    ''' Target of LoadQuestions and LoadQuestion5AtATime, which append to it. The Get...List
    ''' functions return separate new lists and leave this one as it is.
    ''' </summary>
    Public Property QuestionsList() As List(Of QuestionData)
        Get
            Return _QuestionsList
        End Get
        Set(ByVal Value As List(Of QuestionData))
            _QuestionsList = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores ImageURLorPath on the question named by QuestionID. Both messages are blanked first
    ''' so only this call's outcome shows; an exception leaves SuccessMessage blank and sets
    ''' ErrorMessage.
    ''' </summary>
    Friend Sub AddImagetoQuestion()
        ErrorMessage = ""
        SuccessMessage = ""

        Try
            ' Every method reads the same named connection string and disposes its connection at
            ' End Using, so no connection outlives a call.
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                ' A VB XML literal with a CDATA section is used to write a multi-line SQL string;
                ' .Value returns the text inside without the tags.
                Dim strSQL As String = <a><![CDATA[
               UPDATE Questions SET ImageURLOrPath=@ImageURLOrPath
                                WHERE Questions.QuestionId=@QuestionID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        ' AddWithValue infers the SQL type from the .NET value. SqlClient adds the
                        ' @ prefix to a name that lacks it, so "QuestionID" binds to @QuestionID.
                        .Parameters.AddWithValue("QuestionID", QuestionID)
                        .Parameters.AddWithValue("ImageURLOrPath", ImageURLorPath)

                        objCommand.ExecuteNonQuery()
                        SuccessMessage = "Image added successfully to question"
                    End With
                End Using
            End Using

        Catch ex As Exception
            ErrorMessage = "Problem adding image to question"
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as AddImagetoQuestion, applied to the sound column. The row is keyed by
    ''' QuestionID alone, and the outcome is reported through the two message properties.
    ''' </summary>
    Friend Sub AddSoundtoQuestion()
        ErrorMessage = ""
        SuccessMessage = ""
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
               UPDATE Questions SET SoundURLorPath=@SoundURLorPath
                                WHERE Questions.QuestionId=@QuestionID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("QuestionID", QuestionID)
                        .Parameters.AddWithValue("SoundURLorPath", SoundURLorPath)

                        objCommand.ExecuteNonQuery()
                        SuccessMessage = "Sound added successfully to question"
                    End With
                End Using
            End Using

        Catch ex As Exception
            ErrorMessage = "Problem adding sound to question"
        End Try
    End Sub

    ''' <summary>
    ''' Creates a question unless the teacher already has one with an identical stem. The duplicate
    ''' check keys on the session teacher. The insert takes TeacherID, grade, class and subject from
    ''' the TeacherData argument, and standard, type and stem from this instance. On success
    ''' QuestionID holds the new row's identity, so later calls such as AddAnswer and
    ''' AddExplanationtoQuestion target the new question.
    ''' </summary>
    Public Function AddQuestion(objTeacherData As TeacherData) As Boolean
        ' Starts as False, so every path that does not set it reports failure.
        Dim bSuccess As Boolean
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                    SELECT TOP 1 QuestionID FROM Questions WHERE TeacherID=@TeacherID AND QuestionStem=@QuestionStem
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        ' The session value is parsed to Integer; a missing or non-numeric value
                        ' throws and ends in the catch below with the generic error message.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@QuestionStem", QuestionStem)

                        Using Reader = .ExecuteReader
                            ' Any returned row counts as a duplicate. Returning inside the Using
                            ' blocks still disposes the reader, command and connection;
                            ' SuccessMessage is left untouched on this path.
                            If Reader.Read Then
                                'ENTRY ALREADY EXISTS FOR A GIVEN QUESTION BY A CERTAIN TEACHER
                                ErrorMessage = $"Question {QuestionStem} already exists"
                                Return False
                            End If
                        End Using

                        'ENTRY DOES NOT EXISTS SO CREATE ONE
                        Using objCommand1 As New SqlCommand
                            ' The second command reuses the open connection. That works only
                            ' because the reader above has already been disposed, since a
                            ' connection without MARS cannot run a command while a reader is open.
                            strSQL = <a><![CDATA[
                   INSERT INTO Questions(TeacherID,StandardID,QuestionTypeID,GradeLevelID,QuestionStem,
                    ClassID, SubjectID) VALUES(@TeacherID,@StandardID,@QuestionTypeID,@GradeLevelID,
                    @QuestionStem,@ClassID, @SubjectID)
                    ]]></a>.Value

                            objCommand1.Connection = objConnection
                            objCommand1.CommandText = strSQL

                            With objCommand1
                                .Parameters.AddWithValue("@TeacherID", objTeacherData.TeacherID)
                                .Parameters.AddWithValue("@StandardID", SelectedStandard)
                                .Parameters.AddWithValue("@QuestionTypeID", SelectedQType)
                                .Parameters.AddWithValue("@GradeLevelID", objTeacherData.GradeLevelID)
                                .Parameters.AddWithValue("@ClassID", objTeacherData.CurrentClassID)
                                .Parameters.AddWithValue("@SubjectID", objTeacherData.CurrentSubjectID)
                                .Parameters.AddWithValue("@QuestionStem", QuestionStem)
                            End With

                            ' ExecuteNonQuery returns the affected row count, and VB treats a
                            ' nonzero Integer as True, so one inserted row takes the success
                            ' branch.
                            If objCommand1.ExecuteNonQuery Then
                                bSuccess = True
                                ErrorMessage = ""
                                SuccessMessage = "Successfully created question"

                                Using objCmd As New SqlCommand
                                    objCmd.Connection = objConnection
                                    ' Runs on the same connection right after the insert, so the
                                    ' identity read relates to that insert.
                                    objCmd.CommandText = "SELECT @@Identity"
                                    QuestionID = CType(objCmd.ExecuteScalar(), Integer)
                                End Using

                            Else
                                bSuccess = False
                                ErrorMessage = "Question could not be created"
                            End If
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            bSuccess = False
            ErrorMessage = "Question could not be created"
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Writes Explanation into Description for QuestionID, but only where the row also belongs to
    ''' the session teacher. It returns True when at least one row changed, and False when none
    ''' matched or anything threw. Neither message property is touched.
    ''' </summary>
    Public Function AddExplanationtoQuestion() As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using objConnection As New SqlConnection(strConnString)
                Using objCommand1 As New SqlCommand
                    Dim strSQL As String = <a><![CDATA[
                   UPDATE Questions SET Description=@Description WHERE QuestionID=@QuestionID AND
                   TeacherId=@TeacherID
                    ]]></a>.Value

                    objCommand1.Connection = objConnection

                    With objCommand1
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        .Parameters.AddWithValue("@Description", Explanation)

                        bSuccess = objCommand1.ExecuteNonQuery() > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            bSuccess = False
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' Reads one question with its type name by QuestionID, then fills AnswersListforDisplay
    ''' through LoadAnswersForDisplay. A missing row sets one error text; an exception sets another
    ''' and may leave properties partly filled from the row.
    ''' </summary>
    Friend Sub LoadQuestionInfoForDisplay()
        ErrorMessage = ""
        SuccessMessage = ""

        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
               SELECT Questions.QuestionID, questionStem, Questions.Description, QuestionType FROM Questions
                                INNER JOIN QuestionTypes ON Questions.QuestionTypeID= QuestionTypes.QuestionTypeID 
                WHERE Questions.QuestionId=@QuestionID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("QuestionID", QuestionID)

                        Using reader As SqlDataReader = objCommand.ExecuteReader
                            If reader.Read Then
                                ' Overwrites QuestionID with the stored value, which is the same
                                ' number the query was keyed on.
                                Me.QuestionID = Integer.Parse(reader("QuestionID"))
                                Me.QuestionIDStr = "QUES" & Right(1000000 + Me.QuestionID.ToString, 6)
                                Me.QuestionStem = reader("QuestionStem").ToString
                                ' A NULL Description becomes the literal "NOT PROVIDED", so the
                                ' display always has text.
                                If Not IsDBNull(reader("Description")) Then
                                    Me.Description = reader("Description").ToString
                                Else
                                    Me.Description = "NOT PROVIDED"
                                End If
                                If Not IsDBNull(reader("Description")) Then
                                    Me.Description = reader("Description").ToString
                                Else
                                    Me.Description = "NOT PROVIDED"
                                End If
                                Me.QuestionTypename = reader("QuestionType").ToString
                                ' Called while this reader is still open. It opens its own
                                ' connection, so the two commands never share one, and its answers
                                ' are appended to any already in the list.
                                LoadAnswersForDisplay()
                                SuccessMessage = "Information on question loaded successfully"
                                ErrorMessage = ""
                            Else
                                SuccessMessage = ""
                                ErrorMessage = "Information on this question could not be obtained"
                            End If
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
            ' The error text replaces any earlier one; SuccessMessage keeps whatever it held
            ' before the failure point.
            ErrorMessage = "QuestionInfo load error"
        End Try
    End Sub
    ''' <summary>
    ''' Loads the editable fields of the question named by QuestionID, then the names of the
    ''' assessments that use it. It sets no messages, so a missing row or a failed read leaves
    ''' earlier property values in place with no signal to the caller.
    ''' </summary>
    Friend Sub LoadQuestionInfo()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                SELECT QuestionID,QuestionStem,QuestionTypeID, TeacherID,ClassID,
                SubjectID,GradeLevelID FROM Questions
                WHERE QuestionId=@QuestionID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("QuestionID", QuestionID)

                        Using reader As SqlDataReader = objCommand.ExecuteReader
                            If reader.Read Then
                                Me.QuestionID = Integer.Parse(reader("QuestionID"))
                                Me.QuestionStem = reader("QuestionStem").ToString
                                ' A NULL in any of these ID columns makes the conversion throw.
                                ' Loading then stops at that field, while the fields assigned
                                ' above keep their new values.
                                Me.QuestionTypeID = Integer.Parse(reader("QuestionTypeID"))
                                Me.ClassID = Integer.Parse(reader("ClassID"))
                                Me.subjectID = Integer.Parse(reader("subjectID"))
                                Me.GradeLevelID = Integer.Parse(reader("GradeLevelID"))
                                Me.QuestionStem_Updated = Me.QuestionStem
                                ' Runs while the reader is still open, using its own connection,
                                ' and appends assessment names.
                                LoadAssessmentsForDisplay()
                            End If
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends every question owned by the TeacherID property to QuestionsList as new QuestionData
    ''' objects. Each row also triggers Standard.LoadStandardInfoForID, so loading n questions makes
    ''' n further calls while this reader stays open. A failure stops the loop and keeps the rows
    ''' already added.
    ''' </summary>
    Friend Sub LoadQuestions()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                SELECT * FROM Questions WHERE TeacherID=@TeacherID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("TeacherID", Me.TeacherID)

                        Using reader As SqlDataReader = objCommand.ExecuteReader
                            Do While reader.Read
                                Dim objQuestion As QuestionData = New QuestionData
                                With objQuestion
                                    .QuestionID = Integer.Parse(reader("QuestionID"))
                                    .QuestionIDStr = "QUES" & Right(1000000 + .QuestionID.ToString, 6)
                                    .QuestionStem = reader("QuestionStem").ToString
                                    .QuestionTypeID = Integer.Parse(reader("QuestionTypeID"))
                                    .ClassID = Integer.Parse(reader("ClassID"))
                                    .subjectID = Integer.Parse(reader("subjectID"))
                                    .GradeLevelID = Integer.Parse(reader("GradeLevelID"))
                                    ' The new object's Standard already exists because the
                                    ' constructor creates it.
                                    .Standard.StandardID = Integer.Parse(reader("StandardID"))
                                    .Standard.LoadStandardInfoForID()
                                    .QuestionStem_Updated = .QuestionStem
                                End With
                                QuestionsList.Add(objQuestion)
                            Loop
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Pages the teacher's questions five at a time, numbered in QuestionID order, and appends them
    ''' to QuestionsList. Calling it for two pages on one instance therefore combines both pages; a
    ''' page number of 0 or less yields a range that matches no row.
    ''' </summary>
    Public Sub LoadQuestion5AtATime(iPageNo As Integer)
        ' For iPageNo 3, the range runs from 5*3-5+1 = 11 to 5*3 = 15. For iPageNo 1 it is 1 to 5.
        Dim iMin As Integer = 5 * (iPageNo) - 5 + 1
        Dim iMax As Integer = 5 * (iPageNo)
        ErrorMessage = ""
        SuccessMessage = ""

        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                SELECT * FROM (
                SELECT Row_Number() OVER (ORDER BY QuestionID) AS PageNo,*
                FROM Questions WHERE TeacherID=@TeacherID) t2 WHERE PageNo BETWEEN @PageNoBegin AND @PageNoEnd
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("TeacherID", Me.TeacherID)
                        .Parameters.AddWithValue("PageNoBegin", iMin)
                        .Parameters.AddWithValue("PageNoEnd", iMax)

                        Using reader As SqlDataReader = objCommand.ExecuteReader
                            Do While reader.Read
                                Dim objQuestion As QuestionData = New QuestionData
                                With objQuestion
                                    .QuestionID = Integer.Parse(reader("QuestionID"))
                                    .QuestionIDStr = "QUES" & Right(1000000 + .QuestionID.ToString, 6)
                                    .QuestionStem = reader("QuestionStem").ToString
                                    .QuestionTypeID = Integer.Parse(reader("QuestionTypeID"))
                                    .ClassID = Integer.Parse(reader("ClassID"))
                                    .subjectID = Integer.Parse(reader("subjectID"))
                                    .GradeLevelID = Integer.Parse(reader("GradeLevelID"))
                                    .Standard.StandardID = Integer.Parse(reader("StandardID"))
                                    .Standard.LoadStandardInfoForID()
                                    .QuestionStem_Updated = .QuestionStem
                                End With
                                QuestionsList.Add(objQuestion)
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            ' Rows read before the failure remain in QuestionsList.
            ErrorMessage = "Failed to load questions for this assessment"
        End Try
    End Sub

    ''' <summary>
    ''' Appends every row of Standards as a dropdown item, with Standardname as text and StandardID
    ''' as string value. The list is not cleared first, so a second call duplicates the items.
    ''' </summary>
    Friend Sub LoadStandards()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT StandardID,Standardname FROM Standards
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Me.StandardsList.Add(New SelectListItem With {.Text = objReader("Standardname").ToString,
                                                                                 .Value = objReader("StandardID").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Private helper of LoadQuestionInfo. It joins AssessmentsQuestions to Assessments on
    ''' AssessmentID and keeps only the name, so a question linked twice to the same assessment
    ''' shows that name twice.
    ''' </summary>
    Private Sub LoadAssessmentsForDisplay()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT AssessmentsQuestions.AssessmentID,Assessmentname FROM AssessmentsQuestions INNER JOIN Assessments ON
                                AssessmentsQuestions.AssessmentID=Assessments.AssessmentID 
                                WHERE QuestionID=@QuestionID 
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("QuestionID", QuestionID)

                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Me.AssessmentsListforDisplay.Add(objReader("Assessmentname").ToString)
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds display strings for the answers of QuestionID. The join to Questions limits rows to
    ''' answers whose question row exists. A correct answer gets an img tag for
    ''' /Content/images/check.gif appended after its text; other answers are text only.
    ''' </summary>
    Public Sub LoadAnswersForDisplay()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT Answers.AnswerID,AnswerText,IsCorrect FROM Answers INNER JOIN Questions ON
                                Answers.QuestionID=Questions.QuestionID 
                                WHERE Answers.QuestionID=@QuestionID 
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("QuestionID", QuestionID)

                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                ' The bit value is compared late-bound with True; a stored 1 takes
                                ' the marked branch.
                                If objReader("IsCorrect") = True Then
                                    AnswersListforDisplay.Add(objReader("AnswerText").ToString & "<img src=" & """" & "/Content/images/check.gif" & """" & "/>")
                                Else
                                    Me.AnswersListforDisplay.Add(objReader("AnswerText").ToString)
                                End If
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Turns each answer row into its own AnswersData and places the text and flag into the slot
    ''' named by the row's position. The first row fills only Choice1, the second only Choice2, and
    ''' so on; a fifth or later row gets only AnswerEntryID.
    ''' </summary>
    Public Sub LoadAnswersForDisplay1()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT Answers.AnswerID,AnswerText,IsCorrect FROM Answers INNER JOIN Questions ON
                                Answers.QuestionID=Questions.QuestionID 
                                WHERE Answers.QuestionID=@QuestionID 
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("QuestionID", QuestionID)

                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            ' Starts at 0 and is incremented before the Select, so the first row
                            ' is position 1.
                            Dim iCount As Integer = 0
                            Do While objReader.Read
                                iCount += 1
                                Dim objAnswer As AnswersData
                                objAnswer = New AnswersData
                                objAnswer.AnswerEntryID = Integer.Parse(objReader("AnswerID"))

                                Select Case iCount
                                    Case 1
                                        objAnswer.Choice1Text = objReader("AnswerText").ToString
                                        ' CType converts the bit value to Boolean.
                                        objAnswer.Choice1Correct = CType(objReader("IsCorrect"), Boolean)

                                    Case 2
                                        objAnswer.Choice2Text = objReader("AnswerText").ToString
                                        objAnswer.Choice2Correct = CType(objReader("IsCorrect"), Boolean)

                                    Case 3
                                        objAnswer.Choice3Text = objReader("AnswerText").ToString
                                        objAnswer.Choice3Correct = CType(objReader("IsCorrect"), Boolean)

                                    Case 4
                                        objAnswer.Choice4Text = objReader("AnswerText").ToString
                                        objAnswer.Choice4Correct = CType(objReader("IsCorrect"), Boolean)
                                End Select

                                ' Every row is added, including rows past the fourth whose choice
                                ' slots all stay empty.
                                AnswersListforDisplay1.Add(objAnswer)

                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Appends every assessment in the table, whoever owns it. LoadAssessmentsForTeacher is the
    ''' variant limited to the TeacherID property; both write into AssessmentsList, so calling both
    ''' merges their items.
    ''' </summary>
    Friend Sub LoadAssessments()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT AssessmentID,Assessmentname FROM Assessments
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Me.AssessmentsList.Add(New SelectListItem With {.Text = objReader("Assessmentname").ToString,
                                                                                 .Value = objReader("AssessmentID").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as LoadAssessments but filtered by the TeacherID property rather than the session
    ''' value, so that property must be set first.
    ''' </summary>
    Friend Sub LoadAssessmentsForTeacher()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT AssessmentID,Assessmentname FROM Assessments WHERE TeacherID=@TeacherID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        .Parameters.AddWithValue("@TeacherID", TeacherID)
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Me.AssessmentsList.Add(New SelectListItem With {.Text = objReader("Assessmentname").ToString,
                                                                                 .Value = objReader("AssessmentID").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends every question type with its ID as string value. These IDs are the ones AddAnswer
    ''' switches on once one becomes SelectedQType.
    ''' </summary>
    Friend Sub LoadQuestionTypes()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT QuestionTypeID,QuestionType FROM QuestionTypes
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Me.QuestionTypesList.Add(New SelectListItem With {.Text = objReader("QuestionType").ToString,
                                                                                 .Value = objReader("QuestionTypeID").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends every subject as a dropdown item; like the other list loaders, it neither clears the
    ''' list nor reports errors.
    ''' </summary>
    Friend Sub Loadsubjects()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT SubjectID,Subjectname FROM Subjects
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Me.SubjectsList.Add(New SelectListItem With {.Text = objReader("Subjectname").ToString,
                                                                                 .Value = objReader("SubjectID").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends every class regardless of teacher; errors leave the list as far as it had been
    ''' filled.
    ''' </summary>
    Friend Sub LoadClasses()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT ClassID,Classname FROM Classes
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Me.ClassesList.Add(New SelectListItem With {.Text = objReader("Classname").ToString,
                                                                                 .Value = objReader("ClassID").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends every grade level as a dropdown item, with the ID as string value.
    ''' </summary>
    Friend Sub LoadGradeLevels()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT GradeLevelID,GradeLevelname FROM GradeLevels
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()

                        .CommandText = strSQL
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Me.GradeLevelsList.Add(New SelectListItem With {.Text = objReader("GradeLevelname").ToString,
                                                                                 .Value = objReader("GradeLevelID").ToString})
                            Loop
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns a new list of the session teacher's questions, newest ID first, with ID string, type
    ''' ID and a type name looked up per row. An exception returns the rows gathered before it,
    ''' possibly none.
    ''' </summary>
    Friend Function GetQuestionsList1() As List(Of QuestionData)
        Dim localQuestionsList As New List(Of QuestionData)
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT QuestionID, QuestionStem, QuestionTypeID FROM Questions WHERE TeacherID=@TeacherID ORDER BY QuestionID DESC
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))

                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Dim objQuestion As QuestionData = New QuestionData
                                With objQuestion
                                    .QuestionID = Integer.Parse(objReader("QuestionID"))
                                    .QuestionIDStr = "QUES" & Right(1000000 + .QuestionID.ToString, 6)
                                    .QuestionStem = objReader("QuestionStem").ToString
                                    .QuestionTypeID = Integer.Parse(objReader("QuestionTypeID"))

                                    ' One lookup per row, so a list of n questions makes n calls
                                    ' to general.GetQuestionTypename.
                                    .QuestionTypename = general.GetQuestionTypename(.QuestionTypeID)
                                End With
                                localQuestionsList.Add(objQuestion)
                            Loop
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try

        Return localQuestionsList
    End Function

    Friend Function GetFilteredQuestionsList1(strFilterType As String, iID As Integer) As List(Of QuestionData)
        Dim localQuestionList As New List(Of QuestionData)
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            ' Records whether the chosen SQL contains @ID, and below decides whether that
            ' parameter is added. A query containing @ID without the parameter fails, and the
            ' catch then returns an empty list.
            Dim bMatch As Boolean = True
            Dim strSQL As String = ""

            Using objConnection As New SqlConnection(strConnString)
                If String.IsNullOrEmpty(strFilterType) Then
                    strSQL = <a><![CDATA[
                                SELECT QuestionID, QuestionStem, QuestionTypeID FROM Questions WHERE TeacherID=@TeacherID ORDER BY QuestionID DESC
                    ]]></a>.Value
                    bMatch = False
                Else
                    Select Case strFilterType.ToLower()
                        Case "qtype"
                            strSQL = <a><![CDATA[
                                SELECT QuestionID, QuestionStem, QuestionTypeID FROM Questions WHERE TeacherID=@TeacherID 
                                AND QuestionTypeID=@ID ORDER BY QuestionID DESC
                    ]]></a>.Value
                        Case "class"
                            strSQL = <a><![CDATA[
                                SELECT QuestionID, QuestionStem, QuestionTypeID FROM Questions WHERE TeacherID=@TeacherID 
                                AND ClassID=@ID ORDER BY QuestionID DESC
                    ]]></a>.Value
                        Case "subject"
                            strSQL = <a><![CDATA[
                                SELECT QuestionID, QuestionStem, QuestionTypeID FROM Questions WHERE TeacherID=@TeacherID 
                                AND SubjectID=@ID ORDER BY QuestionID DESC
                    ]]></a>.Value
                        Case "gradelevel"
                            strSQL = <a><![CDATA[
                                SELECT QuestionID, QuestionStem, QuestionTypeID FROM Questions WHERE TeacherID=@TeacherID 
                                AND GradeLevelID=@ID ORDER BY QuestionID DESC
                    ]]></a>.Value
                        Case Else
                            strSQL = <a><![CDATA[
                                SELECT QuestionID, QuestionStem, QuestionTypeID FROM Questions WHERE TeacherID=@TeacherID ORDER BY QuestionID DESC
                    ]]></a>.Value
                            bMatch = False
                    End Select
                End If

                Using objCommand As New SqlCommand
                    With objCommand
                        .Connection = objConnection
                        .Connection.Open()
                        .CommandText = strSQL
                        ' Teacher scoping is always applied, whichever filter was chosen.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        If bMatch = True Then
                            .Parameters.AddWithValue("@ID", iID)
                        End If
                    End With

                    Using objReader As SqlDataReader = objCommand.ExecuteReader
                        Do While objReader.Read
                            Dim objQuestion As QuestionData = New QuestionData
                            With objQuestion
                                .QuestionID = Integer.Parse(objReader("QuestionID"))
                                .QuestionIDStr = "QUES" & Right(1000000 + .QuestionID.ToString, 6)
                                .QuestionStem = objReader("QuestionStem").ToString
                                ' This variant fills SelectedQType rather than QuestionTypeID, and
                                ' sets no type name.
                                .SelectedQType = Integer.Parse(objReader("QuestionTypeID"))
                            End With
                            localQuestionList.Add(objQuestion)
                        Loop
                    End Using
                End Using

            End Using

        Catch ex As Exception

        End Try

        Return localQuestionList
    End Function

    ''' <summary>
    ''' Lists the session teacher's questions newest first and tags each with QuestionMode. A row
    ''' gets "Edit" only when iQID is positive, bEditMode is True and its ID equals iQID; all others
    ''' get "Display". Example: (True, 15) marks question 15 as Edit, while (False, 15) marks every
    ''' row Display.
    ''' </summary>
    Friend Function GetQuestionsList(Optional bEditMode As Boolean = False, Optional iQID As Integer = 0) As List(Of QuestionData)
        Dim localQuestionsList As New List(Of QuestionData)
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT QuestionID, QuestionStem, QuestionTypeID FROM Questions WHERE TeacherID=@TeacherID ORDER BY QuestionID DESC
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        ' QuestionIDStr is not set here, unlike in the other list builders.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))

                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                Dim objQuestion As QuestionData = New QuestionData
                                With objQuestion
                                    .QuestionID = Integer.Parse(objReader("QuestionID"))
                                    .QuestionStem = objReader("QuestionStem").ToString
                                    .SelectedQType = Integer.Parse(objReader("QuestionTypeID"))

                                    If iQID > 0 Then 'A question is being added or edited and thus at the top of the list there is a question to be added or edited
                                        If bEditMode Then 'Edit mode
                                            If .QuestionID = iQID Then
                                                .QuestionMode = "Edit"
                                            Else
                                                .QuestionMode = "Display"
                                            End If
                                        Else 'Add mode
                                            .QuestionMode = "Display"
                                        End If
                                    Else
                                        .QuestionMode = "Display"
                                    End If
                                End With
                                localQuestionsList.Add(objQuestion)
                            Loop
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception

        End Try

        Return localQuestionsList
    End Function

    ''' <summary>
    ''' Integer-keyed filter: iFiltertype 1 to 6 tests ClassID, SubjectID, GradeLevelID,
    ''' QuestionTypeID, QuestionID or StandardID against iID, always combined with the session
    ''' teacher. Any other value lists all of that teacher's questions, newest first, and returns a
    ''' new list.
    ''' </summary>
    Public Function GetFilteredQuestionsList(iFiltertype As Integer, iID As Integer, Optional bEditMode As Boolean = False, Optional iQID As Integer = 0) As List(Of QuestionData)
        Dim localQuestionsList As New List(Of QuestionData)
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = ""
                If iFiltertype = 1 Then 'user selected "BY CLASS" for filter
                    strSQL = <a><![CDATA[
                            SELECT QuestionID, QuestionStem, QuestionTypeID FROM  Questions 
                            WHERE ClassID=@ClassID AND TeacherID=@TeacherID 
                            ORDER BY QuestionID DESC
                    ]]></a>.Value
                ElseIf iFiltertype = 2 Then 'user selected "BY SUBJECT" for filter
                    strSQL = <a><![CDATA[
                            SELECT QuestionID, QuestionStem, QuestionTypeID FROM  Questions 
                            WHERE SubjectID=@SubjectID AND TeacherID=@TeacherID 
                            ORDER BY QuestionID DESC
                    ]]></a>.Value
                ElseIf iFiltertype = 3 Then 'user selected "BY GRADE LEVEL" for filter
                    strSQL = <a><![CDATA[
                            SELECT QuestionID, QuestionStem, QuestionTypeID FROM  Questions 
                            WHERE GradeLevelID=@GradeLevelID AND TeacherID=@TeacherID 
                            ORDER BY QuestionID DESC
                    ]]></a>.Value
                ElseIf iFiltertype = 4 Then 'user selected "BY QUESTION TYPE" for filter
                    strSQL = <a><![CDATA[
                            SELECT QuestionID, QuestionStem, QuestionTypeID FROM  Questions 
                            WHERE QuestionTypeID=@QuestionTypeID AND TeacherID=@TeacherID 
                            ORDER BY QuestionID DESC
                    ]]></a>.Value
                ElseIf iFiltertype = 5 Then 'user selected "BY QUESTION ID" for filter
                    strSQL = <a><![CDATA[
                            SELECT QuestionID, QuestionStem, QuestionTypeID FROM  Questions 
                            WHERE QuestionID=@QuestionID AND TeacherID=@TeacherID 
                            ORDER BY QuestionID DESC
                    ]]></a>.Value
                ElseIf iFiltertype = 6 Then 'user selected "BY STANDARD" for filter
                    strSQL = <a><![CDATA[
                            SELECT QuestionID, QuestionStem, QuestionTypeID FROM  Questions 
                            WHERE StandardID=@StandardID AND TeacherID=@TeacherID 
                            ORDER BY QuestionID DESC
                    ]]></a>.Value
                Else
                    strSQL = <a><![CDATA[
                            SELECT QuestionID, QuestionStem, QuestionTypeID FROM  Questions 
                            WHERE TeacherID=@TeacherID ORDER BY QuestionID DESC
                    ]]></a>.Value
                End If

                ' The parameter chain repeats the SQL chain so each query gets exactly the filter
                ' parameter it names. Changing one chain without the other leaves a parameter
                ' missing, which makes the query throw and the method return an empty list.
                Using objCommand As New SqlCommand
                    With objCommand
                        .Connection = objConnection
                        .Connection.Open()
                        .CommandText = strSQL
                        If iFiltertype = 1 Then 'user selected "BY CLASS" for filter
                            .Parameters.AddWithValue("@ClassID", iID)
                        ElseIf iFiltertype = 2 Then 'user selected "BY SUBJECT" for filter
                            .Parameters.AddWithValue("@SubjectID", iID)
                        ElseIf iFiltertype = 3 Then 'user selected "BY GRADE LEVEL" for filter
                            .Parameters.AddWithValue("@GradeLevelID", iID)
                        ElseIf iFiltertype = 4 Then 'user selected "BY QUESTION TYPE" for filter
                            .Parameters.AddWithValue("@QuestionTypeID", iID)
                        ElseIf iFiltertype = 5 Then 'user selected "BY QUESTION ID" for filter
                            .Parameters.AddWithValue("@QuestionID", iID)
                        ElseIf iFiltertype = 6 Then 'user selected "BY STANDARD" for filter
                            .Parameters.AddWithValue("@StandardID", iID)
                        End If
                        ' Added in every case because every query variant tests TeacherID.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                    End With

                    Using objReader As SqlDataReader = objCommand.ExecuteReader
                        Do While objReader.Read
                            Dim objQuestion As QuestionData = New QuestionData
                            With objQuestion
                                .QuestionID = Integer.Parse(objReader("QuestionID"))
                                .QuestionStem = objReader("QuestionStem").ToString
                                .QuestionIDStr = "QUES" & Right(1000000 + .QuestionID.ToString, 6)
                                .SelectedQType = Integer.Parse(objReader("QuestionTypeID"))

                            End With
                            localQuestionsList.Add(objQuestion)
                        Loop
                    End Using
                End Using
            End Using

        Catch ex As Exception
        End Try

        Return localQuestionsList
    End Function

    ''' <summary>
    ''' Sets the stem of QuestionID to strChangedStem, only on the session teacher's row. A zero-row
    ''' result and exceptions are both silent; New_UpdateQuestion is the variant that reports a
    ''' zero-row result.
    ''' </summary>
    Friend Sub UpdateQuestion(strChangedStem As String)
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                UPDATE Questions SET QuestionStem=@QuestionStem WHERE QuestionID=@QuestionID AND TeacherID=@TeacherID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        .Parameters.AddWithValue("@QuestionStem", strChangedStem)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        objCommand.ExecuteNonQuery()
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes QuestionStem_Updated over the stored stem of the session teacher's question. If no
    ''' row matches, ErrorMessage names the ID; a success clears it. An exception leaves
    ''' ErrorMessage as it was.
    ''' </summary>
    Friend Sub New_UpdateQuestion()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                UPDATE Questions SET QuestionStem=@QuestionStem WHERE QuestionID=@QuestionID AND TeacherID=@TeacherID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        .Parameters.AddWithValue("@QuestionStem", QuestionStem_Updated)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        If (objCommand.ExecuteNonQuery() > 0) Then
                            ErrorMessage = ""
                        Else
                            ErrorMessage = $"Could not update quesion #{QuestionID}"
                        End If
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the question only if it belongs to the session teacher. Answer rows and assessment
    ''' links are separate rows that this statement does not remove, and neither the outcome nor
    ''' errors are reported.
    ''' </summary>
    Friend Sub RemoveQuestion()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                DELETE FROM Questions WHERE QuestionID=@QuestionID AND TeacherID=@TeacherID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        objCommand.ExecuteNonQuery()
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all answers of QuestionID, matching on that ID alone. AddAnswer only inserts, so
    ''' replacing the answers of an existing question means calling this first.
    ''' </summary>
    Friend Sub RemoveAnswers()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                DELETE FROM Answers WHERE QuestionID=@QuestionID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        objCommand.ExecuteNonQuery()
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the stored fields of QuestionID into a new Questions row with INSERT ... SELECT,
    ''' keeping the source's TeacherID, and stores the new identity in QuestionID_Duplicated. Image
    ''' and sound paths are not among the copied columns, and answers are copied separately by
    ''' DuplicateAnswers.
    ''' </summary>
    Friend Sub DuplicateQuestion()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                               INSERT INTO Questions(QuestionStem, Description,QuestionTypeID,StandardID,TeacherID,GradeLevelID,SubjectID, ClassID)
                                SELECT QuestionStem, Description,QuestionTypeID,StandardID,TeacherID,GradeLevelID,SubjectID, ClassID  from Questions where QuestionID = @QuestionID;
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        objCommand.ExecuteNonQuery()
                        Using objCommand1 As New SqlCommand
                            objCommand1.Connection = objConnection
                            objCommand1.CommandText = "SELECT @@Identity" 'It will return the last identity value inserted by the current session 
                            QuestionID_Duplicated = CType(objCommand1.ExecuteScalar(), Integer)
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Copies every answer row of QuestionID, the source, to iQuestionID1, keeping text and
    ''' IsCorrect. A source with four answers yields four new rows in one statement; calling it
    ''' twice for the same target doubles them. After DuplicateQuestion, pass QuestionID_Duplicated.
    ''' </summary>
    Friend Sub DuplicateAnswers(iQuestionID1 As Integer)
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                               INSERT INTO Answers(QuestionID, AnswerText, IsCorrect)
                                SELECT @QuestionID1, AnswerText, IsCorrect from Answers where QuestionID = @QuestionID;
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        .Parameters.AddWithValue("@QuestionID1", iQuestionID1)
                        objCommand.ExecuteNonQuery()
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Links QuestionID to SelectedAssessment for the session teacher with a plain insert. It makes
    ''' no existence check of its own, so AlreadyInAssessment is the way to find an existing link
    ''' beforehand; failures are swallowed.
    ''' </summary>
    Friend Sub AddtoAssessment()
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                               INSERT INTO AssessmentsQuestions(AssessmentID, QuestionID,TeacherID)
                                VALUES (@AssessmentID, @QuestionID,@TeacherID)
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        .Parameters.AddWithValue("@AssessmentID", SelectedAssessment)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        objCommand.ExecuteNonQuery()
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the answer rows for QuestionID in one batch chosen by SelectedQType. Type 1 gives
    ''' two Yes/No rows, type 2 one correct short answer, type 3 four options with only
    ''' SelectedChoice correct, and type 4 four options flagged by their Checked boxes. When no
    ''' branch sets SQL, for example type 5 or YesNo 2, the empty command text makes execution throw
    ''' and ErrorMessage is set.
    ''' </summary>
    Friend Sub AddAnswer()
        Try
            Try
                Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
                Using objConnection As New SqlConnection(strConnString)

                    Using objCommand As New SqlCommand
                        With objCommand
                            .Connection = objConnection
                            .Connection.Open()
                            ' Added before the SQL is chosen. Parameters and CommandText are only
                            ' combined at execution, so this order has no effect.
                            .Parameters.AddWithValue("@QuestionID", QuestionID)
                            Dim strSQL As String = ""
                            Select Case SelectedQType
                                Case 1 'Yes/No
                                    ' YesNo 1 stores Yes with IsCorrect 1 and No with 0; YesNo 0
                                    ' reverses the two flags.
                                    If YesNo = 1 Then
                                        strSQL = <a><![CDATA[
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, 'Yes',1);
                               INSERT INTO ANSWERS(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, 'No',0)
                    ]]></a>.Value
                                    ElseIf YesNo = 0 Then
                                        strSQL = <a><![CDATA[
                               INSERT INTO ANSWERS(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, 'Yes',0);
                                INSERT INTO ANSWERS(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, 'No',1);
                    ]]></a>.Value
                                    End If

                                Case 2 'Short Answer
                                    strSQL = <a><![CDATA[
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @AnswerText,1);
                    ]]></a>.Value
                                    .Parameters.AddWithValue("@AnswerText", ShortAnswer)

                                Case 3 'Single Choice
                                    ' The cases differ only in which of the four rows gets
                                    ' IsCorrect 1; SelectedChoice 2 yields flags 0,1,0,0. A value
                                    ' outside 1 to 4 leaves strSQL empty.
                                    Select Case SelectedChoice
                                        Case 1
                                            strSQL = <a><![CDATA[
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice1Text,1);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice2Text,0);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice3Text,0);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice4Text,0)
                    ]]></a>.Value
                                        Case 2
                                            strSQL = <a><![CDATA[
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice1Text,0);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice2Text,1);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice3Text,0);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice4Text,0)
                    ]]></a>.Value
                                        Case 3
                                            strSQL = <a><![CDATA[
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice1Text,0);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice2Text,0);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice3Text,1);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice4Text,0)
                    ]]></a>.Value
                                        Case 4
                                            strSQL = <a><![CDATA[
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice1Text,0);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice2Text,0);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice3Text,0);
                               INSERT INTO Answers(QuestionID, AnswerText,IsCorrect) VALUES(@QuestionID, @Choice4Text,1)
                    ]]></a>.Value
                                    End Select
                                    ' All four texts are bound for every type-3 case because each
                                    ' batch refers to all four parameters.
                                    .Parameters.AddWithValue("@Choice1Text", Choice1Text)
                                    .Parameters.AddWithValue("@Choice2Text", Choice2Text)
                                    .Parameters.AddWithValue("@Choice3Text", Choice3Text)
                                    .Parameters.AddWithValue("@Choice4Text", Choice4Text)

                                Case 4 'Multiple Choices
                                    strSQL = <a><![CDATA[
                                    INSERT INTO Answers(QuestionID, AnswerText, IsCorrect) VALUES(@QuestionID, @Choice1Text,@Is1Correct);
                               INSERT INTO Answers(QuestionID, AnswerText, IsCorrect) VALUES(@QuestionID, @Choice2Text,@Is2Correct);
                               INSERT INTO Answers(QuestionID, AnswerText, IsCorrect) VALUES(@QuestionID, @Choice3Text,@Is3Correct);
                               INSERT INTO Answers(QuestionID, AnswerText, IsCorrect) VALUES(@QuestionID, @Choice4Text,@Is4Correct)
                    ]]></a>.Value
                                    ' Boolean values make AddWithValue create bit parameters, so a
                                    ' checked box stores 1 and an unchecked one 0.
                                    .Parameters.AddWithValue("@Choice1Text", Choice1Text_MCH)
                                    .Parameters.AddWithValue("@Is1Correct", Choice1Checked)
                                    .Parameters.AddWithValue("@Choice2Text", Choice2Text_MCH)
                                    .Parameters.AddWithValue("@Is2Correct", Choice2Checked)
                                    .Parameters.AddWithValue("@Choice3Text", Choice3Text_MCH)
                                    .Parameters.AddWithValue("@Is3Correct", Choice3Checked)
                                    .Parameters.AddWithValue("@Choice4Text", Choice4Text_MCH)
                                    .Parameters.AddWithValue("@Is4Correct", Choice4Checked)

                            End Select


                            .CommandText = strSQL
                        End With
                        ' Runs every statement of the semicolon-separated batch in one round trip
                        ' on one connection.
                        objCommand.ExecuteNonQuery()
                    End Using
                End Using

            Catch ex As Exception
                ErrorMessage = "Problem adding answers to question"
            End Try

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a link row exists for this QuestionID, SelectedAssessment and the session
    ''' teacher. It returns False when none exists or the lookup throws, so an error looks the same
    ''' as a missing link.
    ''' </summary>
    Friend Function AlreadyInAssessment() As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT EntryID FROM  AssessmentsQuestions WHERE TeacherID=@TeacherID AND
                                QuestionID=@QuestionID AND AssessmentID=@AssessmentID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        .Parameters.AddWithValue("@AssessmentID", SelectedAssessment)
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedInTeacherID")))
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            If objReader.Read Then
                                bSuccess = True
                            Else
                                bSuccess = False
                            End If
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Runs the same join as LoadAssessmentsForDisplay but returns a new list instead of appending
    ''' to the instance, so repeated calls do not accumulate names.
    ''' </summary>
    Public Function GetAssessmentsAddedto() As List(Of String)
        Dim localList As New List(Of String)
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT Assessmentname FROM AssessmentsQuestions INNER JOIN Assessments ON 
                                AssessmentsQuestions.AssessmentID=Assessments.AssessmentID
                                WHERE AssessmentsQuestions.QuestionID=@QuestionID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@QuestionID", QuestionID)
                        Using objReader As SqlDataReader = objCommand.ExecuteReader
                            Do While objReader.Read
                                localList.Add(objReader("Assessmentname").ToString)
                            Loop
                        End Using
                    End With
                End Using
            End Using

        Catch ex As Exception
        End Try

        Return localList
    End Function

    ''' <summary>
    ''' Counts the questions owned by the TeacherID property. COUNT yields a single integer, 0 for a
    ''' teacher with none, and any failure also returns 0.
    ''' </summary>
    Friend Function GetQuestionsCount() As Integer
        Dim iCount As Integer = 0
        Try
            Dim strConnString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using objConnection As New SqlConnection(strConnString)
                Dim strSQL As String = <a><![CDATA[
                                SELECT COUNT(QuestionID) FROM Questions WHERE TeacherID=@TeacherID
                    ]]></a>.Value

                Using objCommand As New SqlCommand
                    objCommand.Connection = objConnection
                    With objCommand
                        .Connection.Open()
                        .CommandText = strSQL
                        .Parameters.AddWithValue("@TeacherID", TeacherID)
                    End With
                    ' Runs after the With block ends; the connection opened inside it stays open
                    ' until the outer Using ends.
                    iCount = CType(objCommand.ExecuteScalar(), Integer)
                End Using
            End Using

        Catch ex As Exception
            iCount = 0
        End Try
        Return iCount
    End Function
End Class
