Imports System.IO
Imports Xunit
Imports EvolutionAutofilerZALVAVIO

''' <summary>The rules the jobs rest on, grouped, each through mail dropped into the store.</summary>
Public Class RuleTests

    Private Shared minute As Integer

    ''' <summary>A mail's headers, each with a Date of its own so that none is already filed.</summary>
    Public Shared Function MailFrom(ByVal sender As String, ByVal subject As String, Optional ByVal extra As String = "", Optional ByVal recipients As String = "me@acme.example") As String
        ' The counter is bumped before it is formatted, so the first mail of a run is dated 10:01
        ' and the third 10:03. The Mod 60 makes the 60th call print 10:00, so dates come round
        ' again after sixty mails. The counter is Shared, so it keeps counting across every test
        ' in the class.
        minute += 1
        ' Only header lines are returned, joined by CRLF, with no blank line and no body. The
        ' extra header is added after its own CRLF only when it is non-empty. Recipients defaults
        ' to the user's own address.
        Return "From: " & sender & vbCrLf & "To: " & recipients & vbCrLf & "Subject: " & subject & vbCrLf &
               "Date: Tue, 01 Dec 2026 10:" & (minute Mod 60).ToString("00") & ":00 +0000" & If(extra = "", "", vbCrLf & extra)
    End Function

    ''' <summary>
    ''' Reads the billing header back from the dropped file. The tests treat Nothing as meaning the
    ''' mail was never marked at all.
    ''' </summary>
    Private Shared Function Billing(ByVal file As String) As String
        Return Harness.Header(file, "X-BillingInformation")
    End Function

    ''' <summary>
    ''' Joins record type and id, so 'ORG' with 1 reads "ORG1". The rows are ordered by
    ''' fldReference, so the arrays the tests compare give the order in which records were filed in
    ''' that catalog.
    ''' </summary>
    Private Shared Function Details(ByVal h As Harness, ByVal catalog As String) As String()
        Return h.Query(catalog, "SELECT fldReccType || fldReccID FROM Details ORDER BY fldReference").Select(Function(r) CStr(r(0))).ToArray()
    End Function

    ''' <summary>
    ''' Subjects tagged private, personal or do-not-file, in any letter case, block both filing and
    ''' the billing header. This holds for received and sent mail, even though the sender or
    ''' recipient matches a live account.
    ''' </summary>
    <Fact>
    Public Sub TaggedMailIsNeitherFiledNorMarked()
        Ui.Run(Sub(h)
                   ' The account row is added before Start, so without the tags these mails would
                   ' be filed on ACME01.
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('ACME01', 'Y', 'buyer@client.example')")
                   h.Start()
                   For Each subject In {"Re: [private] lunch", "[Personal] photos", "Notes [do not file]"}
                       ' Hashing the subject gives each of the three drops a distinct file name
                       ' within the loop.
                       Dim file = h.Drop("Inbox", subject.GetHashCode() & ".eml", MailFrom("buyer@client.example", subject))
                       Assert.Null(Billing(file))
                   Next
                   Dim sent = h.Drop("Sent Items", "s.eml", MailFrom("me@acme.example", "[PRIVATE] hello", recipients:="buyer@client.example"))
                   Assert.Null(Billing(sent))
                   ' No Details rows confirms that the tags stopped the filing itself, not just
                   ' the header.
                   Assert.Empty(Details(h, "Acme"))
               End Sub)
    End Sub

    ''' <summary>
    ''' The tiers are mobile, event code in braces, account code in angle brackets, plain address,
    ''' and finally domain root. A mail is filed at the first tier with a single match. Matches
    ''' found in two catalogs stop the filing.
    ''' </summary>
    <Fact>
    Public Sub TiersFileOnTheFirstThatHasExactlyOneMatch()
        Ui.Run(Sub(h)
                   ' ACME01 has a main address and the domain root. ACME02's address is also
                   ' listed as an additional address of ORG 2, which gives that sender two
                   ' matches. Contact CON03 is the first contact row, and event EV9 points at it.
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail, fldRoot) VALUES ('ACME01', 'Y', 'buyer@client.example', '@client.example'); " &
                                 "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('ACME02', 'Y', 'twice@client.example'); " &
                                 "INSERT INTO AdditionalAddresseseMails (fldReccType, fldReccid, fldAF, fldeMail) VALUES ('ORG', 2, 'Y', 'twice@client.example'); " &
                                 "INSERT INTO Contacts (fldLOReference, fldAutofileInhibit, fldMobile) VALUES ('CON03', 'Y', '07700900123'); " &
                                 "INSERT INTO EvEvents (fldManref, fldRecctype, fldReccid, fldType, fldUser) VALUES ('EV9', 'CON', 1, 4, 'U1')")
                   ' The same address is set up in two catalogs to give a cross-database tie.
                   h.Sql("Beta", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('BETA01', 'Y', 'both@two.example')")
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('ACME04', 'Y', 'both@two.example')")
                   h.Start()
                   ' mobile (national form of 447...) beats event, event beats account, account beats e-mail
                   Dim sms = h.Drop("Inbox", "1.eml", MailFrom("447700900123@txtlocal.co.uk", "Reply {EV9} <ACME02>"))
                   ' The subject also carries an event and an account code, yet the mobile match
                   ' on the sender decides.
                   Assert.Equal("Filed CON03 :", Billing(sms))
                   Dim ev = h.Drop("Inbox", "2.eml", MailFrom("buyer@client.example", "Booking {EV9} for <ACME02>"))
                   Assert.Equal("Filed CON03 :", Billing(ev))
                   Dim account = h.Drop("Inbox", "3.eml", MailFrom("buyer@client.example", "Invoice <ACME02>"))
                   ' The angle-bracket code outranks the sender address, which on its own would
                   ' file on ACME01.
                   Assert.Equal("Filed ACME02 :", Billing(account))
                   Dim email = h.Drop("Inbox", "4.eml", MailFrom("buyer@client.example", "Hello"))
                   Assert.Equal("Filed ACME01 :", Billing(email))
                   ' a main plus an additional address are two matches: the domain root files it
                   Dim root = h.Drop("Inbox", "5.eml", MailFrom("twice@client.example", "Hello again"))
                   ' The fallback to the domain root is flagged twice: "No Contact" in the billing
                   ' header and a "Filed Root" note in X-Mileage.
                   Assert.Equal("Filed No Contact ACME01 :", Billing(root))
                   Assert.Equal("Filed Root ACME01:", Harness.Header(root, "X-Mileage"))
                   ' matches in two databases are not filed
                   Dim two = h.Drop("Inbox", "6.eml", MailFrom("both@two.example", "Both"))
                   ' The count of matches is carried both in the billing text and as the last
                   ' field of X-Mileage.
                   Assert.Equal("2 matches - Not filed", Billing(two))
                   Assert.Equal("IO*NONE*2", Harness.Header(two, "X-Mileage"))
                   ' the domain root of a sent mail's recipient, and of a To/CC address
                   Dim sent = h.Drop("Sent Items", "s.eml", MailFrom("me@acme.example", "Out", recipients:="new@client.example"))
                   ' A sent mail to an unknown address at the client's domain still reaches ACME01
                   ' through the domain root.
                   Assert.Equal("Filed No Contact ACME01 :", Billing(sent))
                   ' With this box checked, a received mail from an unknown sender is matched on
                   ' its To address, here through the domain root.
                   h.Check("chkToCC").Checked = True
                   Dim cc = h.Drop("Inbox", "7.eml", MailFrom("nobody@x.example", "Cc", recipients:="other@client.example"))
                   Assert.Equal("Filed No Contact ACME01 :", Billing(cc))
                   ' Trace of the Acme rows: CON1 for the SMS and the event mail, ORG2 for the
                   ' account code, then ORG1 for the address, root, sent and CC mails. The tied
                   ' mail adds no row to either catalog.
                   Assert.Equal({"CON1", "CON1", "ORG2", "ORG1", "ORG1", "ORG1", "ORG1"}, Details(h, "Acme"))
                   Assert.Empty(Details(h, "Beta"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Numbers at the SMS gateway domain are matched on the local part, both as received and
    ''' converted to national form.
    ''' </summary>
    <Fact>
    Public Sub TxtlocalNumbersAreSearchedAsReceivedAndInNationalForm()
        Ui.Run(Sub(h)
                   ' CON 7 is found through an additional address flagged Y. The contact row
                   ' itself has its flag set to N, yet the mail is still filed on CON07.
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldMobile) VALUES ('ACME01', 'Y', '15551234'); " &
                                 "INSERT INTO AdditionalAddresseseMails (fldReccType, fldReccid, fldAF, fldMobile) VALUES ('CON', 7, 'Y', '447700900999')")
                   h.Sql("Acme", "INSERT INTO Contacts (fldReference, fldLOReference, fldAutofileInhibit) VALUES (7, 'CON07', 'N')")
                   h.Start()
                   Assert.Equal("Filed ACME01 :", Billing(h.Drop("Inbox", "1.eml", MailFrom("15551234@txtlocal.co.uk", "SMS"))))
                   Assert.Equal("Filed CON07 :", Billing(h.Drop("Inbox", "2.eml", MailFrom("447700900999@txtlocal.co.uk", "SMS"))))
                   ' 07700900999 matches nothing, although 447700900999 is stored. A number that
                   ' arrives in national form is not searched in the international form.
                   Assert.Equal("No matches - Not filed", Billing(h.Drop("Inbox", "3.eml", MailFrom("07700900999@txtlocal.co.uk", "SMS"))))
                   ' a sent SMS to the same numbers
                   Dim sent = h.Drop("Sent Items", "s.eml", MailFrom("me@acme.example", "Text", recipients:="15551234@txtlocal.co.uk"))
                   ' For sent mail, the billing text quotes the recipient and ends with a colon.
                   Assert.Equal("Filed ACME01 '15551234@txtlocal.co.uk':", Billing(sent))
               End Sub)
    End Sub

    ''' <summary>
    ''' A relationship address files both records when the pair has the same class. For an ORG–CON
    ''' pair only the organisation is filed, whichever side it is on.
    ''' </summary>
    <Fact>
    Public Sub RelationshipsFileBothEndsOfAPairOfOneClassAndTheOrganisationOfAMixedPair()
        Ui.Run(Sub(h)
                   ' The four Relate rows take ids 1 to 4. The last row has no address of its own,
                   ' and the additional address under REL 4 reaches it.
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference) VALUES ('ORG1'); INSERT INTO LocalSalesNames (fldLOReference) VALUES ('ORG2'); " &
                                 "INSERT INTO Contacts (fldLOReference) VALUES ('CON1'); INSERT INTO Contacts (fldLOReference) VALUES ('CON2'); " &
                                 "INSERT INTO Relate (fldFromClass, fldFromID, fldToClass, fldToID, fldConAutofileInhibit, fldConeMail) VALUES ('ORG', 1, 'ORG', 2, 'Y', 'oo@rel.example'); " &
                                 "INSERT INTO Relate (fldFromClass, fldFromID, fldToClass, fldToID, fldConAutofileInhibit, fldConeMail) VALUES ('CON', 1, 'CON', 2, 'Y', 'cc@rel.example'); " &
                                 "INSERT INTO Relate (fldFromClass, fldFromID, fldToClass, fldToID, fldConAutofileInhibit, fldConeMail) VALUES ('CON', 2, 'ORG', 2, 'Y', 'co@rel.example'); " &
                                 "INSERT INTO Relate (fldFromClass, fldFromID, fldToClass, fldToID) VALUES ('ORG', 1, 'CON', 1); " &
                                 "INSERT INTO AdditionalAddresseseMails (fldReccType, fldReccid, fldAF, fldeMail) VALUES ('REL', 4, 'Y', 'oc@rel.example')")
                   h.Start()
                   ' The billing header names only ORG2, but Details gains both ORG1 and ORG2 for
                   ' this mail.
                   Assert.Equal("Filed ORG2 :", Billing(h.Drop("Inbox", "1.eml", MailFrom("oo@rel.example", "a"))))
                   Assert.Equal("Filed CON2 :", Billing(h.Drop("Inbox", "2.eml", MailFrom("cc@rel.example", "b"))))
                   Assert.Equal("Filed ORG2 :", Billing(h.Drop("Inbox", "3.eml", MailFrom("co@rel.example", "c"))))
                   Assert.Equal("Filed ORG1 :", Billing(h.Drop("Inbox", "4.eml", MailFrom("oc@rel.example", "d"))))
                   Dim sent = h.Drop("Sent Items", "s.eml", MailFrom("me@acme.example", "e", recipients:="cc@rel.example"))
                   ' A sent mail writes one billing segment for each end of the pair.
                   Assert.Equal("Filed CON1 'cc@rel.example': Filed CON2 'cc@rel.example':", Billing(sent))
                   ' In order: ORG1 and ORG2 come from oo@, CON1 and CON2 from cc@, and ORG2 from
                   ' the mixed pair. ORG1 comes from the pair reached through the additional
                   ' address, and CON1 and CON2 from the sent mail.
                   Assert.Equal({"ORG1", "ORG2", "CON1", "CON2", "ORG2", "ORG1", "CON1", "CON2"}, Details(h, "Acme"))
               End Sub)
    End Sub

    <Fact>
    Public Sub ReferenceOnlyAndTestModeLimitWhatIsFiled()
        Ui.Run(Sub(h)
                   ' Turns on in-filing, out-filing and reference-only mode, so an address match
                   ' alone is not enough.
                   h.Checkboxes(chkin:=1, chkout:=1, chkrefonly:=1)
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail, fldRoot) VALUES ('ACME01', 'Y', 'buyer@client.example', '@client.example')")
                   h.Start()
                   Dim plain = h.Drop("Inbox", "1.eml", MailFrom("buyer@client.example", "No code"))
                   ' The same sender files once an account code appears in the subject (next
                   ' assertion).
                   Assert.Equal("No matching Ref - Not filed", Billing(plain))
                   Assert.Equal("Filed ACME01 :", Billing(h.Drop("Inbox", "2.eml", MailFrom("buyer@client.example", "Code <ACME01>"))))
                   Dim sent = h.Drop("Sent Items", "s.eml", MailFrom("me@acme.example", "Out", recipients:="buyer@client.example"))
                   ' Sent mail reports a missing reference with its own wording and a trailing
                   ' colon.
                   Assert.Equal("No matching ref found - Not filed:", Billing(sent))
                   ' In test mode the mails are only logged: no headers are written and no Details
                   ' rows are added.
                   h.Check("chkTest").Checked = True
                   Dim test = h.Drop("Inbox", "3.eml", MailFrom("buyer@client.example", "Test <ACME01>"))
                   Dim testSent = h.Drop("Sent Items", "t.eml", MailFrom("me@acme.example", "Out <ACME01>", recipients:="buyer@client.example"))
                   Assert.Null(Billing(test))
                   Assert.Null(Billing(testSent))
                   Assert.Contains("New eMail Received - Test <ACME01>", h.Log())
                   Assert.Contains("Processing Outlook eMail sent to 'buyer@client.example'-Out <ACME01>", h.Log())
                   ' Only the coded mail from before test mode produced a row.
                   Assert.Single(h.Query("Acme", "SELECT * FROM Details"))
               End Sub)
    End Sub

    ''' <summary>
    ''' A mail whose headers repeat one already filed is only tagged "Already Filed". Attachment
    ''' numbers count upward per record.
    ''' </summary>
    <Fact>
    Public Sub MailAlreadyFiledIsOnlyTaggedAndAttachmentsAreNumberedPerRecord()
        Ui.Run(Sub(h)
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('ACME01', 'Y', 'buyer@client.example'); " &
                                 "INSERT INTO EmailExceptions (fldEmail) VALUES ('shared@client.example'); " &
                                 "INSERT INTO Contacts (fldLOReference, fldAutofileInhibit, fldeMail) VALUES ('CON01', 'Y', 'shared@client.example')")
                   h.Start()
                   ' The X-Attachment header lets this mail's Details row carry the ATT status.
                   Dim first = MailFrom("buyer@client.example", "First", "X-Attachment: a.pdf")
                   h.Drop("Inbox", "1.eml", first)
                   ' This reuses the identical header text, Date included, so the second drop is
                   ' recognised as already filed.
                   Assert.Equal("Already Filed ACME01 :", Billing(h.Drop("Inbox", "2.eml", first)))
                   h.Drop("Inbox", "3.eml", MailFrom("buyer@client.example", "Second"))
                   ' a sender on the exceptions list is never already filed
                   Dim sharedMail = MailFrom("shared@client.example", "Shared")
                   h.Drop("Inbox", "4.eml", sharedMail)
                   h.Drop("Inbox", "5.eml", sharedMail)
                   ' Numbers are per record: ORG1 gets 1 and 2, and CON1 starts again at 1.
                   Assert.Equal({"ORG1 1 ATT", "ORG1 2 ", "CON1 1 ", "CON1 2 "},
                                h.Query("Acme", "SELECT fldReccType || fldReccID || ' ' || fldRecRef || ' ' || fldReccStatus FROM Details").Select(Function(r) CStr(r(0))).ToArray())
                   ' ATTACHNOS keeps the last number issued for each record type, here the second
                   ' ORG filing.
                   Assert.Equal("2", CStr(h.Query("Acme", "SELECT fldLastAttNo FROM ATTACHNOS WHERE fldReccType = 'ORG'").Single()(0)))
                   ' The copied message lands in a folder named after the catalog and the record.
                   Assert.True(File.Exists(Path.Combine(h.Root, "atts", "Acme", "ORG-1", "1-2.msg")))
                   ' a sent item filed on an account is not filed there again
                   Dim sent = h.Drop("Sent Items", "s.eml", MailFrom("me@acme.example", "Out", recipients:="buyer@client.example"))
                   Dim again = Path.Combine(h.Root, "store", "Sent Items", "again.eml")
                   ' The filed sent item is copied with its billing header renamed, so the copy
                   ' looks unmarked and must be caught by its EntryID instead.
                   File.WriteAllText(again, File.ReadAllText(sent).Replace("X-BillingInformation", "X-Old"))
                   ' Pump waits for the log line, because the copy is picked up asynchronously.
                   Harness.Pump(Function() h.Log().Contains("Not Filed as already filed on this account - matched on EntryID"))
                   Assert.Contains("Not Filed as already filed on this account - matched on EntryID", h.Log())
                   ' Five rows means the four received filings plus one for the sent item; the
                   ' copy added nothing.
                   Assert.Equal(5, h.Query("Acme", "SELECT * FROM Details").Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub FileAllSendsUnfiledMailToTheEmailManagerUnlessIgnored()
        Ui.Run(Sub(h)
                   ' This stores a control entry for Acme naming user U1. The later assertions
                   ' show it makes unmatched mail go to that user's email manager folder.
                   SaveSetting("Evolution Autofiler", "control", JobTests.ControlKey(h, "Acme"), "U1*User One*0*(none)*True")
                   ' Exclusions work both on a whole domain and on a single address for U1.
                   h.Sql("Acme", "INSERT INTO EmailExclusions (fldEmailDomain, fldUserCode) VALUES ('@spam.example', 'U1'); " &
                                 "INSERT INTO EmailExclusions (fldEmailDomain, fldUserCode) VALUES ('nosy@ok.example', 'U1')")
                   h.Start()
                   Dim inbox = Path.Combine(h.Root, "filer", "Acme", "U1", "IN")
                   Dim first = h.Drop("Inbox", "1.eml", MailFrom("stranger@ok.example", "Quote: new?"))
                   Assert.Equal("No matches - Sent to Email Manager:", Billing(first))
                   Assert.Equal("FILER*0:", Harness.Header(first, "X-Mileage"))
                   h.Drop("Inbox", "2.eml", MailFrom("stranger@ok.example", "Quote: new?"))
                   h.Drop("Inbox", "3.eml", MailFrom("stranger@ok.example", "Quote: new?"))
                   ' Repeated subjects are numbered: the first keeps the bare name, then 1 and 2
                   ' follow. The colon and question mark are removed from the file name.
                   Assert.Equal({"Quote new.msg", "Quote new1.msg", "Quote new2.msg"}, Directory.GetFiles(inbox).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
                   Dim domain = h.Drop("Inbox", "4.eml", MailFrom("anyone@spam.example", "Spam"))
                   Assert.Equal({"Filer Ignored - Domain", "IGNOREDDOMAIN"}, {Billing(domain), Harness.Header(domain, "X-Mileage")})
                   Dim address = h.Drop("Inbox", "5.eml", MailFrom("nosy@ok.example", "Nosy"))
                   Assert.Equal({"Filer Ignored - Email", "IGNOREDEMAIL"}, {Billing(address), Harness.Header(address, "X-Mileage")})
                   ' Ignored senders add no file to the folder, so the count stays at three.
                   Assert.Equal(3, Directory.GetFiles(inbox).Length)
               End Sub)
    End Sub

    ''' <summary>
    ''' A history tag naming a completed entry is processed as new. When the named entry no longer
    ''' exists, the mail is marked for refiling.
    ''' </summary>
    <Fact>
    Public Sub HistoryTagsCompleteOpenEntriesOnlyAndRefileWhenTheEntryIsGone()
        Ui.Run(Sub(h)
                   ' Entry 1 for ORG 1 is already marked complete, with C.
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference) VALUES ('ACME01'); " &
                                 "INSERT INTO Details (fldReccType, fldReccID, fldComplete, fldFilePath) VALUES ('ORG', 1, 'C', 'x.msg')")
                   h.Start()
                   h.Check("chkFull").Checked = True
                   ' Each sent mail has its name as both file name and subject. It carries a prior
                   ' X-Mileage value and goes to an address that matches nothing.
                   Dim sent = Function(name As String, mileage As String) h.Drop("Sent Items", name, MailFrom("me@acme.example", name, "X-Mileage: " & mileage, "x@y.example"))
                   ' completed: forwarded from the history, so filed as new
                   Dim done = sent("done", "EV*Acme*1")
                   Assert.Contains("This is an old mail that has been forwarded from the history - Process as new", h.Log())
                   Assert.Equal("OO*NONE:", Harness.Header(done, "X-Mileage"))
                   ' an invalid company name is not connected to
                   Dim invalid = sent("invalid", "EV*Ac;me*1")
                   Assert.Contains("Cannot connect to Company specified in eMail ! Ac;me", h.Log())
                   Assert.Equal("No match 'x@y.example' - Not filed:", Billing(invalid))
                   ' an entry that is gone by the time it is completed
                   Dim gone = Path.Combine(h.Root, "store", "Sent Items", "done")
                   ' This takes the first sent item through the interop model and points its tag
                   ' at entry 99, which does not exist. The update routine is then called
                   ' directly.
                   Dim item = h.App.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail).Items.Item(1)
                   item.Mileage = "EV*Acme*99"
                   Harness.Invoke(h.Processor, "UpdateLOOutgoingMailMessage", item, "Outlook")
                   Assert.Equal({"REFILE", "Refile"}, {Harness.Header(gone, "X-Mileage"), Billing(gone)})
                   ' The completed entry is left unchanged, and no row is added.
                   Assert.Equal("C", h.Query("Acme", "SELECT fldComplete FROM Details").Single()(0))
               End Sub)
    End Sub

    ''' <summary>
    ''' Catalogs on both servers are searched. A listed company whose database cannot be opened is
    ''' logged and skipped.
    ''' </summary>
    <Fact>
    Public Sub CompaniesOnBothServersAreSearchedAndOneThatCannotBeOpenedIsSkipped()
        Ui.Run(Sub(h)
                   ' Gamma is set up on the second server, reached through h.Other.
                   h.Other.RunScript("Gamma", "INSERT INTO Contacts (fldLOReference, fldAutofileInhibit, fldeMail) VALUES ('GAMMA1', 'Y', 'g@gamma.example')")
                   h.Start()
                   h.Check("chkFull").Checked = True
                   ' This company is added after Start, with a path that no database answers to.
                   h.Sql("LOLicense", "INSERT INTO Companies (fldCompanyName, fldPath) VALUES ('Aardvark', 'Ghost')")
                   Dim file = h.Drop("Inbox", "1.eml", MailFrom("g@gamma.example", "Hi"))
                   Assert.Equal("Filed GAMMA1 :", Billing(file))
                   ' The Details row is written on the server that holds the match.
                   Assert.Equal("CON", h.Query("Gamma", "SELECT fldReccType FROM Details", h.Other).Single()(0))
                   Assert.Contains(h.Log(), Function(l) l.StartsWith("Incoming - Company exists in the Company list but we can't connect to its corresponding database ! ") AndAlso l.Contains("Catalog=Ghost"))
                   ' The connection log shows the unreachable catalog tried first and the
                   ' remaining three still searched in turn.
                   Assert.Equal({"Connecting to Database Ghost", "Connecting to Database Acme", "Connecting to Database Beta", "Connecting to Database Gamma"},
                                h.Log().Where(Function(l) l.StartsWith("Connecting to Database")).ToArray())
               End Sub, other:=True)
    End Sub

    <Fact>
    Public Sub UnfiledSentMailIsNotedPerRecipient()
        Ui.Run(Sub(h)
                   h.Sql("Acme", "INSERT INTO Contacts (fldLOReference, fldAutofileInhibit, fldeMail) VALUES ('C1', 'Y', 'dup@x.example')")
                   h.Sql("Beta", "INSERT INTO Contacts (fldLOReference, fldAutofileInhibit, fldeMail) VALUES ('C2', 'Y', 'dup@x.example')")
                   h.Start()
                   Dim sent = h.Drop("Sent Items", "s.eml", MailFrom("me@acme.example", "Out", recipients:="nobody@x.example, dup@x.example"))
                   ' Each recipient gets its own segment. dup@ is matched in both Acme and Beta,
                   ' so it counts as two matches.
                   Assert.Equal("No match 'nobody@x.example' - Not filed: 2 matches 'dup@x.example' - Not filed:", Billing(sent))
                   Assert.Equal("OO*NONE: OO*NONE*2:", Harness.Header(sent, "X-Mileage"))
                   ' Received mail uses the wording without a quoted address or colon.
                   Assert.Equal("No matches - Not filed", Billing(h.Drop("Inbox", "1.eml", MailFrom("nobody@x.example", "In"))))
               End Sub)
    End Sub

    <Fact>
    Public Sub PickerDisablesFileAllWithoutAnEmailManagerPath()
        Ui.Run(Sub(h)
                   ' Beta loses its email manager path.
                   h.Sql("Beta", "UPDATE Company SET fldEmailFilerPath = NULL")
                   h.Start()
                   Dim enabled As New List(Of Boolean)
                   For Each row In {1, 2}
                       h.Grid("fgControl").Row = row
                       ' Answer handles the picker form when it opens: it records whether
                       ' chkFileAll is enabled and then closes the form.
                       Harness.Answer("frmAutofilerCombo", "Close", Sub(f) enabled.Add(h.Ctl(Of CheckBox)("chkFileAll", f).Enabled))
                       ' Double-clicking each row opens the picker for that row's company.
                       Harness.Invoke(h.Grid("fgControl"), "OnDoubleClick", EventArgs.Empty)
                   Next
                   ' Only the company with a filer path can turn on file-all.
                   Assert.Equal({True, False}, enabled.ToArray())
               End Sub)
    End Sub

    <Fact>
    Public Sub MissingServerDetailsAreReported()
        Ui.Run(Sub(h)
                   ' Clearing the connection mode makes Start report that the server details are
                   ' missing.
                   SaveSetting("Logical Office Evolution", "connSettings", "mode", "")
                   ' The message box is answered OK so that Start can finish.
                   Harness.Answer("MessageBoxForm", "OK")
                   h.Start()
                   Assert.Equal({"Logical Office Outlook Autofiler started !", "Database Server or Connection mode not found !", "please run Logical Office Evolution,", "register the database server details and try again !"},
                                h.Log().ToArray())
                   ' Exactly one SqlException is recorded, and the test expects it in this case.
                   Assert.IsType(Of SqlClient.SqlException)(Ui.Thrown.Single())
               End Sub)
    End Sub

End Class
