' Files Outlook mail items for the auto-filer and answers SQL Server lookups that decide whether a
' message was already filed, excluded or needs an action row. Sent and received items enter
' through ProcessItemSent and ProcessIncomingToCC. These expand recipients into SMTP addresses,
' wrap each one in single quotes and hand it to ProcessOutgoingMailMessage or ProcessToCCMessage.
' Initialize builds the connection-string fields from registry settings and writes status lines to
' the MainForm log grid. The query helpers take their connection string or open connection as an
' argument. CreateAction and GetAccountPath also read the class fields mintDetailID and
' attspathroot.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop


Partial Public NotInheritable Class AutoFilterProcessor
    Implements IDisposable



    ''' <summary>
    ''' Saves the item as a .msg file under filerPath and stamps its BillingInformation and Mileage
    ''' with how many matches were found. The text is appended to the ByRef billingInfo and mileage,
    ''' so the caller sees the accumulated values afterwards. Saving the item and writing the .msg
    ''' file sit in separate Try blocks, so a failed property save still lets SaveAs run. Failures
    ''' are swallowed and logged only when boolFullDetails is True.
    ''' </summary>
    Private Sub FileInEmailFiler(ByVal oMailItem As Object, ByVal matches As Integer, ByVal filerPath As String, Optional ByRef billingInfo As String = "", Optional ByRef mileage As String = "")

        Dim subjstring As String
        Dim subjPlain As Regex
        Dim msgFilename As String
        Dim filecount As Integer

        ' The character class removes backslash, slash, colon, asterisk, question mark, double
        ' quote, angle brackets and pipe, which Windows rejects in file names.
        subjPlain = New Regex("[\\/:*?""<>|]")
        ' The subject is cut to 100 characters before the characters are removed, so the name can
        ' end up shorter than 100. filerPath is joined directly, so it must already end with a
        ' path separator.
        subjstring = subjPlain.Replace(Left(oMailItem.subject, 100), "")
        msgFilename = filerPath & subjstring & ".msg"
        filecount = 1
        ' Picks the first free name by appending a counter to the cleaned subject. For example, if
        ' "Re Invoice.msg" exists, it tries "Re Invoice1.msg", then "Re Invoice2.msg", and so on.
        Do While System.IO.File.Exists(msgFilename)
            msgFilename = filerPath & subjstring & filecount & ".msg"

            filecount += 1
        Loop


        ' With matches = 3, this appends "3 matches - Sent to Email Manager: ". Zero or a negative
        ' count takes the "No matches" text.
        If matches > 0 Then
            billingInfo &= matches & " matches - Sent to Email Manager: "

        Else
            billingInfo &= "No matches - Sent to Email Manager: "

        End If
        ' Adds a marker such as "FILER*3: " after whatever mileage text was passed in.
        mileage &= "FILER*" & matches & ": "

        oMailItem.BillingInformation = billingInfo
        oMailItem.mileage = mileage
        ' The item is saved first so the new billing and mileage values persist on the Outlook
        ' item itself, independent of the .msg copy.
        Try
            oMailItem.save
            If boolFullDetails = True Then

                MainForm.fgLog.AddItem("Outlook eMail Mileage And Billing info Set To 'Filed In Email Manager' for the Mail item - " & oMailItem.Subject)
                MainForm.fgLog.AddItem("Outlook eMail saved ")

            End If

        Catch ex As Exception
            If boolFullDetails = True Then
                MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 10")
                MainForm.fgLog.AddItem("Outlook eMail not saved ")
            End If
        End Try
        ' SaveAs writes a copy to the unique path chosen above. An error here is only logged, and
        ' the caller is not told.
        Try
            oMailItem.saveas(msgFilename)

            If boolFullDetails = True Then

                MainForm.fgLog.AddItem("Outlook eMail saved to Email Manager - Mail item - " & oMailItem.Subject)

            End If

        Catch ex As Exception
            If boolFullDetails = True Then

                MainForm.fgLog.AddItem("Unable to save email to Email Manager ")

            End If

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when EmailExclusions holds at least one row for this domain and user code. A
    ''' null domain or user code is matched as an empty string. The connection is opened per call,
    ''' and Finally disposes it even though the Return happens inside the Using blocks. Errors from
    ''' Open or the query reach the caller.
    ''' </summary>
    Private Function IsDomainIgnored(ByVal domain As String, ByVal usercode As String, ByVal cnnstr As String) As Boolean

        Dim lstrsql As String
        Dim lSQLCnn As SqlConnection

        lSQLCnn = New SqlConnection(cnnstr)
        Try
            lSQLCnn.Open()
            lstrsql = "SELECT fldReference FROM EmailExclusions WHERE fldEmailDomain = @domain AND fldUserCode = @usercode"
            Using objCmd1 As New SqlCommand(lstrsql, lSQLCnn)
                objCmd1.Parameters.AddWithValue("@domain", If(domain, ""))
                objCmd1.Parameters.AddWithValue("@usercode", If(usercode, ""))
                Using objRdr As SqlDataReader = objCmd1.ExecuteReader()
                    If objRdr.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        Finally
            If lSQLCnn IsNot Nothing Then
                lSQLCnn.Dispose()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Works like IsDomainIgnored but matches a whole address against the same fldEmailDomain
    ''' column. The address is first stripped of the single quotes that ProcessRecipients and
    ''' ProcessIncomingToCC put around it.
    ''' </summary>
    Private Function IseMailIgnored(ByVal email As String, ByVal usercode As String, ByVal cnnstr As String) As Boolean

        Dim lstrsql As String
        Dim lSQLCnn As SqlConnection

        lSQLCnn = New SqlConnection(cnnstr)
        Try
            lSQLCnn.Open()
            lstrsql = "SELECT fldReference FROM EmailExclusions WHERE fldEmailDomain = @email AND fldUserCode = @usercode"
            Using objCmd1 As New SqlCommand(lstrsql, lSQLCnn)
                objCmd1.Parameters.AddWithValue("@email", UnquoteSqlLiteral(email))
                objCmd1.Parameters.AddWithValue("@usercode", If(usercode, ""))
                Using objRdr As SqlDataReader = objCmd1.ExecuteReader()
                    If objRdr.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        Finally
            If lSQLCnn IsNot Nothing Then
                lSQLCnn.Dispose()
            End If
        End Try

    End Function

    Private Shared Function UnquoteSqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
            Return value.Substring(1, value.Length - 2).Replace("''", "'")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Returns True when Details already has a row with the same record type, record id, sender and
    ''' received date. Whenever the sender appears in EmailExceptions, the NOT IN clause makes the
    ''' result False, so such senders are never reported as already filed.
    ''' </summary>
    Private Function AlreadyFiled(ByVal dteRecDate As Date, ByVal strSender As String, ByVal strReccType As String, ByVal strDBCnnstr As String, ByVal strReccid As String) As Boolean
        Dim strSQLcmd As String

        Dim dteSentDate As String

        ' The date is sent as text in a yyyy-MM-dd HH:mm:ss form, so fractions of a second do not
        ' take part in the match.
        dteSentDate = Format(dteRecDate, "yyyy-MM-dd HH:mm:ss")

        Using sSQLCnn As New SqlConnection(strDBCnnstr)

            sSQLCnn.Open()
            strSQLcmd = "SELECT fldReference FROM Details where fldReccType = @ReccType AND fldReccID = @ReccID AND fldReccSNID = @Sender AND fldReccDate = @RecDate AND @Sender NOT IN (SELECT fldEmail FROM EmailExceptions)"
            Using objCmd As New SqlCommand(strSQLcmd, sSQLCnn)
                objCmd.Parameters.AddWithValue("@ReccType", If(strReccType, ""))
                objCmd.Parameters.AddWithValue("@ReccID", If(strReccid, ""))
                objCmd.Parameters.AddWithValue("@Sender", If(strSender, ""))
                objCmd.Parameters.AddWithValue("@RecDate", dteSentDate)
                Using objRdr As SqlDataReader = objCmd.ExecuteReader
                    If objRdr.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns True when the record already has a Details row with this entry id. Null arguments
    ''' are compared as empty strings.
    ''' </summary>
    Private Function CheckEntryID(ByVal strDBCnnstr As String, ByVal strReccType As String, ByVal strReccid As String, ByVal strEntryID As String) As Boolean
        Dim strSQLcmd As String

        Using sSQLCnn As New SqlConnection(strDBCnnstr)

            sSQLCnn.Open()
            strSQLcmd = "SELECT fldReference FROM Details where fldReccType = @ReccType AND fldReccID = @ReccID AND fldEntryID = @EntryID"
            Using objCmd As New SqlCommand(strSQLcmd, sSQLCnn)
                objCmd.Parameters.AddWithValue("@ReccType", If(strReccType, ""))
                objCmd.Parameters.AddWithValue("@ReccID", If(strReccid, ""))
                objCmd.Parameters.AddWithValue("@EntryID", If(strEntryID, ""))
                Using objRdr As SqlDataReader = objCmd.ExecuteReader
                    If objRdr.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Inserts one Actions row for the record, described as "New Autofiled Email" with status "N",
    ''' the mail subject as its comment, and the created, action-by and diary dates set to the
    ''' current time. The row is linked to whatever mintDetailID holds at call time, so that field
    ''' has to be set for the related Details row before this runs.
    ''' </summary>
    Private Sub CreateAction(ByVal oMailItem As Object, ByVal strUser As String, ByVal strReccType As String, ByVal strDBCnnstr As String, ByVal strReccid As String, ByVal intEventRef As Integer, ByVal intEventType As Integer)
        Dim lSQLCnn As SqlConnection
        lSQLCnn = New SqlConnection(strDBCnnstr)
        Try
            lSQLCnn.Open()
            Dim lSQLInpCmd As String = "INSERT INTO Actions (fldInstigator, fldReccType, fldReccID, fldUser, fldDept, fldDateCreated,fldActionBy, fldInstigatorAlert, fldDescription, fldContact, fldComment, fldStatus, fldDoneBy, fldAlert, fldUserCompleted, fldDiaryDate, fldEvent, fldEventType, fldThread, fldSchedule, fldDetailId, fldFixed, fldRelRef) VALUES (@fldInstigator, @fldReccType, @fldReccID, @fldUser, @fldDept, @fldDateCreated, @fldActionBy, @fldInstigatorAlert, @fldDescription, @fldContact, @fldComment, @fldStatus, @fldDoneBy, @fldAlert, @fldUserCompleted, @fldDiaryDate, @fldEvent, @fldEventType, @fldThread, @fldSchedule, @fldDetailId, @fldFixed, @fldRelRef); SELECT SCOPE_IDENTITY()"

            Using objCmd1 As New SqlCommand(lSQLInpCmd, lSQLCnn)

                With objCmd1
                    .Parameters.Add("@fldInstigator", SqlDbType.NVarChar)
                    .Parameters("@fldInstigator").Value = strUser
                    .Parameters.Add("@fldReccType", SqlDbType.NVarChar)
                    .Parameters("@fldReccType").Value = strReccType
                    .Parameters.Add("@fldReccID", SqlDbType.NVarChar)
                    .Parameters("@fldReccID").Value = strReccid
                    .Parameters.Add("@fldContact", SqlDbType.Int)
                    .Parameters("@fldContact").Value = 0
                    .Parameters.Add("@fldUser", SqlDbType.NVarChar)
                    .Parameters("@fldUser").Value = strUser
                    .Parameters.Add("@fldDept", SqlDbType.NVarChar)
                    .Parameters("@fldDept").Value = 0
                    .Parameters.Add("@fldDateCreated", SqlDbType.DateTime)
                    .Parameters("@fldDateCreated").Value = Now()
                    .Parameters.Add("@fldActionBy", SqlDbType.DateTime)
                    .Parameters("@fldActionBy").Value = Now()
                    .Parameters.Add("@fldInstigatorAlert", SqlDbType.Int)
                    .Parameters("@fldInstigatorAlert").Value = 0
                    .Parameters.Add("@fldDescription", SqlDbType.NVarChar)
                    .Parameters("@fldDescription").Value = "New Autofiled Email"
                    .Parameters.Add("@fldComment", SqlDbType.NVarChar)
                    .Parameters("@fldComment").Value = oMailItem.subject
                    .Parameters.Add("@fldStatus", SqlDbType.NVarChar)
                    .Parameters("@fldStatus").Value = "N"
                    .Parameters.Add("@fldDoneBy", SqlDbType.NVarChar)
                    .Parameters("@fldDoneBy").Value = ""
                    .Parameters.Add("@fldAlert", SqlDbType.Bit)
                    .Parameters("@fldAlert").Value = False
                    .Parameters.Add("@fldUserCompleted", SqlDbType.NVarChar)
                    .Parameters("@fldUserCompleted").Value = ""
                    .Parameters.Add("@fldDiaryDate", SqlDbType.DateTime)
                    .Parameters("@fldDiaryDate").Value = Now()
                    .Parameters.Add("@fldEvent", SqlDbType.Int)
                    .Parameters("@fldEvent").Value = CStr(intEventRef)
                    .Parameters.Add("@fldEventType", SqlDbType.Int)
                    .Parameters("@fldEventType").Value = intEventType
                    .Parameters.Add("@fldThread", SqlDbType.Int)
                    .Parameters("@fldThread").Value = 0
                    .Parameters.Add("@fldSchedule", SqlDbType.Int)
                    .Parameters("@fldSchedule").Value = 0
                    .Parameters.Add("@fldDetailId", SqlDbType.Int)
                    ' mintDetailID is a class field, not a parameter, so a stale value links the
                    ' action to the wrong detail row.
                    .Parameters("@fldDetailId").Value = mintDetailID
                    .Parameters.Add("@fldFixed", SqlDbType.Bit)
                    .Parameters("@fldFixed").Value = False
                    .Parameters.Add("@fldRelRef", SqlDbType.Int)
                    .Parameters("@fldRelRef").Value = 0

                    ' ExecuteScalar returns the new identity from SCOPE_IDENTITY, but the value is
                    ' discarded.
                    .ExecuteScalar()

                End With
            End Using
        Finally
            If lSQLCnn IsNot Nothing Then
                lSQLCnn.Dispose()
            End If
        End Try

        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns the text between "Catalog=" and ";MultipleActiveResultSets=true". For example, "Data
    ''' Source=S;Initial Catalog=LO;MultipleActiveResultSets=true" gives "LO". Both searches are
    ''' case-sensitive. If either marker is missing, IndexOf yields -1 and Substring throws.
    ''' </summary>
    Private Function GetDatabaseName(ByVal strThisCnnstr As String) As String
        Dim position As Integer
        Dim position2 As Integer

        position = strThisCnnstr.IndexOf("Catalog=")

        position2 = strThisCnnstr.IndexOf(";MultipleActiveResultSets=true")

        Return strThisCnnstr.Substring(position + 8, position2 - position - 8)

    End Function
    ''' <summary>
    ''' Builds the folder attspathroot + type + "-" + id, for example "CL-42" for type "CL" and id
    ''' 42, and creates it. CreateDirectory does nothing if the folder exists. No trailing separator
    ''' is added to the returned path.
    ''' </summary>
    Public Function GetAccountPath(ByVal strReccType As String, ByVal strReccid As Integer) As String

        Dim strAccountPath As String

        strAccountPath = attspathroot & strReccType & "-" & strReccid
        System.IO.Directory.CreateDirectory(strAccountPath)
        Return strAccountPath

    End Function

    ''' <summary>
    ''' Hands out the next attachment number for a record type and id, using the caller's
    ''' already-open connection, which the caller still owns. If the stored last number is 7, it
    ''' returns 8 and writes 8 back. With no row, it returns 1 and inserts a row holding 1. A null
    ''' fldLastAttNo counts as 0. The read and the write are separate statements with no transaction
    ''' around them.
    ''' </summary>
    Public Function GetNewFileRef(ByVal conn As SqlConnection, ByVal strReccType As String, ByVal lngReccid As Long) As Long
        Dim strSQL As String
        Dim lngnewAttNo As Long
        Dim blnHasRows As Boolean

        strSQL = "SELECT * FROM ATTACHNOS WHERE fldRECCTYPE = @ReccType and fldReccid = " & lngReccid

        Using objCmd As New SqlCommand(strSQL, conn)
            objCmd.Parameters.AddWithValue("@ReccType", If(strReccType, ""))
            Using objRdr As SqlDataReader = objCmd.ExecuteReader()
                If objRdr.Read() = False Then
                    blnHasRows = False : lngnewAttNo = 1
                Else
                    blnHasRows = True : lngnewAttNo = IIf(IsDBNull(objRdr("fldLastAttNo")) = True, 0, objRdr("fldLastAttNo")) + 1
                End If
            End Using
        End Using

        ' The return value is set before the write, but an exception from the UPDATE or INSERT
        ' still leaves the method and reaches the caller.
        GetNewFileRef = lngnewAttNo

        If blnHasRows Then

            strSQL = "UPDATE ATTACHNOS SET fldLastAttNo = " & lngnewAttNo & " WHERE fldRECCTYPE = @ReccType and fldReccid = " & lngReccid

            Using objCmd1 As New SqlCommand(strSQL, conn)
                objCmd1.Parameters.AddWithValue("@ReccType", If(strReccType, ""))
                objCmd1.ExecuteNonQuery()

            End Using
            Exit Function

        Else
            strSQL = "INSERT INTO ATTACHNOS (fldReccType, fldReccID, fldLastAttNo) VALUES (@ReccType," & lngReccid & "," & lngnewAttNo & ")"

            Using objCmd1 As New SqlCommand(strSQL, conn)
                objCmd1.Parameters.AddWithValue("@ReccType", If(strReccType, ""))
                objCmd1.ExecuteNonQuery()

            End Using
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Accepts any non-null string containing "@" and makes no further checks of the address
    ''' format.
    ''' </summary>
    Private Shared Function IsValidSmtpAddress(ByVal address As String) As Boolean
        Return (address IsNot Nothing) AndAlso (address.Contains("@"))
    End Function
    ''' <summary>
    ''' Passes the address through only when the address type is exactly "SMTP" (case-sensitive);
    ''' every other type yields Nothing.
    ''' </summary>
    Private Shared Function ResolveSmtpAddress(ByVal type As String, ByVal address As String) _
        As String

        If type = "SMTP" Then
            Return address
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Shows the main form and reads the connection settings from the registry. The host and mode
    ''' values are required; the second host and both license-server values are optional.
    ''' </summary>
    Public Sub Initialize()

        MainForm.Show()
        MainForm.fgLog.AddItem("Logical Office Outlook Autofiler started !")
        MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Red")

        cnnSTRServer = GetSetting("Logical Office Evolution", "connSettings", "host", "")
        cnnSTROtherServer = GetSetting("Logical Office Evolution", "connSettings", "otherhost", "")
        Dim cnnSTRMode As String = GetSetting("Logical Office Evolution", "connSettings", "mode", "")
        Dim cnnstrLicserver As String = GetSetting("Logical Office Evolution", "connSettings", "licserver", "")
        Dim cnnstrlicserverOther As String = GetSetting("Logical Office Evolution", "connSettings", "otherhostlicserver", "")
        Dim CnnServerSettingsOK = True
        ' An empty mode or an empty host leaves the connection strings unset and takes the error
        ' path below.
        If cnnSTRMode = "" Then CnnServerSettingsOK = False
        If cnnSTRServer = "" Then CnnServerSettingsOK = False


        If CnnServerSettingsOK Then

            MainForm.fgLog.AddItem("Data server:" & cnnSTRServer)
            MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Red")
            ' The host, mode and license-server text are concatenated with no separator inserted,
            ' so the stored mode and license-server values must carry their own separators. Only
            ' the trailing ";" is added here.
            cnnSTRServer = "Data Source=" & cnnSTRServer & cnnSTRMode
            lplCnnStr = cnnSTRServer & cnnstrLicserver & ";"


            ' The second connection string is built only when a second host is configured, and it
            ' reuses the same mode text as the first.
            If cnnSTROtherServer <> "" Then
                MainForm.fgLog.AddItem("Data server:" & cnnSTROtherServer)
                MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Red")
                cnnSTROtherServer = "Data Source=" & cnnSTROtherServer & cnnSTRMode
                lplCnnStrOther = cnnSTROtherServer & cnnstrlicserverOther & ";"

            End If

        Else
            MainForm.fgLog.AddItem("Database Server or Connection mode not found !")
            MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Red")
            MainForm.fgLog.AddItem("please run Logical Office Evolution,")
            MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Red")
            MainForm.fgLog.AddItem("register the database server details and try again !")
            MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Red")

            ' On missing settings, the method only logs and shows a message box. Nothing stops
            ' later processing from running with empty connection strings.
            MsgBox("Database Server or Connection mode not found !" & vbCr & "Please close Outlook, Logical Office Evolution, register the database server details and try again !")


        End If


    End Sub


    ''' <summary>
    ''' Acts only when the outgoing checkbox is ticked and the item is a plain mail (IPM.Note).
    ''' Items whose Mileage contains "EW*" are skipped. Items with "EV*" whose history record is
    ''' still incomplete are completed through UpdateLOOutgoingMailMessage. Every other item is
    ''' processed once per recipient address.
    ''' </summary>
    Public Sub ProcessItemSent(ByVal Sentitem As Object)
        If MainForm.chkOut.Checked Then
            Dim Item As Outlook.MailItem
            Item = TryCast(Sentitem, Outlook.MailItem)
            If Item IsNot Nothing Then
                Dim strFlagRequest As String
                Dim strBillinginformation As String
                Dim strMileage As String
                If Item.MessageClass = "IPM.Note" Then
                    If InStr(Item.Mileage, "EW*") = 0 Then
                        If InStr(Item.Mileage, "EV*") = 0 Then
                            ' The three strings start as Nothing and are passed ByRef through
                            ' every recipient call, so whatever one recipient's processing leaves
                            ' in them is seen by the next.
                            ProcessRecipients(Item, strFlagRequest, strBillinginformation, strMileage)
                        Else ' EV* marks a history record that is not yet complete

                            If IsHistoryItemUnComplete(Item) Then
                                MainForm.fgLog.AddItem("Updating LO generated eMail -" & Item.Subject)
                                MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Green")
                                UpdateLOOutgoingMailMessage(Item, "Outlook") 'an existing incomplete messages has to be completed once the message is sent
                            Else
                                ProcessRecipients(Item, strFlagRequest, strBillinginformation, strMileage)
                            End If


                        End If

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each recipient's SMTP address is wrapped in single quotes before it is logged and passed on.
    ''' The quote-stripping lookups depend on that shape.
    ''' </summary>
    Private Sub ProcessRecipients(ByVal mail As Outlook.MailItem, ByRef strFlagRequest As String, ByRef strBillinginformation As String, ByRef strMileage As String)
        ' Loop through the recipients and get various info

        Dim Recips As Outlook.Recipients = mail.Recipients
        Dim SMTPAddr As String
        For Each address As String In GetSmtpAddresses(Recips)
            SMTPAddr = "'" & address & "'"
            MainForm.fgLog.AddItem("Processing Outlook eMail sent to " & SMTPAddr & "-" & mail.Subject)
            MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Green")
            ' With the test checkbox ticked, recipients are only logged and no mail is filed.
            If MainForm.chkTest.Checked = False Then
                ProcessOutgoingMailMessage(mail, "Outlook", SMTPAddr, strFlagRequest, strBillinginformation, strMileage)
            End If

        Next

        ' Releases the Recipients COM reference once all addresses have been handled.
        Runtime.InteropServices.Marshal.ReleaseComObject(Recips)
    End Sub

    ''' <summary>
    ''' Sends every SMTP address among a received mail's recipients to ProcessToCCMessage. Unlike
    ''' the sent path, this does not check the outgoing or test checkboxes. MessageClass and Subject
    ''' are read late-bound from the original object.
    ''' </summary>
    Public Sub ProcessIncomingToCC(ByVal Receiveditem As Object)


        Dim strBillinginformation As String
        Dim strMileage As String
        Dim SMTPAddress As String


        Dim Item As Outlook.MailItem
        Item = TryCast(Receiveditem, Outlook.MailItem)
        If Receiveditem IsNot Nothing Then
            If Receiveditem.MessageClass = "IPM.Note" Then

                Dim Recips As Outlook.Recipients = Item.Recipients

                'Call procedure to process all To and CC recipients
                ' Loop through the recipients and get various info
                For Each address As String In GetSmtpAddresses(Recips)
                    SMTPAddress = "'" & address & "'"
                    MainForm.fgLog.AddItem("Processing To/CC for incoming eMail sent to: " & SMTPAddress & "-" & Receiveditem.Subject)
                    MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Green")
                    ' The billing and mileage strings are shared across all recipients of the
                    ' item, so their values carry from one call to the next.
                    ProcessToCCMessage(Receiveditem, "Outlook", SMTPAddress, strBillinginformation, strMileage)

                Next

            End If
        End If
    End Sub

End Class
