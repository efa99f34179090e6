''' <summary>
''' A message from a teacher to a student (stored by general.SendMessagetoStudent).
''' </summary>
Public Class TeachermessageData
End Class
