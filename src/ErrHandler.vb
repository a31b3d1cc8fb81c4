' Logs each handled exception's full text as a trace error.
Imports System.Diagnostics

Public Class ErrHandler
    Public Sub Handle(ex As Exception)
        Trace.TraceError(ex.ToString())
    End Sub
End Class
