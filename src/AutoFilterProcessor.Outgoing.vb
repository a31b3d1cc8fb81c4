' Decides where a sent mail item should be filed by searching a list of company databases for
' exactly one matching record, then either passes it to FileTheMail or marks it as not filed.
' ProcessOutgoingMailMessage first drops items whose subject carries a private, personal or
' do-not-file tag. It then builds the list of connection strings from the Companies table on the
' main server and, when one is configured, the other server. From the recipient address and
' subject it derives lookup keys: a mobile number, a brace event reference, an angle-bracket
' account code, the email address and its domain root. It queries each database for each key and
' adds up hit counts across all of them, keeping the last hit's reference. Tiers are tried in a
' fixed order (mobile, event, account, email, root) and the first tier whose total is exactly one
' is filed; otherwise a not-filed note is appended to the billing and mileage text and the item is
' saved.
Partial Public NotInheritable Class AutoFilterProcessor
    Implements IDisposable

#Region "Process Outgoing Mail"
    ''' <summary>
    ''' strTo is the recipient address and strSource names where the item came from; only "Outlook"
    ''' and "Exchange" change the mileage tag. strBillingInformation and strMileage are ByRef, so
    ''' the notes appended on the not-filed path reach the caller as well as the item. oMailItem is
    ''' late bound: Subject, BillingInformation, Mileage and Save are resolved at run time, so the
    ''' object passed in must expose them.
    ''' </summary>
    Private Sub ProcessOutgoingMailMessage(oMailItem As Object, strSource As String, strTo As String, ByRef strFlagRequest As String, ByRef strBillingInformation As String, ByRef strMileage As String)
        'See if contact attached to an EvLocal_Sales row with a matching mobile
        Dim intEvRef As Integer
        Dim intEvType As Integer
        Dim strEvRefRecC As String
        Dim strEvRefRecID As String
        Dim strAcRefOrg As String
        Dim strAcRefInd As String
        Dim strEMRefOrg As String
        Dim strEMRefInd As String
        Dim strLSDBOrg As String
        Dim strLSDBInd As String
        Dim strRelDB As String
        Dim strDBName As String
        Dim strEvDB As String
        Dim strAcDBOrg As String
        Dim strAcDBInd As String
        Dim strEMDBOrg As String
        Dim strEMDBInd As String
        Dim strRtDB As String
        Dim strRtReference As String
        Dim strLOfClass As String
        Dim strLOfID As String
        Dim strLOtClass As String
        Dim strLOtID As String

        ' Each counter starts at zero and is summed over every database searched. The same record
        ' held in two databases therefore counts twice, which stops its tier from filing, because
        ' a tier only files when its total is exactly one.
        Dim iLSOrgCount As Integer
        Dim iLSIndCount As Integer
        Dim iLSRelCount As Integer
        Dim iEventCount As Integer
        Dim iAcCountOrg As Integer
        Dim iAcCountInd As Integer
        Dim iEMCountOrg As Integer
        Dim iEMCountInd As Integer
        Dim iEMCountRel As Integer
        Dim iRtCount As Integer

        Dim strSubject As String
        Dim sMobile As String
        Dim sTelMobile As String
        Dim strLSMobWC As String
        Dim strConMobWC As String
        Dim strRelConMobWC As String
        Dim strORGAMobWC As String
        Dim strINDAMobWC As String
        Dim strRELAMobWC As String
        Dim strLSAcWC As String
        Dim strConAcWC As String
        Dim strLSRefWC As String
        Dim strLSRoot As String
        Dim strLSeMailWC As String
        Dim strConeMailWC As String
        Dim strRelConeMailWC As String
        Dim strORGAeMailWC As String
        Dim strINDAeMailWC As String
        Dim strRELAeMailWC As String
        Dim strEvRefWC As String

        ' These references are overwritten on every row read. They name the matched record only
        ' when the matching counter ends at one; with more hits they hold whichever row was read
        ' last.
        Dim strLSOrgRef As String
        Dim strLSIndRef As String
        Dim strExtractFromS As String
        Dim strExtractFromA As String

        ' Filled below so that index 0 is never used and the last slot is always left empty; the
        ' search loop skips both.
        Dim Databases() As String
        Dim strSQL As String
        Dim strCurrentDB As String

        Dim intMatchCount As Integer

        ' Each tag check upper-cases the subject, so a tag matches in any letter case and anywhere
        ' in the subject. A tagged item returns before any database is opened and is neither
        ' filed, given notes nor saved.
        If InStr(UCase(oMailItem.subject), "[PRIVATE]") Then
            'don't file private mail
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Mail Ignored [PRIVATE] - " & oMailItem.Subject)
            End If
            Exit Sub
        End If

        If InStr(UCase(oMailItem.subject), "[PERSONAL]") Then
            'don't file private mail
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Mail Ignored [PERSONAL] - " & oMailItem.Subject)
            End If
            Exit Sub
        End If

        If InStr(UCase(oMailItem.subject), "[DO NOT FILE]") Then
            'don't file private mail
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Mail Ignored [DO NOT FILE] - " & oMailItem.Subject)
            End If
            Exit Sub
        End If

        'get all the connection strings to other databases
        ReDim Databases(1)
        ' Databases starts as ReDim (1), so the first connection string lands in index 1 and each
        ' row then grows the array by one. With three companies the strings sit at 1, 2 and 3,
        ' UBound ends at 4 and index 4 stays empty.
        strSQL = "SELECT * FROM Companies order by fldCompanyName"
        ' The Companies query runs on lplCnnStr and is ordered by company name. That order fixes
        ' the order in which databases are searched, and so which row is "last read" when a tier
        ' has several hits.
        Using cnnServerData As New SqlClient.SqlConnection(lplCnnStr)
            cnnServerData.Open()
            Using cmdServerData As New SqlClient.SqlCommand(strSQL, cnnServerData)
                Using rdrServerData As SqlClient.SqlDataReader = cmdServerData.ExecuteReader
                    Do While rdrServerData.Read
                        If boolFullDetails Then
                            MainForm.fgLog.AddItem("Loading Connection Strings - " & cnnSTRServer & rdrServerData("fldPath") & ";MultipleActiveResultSets=true" & " - " & oMailItem.Subject)
                        End If
                        ' Each entry is the server prefix, then the row's fldPath, then the
                        ' MultipleActiveResultSets switch. The slot written is always the current
                        ' empty last one, and it is filled before the array grows.
                        Databases(UBound(Databases)) = cnnSTRServer & rdrServerData("fldPath") & ";MultipleActiveResultSets=true"
                        ReDim Preserve Databases(UBound(Databases) + 1)
                    Loop
                End Using
            End Using
        End Using
        ' The second server is read only when lplCnnStrOther is not empty. Its rows use
        ' cnnSTROtherServer as the prefix and are appended after the main server's entries, so its
        ' databases are searched later.
        If lplCnnStrOther <> "" Then
            Using cnnServerData As New SqlClient.SqlConnection(lplCnnStrOther)
                cnnServerData.Open()
                Using cmdServerData As New SqlClient.SqlCommand(strSQL, cnnServerData)
                    Using rdrServerData As SqlClient.SqlDataReader = cmdServerData.ExecuteReader
                        Do While rdrServerData.Read
                            If boolFullDetails Then
                                MainForm.fgLog.AddItem("Loading Connection Strings - " & cnnSTROtherServer & rdrServerData("fldPath") & ";MultipleActiveResultSets=true" & " - " & oMailItem.Subject)
                            End If
                            Databases(UBound(Databases)) = cnnSTROtherServer & rdrServerData("fldPath") & ";MultipleActiveResultSets=true"
                            ReDim Preserve Databases(UBound(Databases) + 1)
                        Loop
                    End Using
                End Using
            End Using
        End If

        ' The mobile query strings are reset to empty so their checks below skip the mobile
        ' lookups unless the address is a txtlocal one. strRELAMobWC is not reset here, but a
        ' String that is Nothing compares equal to "" in Visual Basic, so its check skips as well.
        strSubject = oMailItem.subject
        strLSMobWC = ""
        strConMobWC = ""
        strRelConMobWC = ""
        strORGAMobWC = ""
        strINDAMobWC = ""

        If InStr(strTo, "txtlocal.co.uk") Then
            'Extract the mobile number from the txtlocal address
            sMobile = Mid(strTo, 2, InStr(strTo, "@") - 2)
            ' A number starting with 447 also gets a national form: "447123456789" becomes "0"
            ' followed by "7123456789", that is "07123456789". Any other prefix leaves sTelMobile
            ' empty, and the single-number query texts are chosen.
            If Mid(sMobile, 1, 3) = "447" Then
                sTelMobile = "0" + Mid(sMobile, 3)
            Else
                sTelMobile = ""
            End If

            If boolFullDetails Then
                MainForm.fgLog.AddItem("Will look for Mobile - " & sMobile & " or " & sTelMobile & " - " & oMailItem.Subject)
            End If

            ' Both query sets select only rows whose fldAutofileInhibit, fldConAutofileInhibit or
            ' fldAF is 'Y', from main records, relationships and additional addresses; the second
            ' set also accepts the national form. The relationship-address queries join to Relate
            ' so they return the relationship's from and to columns.
            If sTelMobile = "" Then
                strLSMobWC = "Select * from LocalSalesNames where fldAutofileInhibit = 'Y' and fldMobile = @Mobile"
                strConMobWC = "Select * from Contacts where fldAutofileInhibit = 'Y' and fldMobile = @Mobile"
                strRelConMobWC = "Select * from Relate where fldConAutofileInhibit = 'Y' and fldConMobile = @Mobile"
                strORGAMobWC = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'ORG' and fldMobile = @Mobile"
                strINDAMobWC = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'CON'and fldMobile = @Mobile"
                strRELAMobWC = "Select r.* from AdditionalAddresseseMails a inner join Relate r on a.fldReccid = r.fldReference " + _
                                " where a.fldAF = 'Y' and a.fldReccType = 'REL'and a.fldMobile = @Mobile"
            Else
                strLSMobWC = "Select * from LocalSalesNames where fldAutofileInhibit = 'Y' and (fldMobile = @Mobile or fldMobile = @TelMobile)"
                strConMobWC = "Select * from Contacts where fldAutofileInhibit = 'Y' and (fldMobile = @Mobile or fldMobile = @TelMobile)"
                strRelConMobWC = "Select * from Relate where fldConAutofileInhibit = 'Y' and (fldConMobile = @Mobile or fldConMobile = @TelMobile)"
                strORGAMobWC = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'ORG' and (fldMobile = @Mobile or fldMobile = @TelMobile)"
                strINDAMobWC = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'CON'and (fldMobile = @Mobile or fldMobile = @TelMobile)"
                strRELAMobWC = "Select r.* from AdditionalAddresseseMails a inner join Relate r on a.fldReccid = r.fldReference " + _
                                " where a.fldAF = 'Y' and a.fldReccType = 'REL'and (a.fldMobile = @Mobile or fldMobile = @TelMobile)"
            End If
        End If

        'See if Evolution Event ref specified
        strEvRefWC = ""
        ' strExtractFromS keeps the whole subject when no brace pair is found, but it is then
        ' never used because strEvRefWC stays empty.
        strExtractFromS = strSubject
        If InStr(1, strExtractFromS, "{") <> 0 Then
            If InStr(InStr(1, strExtractFromS, "{") + 1, strExtractFromS, "}") <> 0 Then
                ' Only the text between the first "{" and the first "}" after it is used, e.g. "Re:
                ' booking {AB12} confirmed" gives "AB12". Without a "}" after the "{", strEvRefWC
                ' stays empty and the event query is not run.
                strExtractFromS = Mid(strExtractFromS, InStr(1, strExtractFromS, "{") + 1, InStr(InStr(1, strExtractFromS, "{") + 1, strExtractFromS, "}") - InStr(1, strExtractFromS, "{") - 1)
                ' The extracted text is not trimmed, so "{ AB12 }" looks up fldManref " AB12 "
                ' with its spaces.
                strEvRefWC = "Select * from EvEvents Where fldManref = @ManRef"
            End If
        End If

        'See if account ref spicified in the mail
        strLSAcWC = ""
        strConAcWC = ""
        ' As with the event reference, strExtractFromA keeps the whole subject when no bracket
        ' pair is found, and both account checks below then skip.
        strExtractFromA = strSubject
        If InStr(1, strExtractFromA, "<") <> 0 Then
            If InStr(InStr(1, strExtractFromA, "<") + 1, strExtractFromA, ">") <> 0 Then
                ' Same extraction for angle brackets, e.g. "Invoice <ACC01>" gives "ACC01".
                ' Without a ">" after the "<" no account query is run.
                strExtractFromA = Mid(strExtractFromA, InStr(1, strExtractFromA, "<") + 1, InStr(InStr(1, strExtractFromA, "<") + 1, strExtractFromA, ">") - InStr(1, strExtractFromA, "<") - 1)
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Will look for Account - " & strExtractFromA & " - " & oMailItem.Subject)
                End If
                ' Unlike the mobile and email queries, the account queries ignore the inhibit
                ' flag. Any LocalSalesNames or Contacts row whose fldLOreference equals the
                ' bracketed text counts.
                strLSAcWC = "Select * from LocalSalesNames where fldLOreference = @AccountRef"
                strConAcWC = "Select * from Contacts where fldLOreference = @AccountRef"
            End If
        End If

        ' strEMail, the value UnquoteSqlLiteral returns for the address, is what every email and
        ' root lookup binds. strTo itself is still used for the log, the notes and the FileTheMail
        ' calls.
        Dim strEMail As String = UnquoteSqlLiteral(strTo)
        ' With chkRefOnly ticked none of the email or root query strings are built, and the same
        ' check guards the lookups that use them. Only mobile, event and account keys can then
        ' match.
        If MainForm.chkRefOnly.Checked = False Then
            strLSeMailWC = "Select * from LocalSalesNames where fldAutofileInhibit = 'Y' and fldRooteMail = @eMail"
            strConeMailWC = "Select * from Contacts where fldAutofileInhibit = 'Y' and fldeMail = @eMail"
            strRelConeMailWC = "Select * from Relate where fldConAutofileInhibit = 'Y' and fldConeMail = @eMail"
            strORGAeMailWC = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'ORG' and fldeMail = @eMail"
            strINDAeMailWC = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'CON' and fldeMail = @eMail"
            strRELAeMailWC = "Select r.* from AdditionalAddresseseMails a inner join Relate r on a.fldReccid = r.fldReference " + _
                            "where a.fldAF = 'Y' and a.fldReccType = 'REL' and a.fldeMail = @eMail"
            strLSRoot = Mid(strEMail, InStr(strEMail, "@"))
            ' The root query also ignores the inhibit flag, so every LocalSalesNames row at that
            ' domain counts.
            strLSRefWC = "Select * from LocalSalesNames where fldRoot = @Root"
        End If

        ' Runs from index 1 to UBound - 1, which covers exactly the filled slots. With no company
        ' rows UBound stays 1, the loop body never runs, and every counter stays at zero, so the
        ' item is marked "No match".
        For intDBCount = 1 To UBound(Databases) - 1

            strCurrentDB = Databases(intDBCount)
            ' The database name is used only in log text; the full connection string is what gets
            ' stored against each hit.
            strDBName = GetDatabaseName(strCurrentDB)

            If boolFullDetails Then
                MainForm.fgLog.AddItem("Connecting to Database " + strCurrentDB)
            End If
            ' Any exception while connecting to or querying this database is caught below, and the
            ' loop moves on to the next one. Counts and references already gathered from earlier
            ' queries on the same database are kept.
            Try
                Using cnnServerData As New SqlClient.SqlConnection(strCurrentDB)
                    cnnServerData.Open()

                    ' Mobile hits on a main LocalSalesNames row and on an ORG additional-address
                    ' row both add to iLSOrgCount. So one person listed in both places gives 2,
                    ' and the mobile tier will not file.
                    If strLSMobWC <> "" Then
                        'does the mobile exist on a Local_Sales or Additonal Mobile row?
                        Using cmdLS = New SqlClient.SqlCommand(strLSMobWC, cnnServerData)
                            ' Both parameters are added for either query text, so the same command
                            ' code serves the one-number and two-number forms.
                            cmdLS.Parameters.AddWithValue("@Mobile", sMobile)
                            cmdLS.Parameters.AddWithValue("@TelMobile", sTelMobile)
                            Using drLS As SqlClient.SqlDataReader = cmdLS.ExecuteReader
                                Do While drLS.Read
                                    iLSOrgCount += 1
                                    strLSOrgRef = drLS.Item("fldReference")
                                    strLSDBOrg = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Mobile found on main Organisation record reference " + strLSOrgRef + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                        Using cmdCLS = New SqlClient.SqlCommand(strORGAMobWC, cnnServerData)
                            cmdCLS.Parameters.AddWithValue("@Mobile", sMobile)
                            cmdCLS.Parameters.AddWithValue("@TelMobile", sTelMobile)
                            Using drLS As SqlClient.SqlDataReader = cmdCLS.ExecuteReader
                                Do While drLS.Read
                                    iLSOrgCount += 1
                                    ' Additional-address hits store fldReccid from the address row
                                    ' rather than an fldReference, and that value is what gets
                                    ' filed against.
                                    strLSOrgRef = drLS.Item("fldReccid")
                                    strLSDBOrg = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Mobile found on Organisation additional address record reference " + strLSOrgRef + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                    End If

                    ' Contacts rows and CON additional addresses feed iLSIndCount and strLSIndRef
                    ' in the same way the organisation queries above do.
                    If strConMobWC <> "" Then
                        Using cmdC = New SqlClient.SqlCommand(strConMobWC, cnnServerData)
                            cmdC.Parameters.AddWithValue("@Mobile", sMobile)
                            cmdC.Parameters.AddWithValue("@TelMobile", sTelMobile)
                            Using drC As SqlClient.SqlDataReader = cmdC.ExecuteReader
                                Do While drC.Read
                                    iLSIndCount += 1
                                    strLSIndRef = drC.Item("fldReference")
                                    strLSDBInd = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Mobile found on main Individual record reference " + strLSIndRef + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                        Using cmdCLS = New SqlClient.SqlCommand(strINDAMobWC, cnnServerData)
                            cmdCLS.Parameters.AddWithValue("@Mobile", sMobile)
                            cmdCLS.Parameters.AddWithValue("@TelMobile", sTelMobile)
                            Using drLS As SqlClient.SqlDataReader = cmdCLS.ExecuteReader
                                Do While drLS.Read
                                    iLSIndCount += 1
                                    strLSIndRef = drLS.Item("fldReccid")
                                    strLSDBInd = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Mobile found on Individual additional address record reference " + strLSIndRef + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using
                    End If

                    ' Direct Relate rows and REL additional-address rows both add to iLSRelCount,
                    ' and both overwrite the same from and to class and ID variables.
                    If strRelConMobWC <> "" Then
                        'does the individual exist in a relationship that has an autofile reference with email flag set?
                        Using cmdC = New SqlClient.SqlCommand(strRelConMobWC, cnnServerData)
                            cmdC.Parameters.AddWithValue("@Mobile", sMobile)
                            cmdC.Parameters.AddWithValue("@TelMobile", sTelMobile)
                            Using drC As SqlClient.SqlDataReader = cmdC.ExecuteReader
                                Do While drC.Read
                                    iLSRelCount += 1
                                    strLOfClass = drC.Item("fldFromClass")
                                    strLOfID = drC.Item("fldFromID")
                                    strLOtClass = drC.Item("fldToClass")
                                    strLOtID = drC.Item("fldToID")
                                    ' strRelDB holds the connection string of the database
                                    ' where the relationship row was found, and it is passed to
                                    ' FileTheMail as the database. The mobile and email
                                    ' relationship lookups share it and the strLO class and ID
                                    ' variables. After the loop they hold the values of whichever
                                    ' relationship row was read last.
                                    strRelDB = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Mobile found on main relationship record between reference " + strLOfClass + "/" + strLOfID + " & " + strLOtClass + "/" + strLOtID + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using
                    End If

                    If strRELAMobWC <> "" Then
                        'now check additonal addresses for matching Mobile and relationships, set the R reference and organisation refernce, if more than one exists then just use the last one
                        Using cmdCRLS = New SqlClient.SqlCommand(strRELAMobWC, cnnServerData)
                            cmdCRLS.Parameters.AddWithValue("@Mobile", sMobile)
                            cmdCRLS.Parameters.AddWithValue("@TelMobile", sTelMobile)
                            Using drCRLS As SqlClient.SqlDataReader = cmdCRLS.ExecuteReader
                                Do While drCRLS.Read
                                    iLSRelCount += 1
                                    strLOfClass = drCRLS.Item("fldFromClass")
                                    strLOfID = drCRLS.Item("fldFromID")
                                    strLOtClass = drCRLS.Item("fldToClass")
                                    strLOtID = drCRLS.Item("fldToID")
                                    strRelDB = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Mobile found on relationship additonal address record between reference " + strLOfClass + "/" + strLOfID + " & " + strLOtClass + "/" + strLOtID + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using
                    End If

                    ' Each event row overwrites the reference, record class, record ID, type and
                    ' database. With exactly one row these describe the event filed against, and
                    ' the record class comes from the row rather than a fixed "ORG" or "CON".
                    If strEvRefWC <> "" Then
                        'does the evolution event reference exist
                        Using cmdEvREf = New SqlClient.SqlCommand(strEvRefWC, cnnServerData)
                            cmdEvREf.Parameters.AddWithValue("@ManRef", strExtractFromS)
                            Using drEvRef As SqlClient.SqlDataReader = cmdEvREf.ExecuteReader
                                Do While drEvRef.Read
                                    iEventCount += 1
                                    intEvRef = drEvRef.Item("fldReference")
                                    strEvRefRecC = drEvRef.Item("fldRecctype")
                                    strEvRefRecID = drEvRef.Item("fldReccid")
                                    ' fldReference and fldType are read into Integer variables, so
                                    ' they must hold whole numbers for the event to be recorded.
                                    intEvType = drEvRef.Item("fldType")
                                    strEvDB = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Event Ref found on reference " + CStr(intEvRef) + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using
                    End If

                    'Account code specified in the email
                    If strLSAcWC <> "" Then
                        Using cmdLSAc = New SqlClient.SqlCommand(strLSAcWC, cnnServerData)
                            ' Both account queries bind the same bracketed text, so one code held
                            ' on an organisation and on an individual counts in both counters.
                            cmdLSAc.Parameters.AddWithValue("@AccountRef", strExtractFromA)
                            Using drLSAc As SqlClient.SqlDataReader = cmdLSAc.ExecuteReader
                                Do While drLSAc.Read
                                    iAcCountOrg += 1
                                    strAcRefOrg = drLSAc.Item("fldReference")
                                    strAcDBOrg = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Account code found on organisation reference " + strAcRefOrg + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using
                    End If

                    If strConAcWC <> "" Then
                        'Account code specified in the email
                        Using cmdCAc = New SqlClient.SqlCommand(strConAcWC, cnnServerData)
                            cmdCAc.Parameters.AddWithValue("@AccountRef", strExtractFromA)
                            Using drCAc As SqlClient.SqlDataReader = cmdCAc.ExecuteReader
                                Do While drCAc.Read
                                    iAcCountInd += 1
                                    strAcRefInd = drCAc.Item("fldReference")
                                    strAcDBInd = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Account code found on individual reference " + strAcRefInd + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using
                    End If

                    ' For email, main LocalSalesNames rows and ORG additional addresses add to
                    ' iEMCountOrg, Contacts rows and CON additional addresses add to iEMCountInd,
                    ' and Relate rows and REL additional addresses add to iEMCountRel.
                    If MainForm.chkRefOnly.Checked = False Then
                        'does the incoming address exist on a Local_Sales eMail address?
                        Using cmdLS = New SqlClient.SqlCommand(strLSeMailWC, cnnServerData)
                            cmdLS.Parameters.AddWithValue("@eMail", strEMail)
                            Using drLS As SqlClient.SqlDataReader = cmdLS.ExecuteReader
                                Do While drLS.Read
                                    iEMCountOrg += 1
                                    strEMRefOrg = drLS.Item("fldReference")
                                    strEMDBOrg = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on main Organisation record reference " + strEMRefOrg + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                        'check additonal eMail for matching addresses, set the organisation refernce, if more than one exists then just use the last one
                        'does the additional eMail address exist on the addl email address for a CLS record?
                        Using cmdCLS = New SqlClient.SqlCommand(strORGAeMailWC, cnnServerData)
                            cmdCLS.Parameters.AddWithValue("@eMail", strEMail)
                            Using drLS As SqlClient.SqlDataReader = cmdCLS.ExecuteReader
                                Do While drLS.Read
                                    iEMCountOrg += 1
                                    ' As with mobiles, additional-address hits store fldReccid,
                                    ' not fldReference.
                                    strEMRefOrg = drLS.Item("fldReccid")
                                    strEMDBOrg = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on Organisation additional address record reference " + strEMRefOrg + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                        Using cmdC = New SqlClient.SqlCommand(strConeMailWC, cnnServerData)
                            cmdC.Parameters.AddWithValue("@eMail", strEMail)
                            Using drC As SqlClient.SqlDataReader = cmdC.ExecuteReader
                                Do While drC.Read
                                    iEMCountInd += 1
                                    strEMRefInd = drC.Item("fldReference")
                                    strEMDBInd = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on main Individual record reference " + strEMRefInd + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                        'now check additonal eMail for matching addresses, set the organisation refernce, if more than one exists then just use the last one
                        'does the additional eMail address exist on the addl email address for a CLS record?
                        Using cmdCLS = New SqlClient.SqlCommand(strINDAeMailWC, cnnServerData)
                            cmdCLS.Parameters.AddWithValue("@eMail", strEMail)
                            Using drLS As SqlClient.SqlDataReader = cmdCLS.ExecuteReader
                                Do While drLS.Read
                                    iEMCountInd += 1
                                    strEMRefInd = drLS.Item("fldReccid")
                                    strEMDBInd = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on Individual additional address record reference " + strEMRefInd + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                        'does the individual exist in a relationship that has an autofile reference with email flag set?
                        Using cmdC = New SqlClient.SqlCommand(strRelConeMailWC, cnnServerData)
                            cmdC.Parameters.AddWithValue("@eMail", strEMail)
                            Using drC As SqlClient.SqlDataReader = cmdC.ExecuteReader
                                Do While drC.Read
                                    iEMCountRel += 1
                                    ' In each database these email relationship lookups run after
                                    ' the mobile relationship lookups, so they overwrite any
                                    ' values those left.
                                    strRelDB = strCurrentDB
                                    strLOfClass = drC.Item("fldFromClass")
                                    strLOfID = drC.Item("fldFromID")
                                    strLOtClass = drC.Item("fldToClass")
                                    strLOtID = drC.Item("fldToID")
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on main relationship record between reference " + strLOfClass + "/" + strLOfID + " & " + strLOtClass + "/" + strLOtID + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                        'now check additonal eMail for matching addresses, set the organisation refernce, if more than one exists then just use the last one
                        'does the additional eMail address exist on the addl email address for a CLS record?
                        Using cmdCRLS = New SqlClient.SqlCommand(strRELAeMailWC, cnnServerData)
                            cmdCRLS.Parameters.AddWithValue("@eMail", strEMail)
                            Using drCRLS As SqlClient.SqlDataReader = cmdCRLS.ExecuteReader
                                Do While drCRLS.Read
                                    iEMCountRel += 1
                                    strRelDB = strCurrentDB
                                    strLOfClass = drCRLS.Item("fldFromClass")
                                    strLOfID = drCRLS.Item("fldFromID")
                                    strLOtClass = drCRLS.Item("fldToClass")
                                    strLOtID = drCRLS.Item("fldToID")
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on relationship additonal address record between reference " + strLOfClass + "/" + strLOfID + " & " + strLOtClass + "/" + strLOtID + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                        'is there an LS + Root record on this database?
                        Using cmdLSR = New SqlClient.SqlCommand(strLSRefWC, cnnServerData)
                            ' Several LocalSalesNames rows at one domain, in the same database or
                            ' in different ones, push iRtCount above one and stop the root tier
                            ' from filing.
                            cmdLSR.Parameters.AddWithValue("@Root", strLSRoot)
                            Using drLSR As SqlClient.SqlDataReader = cmdLSR.ExecuteReader
                                Do While drLSR.Read
                                    iRtCount += 1
                                    strRtReference = drLSR.Item("fldReference")
                                    strRtDB = strCurrentDB
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Root found on main Organisation record reference " + strRtReference + " in database " + strDBName)
                                    End If
                                Loop
                            End Using
                        End Using

                    End If

                End Using
            Catch
                ' Without full details turned on, a database that cannot be reached is skipped
                ' silently.
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Outgoing - Company exists in the Company list but we can't connect to its corresponding database ! " + strCurrentDB)
                End If
            End Try

        Next intDBCount

        ' The three mobile counters are summed first. One organisation hit plus one relationship
        ' hit gives 2, so this tier files nothing even though each counter alone is one.
        If iLSOrgCount + iLSIndCount + iLSRelCount = 1 Then
            If iLSOrgCount = 1 Then
                'we have definitely found a mobile match so file against it
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Filing - 1 Organisation Mobile Match found - " & oMailItem.Subject)
                End If
                FileTheMail _
                        (oMailItem, "ORG", strLSDBOrg, strLSOrgRef, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                ' Every filing branch returns at once, so at most one tier files, and the
                ' not-filed notes below are never added to a filed item.
                Exit Sub
            ElseIf iLSIndCount = 1 Then
                'we have definitely found a mobile match so file against it
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Filing - 1 Individual Mobile Match found - " & oMailItem.Subject)
                End If
                FileTheMail _
                        (oMailItem, "CON", strLSDBInd, strLSIndRef, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                Exit Sub
            ElseIf iLSRelCount = 1 Then
                'we have found the mobile match on a relationship so file against it
                If strLOfClass = "ORG" Then
                    If strLOtClass = "ORG" Then
                        If boolFullDetails Then
                            MainForm.fgLog.AddItem("Double Filing - 1 Relationship Organisation to Organisation Mobile Match found - " & oMailItem.Subject)
                        End If
                        ' Both calls pass strRelDB, so the two sides of the relationship are filed
                        ' in the database where the relationship row was found.
                        FileTheMail _
                                (oMailItem, "ORG", strRelDB, strLOfID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        FileTheMail _
                                (oMailItem, "ORG", strRelDB, strLOtID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        Exit Sub
                    ElseIf strLOtClass = "CON" Then
                        'we have definitely found a mobile match so file against it
                        If boolFullDetails Then
                            MainForm.fgLog.AddItem("Filing - 1 Relationship Organisation to Individual Mobile Match found - " & oMailItem.Subject)
                        End If
                        FileTheMail _
                                (oMailItem, "ORG", strRelDB, strLOfID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        Exit Sub
                    End If
                ElseIf strLOfClass = "CON" Then
                    If strLOtClass = "CON" Then
                        If boolFullDetails Then
                            MainForm.fgLog.AddItem("Double Filing - 1 Relationship Individual to Individual Mobile Match found - " & oMailItem.Subject)
                        End If
                        FileTheMail _
                                (oMailItem, "CON", strRelDB, strLOfID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        FileTheMail _
                                (oMailItem, "CON", strRelDB, strLOtID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        Exit Sub
                    ElseIf strLOtClass = "ORG" Then
                        If boolFullDetails Then
                            MainForm.fgLog.AddItem("Filing - 1 Relationship Individual to Organisation eMail Mobile found - " & oMailItem.Subject)
                        End If
                        ' In a CON-to-ORG relationship the organisation is on the "to" side, so
                        ' strLOtID is filed rather than strLOfID.
                        FileTheMail _
                                (oMailItem, "ORG", strRelDB, strLOtID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        Exit Sub
                    End If
                End If
            End If
        End If

        ' Reached only when the mobile tier filed nothing. A single event row is filed with its
        ' own class and record ID, and it passes intEvRef and intEvType where every other tier
        ' passes zeros.
        If iEventCount = 1 Then
            'we have definitely found the event reference so file against it
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Filing - 1 Event Match found - " & oMailItem.Subject)
            End If
            FileTheMail _
                    (oMailItem, strEvRefRecC, strEvDB, strEvRefRecID, intEvRef, intEvType, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
            Exit Sub
        End If

        ' Organisation and individual account hits are summed, so the same code on one
        ' LocalSalesNames row and one Contacts row gives 2 and this tier files nothing.
        If iAcCountOrg + iAcCountInd = 1 Then
            'we have found the match on an account so file against it
            If iAcCountOrg = 1 Then
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Filing - 1 Organisation Account Match found - " & oMailItem.Subject)
                End If
                FileTheMail _
                        (oMailItem, "ORG", strAcDBOrg, strAcRefOrg, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                Exit Sub
            ElseIf iAcCountInd = 1 Then
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Filing - 1 Individual Account Match found - " & oMailItem.Subject)
                End If
                FileTheMail _
                        (oMailItem, "CON", strAcDBInd, strAcRefInd, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                Exit Sub
            End If
        End If

        ' iEMCountRel counts relationship rows found by email, on either the main relationship
        ' row or an additional address.
        If iEMCountOrg + iEMCountInd + iEMCountRel = 1 Then
            'we have definitely found one eMail match on an organisation or individual so file against it
            If iEMCountOrg = 1 Then
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Filing - 1 Organisation eMail Match found - " & oMailItem.Subject)
                End If
                ' The organisation, individual and relationship email cases mirror the mobile
                ' tier, using the email counters and references instead.
                FileTheMail _
                        (oMailItem, "ORG", strEMDBOrg, strEMRefOrg, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                Exit Sub
            ElseIf iEMCountInd = 1 Then
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Filing - 1 Individual eMail Match found - " & oMailItem.Subject)
                End If
                FileTheMail _
                        (oMailItem, "CON", strEMDBInd, strEMRefInd, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                Exit Sub
            ElseIf iEMCountRel = 1 Then
                'we have definitely found one eMail match on a relationship so file against it
                If strLOfClass = "ORG" Then
                    ' The class pair rules match the mobile relationship case: ORG-ORG and CON-CON
                    ' file both sides, while mixed pairs file only the organisation side.
                    If strLOtClass = "ORG" Then
                        If boolFullDetails Then
                            MainForm.fgLog.AddItem("Double Filing - 1 Relationship Organisation to Organisation eMail Match found - " & oMailItem.Subject)
                        End If
                        FileTheMail _
                                (oMailItem, "ORG", strRelDB, strLOfID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        FileTheMail _
                                (oMailItem, "ORG", strRelDB, strLOtID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        Exit Sub
                    ElseIf strLOtClass = "CON" Then
                        'we have definitely found a eMail match so file against it
                        If boolFullDetails Then
                            MainForm.fgLog.AddItem("Filing - 1 Relationship Organisation to Individual eMail Match found - " & oMailItem.Subject)
                        End If
                        FileTheMail _
                                (oMailItem, "ORG", strRelDB, strLOfID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        Exit Sub
                    End If
                ElseIf strLOfClass = "CON" Then
                    If strLOtClass = "CON" Then
                        If boolFullDetails Then
                            MainForm.fgLog.AddItem("Double Filing - 1 Relationship Individual to Individual eMail Match found - " & oMailItem.Subject)
                        End If
                        FileTheMail _
                                (oMailItem, "CON", strRelDB, strLOfID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        FileTheMail _
                                (oMailItem, "CON", strRelDB, strLOtID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        Exit Sub
                    ElseIf strLOtClass = "ORG" Then
                        If boolFullDetails Then
                            MainForm.fgLog.AddItem("Filing - 1 Relationship Individual to Organisation eMail Match found - " & oMailItem.Subject)
                        End If
                        FileTheMail _
                                (oMailItem, "ORG", strRelDB, strLOtID, 0, 0, "N", "OUT", strBillingInformation, strMileage, strTo, "", False)
                        Exit Sub
                    End If
                End If
            End If
        End If

        ' The root tier runs last, only after no earlier tier had exactly one hit.
        If iRtCount = 1 Then
            'last chance we've found a root on a LS database, file against it
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Filing - 1 Organisation root Match found - " & oMailItem.Subject)
            End If
            ' This call differs from every other filing call: it passes "Y" where they pass "N",
            ' empty strings for the billing information, mileage and address, and True instead of
            ' False.
            FileTheMail _
                    (oMailItem, "ORG", strRtDB, strRtReference, 0, 0, "Y", "OUT", "", "", "", "", True)
            Exit Sub
        End If

        'Not the flags we see - for outgoing, just log as not filed
        intMatchCount = iLSOrgCount + iLSIndCount + iLSRelCount + iEventCount + iAcCountOrg + iAcCountInd + iEMCountOrg + iEMCountInd + iEMCountRel + iRtCount
        ' Reached when no tier had exactly one match, or when a single relationship match had a
        ' class pair not handled above. intMatchCount adds every tier's count. For example, two
        ' organisation email matches and nothing else give 2, which appends "2 matches <address> -
        ' Not filed: " and, for an Outlook source, "OO*NONE*2: ".
        If intMatchCount = 0 Then
            ' The log text depends on chkRefOnly because, when it is ticked, only the reference
            ' lookups ran.
            If boolFullDetails Then
                If MainForm.chkRefOnly.Checked = False Then
                    MainForm.fgLog.AddItem("Not Filing - No Matches found - " & oMailItem.Subject)
                Else
                    MainForm.fgLog.AddItem("Not Filing - No Matching Ref found - " & oMailItem.Subject)
                End If
            End If
            If MainForm.chkRefOnly.Checked = False Then
                strBillingInformation = strBillingInformation + "No match " + strTo + " - Not filed: "
            Else
                strBillingInformation = strBillingInformation + "No matching ref found - Not filed: "
            End If
            ' Only the sources "Outlook" and "Exchange" add a mileage tag. Any other strSource
            ' leaves strMileage unchanged, but it is still written back to the item below.
            If strSource = "Outlook" Then
                strMileage = strMileage + "OO*NONE: "
            End If
            If strSource = "Exchange" Then
                strMileage = strMileage + "OX*NONE: "
            End If
        Else
            ' Here intMatchCount is at least one, and each tier either had zero or more than one
            ' hit, or it had a single relationship hit with an unhandled class pair.
            If MainForm.chkRefOnly.Checked = False Then
                strBillingInformation = strBillingInformation + CStr(intMatchCount) + " matches " + strTo + " - Not filed: "
            Else
                strBillingInformation = strBillingInformation + CStr(intMatchCount) + " matching refs found - Not filed: "
            End If
            If strSource = "Outlook" Then
                strMileage = strMileage + "OO*NONE*" + CStr(intMatchCount) + ": "
            End If
            If strSource = "Exchange" Then
                strMileage = strMileage + "OX*NONE*" + CStr(intMatchCount) + ": "
            End If
        End If
        ' Both properties are set on the late-bound item only on this not-filed path, because
        ' every filing path has already returned.
        oMailItem.billinginformation = strBillingInformation
        oMailItem.mileage = strMileage

        If boolFullDetails Then
            MainForm.fgLog.AddItem("Saving the Mail item - " & oMailItem.Subject)
        End If
        ' A failed save is caught and logged only with full details, so the caller is not told of
        ' it. The ByRef strings have already been updated either way.
        Try
            oMailItem.save()
        Catch ex As Exception
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 4")
            End If
        End Try

    End Sub

#End Region

End Class
