Imports System.ComponentModel.DataAnnotations
Imports System.Web.HttpContext
Imports System.Web.Mvc
Imports System.Data.SqlClient
Imports System.Configuration
''' <summary>
''' One subject and the class it belongs to: the model of the admin subject pages and of the
''' teacher's pages for the subjects taught in a class.
''' </summary>
Public Class SubjectsData
    ''' <summary>
    ''' Filled by LoadSubjectInfo and LoadSubjectRows. GetClassIDForSubjectID reads it as the key to
    ''' look up, so set it before calling that method.
    ''' </summary>
    Public Property SubjectID As Integer
    ''' <summary>
    ''' Required drives MVC model validation when the form is bound. AddSubjectToSystem inserts
    ''' Subjectname as it stands and does not check it again.
    ''' </summary>
    <Required>
    Public Property Subjectname As String
    ''' <summary>
    ''' The class of the subject as read from the database. 0 means the row's ClassID is NULL or
    ''' GetClassIDForSubjectID found no subject. The write methods use SelectedClass instead.
    ''' </summary>
    Public Property ClassID As Integer
    Public Property Classname As String
    ''' <summary>
    ''' Holds the grade level's name (GradeLevelname), not an id. It is empty when the subject has
    ''' no matching grade level.
    ''' </summary>
    Public Property GradeLevel As String
    ''' <summary>
    ''' The raw dropdown value posted by the view. Every method turns it into an id through ToID, so
    ''' text that is not numeric counts as no selection (0). SelectedClass works the same way for
    ''' the class dropdown.
    ''' </summary>
    Public Property SelectedSubject As String
    Public Property SelectedClass As String
    ''' <summary>
    ''' Created empty so a view can enumerate it before any Load method runs. Each Load method
    ''' replaces the whole list rather than appending to it, and the same holds for ClassesList.
    ''' </summary>
    Public Property SubjectsList As New List(Of SelectListItem)
    Public Property ClassesList As New List(Of SelectListItem)

    ''' <summary>
    ''' Sets ClassID to the class of the subject SubjectID, 0 when there is none.
    ''' </summary>
    Public Sub GetClassIDForSubjectID()
        Dim str As String
        ' Each method opens its own connection from the myConnectionString entry. The Using blocks
        ' close it on return and on an exception, which this method does not catch.
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            str = <![CDATA[
                                SELECT ClassID FROM Subjects WHERE SubjectID=@SubjectID
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    .Parameters.AddWithValue("@SubjectID", SubjectID)
                    ' ExecuteScalar gives Nothing when no subject matches and DBNull when the
                    ' matching row's ClassID is NULL. Both cases end as 0.
                    Dim result = .ExecuteScalar()
                    If result Is Nothing OrElse IsDBNull(result) Then
                        ClassID = 0
                    Else
                        ClassID = CInt(result)
                    End If
                End With
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Every subject as "Subjectname (Classname)", so that subjects of the same name under
    ''' different classes can be told apart.
    ''' </summary>
    Public Sub LoadSubjectsList()
        ' The INNER JOIN drops subjects without a matching class. For example, a subject "Math"
        ' under classes "1A" and "1B" gives the texts "Math (1A)" and "Math (1B)", each with its
        ' own SubjectID as value.
        SubjectsList = LoadPickList(<![CDATA[
                                SELECT SubjectID AS ItemID, Subjectname + ' (' + Classname + ')' AS ItemText
                                FROM Subjects INNER JOIN Classes ON Subjects.ClassID=Classes.ClassID
                    ]]>.Value)
    End Sub

    ''' <summary>
    ''' Every class.
    ''' </summary>
    Public Sub LoadClassesTobeTaughtInList()
        ' The query has no @ placeholders, so LoadPickList binds no parameters and does not read
        ' the session.
        ClassesList = LoadPickList(<![CDATA[
                                SELECT ClassID AS ItemID, Classname AS ItemText FROM Classes
                    ]]>.Value)
    End Sub

    ''' <summary>
    ''' Creates the subject Subjectname under the class SelectedClass. The caller has already
    ''' checked that the subject is not under that class yet.
    ''' </summary>
    Public Function AddSubjectToSystem(ByRef strError As String) As Boolean
        Dim success As Boolean = False
        Dim str As String
        ' Checked before any connection is opened, so an unselected or non-numeric class returns
        ' at once without touching the database.
        If ToID(SelectedClass) <= 0 Then
            strError = "Please select a class for the subject"
            Return False
        End If
        ' Any database error is caught here and reported only through the generic message set
        ' below, so the caller never sees the exception.
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                INSERT INTO Subjects(Subjectname, ClassID) VALUES(@Subjectname, @ClassID)
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@Subjectname", Subjectname)
                        .Parameters.AddWithValue("@ClassID", ToID(SelectedClass))
                        ' ExecuteNonQuery returns the number of rows inserted, which is 1 for this
                        ' statement, so success means one new Subjects row.
                        success = .ExecuteNonQuery() > 0
                    End With
                End Using
            End Using
        Catch ex As Exception
            success = False
        End Try
        ' strError is written only on failure. On success the caller's value is left as it was.
        If Not success Then
            strError = "Subject could not be added"
        End If
        Return success
    End Function

    ''' <summary>
    ''' Deletes the subject SelectedSubject, and then the entries of the teachers who teach it.
    ''' </summary>
    Public Function RemoveSubjectFromSystem(ByRef strError As String) As Boolean
        Dim success As Boolean = False
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                DELETE FROM Subjects WHERE SubjectID=@SubjectID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        ' The selection is not checked first. A missing selection is sent as
                        ' SubjectID 0, and the row count below decides the outcome.
                        .Parameters.AddWithValue("@SubjectID", ToID(SelectedSubject))
                        ' Teacher entries are deleted only after a Subjects row was actually
                        ' removed, so a subject that was not found leaves TeachersSubjects
                        ' untouched.
                        If .ExecuteNonQuery() > 0 Then
                            ' The command and its @SubjectID parameter are reused, so the second
                            ' statement deletes by the same id. Its row count is ignored, so a
                            ' subject that no teacher taught still counts as removed.
                            .CommandText = <![CDATA[
                                DELETE FROM TeachersSubjects WHERE SubjectID=@SubjectID
                    ]]>.Value
                            .ExecuteNonQuery()
                            success = True
                        Else
                            strError = "The selected subject was not found"
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            ' If the second delete throws, the subject row is already gone but success becomes
            ' False, because the two statements run separately.
            success = False
            strError = "Subject could not be removed"
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Moves the subject SelectedSubject to the class SelectedClass. The teachers' entries keep
    ''' the class they teach the subject in.
    ''' </summary>
    Public Function UpdateSubjectINSystem(ByRef strError As String) As Boolean
        Dim success As Boolean = False
        Dim str As String
        ' Both selections are checked up front. If either one is missing, the method returns False
        ' before the database is contacted.
        If ToID(SelectedSubject) <= 0 OrElse ToID(SelectedClass) <= 0 Then
            strError = "BOTH Subject AND Class MUST be selected"
            Return False
        End If
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                UPDATE Subjects SET ClassID=@ClassID WHERE SubjectID=@SubjectID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        ' Only ClassID is rewritten. The subject's name and GradeLevelID stay as
                        ' they were.
                        .Parameters.AddWithValue("@ClassID", ToID(SelectedClass))
                        .Parameters.AddWithValue("@SubjectID", ToID(SelectedSubject))
                        ' Zero rows affected means no subject has that id. This is reported
                        ' separately from a database error, which goes to the Catch.
                        If .ExecuteNonQuery() > 0 Then
                            success = True
                        Else
                            strError = "The selected subject was not found"
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            success = False
            strError = "Subject could not be updated"
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Every subject with its class and grade level, for the admin grid.
    ''' </summary>
    Public Function GetAllSubjectsInfoList() As List(Of SubjectsData)
        ' The LEFT JOINs keep subjects whose class or grade level is missing, and such rows come
        ' back with ClassID 0 and empty names. The result is a new list, and this instance's own
        ' properties are not changed.
        Return LoadSubjectRows(<![CDATA[
                                SELECT SubjectID, Subjectname, Subjects.ClassID, Classname, GradeLevelname
                                FROM Subjects LEFT JOIN Classes ON Subjects.ClassID=Classes.ClassID
                                LEFT JOIN GradeLevels ON Subjects.GradeLevelID=GradeLevels.GradeLevelID
                    ]]>.Value)
    End Function

    ''' <summary>
    ''' Every subject as "Classname - Subjectname" (subject dropdown of the course form).
    ''' </summary>
    Public Sub LoadClassesSubjectsList()
        ' Returns the same rows as LoadSubjectsList but with the class first, for example "1A -
        ' Math". Both methods fill SubjectsList, so whichever runs last decides its contents.
        SubjectsList = LoadPickList(<![CDATA[
                                SELECT SubjectID AS ItemID, Classname + ' - ' + Subjectname AS ItemText
                                FROM Subjects INNER JOIN Classes ON Subjects.ClassID=Classes.ClassID
                    ]]>.Value)
    End Sub

    ''' <summary>
    ''' The classes the logged-in teacher teaches.
    ''' </summary>
    Public Sub LoadTaughtClassesList()
        ' The @TeacherID placeholder makes LoadPickList read LoggedinTeacherID from the session,
        ' so this method needs a logged-in teacher. Without one, Integer.Parse throws.
        ClassesList = LoadPickList(<![CDATA[
                                SELECT Classes.ClassID AS ItemID, Classname AS ItemText
                                FROM TeachersClasses INNER JOIN Classes ON TeachersClasses.ClassID=Classes.ClassID
                                WHERE TeacherID=@TeacherID
                    ]]>.Value)
    End Sub

    ''' <summary>
    ''' The subjects under the class iClassID.
    ''' </summary>
    Public Sub LoadSubjectsForClass(ByVal iClassID As Integer)
        ' iClassID reaches @ClassID through LoadPickList's optional argument. Passing 0, or a
        ' class with no subjects, yields an empty list.
        SubjectsList = LoadPickList(<![CDATA[
                                SELECT SubjectID AS ItemID, Subjectname AS ItemText FROM Subjects WHERE ClassID=@ClassID
                    ]]>.Value, iClassID)
    End Sub

    ''' <summary>
    ''' Records that the logged-in teacher teaches SelectedSubject in SelectedClass, unless that
    ''' is recorded already.
    ''' </summary>
    Public Function AddSubjecttoClass(ByRef strError As String) As Boolean
        Dim success As Boolean = False
        Dim str As String
        ' Both ids are converted once and reused for the checks, the parameters and the duplicate
        ' message.
        Dim iClassID As Integer = ToID(SelectedClass)
        Dim iSubjectID As Integer = ToID(SelectedSubject)
        If iClassID <= 0 OrElse iSubjectID <= 0 Then
            strError = "BOTH Class AND Subject MUST be selected"
            Return False
        End If
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                SELECT COUNT(EntryID) FROM TeachersSubjects WHERE TeacherID=@TeacherID AND ClassID=@ClassID AND SubjectID=@SubjectID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        ' The teacher comes from the session, not from the model, so an entry is
                        ' always recorded for the logged-in teacher.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@ClassID", iClassID)
                        .Parameters.AddWithValue("@SubjectID", iSubjectID)
                        ' COUNT always returns one row, so CInt never receives Nothing. Any count
                        ' above 0 means this TeacherID, ClassID and SubjectID triple is already
                        ' recorded.
                        If CInt(.ExecuteScalar()) > 0 Then
                            ' A duplicate sets only strError and leaves success False. The caller
                            ' therefore sees it as a failure, with a message built from both ids,
                            ' and nothing is written.
                            strError = String.Format("'{0}' is already taught in '{1}' class by you", GetSubjectName(iSubjectID), GetClassName(iClassID))
                        Else
                            ' The same command runs the insert, so the three parameters already
                            ' bound for the count are used again.
                            .CommandText = <![CDATA[
                                INSERT INTO TeachersSubjects(TeacherID, ClassID, SubjectID) VALUES(@TeacherID, @ClassID, @SubjectID)
                    ]]>.Value
                            success = .ExecuteNonQuery() > 0
                            If Not success Then
                                strError = "Subject could not be added to class"
                            End If
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            success = False
            strError = "Subject could not be added to class"
        End Try
        Return success
    End Function

    ''' <summary>
    ''' The logged-in teacher's classes, and when SelectedClass holds a class, the subjects the
    ''' teacher teaches in it.
    ''' </summary>
    Public Sub LoadClassesSubjectsTaughtList()
        ' Classes are loaded every time. Subjects are loaded only once a class is chosen;
        ' otherwise SubjectsList keeps its current contents, which are empty on a new instance.
        LoadTaughtClassesList()
        If ToID(SelectedClass) > 0 Then
            LoadTaughtSubjectsForClass(ToID(SelectedClass))
        End If
    End Sub

    ''' <summary>
    ''' The logged-in teacher no longer teaches SelectedSubject in SelectedClass.
    ''' </summary>
    Public Function RemoveSubjectFromClass(ByRef strError As String) As Boolean
        Dim success As Boolean = False
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                DELETE FROM TeachersSubjects WHERE TeacherID=@TeacherID AND ClassID=@ClassID AND SubjectID=@SubjectID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        ' There is no up-front selection check. Missing selections become 0, match
                        ' no entry, and produce the "do not teach" message.
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@ClassID", ToID(SelectedClass))
                        .Parameters.AddWithValue("@SubjectID", ToID(SelectedSubject))
                        If .ExecuteNonQuery() > 0 Then
                            success = True
                        Else
                            strError = "You do not teach this subject in this class"
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            success = False
            strError = "Subject could not be removed from class"
        End Try
        Return success
    End Function

    ''' <summary>
    ''' The subjects the logged-in teacher teaches, each with the class it is taught in.
    ''' </summary>
    Public Function GetTaughtSubjectsInfoList() As List(Of SubjectsData)
        ' ClassID and Classname come from TeachersSubjects, not Subjects. A subject moved by
        ' UpdateSubjectINSystem therefore still shows the class the teacher recorded. Entries
        ' whose subject no longer exists drop out through the INNER JOIN.
        Return LoadSubjectRows(<![CDATA[
                                SELECT Subjects.SubjectID, Subjectname, TeachersSubjects.ClassID, Classname, GradeLevelname
                                FROM TeachersSubjects INNER JOIN Subjects ON TeachersSubjects.SubjectID=Subjects.SubjectID
                                LEFT JOIN Classes ON TeachersSubjects.ClassID=Classes.ClassID
                                LEFT JOIN GradeLevels ON Subjects.GradeLevelID=GradeLevels.GradeLevelID
                                WHERE TeacherID=@TeacherID
                    ]]>.Value)
    End Function

    ''' <summary>
    ''' The subjects the logged-in teacher teaches in the class iClassID.
    ''' </summary>
    Public Sub LoadTaughtSubjectsForClass(ByVal iClassID As Integer)
        ' Filters on the class stored in TeachersSubjects, which is how AddSubjecttoClass records
        ' it, not on the subject's own ClassID.
        SubjectsList = LoadPickList(<![CDATA[
                                SELECT Subjects.SubjectID AS ItemID, Subjectname AS ItemText
                                FROM TeachersSubjects INNER JOIN Subjects ON TeachersSubjects.SubjectID=Subjects.SubjectID
                                WHERE TeacherID=@TeacherID AND TeachersSubjects.ClassID=@ClassID
                    ]]>.Value, iClassID)
    End Sub

    ''' <summary>
    ''' Loads the subject iSubjectID with its class and grade level name. Nothing changes when
    ''' there is no such subject.
    ''' </summary>
    Public Sub LoadSubjectInfo(ByVal iSubjectID As Integer)
        ' Runs the same query as GetAllSubjectsInfoList with a @SubjectID filter. A missing class
        ' or grade level therefore shows as ClassID 0 and empty text.
        Dim lst As List(Of SubjectsData) = LoadSubjectRows(<![CDATA[
                                SELECT SubjectID, Subjectname, Subjects.ClassID, Classname, GradeLevelname
                                FROM Subjects LEFT JOIN Classes ON Subjects.ClassID=Classes.ClassID
                                LEFT JOIN GradeLevels ON Subjects.GradeLevelID=GradeLevels.GradeLevelID
                                WHERE SubjectID=@SubjectID
                    ]]>.Value, iSubjectID)
        ' Only the first row is copied. The Selected values and the pick lists are left untouched.
        If lst.Count > 0 Then
            SubjectID = lst(0).SubjectID
            Subjectname = lst(0).Subjectname
            ClassID = lst(0).ClassID
            Classname = lst(0).Classname
            GradeLevel = lst(0).GradeLevel
        End If
    End Sub

    ''' <summary>
    ''' The id held by a dropdown value, 0 when nothing is selected.
    ''' </summary>
    Friend Shared Function ToID(ByVal strID As String) As Integer
        ' IsNumeric is False for Nothing and for non-numeric text such as a placeholder option,
        ' and both give 0. CInt rounds decimals, so "3.6" becomes 4. A numeric string beyond
        ' Integer range passes IsNumeric and then makes CInt throw OverflowException.
        If IsNumeric(strID) Then
            Return CInt(strID)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Runs a query returning ItemID and ItemText and makes a pick list of its rows. The query
    ''' may name @TeacherID (the logged-in teacher) and @ClassID (iClassID).
    ''' </summary>
    Private Shared Function LoadPickList(ByVal str As String, Optional ByVal iClassID As Integer = 0) As List(Of SelectListItem)
        Dim lst As New List(Of SelectListItem)
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    ' A parameter is bound only when its placeholder appears in the query text, so
                    ' one helper serves both session-bound and plain queries. The session lookup
                    ' throws if no integer teacher id is stored.
                    If str.Contains("@TeacherID") Then
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(Current.Session("LoggedinTeacherID")))
                    End If
                    If str.Contains("@ClassID") Then
                        .Parameters.AddWithValue("@ClassID", iClassID)
                    End If
                End With
                ' Columns are read by name, so every query passed in must alias its columns ItemID
                ' and ItemText. Rows keep the order SQL Server returns them in, since none of the
                ' queries sorts.
                Using reader As SqlDataReader = comm.ExecuteReader()
                    While reader.Read()
                        lst.Add(New SelectListItem With {
                        .Text = reader("ItemText").ToString,
                        .Value = reader("ItemID").ToString
                    })
                    End While
                End Using
            End Using
        End Using
        ' Errors are not caught here. They propagate to the Load method and on to its caller.
        Return lst
    End Function

    ''' <summary>
    ''' Runs a query returning SubjectID, Subjectname, ClassID, Classname and GradeLevelname and
    ''' makes a SubjectsData of each row (NULL ids as 0, NULL names as ""). The query may name
    ''' @TeacherID (the logged-in teacher) and @SubjectID (iSubjectID).
    ''' </summary>
    Private Shared Function LoadSubjectRows(ByVal str As String, Optional ByVal iSubjectID As Integer = 0) As List(Of SubjectsData)
        Dim lst As New List(Of SubjectsData)
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    ' Uses the same placeholder test as LoadPickList. A query naming @SubjectID
                    ' receives iSubjectID, which is 0 when the caller passes none.
                    If str.Contains("@TeacherID") Then
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(Current.Session("LoggedinTeacherID")))
                    End If
                    If str.Contains("@SubjectID") Then
                        .Parameters.AddWithValue("@SubjectID", iSubjectID)
                    End If
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    While reader.Read()
                        ' SubjectID is converted without a NULL check, so every query passed in
                        ' must return a non-NULL SubjectID. ClassID is the only id that falls back
                        ' to 0.
                        lst.Add(New SubjectsData With {
                        .SubjectID = CInt(reader("SubjectID")),
                        .Subjectname = reader("Subjectname").ToString,
                        .ClassID = If(IsDBNull(reader("ClassID")), 0, CInt(reader("ClassID"))),
                        .Classname = reader("Classname").ToString,
                        .GradeLevel = reader("GradeLevelname").ToString
                    })
                    End While
                End Using
            End Using
        End Using
        Return lst
    End Function
End Class
