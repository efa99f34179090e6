''' <summary>
''' Carries an integer ID, a TestNo string, an active flag and an expiry date kept as text, with no
''' validation.
''' </summary>
Public Class TestNoData
    Public Property TestNoID As Integer
    Public Property TestNo As String
    Public Property IsActive As Boolean
    Public Property ExpiryDate As String

End Class
