''' <summary>
''' The values that the window and the processor share.
''' </summary>
Public Module AutofilerValues
    Public boolFullDetails As Boolean
    Public FileAllList As New List(Of FileAllEntry)
End Module
