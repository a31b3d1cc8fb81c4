' Stand-in for the Redemption COM library (ProgIds Redemption.SafeMailItem and
' Redemption.MAPIUtils), which needs MAPI. It reads the sender from the wrapped Outlook
' stand-in item: every sender of the store is an SMTP address.
Imports System.Runtime.InteropServices

<ProgId("Redemption.SafeMailItem")>
Public Class SafeMailItem
    Public Const PR_SENDER_ADDRTYPE As Integer = &HC1E001E

    ''' <summary>The wrapped Outlook item.</summary>
    Public Property Item As Object

    Public Function Fields(ByVal propTag As Integer) As Object
        If propTag = PR_SENDER_ADDRTYPE AndAlso Sender IsNot Nothing Then Return "SMTP"
        Return Nothing
    End Function

    Public ReadOnly Property Sender As AddressEntry
        Get
            Dim address As String = Item.SenderEmailAddress
            If String.IsNullOrEmpty(address) Then Return Nothing
            Return New AddressEntry(address)
        End Get
    End Property
End Class

Public Class AddressEntry
    Public Const PR_SMTP_ADDRESS As Integer = &H39FE001E
    Public ReadOnly Property Address As String

    Public Sub New(ByVal address As String)
        Me.Address = address
    End Sub

    Public Function Fields(ByVal propTag As Integer) As Object
        Return If(propTag = PR_SMTP_ADDRESS, Address, Nothing)
    End Function
End Class

<ProgId("Redemption.MAPIUtils")>
Public Class MAPIUtils
    ''' <summary>Redemption frees its MAPI session here; the stand-in holds none.</summary>
    Public Sub Cleanup()
    End Sub
End Class
