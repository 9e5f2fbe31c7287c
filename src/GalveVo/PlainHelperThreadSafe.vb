Namespace GalveVo
''' <summary>
''' Event log writes that may be called from any thread and never throw.
''' </summary>
Public Module PlainHelperThreadSafe
    Private ReadOnly LogLock As New Object()

    Public Sub WriteEventLog(ByVal Message As String, ByVal Source As String, ByVal EntryType As EventLogEntryType, ByVal EventID As Integer)
        SyncLock LogLock
            Try
                If Not EventLog.SourceExists(Source) Then EventLog.CreateEventSource(Source, "Application")
                EventLog.WriteEntry(Source, Message, EntryType, EventID)
            Catch ex As Exception
                ' The log is a help, not a duty: a log that cannot be written is left alone.
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' An entry of the Solar service.
    ''' </summary>
    Public Sub WriteEventLog4Solar(ByVal Message As String, ByVal EventID As Integer)
        WriteEventLog(Message, "Solar", EventLogEntryType.Information, EventID)
    End Sub
End Module
End Namespace
