' Builds the option lists for a question-filter page: one fixed list of six filter kinds, and six
' lists read from the database holding the classes, subjects, grade levels, question types,
' question IDs and standards that occur in the current teacher's questions. Each list is a List(Of
' SelectListItem) paired with an Integer property that holds the chosen value. TeacherID must be
' set before any database Load method runs, because every query filters on it; if it is left
' unset, the queries run with 0. The Load methods are independent and can run in any order. Each
' one opens its own connection from the myConnectionString setting and appends rows to its own
' list.
Imports System.Web.Mvc
Imports System.Data.SqlClient
Imports System.Configuration

Public Class FilterData

    ''' <summary>
    ''' Each list starts empty and the Load methods only append to it, so calling a Load method
    ''' twice on one instance lists every entry twice.
    ''' </summary>
    Public Property FilterTypesList As List(Of SelectListItem) = New List(Of SelectListItem)
    ''' <summary>
    ''' Holds the chosen filter kind, one of the Values 1 to 6 set in LoadFilterTypes; each other
    ''' Selected property pairs the same way with the list just above it.
    ''' </summary>
    Public Property SelectedFilter As Integer
    Public Property ClassesList As List(Of SelectListItem) = New List(Of SelectListItem)
    Public Property SelectedClass As Integer
    Public Property SubjectsList As List(Of SelectListItem) = New List(Of SelectListItem)
    Public Property SelectedSubject As Integer
    Public Property GradeLevelsList As List(Of SelectListItem) = New List(Of SelectListItem)
    Public Property SelectedGradelevel As Integer

    Public Property QuestionTypesList As List(Of SelectListItem) = New List(Of SelectListItem)
    Public Property SelectedQType As Integer
    Public Property QuestionIDsList As List(Of SelectListItem) = New List(Of SelectListItem)
    Public Property SelectedQID As Integer
    Public Property StandardsList As List(Of SelectListItem) = New List(Of SelectListItem)
    Public Property SelectedStandard As Integer
    Public Property TeacherID As Integer

    ''' <summary>
    ''' Fills the fixed menu without touching the database; each label names one of the six
    ''' database-backed lists, numbered in the order their Load methods appear below.
    ''' </summary>
    Sub LoadFilterTypes()
        ' The Integer Value is converted implicitly to the String that SelectListItem.Value holds,
        ' so the stored value is "1".
        FilterTypesList.Add(New SelectListItem() With {.Text = "Class", .Value = 1})
        FilterTypesList.Add(New SelectListItem() With {.Text = "Subject", .Value = 2})
        FilterTypesList.Add(New SelectListItem() With {.Text = "Grade Level", .Value = 3})
        FilterTypesList.Add(New SelectListItem() With {.Text = "Question Type", .Value = 4})
        FilterTypesList.Add(New SelectListItem() With {.Text = "Question ID", .Value = 5})
        FilterTypesList.Add(New SelectListItem() With {.Text = "Standard", .Value = 6})
    End Sub

    ''' <summary>
    ''' Lists each class that has at least one question by this teacher, and DISTINCT keeps a class
    ''' with many questions to a single entry. Any exception is caught and dropped, leaving the list
    ''' with whatever rows were added before the failure.
    ''' </summary>
    Sub LoadClasses()
        Try

            ' Looked up on each call; if the setting is missing, reading ConnectionString throws,
            ' the catch swallows it and the list stays empty.
            Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using conn As New SqlConnection(ConnectionString)
                Dim sql As String = <![CDATA[
                                SELECT DISTINCT Classes.ClassID,Classname FROM Classes INNER JOIN Questions ON Classes.ClassID=Questions.ClassID
                                WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using cmd As New SqlCommand()
                    With cmd
                        .Connection = conn
                        ' The connection must be open before ExecuteReader runs; the enclosing
                        ' Using closes it even when the catch block swallows an error.
                        .Connection.Open()
                        .CommandText = sql
                        ' Passing TeacherID as a parameter keeps its value out of the SQL text.
                        .Parameters.AddWithValue("@TeacherID", TeacherID)

                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                ' Text is the shown name and Value is the ID as a string, the same
                                ' shape LoadFilterTypes uses.
                                ClassesList.Add(New SelectListItem With {.Text = reader("Classname").ToString(), .Value = reader("ClassID").ToString()})

                            End While
                        End Using

                    End With
                End Using

            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadClasses, joined on SubjectID: one entry per subject used in this
    ''' teacher's questions, with errors swallowed and partial results kept.
    ''' </summary>
    Sub LoadSubjects()
        Try

            Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using conn As New SqlConnection(ConnectionString)
                Dim sql As String = <![CDATA[
                                SELECT DISTINCT Subjects.SubjectID,Subjectname FROM Subjects INNER JOIN Questions ON Subjects.SubjectID=Questions.SubjectID
                                WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using cmd As New SqlCommand()
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sql
                        .Parameters.AddWithValue("@TeacherID", TeacherID)

                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                SubjectsList.Add(New SelectListItem With {.Text = reader("Subjectname").ToString(), .Value = reader("SubjectID").ToString()})

                            End While
                        End Using

                    End With
                End Using

            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadClasses, joined on GradeLevelID: one entry per grade level found in this
    ''' teacher's questions.
    ''' </summary>
    Sub LoadGradeLevels()
        Try

            Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using conn As New SqlConnection(ConnectionString)
                Dim sql As String = <![CDATA[
                                SELECT DISTINCT GradeLevels.GradeLevelID,GradeLevelname FROM GradeLevels INNER JOIN Questions ON GradeLevels.GradeLevelID=Questions.GradeLevelID
                                WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using cmd As New SqlCommand()
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sql
                        .Parameters.AddWithValue("@TeacherID", TeacherID)

                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                GradeLevelsList.Add(New SelectListItem With {.Text = reader("GradeLevelname").ToString(), .Value = reader("GradeLevelID").ToString()})

                            End While
                        End Using

                    End With
                End Using

            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadClasses, joined on QuestionTypeID; the display text comes from the
    ''' QuestionType column.
    ''' </summary>
    Sub LoadQuestionTypes()
        Try

            Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using conn As New SqlConnection(ConnectionString)
                Dim sql As String = <![CDATA[
                                SELECT DISTINCT QuestionTypes.QuestionTypeID,QuestionType FROM QuestionTypes INNER JOIN Questions ON QuestionTypes.QuestionTypeID=Questions.QuestionTypeID
                                WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using cmd As New SqlCommand()
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sql
                        .Parameters.AddWithValue("@TeacherID", TeacherID)

                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                QuestionTypesList.Add(New SelectListItem With {.Text = reader("QuestionType").ToString(), .Value = reader("QuestionTypeID").ToString()})

                            End While
                        End Using

                    End With
                End Using

            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lists every question of this teacher by its ID alone, with no lookup table joined.
    ''' </summary>
    Sub LoadQuestionIDs()
        Try

            Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using conn As New SqlConnection(ConnectionString)
                ' GROUP BY QuestionID yields one row per ID, doing the work DISTINCT does in the
                ' other queries.
                Dim sql As String = <![CDATA[
                                SELECT QuestionID FROM Questions WHERE TeacherID=@TeacherID GROUP BY QuestionID 
                    ]]>.Value
                Using cmd As New SqlCommand()
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sql
                        .Parameters.AddWithValue("@TeacherID", TeacherID)
                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                ' With one String operand, + adds numerically here. ID 42 gives
                                ' 1000042, Right keeps "000042", and Text becomes "QUES000042". ID
                                ' 1234567 gives 2234567 and keeps only "234567". Value stays the
                                ' raw ID either way.
                                QuestionIDsList.Add(New SelectListItem With {.Text = "QUES" & Right(1000000 + reader("QuestionID").ToString(), 6), .Value = reader("QuestionID").ToString()})

                            End While
                        End Using

                    End With
                End Using

            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lists each standard that this teacher's questions reference, with errors swallowed like the
    ''' other Load methods.
    ''' </summary>
    Sub LoadStandards()
        Try

            Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString

            Using conn As New SqlConnection(ConnectionString)
                ' StandardID is taken from Questions, which the join makes equal to
                ' Standards.StandardID; the result column is still named StandardID, which the
                ' reader relies on.
                Dim sql As String = <![CDATA[
                                SELECT DISTINCT Questions.StandardID, Standardname FROM Standards INNER JOIN Questions ON
                                Standards.StandardID=Questions.StandardID 
                                WHERE TeacherID=@TeacherID
                    ]]>.Value
                Using cmd As New SqlCommand()
                    With cmd
                        .Connection = conn
                        .Connection.Open()
                        .CommandText = sql
                        .Parameters.AddWithValue("@TeacherID", TeacherID)

                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                ' Text comes from Standardname and Value from the ID string,
                                ' matching the other database-backed lists.
                                StandardsList.Add(New SelectListItem With {.Text = reader("Standardname").ToString(), .Value = reader("StandardID").ToString()})

                            End While
                        End Using

                    End With
                End Using

            End Using
        Catch ex As Exception
        End Try
    End Sub
End Class
