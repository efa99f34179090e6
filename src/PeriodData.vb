' Holds a period's ID and name, a selected period number, and a list of dropdown items filled from
' the Periods table. LoadPeriodsList reads every row and appends one SelectListItem per row to
' PeriodsList. Each call appends, so calling it twice gives duplicate items.
Imports System.Web.Mvc
Imports System.Data.SqlClient
Imports System.Configuration

Public Class PeriodData
    Private _PeriodID As Integer
    Public Property PeriodID() As Integer
        Get
            Return _PeriodID
        End Get
        Set(ByVal value As Integer)
            _PeriodID = value
        End Set
    End Property

    Private _Periodname As String
    Public Property Periodname() As String
        Get
            Return _Periodname
        End Get
        Set(ByVal value As String)
            _Periodname = value
        End Set
    End Property


    ''' <summary>
    ''' Starts as an empty list so LoadPeriodsList can append without creating it first.
    ''' </summary>
    Private _PeriodsList As New List(Of SelectListItem)
    Public Property PeriodsList() As List(Of SelectListItem)
        Get
            Return _PeriodsList
        End Get
        Set(ByVal value As List(Of SelectListItem))
            _PeriodsList = value
        End Set
    End Property

    Private _SelectedPeriod As Integer
    Public Property SelectedPeriod() As Integer
        Get
            Return _SelectedPeriod
        End Get
        Set(ByVal value As Integer)
            _SelectedPeriod = value
        End Set
    End Property

    Public Sub LoadPeriodsList()
        Try
            ' If no entry has this name, the lookup returns Nothing and reading ConnectionString
            ' throws, which the Catch below absorbs, leaving the list empty.
            Dim tmpConStr As String = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using con As New SqlConnection(tmpConStr)
                Dim sqlQuery As String = <![CDATA[
                                SELECT PeriodID,Periodname FROM Periods
                    ]]>.Value
                Using cmd As New SqlCommand()
                    With cmd
                        .Connection = con

                        .Connection.Open()
                        .CommandText = sqlQuery
                        Using dr As SqlDataReader = cmd.ExecuteReader
                            ' Without ORDER BY, items come in whatever order SQL Server returns.
                            ' PeriodID becomes a string, so ID 3 gives Value "3".
                            While dr.Read
                                PeriodsList.Add(New SelectListItem With {
                                    .Text = dr("Periodname").ToString(),
                                    .Value = dr("PeriodID").ToString()
                                })
                            End While
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception

        End Try
    End Sub
End Class
