' Stand-in for Add-in Express (AddinExpress.MSO), the framework that Outlook loads this add-in
' through. The module takes the host's connection calls (modelled on IDTExtensibility2:
' connection, startup complete, begin shutdown, disconnection) and raises the module's events;
' the Outlook events components are wired to the host Application's events and to a default
' folder's Items.ItemAdd. ADXRegister records the add-in under Outlook's Addins registry key,
' where the host looks for what to load.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Enum ADXOfficeHostApp
    ohaOutlook = 2
End Enum

''' <summary>Outlook's numbers for its default folders.</summary>
Public Enum ADXOlDefaultFolders
    olFolderSentMail = 5
    olFolderInbox = 6
End Enum

Public Class ADXOlItemSendEventArgs
    Inherits EventArgs
    Public ReadOnly Property Item As Object
    Public Property Cancel As Boolean

    Public Sub New(ByVal item As Object)
        Me.Item = item
    End Sub
End Class

Public Class ADXAddinModule
    Inherits Component

    ''' <summary>Outlook's Addins key under the current user's registry, where the host finds its add-ins.</summary>
    Public Const AddinsKey As String = "Software\Microsoft\Office\Outlook\Addins"

    Public Property AddinName As String
    Public Property SupportedApps As ADXOfficeHostApp
    Public ReadOnly Property HostApplication As Object

    Public Shared ReadOnly Property CurrentInstance As ADXAddinModule

    Public Event AddinInitialize As EventHandler
    Public Event AddinStartupComplete As EventHandler
    Public Event AddinBeginShutdown As EventHandler
    Public Event AddinFinalize As EventHandler

    Public Overridable Function GetContainer() As IContainer
        Return Nothing
    End Function

    Public Overridable Sub UninstallControls()
    End Sub

    Public Shared Sub ADXRegister(ByVal t As Type)
        Using key = Registry.CurrentUser.CreateSubKey(AddinsKey & "\" & ProgIdOf(t))
            key.SetValue("Assembly", t.Assembly.Location)
            key.SetValue("Class", t.FullName)
            key.SetValue("LoadBehavior", 3)
        End Using
    End Sub

    Public Shared Sub ADXUnregister(ByVal t As Type)
        Registry.CurrentUser.DeleteSubKeyTree(AddinsKey & "\" & ProgIdOf(t), False)
    End Sub

    Private Shared Function ProgIdOf(ByVal t As Type) As String
        Dim attr = CType(Attribute.GetCustomAttribute(t, GetType(Runtime.InteropServices.ProgIdAttribute)), Runtime.InteropServices.ProgIdAttribute)
        Return If(attr Is Nothing, t.FullName, attr.Value)
    End Function

    ''' <summary>The host has loaded the add-in: the module is current, its Outlook events are wired.</summary>
    Public Sub OnConnection(ByVal application As Object)
        _HostApplication = application
        _CurrentInstance = Me
        Dim container = GetContainer()
        If container IsNot Nothing Then
            For Each appEvents In container.Components.OfType(Of ADXOutlookAppEvents)()
                appEvents.ConnectTo(CType(application, Outlook._Application))
            Next
        End If
        RaiseEvent AddinInitialize(Me, EventArgs.Empty)
    End Sub

    Public Sub OnStartupComplete()
        RaiseEvent AddinStartupComplete(Me, EventArgs.Empty)
    End Sub

    Public Sub OnBeginShutdown()
        RaiseEvent AddinBeginShutdown(Me, EventArgs.Empty)
    End Sub

    Public Sub OnDisconnection()
        RaiseEvent AddinFinalize(Me, EventArgs.Empty)
        Dim container = GetContainer()
        If container IsNot Nothing Then
            For Each appEvents In container.Components.OfType(Of ADXOutlookAppEvents)()
                appEvents.Disconnect()
            Next
        End If
        _HostApplication = Nothing
        _CurrentInstance = Nothing
    End Sub
End Class

''' <summary>The host Application's events, as a component of the module's container.</summary>
Public Class ADXOutlookAppEvents
    Inherits Component

    Private WithEvents app As Outlook._Application

    Public Event Startup As EventHandler
    Public Event NewMailEx(ByVal sender As Object, ByVal entryIDCollection As String)
    Public Event ItemSend(ByVal sender As Object, ByVal e As ADXOlItemSendEventArgs)

    Public Sub New(ByVal container As IContainer)
        container.Add(Me)
    End Sub

    Friend Sub ConnectTo(ByVal application As Outlook._Application)
        app = application
    End Sub

    Friend Sub Disconnect()
        app = Nothing
    End Sub

    Private Sub app_Startup() Handles app.Startup
        RaiseEvent Startup(Me, EventArgs.Empty)
    End Sub

    Private Sub app_NewMailEx(ByVal entryIDCollection As String) Handles app.NewMailEx
        RaiseEvent NewMailEx(Me, entryIDCollection)
    End Sub

    Private Sub app_ItemSend(ByVal item As Object, ByRef cancel As Boolean) Handles app.ItemSend
        Dim e As New ADXOlItemSendEventArgs(item)
        RaiseEvent ItemSend(Me, e)
        cancel = e.Cancel
    End Sub
End Class

''' <summary>Watches one default folder's Items.ItemAdd and hands each added item to ProcessItemAdd.</summary>
Public MustInherit Class ADXOutlookItemsEvents
    Private ReadOnly addinModule As ADXAddinModule
    Private WithEvents items As Outlook.Items

    Protected Sub New(ByVal addinModule As ADXAddinModule)
        Me.addinModule = addinModule
    End Sub

    Public MustOverride Sub ProcessItemAdd(ByVal item As Object)

    Public Sub ConnectTo(ByVal folderType As ADXOlDefaultFolders, ByVal eventClassReleasesComObject As Boolean)
        Dim app = CType(addinModule.HostApplication, Outlook._Application)
        items = app.GetNamespace("MAPI").GetDefaultFolder(CType(folderType, Outlook.OlDefaultFolders)).Items
    End Sub

    Public Sub RemoveConnection()
        items = Nothing
    End Sub

    Private Sub items_ItemAdd(ByVal item As Object) Handles items.ItemAdd
        ProcessItemAdd(item)
    End Sub
End Class
