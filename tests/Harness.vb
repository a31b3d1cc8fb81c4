Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32
Imports AddinExpress.MSO
Imports EvolutionAutofilerZALVAVIO
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports SqlServer = SqlServerStandIn

''' <summary>
''' The add-in as the host start joins it: the SQL Server stand-in on a temporary data folder made
''' from src/Database, the Outlook stand-in on a temporary store, the module connected through the
''' Add-in Express stand-in. Everything runs on one UI thread, as in Outlook.
''' </summary>
Public Class Harness
    Implements IDisposable

    ''' <summary>
    ''' Text that follows the host in every connection string: the constructor saves it as the
    ''' "mode" setting, and ControlKey places it between "Data Source=" plus host and the catalog
    ''' name.
    ''' </summary>
    Public Const Mode As String = ";User ID=autofiler;Password=secret;Initial Catalog="
    ''' <summary>
    ''' A new GUID in "N" form (32 hex digits, no hyphens) gives each harness its own folder; the
    ''' server data, the mail store and the attachment and filer folders all live under it, so tests
    ''' never share files.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "autofiler-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As SqlServer.TdsServer
    ''' <summary>
    ''' Set only when the constructor is asked for a second server; otherwise it stays Nothing,
    ''' which Dispose checks before stopping it.
    ''' </summary>
    Public ReadOnly Other As SqlServer.TdsServer
    ''' <summary>
    ''' Nothing until Start runs, so Dispose quits it only when it exists.
    ''' </summary>
    Public App As Outlook.Application
    Public Addin As EvolutionAutofilerZALVAVIO.EvolutionAutofilerZALVAVIO

    ''' <summary>Catalogs LOLicense (companies Acme, Beta) and, with other, OtherLicense (company Gamma).</summary>
    Public Sub New(Optional ByVal other As Boolean = False)
        ' The servers and catalogs are built before any setting is saved, because the "host"
        ' setting needs the port a started server has.
        Server = NewServer("main")
        ' The licence catalog's Companies table lists the companies; each listed name then gets a
        ' catalog of its own from AddCompany.
        Server.RunScript("LOLicense", "INSERT INTO Companies (fldCompanyName, fldPath) VALUES ('Acme', 'Acme'); INSERT INTO Companies (fldCompanyName, fldPath) VALUES ('Beta', 'Beta')")
        AddCompany(Server, "Acme")
        AddCompany(Server, "Beta")
        If other Then
            ' The parameter named other hides the field of the same name, so the field is reached
            ' through Me.
            Me.Other = NewServer("other")
            Me.Other.RunScript("LOLicense", "INSERT INTO Companies (fldCompanyName, fldPath) VALUES ('Gamma', 'Gamma')")
            AddCompany(Me.Other, "Gamma")
        End If
        ' Deleting the whole VB settings tree (False: no error if it is absent) drops both the
        ' connection settings and any check box or control rows an earlier test saved; it must
        ' come before the SaveSetting calls that follow.
        Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings", False)
        SaveSetting("Logical Office Evolution", "connSettings", "host", "127.0.0.1," & Server.Port)
        SaveSetting("Logical Office Evolution", "connSettings", "mode", Mode)
        SaveSetting("Logical Office Evolution", "connSettings", "licserver", "LOLicense")
        ' Without a second server both "other" settings are saved as empty strings, as the suite
        ' program does when given three arguments.
        SaveSetting("Logical Office Evolution", "connSettings", "otherhost", If(other, "127.0.0.1," & Me.Other.Port, ""))
        SaveSetting("Logical Office Evolution", "connSettings", "otherhostlicserver", If(other, "LOLicense", ""))
        ' Only Inbox and Sent Items are made here, both under the store folder that Start hands to
        ' the Outlook application; "Sent Items Filed" is expected to appear during a test.
        Directory.CreateDirectory(Path.Combine(Root, "store", "Inbox"))
        Directory.CreateDirectory(Path.Combine(Root, "store", "Sent Items"))
        ' Every test starts with incoming and outgoing filing on and every other saved box off; a
        ' test that needs otherwise calls Checkboxes again before Start.
        Checkboxes(chkin:=1, chkout:=1)
        ' A shared value, so it is reset here or a detailed-log setting from an earlier test would
        ' carry over.
        AutofilerValues.boolFullDetails = False
        ' The check boxes bound to My.Settings start from its defaults again.
        Dim settings = GetType(frmMain).Assembly.GetType("EvolutionAutofilerZALVAVIO.My.MySettings")
        ' The settings class is reached by reflection from the add-in's assembly; Reset puts every
        ' bound setting back to its default before the window reads it.
        CType(settings.GetProperty("Default").GetValue(Nothing, Nothing), Configuration.ApplicationSettingsBase).Reset()
    End Sub

    ''' <summary>
    ''' Each server gets its own data folder under Root and is started before the licence schema,
    ''' read from the Database folder beside the test binaries, is run into it.
    ''' </summary>
    Private Function NewServer(ByVal name As String) As SqlServer.TdsServer
        Dim s As New SqlServer.TdsServer(Path.Combine(Root, name))
        s.Start()
        s.RunScript("LOLicense", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "LOLicense.sql")))
        Return s
    End Function

    Private Sub AddCompany(ByVal s As SqlServer.TdsServer, ByVal name As String)
        ' Each company catalog gets the company schema and then one Company row whose attachment
        ' and filer paths lie under Root and end in "/"; J03 expects that trailing slash in the
        ' grid.
        s.RunScript(name, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "Company.sql")))
        s.RunScript(name, String.Format("INSERT INTO Company (fldCompanyName, fldAttsPath, fldEmailFilerPath) VALUES ('{0}', '{1}', '{2}')",
                                        name, Path.Combine(Root, "atts", name) & "/", Path.Combine(Root, "filer", name) & "/"))
    End Sub

    ''' <summary>Saved check box settings, as Save Settings writes them.</summary>
    Public Sub Checkboxes(Optional chkin As Integer = 0, Optional chkout As Integer = 0, Optional chkmin As Integer = 0, Optional chkrunonstartup As Integer = 0,
                          Optional chkaction As Integer = 0, Optional chkrefonly As Integer = 0, Optional chkmovefiledsent As Integer = 0)
        ' Integers are saved as text, so GetSetting later returns "1" or "0", as J10 checks.
        SaveSetting("Evolution Autofiler", "checkboxes", "chkin", chkin)
        SaveSetting("Evolution Autofiler", "checkboxes", "chkout", chkout)
        SaveSetting("Evolution Autofiler", "checkboxes", "chkmin", chkmin)
        SaveSetting("Evolution Autofiler", "checkboxes", "chkrunonstartup", chkrunonstartup)
        SaveSetting("Evolution Autofiler", "checkboxes", "chkaction", chkaction)
        SaveSetting("Evolution Autofiler", "checkboxes", "chkrefonly", chkrefonly)
        SaveSetting("Evolution Autofiler", "checkboxes", "chkmovefiledsent", chkmovefiledsent)
    End Sub

    ''' <summary>Runs SQL in a catalog of the main server.</summary>
    Public Sub Sql(ByVal catalog As String, ByVal statements As String)
        ' Always the main server; rows on the second server are read with Query and its s
        ' argument.
        Server.RunScript(catalog, statements)
    End Sub

    ''' <summary>The rows of a query, each as its columns' values.</summary>
    Public Function Query(ByVal catalog As String, ByVal sql As String, Optional ByVal s As SqlServer.TdsServer = Nothing) As List(Of Object())
        Dim rows As New List(Of Object())
        ' Opens the catalog on the given server, or the main one when s is Nothing; the Using
        ' block disposes the reader, command and connection in reverse order once every row has
        ' been read.
        Using cn = If(s, Server).Open(catalog), cmd As New Mono.Data.Sqlite.SqliteCommand(sql, cn), rdr = cmd.ExecuteReader()
            While rdr.Read()
                ' Sized from FieldCount, so each row holds exactly the query's columns in select
                ' order.
                Dim row(rdr.FieldCount - 1) As Object
                rdr.GetValues(row)
                rows.Add(row)
            End While
        End Using
        Return rows
    End Function

    ''' <summary>Starts as the host does: connection, startup complete, the Application's Startup.</summary>
    Public Sub Start()
        ' Must run after the constructor has created the store folders.
        App = New Outlook.Application(Path.Combine(Root, "store"))
        Addin = New EvolutionAutofilerZALVAVIO.EvolutionAutofilerZALVAVIO()
        ' The host's order: connect with the application, report startup complete, then raise the
        ' application's Startup event; the short pump lets the window show and queued work run.
        Addin.OnConnection(App)
        Addin.OnStartupComplete()
        App.RaiseStartup()
        Pump(seconds:=0.2)
    End Sub

    Public ReadOnly Property Processor As AutoFilterProcessor
        Get
            ' Nothing before Start and after OnDisconnection, as J14 checks.
            Return CType(Field(Addin, "_processor"), AutoFilterProcessor)
        End Get
    End Property

    Public ReadOnly Property Form As frmMain
        Get
            ' Needs Start first: with no processor, Field has no object to read from.
            Return CType(Field(Processor, "MainForm"), frmMain)
        End Get
    End Property

    ''' <summary>A control of the main window by its name.</summary>
    Public Function Ctl(Of T)(ByVal name As String, Optional ByVal owner As Object = Nothing) As T
        owner = If(owner, Form)
        ' Controls are looked up as instance properties, non-public included; owner defaults to
        ' the main window, and a second window can be passed, as J10 and J11 do.
        Return CType(owner.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(owner, Nothing), T)
    End Function

    Public Function Check(ByVal name As String, Optional ByVal owner As Object = Nothing) As CheckBox
        Return Ctl(Of CheckBox)(name, owner)
    End Function

    Public Function Grid(ByVal name As String, Optional ByVal owner As Object = Nothing) As C1.Win.C1FlexGrid.C1FlexGrid
        Return Ctl(Of C1.Win.C1FlexGrid.C1FlexGrid)(name, owner)
    End Function

    Public Function Log() As List(Of String)
        Dim g = Grid("fgLog")
        ' Column 0 of every row of the log grid, from row 0 on; J02 reads the first two entries.
        Return Enumerable.Range(0, g.Rows.Count).Select(Function(r) CStr(g.GetData(r, 0))).ToList()
    End Function

    Public Shared Function Field(ByVal owner As Object, ByVal name As String) As Object
        Dim t = owner.GetType()
        While t IsNot Nothing
            ' GetField with NonPublic does not return private fields declared in a base class, so
            ' each base type is searched in turn.
            Dim f = t.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If f IsNot Nothing Then Return f.GetValue(owner)
            t = t.BaseType
        End While
        ' Thrown only when no type in the chain declares the name, so a field that holds Nothing
        ' still returns Nothing.
        Throw New MissingFieldException(name)
    End Function

    Public Shared Sub Invoke(ByVal owner As Object, ByVal name As String, ParamArray ByVal args As Object())
        ' Looked up by name alone, so an overloaded name cannot be chosen; any return value is
        ' discarded.
        owner.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(owner, args)
    End Sub

    ''' <summary>Writes a mail file into a store folder and waits until the timer has taken it in.</summary>
    Public Function Drop(ByVal folder As String, ByVal name As String, ByVal headers As String) As String
        Dim file = Path.Combine(Root, "store", folder, name)
        ' The header block is trimmed and ended by a blank line, so the body is never read as a
        ' header.
        System.IO.File.WriteAllText(file, headers.Trim() & vbCrLf & vbCrLf & "Body" & vbCrLf)
        ' The timer takes the file in and raises its event in one tick, or moves it.
        Pump(Function() Not System.IO.File.Exists(file) OrElse System.IO.File.ReadAllText(file).Contains("X-EntryID"))
        ' Drop returns once the store has stamped X-EntryID into the file or the file is gone;
        ' anything the add-in writes later has to be waited for by the caller.
        Return file
    End Function

    ''' <summary>Runs the message loop until the condition holds, or for a short while.</summary>
    Public Shared Sub Pump(Optional ByVal until As Func(Of Boolean) = Nothing, Optional ByVal seconds As Double = 1)
        ' With a condition the limit is always 20 seconds and seconds is ignored; on time-out Pump
        ' returns without error and the caller's assertions report the failure.
        Dim limit = Date.Now.AddSeconds(If(until Is Nothing, seconds, 20))
        While Date.Now < limit AndAlso (until Is Nothing OrElse Not until())
            ' DoEvents runs timers and window messages only for the calling thread, so Pump is
            ' called from the UI thread that owns the forms.
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Answers the next modal window of the given type by clicking its button with this text.</summary>
    Public Shared Sub Answer(ByVal formType As String, ByVal buttonText As String, Optional ByVal before As Action(Of Form) = Nothing)
        ' A Forms timer ticks on the thread that starts it, and a modal window keeps pumping
        ' messages, so Answer is called before the call that opens the window.
        Dim t As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler t.Tick,
            Sub()
                ' Matches on the type's simple name and on visibility, so a hidden form of that
                ' type is passed over.
                Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.GetType().Name = formType AndAlso x.Visible)
                If f Is Nothing Then Return
                ' Disposed at once, so each call answers exactly one window.
                t.Dispose()
                If before IsNot Nothing Then before(f)
                ' With no button text the window is simply closed, after before has seen it.
                If buttonText Is Nothing Then
                    f.Close()
                    Return
                End If
                ' Mnemonic ampersands are stripped, so "&Yes" matches "Yes"; First throws when no
                ' button matches, inside the timer tick, where Ui's ThreadException handler
                ' records it.
                Dim b = Descendants(f).OfType(Of Button)().First(Function(x) x.Text.Replace("&", "") = buttonText)
                b.PerformClick()
            End Sub
        t.Start()
    End Sub

    Private Shared Function Descendants(ByVal c As Control) As IEnumerable(Of Control)
        ' Recursive and depth-first, so buttons inside nested containers are found too, each
        ' parent listed before its children.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Descendants(x)))
    End Function

    ''' <summary>A mail's header value as the store file holds it.</summary>
    Public Shared Function Header(ByVal file As String, ByVal name As String) As String
        ' The first line anywhere in the file that starts with the name and a colon; "X-Mileage:
        ' Filed X:" yields "Filed X:", and a missing header yields Nothing.
        Dim line = System.IO.File.ReadAllLines(file).FirstOrDefault(Function(l) l.StartsWith(name & ":"))
        Return If(line Is Nothing, Nothing, line.Substring(name.Length + 1).Trim())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A harness whose test never called Start has no add-in, so shutdown is skipped.
        If Addin IsNot Nothing AndAlso Addin.HostApplication IsNot Nothing Then
            Addin.OnBeginShutdown()
            Addin.OnDisconnection()
        End If
        ' Copied with ToList first, because disposing a form removes it from OpenForms while the
        ' loop runs.
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Dispose()
        Next
        If App IsNot Nothing Then App.Quit()
        ' Servers stop last, after the add-in and application that may still hold connections.
        Server.Stop()
        If Other IsNot Nothing Then Other.Stop()
    End Sub
End Class

''' <summary>Runs each test's body on one UI thread, as Outlook runs its add-ins.</summary>
Public Module Ui
    ''' <summary>
    ''' Work for the single UI thread; Run adds one item per test and the thread runs them in order.
    ''' </summary>
    Private ReadOnly work As New BlockingCollection(Of Action)

    ''' <summary>What the add-in's windows threw; the host reports it and carries on.</summary>
    Public ReadOnly Thrown As New List(Of Exception)

    Sub New()
        ' Created when the module is first used; background, so it never keeps the test process
        ' alive.
        Dim t As New Thread(Sub()
                                ' Added on the UI thread itself, because the handler applies to
                                ' the thread that adds it; exceptions from window events are
                                ' collected rather than ending the thread.
                                AddHandler Application.ThreadException, Sub(sender, e) Thrown.Add(e.Exception)
                                ' Blocks while the queue is empty and never completes, so the
                                ' thread serves every test for the life of the process.
                                For Each a In work.GetConsumingEnumerable()
                                    a()
                                Next
                            End Sub) With {.IsBackground = True}
        ' STA, as Windows Forms and the modal windows need.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
    End Sub

    ''' <summary>
    ''' The calling test thread blocks until the body has finished on the UI thread, so bodies never
    ''' overlap even when tests are started in parallel.
    ''' </summary>
    Public Sub Run(ByVal body As Action(Of Harness), Optional ByVal other As Boolean = False)
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim
            work.Add(Sub()
                         Try
                             ' Cleared per test, so Thrown holds only what this body's windows
                             ' threw.
                             Thrown.Clear()
                             ' A fresh harness per test, disposed even when the body throws.
                             Using h As New Harness(other)
                                 body(h)
                             End Using
                         Catch ex As Exception
                             failure = ex
                         Finally
                             ' Set in Finally so that Wait returns on failure too.
                             done.Set()
                         End Try
                     End Sub)
            done.Wait()
        End Using
        ' Rethrows on the test thread with the original stack trace kept.
        If failure IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub
End Module
