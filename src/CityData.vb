' Loads the school districts for one city and state into CityData's list. The caller sets StateID
' and CityID, then calls LoadSchoolDistrictsForCityState, which appends one SchoolDistrictData per
' matching row.
Imports Microsoft.VisualBasic
Imports System.Configuration
Imports StudentsAssessment.general

Public Class CityData
#Region "Properties"

    Public Property CityID As Integer

    Public Property StateID As Integer
    Public Property Cityname As String

    Public Property SchoolDistrictsList As List(Of SchoolDistrictData)

#End Region
#Region "Methods"
    ''' <summary>
    ''' The list is created up front so it is empty, not Nothing, when no district matches.
    ''' </summary>
    Sub New()
        SchoolDistrictsList = New List(Of SchoolDistrictData)
    End Sub
    ''' <summary>
    ''' Rows are appended without clearing the list, so a second call adds the same districts again.
    ''' Any error, such as a DistrictID that does not parse, stops the loop and keeps the districts
    ''' already added.
    ''' </summary>
    Sub LoadSchoolDistrictsForCityState()
        Try
            Dim connString = ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlClient.SqlConnection(connString)
                Dim cquery = <![CDATA[
                    SELECT DistrictID, Districtname FROM SchoolDistricts  WHERE StateID=@StateID AND CityID=@CityID
                    ]]>.Value
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = conn
                    With cmd
                        .Connection.Open()
                        .CommandText = cquery
                        .Parameters.AddWithValue("@StateID", StateID)
                        .Parameters.AddWithValue("@CityID", CityID)
                        Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                            While dr.Read

                                SchoolDistrictsList.Add(New SchoolDistrictData With {.SchoolDistrictID = Int32.Parse(dr("DistrictID")), .SchoolDistrictname = dr("Districtname").ToString()})

                            End While

                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class
