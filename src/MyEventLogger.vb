Public Class MyEventLogger

    Public Shared Sub LogEvent(pageInError As String, err As Exception)
        Using evtLog As EventLog = New EventLog("JalremexAG", ".", Gbl.SSPR_EventSource)
            ' Every page writes under the application's own source, which is registered when it is
            ' installed: registering another source needs administrative rights. The entry names the page.
            evtLog.WriteEntry(pageInError & ": " & err.ToString, EventLogEntryType.Error)
        End Using
    End Sub

    Public Shared Sub LogMessage(fromPage As String, msg As String)
        Using evtLog As EventLog = New EventLog("JalremexAG", ".", Gbl.SSPR_EventSource)
            evtLog.WriteEntry(fromPage & ": " & msg, EventLogEntryType.Information)
        End Using
    End Sub
End Class
