' Stand-in for Microsoft Outlook's interop library (Microsoft.Office.Interop.Outlook), which needs
' Outlook itself. It keeps one session a process over a mail store folder: a sub-folder for each
' mail folder ("Inbox", "Sent Items", and theirs), one RFC 822 text file for each item. Headers
' From, To, Cc, Subject and Date give the sender, recipients, subject and SentOn; X- headers hold
' what Outlook keeps on the item. A WinForms timer picks up files dropped into the store: Inbox
' raises NewMailEx with the new EntryIDs, any other folder its Items.ItemAdd.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderSentMail = 5
        olFolderInbox = 6
    End Enum

    Public Enum OlAddressEntryUserType
        olExchangeUserAddressEntry = 0
        olOutlookContactAddressEntry = 10
        olSmtpAddressEntry = 30
    End Enum

    Public Class _Application
        Friend Shared Session As [NameSpace]
        Private WithEvents pollTimer As Timer

        Public Event NewMailEx(ByVal EntryIDCollection As String)
        Public Event Startup()
        ''' <summary>
        ''' This event is never raised in this stub, which has no way to send. Outlook raises it
        ''' before each item it sends.
        ''' </summary>
        Public Event ItemSend(ByVal Item As Object, ByRef Cancel As Boolean)

        ''' <summary>Attaches to the running session, as CreateObject does with Outlook open.</summary>
        Public Sub New()
            ' CreateObject starts Outlook when it is not running, but this stub fails until the
            ' store-folder constructor has opened a session.
            If Session Is Nothing Then Throw New COMException("Outlook is not running")
        End Sub

        ''' <summary>Opens the session over a mail store folder and watches it for dropped files.</summary>
        Public Sub New(ByVal storeFolder As String)
            Session = New [NameSpace](storeFolder)
            pollTimer = New Timer With {.Interval = 300, .Enabled = True}
        End Sub

        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            ' Type is ignored here, while Outlook supports only the "MAPI" type.
            Return Session
        End Function

        Public Sub RaiseStartup()
            RaiseEvent Startup()
        End Sub

        ''' <summary>Ends the session and stops watching the store.</summary>
        Public Sub Quit()
            If pollTimer IsNot Nothing Then pollTimer.Dispose()
            pollTimer = Nothing
            Session = Nothing
        End Sub

        Private Sub pollTimer_Tick(sender As Object, e As EventArgs) Handles pollTimer.Tick
            pollTimer.Stop()
            Try
                Dim newInbox As New List(Of String)
                For Each f In Session.AllFolders()
                    For Each item In f.Scan()
                        If f Is Session.Inbox Then newInbox.Add(item.EntryID) Else f.Items.RaiseItemAdd(item)
                    Next
                Next
                If newInbox.Count > 0 Then RaiseEvent NewMailEx(String.Join(",", newInbox))
            Finally
                If pollTimer IsNot Nothing Then pollTimer.Start()
            End Try
        End Sub
    End Class

    <ProgId("Outlook.Application")>
    Public Class Application
        Inherits _Application

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal storeFolder As String)
            MyBase.New(storeFolder)
        End Sub
    End Class

    Public Class [NameSpace]
        Friend ReadOnly Inbox As Folder
        Private ReadOnly sent As Folder

        Friend Sub New(ByVal storeFolder As String)
            Inbox = New Folder(Path.Combine(storeFolder, "Inbox"))
            sent = New Folder(Path.Combine(storeFolder, "Sent Items"))
        End Sub

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As Folder
            ' Any folder type other than olFolderInbox gives Sent Items here, where Outlook
            ' returns the default folder of the type asked for.
            Return If(FolderType = OlDefaultFolders.olFolderInbox, Inbox, sent)
        End Function

        Public Function GetItemFromID(ByVal EntryIDItem As String, Optional ByVal EntryIDStore As Object = Nothing) As Object
            For Each f In AllFolders()
                For Each item In f.Items.List
                    If item.EntryID = EntryIDItem Then Return item
                Next
            Next
            Throw New COMException("The item could not be found: " & EntryIDItem)
        End Function

        Friend Function AllFolders() As List(Of Folder)
            Dim result As New List(Of Folder)
            Dim pending As New Queue(Of Folder)({Inbox, sent})
            While pending.Count > 0
                Dim f = pending.Dequeue()
                result.Add(f)
                For Each child In f.Folders.List
                    pending.Enqueue(child)
                Next
            End While
            Return result
        End Function
    End Class

    Public Class Folder
        Public ReadOnly Property Name As String
        Public ReadOnly Property Items As Items
        Public ReadOnly Property Folders As Folders
        Friend ReadOnly Dir As String

        Friend Sub New(ByVal dir As String)
            Me.Dir = dir
            Name = System.IO.Path.GetFileName(dir)
            Directory.CreateDirectory(dir)
            Items = New Items()
            Folders = New Folders(Me)
            Scan()
        End Sub

        ''' <summary>Takes in the files not yet known and returns them; an item gets its EntryID here.</summary>
        Friend Function Scan() As List(Of MailItem)
            Dim found As New List(Of MailItem)
            Items.List.RemoveAll(Function(i) Not File.Exists(i.FilePath))
            For Each f In Directory.GetFiles(Dir).OrderBy(Function(n) n, StringComparer.Ordinal)
                If Items.List.Exists(Function(i) i.FilePath = f) Then Continue For
                Dim item As New MailItem(f)
                If item.EntryID = "" Then
                    item.EntryID = Guid.NewGuid().ToString("N").ToUpperInvariant()
                    item.Save()
                End If
                Items.List.Add(item)
                found.Add(item)
            Next
            Return found
        End Function
    End Class

    Public Class Folders
        Friend ReadOnly List As New List(Of Folder)
        Private ReadOnly parent As Folder

        Friend Sub New(ByVal parent As Folder)
            Me.parent = parent
            For Each d In Directory.GetDirectories(parent.Dir).OrderBy(Function(n) n, StringComparer.Ordinal)
                List.Add(New Folder(d))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>A folder by its 1-based index or by its name.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Folder
            Get
                If TypeOf Index Is String Then
                    Dim named = List.Find(Function(f) String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If named Is Nothing Then Throw New COMException("The folder could not be found: " & CStr(Index))
                    Return named
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(ByVal Name As String) As Folder
            ' A name already taken gets a second entry over the same directory here, where Outlook
            ' refuses to add a folder whose name exists.
            Dim created As New Folder(Path.Combine(parent.Dir, Name))
            List.Add(created)
            Return created
        End Function
    End Class

    Public Class Items
        Friend ReadOnly List As New List(Of MailItem)

        Public Event ItemAdd(ByVal Item As Object)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                ' Only a number works here, since a non-numeric string fails CInt. Outlook's Items
                ' also accepts a value matched against its items' default property.
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Friend Sub RaiseItemAdd(ByVal item As MailItem)
            RaiseEvent ItemAdd(item)
        End Sub
    End Class

    Public Class _MailItem
        Friend FilePath As String
        Private ReadOnly headers As New List(Of String())
        Private ReadOnly body As String = ""

        Friend Sub New(ByVal filePath As String)
            Me.FilePath = filePath
            Dim lines = File.ReadAllText(filePath).Replace(vbCrLf, vbLf).Split(ChrW(10))
            Dim n As Integer
            For n = 0 To lines.Length - 1
                If lines(n) = "" Then Exit For
                If (lines(n).StartsWith(" ") OrElse lines(n).StartsWith(vbTab)) AndAlso headers.Count > 0 Then
                    headers(headers.Count - 1)(1) &= " " & lines(n).Trim()
                ElseIf lines(n).Contains(":") Then
                    Dim colon = lines(n).IndexOf(":"c)
                    headers.Add({lines(n).Substring(0, colon).Trim(), lines(n).Substring(colon + 1).Trim()})
                End If
            Next
            If n < lines.Length - 1 Then body = String.Join(vbLf, lines, n + 1, lines.Length - n - 1)
        End Sub

        Private Property Header(ByVal name As String) As String
            Get
                Dim h = headers.Find(Function(x) String.Equals(x(0), name, StringComparison.OrdinalIgnoreCase))
                Return If(h Is Nothing, "", h(1))
            End Get
            Set(value As String)
                Dim h = headers.Find(Function(x) String.Equals(x(0), name, StringComparison.OrdinalIgnoreCase))
                If h Is Nothing Then headers.Add({name, value}) Else h(1) = value
            End Set
        End Property

        Public Property Subject As String
            Get
                Return Header("Subject")
            End Get
            Set(value As String)
                Header("Subject") = value
            End Set
        End Property

        Public ReadOnly Property MessageClass As String
            Get
                Dim value = Header("X-MessageClass")
                Return If(value = "", "IPM.Note", value)
            End Get
        End Property

        Public Property BillingInformation As String
            Get
                Return Header("X-BillingInformation")
            End Get
            Set(value As String)
                Header("X-BillingInformation") = value
            End Set
        End Property

        Public Property Mileage As String
            Get
                Return Header("X-Mileage")
            End Get
            Set(value As String)
                Header("X-Mileage") = value
            End Set
        End Property

        Public Property EntryID As String
            Get
                Return Header("X-EntryID")
            End Get
            Friend Set(value As String)
                Header("X-EntryID") = value
            End Set
        End Property

        Public ReadOnly Property SentOn As Date
            Get
                Return ParseDate(Header("Date"))
            End Get
        End Property

        Public ReadOnly Property ReceivedTime As Date
            Get
                Dim value = Header("X-ReceivedTime")
                Return If(value = "", SentOn, ParseDate(value))
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return Addresses(Header("From")).Select(Function(a) a(1)).FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return Addresses(Header("From")).Select(Function(a) a(0)).FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property ReceivedByName As String
            Get
                Return Header("X-ReceivedByName")
            End Get
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                Return New Attachments(headers.Where(Function(h) String.Equals(h(0), "X-Attachment", StringComparison.OrdinalIgnoreCase)).Count())
            End Get
        End Property

        Public ReadOnly Property Recipients As Recipients
            Get
                Return New Recipients(Addresses(Header("To")).Concat(Addresses(Header("Cc"))))
            End Get
        End Property

        Public Sub Save()
            File.WriteAllText(FilePath, Text())
        End Sub

        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
            ' Type is ignored, so the item is always written as header text. Outlook's SaveAs
            ' writes whichever format Type names.
            File.WriteAllText(Path, Text())
        End Sub

        Public Function Move(ByVal DestFldr As Folder) As Object
            Dim target = System.IO.Path.Combine(DestFldr.Dir, System.IO.Path.GetFileName(FilePath))
            If target = FilePath Then Return Me
            File.Move(FilePath, target)
            For Each f In _Application.Session.AllFolders()
                f.Items.List.Remove(Me)
            Next
            FilePath = target
            ' The item joins the destination without ItemAdd, and later scans already know its
            ' file, so no ItemAdd ever follows. Outlook raises ItemAdd on the destination folder's
            ' Items for a moved item.
            DestFldr.Items.List.Add(Me)
            Return Me
        End Function

        Private Function Text() As String
            Return String.Join(vbCrLf, headers.Select(Function(h) h(0) & ": " & h(1))) & vbCrLf & vbCrLf & body
        End Function

        Private Shared Function ParseDate(ByVal value As String) As Date
            Dim parsed As DateTimeOffset
            If DateTimeOffset.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, parsed) Then Return parsed.LocalDateTime
            Return Date.MinValue
        End Function

        ''' <summary>Display name and address of each entry of an address header.</summary>
        Private Shared Function Addresses(ByVal value As String) As IEnumerable(Of String())
            Return value.Split(","c).Select(Function(a) a.Trim()).Where(Function(a) a <> "").Select(
                Function(a)
                    Dim lt = a.IndexOf("<"c)
                    If lt < 0 Then Return {a, a}
                    Dim address = a.Substring(lt + 1).TrimEnd(">"c).Trim()
                    Dim name = a.Substring(0, lt).Trim().Trim(""""c)
                    Return {If(name = "", address, name), address}
                End Function).ToList()
        End Function
    End Class

    Public Class MailItem
        Inherits _MailItem

        Friend Sub New(ByVal filePath As String)
            MyBase.New(filePath)
        End Sub
    End Class

    Public Class Attachments
        Public ReadOnly Property Count As Integer

        Friend Sub New(ByVal count As Integer)
            Me.Count = count
        End Sub
    End Class

    Public Class Recipients
        Private ReadOnly list As List(Of Recipient)

        Friend Sub New(ByVal addresses As IEnumerable(Of String()))
            list = addresses.Select(Function(a) New Recipient(a(1))).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Recipient
            Get
                ' A string index fails CInt here unless it is a number, while Outlook's Recipients
                ' also finds a recipient by its name.
                Return list(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class Recipient
        Public ReadOnly Property AddressEntry As AddressEntry

        Friend Sub New(ByVal address As String)
            AddressEntry = New AddressEntry(address)
        End Sub
    End Class

    ''' <summary>Every entry of the store is an SMTP address.</summary>
    Public Class AddressEntry
        Public ReadOnly Property Address As String

        Friend Sub New(ByVal address As String)
            Me.Address = address
        End Sub

        Public ReadOnly Property AddressEntryUserType As OlAddressEntryUserType
            Get
                Return OlAddressEntryUserType.olSmtpAddressEntry
            End Get
        End Property

        Public Function GetExchangeUser() As ExchangeUser
            Return Nothing
        End Function

        Public Function GetContact() As ContactItem
            Return Nothing
        End Function
    End Class

    Public Class ExchangeUser
        Public ReadOnly Property PrimarySmtpAddress As String
    End Class

    Public Class ContactItem
        Public ReadOnly Property Email1AddressType As String
        Public ReadOnly Property Email1Address As String
        Public ReadOnly Property Email2AddressType As String
        Public ReadOnly Property Email2Address As String
        Public ReadOnly Property Email3AddressType As String
        Public ReadOnly Property Email3Address As String
    End Class

End Namespace
