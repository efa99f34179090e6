' Holds a state and loads the cities stored under its ID from the database into CitiesList, each
' with its ID and name. The caller must set StateID before loading. Failures are swallowed, so the
' list keeps whatever was read before the failure.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class StateData
    Private _StateID As Integer
    Private _Statename As String
    ''' <summary>
    ''' StatesList is only created empty by the constructor, and no method in this class fills it.
    ''' </summary>
    Private _StatesList As List(Of StateData)
    Private _CitiesList As List(Of CityData)


    '============================================================================
    Public Sub New()
        Me.StatesList = New List(Of StateData)
        Me.CitiesList = New List(Of CityData)
    End Sub

    Public Property StateID() As Integer
        Get
            Return _StateID
        End Get
        Set(ByVal value As Integer)
            _StateID = value
        End Set
    End Property

    Public Property Statename() As String
        Get
            Return _Statename
        End Get
        Set(ByVal value As String)
            _Statename = value
        End Set
    End Property

    Public Property StatesList() As List(Of StateData)
        Get
            Return _StatesList
        End Get
        Set(ByVal value As List(Of StateData))
            _StatesList = value
        End Set
    End Property
    Public Property CitiesList() As List(Of CityData)
        Get
            Return _CitiesList
        End Get
        Set(ByVal value As List(Of CityData))
            _CitiesList = value
        End Set
    End Property
    '============================================================================

    Public Sub LoadCitiesForState()
        ' An exception ends the load without reporting anything. Cities read before it stay in
        ' CitiesList.
        Try
            Dim connString As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connString)
                Dim strDataSQL As String = <![CDATA[
                    SELECT CityID, Cityname FROM Cities  WHERE StateID=@StateID
                    ]]>.Value

                Using cmd = New SqlCommand()
                    cmd.Connection = conn
                    With cmd
                        .Connection.Open()
                        .CommandText = strDataSQL
                        .Parameters.AddWithValue("@StateID", Me.StateID)
                        Using dr As SqlDataReader = cmd.ExecuteReader()
                            While (dr.Read())
                                Dim city = New CityData() With {
                                    .CityID = Integer.Parse(dr("CityID")),
                                    .Cityname = dr("Cityname").ToString()
                                    }
                                ' The list is not cleared first, so loading for a second state
                                ' mixes both states' cities unless the caller empties CitiesList
                                ' beforehand.
                                Me.CitiesList.Add(city)
                            End While
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception

        End Try
    End Sub
End Class
