' Fetches one standard's name from the Standards table by its ID and stores it in the same object.
' A caller sets StandardID, calls LoadStandardInfoForID, and then reads Standardname.
Imports System.Data.SqlClient

Public Class StandardData

    Private _StandardID As Integer
    Private _Standardname As String

    Public Sub New()

    End Sub
    Public Property StandardID() As Integer
        Get
            Return _StandardID
        End Get
        Set(ByVal value As Integer)
            _StandardID = value
        End Set
    End Property

    Public Property Standardname() As String
        Get
            Return _Standardname
        End Get
        Set(ByVal value As String)
            _Standardname = value
        End Set
    End Property

    ''' <summary>
    ''' If no row matches, both properties keep their earlier values. Any error, including a failed
    ''' connection, sets Standardname to an empty string instead of raising.
    ''' </summary>
    Public Sub LoadStandardInfoForID()
        Try
            Dim connString As String = System.Configuration.ConfigurationManager.ConnectionStrings("myConnectionString").ConnectionString
            Using conn As New SqlConnection(connString)

                Dim SQLStr = <![CDATA[
                SELECT StandardID, Standardname FROM Standards WHERE StandardID=@StandardID
                    ]]>.Value

                Using cmd As New SqlCommand()
                    cmd.Connection = conn
                    With cmd
                        .Connection.Open()
                        .CommandText = SQLStr
                        .Parameters.AddWithValue("StandardID", Me.StandardID)
                        Using dr As SqlDataReader = cmd.ExecuteReader()
                            If (dr.Read()) Then
                                Me.StandardID = Integer.Parse(dr("StandardID"))
                                Me.Standardname = dr("Standardname")
                            End If
                        End Using
                    End With
                End Using
            End Using
        Catch ex As Exception
            Me.Standardname = ""
        End Try
    End Sub
End Class
