''' <summary>
''' Declares a public class whose body is empty, adding no members or logic.
''' </summary>
Public Class frmRules

End Class
