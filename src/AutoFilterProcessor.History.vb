' Handles mail items whose mileage field carries a marker such as "X*ACME*42": the text after the
' first asterisk is split into a company name (ACME) and a history id (42). The company name
' becomes the database name in the connection string, and the history id is looked up in that
' database's Details table. IsHistoryItemUnComplete reports whether that history row is still open
' ("U"). UpdateLOOutgoingMailMessage marks the row complete ("C"), finds the linked account's LO
' reference, writes it to BillingInformation and saves a copy of the mail to the row's file path.
' Both routines probe the primary server first and switch to the other server only when the
' connection cannot be opened, and they log to fgLog only when boolFullDetails is set.
Imports System.IO
Imports C1.Win.C1FlexGrid
Imports System.Data.SqlClient

Imports Outlook = Microsoft.Office.Interop.Outlook


Partial Public NotInheritable Class AutoFilterProcessor
    Implements IDisposable


    Private Sub UpdateLOOutgoingMailMessage(ByVal oMailItem As Object, ByVal strSource As String)
        ' A reply has been created by the user and they have failed to complete 
        ' entries in the history database 

        Dim strSQL As String
        Dim intContactID As Integer
        Dim strLOReference As String
        Dim CompName As String
        Dim strHistoryId As String
        Dim strDataBase As String

        Dim dtmStart As DateTime

        dtmStart = Now

        If boolFullDetails Then
            MainForm.fgLog.AddItem("Updating LO generated Outgoing  - Mileage " & oMailItem.mileage)
        End If

        ' Worked trace for "X*ACME*42": the first InStr gives 2, so Mid starts at 3 and yields
        ' "ACME*42". The second InStr gives 5, so the id is "42" and the name is the first 4
        ' characters. The marker needs both asterisks, because with no second one Mid receives a
        ' length of -1.
        CompName = Mid(oMailItem.mileage, InStr(oMailItem.mileage, "*") + 1)
        strHistoryId = Mid(CompName, InStr(CompName, "*") + 1)
        CompName = Mid(CompName, 1, InStr(CompName, "*") - 1)

        If Not IsValidCompanyName(CompName) Then
            If boolFullDetails Then MainForm.fgLog.AddItem("Cannot connect to Company specified in eMail ! " & CompName)
            Exit Sub
        End If

        ' The company name is placed after the server prefix, so it must pass IsValidCompanyName
        ' first. The opened connection is only a probe: if Open throws, the same database name is
        ' tried on cnnSTROtherServer instead. This happens only when that setting is non-empty.
        strDataBase = cnnSTRServer & CompName & ";MultipleActiveResultSets=true"
        If cnnSTROtherServer <> "" Then
            Try
                Using cnnHOTSEAT = New SqlConnection(strDataBase)
                    cnnHOTSEAT.Open()
                End Using
            Catch
                strDataBase = cnnSTROtherServer & CompName & ";MultipleActiveResultSets=true"
            End Try
        End If

        If boolFullDetails Then
            MainForm.fgLog.AddItem("Updating LO generated Outgoing  - Database " & strDataBase & " - History ID " & strHistoryId)
        End If

        Try

            Using cnnHOTSEAT As New SqlConnection(strDataBase)
                cnnHOTSEAT.Open()

                ' Passing the id through CInt means a non-numeric id fails here, inside the outer
                ' Try, and is logged as a connection failure.
                strSQL = "Select * from Details where fldReference = " & CStr(CInt(strHistoryId))

                'create the command object
                Using cmdHOTSEAT As New SqlCommand(strSQL, cnnHOTSEAT)
                    Using HistoryRecord As SqlDataReader = cmdHOTSEAT.ExecuteReader()
                        ' When no history row exists, the mail is restamped as REFILE for later
                        ' automatic filing. Exit Sub leaves the Using blocks, so the reader and
                        ' connection are still disposed.
                        If HistoryRecord.HasRows = False Then
                            ' The account reference does not exist so auto file the email
                            ' with a mileage of - REFILE
                            oMailItem.mileage = "REFILE"
                            oMailItem.BillingInformation = "Refile"
                            If boolFullDetails Then
                                MainForm.fgLog.AddItem("Saving the Mail item for REFILE - " & oMailItem.Subject)
                            End If

                            Try
                                oMailItem.save()
                            Catch axs As System.Exception
                                If boolFullDetails Then MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 5")
                            End Try

                            Exit Sub
                        Else
                            ' Only the first matching row is used. A fldReccType of "ORG" points
                            ' at LocalSalesNames, and any other type points at Contacts. Both are
                            ' keyed by fldReccid.
                            HistoryRecord.Read()
                            strLOReference = HistoryRecord.Item("fldFilePath")
                            Dim CompType As String = HistoryRecord.Item("fldReccType")
                            intContactID = HistoryRecord.Item("fldReccid")
                            If CompType = "ORG" Then
                                strSQL = "Select * from LocalSalesNames where fldReference = " & intContactID
                            Else
                                strSQL = "Select * from Contacts where fldReference = " & intContactID
                            End If


                        End If
                    End Using
                End Using

                ' This runs on the same connection after the Details reader has been disposed.
                Using cmdAccount As New SqlCommand(strSQL, cnnHOTSEAT)
                    Using rdrAccount As SqlDataReader = cmdAccount.ExecuteReader()

                        If rdrAccount.HasRows = True Then

                            rdrAccount.Read()

                            ' strDataBase is reused here to hold the account's LO reference, or
                            ' "Account Missing" when there is no row. Its value ends up in
                            ' BillingInformation below.
                            strDataBase = CStr(rdrAccount.Item("fldLOReference"))
                            If boolFullDetails Then
                                MainForm.fgLog.AddItem("Account found - " & strDataBase)
                            End If
                        Else
                            strDataBase = "Account Missing"
                        End If
                    End Using
                End Using

                If boolFullDetails Then MainForm.fgLog.AddItem("About to update History database item to complete - " & strHistoryId)
                ' The update is parameterised and stamps the row as complete with the current
                ' time, so a later IsHistoryItemUnComplete check no longer sees "U".
                strSQL = "UPDATE Details SET fldComplete = @fldComplete,     " & _
                    "fldDateTime = @fldDateTime " & _
                "WHERE fldReference = @fldReference"

                'create the command object
                Using cmdHOTSEAT As New SqlCommand(strSQL, cnnHOTSEAT)

                    'add parameters          
                    cmdHOTSEAT.Parameters.Add("@fldComplete", SqlDbType.NVarChar)
                    cmdHOTSEAT.Parameters("@fldComplete").Value = "C"
                    cmdHOTSEAT.Parameters.Add("@fldDateTime", SqlDbType.DateTime)
                    cmdHOTSEAT.Parameters("@fldDateTime").Value = Now
                    cmdHOTSEAT.Parameters.Add("@fldReference", SqlDbType.Int)
                    cmdHOTSEAT.Parameters("@fldReference").Value = CInt(strHistoryId)

                    'execute the command
                    cmdHOTSEAT.ExecuteNonQuery()

                End Using

            End Using

            If boolFullDetails Then MainForm.fgLog.AddItem("About to save - " & strLOReference)
            ' The Save call has its own Try, so a failed save is only logged. SaveAs is not
            ' wrapped the same way: a failure there falls to the outer Catch and is logged as a
            ' connection failure.
            oMailItem.BillingInformation = "LO Internal - " & strDataBase

            Try
                oMailItem.save()
            Catch axs As System.Exception
                If boolFullDetails Then MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 6")
            End Try

            oMailItem.SaveAs(strLOReference)

        Catch
            If boolFullDetails Then MainForm.fgLog.AddItem("Cannot connect to Company specified in eMail ! " & CompName)
        End Try

    End Sub
    Private Function IsHistoryItemUnComplete(ByVal oMailItem As Object) As Boolean

        ' This uses the same marker parsing and server fallback as UpdateLOOutgoingMailMessage.
        Dim cnnSTRCOMP As String

        Dim strSQLCOMP As String

        Dim CompName As String
        Dim HistoryID As String

        CompName = Mid(oMailItem.mileage, InStr(oMailItem.mileage, "*") + 1)
        HistoryID = Mid(CompName, InStr(CompName, "*") + 1)
        CompName = Mid(CompName, 1, InStr(CompName, "*") - 1)

        If Not IsValidCompanyName(CompName) Then
            If boolFullDetails Then MainForm.fgLog.AddItem("Cannot connect to Company specified in eMail ! " & CompName)
            Return False
        End If

        cnnSTRCOMP = cnnSTRServer & CompName & ";MultipleActiveResultSets=true"
        If cnnSTROtherServer <> "" Then
            Try
                Using cnnHOTSEAT = New SqlConnection(cnnSTRCOMP)
                    cnnHOTSEAT.Open()
                End Using
            Catch
                cnnSTRCOMP = cnnSTROtherServer & CompName & ";MultipleActiveResultSets=true"
            End Try
        End If
        Try
            Using cnnCOMP As New SqlConnection(cnnSTRCOMP)
                cnnCOMP.Open()

                strSQLCOMP = "Select * from Details where fldReference = " & CStr(CInt(HistoryID))


                'create the command object
                Using cmdCOMP As New SqlCommand(strSQLCOMP, cnnCOMP)
                    Using rdrCOMP As SqlDataReader = cmdCOMP.ExecuteReader()
                        If rdrCOMP.HasRows = False Then
                            ' The function returns True only when the row exists and fldComplete
                            ' equals "U". A missing row returns False.
                            IsHistoryItemUnComplete = False
                        Else
                            rdrCOMP.Read()
                            If rdrCOMP.Item("fldComplete") = "U" Then
                                IsHistoryItemUnComplete = True
                            Else
                                ' Any status other than "U" means the history entry is already
                                ' closed. The mail is restamped as "FW Email" so it is handled as
                                ' a new message, and False is returned.
                                If boolFullDetails Then MainForm.fgLog.AddItem("This is an old mail that has been forwarded from the history - Process as new")
                                oMailItem.mileage = "FW Email"
                                oMailItem.BillingInformation = "FW EMail"
                                Try
                                    oMailItem.save()
                                Catch axs As System.Exception
                                    If boolFullDetails Then MainForm.fgLog.AddItem("Unable to update Mileage and Billing info 7")
                                End Try
                                IsHistoryItemUnComplete = False
                            End If
                        End If


                    End Using
                End Using

            End Using
        Catch
            ' The function result is only assigned inside this If. When boolFullDetails is off,
            ' the result keeps whatever value was set before the failure, which is False if
            ' nothing had been assigned yet.
            If boolFullDetails Then
                MainForm.fgLog.AddItem("Cannot connect to Company specified in eMail ! " & CompName)
                IsHistoryItemUnComplete = False
            End If
        End Try
    End Function

    Private Shared Function IsValidCompanyName(ByVal CompName As String) As Boolean
        ' The company name is placed in a connection string, so it must not
        ' contain separators or quotes that would start another keyword
        If CompName Is Nothing Then Return True
        ' Any position at or above zero means a forbidden character was found. For example,
        ' "ACME;X" gives 4 and is rejected, while "ACME" gives -1 and is accepted. A Nothing name
        ' is accepted by the earlier line.
        Return CompName.IndexOfAny(New Char() {";"c, """"c, "'"c, ChrW(0)}) < 0
    End Function


End Class
