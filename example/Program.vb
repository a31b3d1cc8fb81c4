' The short host start. It does Outlook's and the installer's part for the add-in and no more:
'   Host --register ADDIN.dll      calls the add-in's ComRegisterFunction methods, as regasm would
'   Host --unregister ADDIN.dll    calls its ComUnregisterFunction methods
'   Host STOREFOLDER               opens the Outlook stand-in on a mail store folder, loads each
'                                  add-in recorded under Outlook's Addins key with LoadBehavior 3,
'                                  runs until its windows have closed, then shuts the add-ins down.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports AddinExpress.MSO
Imports Outlook = Microsoft.Office.Interop.Outlook

Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length = 2 AndAlso (args(0) = "--register" OrElse args(0) = "--unregister") Then
            Dim registration = If(args(0) = "--register", GetType(ComRegisterFunctionAttribute), GetType(ComUnregisterFunctionAttribute))
            For Each t In Assembly.LoadFrom(IO.Path.GetFullPath(args(1))).GetTypes()
                For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                    If m.IsDefined(registration, False) Then m.Invoke(Nothing, New Object() {t})
                Next
            Next
            Return 0
        End If
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: Host --register ADDIN.dll | --unregister ADDIN.dll | STOREFOLDER")
            Return 2
        End If

        Application.EnableVisualStyles()
        ' Like Outlook, the host reports what an add-in's window throws and carries on.
        AddHandler Application.ThreadException, Sub(sender, e) Console.Error.WriteLine(e.Exception)
        Dim app As New Outlook.Application(IO.Path.GetFullPath(args(0)))
        Dim addins = LoadAddins()
        For Each addin In addins
            addin.OnConnection(app)
        Next
        For Each addin In addins
            addin.OnStartupComplete()
        Next
        Try
            app.RaiseStartup()
        Catch ex As Exception
            ' Raised before the message loop, so ThreadException does not see it: reported the same way.
            Console.Error.WriteLine(ex)
        End Try

        Dim windows = Application.OpenForms.Cast(Of Form)().ToList()
        For Each window In windows
            AddHandler window.FormClosed, Sub() If Application.OpenForms.Count = 0 Then Application.ExitThread()
        Next
        If windows.Count > 0 Then Application.Run()

        For Each addin In addins
            addin.OnBeginShutdown()
        Next
        For Each addin In addins
            addin.OnDisconnection()
        Next
        app.Quit()
        Return 0
    End Function

    ''' <summary>Creates each add-in recorded under Outlook's Addins key with LoadBehavior 3.</summary>
    Function LoadAddins() As List(Of ADXAddinModule)
        Dim addins As New List(Of ADXAddinModule)
        Using key = Registry.CurrentUser.OpenSubKey(ADXAddinModule.AddinsKey)
            If key Is Nothing Then Return addins
            For Each name In key.GetSubKeyNames()
                Using addinKey = key.OpenSubKey(name)
                    If CInt(addinKey.GetValue("LoadBehavior", 0)) <> 3 Then Continue For
                    Dim t = Assembly.LoadFrom(CStr(addinKey.GetValue("Assembly"))).GetType(CStr(addinKey.GetValue("Class")), True)
                    addins.Add(CType(Activator.CreateInstance(t), ADXAddinModule))
                End Using
            Next
        End Using
        Return addins
    End Function

End Module
