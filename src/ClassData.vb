Imports System.Web.HttpContext
Imports System.Web.Mvc
Imports System.Data.SqlClient
Imports System.Configuration
''' <summary>
''' One class a teacher teaches, with its credit hours and schedule: the model of the teacher's
''' class pages.
''' </summary>
Public Class ClassData
    ''' <summary>
    ''' Filled by ReadClassRow from the query's ClassID column; CreateClass and RemoveClass do not
    ''' read it and work from SelectedClass instead.
    ''' </summary>
    Public Property ClassID As Integer
    Public Property Classname As String
    ''' <summary>
    ''' Credit hours and the schedule fields below are held as text in both directions: ReadClassRow
    ''' fills them from a row ("" for NULL), and CreateClass converts them back into a number, dates
    ''' or DBNull when it inserts.
    ''' </summary>
    Public Property NumCreditHrs As String
    Public Property ClassDuration As String
    Public Property StartDate As String
    Public Property EndDate As String
    Public Property Starttime As String
    Public Property Endtime As String
    ''' <summary>
    ''' The value chosen in the class pick list; CreateClass and RemoveClass turn it into a class id
    ''' with SubjectsData.ToID before using it.
    ''' </summary>
    Public Property SelectedClass As String
    ''' <summary>
    ''' Each Load method assigns the list built by SubjectsData rather than adding to this one, so
    ''' items from an earlier load are gone afterwards.
    ''' </summary>
    Public Property ClassesList As New List(Of SelectListItem)

    ''' <summary>
    ''' Every class.
    ''' </summary>
    Public Sub LoadClassesList()
        Dim objSubjectsData As New SubjectsData
        ' The SubjectsData object runs the query and builds its own ClassesList; only that list is
        ' kept after this call.
        objSubjectsData.LoadClassesTobeTaughtInList()
        ClassesList = objSubjectsData.ClassesList
    End Sub

    ''' <summary>
    ''' Adds the class SelectedClass, with the credit hours and schedule entered, to the
    ''' logged-in teacher's classes. Refused when the teacher has that class already. Empty
    ''' entries are stored as NULL.
    ''' </summary>
    Public Function CreateClass(ByRef strMessage As String) As Boolean
        Dim success As Boolean = False
        Dim str As String
        ' The id is checked before any database work, so a missing selection never opens a
        ' connection.
        Dim iClassID As Integer = SubjectsData.ToID(SelectedClass)
        ' Zero or below counts as no class chosen and ends the call with False.
        If iClassID <= 0 Then
            strMessage = "Please select a class"
            Return False
        End If
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                SELECT COUNT(EntryID) FROM TeachersClasses WHERE TeacherID=@TeacherID AND ClassID=@ClassID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        ' The teacher comes from the session; when no teacher id is stored there
                        ' the parse throws, and the Catch below turns that into "Class could not
                        ' be added".
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@ClassID", iClassID)
                        ' The duplicate check runs first on the same command; when it finds a row
                        ' nothing is inserted and success stays False, so the caller gets False
                        ' with the message naming the class.
                        If CInt(.ExecuteScalar()) > 0 Then
                            strMessage = String.Format("'{0}' is already in your list of CLASSES", GetClassName(iClassID))
                        Else
                            ' The INSERT reuses this command, so @TeacherID and @ClassID, added
                            ' for the count, stay bound and only the six schedule parameters are
                            ' added below.
                            .CommandText = <![CDATA[
                                INSERT INTO TeachersClasses(TeacherID, ClassID, NumCreditHrs, ClassDuration, StartDate, EndDate, Starttime, Endtime)
                                VALUES(@TeacherID, @ClassID, @NumCreditHrs, @ClassDuration, @StartDate, @EndDate, @Starttime, @Endtime)
                    ]]>.Value
                            ' CDbl needs a number: "3" gives 3.0, while an empty or non-numeric
                            ' entry throws and ends in the Catch. The other fields become NULL
                            ' when empty instead.
                            .Parameters.AddWithValue("@NumCreditHrs", CDbl(NumCreditHrs))
                            .Parameters.AddWithValue("@ClassDuration", ToDbValue(ClassDuration))
                            ' Start and end dates are passed as Date values parsed with the
                            ' current culture; text that is not a date throws into the Catch.
                            .Parameters.AddWithValue("@StartDate", ToDbValue(StartDate, True))
                            .Parameters.AddWithValue("@EndDate", ToDbValue(EndDate, True))
                            .Parameters.AddWithValue("@Starttime", ToDbValue(Starttime))
                            .Parameters.AddWithValue("@Endtime", ToDbValue(Endtime))
                            ' ExecuteNonQuery returns the number of rows inserted, 1 for a new
                            ' entry.
                            success = .ExecuteNonQuery() > 0
                            If Not success Then
                                strMessage = "Class could not be added"
                            End If
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, from the session parse to the INSERT, ends here; the Using blocks still
            ' close the connection.
            success = False
            strMessage = "Class could not be added"
        End Try
        Return success
    End Function

    ''' <summary>
    ''' The classes the logged-in teacher teaches.
    ''' </summary>
    Public Sub LoadTaughtClassesList()
        Dim objSubjectsData As New SubjectsData
        ' Same delegation as LoadClassesList, with the list SubjectsData builds for the logged-in
        ' teacher.
        objSubjectsData.LoadTaughtClassesList()
        ClassesList = objSubjectsData.ClassesList
    End Sub

    ''' <summary>
    ''' Removes the class SelectedClass from the logged-in teacher's classes.
    ''' </summary>
    Public Function RemoveClass(ByRef strMessage As String) As Boolean
        ' The selection is not checked first; whatever ToID returns is bound, and an id that
        ' matches no row for this teacher gives the "not in your list" message rather than an
        ' error.
        Dim success As Boolean = False
        Dim str As String
        Try
            Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connecstr)
                str = <![CDATA[
                                DELETE FROM TeachersClasses WHERE TeacherID=@TeacherID AND ClassID=@ClassID
                    ]]>.Value
                Using comm As New SqlCommand()
                    With comm
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = str
                        .Parameters.AddWithValue("@TeacherID", Integer.Parse(Current.Session("LoggedinTeacherID")))
                        .Parameters.AddWithValue("@ClassID", SubjectsData.ToID(SelectedClass))
                        ' The DELETE matches teacher and class together, so only this teacher's
                        ' entry is removed and other teachers keep the same class.
                        If .ExecuteNonQuery() > 0 Then
                            success = True
                        Else
                            strMessage = "This class is not in your list of CLASSES"
                        End If
                    End With
                End Using
            End Using
        Catch ex As Exception
            ' Session, conversion and database failures all end here with False.
            success = False
            strMessage = "Class could not be removed"
        End Try
        Return success
    End Function

    ''' <summary>
    ''' The logged-in teacher's classes with their credit hours and schedule.
    ''' </summary>
    Public Function GetTaughtClassesInfoList() As List(Of ClassData)
        ' There is no Try in this method: a missing teacher id in the session or a failed query
        ' throws to the caller instead of returning an empty list.
        Dim lst As New List(Of ClassData)
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            ' The INNER JOIN returns only classes the teacher has entries for; Classes.ClassID is
            ' qualified because both tables have that column.
            str = <![CDATA[
                                SELECT Classes.ClassID, Classname, NumCreditHrs, ClassDuration, StartDate, EndDate, Starttime, Endtime
                                FROM TeachersClasses INNER JOIN Classes ON TeachersClasses.ClassID=Classes.ClassID
                                WHERE TeacherID=@TeacherID
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    .Parameters.AddWithValue("@TeacherID", Integer.Parse(Current.Session("LoggedinTeacherID")))
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    While reader.Read()
                        ' A new ClassData is made per row, because ReadClassRow writes into the
                        ' object it is called on.
                        Dim objClassData As New ClassData
                        objClassData.ReadClassRow(reader)
                        lst.Add(objClassData)
                    End While
                End Using
            End Using
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Loads the class iClassID with the schedule the logged-in teacher entered for it. When
    ''' the teacher does not have the class, the schedule fields are "".
    ''' </summary>
    Public Sub LoadClassInfo(ByVal iClassID As Integer)
        Dim str As String
        Dim connecstr = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
        Using conn As New SqlConnection(connecstr)
            ' The teacher condition sits in the LEFT JOIN's ON clause rather than the WHERE, so
            ' the Classes row comes back even when this teacher has no entry for it; the schedule
            ' columns are then NULL and ReadClassRow turns them into "".
            str = <![CDATA[
                                SELECT Classes.ClassID, Classname, NumCreditHrs, ClassDuration, StartDate, EndDate, Starttime, Endtime
                                FROM Classes LEFT JOIN TeachersClasses ON TeachersClasses.ClassID=Classes.ClassID AND TeacherID=@TeacherID
                                WHERE Classes.ClassID=@ClassID
                    ]]>.Value
            Using comm As New SqlCommand()
                With comm
                    .Connection = conn
                    .Connection.Open()
                    .CommandText = str
                    .Parameters.AddWithValue("@TeacherID", Integer.Parse(Current.Session("LoggedinTeacherID")))
                    .Parameters.AddWithValue("@ClassID", iClassID)
                End With
                Using reader As SqlDataReader = comm.ExecuteReader()
                    ' When no class has this id nothing is read and every field keeps its earlier
                    ' value.
                    If reader.Read() Then
                        ReadClassRow(reader)
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Copies a row of ClassID, Classname and the schedule columns into this object: NULL as
    ''' "", dates as short dates.
    ''' </summary>
    Private Sub ReadClassRow(ByVal reader As SqlDataReader)
        ClassID = CInt(reader("ClassID"))
        Classname = reader("Classname").ToString
        ' ToString on a DBNull gives "", which is how NULL columns become empty text here.
        NumCreditHrs = reader("NumCreditHrs").ToString
        ClassDuration = reader("ClassDuration").ToString
        If IsDBNull(reader("StartDate")) Then
            StartDate = ""
        Else
            ' DateTime.Parse takes the column value as text, and ToShortDateString writes it in
            ' the current culture's short date format without the time part.
            StartDate = DateTime.Parse(reader("StartDate")).ToShortDateString
        End If
        If IsDBNull(reader("EndDate")) Then
            EndDate = ""
        Else
            EndDate = DateTime.Parse(reader("EndDate")).ToShortDateString
        End If
        Starttime = reader("Starttime").ToString
        Endtime = reader("Endtime").ToString
    End Sub

    ''' <summary>
    ''' DBNull for an empty entry, else the text (or the date it names, when asDate).
    ''' </summary>
    Private Shared Function ToDbValue(ByVal strValue As String, Optional ByVal asDate As Boolean = False) As Object
        ' Whitespace counts as empty, so both "" and "  " are stored as NULL.
        If String.IsNullOrWhiteSpace(strValue) Then
            Return DBNull.Value
        End If
        If asDate Then
            ' Date.Parse uses the current culture and throws for text that is not a date;
            ' CreateClass catches that.
            Return Date.Parse(strValue)
        End If
        Return strValue
    End Function
End Class
