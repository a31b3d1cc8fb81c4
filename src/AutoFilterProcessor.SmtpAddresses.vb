' Collects SMTP addresses from Outlook recipients. The single-recipient iterator picks the source
' by address entry type: an Exchange user's primary SMTP address, the three contact email slots
' passed through ResolveSmtpAddress, or the entry's own address. Other types yield nothing. The
' collection overload walks every recipient, passes each one to that iterator, keeps only values
' accepted by IsValidSmtpAddress, and releases each recipient after its addresses are read.
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports AddinExpress.MSO

Partial Public NotInheritable Class AutoFilterProcessor
    Implements IDisposable

#Region "Helper methods"


    ''' <summary>
    ''' Gets recipient's resolved SMTP addresses.
    ''' </summary>
    ''' <param name="recipient">A recipient.</param>
    ''' <returns>Sequence of resolved SMTP addresses.</returns>
    Private Iterator Function GetSmtpAddresses(recipient As Outlook.Recipient) As IEnumerable(Of String)
        Dim addressEntry As Outlook.AddressEntry

        addressEntry = recipient.AddressEntry
        ' No address entry means an empty sequence.
        If addressEntry Is Nothing Then Return

        Try
            Select Case addressEntry.AddressEntryUserType
                Case Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry
                    Dim exchUser As Outlook.ExchangeUser = addressEntry.GetExchangeUser()

                    If exchUser IsNot Nothing Then
                        Yield exchUser.PrimarySmtpAddress
                        Marshal.ReleaseComObject(exchUser)
                    End If

                Case Outlook.OlAddressEntryUserType.olOutlookContactAddressEntry
                    Dim contact As Outlook.ContactItem = addressEntry.GetContact()
                    If contact IsNot Nothing Then
                        ' Each contact always yields three values, one per slot, even for unused
                        ' slots; the collection overload's validity filter drops any invalid ones.
                        Yield ResolveSmtpAddress(contact.Email1AddressType, contact.Email1Address)
                        Yield ResolveSmtpAddress(contact.Email2AddressType, contact.Email2Address)
                        Yield ResolveSmtpAddress(contact.Email3AddressType, contact.Email3Address)
                        Marshal.ReleaseComObject(contact)
                    End If

                Case Outlook.OlAddressEntryUserType.olSmtpAddressEntry
                    Yield addressEntry.Address
            End Select
        Catch ex As Exception
            ' The error is only logged, so enumeration ends normally with whatever was already
            ' yielded.
            _errHandler.Handle(ex)
        End Try

        ' Runs after the Try, so the entry is released even when an error was handled.
        Marshal.ReleaseComObject(addressEntry)
    End Function

    ''' <summary>
    ''' Gets recipients' resolved SMTP addresses.
    ''' </summary>
    ''' <param name="recipients">A collection of recipients.</param>
    ''' <returns>Sequence of resolved SMTP addresses.</returns>
    Private Iterator Function GetSmtpAddresses(recipients As Outlook.Recipients) As IEnumerable(Of String)
        ' Outlook collections are 1-based, so indexing runs from 1 to Count; an empty collection
        ' skips the loop.
        For index As Integer = 1 To recipients.Count
            Dim recipient As Outlook.Recipient = recipients.Item(index)

            For Each smtpAddress As String In GetSmtpAddresses(recipient)
                If IsValidSmtpAddress(smtpAddress) Then Yield smtpAddress
            Next

            Marshal.ReleaseComObject(recipient)
        Next
    End Function

#End Region

End Class
