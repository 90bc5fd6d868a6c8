''' <summary>
''' Appends a timestamped message to a monthly log file under WorkingFolder\Logs, but only while
''' LoggingToFile is "1". The file name has no zero padding, so March gives a name ending in
''' "-3.log". If writing fails, the error is recorded in the Windows event log under event id 7016.
''' </summary>
Module SharedSubs

    '**************************************************************
    'Print info to logfile, if enabled in the registry
    '**************************************************************
    Sub WriteToLogFile(ByVal Errormess As String)
        If LoggingToFile = "1" Then
            Try
                My.Computer.FileSystem.WriteAllText(WorkingFolder & "\Logs\" & Now.Year & "-" & Now.Month & ".log", Now & " " & Errormess & Environment.NewLine, True)
            Catch ex As Exception
                Using oEventLog As New System.Diagnostics.EventLog(sLog, sMachine, sSource)
                    oEventLog.WriteEntry(ex.Message, EventLogEntryType.Error, 7016)
                End Using
            End Try
        End If
    End Sub
End Module
