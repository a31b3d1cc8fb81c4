''' <summary>
''' A company database whose unfiled mail goes to a user's Email Manager IN folder.
''' </summary>
Public Class FileAllEntry
    Public Property path As String
    Public Property userCode As String
    Public Property cnnStr As String
End Class
