' Stand-in for the suite's main program, for its one part the add-in relies on: registering the
' database server details (the connSettings the add-in reads with GetSetting).
'   Suite HOST MODE LICSERVER [OTHERHOST OTHERHOSTLICSERVER]
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 AndAlso args.Length <> 5 Then
            Console.Error.WriteLine("usage: Suite HOST MODE LICSERVER [OTHERHOST OTHERHOSTLICSERVER]")
            Return 2
        End If
        Dim names = {"host", "mode", "licserver", "otherhost", "otherhostlicserver"}
        For n = 0 To names.Length - 1
            SaveSetting("Logical Office Evolution", "connSettings", names(n), If(n < args.Length, args(n), ""))
        Next
        Return 0
    End Function
End Module
