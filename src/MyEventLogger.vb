Public Class MyEventLogger

    Public Shared Sub LogEvent(pageInError As String, err As Exception)
        Using evtLog As EventLog = New EventLog("JalremexAG", ".", Gbl.SSPR_EventSource)
            ' Each page writes under its own source; a source not yet registered is created on
            ' first write, which needs administrative rights.
            evtLog.Source = evtLog.Source & "." & pageInError
            evtLog.WriteEntry(err.ToString, EventLogEntryType.Error)
        End Using
    End Sub

    Public Shared Sub LogMessage(fromPage As String, msg As String)
        Using evtLog As EventLog = New EventLog("JalremexAG", ".", Gbl.SSPR_EventSource)
            evtLog.Source = evtLog.Source & "." & fromPage
            evtLog.WriteEntry(msg, EventLogEntryType.Information)
        End Using
    End Sub
End Class
