' Decides where an incoming mail item is filed by searching every company database for one record
' that matches the message. ProcessIncomingMailMessage first drops messages whose subject carries
' an opt-out tag. It then reads the list of company databases from one or two master databases,
' resolves the sender's address, and builds parameterised queries from an SMS reply number, a
' {event} code, an <account> code, the sender's address and the sender's domain. It runs those
' queries against each database, counting hits and keeping the last hit of each kind, then files
' the mail through FileTheMail for the first kind of search, in the order mobile, event, account,
' email and domain root, whose hits total exactly one. When nothing is filed, it either stamps the
' item with a not-filed marker or hands it to each filer in FileAllList, unless a filer ignores
' the sender's domain or address; MaskConnectionPassword hides passwords in every connection
' string written to the log.
Imports System.IO
Imports System.Net.Mail
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class AutoFilterProcessor
    Implements System.IDisposable

#Region "Public Functions"
    ''' <summary>
    ''' Works on a late-bound mail item, so Subject, BillingInformation, Mileage and Save are
    ''' resolved by name at run time. strSource is only compared with "Outlook" and "Exchange",
    ''' which choose the IO or IX prefix of the not-filed Mileage marker; any other value leaves
    ''' Mileage unset on that path. Every filing branch ends with Exit Sub, so each mail is filed by
    ''' at most one rule, though a relationship match files it against two records.
    ''' </summary>
    Public Sub ProcessIncomingMailMessage(oMailItem As Object, strSource As String)
        Dim strSubject As String
        Dim strEMailSub As String
        Dim strAccountSearchIndividual As String
        Dim strMailSenderRootEmail As String

        Dim strMobile1 As String
        Dim strMobile2 As String

        Dim strEventCodeFull As String

        Dim strEventSearch As String
        Dim strAccountCodeFull As String

        Dim strConnStr As String
        Dim strDatabaseName As String
        Dim intConncount As Integer
        Dim strMobileSearchOrganisation As String
        Dim strMobileSearchIndividual As String
        Dim strMobileSearchOrganisation1 As String
        Dim strMobileSearchIndividual1 As String
        Dim strRelationshipMobileSearchOrganisation As String
        Dim strRelationshipMobileSearchOrganisation1 As String

        Dim strMobileSearchOrganisationRef As String
        Dim strMobileSearchOrganisationConnStr As String
        Dim strMobileSearchIndividualRef As String
        Dim strMobileSearchIndividualConnStr As String

        Dim strRelationshipConnStr As String
        Dim strRelationshipFromClass As String
        Dim strRelationshipFromID As String
        Dim strRelationshipToClass As String
        Dim strRelationshipToID As String

        Dim intEventMatchRef As Integer
        Dim strEventMatchRecctype As String
        Dim strEventMatchID As String
        Dim intEventMatchType As Integer
        Dim strEventMatchUser As String
        Dim strEventMatchConnStr As String
        Dim strAccountSearch As String

        Dim strAccountMatchRefOrganisation As String
        Dim strAccountMatchRefIndividual As String

        Dim strAccountMatchConnStrOrganisation As String
        Dim strAccountMatchConnStrIndividual As String

        Dim strEmailSearchOrganisation As String
        Dim strEmailSearchIndividual As String
        Dim strEmailSearchOrganisation1 As String
        Dim strRelationshipEmailSearchOrganisation As String
        Dim strEmailSearchIndividual1 As String
        Dim strRelationshipEmailSearchOrganisation1 As String
        Dim strEmailSearchRoot As String


        Dim strEmailSearchOrganisationRef As String
        Dim strEmailSearchOrganisationConnStr As String

        Dim strEmailSearchIndividualRef As String
        Dim strEmailSearchIndividualConnStr As String

        Dim strRootSearchOrganisationRef As String
        Dim strRootSearchOrganisationConnStr As String

        ' All hit counters are locals that start at zero on each call and add up across every
        ' company database, so "exactly one match" means one row in the whole set of databases,
        ' not one row per database.
        Dim intMobileSearchCountOrganisation As Integer
        Dim intMobileSearchCountIndividual As Integer
        Dim intMobileSearchCountRelationship As Integer

        Dim intEventMatchCounter As Integer

        Dim intAccountSearchCountOrganisation As Integer
        Dim intAccountSearchCountIndividual As Integer

        Dim intEMailSearchCountOrganisation As Integer
        Dim intEMailSearchCountIndividual As Integer
        Dim intEMailSearchCountRelationship As Integer
        Dim intRootSearchCounter As Integer

        ' Every address handled below is kept wrapped in single quotes; the email queries strip
        ' them again with Mid(…, 2, Len − 2), and the root query drops only the trailing one.
        Dim strSenderAddress As String = "''"

        strEMailSub = UCase(oMailItem.subject)

        ' UCase makes the tag test case-insensitive, so "[Personal]" is skipped as well. These
        ' three tag checks end processing before any database is opened, so such mail is left
        ' without any billing or mileage marker.
        If InStr(strEMailSub, "[PERSONAL]") <> 0 Then
            If boolFullDetails Then MainForm.fgLog.AddItem("Mail Ignored [PERSONAL] - " & oMailItem.Subject)
            Exit Sub
        End If

        strEMailSub = UCase(oMailItem.subject)

        If InStr(strEMailSub, "[DO NOT FILE]") <> 0 Then
            If boolFullDetails Then MainForm.fgLog.AddItem("Mail Ignored [DO NOT FILE] - " & oMailItem.Subject)
            Exit Sub
        End If

        strEMailSub = UCase(oMailItem.subject)

        If InStr(strEMailSub, "[PRIVATE]") <> 0 Then
            If boolFullDetails Then MainForm.fgLog.AddItem("Mail Ignored [PRIVATE] - " & oMailItem.Subject)
            Exit Sub
        End If

        ' Only runs in full-detail logging mode; both master connection strings pass through
        ' MaskConnectionPassword so no password reaches the log list.
        If boolFullDetails Then
            MainForm.fgLog.AddItem("LOLicense Connection Strings - " & MaskConnectionPassword(lplCnnStr))

            If lplCnnStrOther <> "" Then
                MainForm.fgLog.AddItem("LOLicense Connection Strings - " & MaskConnectionPassword(lplCnnStrOther))
            End If

        End If

        ' Declared with upper bound 1, so slots 0 and 1 exist from the start. Each company row is
        ' written at the current upper bound before the array grows by one, so entries fill slots
        ' 1..n and one empty slot stays at the end. For example, two companies leave slots 0 to 3,
        ' with entries in 1 and 2 and nothing in 0 or 3.
        Dim arstrLOEventSearchList(1) As String

        ' The same query is used for both master databases; ordering by company name sets the
        ' order in which databases are later searched, and that order decides which hit is kept
        ' when a counter goes above one.
        Dim queryString = _
"SELECT * FROM Companies order by fldCompanyName"

        Using connection As New SqlConnection(lplCnnStr)
            connection.Open()

            Using command As New SqlCommand(queryString, connection)

                ' Execute the query
                Using reader = command.ExecuteReader()

                    ' Collect the connection string of each company database
                    While reader.Read
                        ' The logged string is built the same way as the stored one, a server
                        ' prefix plus the row's fldPath plus the MARS switch, but masked first.
                        If boolFullDetails Then MainForm.fgLog.AddItem("Loading Connection Strings - " & MaskConnectionPassword(cnnSTRServer & reader("fldPath") & ";MultipleActiveResultSets=true") & " - " & oMailItem.Subject)
                        ' Writes into the empty last slot and then grows the array with ReDim
                        ' Preserve, which keeps the invariant that the final slot is always
                        ' unused; the search loop depends on this by stopping one short of UBound.
                        arstrLOEventSearchList(UBound(arstrLOEventSearchList, 1)) = cnnSTRServer & reader("fldPath") & ";MultipleActiveResultSets=true"
                        ReDim Preserve arstrLOEventSearchList(UBound(arstrLOEventSearchList, 1) + 1)
                    End While
                End Using
            End Using
        End Using

        ' The second master database is optional; its company paths are prefixed with
        ' cnnSTROtherServer instead of cnnSTRServer and are appended after all main entries, so
        ' they are searched last.
        If lplCnnStrOther <> "" Then
            Using connection As New SqlConnection(lplCnnStrOther)
                connection.Open()

                Using command As New SqlCommand(queryString, connection)

                    ' Execute the query
                    Using reader = command.ExecuteReader()

                        ' Collect the connection string of each company database
                        While reader.Read
                            If boolFullDetails Then MainForm.fgLog.AddItem("Loading Connection Strings - " & MaskConnectionPassword(cnnSTROtherServer & reader("fldPath") & ";MultipleActiveResultSets=true") & " - " & oMailItem.Subject)
                            arstrLOEventSearchList(UBound(arstrLOEventSearchList, 1)) = cnnSTROtherServer & reader("fldPath") & ";MultipleActiveResultSets=true"
                            ReDim Preserve arstrLOEventSearchList(UBound(arstrLOEventSearchList, 1) + 1)
                        End While
                    End Using
                End Using
            End Using
        End If


        strSubject = oMailItem.subject
        Try
            If boolFullDetails Then MainForm.fgLog.AddItem("Loading Redemption to resolve senders address")

            strSenderAddress = R_GetSenderAddress(oMailItem)

            strSenderAddress = "'" & strSenderAddress & "'"

            If boolFullDetails Then MainForm.fgLog.AddItem("Senders address resolved - " & strSenderAddress)

            ' The MAPI cleanup only runs after a successful lookup, because any exception in the
            ' block above jumps straight to Catch.
            CreateObject("Redemption.MAPIUtils").Cleanup()

            If boolFullDetails Then MainForm.fgLog.AddItem("Redemption MAPI Cleanup complete")

        Catch
            ' A failed lookup is only logged, and processing goes on with whatever strSenderAddress
            ' holds: the quoted empty address it starts with when the lookup itself failed.
            If boolFullDetails Then MainForm.fgLog.AddItem("Error resolving sender - " & Err.Description)
        End Try

        If strSenderAddress.Contains("@") Then
            strMailSenderRootEmail = Mid(strSenderAddress, InStr(strSenderAddress, "@"))
        Else
            strMailSenderRootEmail = strSenderAddress
        End If

        '*****************************************************************************
        'SMS Reply Inspect

        If boolFullDetails Then MainForm.fgLog.AddItem("Inspecting eMail for SMS Reply")

        ' All six mobile queries are reset to empty, so the per-database checks that test them for
        ' "" skip every mobile search unless the sender is recognised as an SMS reply below.
        strMobileSearchOrganisation = ""
        strMobileSearchIndividual = ""
        strRelationshipMobileSearchOrganisation = ""
        strMobileSearchOrganisation1 = ""
        strMobileSearchIndividual1 = ""
        strRelationshipMobileSearchOrganisation1 = ""

        If InStr(strSenderAddress, "txtlocal.co.uk") <> 0 Then

            'the email is an sms response email

            strMobile1 = Mid(strSenderAddress, 2, InStr(strSenderAddress, "@") - 2)


            ' A number in the 447 international form also gets a national variant, with "44"
            ' replaced by a leading "0": 447123456789 becomes 07123456789. Any other prefix leaves
            ' the second number empty and only the first is searched.
            If Mid(strMobile1, 1, 3) = "447" Then
                strMobile2 = "0" & Mid(strMobile1, 3)
            Else
                strMobile2 = ""
            End If

            ' The log line shows both candidate numbers; when there is no national variant the
            ' second appears as an empty string.
            If boolFullDetails Then MainForm.fgLog.AddItem("Will look for Mobile - " & strMobile1 & " or " & strMobile2 & " - " & oMailItem.Subject)

            ' Two sets of six queries differ only in whether @Mobile2 is tested. The commands
            ' below always add @Mobile2, and it is simply unused by the one-number set.
            If strMobile2 = "" Then
                ' Every mobile and email search requires the record's autofile flag to be 'Y'
                ' (fldAutofileInhibit, fldConAutofileInhibit or fldAF); records without it are
                ' never matched. The three "1" queries search the additional addresses table by
                ' record type ORG, CON or REL.
                strMobileSearchOrganisation = "Select * from LocalSalesNames where fldAutofileInhibit = 'Y' and fldMobile = @Mobile1"
                strMobileSearchIndividual = "Select * from Contacts where fldAutofileInhibit = 'Y' and fldMobile = @Mobile1"
                strRelationshipMobileSearchOrganisation = "Select * from Relate where fldConAutofileInhibit = 'Y' and fldConMobile = @Mobile1"
                strMobileSearchOrganisation1 = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'ORG' and fldMobile = @Mobile1"
                strMobileSearchIndividual1 = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'CON'and fldMobile = @Mobile1"
                ' REL rows in the additional addresses table are joined to Relate through
                ' fldReccid = fldReference, so this query returns the relationship's own from/to
                ' columns, just as the main Relate query does.
                strRelationshipMobileSearchOrganisation1 = "Select r.* from AdditionalAddresseseMails a inner join Relate r on a.fldReccid = r.fldReference  where a.fldAF = 'Y' and a.fldReccType = 'REL'and a.fldMobile = @Mobile1"

            Else
                strMobileSearchOrganisation = "Select * from LocalSalesNames where fldAutofileInhibit = 'Y' and (fldMobile = @Mobile1 or fldMobile = @Mobile2)"
                strMobileSearchIndividual = "Select * from Contacts where fldAutofileInhibit = 'Y' and (fldMobile = @Mobile1 or fldMobile = @Mobile2)"
                strRelationshipMobileSearchOrganisation = "Select * from Relate where fldConAutofileInhibit = 'Y' and (fldConMobile = @Mobile1 or fldConMobile = @Mobile2)"
                strMobileSearchOrganisation1 = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'ORG' and (fldMobile = @Mobile1 or fldMobile = @Mobile2)"
                strMobileSearchIndividual1 = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'CON'and (fldMobile = @Mobile1 or fldMobile = @Mobile2)"
                strRelationshipMobileSearchOrganisation1 = "Select r.* from AdditionalAddresseseMails a inner join Relate r on a.fldReccid = r.fldReference  where a.fldAF = 'Y' and a.fldReccType = 'REL'and (a.fldMobile = @Mobile1 or fldMobile = @Mobile2)"

            End If
        End If

        '*****************************************************************************
        'Event Code Inspect

        If boolFullDetails Then MainForm.fgLog.AddItem("Inspecting eMail for Event Code")

        ' An empty strEventSearch tells the per-database loop to skip the event query, so the
        ' event search runs only when the subject holds a braced code.
        strEventSearch = ""
        strEventCodeFull = strSubject

        ' The event code is the text between the first "{" and the first "}" after it in the
        ' subject, so "Booking {EV12} confirmed" gives EV12. Both braces must be present, in that
        ' order, for the search to run.
        If InStr(1, strEventCodeFull, "{") <> 0 And InStr(InStr(1, strEventCodeFull, "{") + 1, strEventCodeFull, "}") <> 0 Then

            ' Start is one past the "{"; length is the "}" position minus the "{" position minus
            ' one. Empty braces "{}" give a length of 0, so the search still runs with an empty
            ' event reference.
            strEventCodeFull = Mid(strEventCodeFull, InStr(1, strEventCodeFull, "{") + 1, InStr(InStr(1, strEventCodeFull, "{") + 1, strEventCodeFull, "}") - InStr(1, strEventCodeFull, "{") - 1)
            If boolFullDetails Then MainForm.fgLog.AddItem("Will look for Event - " & strEventCodeFull & " - " & oMailItem.Subject)

            ' Event codes are matched against the events table's fldManref column; a hit supplies
            ' the owner type, owner id, event reference, type and user used for filing and for the
            ' optional action.
            strEventSearch = "Select * from EvEvents Where fldManref = @EventRef"

        End If

        '*****************************************************************************
        'Account Code Inspect

        If boolFullDetails Then MainForm.fgLog.AddItem("Inspecting eMail for Account Code")

        ' Both account queries stay empty unless the subject holds an angle-bracketed code, which
        ' keeps the account searches off for ordinary mail.
        strAccountSearch = ""
        strAccountSearchIndividual = ""
        strAccountCodeFull = strSubject


        ' Same pattern as the event code but with "<" and ">": "Invoice <AC100> due" gives AC100.
        ' Both markers must be present in that order; "<>" yields an empty code that is still
        ' searched.
        If InStr(1, strAccountCodeFull, "<") <> 0 And InStr(InStr(1, strAccountCodeFull, "<") + 1, strAccountCodeFull, ">") <> 0 Then

            strAccountCodeFull = Mid(strAccountCodeFull, InStr(1, strAccountCodeFull, "<") + 1, InStr(InStr(1, strAccountCodeFull, "<") + 1, strAccountCodeFull, ">") - InStr(1, strAccountCodeFull, "<") - 1)
            If boolFullDetails Then MainForm.fgLog.AddItem("Will look for Account - " & strAccountCodeFull & " - " & oMailItem.Subject)


            ' The account code is looked up in the same fldLOreference column of both the
            ' organisation and the individual tables, and the two hit counts are later added
            ' together.
            strAccountSearch = "Select * from LocalSalesNames where fldLOreference = @AccountRef"
            strAccountSearchIndividual = "Select * from Contacts where fldLOreference = @AccountRef"

        End If

        ' When the reference-only option is ticked, the email and domain-root queries are never
        ' built; the loop below checks the same option before running them, so the strings are
        ' never used while empty.
        If MainForm.chkRefOnly.Checked = False Then

            If boolFullDetails Then MainForm.fgLog.AddItem("Building other queries")

            ' The organisation query compares the full address with fldRooteMail, while the
            ' individual and relationship queries use their own email columns.
            strEmailSearchOrganisation = "Select * from LocalSalesNames where fldAutofileInhibit = 'Y' and fldRooteMail = @Email"
            strEmailSearchIndividual = "Select * from Contacts where fldAutofileInhibit = 'Y' and fldeMail = @Email"
            strRelationshipEmailSearchOrganisation = "Select * from Relate where fldConAutofileInhibit = 'Y' and fldConeMail = @Email"

            strEmailSearchOrganisation1 = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'ORG' and fldeMail = @Email"
            strEmailSearchIndividual1 = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'CON' and fldeMail = @Email"
            strRelationshipEmailSearchOrganisation1 = "Select r.* from AdditionalAddresseseMails a inner join Relate r on a.fldReccid = r.fldReference where a.fldAF = 'Y' and a.fldReccType = 'REL' and a.fldeMail = @Email"

            ' Matches the sender's domain, such as @b.com, against fldRoot; it is the last rule
            ' tried and files the mail differently from the other rules.
            strEmailSearchRoot = "Select * from LocalSalesNames where fldRoot = @Root"

        End If


        ' Starts at 1 and ends before UBound because slot 0 and the final slot of the list are
        ' never filled; with no companies at all, the list has upper bound 1 and the loop body
        ' never runs.
        For intConncount = 1 To UBound(arstrLOEventSearchList) - 1

            strConnStr = arstrLOEventSearchList(intConncount)

            ' The database name is only used in log messages; the connection string itself is what
            ' each match remembers for filing.
            strDatabaseName = GetDatabaseName(strConnStr)

            If boolFullDetails Then MainForm.fgLog.AddItem("Connecting to Database " & strDatabaseName)

            ' Each database has its own Try, so a database that can't be opened or queried is
            ' logged and skipped while the remaining databases are still searched. Counts already
            ' added for that database before the failure are kept, and an exception part-way
            ' through skips only that database's remaining queries.
            Try
                Using connection As New SqlConnection(strConnStr)
                    connection.Open()

                    ' The main and additional-address organisation mobile queries are always set
                    ' together, so one guard covers both.
                    If strMobileSearchOrganisation <> "" Then

                        If boolFullDetails Then MainForm.fgLog.AddItem("Querying for Mobile")

                        Using command As New SqlCommand(strMobileSearchOrganisation, connection)
                            command.Parameters.AddWithValue("@Mobile1", strMobile1)
                            command.Parameters.AddWithValue("@Mobile2", strMobile2)
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    ' Each row adds one to the count and overwrites the stored
                                    ' reference and connection string, so after all databases the
                                    ' variables hold the last hit; they are only used when the
                                    ' total is exactly one.
                                    intMobileSearchCountOrganisation = intMobileSearchCountOrganisation + 1
                                    strMobileSearchOrganisationRef = reader("fldReference")
                                    strMobileSearchOrganisationConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Mobile found on main Organisation record reference " & strMobileSearchOrganisationRef & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                        Using command As New SqlCommand(strMobileSearchOrganisation1, connection)
                            command.Parameters.AddWithValue("@Mobile1", strMobile1)
                            command.Parameters.AddWithValue("@Mobile2", strMobile2)
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intMobileSearchCountOrganisation = intMobileSearchCountOrganisation + 1
                                    ' Additional-address rows return fldReccid instead of
                                    ' fldReference, and that value is what is filed against,
                                    ' matching how the REL query joins fldReccid to
                                    ' Relate.fldReference.
                                    strMobileSearchOrganisationRef = reader("fldReccid")
                                    strMobileSearchOrganisationConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Mobile found on Organisation additional address record reference " & strMobileSearchOrganisationRef & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                    End If


                    ' Individual mobile hits, from main Contacts rows and additional-address CON
                    ' rows, share one counter and one pair of result variables.
                    If strMobileSearchIndividual <> "" Then
                        Using command As New SqlCommand(strMobileSearchIndividual, connection)
                            command.Parameters.AddWithValue("@Mobile1", strMobile1)
                            command.Parameters.AddWithValue("@Mobile2", strMobile2)
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intMobileSearchCountIndividual = intMobileSearchCountIndividual + 1
                                    strMobileSearchIndividualRef = reader("fldReference")
                                    strMobileSearchIndividualConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Mobile found on main Individual record reference " & strMobileSearchIndividualRef & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                        Using command As New SqlCommand(strMobileSearchIndividual1, connection)
                            command.Parameters.AddWithValue("@Mobile1", strMobile1)
                            command.Parameters.AddWithValue("@Mobile2", strMobile2)
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intMobileSearchCountIndividual = intMobileSearchCountIndividual + 1
                                    strMobileSearchIndividualRef = reader("fldReccid")
                                    strMobileSearchIndividualConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Mobile found on Individual additional address record reference " & strMobileSearchIndividualRef & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                    End If

                    ' A relationship hit stores both ends, class and id, so the filing step can
                    ' decide which record or records to file against.
                    If strRelationshipMobileSearchOrganisation <> "" Then

                        Using command As New SqlCommand(strRelationshipMobileSearchOrganisation, connection)
                            command.Parameters.AddWithValue("@Mobile1", strMobile1)
                            command.Parameters.AddWithValue("@Mobile2", strMobile2)
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intMobileSearchCountRelationship = intMobileSearchCountRelationship + 1
                                    ' The relationship variables are shared by the mobile and
                                    ' email relationship searches, so at filing time they hold the
                                    ' last relationship row read by either search in any database.
                                    strRelationshipFromClass = reader("fldFromClass")
                                    strRelationshipFromID = reader("fldFromID")
                                    strRelationshipToClass = reader("fldToClass")
                                    strRelationshipToID = reader("fldToID")
                                    strRelationshipConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Mobile found on main relationship record between reference " & strRelationshipFromClass & "/" & strRelationshipFromID & " & " & strRelationshipToClass & "/" & strRelationshipToID & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                    End If

                    ' Guarded separately from the main relationship query, although both strings
                    ' are set or cleared together above.
                    If strRelationshipMobileSearchOrganisation1 <> "" Then

                        Using command As New SqlCommand(strRelationshipMobileSearchOrganisation1, connection)
                            command.Parameters.AddWithValue("@Mobile1", strMobile1)
                            command.Parameters.AddWithValue("@Mobile2", strMobile2)
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intMobileSearchCountRelationship = intMobileSearchCountRelationship + 1
                                    strRelationshipFromClass = reader("fldFromClass")
                                    strRelationshipFromID = reader("fldFromID")
                                    strRelationshipToClass = reader("fldToClass")
                                    strRelationshipToID = reader("fldToID")
                                    strRelationshipConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Mobile found on relationship additonal address record between reference " & strRelationshipFromClass & "/" & strRelationshipFromID & " & " & strRelationshipToClass & "/" & strRelationshipToID & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                    End If

                    ' Runs only when a braced code was found in the subject; the code is passed as
                    ' a parameter, not joined into the SQL text.
                    If strEventSearch <> "" Then

                        If boolFullDetails Then MainForm.fgLog.AddItem("Querying for Event Ref")

                        Using command As New SqlCommand(strEventSearch, connection)
                            command.Parameters.AddWithValue("@EventRef", strEventCodeFull)
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intEventMatchCounter = intEventMatchCounter + 1
                                    ' The event row's reference and type go into Integer variables
                                    ' and the rest into strings; all are passed unchanged to
                                    ' FileTheMail and, if enabled, CreateAction.
                                    intEventMatchRef = reader("fldReference")
                                    strEventMatchRecctype = reader("fldRecctype")
                                    strEventMatchID = reader("fldReccid")
                                    intEventMatchType = reader("fldType")
                                    strEventMatchUser = reader("fldUser")
                                    strEventMatchConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Event Ref found on reference " & intEventMatchRef & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                    End If

                    ' Organisation and individual account hits have separate counters and
                    ' variables, but their sum decides whether the account rule files the mail.
                    If strAccountSearch <> "" Then

                        If boolFullDetails Then MainForm.fgLog.AddItem("Querying for Account Code")

                        Using command As New SqlCommand(strAccountSearch, connection)
                            ' The code between the angle brackets is bound as @AccountRef, so
                            ' brackets or quotes in the subject can't alter the query text.
                            command.Parameters.AddWithValue("@AccountRef", strAccountCodeFull)
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intAccountSearchCountOrganisation = intAccountSearchCountOrganisation + 1
                                    strAccountMatchRefOrganisation = reader("fldReference")
                                    strAccountMatchConnStrOrganisation = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Account code found on organisation reference " & strAccountMatchRefOrganisation & " in database " & strDatabaseName)
                                End While

                            End Using
                        End Using

                    End If


                    If strAccountSearchIndividual <> "" Then

                        Using command As New SqlCommand(strAccountSearchIndividual, connection)
                            command.Parameters.AddWithValue("@AccountRef", strAccountCodeFull)
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intAccountSearchCountIndividual = intAccountSearchCountIndividual + 1
                                    strAccountMatchRefIndividual = reader("fldReference")
                                    strAccountMatchConnStrIndividual = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Account code found on individual reference " & strAccountMatchRefIndividual & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                    End If

                    ' Rechecks the same option used when building the email queries, so these
                    ' commands never run with the empty strings left when the option is ticked.
                    If MainForm.chkRefOnly.Checked = False Then

                        If boolFullDetails Then MainForm.fgLog.AddItem("Querying for eMails")

                        Using command As New SqlCommand(strEmailSearchOrganisation, connection)
                            command.Parameters.AddWithValue("@Email", Mid(strSenderAddress, 2, Len(strSenderAddress) - 2))
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intEMailSearchCountOrganisation = intEMailSearchCountOrganisation + 1
                                    strEmailSearchOrganisationRef = reader("fldReference")
                                    strEmailSearchOrganisationConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Email found on main Organisation record reference " & strEmailSearchOrganisationRef & " in database " & strDatabaseName)

                                End While
                            End Using
                        End Using

                        ' Additional-address organisation email hits add to the same counter as
                        ' main organisation hits, so a sender found on both an organisation and
                        ' its extra address counts as two matches.
                        Using command As New SqlCommand(strEmailSearchOrganisation1, connection)
                            command.Parameters.AddWithValue("@Email", Mid(strSenderAddress, 2, Len(strSenderAddress) - 2))
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intEMailSearchCountOrganisation = intEMailSearchCountOrganisation + 1
                                    strEmailSearchOrganisationRef = reader("fldReccid")
                                    strEmailSearchOrganisationConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Email found on Organisation additional address record reference " & strEmailSearchOrganisationRef & " in database " & strDatabaseName)

                                End While
                            End Using
                        End Using

                        Using command As New SqlCommand(strEmailSearchIndividual, connection)
                            command.Parameters.AddWithValue("@Email", Mid(strSenderAddress, 2, Len(strSenderAddress) - 2))
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intEMailSearchCountIndividual = intEMailSearchCountIndividual + 1
                                    strEmailSearchIndividualRef = reader("fldReference")
                                    strEmailSearchIndividualConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Email found on main Individual record reference " & strEmailSearchIndividualRef & " in database " & strDatabaseName)

                                End While
                            End Using
                        End Using

                        Using command As New SqlCommand(strEmailSearchIndividual1, connection)
                            command.Parameters.AddWithValue("@Email", Mid(strSenderAddress, 2, Len(strSenderAddress) - 2))
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intEMailSearchCountIndividual = intEMailSearchCountIndividual + 1
                                    strEmailSearchIndividualRef = reader("fldReccid")
                                    strEmailSearchIndividualConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Email found on Individual additional address record reference " & strEmailSearchIndividualRef & " in database " & strDatabaseName)

                                End While
                            End Using
                        End Using

                        ' Unlike the other readers, this one sets the connection string before
                        ' reading the columns; the effect on the stored values is the same.
                        Using command As New SqlCommand(strRelationshipEmailSearchOrganisation, connection)
                            command.Parameters.AddWithValue("@Email", Mid(strSenderAddress, 2, Len(strSenderAddress) - 2))
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intEMailSearchCountRelationship = intEMailSearchCountRelationship + 1
                                    strRelationshipConnStr = strConnStr
                                    strRelationshipFromClass = reader("fldFromClass")
                                    strRelationshipFromID = reader("fldFromID")
                                    strRelationshipToClass = reader("fldToClass")
                                    strRelationshipToID = reader("fldToID")
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Email found on main relationship record between reference " & strRelationshipFromClass & "/" & strRelationshipFromID & " & " & strRelationshipToClass & "/" & strRelationshipToID & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                        Using command As New SqlCommand(strRelationshipEmailSearchOrganisation1, connection)
                            command.Parameters.AddWithValue("@Email", Mid(strSenderAddress, 2, Len(strSenderAddress) - 2))
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intEMailSearchCountRelationship = intEMailSearchCountRelationship + 1
                                    strRelationshipConnStr = strConnStr
                                    strRelationshipFromClass = reader("fldFromClass")
                                    strRelationshipFromID = reader("fldFromID")
                                    strRelationshipToClass = reader("fldToClass")
                                    strRelationshipToID = reader("fldToID")
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Email found on relationship additonal address record between reference " & strRelationshipFromClass & "/" & strRelationshipFromID & " & " & strRelationshipToClass & "/" & strRelationshipToID & " in database " & strDatabaseName)
                                End While
                            End Using
                        End Using

                        ' The root search always runs alongside the email searches, but its result
                        ' is only used when no earlier rule has filed the mail.
                        Using command As New SqlCommand(strEmailSearchRoot, connection)
                            ' Drops only the trailing quote from the root: @b.com' gives @b.com.
                            ' When the sender had no "@", the root '' becomes a single quote.
                            command.Parameters.AddWithValue("@Root", Mid(strMailSenderRootEmail, 1, Len(strMailSenderRootEmail) - 1))
                            Using reader = command.ExecuteReader()
                                While reader.Read
                                    intRootSearchCounter = intRootSearchCounter + 1
                                    strRootSearchOrganisationRef = reader("fldReference")
                                    strRootSearchOrganisationConnStr = strConnStr
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Root found on main Organisation record reference " & strRootSearchOrganisationRef & " in database " & strDatabaseName)

                                End While
                            End Using
                        End Using

                    End If

                End Using

            Catch
                ' The log reports the company as listed but unreachable; any failure inside the
                ' Try, including a query error, produces this same message.
                If boolFullDetails Then MainForm.fgLog.AddItem("Incoming - Company exists in the Company list but we can't connect to its corresponding database ! " & MaskConnectionPassword(strConnStr))
            End Try

        Next

        If boolFullDetails Then MainForm.fgLog.AddItem("Finished Queries")

        ' The mobile rule fires only when organisation, individual and relationship mobile hits
        ' total exactly one; two or more mobile hits fall through to the event rule.
        If intMobileSearchCountOrganisation + intMobileSearchCountIndividual + intMobileSearchCountRelationship = 1 Then

            'Mobile Matches

            If intMobileSearchCountOrganisation = 1 Then

                ' With a total of one, exactly one of the three counters is 1, so the checks below
                ' pick the single matching kind.
                If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Organisation Mobile Match found - " & oMailItem.Subject)

                ' Files against the organisation reference kept from the single mobile hit, with
                ' zero event reference and type, in the IN direction.
                FileTheMail(oMailItem, "ORG", strMobileSearchOrganisationConnStr, strMobileSearchOrganisationRef, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)
                Exit Sub

            End If

            If intMobileSearchCountIndividual = 1 Then

                If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Individual Mobile Match found - " & oMailItem.Subject)

                FileTheMail(oMailItem, "CON", strMobileSearchIndividualConnStr, strMobileSearchIndividualRef, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)
                Exit Sub

            End If


            ' Relationship hits are filed according to the classes at both ends; a relationship
            ' between two records of the same class files the mail against both.
            If intMobileSearchCountRelationship = 1 Then

                ' If the classes are neither ORG nor CON in the combination tested, no branch
                ' runs, the mail isn't filed here and processing carries on to the event rule.
                If strRelationshipFromClass = "ORG" Then

                    If strRelationshipToClass = "ORG" Then
                        If boolFullDetails Then MainForm.fgLog.AddItem("Double Filing - 1 Relationship Organisation to Organisation Mobile Match found - " & oMailItem.Subject)

                        FileTheMail(oMailItem, "ORG", strRelationshipConnStr, strRelationshipFromID, 0, 0, "N", "OUT", "", "", "", strSenderAddress, False)
                        FileTheMail(oMailItem, "ORG", strRelationshipConnStr, strRelationshipToID, 0, 0, "N", "OUT", "", "", "", strSenderAddress, False)

                        Exit Sub
                    End If

                    If strRelationshipToClass = "CON" Then
                        If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Relationship Organisation to Individual Mobile Match found - " & oMailItem.Subject)

                        ' For an organisation-to-individual relationship, only the organisation
                        ' end (the From id) is filed against.
                        FileTheMail(oMailItem, "ORG", strRelationshipConnStr, strRelationshipFromID, 0, 0, "N", "OUT", "", "", "", strSenderAddress, False)

                        Exit Sub
                    End If

                End If

                If strRelationshipFromClass = "CON" Then

                    If strRelationshipToClass = "CON" Then
                        If boolFullDetails Then MainForm.fgLog.AddItem("Double Filing - 1 Relationship Individual to Individual Mobile Match found - " & oMailItem.Subject)

                        FileTheMail(oMailItem, "CON", strRelationshipConnStr, strRelationshipFromID, 0, 0, "N", "OUT", "", "", "", strSenderAddress, False)
                        FileTheMail(oMailItem, "CON", strRelationshipConnStr, strRelationshipToID, 0, 0, "N", "OUT", "", "", "", strSenderAddress, False)

                        Exit Sub
                    End If

                    If strRelationshipToClass = "ORG" Then
                        If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Relationship Individual to Organisation eMail Mobile found - " & oMailItem.Subject)

                        ' For an individual-to-organisation relationship, only the organisation
                        ' end is used, here the To id, so mixed relationships always file against
                        ' the organisation.
                        FileTheMail(oMailItem, "ORG", strRelationshipConnStr, strRelationshipToID, 0, 0, "N", "OUT", "", "", "", strSenderAddress, False)
                        Exit Sub
                    End If

                End If

            End If


        End If

        ' The event rule is reached only when the mobile rule has not filed the mail; like the
        ' others, it needs exactly one event row across all databases.
        If intEventMatchCounter = 1 Then

            If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Event Match found - " & oMailItem.Subject)

            ' mintDetailID is class-level state, so it is cleared before filing so that no value
            ' left by an earlier message remains when FileTheMail runs.
            mintDetailID = 0
            ' Unlike the other rules, the record type, owner id, event reference and event type
            ' all come from the matched event row, not from fixed values.
            FileTheMail(oMailItem, strEventMatchRecctype, strEventMatchConnStr, strEventMatchID, intEventMatchRef, intEventMatchType, "N", "IN", "", "", "", strSenderAddress, False)

            ' An action is created only when the option is ticked, and only after filing, using
            ' the event's user and the same identifiers passed to FileTheMail.
            If MainForm.chkAction.Checked = True Then
                CreateAction(oMailItem, strEventMatchUser, strEventMatchRecctype, strEventMatchConnStr, strEventMatchID, intEventMatchRef, intEventMatchType)
            End If

            Exit Sub

        End If


        ' Account hits from organisations and individuals are summed, so one organisation hit plus
        ' one individual hit for the same code files nothing under this rule.
        If intAccountSearchCountOrganisation + intAccountSearchCountIndividual = 1 Then

            'Account Matches

            If intAccountSearchCountOrganisation = 1 Then

                If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Organisation Account Match found - " & oMailItem.Subject)

                FileTheMail(oMailItem, "ORG", strAccountMatchConnStrOrganisation, strAccountMatchRefOrganisation, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)
                Exit Sub

            End If

            If intAccountSearchCountIndividual = 1 Then

                If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Individual Account Match found - " & oMailItem.Subject)

                FileTheMail(oMailItem, "CON", strAccountMatchConnStrIndividual, strAccountMatchRefIndividual, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)

                Exit Sub

            End If

        End If

        'eMail Matches

        If intEMailSearchCountOrganisation + intEMailSearchCountIndividual + intEMailSearchCountRelationship = 1 Then

            ' The email rule follows the same pattern as the mobile rule: a total of exactly one
            ' across organisation, individual and relationship hits, with relationships filed
            ' against both ends or only the organisation end.
            If intEMailSearchCountOrganisation = 1 Then

                If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Organisation eMail Match found - " & oMailItem.Subject)

                FileTheMail(oMailItem, "ORG", strEmailSearchOrganisationConnStr, strEmailSearchOrganisationRef, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)
                Exit Sub

            End If

            If intEMailSearchCountIndividual = 1 Then

                If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Individual eMail Match found - " & oMailItem.Subject)

                FileTheMail(oMailItem, "CON", strEmailSearchIndividualConnStr, strEmailSearchIndividualRef, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)
                Exit Sub

            End If


            If intEMailSearchCountRelationship = 1 Then

                If strRelationshipFromClass = "ORG" Then

                    If strRelationshipToClass = "ORG" Then
                        If boolFullDetails Then MainForm.fgLog.AddItem("Double Filing - 1 Relationship Organisation to Organisation eMail Match found - " & oMailItem.Subject)

                        ' Organisation-to-organisation relationships found by email file the mail
                        ' twice, once for each end, using the relationship's connection string for
                        ' both.
                        FileTheMail(oMailItem, "ORG", strRelationshipConnStr, strRelationshipFromID, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)
                        FileTheMail(oMailItem, "ORG", strRelationshipConnStr, strRelationshipToID, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)

                        Exit Sub
                    End If

                    If strRelationshipToClass = "CON" Then
                        If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Relationship Organisation to Individual eMail Match found - " & oMailItem.Subject)

                        FileTheMail(oMailItem, "ORG", strRelationshipConnStr, strRelationshipFromID, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)

                        Exit Sub
                    End If

                End If

                If strRelationshipFromClass = "CON" Then

                    If strRelationshipToClass = "CON" Then
                        If boolFullDetails Then MainForm.fgLog.AddItem("Double Filing - 1 Relationship Individual to Individual eMail Match found - " & oMailItem.Subject)

                        FileTheMail(oMailItem, "CON", strRelationshipConnStr, strRelationshipFromID, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)
                        FileTheMail(oMailItem, "CON", strRelationshipConnStr, strRelationshipToID, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)

                        Exit Sub
                    End If

                    If strRelationshipToClass = "ORG" Then
                        If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Relationship Individual to Organisation eMail Match found - " & oMailItem.Subject)

                        FileTheMail(oMailItem, "ORG", strRelationshipConnStr, strRelationshipToID, 0, 0, "N", "IN", "", "", "", strSenderAddress, False)
                        Exit Sub
                    End If

                End If

            End If

        End If


        ' The domain-root rule is the last resort and runs only if every earlier rule declined;
        ' several organisations sharing a root give a count above one and nothing is filed.
        If intRootSearchCounter = 1 Then

            If boolFullDetails Then MainForm.fgLog.AddItem("Filing - 1 Organisation root Match found - " & oMailItem.Subject)

            ' Passes "Y" and True where every other rule passes "N" and False, so FileTheMail
            ' receives different options for a root match.
            FileTheMail(oMailItem, "ORG", strRootSearchOrganisationConnStr, strRootSearchOrganisationRef, 0, 0, "Y", "IN", "", "", "", strSenderAddress, True)
            Exit Sub

        End If

        'No Mobile, Event Ref, Account Ref or eMail Match


        Dim intMatchCount As Integer

        ' Adds up every counter, including those whose rule declined because its count was above
        ' one; the total is used only for the not-filed markers and for the filer hand-off.
        intMatchCount = intMobileSearchCountOrganisation + intMobileSearchCountIndividual + intMobileSearchCountRelationship + intEventMatchCounter + intAccountSearchCountOrganisation + intAccountSearchCountIndividual + intEMailSearchCountOrganisation + intEMailSearchCountIndividual + intEMailSearchCountRelationship + intRootSearchCounter

        ' FileAllList is class-level state; when it is empty, the mail is only marked as not filed
        ' and left where it is.
        If FileAllList.Count = 0 Then


            ' A total of zero means no search found anything; the billing text then depends on
            ' whether only references were searched.
            If intMatchCount = 0 Then
                If boolFullDetails Then
                    If MainForm.chkRefOnly.Checked = False Then
                        MainForm.fgLog.AddItem("Not Filing - No Matches found - " & oMailItem.Subject)
                    Else
                        MainForm.fgLog.AddItem("Not Filing - No Matching Ref found - " & oMailItem.Subject)
                    End If

                End If

                If MainForm.chkRefOnly.Checked = False Then
                    oMailItem.BillingInformation = "No matches - Not filed"
                Else
                    oMailItem.BillingInformation = "No matching Ref - Not filed"
                End If


                ' The Mileage marker records the source and the outcome: an Outlook mail with no
                ' matches gets IO*NONE, an Exchange mail IX*NONE.
                If strSource = "Outlook" Then oMailItem.mileage = "IO*NONE"
                If strSource = "Exchange" Then oMailItem.mileage = "IX*NONE"

            Else

                If boolFullDetails Then MainForm.fgLog.AddItem(intMatchCount & " matches found - Not filed")

                ' Several hits that filed nothing record their count, so three hits on mail from
                ' Outlook give billing text "3 matches - Not filed" and Mileage IO*NONE*3.
                oMailItem.BillingInformation = intMatchCount & " matches - Not filed"

                If strSource = "Outlook" Then oMailItem.mileage = "IO*NONE*" & intMatchCount
                If strSource = "Exchange" Then oMailItem.mileage = "IX*NONE*" & intMatchCount

            End If


            If boolFullDetails Then MainForm.fgLog.AddItem("Updating billing information for the Mail item - " & oMailItem.Subject)

            ' A failed save is only logged; the marker values set above are then not persisted and
            ' the method still returns normally.
            Try
                oMailItem.save()

            Catch ex As System.Exception
                If boolFullDetails Then MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 1")
            End Try


            Exit Sub

        End If

        ' Each filer entry is checked in turn, and an ignore match on any entry ends processing
        ' for the whole mail, so later entries are not reached.
        For Each itmFileAll In FileAllList

            ' The closing quote is dropped from the domain, as for the root search, so @b.com is looked up.
            If IsDomainIgnored(Mid(strMailSenderRootEmail, 1, Len(strMailSenderRootEmail) - 1), itmFileAll.userCode, itmFileAll.cnnStr) Then

                ' The log shows the root with its trailing quote, while the check above used it
                ' without the quote.
                If boolFullDetails Then MainForm.fgLog.AddItem("Domain on Filer Ignore list - " & strMailSenderRootEmail)

                oMailItem.BillingInformation = "Filer Ignored - Domain"
                oMailItem.Mileage = "IGNOREDDOMAIN"

                Try
                    oMailItem.save()

                Catch ex As System.Exception
                    If boolFullDetails Then MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 2")

                End Try


                Exit Sub
            End If

            ' The email ignore check receives the address still wrapped in single quotes, unlike
            ' the domain check, which receives the bare domain.
            If IseMailIgnored(strSenderAddress, itmFileAll.userCode, itmFileAll.cnnStr) Then

                If boolFullDetails Then MainForm.fgLog.AddItem("Email on Filer Ignore list - " & strSenderAddress)

                ' An ignored address is marked with its own billing text and Mileage code so it
                ' can be told apart from an ignored domain.
                oMailItem.BillingInformation = "Filer Ignored - Email"
                oMailItem.Mileage = "IGNOREDEMAIL"

                Try
                    oMailItem.save()

                Catch ex As System.Exception
                    If boolFullDetails Then MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 3")


                End Try


                Exit Sub
            End If

            ' Builds the target folder from the entry's path and user code plus "\IN\": a path
            ' ending in a backslash and user code ABC give ...\ABC\IN\. The total match count is
            ' passed along with the mail.
            FileInEmailFiler(oMailItem, intMatchCount, itmFileAll.path & itmFileAll.userCode & "\IN\", "", "")


        Next


    End Sub

#End Region

    ''' <summary>
    ''' Replaces the value of each Password= or Pwd= setting, case-insensitively, up to the next
    ''' semicolon with five asterisks; "Server=s;Pwd=abc;" becomes "Server=s;Pwd=*****;". The key
    ''' keeps its original spelling through $1, any spaces before "=" are removed, and Nothing is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function MaskConnectionPassword(strConn As String) As String
        If strConn Is Nothing Then Return strConn
        Return Regex.Replace(strConn, "(Password|Pwd)\s*=[^;]*", "$1=*****", RegexOptions.IgnoreCase)
    End Function


End Class
