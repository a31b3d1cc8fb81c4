' Files one Outlook mail item against an account: the message is saved as a .msg file in the
' account's folder, a Details row describing it is inserted, and the item's BillingInformation and
' Mileage fields are tagged with the account's local office. Two guards run first: an outbound
' item whose EntryID is already recorded is skipped, and an item matched by AlreadyFiled only gets
' an "Already Filed" tag and is saved. Otherwise the order is fixed: read the control value and
' attachments path, build the file name from GetNewFileRef, save the file, insert the row, point
' its originating file at itself, then save the item and, for outbound mail with the move option
' on, move it. The billing and mileage strings are ByRef, so text appended here reaches the caller
' and can build up across repeated calls. Progress is logged to MainForm.fgLog only when
' boolFullDetails is set.
Imports System.IO
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Security.AccessControl
Imports Microsoft.Office.Interop.Outlook
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class AutoFilterProcessor
    Implements IDisposable

#Region "Members"
    ''' <summary>
    ''' Holds the Details identity of the row most recently inserted by FileTheMail; it is set only
    ''' after the originating-file update has run, so the early exits and any failure before that
    ''' leave the previous value in place.
    ''' </summary>
    Private mintDetailID As Integer
#End Region

#Region "Filter Routine"
    '--------------------------------------------------------------------------------------
    'File the mail file - per client requirements
    'The message is saved against the account, recorded in the Details table and
    'the Outlook item is marked in its mileage and billing information.
    '--------------------------------------------------------------------------------------

    Private Sub FileTheMail(oMailItem As Object,
                            strReccType As String,
                            strDBCnnstr As String,
                            strReccid As String,
                            intEventRef As Integer,
                            intEventType As Integer,
                            strStatus As String,
                            strINOUT As String,
                            Optional ByRef strBillingInformation As String = "",
                            Optional ByRef strMileage As String = "",
                            Optional ByRef strTo As String = "",
                            Optional ByRef strFrom As String = "", Optional ByVal boolRoot As Boolean = False)
        '
        Dim intNewFileRef As Long
        Dim strCustomerFolder As String
        Dim strNewMessageFile As String
        Dim cn As SqlConnection
        Dim strCommand As String
        Dim intControl As Integer
        Dim intNewID As Integer
        Dim strLocalOffice As String
        Dim boolAttachmentFiled As Boolean = False
        Dim boolFolderFound As Boolean
        Dim olFolder As Object
        Dim i As Object

        ' Only outbound mail is matched on EntryID, because only outbound rows store an EntryID
        ' further down; inbound items rely on the sent-time and sender check that follows.
        If strINOUT = "OUT" Then
            If CheckEntryID(strDBCnnstr, strReccType, strReccid, oMailItem.EntryID) Then
                MainForm.fgLog.AddItem("Not Filed as already filed on this account - matched on EntryID")
                Exit Sub
            End If
        End If


        ' Both values are read once here because the duplicate check uses them and the insert
        ' later writes them to fldReccDate and fldReccSNID.
        Dim dteSentOn As DateTime = oMailItem.SentOn
        Dim strSenderSNid As String = oMailItem.SenderEmailAddress

        ' In this branch no file is written and no Details row is added; only the tags are
        ' appended and the item saved. Example: empty billing text, office "LO1" and strTo "x"
        ' give "Already Filed LO1 x: ".
        If AlreadyFiled(dteSentOn, strSenderSNid, strReccType, strDBCnnstr, strReccid) Then
            'Already Filed then just add to the mileage and the billing information.
            Using cnFiled As SqlConnection = New SqlConnection(strDBCnnstr)
                cnFiled.Open()

                ' ORG accounts take their local office from LocalSalesNames and CON accounts from
                ' Contacts; strReccid must convert with CInt or the method throws before anything
                ' is tagged.
                If strReccType = "ORG" Then
                    strCommand = "Select fldLOReference from LocalSalesNames where fldReference = " & CInt(strReccid)
                End If
                If strReccType = "CON" Then
                    strCommand = "Select fldLOReference from Contacts where fldReference = " & CInt(strReccid)
                End If

                Using command As SqlCommand = New SqlCommand(strCommand, cnFiled)
                    Using dr As SqlDataReader = command.ExecuteReader()
                        ' The result of Read is not checked, so the account row is expected to
                        ' exist for the given reference.
                        dr.Read()
                        strLocalOffice = dr.Item("fldLOReference")
                    End Using
                End Using
            End Using

            strBillingInformation = strBillingInformation & "Already Filed " & strLocalOffice & " " & strTo & ": "

            strMileage = strMileage & "Already Filed " & strLocalOffice & ": "

            ' These are late-bound property sets on the Object parameter; they change the item in
            ' memory and persist only when Save succeeds below.
            oMailItem.BillingInformation = strBillingInformation
            oMailItem.mileage = strMileage

            ' A failed save is only logged, and the method exits either way, so the caller cannot
            ' tell the two outcomes apart.
            Try
                oMailItem.save
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Outlook eMail Mileage and Billing info set to - Filed " & strLocalOffice)
                    MainForm.fgLog.AddItem("Outlook eMail saved ")
                End If
            Catch ex As Exception
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 9")
                    MainForm.fgLog.AddItem("Outlook eMail not saved ")
                End If
            End Try

            Exit Sub
        End If


        If boolFullDetails Then
            MainForm.fgLog.AddItem("File the mail - " & oMailItem.Subject)
            MainForm.fgLog.AddItem("Parameters - " & strReccType & " - " & strDBCnnstr & " - " & strReccid & " - " & intEventRef & " - " & intEventType & " - " & strStatus & " - " & strINOUT)
        End If
        'Set the attachments Flag
        If oMailItem.Attachments.Count > 0 Then
            boolAttachmentFiled = True
        End If

        'Get the path details - This now reads control from control panel.
        Dim i2 As Integer
        ' Row 0 is skipped. The row whose column 5 equals the connection string supplies column 4;
        ' if several match, the last one wins, and if none match intControl stays 0.
        For i2 = 1 To MainForm.fgControl.Rows.Count - 1
            If MainForm.fgControl.GetData(i2, 5) = strDBCnnstr Then
                intControl = MainForm.fgControl.GetData(i2, 4)
            End If
        Next

        ' The connection is opened outside a Using block, so the Finally at the end disposes it on
        ' every path; there is no Catch, so SQL or save errors still propagate to the caller.
        cn = New SqlConnection(strDBCnnstr)
        Try
            cn.Open()

            'check for attachemnt folder
            Using command As SqlCommand = New SqlCommand("SELECT * FROM Company where fldReference = 1", cn)
                Using dr As SqlDataReader = command.ExecuteReader()
                    While dr.Read()
                        attspathroot = If(IsDBNull(dr("fldAttsPath")), "", dr("fldAttsPath"))
                    End While
                End Using
            End Using

            'Get RecType and Path
            strCustomerFolder = GetAccountPath(strReccType, strReccid)

            'get the File Ref
            intNewFileRef = GetNewFileRef(cn, strReccType, strReccid)

            'create the new file
            strNewMessageFile = strCustomerFolder & "\" & strReccid & "-" & intNewFileRef & ".msg"
            ' The file name joins the account folder, the account reference and the new file
            ' reference; for example, folder F, reference 42 and file reference 7 give F\42-7.msg.
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Msg filing as  - " & strNewMessageFile)
            End If


            'Save the email as message
            oMailItem.saveas(strNewMessageFile)

            'Read the local office code of the account
            If strReccType = "ORG" Then
                ' The .msg file is already on disk at this point, so an exception from here on
                ' leaves the file written with no Details row for it.
                strCommand = "Select fldLOReference from LocalSalesNames where fldReference = " & CInt(strReccid)
            End If
            If strReccType = "CON" Then
                strCommand = "Select fldLOReference from Contacts where fldReference = " & CInt(strReccid)
            End If

            Using command As SqlCommand = New SqlCommand(strCommand, cn)
                Using dr As SqlDataReader = command.ExecuteReader()
                    dr.Read()
                    strLocalOffice = dr.Item("fldLOReference")
                End Using
            End Using

            If boolFullDetails Then
                MainForm.fgLog.AddItem("Updating database  - " & strReccType & " - " & strLocalOffice)
            End If

            'insert new file to app
            strCommand = "INSERT INTO Details " &
                                      "(fldApplication, fldReccType,fldReccID, fldDateTime, fldType, " &
                                      "fldDept, fldUser, fldComment, fldContact, fldInvoiceTranRef, " &
                                      "fldFilePath, fldInOut, fldSMSNumberUsed,fldVersion,fldComplete, " &
                                      "fldOriginatingFile, fldRecRef,fldEvent, fldEventType,fldKeyFile," &
                                      "fldFileTypeCode,fldPack,fldQuoteref,fldPromoType,fldPromotion," &
                                      "fldBundleFolder,fldBundleSelect,fldReccStatus,fldReccDate,fldReccSNID,fldEntryID,fldControl) VALUES " &
                                      "(@fldApplication, @fldReccType, @fldReccID, @fldDateTime, @fldType, " &
                                      "@fldDept, @fldUser, @fldComment, @fldContact, @fldInvoiceTranRef, " &
                                      "@fldFilePath, @fldInOut, @fldSMSNumberUsed, @fldVersion,@fldComplete," &
                                      "@fldOriginatingFile,@fldRecRef,@fldEvent,@fldEventType,@fldKeyFile," &
                                      "@fldFileTypeCode,@fldPack,@fldQuoteref,@fldPromoType,@fldPromotion," &
                                      "@fldBundleFolder,@fldBundleSelect,@fldReccStatus,@fldReccDate,@fldReccSNID,@fldEntryID,@fldControl); " &
                                      "SELECT SCOPE_IDENTITY()"


            ' The INSERT and SELECT SCOPE_IDENTITY() run as one batch on the same connection, so
            ' ExecuteScalar returns the identity generated by this insert.
            Using newappcommand As SqlCommand = New SqlCommand(strCommand, cn)

                ''insert to app
                newappcommand.Parameters.Add("@fldApplication", SqlDbType.NVarChar)
                ' Columns the autofiler does not use are given fixed defaults: zeros for the
                ' numeric references, empty strings, "N" flags, version 1 and completion "C".
                newappcommand.Parameters("@fldApplication").Value = "SAGE"
                newappcommand.Parameters.Add("@fldReccType", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldReccType").Value = strReccType
                newappcommand.Parameters.Add("@fldReccID", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldReccID").Value = strReccid
                newappcommand.Parameters.Add("@fldDateTime", SqlDbType.DateTime)
                ' Direction picks the source of each of three values: outbound uses SentOn,
                ' SenderName and strTo, while inbound uses ReceivedTime, ReceivedByName and
                ' strFrom.
                If strINOUT = "OUT" Then
                    newappcommand.Parameters("@fldDateTime").Value = oMailItem.senton
                Else
                    newappcommand.Parameters("@fldDateTime").Value = oMailItem.ReceivedTime
                End If

                newappcommand.Parameters.Add("@fldType", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldType").Value = "eMail Autofiler"
                newappcommand.Parameters.Add("@fldDept", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldDept").Value = ""
                newappcommand.Parameters.Add("@fldUser", SqlDbType.NVarChar)
                If strINOUT = "OUT" Then
                    newappcommand.Parameters("@fldUser").Value = oMailItem.SenderName
                Else
                    newappcommand.Parameters("@fldUser").Value = oMailItem.ReceivedByName
                End If

                newappcommand.Parameters.Add("@fldComment", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldComment").Value = oMailItem.subject
                newappcommand.Parameters.Add("@fldContact", SqlDbType.NVarChar)

                If strINOUT = "OUT" Then
                    ' Apostrophes are stripped from the contact text even though the value is
                    ' passed as a parameter.
                    newappcommand.Parameters("@fldContact").Value = strTo.Replace("'", "")
                Else
                    newappcommand.Parameters("@fldContact").Value = strFrom.Replace("'", "")
                End If

                newappcommand.Parameters.Add("@fldInvoiceTranRef", SqlDbType.Int)
                newappcommand.Parameters("@fldInvoiceTranRef").Value = 0
                newappcommand.Parameters.Add("@fldFilePath", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldFilePath").Value = strNewMessageFile
                newappcommand.Parameters.Add("@fldInOut", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldInOut").Value = strINOUT
                newappcommand.Parameters.Add("@fldSMSNumberUsed", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldSMSNumberUsed").Value = ""
                newappcommand.Parameters.Add("@fldVersion", SqlDbType.Int)
                newappcommand.Parameters("@fldVersion").Value = 1
                newappcommand.Parameters.Add("@fldComplete", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldComplete").Value = "C"
                newappcommand.Parameters.Add("@fldOriginatingFile", SqlDbType.Int)
                newappcommand.Parameters("@fldOriginatingFile").Value = 0
                newappcommand.Parameters.Add("@fldRecRef", SqlDbType.Int)
                ' fldRecRef carries the same file reference that was used in the .msg file name,
                ' which links the row to its file.
                newappcommand.Parameters("@fldRecRef").Value = intNewFileRef
                newappcommand.Parameters.Add("@fldEventType", SqlDbType.Int)
                newappcommand.Parameters("@fldEventType").Value = intEventType
                newappcommand.Parameters.Add("@fldEvent", SqlDbType.Int)
                newappcommand.Parameters("@fldEvent").Value = intEventRef
                newappcommand.Parameters.Add("@fldKeyFile", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldKeyFile").Value = "N"
                newappcommand.Parameters.Add("@fldFileTypeCode", SqlDbType.Int)
                newappcommand.Parameters("@fldFileTypeCode").Value = 0
                newappcommand.Parameters.Add("@fldPack", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldPack").Value = "N"
                newappcommand.Parameters.Add("@fldQuoteref", SqlDbType.Int)
                newappcommand.Parameters("@fldQuoteref").Value = 0
                newappcommand.Parameters.Add("@fldPromoType", SqlDbType.Int)
                newappcommand.Parameters("@fldPromoType").Value = 0
                newappcommand.Parameters.Add("@fldPromotion", SqlDbType.Int)
                newappcommand.Parameters("@fldPromotion").Value = 0
                newappcommand.Parameters.Add("@fldBundleFolder", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldBundleFolder").Value = ""
                newappcommand.Parameters.Add("@fldBundleSelect", SqlDbType.NVarChar)
                newappcommand.Parameters("@fldBundleSelect").Value = ""

                newappcommand.Parameters.Add("@fldReccStatus", SqlDbType.NVarChar)
                If boolAttachmentFiled Then
                    newappcommand.Parameters("@fldReccStatus").Value = "ATT"
                Else
                    newappcommand.Parameters("@fldReccStatus").Value = ""
                End If

                newappcommand.Parameters.Add("@fldReccDate", SqlDbType.DateTime)
                ' The VB literal #12:00:00 AM# is the default DateTime value, so a SentOn equal to
                ' it is stored as NULL instead of that date.
                If dteSentOn = #12:00:00 AM# Then
                    newappcommand.Parameters("@fldReccDate").Value = DBNull.Value
                Else
                    newappcommand.Parameters("@fldReccDate").Value = dteSentOn
                End If

                newappcommand.Parameters.Add("@fldReccSNID", SqlDbType.NVarChar)
                ' A Nothing sender address also equals vbNullString here, so both it and an empty
                ' address store ""; anything longer than 250 characters is cut to its first 250.
                If strSenderSNid = vbNullString Then
                    newappcommand.Parameters("@fldReccSNID").Value = ""
                Else
                    newappcommand.Parameters("@fldReccSNID").Value = Left(strSenderSNid, 250)
                End If
                newappcommand.Parameters.Add("@fldEntryID", SqlDbType.NVarChar)
                ' Storing the EntryID for outbound mail is what lets the CheckEntryID guard at the
                ' top reject a second filing of the same sent item.
                If strINOUT = "OUT" Then
                    newappcommand.Parameters("@fldEntryID").Value = oMailItem.EntryID
                Else
                    newappcommand.Parameters("@fldEntryID").Value = ""
                End If
                newappcommand.Parameters.Add("@fldControl", SqlDbType.Int)
                newappcommand.Parameters("@fldControl").Value = intControl

                ' SCOPE_IDENTITY returns a decimal, which CInt converts to the integer row
                ' identity.
                intNewID = CInt(newappcommand.ExecuteScalar())
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Database updated Detail - " & intNewID)
                End If

                'end insert new file
                'set the originating file of the new record to itself
                strCommand = "Update Details set fldOriginatingFile = " & intNewID & " where fldReference = " & intNewID
                ' The row is inserted with fldOriginatingFile 0 and then set to its own identity
                ' by a separate statement, with no transaction around the two.
                Using updatecommand As SqlCommand = New SqlCommand(strCommand, cn)
                    updatecommand.ExecuteNonQuery()
                End Using

                ' The identity is kept in the class field so other members of the class can refer
                ' to the row just filed.
                mintDetailID = intNewID
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Originating file updated  - " & intNewID)
                End If
            End Using

            'Now set the mileage and billing information in the outlook message
            'then save and move to sent items filed if acting on an outbound email
            If boolRoot Then
                strBillingInformation = strBillingInformation & "Filed No Contact " & strLocalOffice & " " & strTo & ": "
                strMileage = strMileage & "Filed Root " & strLocalOffice & ": "
            Else
                strBillingInformation = strBillingInformation & "Filed " & strLocalOffice & " " & strTo & ": "
                strMileage = strMileage & "Filed " & strLocalOffice & ": "
            End If


            oMailItem.BillingInformation = strBillingInformation
            oMailItem.mileage = strMileage

            ' The Details row is already committed, so a failed save leaves the database filed but
            ' the Outlook item untagged. The "saved" line is logged only when the save worked.
            Try
                oMailItem.save
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Outlook eMail Mileage and Billing info set to - Filed " & strLocalOffice)
                    MainForm.fgLog.AddItem("Outlook eMail saved ")
                End If
            Catch ex As Exception
                If boolFullDetails Then
                    MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 8")
                End If
            End Try

            'Move sent messages over if flag is set
            If strINOUT = "OUT" Then
                ' The move happens only for outbound mail and only when the form's checkbox is
                ' ticked at the moment of filing.
                If MainForm.chkMoveFiledSent.Checked Then
                    ' CreateObject obtains an Outlook.Application and its MAPI namespace, from
                    ' which the default Sent Mail folder is taken; subfolders are then scanned by
                    ' their exact name.
                    olFolder = CreateObject("Outlook.Application").GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderSentMail)
                    ' Outlook collections are 1-based, so the loop runs from 1 to Count inclusive.
                    For i = 1 To olFolder.Folders.Count
                        If olFolder.Folders(i).name = "Sent Items Filed" Then
                            boolFolderFound = True
                            Exit For
                        End If
                    Next

                    ' boolFolderFound starts False, so the folder is created on the first run and
                    ' found on later runs.
                    If boolFolderFound = False Then
                        'Create Sent Items Filed.
                        olFolder.Folders.Add("Sent Items Filed")
                    End If

                    ' The move comes after the save so the tags are stored first; the target
                    ' subfolder is looked up by name, which works whether it was just created or
                    ' already existed.
                    oMailItem.Move(olFolder.Folders("Sent Items Filed"))
                    If boolFullDetails Then
                        MainForm.fgLog.AddItem("Outlook eMail Moved to Sent Items Filed")
                    End If
                End If
            End If

        Finally
            ' The connection is disposed here on every exit from the Try, including exceptions
            ' from SaveAs, the SQL commands or the move.
            If cn IsNot Nothing Then cn.Dispose()
        End Try
    End Sub
#End Region

End Class
