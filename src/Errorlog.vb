' Writes the given text to the Windows event log at Error level.
Imports System.Diagnostics
Public Class Errorlog
    Public Sub New(ByVal errordetails As String)

        Diagnostics.EventLog.WriteEntry("Cube Crediit Service: ", errordetails, EventLogEntryType.Error)
    End Sub

End Class
