''' <summary>
''' Watches one Outlook folder for added items and hands each to OnItemAddCallback, when one is set.
''' </summary>
Public Class OutlookItemsEventsClass1
    Inherits AddinExpress.MSO.ADXOutlookItemsEvents

    Public Property OnItemAddCallback As Action(Of Object)

    Public Sub New(ByVal ADXModule As AddinExpress.MSO.ADXAddinModule)
        MyBase.New(ADXModule)
    End Sub

    Public Overrides Sub ProcessItemAdd(ByVal item As Object)
        If OnItemAddCallback IsNot Nothing Then OnItemAddCallback.Invoke(item)
    End Sub
End Class
