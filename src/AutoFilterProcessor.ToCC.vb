' Decides where a mail item addressed To or CC to one e-mail address should be filed, by searching
' every company database for that address. Subjects tagged private, personal or do-not-file are
' skipped. The method builds a list of connection strings from the Companies table on the main
' server and, when configured, a second server. Each database is queried for organisation,
' individual, relationship and domain-root matches, keeping counts and the last match across all
' databases. One unambiguous match is passed to FileTheMail; otherwise the unfiled outcome is
' appended to the ByRef billing and mileage strings, written back to the item and saved.
Imports System.Data.SqlClient

Partial Public NotInheritable Class AutoFilterProcessor
    Implements IDisposable

    ''' <summary>
    ''' oMailItem is late-bound, so Subject, BillingInformation, Mileage and Save are resolved at
    ''' run time. strBillingInformation and strMileage are ByRef and are only appended to on the
    ''' path where nothing is filed, so the caller sees the accumulated text.
    ''' </summary>
    Public Sub ProcessToCCMessage(ByVal oMailItem As Object, ByVal strSource As String, ByVal strTo As String, ByRef strBillingInformation As String, ByRef strMileage As String)

        ' UCase makes the tag checks case-insensitive, and they are tested in this order. A tagged
        ' subject never reaches the search in the Else branch, so the message is left unfiled
        ' whatever boolFullDetails is; the flag only decides whether the skip is logged.
        If InStr(UCase(oMailItem.subject), "[PRIVATE]") <> 0 Then
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Mail Ignored [PRIVATE] - " & oMailItem.Subject)
                Exit Sub
            End If
        ElseIf InStr(UCase(oMailItem.subject), "[PERSONAL]") <> 0 Then
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Mail Ignored [PERSONAL] - " & oMailItem.Subject)
                Exit Sub
            End If
        ElseIf InStr(UCase(oMailItem.subject), "[DO NOT FILE]") <> 0 Then
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Mail Ignored [DO NOT FILE] - " & oMailItem.Subject)
                Exit Sub
            End If
        Else

            Dim sqlConnectS As String
            ' The array starts with slots 0 and 1, and entries are written from index 1 upward.
            ' After each write it grows by one, so the top slot is always empty and slot 0 is
            ' never used.
            Dim aryConnectionStringsS(1) As String

            ' The same Companies query is reused for the second server. Ordering by company name
            ' fixes the order in which databases are searched, which decides which match is kept
            ' last when several exist.
            sqlConnectS = "SELECT * FROM Companies order by fldCompanyName"

            Using cnConnectionStringsS As SqlConnection = New SqlConnection(lplCnnStr)
                cnConnectionStringsS.Open()

                Using cmdConnectionStringsS As SqlCommand = New SqlCommand(sqlConnectS, cnConnectionStringsS)

                    'For RecordReader 

                    Using rdrConnectionStringsS As SqlDataReader = cmdConnectionStringsS.ExecuteReader()
                        Do While rdrConnectionStringsS.Read
                            If boolFullDetails Then
                                ' Logs the connection string exactly as it is about to be stored:
                                ' server prefix, the company's fldPath, then the MARS option.
                                MainForm.fgLog.AddItem("Loading Connection Strings - " & cnnSTRServer & rdrConnectionStringsS.Item("fldPath") & ";MultipleActiveResultSets=true" & " - " & oMailItem.Subject)
                            End If

                            ' Trace with two companies A and B: A goes into slot 1 and the array
                            ' grows to UBound 2; B goes into slot 2 and the array grows to UBound
                            ' 3, leaving slot 3 empty.
                            aryConnectionStringsS(UBound(aryConnectionStringsS)) = cnnSTRServer & rdrConnectionStringsS.Item("fldPath") & ";MultipleActiveResultSets=true"
                            ReDim Preserve aryConnectionStringsS(UBound(aryConnectionStringsS) + 1)
                        Loop
                    End Using
                End Using
            End Using

            'code for others
            If lplCnnStrOther <> "" Then
                ' Runs only when a second server's connection string is set. It appends that
                ' server's companies to the same array, after the main server's entries.
                Using cnConnectionStringsS As SqlConnection = New SqlConnection(lplCnnStrOther)
                    cnConnectionStringsS.Open()

                    Using cmdConnectionStringsS As SqlCommand = New SqlCommand(sqlConnectS, cnConnectionStringsS)

                        'For RecordReader 

                        Using rdrConnectionStringsS As SqlDataReader = cmdConnectionStringsS.ExecuteReader()
                            Do While rdrConnectionStringsS.Read
                                If boolFullDetails Then
                                    MainForm.fgLog.AddItem("Loading Connection Strings - " & cnnSTROtherServer & rdrConnectionStringsS.Item("fldPath") & ";MultipleActiveResultSets=true" & " - " & oMailItem.Subject)
                                End If

                                ' Uses cnnSTROtherServer as the prefix so these databases are
                                ' reached on the second server, with the same slot-filling scheme
                                ' as above.
                                aryConnectionStringsS(UBound(aryConnectionStringsS)) = cnnSTROtherServer & rdrConnectionStringsS.Item("fldPath") & ";MultipleActiveResultSets=true"
                                ReDim Preserve aryConnectionStringsS(UBound(aryConnectionStringsS) + 1)
                            Loop
                        End Using
                    End Using
                End Using
            End If
            'code for others

            Dim intAfC As Integer
            Dim intAfCor As Integer
            Dim intAfRel As Integer
            Dim intAfRoot As Integer
            Dim strAfDbName As String
            Dim strAfFnDbName As String
            Dim strAfOnDbName As String
            Dim strAfCorDbName As String
            Dim strAfRelDbName As String
            Dim strAfRoot As String
            Dim strAfRootDbName As String
            Dim strAfC As String
            Dim strAfCorFromC As String
            Dim strAfRelFromClass As String
            Dim strAfRelToID As String
            Dim strAfRelToClass As String
            Dim strAfRelFromID As String
            Dim strRoot As String

            Dim strAFsqlSE As String
            Dim strCSAFsqlSE As String
            Dim strCSAAFsqlSE As String
            Dim strRelsqlSE As String
            Dim strRelAFsqlSE As String
            Dim strRelAAFsqlSE As String
            Dim strRootsqlSE As String

            ' The address from strTo is reduced once here and then only bound as the @eMail
            ' parameter, never concatenated into SQL.
            Dim strEMail As String = UnquoteSqlLiteral(strTo)

            ' Organisation and individual matches each come from a main table and from
            ' AdditionalAddresseseMails, selected by fldReccType ORG or CON. All of these lookups
            ' filter on their autofile flag being 'Y'.
            strAFsqlSE = "Select * from LocalSalesNames where fldAutofileInhibit = 'Y' and fldRooteMail = @eMail"
            strCSAFsqlSE = "Select * from Contacts where fldAutofileInhibit = 'Y' and fldeMail = @eMail"
            strRelsqlSE = "Select * from Relate where fldConAutofileInhibit = 'Y' and fldConeMail = @eMail"
            strCSAAFsqlSE = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'ORG' and fldeMail = @eMail"
            strRelAFsqlSE = "Select * from AdditionalAddresseseMails where fldAF = 'Y' and fldReccType = 'CON' and fldeMail = @eMail"
            ' For REL additional addresses the join returns the Relate row itself, so the reader
            ' below can take fldFromClass, fldFromID, fldToClass and fldToID just as for a direct
            ' Relate match.
            strRelAAFsqlSE = "Select r.* from AdditionalAddresseseMails a inner join Relate r on a.fldReccid = r.fldReference where a.fldAF = 'Y' and a.fldReccType = 'REL' and a.fldeMail = @eMail"
            strRoot = Mid(strEMail, InStr(strEMail, "@"))
            strRootsqlSE = "Select * from LocalSalesNames where fldRoot = @Root"

            Dim i As Integer

            ' Runs from 1 to UBound minus 1, covering exactly the filled slots. With two companies
            ' UBound is 3, so i takes 1 and 2. With no companies UBound stays 1 and the loop does
            ' not run.
            For i = 1 To UBound(aryConnectionStringsS) - 1

                strAfDbName = aryConnectionStringsS(i)

                ' The short database name from GetDatabaseName is used only in log messages;
                ' connections use the full string.
                strAfFnDbName = GetDatabaseName(strAfDbName)

                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Connecting to Database " & strAfDbName)
                End If

                ' Each database is tried on its own, so a database that cannot be opened or
                ' queried does not stop the search of the rest.
                Try

                    Using cnAf As SqlConnection = New SqlConnection(strAfDbName)
                        cnAf.Open()
                        'Autofile
                        Using cmdAf As SqlCommand = New SqlCommand(strAFsqlSE, cnAf)
                            cmdAf.Parameters.AddWithValue("@eMail", strEMail)
                            'For RecordReader 
                            Using readerAf As SqlDataReader = cmdAf.ExecuteReader()
                                Do While readerAf.Read
                                    ' Counters and stored references are never reset between
                                    ' databases. The count totals matches everywhere, and strAfC
                                    ' holds the last one read. When the count ends at 1, it is the
                                    ' only match.
                                    intAfC = intAfC + 1
                                    strAfC = readerAf.Item("fldReference")
                                    strAfOnDbName = strAfDbName

                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on main Organisation record reference " & strAfC & " in database " & strAfFnDbName)
                                    End If
                                Loop
                            End Using
                        End Using

                        ' A hit on an organisation's additional address counts toward the same
                        ' organisation counter as a main-record hit.
                        Using cmdAfCSAddress As SqlCommand = New SqlCommand(strCSAAFsqlSE, cnAf)
                            cmdAfCSAddress.Parameters.AddWithValue("@eMail", strEMail)
                            'For RecordReader 
                            Using readerCSAAfAddress As SqlDataReader = cmdAfCSAddress.ExecuteReader()
                                Do While readerCSAAfAddress.Read
                                    intAfC = intAfC + 1
                                    ' On additional-address rows the owning record's reference is
                                    ' in fldReccid rather than fldReference.
                                    strAfC = readerCSAAfAddress.Item("fldReccid")
                                    strAfOnDbName = strAfDbName
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on Organisation additional address record reference " & strAfC & " in database " & strAfFnDbName)
                                    End If
                                Loop
                            End Using
                        End Using

                        ' Individual matches use their own counter and database name, so they can
                        ' be filed independently of organisation matches.
                        Using cmdAfC As SqlCommand = New SqlCommand(strCSAFsqlSE, cnAf)
                            cmdAfC.Parameters.AddWithValue("@eMail", strEMail)
                            'For RecordReader 
                            Using readerCAf As SqlDataReader = cmdAfC.ExecuteReader()
                                Do While readerCAf.Read
                                    intAfCor = intAfCor + 1
                                    strAfCorFromC = readerCAf.Item("fldReference")
                                    strAfCorDbName = strAfDbName
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on main Individual record reference " & strAfCorFromC & " in database " & strAfFnDbName)
                                    End If
                                Loop
                            End Using
                        End Using

                        Using cmdAfCorAddress As SqlCommand = New SqlCommand(strRelAFsqlSE, cnAf)
                            cmdAfCorAddress.Parameters.AddWithValue("@eMail", strEMail)
                            'For RecordReader 
                            Using readerCorAfAddress As SqlDataReader = cmdAfCorAddress.ExecuteReader()
                                Do While readerCorAfAddress.Read
                                    intAfCor = intAfCor + 1
                                    strAfCorFromC = readerCorAfAddress.Item("fldReccid")
                                    strAfCorDbName = strAfDbName
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on Individual additional address record reference " & strAfCorFromC & " in database " & strAfFnDbName)
                                    End If
                                Loop
                            End Using
                        End Using

                        ' A relationship match records both ends and their classes, which later
                        ' decide which record or records receive the mail.
                        Using cmdAfR As SqlCommand = New SqlCommand(strRelsqlSE, cnAf)
                            cmdAfR.Parameters.AddWithValue("@eMail", strEMail)
                            'For RecordReader 
                            Using readerRAf As SqlDataReader = cmdAfR.ExecuteReader()
                                Do While readerRAf.Read
                                    intAfRel = intAfRel + 1
                                    strAfRelDbName = strAfDbName
                                    strAfRelFromClass = readerRAf.Item("fldFromClass")
                                    strAfRelFromID = readerRAf.Item("fldFromID")
                                    strAfRelToClass = readerRAf.Item("fldToClass")
                                    strAfRelToID = readerRAf.Item("fldToID")
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on main relationship record between reference " & strAfRelFromClass & "/" & strAfRelFromID & " & " & strAfRelToClass & "/" & strAfRelToID & " in database " & strAfFnDbName)
                                    End If
                                Loop
                            End Using
                        End Using

                        Using cmdAfRR As SqlCommand = New SqlCommand(strRelAAFsqlSE, cnAf)
                            cmdAfRR.Parameters.AddWithValue("@eMail", strEMail)
                            'For RecordReader 
                            Using readerRRAf As SqlDataReader = cmdAfRR.ExecuteReader()
                                Do While readerRRAf.Read
                                    intAfRel = intAfRel + 1
                                    strAfRelDbName = strAfDbName
                                    strAfRelFromClass = readerRRAf.Item("fldFromClass")
                                    strAfRelFromID = readerRRAf.Item("fldFromID")
                                    strAfRelToClass = readerRRAf.Item("fldToClass")
                                    strAfRelToID = readerRRAf.Item("fldToID")
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Email found on relationship additonal address record between reference " & strAfRelFromClass & "/" & strAfRelFromID & " & " & strAfRelToClass & "/" & strAfRelToID & " in database " & strAfFnDbName)
                                    End If
                                Loop
                            End Using
                        End Using

                        ' The root lookup runs in every database and is counted separately. It is
                        ' only used when the direct matches do not give a single result.
                        Using cmdAfRt As SqlCommand = New SqlCommand(strRootsqlSE, cnAf)
                            cmdAfRt.Parameters.AddWithValue("@Root", strRoot)
                            'For RecordReader 
                            Using readerRtAf As SqlDataReader = cmdAfRt.ExecuteReader()
                                Do While readerRtAf.Read
                                    intAfRoot = intAfRoot + 1
                                    strAfRoot = readerRtAf.Item("fldReference")
                                    strAfRootDbName = strAfDbName
                                    If boolFullDetails Then
                                        MainForm.fgLog.AddItem("Root found on main Organisation record reference " & strAfRoot & " in database " & strAfFnDbName)
                                    End If
                                Loop
                            End Using
                        End Using

                    End Using

                Catch
                    ' Any failure while connecting or querying lands here. Matches already counted
                    ' from that database before the failure stay counted.
                    If boolFullDetails Then
                        MainForm.fgLog.AddItem("Outgoing - Company exists in the Company list but we can't connect to its corresponding database ! " & strAfDbName)
                    End If
                End Try
            Next i

            '4 cases:
            '1 org, no ind, no relate
            '1 ind, no org, no relate
            '1 relate, no org, no ind
            '-> OK
            '1 relate (which can be either ORG/ORG, CON/ORG or ORG/CON)
            'Root match

            If intAfC + intAfCor + intAfRel = 1 Then
                ' Because the three direct counters sum to exactly one, only one of them is 1, and
                ' its stored reference and database name belong to that single match.
                If intAfC = 1 Then
                    If boolFullDetails Then
                        MainForm.fgLog.AddItem("Filing - 1 Organisation eMail To/CC Match found - " & oMailItem.Subject)
                    End If
                    Call FileTheMail(oMailItem, "ORG", strAfOnDbName, strAfC, 0, 0, "N", "IN", strBillingInformation, strMileage, strTo, "", False)
                    Exit Sub
                ElseIf intAfCor = 1 Then
                    If boolFullDetails Then
                        MainForm.fgLog.AddItem("Filing - 1 Individual eMail To/CC Match found - " & oMailItem.Subject)
                    End If
                    Call FileTheMail(oMailItem, "CON", strAfCorDbName, strAfCorFromC, 0, 0, "N", "IN", strBillingInformation, strMileage, strTo, "", False)
                    Exit Sub
                ElseIf intAfRel = 1 Then
                    ' A relationship is filed against its organisation ends: both ends for
                    ' ORG/ORG, only the ORG end for ORG/CON or CON/ORG, and both ends as
                    ' individuals for CON/CON. Any other class pair files nothing here and falls
                    ' through to the root check.
                    If strAfRelFromClass = "ORG" Then
                        If strAfRelToClass = "ORG" Then
                            If boolFullDetails Then
                                MainForm.fgLog.AddItem("Double Filing - 1 Relationship Organisation to Organisation To/CC eMail Match found - " & oMailItem.Subject)
                            End If
                            ' Both filings go to the same database, the one in which the
                            ' relationship was found.
                            Call FileTheMail(oMailItem, "ORG", strAfRelDbName, strAfRelFromID, 0, 0, "N", "IN", strBillingInformation, strMileage, strTo, "", False)
                            Call FileTheMail(oMailItem, "ORG", strAfRelDbName, strAfRelToID, 0, 0, "N", "IN", strBillingInformation, strMileage, strTo, "", False)
                            Exit Sub
                        ElseIf strAfRelToClass = "CON" Then
                            If boolFullDetails Then
                                MainForm.fgLog.AddItem("Filing - 1 Relationship Organisation to Individual To/CC eMail Match found - " & oMailItem.Subject)
                            End If
                            ' For an organisation-to-individual relationship only the From end is
                            ' filed; the individual's ID in strAfRelToID is not used.
                            Call FileTheMail(oMailItem, "ORG", strAfRelDbName, strAfRelFromID, 0, 0, "N", "IN", strBillingInformation, strMileage, strTo, "", False)
                            Exit Sub
                        End If
                    ElseIf strAfRelFromClass = "CON" Then
                        If strAfRelToClass = "CON" Then
                            If boolFullDetails Then
                                MainForm.fgLog.AddItem("Double Filing - 1 Relationship Individual to Individual To/CC eMail Match found - " & oMailItem.Subject)
                            End If
                            Call FileTheMail(oMailItem, "CON", strAfRelDbName, strAfRelFromID, 0, 0, "N", "IN", strBillingInformation, strMileage, strTo, "", False)
                            Call FileTheMail(oMailItem, "CON", strAfRelDbName, strAfRelToID, 0, 0, "N", "IN", strBillingInformation, strMileage, strTo, "", False)
                            Exit Sub
                        ElseIf strAfRelToClass = "ORG" Then
                            If boolFullDetails Then
                                MainForm.fgLog.AddItem("Filing - 1 Relationship Individual to Organisation To/CC eMail Match found - " & oMailItem.Subject)
                            End If
                            ' Here the organisation is the To end, so strAfRelToID is filed rather
                            ' than the From ID.
                            Call FileTheMail(oMailItem, "ORG", strAfRelDbName, strAfRelToID, 0, 0, "N", "IN", strBillingInformation, strMileage, strTo, "", False)
                            Exit Sub
                        End If
                    End If
                End If
            End If

            ' Reached when the direct total is 0 or at least 2, or when the relationship classes
            ' matched no branch. For example, with intAfC = 2 and intAfRoot = 1, the mail is filed
            ' to the root organisation.
            If intAfRoot = 1 Then
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Filing - 1 Organisation root Match found - " & oMailItem.Subject)
                End If
                ' Root filing passes "Y", "OUT", empty billing, mileage and address values and
                ' True, unlike the direct-match calls, so FileTheMail receives a different mode
                ' for root matches.
                Call FileTheMail(oMailItem, "ORG", strAfRootDbName, strAfRoot, 0, 0, "Y", "OUT", "", "", "", "", True)
                Exit Sub
            End If

            Dim intMatchCount As Integer

            ' Once here intAfRoot is never 1, so the total combines the direct counts with a root
            ' count of 0 or at least 2.
            intMatchCount = intAfC + intAfCor + intAfRel + intAfRoot

            If intMatchCount = 0 Then
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Not Filing - No Matches found - " & oMailItem.Subject)
                End If
                strBillingInformation = strBillingInformation & "No match " & strTo & " - Not filed: "
                ' Only the sources "Outlook" and "Exchange" add a mileage code; any other source
                ' leaves strMileage unchanged.
                If strSource = "Outlook" Then strMileage = strMileage & "OO*NONE: "
                If strSource = "Exchange" Then strMileage = strMileage & "OX*NONE: "
            Else
                strBillingInformation = strBillingInformation & intMatchCount & " matches " & strTo & " - Not filed: "
                ' With two matches from Outlook this appends "OO*NONE*2: ", recording how many
                ' candidates prevented filing.
                If strSource = "Outlook" Then strMileage = strMileage & "OO*NONE*" & intMatchCount & ": "
                If strSource = "Exchange" Then strMileage = strMileage & "OX*NONE*" & intMatchCount & ": "
            End If

            ' The accumulated strings are written to the item and saved only on this unfiled path;
            ' every filing branch above exits before reaching it.
            With oMailItem
                .billinginformation = strBillingInformation
                .mileage = strMileage
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Saving the Mail item - " & oMailItem.Subject)
                End If
                .Save()
            End With

        End If

    End Sub

    ''' <summary>
    ''' Removes one pair of surrounding single quotes and collapses doubled quotes inside them, so
    ''' "'O''Brien'" becomes "O'Brien". Nothing, values shorter than two characters, and values not
    ''' both starting and ending with a quote are returned unchanged.
    ''' </summary>
    Private Shared Function SqlLiteralValue(ByVal strValue As String) As String
        If strValue IsNot Nothing AndAlso strValue.Length >= 2 AndAlso strValue.StartsWith("'") AndAlso strValue.EndsWith("'") Then
            Return strValue.Substring(1, strValue.Length - 2).Replace("''", "'")
        End If
        Return strValue
    End Function

    ''' <summary>
    ''' Only records that disposal has happened by setting disposedValue; no resources are released
    ''' here, and repeated calls just set the flag again.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance, since Dispose(True) has
        ' already run.
        GC.SuppressFinalize(Me)
    End Sub
End Class
