Imports System.Web
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Helpers shared by every part of the site: who is logged in, the logged-in teacher's current
''' selections, and name and id look-ups.
''' </summary>
Public Module general
    ''' <summary>
    ''' A role counts as logged in when its Session key holds a value that IsNumeric accepts. The
    ''' three roles use separate keys, so more than one can be true at once.
    ''' </summary>
    Public Function ATeacherLoggedIn() As Boolean
        Return IsLoggedIn("LoggedinTeacherID")
    End Function
    Public Function AStudentLoggedIn() As Boolean
        Return IsLoggedIn("LoggedinStudentID")
    End Function
    Public Function AnAdminLoggedIn() As Boolean
        Return IsLoggedIn("LoggedinAdminID")
    End Function

    ''' <summary>
    ''' Copies the logged-in teacher's current class, current subject, school and grade level
    ''' into Session (NULL becomes 0). False when no current class or subject is set. Errors
    ''' reach the caller.
    ''' </summary>
    Public Function LoadActiveIDs() As Boolean
        ' All four start at 0, so a teacher id with no row stores zeros in Session and returns
        ' False.
        Dim iClassID, iSubjectID, iSchoolID, iGradeLevelID As Integer
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            Dim str As String = <![CDATA[
                                SELECT CurrentClassID, CurrentSubjectID, SchoolID, GradeLevelID FROM Teachers WHERE TeacherID=@TeacherID
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    ' Session holds an Object. A missing LoggedinTeacherID makes this parse throw,
                    ' and there is no Try here to catch it.
                    .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    If reader.Read() Then
                        ' IDOrZero maps a NULL column to 0, which the return value then treats as
                        ' not set.
                        iClassID = IDOrZero(reader("CurrentClassID"))
                        iSubjectID = IDOrZero(reader("CurrentSubjectID"))
                        iSchoolID = IDOrZero(reader("SchoolID"))
                        iGradeLevelID = IDOrZero(reader("GradeLevelID"))
                    End If
                End Using
            End Using
        End Using
        ' Session is written on every call, after the connection is closed, so values from an
        ' earlier call are replaced. Example: class 4, subject NULL, school 2, grade level NULL
        ' stores 4, 0, 2, 0 and returns False.
        HttpContext.Current.Session("CurrentClassID") = iClassID
        HttpContext.Current.Session("CurrentSubjectID") = iSubjectID
        HttpContext.Current.Session("SchoolID") = iSchoolID
        HttpContext.Current.Session("GradeLevelID") = iGradeLevelID
        Return iClassID > 0 AndAlso iSubjectID > 0
    End Function

    ''' <summary>
    ''' Fills the standards, question types, subjects, classes and grade levels pick lists of the
    ''' question.
    ''' </summary>
    Public Sub LoadQuestionBankLists(ByVal objQuestionData As QuestionData)
        ' The five loaders run in this order on the same QuestionData. An exception from one skips
        ' the rest and reaches the caller, since nothing here catches it.
        With objQuestionData
            .LoadStandards()
            .LoadQuestionTypes()
            .Loadsubjects()
            .LoadClasses()
            .LoadGradeLevels()
        End With
    End Sub

    '----------------------------------------------------------------------------
    ' Look-ups: "" or 0 when nothing matches (or the database cannot be read).
    Public Function GetGradeLevelname(ByVal iGradeLevelID As Integer) As String
        ' Each look-up passes its SQL and the single value for @ID to GetValue, then maps Nothing
        ' to "" or 0.
        Return TextOrEmpty(GetValue(<![CDATA[
                    SELECT GradeLevelname FROM GradeLevels WHERE GradeLevelID=@ID
                    ]]>.Value, iGradeLevelID))
    End Function
    Public Function GetQuestionTypename(ByVal iQuestionTypeID As Integer) As String
        Return TextOrEmpty(GetValue(<![CDATA[
                    SELECT QuestionType FROM QuestionTypes WHERE QuestionTypeID=@ID
                    ]]>.Value, iQuestionTypeID))
    End Function
    ''' <summary>
    ''' TOP 1 with ORDER BY picks the lowest id when several rows share the name, so repeated calls
    ''' give the same answer.
    ''' </summary>
    Public Function GetQuestionTypeID(ByVal strQuestionType As String) As Integer
        Return IDOrZero(GetValue(<![CDATA[
                    SELECT TOP 1 QuestionTypeID FROM QuestionTypes WHERE QuestionType=@ID ORDER BY QuestionTypeID
                    ]]>.Value, strQuestionType))
    End Function
    Public Function GetStandardID(ByVal strStandardname As String) As Integer
        Return IDOrZero(GetValue(<![CDATA[
                    SELECT TOP 1 StandardID FROM Standards WHERE Standardname=@ID ORDER BY StandardID
                    ]]>.Value, strStandardname))
    End Function
    ''' <summary>
    ''' CreateTeacherAccount uses this look-up. A Nothing name is sent as NULL, and Schoolname=NULL
    ''' matches no row, giving 0.
    ''' </summary>
    Public Function GetSchoolID(ByVal strSchoolname As String) As Integer
        Return IDOrZero(GetValue(<![CDATA[
                    SELECT TOP 1 SchoolID FROM Schools WHERE Schoolname=@ID ORDER BY SchoolID
                    ]]>.Value, strSchoolname))
    End Function
    Public Function GetStudentName(ByVal iStudentID As Integer) As String
        ' In the SQL, a NULL first or last name makes the concatenation NULL, so the result is "".
        Return TextOrEmpty(GetValue(<![CDATA[
                    SELECT Firstname + ' ' + Lastname FROM Students WHERE StudentID=@ID
                    ]]>.Value, iStudentID))
    End Function

    ''' <summary>
    ''' "Firstname Lastname" of the teacher; with no id (or 0) the logged-in teacher's.
    ''' </summary>
    Public Function GetTeacherName(Optional ByVal iTeacherID As Integer = 0) As String
        ' Only 0 is replaced. With no teacher logged in, the query runs for id 0 and returns ""
        ' unless some row has that id.
        If iTeacherID = 0 AndAlso ATeacherLoggedIn() Then
            iTeacherID = Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID"))
        End If
        Return TextOrEmpty(GetValue(<![CDATA[
                    SELECT Firstname + ' ' + Lastname FROM Teachers WHERE TeacherID=@ID
                    ]]>.Value, iTeacherID))
    End Function
    Public Function GetClassName(ByVal iClassID As Integer) As String
        Return TextOrEmpty(GetValue(<![CDATA[
                    SELECT Classname FROM Classes WHERE ClassID=@ID
                    ]]>.Value, iClassID))
    End Function
    Public Function GetSubjectName(ByVal iSubjectID As Integer) As String
        Return TextOrEmpty(GetValue(<![CDATA[
                    SELECT Subjectname FROM Subjects WHERE SubjectID=@ID
                    ]]>.Value, iSubjectID))
    End Function

    ''' <summary>
    ''' The first subject of that name; the same name may stand under several classes.
    ''' </summary>
    Public Function GetSubjectID(ByVal strSubjectname As String) As Integer
        Return IDOrZero(GetValue(<![CDATA[
                    SELECT TOP 1 SubjectID FROM Subjects WHERE Subjectname=@ID ORDER BY SubjectID
                    ]]>.Value, strSubjectname))
    End Function
    Public Function GetQuestionStem(ByVal iQuestionID As Integer) As String
        Return TextOrEmpty(GetValue(<![CDATA[
                    SELECT QuestionStem FROM Questions WHERE QuestionID=@ID
                    ]]>.Value, iQuestionID))
    End Function

    ''' <summary>
    ''' True when the class already has a subject with the same name as subject iSubjectID.
    ''' </summary>
    Public Function SubjectAlreadyConnectedtoClass(ByVal iClassID As Integer, ByVal iSubjectID As Integer) As Boolean
        ' The subquery gives the name of subject iSubjectID, and the count covers every subject of
        ' the class with that name, including iSubjectID itself when it belongs to the class. An
        ' unknown iSubjectID gives an empty IN list, a count of 0 and False; so does any error.
        Dim iCount As Integer = 0
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Dim str As String = <![CDATA[
                                SELECT COUNT(SubjectID) FROM Subjects WHERE ClassID=@ClassID AND
                                Subjectname IN (SELECT Subjectname FROM Subjects WHERE SubjectID=@SubjectID)
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@ClassID", iClassID)
                        .Parameters.AddWithValue("@SubjectID", iSubjectID)
                        iCount = CInt(.ExecuteScalar())
                    End With
                End Using
            End Using
        Catch ex As Exception
            iCount = 0
        End Try
        Return iCount > 0
    End Function

    ''' <summary>
    ''' The number of subjects the logged-in teacher teaches in the class (TeachersSubjects).
    ''' </summary>
    Public Function CountSubjectsForClass(ByVal iClassID As Integer) As Integer
        ' The Session parse is inside the Try, so with no teacher logged in the result is 0
        ' instead of an exception.
        Dim iCount As Integer = 0
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Dim str As String = <![CDATA[
                                SELECT COUNT(EntryID) FROM TeachersSubjects WHERE TeacherID=@TeacherID AND ClassID=@ClassID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(HttpContext.Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@ClassID", iClassID)
                        iCount = CInt(.ExecuteScalar())
                    End With
                End Using
            End Using
        Catch ex As Exception
            iCount = 0
        End Try
        Return iCount
    End Function

    ''' <summary>
    ''' Stores a message for the student in TeacherMessages. A failure is ignored: the message
    ''' only accompanies the action that sends it.
    ''' </summary>
    Public Sub SendMessagetoStudent(ByVal iTeacherID As Integer, ByVal iStudentID As Integer, ByVal strMessage As String)
        ' Each call inserts a new row; nothing here checks for a repeated message.
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Dim str As String = <![CDATA[
                                INSERT INTO TeacherMessages(TeacherID, StudentID, Message) VALUES(@TeacherID, @StudentID, @Message)
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@TeacherID", iTeacherID)
                        .Parameters.AddWithValue("@StudentID", iStudentID)
                        .Parameters.AddWithValue("@Message", strMessage)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    '----------------------------------------------------------------------------
    Private Function IsLoggedIn(ByVal strSessionKey As String) As Boolean
        ' Nothing is ruled out first. IsNumeric also accepts numeric text such as "42".
        Dim objID As Object = HttpContext.Current.Session(strSessionKey)
        Return objID IsNot Nothing AndAlso IsNumeric(objID)
    End Function

    ''' <summary>
    ''' Runs a one-value query with the single parameter @ID. Nothing when no row matched, the
    ''' value was NULL or the query failed.
    ''' </summary>
    Private Function GetValue(ByVal strSQL As String, ByVal objID As Object) As Object
        ' ExecuteScalar gives Nothing when no row comes back and DBNull when the first column is
        ' NULL. The DBNull case is folded into Nothing below, so callers test only one value.
        Dim objValue As Object = Nothing
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = strSQL
                        ' A parameter whose Value is Nothing is not sent to the server. A Nothing
                        ' argument is therefore passed as DBNull, and column=@ID then matches no
                        ' row.
                        .Parameters.AddWithValue("@ID", If(objID, DBNull.Value))
                        objValue = .ExecuteScalar()
                    End With
                End Using
            End Using
        Catch ex As Exception
            objValue = Nothing
        End Try
        If IsDBNull(objValue) Then objValue = Nothing
        Return objValue
    End Function

    ''' <summary>
    ''' Takes raw reader values as well as GetValue results. CInt throws on text that is not
    ''' numeric.
    ''' </summary>
    Private Function IDOrZero(ByVal objValue As Object) As Integer
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return 0
        Return CInt(objValue)
    End Function

    ''' <summary>
    ''' GetValue never returns DBNull, so Nothing is the only empty case checked here.
    ''' </summary>
    Private Function TextOrEmpty(ByVal objValue As Object) As String
        If objValue Is Nothing Then Return ""
        Return objValue.ToString()
    End Function
End Module
