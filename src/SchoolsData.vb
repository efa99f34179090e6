' Holds a school with its state, city and district as nested objects, and moves schools between a
' spreadsheet, the SQL Server database and in-memory lists. A spreadsheet import fills SchoolsList
' with new SchoolData items that carry names only. SaveSchoolInfo on each item then turns those
' names into IDs and inserts a row. SchoolDistrictData works the other way and reads back the
' schools stored under one state, city and district. Results are reported through Errormessage and
' Successmessage or left in the lists, and no exception is raised to the caller.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web

Public Class SchoolData
    Private _SchoolID As Integer
    Private _Schoolname As String
    Private _SchoolState As StateData
    Private _SchoolCity As CityData
    Private _SchoolDistrict As SchoolDistrictData
    ''' <summary>
    ''' Collects the schools read by LoadSchoolsFromXLSandXLSX. The constructor creates it empty,
    ''' and this class only appends to it and never clears it.
    ''' </summary>
    Private _SchoolsList As List(Of SchoolData)
    '============================================================================
    Private _Errormessage As String
    ''' <summary>
    ''' The load and save methods set these messages but never reset them. A message from an earlier
    ''' call stays until the caller clears it.
    ''' </summary>
    Private _Successmessage As String

    '============================================================================
    Public Property Errormessage As String
        Get
            Return _Errormessage
        End Get
        Set(ByVal value As String)
            _Errormessage = value
        End Set
    End Property

    Public Property Successmessage As String
        Get
            Return _Successmessage
        End Get
        Set(ByVal value As String)
            _Successmessage = value
        End Set
    End Property

    '============================================================================
    Public Sub New()
        ' Creating the nested state, city and district objects here lets the loader and
        ' SaveSchoolInfo set and read their names without null checks.
        Me.SchoolsList = New List(Of SchoolData)
        Me.SchoolState = New StateData()
        Me.SchoolCity = New CityData()
        Me.SchoolDistrict = New SchoolDistrictData()
    End Sub
    Public Property SchoolID() As Integer
        Get
            Return _SchoolID
        End Get
        Set(ByVal value As Integer)
            _SchoolID = value
        End Set
    End Property

    Public Property Schoolname() As String
        Get
            Return _Schoolname
        End Get
        Set(ByVal value As String)
            _Schoolname = value
        End Set
    End Property


    Public Property SchoolState() As StateData
        Get
            Return _SchoolState
        End Get
        Set(ByVal value As StateData)
            _SchoolState = value
        End Set
    End Property

    Public Property SchoolCity() As CityData
        Get
            Return _SchoolCity
        End Get
        Set(ByVal value As CityData)
            _SchoolCity = value
        End Set
    End Property

    Public Property SchoolDistrict() As SchoolDistrictData
        Get
            Return _SchoolDistrict
        End Get
        Set(ByVal value As SchoolDistrictData)
            _SchoolDistrict = value
        End Set
    End Property

    Public Property SchoolsList() As List(Of SchoolData)
        Get
            Return _SchoolsList
        End Get
        Set(ByVal value As List(Of SchoolData))
            _SchoolsList = value
        End Set
    End Property
    '----------------------------------------------------------------------------
    Public Sub LoadSchoolsFromXLSandXLSX(ByVal strFilePath As String, ByVal connString As String)
        Dim oledbConn As OleDbConnection = New OleDbConnection(connString)
        Try

            ' Opens a separate connection built from connString, which must give an OLE DB
            ' provider access to the workbook. If building or opening it fails, the outer Catch
            ' handles it.
            Using connA As OleDbConnection = New OleDbConnection(connString)
                ' Reads every row of the worksheet named Sheet1. Columns are then fetched by the
                ' header names School name, School district, State and City, so the sheet must be
                ' read with a header row.
                Dim strXLSsql As String = <![CDATA[
                                SELECT * FROM [Sheet1$]
                    ]]>.Value
                Using cmdA As OleDbCommand = New OleDbCommand()
                    cmdA.Connection = connA
                    With cmdA
                        .Connection.Open()
                        .CommandText = strXLSsql
                        Try
                            Using drA As OleDbDataReader = cmdA.ExecuteReader()
                                While drA.Read()
                                    ' Each row becomes a new SchoolData whose SchoolID stays 0. It
                                    ' has no database IDs until SaveSchoolInfo resolves its names.
                                    Dim schoolData = New SchoolData() With {
                                        .Schoolname = drA("School name").ToString()
                                    }
                                    With schoolData
                                        ' Depends on the nested objects made by the constructor.
                                        ' Only names are set here, and their IDs stay 0.
                                        .SchoolDistrict.SchoolDistrictname = drA("School district").ToString()
                                        .SchoolState.Statename = drA("State").ToString()
                                        .SchoolCity.Cityname = drA("City").ToString()
                                    End With
                                    ' Adds to this instance's list, so a second call keeps the
                                    ' first batch and adds the new rows after it.
                                    Me.SchoolsList.Add(schoolData)
                                End While
                            End Using

                        Catch ex As Exception
                            ' An error while reading rows, such as a missing header, stops the
                            ' import. Rows added before the error stay in SchoolsList.
                            Me.Errormessage = "The data in SchoolInfo.xls looks like it is not correct.  Please revise and retry."
                        End Try


                    End With
                End Using

            End Using
        Catch ex As Exception
            ' Reached when the connection or command cannot be opened or prepared. SchoolsList is
            ' unchanged in that case.
            Me.Errormessage = "Problem reading data from SchoolInfo.xls"
        End Try
    End Sub

    '----------------------------------------------------------------------------
    ''' <summary>
    ''' Saves this school under the state, city and district its names give; the city and the
    ''' district are looked for within that state. Successmessage or Errormessage says how it went.
    ''' </summary>
    Public Sub SaveSchoolInfo()
        Try
            ' Reads the connection string from the configuration entry myConnectionString, the
            ' same entry the other loaders use.
            Dim connString As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connString)
                ' Each scalar subquery returns a single value, so this query always returns
                ' exactly one row, with NULL in any column whose name was not found. MIN takes the
                ' lowest ID when a name repeats, and the city and district are matched only under
                ' that lowest state ID. For example, if two states share a name with IDs 4 and 9,
                ' a city that exists only under 9 comes back NULL.
                Dim strFindSQL As String = <![CDATA[
                    SELECT (SELECT MIN(StateID) FROM States WHERE Statename=@Statename) AS StateID,
                    (SELECT MIN(CityID) FROM Cities WHERE Cityname=@Cityname AND StateID=(SELECT MIN(StateID) FROM States WHERE Statename=@Statename)) AS CityID,
                    (SELECT MIN(DistrictID) FROM SchoolDistricts WHERE Districtname=@Districtname AND StateID=(SELECT MIN(StateID) FROM States WHERE Statename=@Statename)) AS DistrictID
                    ]]>.Value
                Dim strSaveSQL As String = <![CDATA[
                    INSERT INTO Schools(Schoolname, StateID, CityID, SchoolDistrictID) VALUES(@Schoolname, @StateID, @CityID, @SchoolDistrictID)
                    ]]>.Value
                ' Collects one phrase, each starting with a space, for every name that was not
                ' found. This lets the error message list all of them at once.
                Dim strMissing As String = ""
                Using cmd = New SqlCommand()
                    cmd.Connection = conn
                    With cmd
                        .Connection.Open()
                        .CommandText = strFindSQL
                        ' A name that is Nothing is sent as an empty string, which matches only
                        ' rows whose stored name is empty.
                        .Parameters.AddWithValue("@Statename", If(Me.SchoolState.Statename, ""))
                        .Parameters.AddWithValue("@Cityname", If(Me.SchoolCity.Cityname, ""))
                        .Parameters.AddWithValue("@Districtname", If(Me.SchoolDistrict.SchoolDistrictname, ""))
                        Using dr As SqlDataReader = cmd.ExecuteReader()
                            If dr.Read() Then
                                ' IDs that were found are copied into the nested objects, and the
                                ' insert below reads them from there.
                                If IsDBNull(dr("StateID")) Then
                                    strMissing &= $" state '{Me.SchoolState.Statename}'"
                                Else
                                    Me.SchoolState.StateID = Integer.Parse(dr("StateID"))
                                End If
                                If IsDBNull(dr("CityID")) Then
                                    strMissing &= $" city '{Me.SchoolCity.Cityname}'"
                                Else
                                    Me.SchoolCity.CityID = Integer.Parse(dr("CityID"))
                                End If
                                If IsDBNull(dr("DistrictID")) Then
                                    strMissing &= $" district '{Me.SchoolDistrict.SchoolDistrictname}'"
                                Else
                                    Me.SchoolDistrict.SchoolDistrictID = Integer.Parse(dr("DistrictID"))
                                End If
                            End If
                        End Using
                    End With
                End Using
                ' For a school named Oak whose state is found but whose city Springfield and
                ' district North are not, the message reads School 'Oak' not saved, not found:
                ' city 'Springfield' district 'North'. No insert runs in that case.
                If strMissing <> "" Then
                    Me.Errormessage = $"School '{Me.Schoolname}' not saved, not found:{strMissing}"
                    Exit Sub
                End If
                ' Reuses the connection opened for the lookup. Disposing the first command does
                ' not close it, so a second Open is not needed.
                Using cmd = New SqlCommand()
                    cmd.Connection = conn
                    With cmd
                        .CommandText = strSaveSQL
                        .Parameters.AddWithValue("@Schoolname", Me.Schoolname)
                        .Parameters.AddWithValue("@StateID", Me.SchoolState.StateID)
                        .Parameters.AddWithValue("@CityID", Me.SchoolCity.CityID)
                        .Parameters.AddWithValue("@SchoolDistrictID", Me.SchoolDistrict.SchoolDistrictID)
                        .ExecuteNonQuery()
                    End With
                End Using
                ' Set only after ExecuteNonQuery returns. Errormessage is not cleared here.
                Me.Successmessage = $"School '{Me.Schoolname}' saved"
            End Using
        Catch ex As Exception
            ' Any configuration or database error from either command ends up here, and the
            ' message names only the school.
            Me.Errormessage = $"School '{Me.Schoolname}' could not be saved"
        End Try
    End Sub
End Class

''' <summary>
''' Holds a district's IDs and the schools stored under it. StateID, CityID and SchoolDistrictID
''' must all be set before loading.
''' </summary>
Public Class SchoolDistrictData
    Private _SchoolDistrictID As Integer
    Private _SchoolDistrictname As String
    Private _CityID As Integer
    Private _StateID As Integer
    Private _SchoolsList As List(Of SchoolData)


    '============================================================================
    Public Sub New()
        Me.SchoolsList = New List(Of SchoolData)

    End Sub
    Public Property SchoolDistrictID() As Integer
        Get
            Return _SchoolDistrictID
        End Get
        Set(ByVal value As Integer)
            _SchoolDistrictID = value
        End Set
    End Property

    Public Property SchoolDistrictname() As String
        Get
            Return _SchoolDistrictname
        End Get
        Set(ByVal value As String)
            _SchoolDistrictname = value
        End Set
    End Property

    Public Property CityID() As Integer
        Get
            Return _CityID
        End Get
        Set(ByVal value As Integer)
            _CityID = value
        End Set
    End Property

    Public Property StateID() As Integer
        Get
            Return _StateID
        End Get
        Set(ByVal value As Integer)
            _StateID = value
        End Set
    End Property
    '============================================================================

    Public Property SchoolsList() As List(Of SchoolData)
        Get
            Return _SchoolsList
        End Get
        Set(ByVal value As List(Of SchoolData))
            _SchoolsList = value
        End Set
    End Property

    Public Sub LoadSchoolsForDistrictCityState()
        ' Any failure is swallowed. SchoolsList keeps the rows read before the failure, and no
        ' message is set.
        Try
            Dim connString As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connString)
                ' A school matches only when all three IDs agree, so setting only the district ID
                ' is not enough.
                Dim strDataSQL As String = <![CDATA[
                    SELECT SchoolID, Schoolname FROM Schools  WHERE StateID=@StateID AND CityID=@CityID AND SchoolDistrictID=@SchoolDistrictID
                    ]]>.Value

                Using cmd = New SqlCommand()
                    cmd.Connection = conn
                    With cmd
                        .Connection.Open()
                        .CommandText = strDataSQL
                        .Parameters.AddWithValue("@StateID", Me.StateID)
                        .Parameters.AddWithValue("@CityID", Me.CityID)
                        .Parameters.AddWithValue("@SchoolDistrictID", Me.SchoolDistrictID)
                        Using dr As SqlDataReader = cmd.ExecuteReader()
                            While (dr.Read())
                                ' Each result carries only an ID and a name. Its nested state,
                                ' city and district are new, empty objects and are not linked to
                                ' this district.
                                Dim School = New SchoolData() With {
                                    .SchoolID = Integer.Parse(dr("SchoolID")),
                                    .Schoolname = dr("Schoolname").ToString()
                                    }
                                ' The list is not cleared first, so a second call adds the same
                                ' schools again.
                                Me.SchoolsList.Add(School)
                            End While
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception

        End Try
    End Sub

End Class
