' Stand-in for Marshal.ReleaseComObject. Mono has no COM, and its ReleaseComObject refuses the
' Outlook stand-in's objects, which stops the add-in's loops after their first item. These types
' bind ahead of the framework's Marshal for the add-in's calls (a global Marshal, and
' Runtime.InteropServices.Marshal for the qualified call): a real COM object is still released by
' the framework, any other object has nothing to release.
Public NotInheritable Class Marshal
    Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
        If o IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(o) Then
            Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End If
        Return 0
    End Function
End Class

Namespace Runtime.InteropServices
    Public NotInheritable Class Marshal
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            Return Global.Marshal.ReleaseComObject(o)
        End Function
    End Class
End Namespace
