' Reacts to new Outlook items and reads sender addresses. Only plain mail ("IPM.Note") is logged
' in blue on the grid of the frmMain instance this class creates. Unless test mode is ticked, that
' mail then goes to ProcessIncomingMailMessage, and optionally to ProcessIncomingToCC.
' R_GetSenderAddress wraps a message in a Redemption SafeMailItem and picks how to read the sender
' by address type.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports AddinExpress.MSO
Imports system.IO
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports C1.Win.C1FlexGrid
Imports System.Data.OleDb


#Enable Warning BC42105, BC42106, BC42107, BC42611, BC42301, BC42302, BC42309, BC42353, BC42354, BC42355, BC42356, BC42357
Partial Public NotInheritable Class AutoFilterProcessor : Implements IDisposable
    Private cnnSTRServer As String
    Private cnnSTROtherServer As String
    Private lplCnnStr As String
    Private lplCnnStrOther As String = ""

    Private MainForm As New frmMain

    Private attspathroot As String
    Private _errHandler As ErrHandler
    Private disposedValue As Boolean ' To detect redundant calls

    Public Sub New()
        _errHandler = New ErrHandler

    End Sub

#Region "Incoming Mail Processor"

    Public Sub OnNewInbounditem(ByVal item As Object)

        ' Unless the inbound checkbox is ticked, nothing happens, not even logging.
        If MainForm.chkIn.Checked = True Then


            Dim msg As Outlook._MailItem
            ' TryCast gives Nothing for items that are not mail items, so they pass through
            ' silently.
            msg = TryCast(item, Outlook._MailItem)

            If Not msg Is Nothing Then


                If msg.MessageClass = "IPM.Note" Then

                    MainForm.fgLog.AddItem("New eMail Received - " & msg.Subject)
                    ' The row just added is the last one, hence Count - 1.
                    MainForm.fgLog.Rows(MainForm.fgLog.Rows.Count - 1).Style = MainForm.fgLog.Styles("Blue")


                    ' In test mode mail is only logged, never processed.
                    If MainForm.chkTest.Checked = False Then
                        ProcessIncomingMailMessage(msg, "Outlook")
                        If MainForm.chkToCC.Checked = True Then
                            ProcessIncomingToCC(msg)
                        End If
                    End If
                End If
            End If
        End If
    End Sub



    Public Function R_GetSenderAddress(ByVal objMsg As Object) As String
        Try

            Dim strType As String
            Dim objSender As Object
            Dim objMail As Object

            objMail = CreateObject("Redemption.SafeMailItem")
            objMail.Item = objMsg
            ' This field is compared with "SMTP" and "EX". Any other type, or a missing sender,
            ' leaves the result Nothing.
            strType = objMail.Fields(&HC1E001E)
            objSender = objMail.Sender

            If Not objSender Is Nothing Then
                If strType = "SMTP" Then
                    R_GetSenderAddress = objSender.Address
                ElseIf strType = "EX" Then
                    R_GetSenderAddress = objSender.Fields(&H39FE001E)
                End If
            End If

            objSender = Nothing


            objMail = Nothing
        Catch ex As Exception
            _errHandler.Handle(ex)
            ' After an error the function also returns Nothing.
            MessageBox.Show("1. Open Logical Office." & vbCrLf & "2. Click File - Help - Link Outlook" & vbCrLf & "3. Follow the on screen instructions.", "Link Outlook to Logical Office")
        End Try
    End Function

#End Region

End Class
