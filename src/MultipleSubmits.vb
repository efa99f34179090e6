''' <summary>
''' Model of the MultipleSubmits page: one form with several submit buttons.
''' </summary>
Public Class MultipleSubmits
End Class
