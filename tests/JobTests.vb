Imports System.IO
Imports Microsoft.Win32
Imports Xunit
Imports EvolutionAutofilerZALVAVIO

''' <summary>One short test a job (J1 to J15 of the design), through the add-in as the host joins it.</summary>
Public Class JobTests

    ''' <summary>
    ''' The sender matches the root address the filing tests insert; the To address matches no
    ''' account; J05 and J09 reuse the text with changes.
    ''' </summary>
    Public Const Mail As String = "From: Bob Buyer <buyer@client.example>
To: me@acme.example
Subject: Order query
Date: Tue, 01 Dec 2026 10:00:00 +0000"

    ''' <summary>
    ''' An incoming mail from an account's root address is filed to that account: headers stamped,
    ''' one Details row, a filed copy and attachment counter, a log line.
    ''' </summary>
    <Fact>
    Public Sub J04_IncomingMailIsFiledAgainstTheOneMatchingAccount()
        Ui.Run(Sub(h)
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('ACME01', 'Y', 'buyer@client.example')")
                   h.Start()
                   Dim file = h.Drop("Inbox", "m1.eml", Mail)
                   ' The X-Mileage header is written after Drop's wait has ended, so the test
                   ' pumps until it exists.
                   Harness.Pump(Function() Harness.Header(file, "X-Mileage") IsNot Nothing)
                   ' The two headers differ: X-BillingInformation has a space before the colon,
                   ' X-Mileage does not.
                   Assert.Equal("Filed ACME01 :", Harness.Header(file, "X-BillingInformation"))
                   Assert.Equal("Filed ACME01:", Harness.Header(file, "X-Mileage"))
                   Dim row = h.Query("Acme", "SELECT fldReccType, fldReccID, fldInOut, fldComment, fldContact, fldReccDate, fldFilePath, fldOriginatingFile, fldReference FROM Details").Single()
                   ' The first five columns compared as text: record type ORG, record 1, direction
                   ' IN, the subject as comment, the sender as contact.
                   Assert.Equal({"ORG", "1", "IN", "Order query", "buyer@client.example"}, row.Take(5).Select(Function(v) CStr(v)).ToArray())
                   Assert.Equal(CStr(row(8)), CStr(row(7)))
                   ' The stored path may use backslashes, so they become slashes before the file
                   ' is looked for.
                   Assert.True(IO.File.Exists(CStr(row(6)).Replace("\", "/")))
                   ' One mail on record ORG 1 takes the attachment counter to 1.
                   Assert.Equal("1", CStr(h.Query("Acme", "SELECT fldLastAttNo FROM ATTACHNOS WHERE fldReccType = 'ORG' AND fldReccID = 1").Single()(0)))
                   Assert.Contains("New eMail Received - Order query", h.Log())
                   ' a "}" or ">" before the code's opening brace or bracket
                   Dim coded = h.Drop("Inbox", "m2.eml", RuleTests.MailFrom("buyer@client.example", Arrow))
                   ' Same header as the first mail, so the stray characters before the code do not
                   ' change the match.
                   Assert.Equal("Filed ACME01 :", Harness.Header(coded, "X-BillingInformation"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Used by J04 and J07; each expects the mail filed to the code inside the angle brackets.
    ''' </summary>
    Public Const Arrow As String = "Re: smile :-} {draft} -> <ACME01>"

    ''' <summary>
    ''' The add-in module type, handed to the register and unregister calls and compared with what
    ''' they write.
    ''' </summary>
    Private Shared ReadOnly Module1 As Type = GetType(Global.EvolutionAutofilerZALVAVIO.EvolutionAutofilerZALVAVIO)

    Public Shared Function ControlKey(ByVal h As Harness, ByVal catalog As String) As String
        Return "Data Source=127.0.0.1," & h.Server.Port & Harness.Mode & catalog & ";MultipleActiveResultSets=true"
    End Function

    ''' <summary>
    ''' Registration writes LoadBehavior 3, the class name and the assembly path under the add-ins
    ''' key, and unregistration deletes that key.
    ''' </summary>
    <Fact>
    Public Sub J01_RegisteringRecordsTheAddinAndUnregisteringRemovesIt()
        Ui.Run(Sub(h)
                   Dim key = AddinExpress.MSO.ADXAddinModule.AddinsKey & "\MyAddin1.AddinModule"
                   Global.EvolutionAutofilerZALVAVIO.EvolutionAutofilerZALVAVIO.AddinRegister(Module1)
                   Using k = Registry.CurrentUser.OpenSubKey(key)
                       Assert.Equal(3, k.GetValue("LoadBehavior"))
                       Assert.Equal(Module1.FullName, k.GetValue("Class"))
                       Assert.Equal(Module1.Assembly.Location, k.GetValue("Assembly"))
                   End Using
                   Global.EvolutionAutofilerZALVAVIO.EvolutionAutofilerZALVAVIO.AddinUnregister(Module1)
                   ' OpenSubKey returns Nothing once the key is gone.
                   Assert.Null(Registry.CurrentUser.OpenSubKey(key))
               End Sub)
    End Sub

    ''' <summary>
    ''' After Start the window is visible, log row 0 is the start line, row 1 names the data server
    ''' in red, and the error handler exists.
    ''' </summary>
    <Fact>
    Public Sub J02_StartShowsTheWindowAndReadsTheServerDetails()
        Ui.Run(Sub(h)
                   h.Start()
                   Assert.True(h.Form.Visible)
                   Assert.Equal({"Logical Office Outlook Autofiler started !", "Data server:127.0.0.1," & h.Server.Port}, h.Log().Take(2).ToArray())
                   Assert.Equal(Color.Red, h.Grid("fgLog").Rows(1).Style.ForeColor)
                   Assert.NotNull(Harness.Field(h.Addin, "_errHandler"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Saved check boxes and control rows are read at start; the grid has a header row plus one row
    ''' per company from both servers.
    ''' </summary>
    <Fact>
    Public Sub J03_WindowLoadsSettingsGridAndFileAllList()
        Ui.Run(Sub(h)
                   h.Checkboxes(chkin:=1, chkout:=0, chkaction:=1)
                   ' Saved as code*name*number*team*flag; the assertion below finds these in grid
                   ' columns 2, 1, 4, 3 and 6.
                   SaveSetting("Evolution Autofiler", "control", ControlKey(h, "Acme"), "U1*User One*2*Team B*True")
                   ' Without a Company row the second company has no filer path, so column 7 is
                   ' empty and its user columns show their defaults.
                   h.Sql("Beta", "DELETE FROM Company")
                   h.Start()
                   Assert.True(h.Check("chkIn").Checked)
                   Assert.False(h.Check("chkOut").Checked)
                   Assert.True(h.Check("chkAction").Checked)
                   Dim g = h.Grid("fgControl")
                   Assert.Equal(4, g.Rows.Count)
                   Assert.Equal({"Acme", "User One", "U1", "Team B", "2", ControlKey(h, "Acme"), "True", IO.Path.Combine(h.Root, "filer", "Acme") & "/"},
                                Enumerable.Range(0, 8).Select(Function(c) CStr(g.GetData(1, c))).ToArray())
                   Assert.Equal({"Beta", "(none)", "", "(none)", "0"}, Enumerable.Range(0, 5).Select(Function(c) CStr(g.GetData(2, c))).ToArray())
                   Assert.Equal("", g.GetData(2, 7))
                   Assert.Equal("Gamma", g.GetData(3, 0))
                   ' Only the first company's row has saved settings, and FileAllList holds that
                   ' single user code.
                   Assert.Equal("U1", AutofilerValues.FileAllList.Single().userCode)
                   ' The user's IN folder under the company's filer path already exists after
                   ' Start.
                   Assert.True(IO.Directory.Exists(IO.Path.Combine(h.Root, "filer", "Acme", "U1", "IN")))
               End Sub, other:=True)
    End Sub

    ''' <summary>
    ''' With actions on, a subject holding an event code in braces records the event's number and
    ''' type on the Details row and adds an Actions row linked to it.
    ''' </summary>
    <Fact>
    Public Sub J05_EventMatchCreatesAnActionWhenAsked()
        Ui.Run(Sub(h)
                   h.Checkboxes(chkin:=1, chkaction:=1)
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit) VALUES ('ACME01', 'Y'); " &
                                 "INSERT INTO EvEvents (fldManref, fldRecctype, fldReccid, fldType, fldUser) VALUES ('EV7', 'ORG', 1, 3, 'U1')")
                   h.Start()
                   h.Drop("Inbox", "m1.eml", Mail.Replace("Order query", "Booking {EV7} confirmed"))
                   Dim detail = h.Query("Acme", "SELECT fldReference, fldEvent, fldEventType FROM Details").Single()
                   Assert.Equal({"1", "3"}, {CStr(detail(1)), CStr(detail(2))})
                   Dim action = h.Query("Acme", "SELECT fldDetailId, fldUser, fldEvent, fldEventType, fldComment, fldDescription FROM Actions").Single()
                   Assert.Equal({CStr(detail(0)), "U1", "1", "3", "Booking {EV7} confirmed", "New Autofiled Email"}, action.Select(Function(v) CStr(v)).ToArray())
               End Sub)
    End Sub

    ''' <summary>
    ''' The To/CC box is not one of the saved check boxes, so it is ticked on the live window; the
    ''' unmatched To address is noted and the Cc contact is filed in the second catalog.
    ''' </summary>
    <Fact>
    Public Sub J06_ToAndCcAddressesAreFiledWhenAsked()
        Ui.Run(Sub(h)
                   h.Sql("Beta", "INSERT INTO Contacts (fldLOReference, fldAutofileInhibit, fldeMail) VALUES ('CAROL', 'Y', 'carol@partner.example')")
                   h.Start()
                   h.Check("chkToCC").Checked = True
                   Dim file = h.Drop("Inbox", "m1.eml", Mail.Replace("To: me@acme.example", "To: me@acme.example" & vbCrLf & "Cc: Carol <carol@partner.example>"))
                   Assert.Equal("CON", h.Query("Beta", "SELECT fldReccType FROM Details").Single()(0))
                   Assert.Equal("No match 'me@acme.example' - Not filed: Filed CAROL 'carol@partner.example':", Harness.Header(file, "X-BillingInformation"))
                   Assert.Contains("Processing To/CC for incoming eMail sent to: 'carol@partner.example'-Order query", h.Log())
               End Sub)
    End Sub

    ''' <summary>
    ''' A sent mail is filed once per matching recipient, in whichever catalog holds each, and moved
    ''' into "Sent Items Filed"; the test waits for the moved file because Drop returns as soon as
    ''' the original has gone.
    ''' </summary>
    <Fact>
    Public Sub J07_SentMailIsFiledPerRecipientAndMoved()
        Ui.Run(Sub(h)
                   h.Checkboxes(chkout:=1, chkmovefiledsent:=1)
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('ACME01', 'Y', 'a@one.example'); " &
                                 "INSERT INTO Contacts (fldLOReference, fldAutofileInhibit, fldeMail) VALUES ('BEE', 'Y', 'b@two.example')")
                   h.Sql("Beta", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('BETA01', 'Y', 'c@three.example')")
                   h.Start()
                   h.Drop("Sent Items", "s1.eml", "From: Me <me@acme.example>" & vbCrLf & "To: a@one.example, B <b@two.example>" & vbCrLf & "Cc: c@three.example" & vbCrLf &
                                                  "Subject: Quote" & vbCrLf & "Date: Tue, 01 Dec 2026 11:00:00 +0000")
                   Dim moved = IO.Path.Combine(h.Root, "store", "Sent Items", "Sent Items Filed", "s1.eml")
                   Harness.Pump(Function() IO.File.Exists(moved))
                   Assert.Equal("Filed ACME01 'a@one.example': Filed BEE 'b@two.example': Filed BETA01 'c@three.example':", Harness.Header(moved, "X-BillingInformation"))
                   Dim entry = Harness.Header(moved, "X-EntryID")
                   ' Both rows in the first catalog carry the moved mail's entry ID; the second
                   ' catalog gets one row.
                   Assert.Equal({"ORG OUT a@one.example " & entry, "CON OUT b@two.example " & entry},
                                h.Query("Acme", "SELECT fldReccType || ' ' || fldInOut || ' ' || fldContact || ' ' || fldEntryID FROM Details").Select(Function(r) CStr(r(0))).ToArray())
                   Assert.Single(h.Query("Beta", "SELECT * FROM Details"))
                   Dim coded = IO.Path.Combine(h.Root, "store", "Sent Items", "Sent Items Filed", "s2.eml")
                   ' With one recipient, only one Filed entry is expected.
                   h.Drop("Sent Items", "s2.eml", RuleTests.MailFrom("me@acme.example", Arrow, recipients:="a@one.example"))
                   Harness.Pump(Function() IO.File.Exists(coded))
                   Assert.Equal("Filed ACME01 'a@one.example':", Harness.Header(coded, "X-BillingInformation"))
               End Sub)
    End Sub

    ''' <summary>
    ''' An open (U) Details row is marked complete (C) when a sent mail's X-Mileage header refers to
    ''' it, and its history file is written at the stored path.
    ''' </summary>
    <Fact>
    Public Sub J08_SentMailCompletesItsOpenHistoryEntry()
        Ui.Run(Sub(h)
                   Dim history = IO.Path.Combine(h.Root, "history.msg")
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference) VALUES ('ACME01'); " &
                                 "INSERT INTO Details (fldReccType, fldReccID, fldComplete, fldFilePath) VALUES ('ORG', 1, 'U', '" & history & "')")
                   h.Start()
                   Dim file = h.Drop("Sent Items", "s1.eml", "From: me@acme.example" & vbCrLf & "To: x@y.example" & vbCrLf & "Subject: Reply" & vbCrLf & "X-Mileage: EV*Acme*1")
                   Assert.Equal("C", h.Query("Acme", "SELECT fldComplete FROM Details").Single()(0))
                   Assert.Equal("LO Internal - ACME01", Harness.Header(file, "X-BillingInformation"))
                   Assert.True(IO.File.Exists(history))
                   Assert.Contains("Updating LO generated eMail -Reply", h.Log())
               End Sub)
    End Sub

    ''' <summary>
    ''' The full-progress box is switched on the live window, and the detailed SMS-reply line
    ''' appears only in the log of the mail dropped while it is ticked.
    ''' </summary>
    <Fact>
    Public Sub J09_ShowFullProgressSwitchesTheDetailedLog()
        Ui.Run(Sub(h)
                   h.Start()
                   h.Check("chkFull").Checked = False
                   h.Drop("Inbox", "m1.eml", Mail)
                   Assert.DoesNotContain("Inspecting eMail for SMS Reply", h.Log())
                   h.Check("chkFull").Checked = True
                   h.Drop("Inbox", "m2.eml", Mail)
                   Assert.Contains("Inspecting eMail for SMS Reply", h.Log())
               End Sub)
    End Sub

    ''' <summary>
    ''' Save Settings writes the check boxes and each grid row; unset number and team are saved as 0
    ''' and "(none)", and a new window reads both back.
    ''' </summary>
    <Fact>
    Public Sub J10_SaveSettingsStoresCheckBoxesAndRows()
        Ui.Run(Sub(h)
                   h.Start()
                   h.Check("chkRefOnly").Checked = True
                   h.Check("chkOut").Checked = False
                   h.Grid("fgControl").SetData(1, 6, True)
                   h.Grid("fgControl").SetData(1, 2, "U9")
                   h.Grid("fgControl").SetData(1, 1, "User Nine")
                   h.Ctl(Of Button)("cmdSettings").PerformClick()
                   Assert.Equal("1", GetSetting("Evolution Autofiler", "checkboxes", "chkrefonly"))
                   Assert.Equal("0", GetSetting("Evolution Autofiler", "checkboxes", "chkout"))
                   Assert.Equal("U9*User Nine*0*(none)*True", GetSetting("Evolution Autofiler", "control", ControlKey(h, "Acme")))
                   Assert.Equal("U9", AutofilerValues.FileAllList.Single().userCode)
                   Using again As New frmMain
                       again.Show()
                       Assert.True(h.Check("chkRefOnly", again).Checked)
                       Assert.Equal("User Nine", h.Grid("fgControl", again).GetData(1, 1))
                   End Using
               End Sub)
    End Sub

    ''' <summary>
    ''' Double-clicking a grid row opens the combo window; Save writes the chosen user, team and
    ''' number to the row and the saved settings, while Close leaves the row as it was.
    ''' </summary>
    <Fact>
    Public Sub J11_DoubleClickPicksUserAndDocumentControl()
        Ui.Run(Sub(h)
                   h.Sql("Acme", "INSERT INTO Users VALUES ('U1', 'User One', '^1^2^', 2); INSERT INTO Control (fldControlTeam, fldDocControl) VALUES ('Team A', 1); " &
                                 "INSERT INTO Control (fldControlTeam, fldDocControl) VALUES ('Team B', 1)")
                   h.Start()
                   Dim g = h.Grid("fgControl")
                   g.Row = 1
                   ' Answer comes before the double click because the combo window is modal and
                   ' the call does not return until it closes.
                   Harness.Answer("frmAutofilerCombo", "Save", Sub(f) h.Ctl(Of C1.Win.C1List.C1Combo)("cboUser", f).SelectedValue = "U1")
                   Harness.Invoke(g, "OnDoubleClick", EventArgs.Empty)
                   Assert.Equal({"User One", "U1", "Team B", "2"}, Enumerable.Range(1, 4).Select(Function(c) CStr(g.GetData(1, c))).ToArray())
                   Assert.Equal("U1*User One*2*Team B*False", GetSetting("Evolution Autofiler", "control", ControlKey(h, "Acme")))
                   Harness.Answer("frmAutofilerCombo", "Close", Sub(f) h.Ctl(Of C1.Win.C1List.C1Combo)("cboUser", f).SelectedIndex = 0)
                   Harness.Invoke(g, "OnDoubleClick", EventArgs.Empty)
                   Assert.Equal("User One", g.GetData(1, 1))
               End Sub)
    End Sub

    ''' <summary>
    ''' Run-on-startup files Inbox mail that has no billing header yet, skips mail that has one, and
    ''' moves a filed SMS reply to "Sent Items Filed"; two Details rows result.
    ''' </summary>
    <Fact>
    Public Sub J12_RunOnStartupRefilesUnprocessedInboxMail()
        Ui.Run(Sub(h)
                   h.Checkboxes(chkin:=1, chkrunonstartup:=1, chkmovefiledsent:=1)
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('ACME01', 'Y', 'buyer@client.example'); " &
                                 "INSERT INTO Relate (fldFromClass, fldFromID, fldToClass, fldToID, fldConAutofileInhibit, fldConMobile) VALUES ('ORG', 1, 'CON', 1, 'Y', '15551234')")
                   ' filing this SMS reply to a relationship moves it out of the Inbox before old.eml is reached
                   IO.File.WriteAllText(IO.Path.Combine(h.Root, "store", "Inbox", "sms.eml"), RuleTests.MailFrom("15551234@txtlocal.co.uk", "SMS") & vbCrLf & vbCrLf & "Body")
                   Dim waiting = IO.Path.Combine(h.Root, "store", "Inbox", "old.eml")
                   Dim done = IO.Path.Combine(h.Root, "store", "Inbox", "done.eml")
                   IO.File.WriteAllText(waiting, Mail & vbCrLf & vbCrLf & "Body")
                   IO.File.WriteAllText(done, Mail & vbCrLf & "X-BillingInformation: Filed before" & vbCrLf & vbCrLf & "Body")
                   h.Start()
                   Assert.Equal("Filed ACME01 :", Harness.Header(waiting, "X-BillingInformation"))
                   Assert.Equal("Filed before", Harness.Header(done, "X-BillingInformation"))
                   Assert.True(IO.File.Exists(IO.Path.Combine(h.Root, "store", "Sent Items", "Sent Items Filed", "sms.eml")))
                   Assert.Equal(2, h.Query("Acme", "SELECT * FROM Details").Count)
               End Sub)
    End Sub

    ''' <summary>
    ''' The saved minimise box opens the window minimised, and closing it asks first: No keeps it
    ''' open, Yes closes and disposes it.
    ''' </summary>
    <Fact>
    Public Sub J13_MinimisesOnStartupAndAsksBeforeClosing()
        Ui.Run(Sub(h)
                   h.Checkboxes(chkmin:=1)
                   h.Start()
                   ' Read as the window is shown: Xvfb, without a window manager, puts it back to normal.
                   Dim shownAs = FormWindowState.Normal
                   Using again As New frmMain
                       AddHandler again.Shown, Sub() shownAs = again.WindowState
                       again.Show()
                       Harness.Pump(Function() shownAs <> FormWindowState.Normal)
                   End Using
                   Assert.Equal(FormWindowState.Minimized, shownAs)
                   Harness.Answer("MessageBoxForm", "No")
                   h.Form.Close()
                   Assert.True(h.Form.Visible)
                   Harness.Answer("MessageBoxForm", "Yes")
                   h.Form.Close()
                   Assert.True(h.Form.IsDisposed)
               End Sub)
    End Sub

    ''' <summary>
    ''' Begin-shutdown drops both folder watchers and disconnection drops and disposes the
    ''' processor, so a sent mail dropped afterwards gets no billing header.
    ''' </summary>
    <Fact>
    Public Sub J14_ShutdownDisconnectsTheWatchersAndDisposesTheProcessor()
        Ui.Run(Sub(h)
                   h.Start()
                   Dim processor = h.Processor
                   h.Addin.OnBeginShutdown()
                   Assert.Null(Harness.Field(h.Addin, "ItemsEventIn"))
                   Assert.Null(Harness.Field(h.Addin, "ItemsEventSent"))
                   h.Addin.OnDisconnection()
                   Assert.Null(Harness.Field(h.Addin, "_processor"))
                   Assert.True(CBool(Harness.Field(processor, "disposedValue")))
                   Dim file = h.Drop("Sent Items", "s1.eml", "From: me@acme.example" & vbCrLf & "To: x@y.example" & vbCrLf & "Subject: Late")
                   Assert.Null(Harness.Header(file, "X-BillingInformation"))
               End Sub)
    End Sub

    ''' <summary>
    ''' The Rules handler opens a window titled Rules and hides the Rules button; Answer captures
    ''' the window and closes it rather than clicking a button.
    ''' </summary>
    <Fact>
    Public Sub J15_RulesScreenOpens()
        Ui.Run(Sub(h)
                   h.Start()
                   Dim rules As Form = Nothing
                   Harness.Answer("frmRules", Nothing, Sub(f) rules = f)
                   ' The click handler is called directly, with the window as sender.
                   Harness.Invoke(h.Form, "cmdRules_Click", h.Form, EventArgs.Empty)
                   Assert.Equal("Rules", rules.Text)
                   Assert.False(h.Ctl(Of Button)("cmdRules").Visible)
               End Sub)
    End Sub

End Class
