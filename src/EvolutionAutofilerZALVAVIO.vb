Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports AddinExpress.MSO

''' <summary>
''' The add-in module is the main entry point to an Add-in Express
''' add-in. When an add-in is loaded, its add-in module is constructed
''' and the AddinInitialize event is fired.
''' </summary>
<GuidAttribute("7D891538-DB98-4EAC-A29E-AAD74867CCF4"), ProgId("MyAddin1.AddinModule")> _
Public Class EvolutionAutofilerZALVAVIO
    Inherits ADXAddinModule

    ''' <summary>
    ''' Both watchers are replaced in AddinStartupComplete. The shutdown handler disconnects
    ''' whichever instances are current then.
    ''' </summary>
    Dim ItemsEventIn As OutlookItemsEventsClass1 = New OutlookItemsEventsClass1(Me)
    Dim ItemsEventSent As OutlookItemsEventsClass1 = New OutlookItemsEventsClass1(Me)
    Private _errHandler As ErrHandler
    Private _processor As AutoFilterProcessor
    Private components As System.ComponentModel.IContainer
    Friend WithEvents adxOutlookEvents As AddinExpress.MSO.ADXOutlookAppEvents

#Region "Add-in Express automatic code"

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.adxOutlookEvents = New AddinExpress.MSO.ADXOutlookAppEvents(Me.components)
        '
        'EvolutionAutofilerZALVAVIO
        '
        Me.AddinName = "Logical Office Evolution Autofiler"
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaOutlook

    End Sub

    Public Overrides Function GetContainer() As System.ComponentModel.IContainer

        'Required by the Add-in Express add-in module
        If components Is Nothing Then
            components = New System.ComponentModel.Container
        End If

        Return components

    End Function

    'Required method for Add-in module registration.
    'Do not change!
    <ComRegisterFunction()> _
    Public Shared Sub AddinRegister(ByVal t As Type)
        ADXRegister(t)
    End Sub

    'Required method for Add-in module unregistration.
    'Do not change!
    <ComUnregisterFunction()> _
    Public Shared Sub AddinUnregister(ByVal t As Type)
        ADXUnregister(t)
    End Sub

    'Update the Com menu item. Do not change this method!
    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

    'Required the 'new' keyword for the add-in module instance (CurrentInstance) and 
    'its properties. Do not change!
    Public Shared Shadows ReadOnly Property CurrentInstance() As EvolutionAutofilerZALVAVIO
        Get
            Return CType(ADXAddinModule.CurrentInstance, EvolutionAutofilerZALVAVIO)
        End Get
    End Property

    Public ReadOnly Property OutlookApp() As Outlook._Application
        Get
            Return CType(MyBase.HostApplication, Outlook._Application)
        End Get
    End Property

#End Region

    Private Sub AddinModule_AddinBeginShutdown(
                    ByVal sender As System.Object,
                    ByVal e As System.EventArgs
            ) Handles Me.AddinBeginShutdown

        ' Each field is cleared after disconnecting, so a later shutdown pass skips it.
        If Not ItemsEventIn Is Nothing Then
            ItemsEventIn.RemoveConnection()
            ItemsEventIn = Nothing
        End If

        If Not ItemsEventSent Is Nothing Then
            ItemsEventSent.RemoveConnection()
            ItemsEventSent = Nothing
        End If
    End Sub

    Private Sub AddinModule_AddinStartupComplete(
                    ByVal sender As System.Object,
                    ByVal e As System.EventArgs
            ) Handles Me.AddinStartupComplete
        'Put here the code you want to execute only when the Add-in is fully 
        'loaded (after Outlook startup). This is an important place to put your
        'StartUp code (replaces the Application_Startup event procedure)

        _processor = New AutoFilterProcessor
        ItemsEventIn = New OutlookItemsEventsClass1(Me)
        ItemsEventSent = New OutlookItemsEventsClass1(Me)
        ' Only the sent-mail watcher is given a callback here. New inbound mail reaches the
        ' processor through NewMailEx instead.
        ItemsEventSent.OnItemAddCallback = New Action(Of Object)(AddressOf _processor.ProcessItemSent)

        ItemsEventIn.ConnectTo(ADXOlDefaultFolders.olFolderInbox, True)
        ItemsEventSent.ConnectTo(ADXOlDefaultFolders.olFolderSentMail, True)
        _processor.Initialize()
    End Sub

    Private Sub EvolutionAutofilerZALVAVIO_AddinInitialize(sender As Object, e As System.EventArgs) Handles Me.AddinInitialize
        ' The handlers below use this error handler.
        _errHandler = New ErrHandler
    End Sub


    Private Sub ThisAddIn_Shutdown() Handles Me.AddinBeginShutdown

    End Sub

    Private Sub adxOutlookEvents_ItemSend(sender As Object, e As ADXOlItemSendEventArgs) Handles adxOutlookEvents.ItemSend

    End Sub

    Private Sub adxOutlookEvents_NewMailEx(sender As Object, entryIDCollection As String) Handles adxOutlookEvents.NewMailEx
        Try
            ' _processor is Nothing before AddinStartupComplete and after AddinFinalize, so mail
            ' arriving outside that window is ignored.
            If (String.IsNullOrEmpty(entryIDCollection) OrElse _processor Is Nothing) Then Exit Sub
            Dim session As Outlook.NameSpace = OutlookApp.GetNamespace("MAPI")
            ' NewMailEx passes entry IDs as one comma-separated string. Each ID has its own Try,
            ' so one failing item doesn't stop the rest.
            For Each entryId As String In entryIDCollection.Split(","c)
                Try
                    Dim item As Object = session.GetItemFromID(entryId, Type.Missing)
                    _processor.OnNewInbounditem(item)
                    Marshal.ReleaseComObject(item)
                Catch ex As Exception
                    _errHandler.Handle(ex)
                End Try
            Next entryId
        Catch ex As Exception
            _errHandler.Handle(ex)
        End Try
    End Sub

    Private Sub EvolutionAutofilerZALVAVIO_AddinFinalize(sender As Object, e As System.EventArgs) Handles Me.AddinFinalize
        ' The processor is cleared after disposal, so NewMailEx exits early from then on.
        If Not (_processor Is Nothing) Then
            _processor.Dispose()
            _processor = Nothing
        End If
    End Sub
    Private Sub adxOutlookEvents_Startup(sender As Object, e As System.EventArgs) Handles adxOutlookEvents.Startup
        ' This frmMain instance is used only to read its checkbox states and is not shown.
        Dim frmMain2 As New frmMain
        If frmMain2.chkRunOnStartup.Checked Then
            Call Refiler(frmMain2.chkIn.Checked)
        End If
    End Sub

    ''' <summary>
    ''' Runs once over the existing Inbox. When boolProcessIncoming is False, it does nothing.
    ''' </summary>
    Sub Refiler(boolProcessIncoming As Boolean)

        Dim session As Outlook.NameSpace
        session = OutlookApp.GetNamespace("MAPI")

        Dim folder As Outlook.Folder = Nothing
        Dim frmMain2 As New frmMain
        If boolProcessIncoming Then
            'Process Incoming, and never process Outgoing Items

            folder = session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
            Dim itmCount As Integer
            itmCount = folder.Items.Count
            Dim i As Integer

            ' Walks from the last item down to 1, so that if processing takes an item out of the
            ' Inbox, the indices still to visit don't shift.
            For i = itmCount To 1 Step -1
                ' Fetched once: filing can move the item out of the Inbox, after which index i
                ' names another item or none.
                Dim item As Object = folder.Items.Item(i)
                ' Only items of class IPM.Note with empty BillingInformation are passed to the
                ' processor. All other items are skipped.
                If item.MessageClass = "IPM.Note" Then
                    If item.BillingInformation = "" Then
                        Call _processor.ProcessIncomingMailMessage(item,
                                                                               "Outlook")
                        ' The To/CC step runs only when chkToCC is checked, and only after the
                        ' main incoming processing for that item.
                        If (frmMain2.chkToCC.Checked = True) Then
                            Call _processor.ProcessIncomingToCC(item)
                        End If
                    End If

                End If
                Marshal.ReleaseComObject(item)
            Next i
            Marshal.ReleaseComObject(session)
            Marshal.ReleaseComObject(folder)

        End If
        folder = Nothing

    End Sub

End Class
