' Holds process-wide settings read from the machine registry, along with a shared OLE DB
' connection and adapter, and appends timestamped messages to a monthly log file, reporting to the
' Application event log instead when that write fails.
Imports System
Imports System.IO
Imports System.ServiceProcess
Imports System.Reflection
Imports System.Configuration
Imports System.Data
Imports System.Data.OleDb

Module Globals
    Public Path As String

    Public cn As OleDb.OleDbConnection = Nothing

    Public db As OleDb.OleDbDataAdapter = Nothing
    Public OKstartImport As String = "0"

    ''' <summary>
    ''' A missing registry key or value yields Nothing, and a comparison such as LoggingToFile = "1"
    ''' is then simply false.
    ''' </summary>
    Public WorkingFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "WorkingFolder", Nothing)
    Public LoggingToFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "LoggingToFile", Nothing)

    Public ConvertFiles As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ConvertFiles", Nothing)

    Public ConvertFiletypes As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ConvertFileTypes", Nothing)

    Public FileTypes As String

    Public sSource As String = "Auto Import - OfficeConvert"
    Public sLog As String = "Application"
    Public sMachine As String = "."

    Public Sub WriteToLogFile(ByVal Errormess As String)
        ' Only the exact value "1" enables logging; otherwise messages are dropped.
        If LoggingToFile = "1" Then
            Try
                ' The file name uses the unpadded month, so March gives "-3-". Each call appends,
                ' so one file collects a month's messages, and a missing Logs folder sends the
                ' failure to the event log.
                My.Computer.FileSystem.WriteAllText(WorkingFolder & "\Logs\" & Now.Year & "-" & Now.Month & "-OfficeConvert.log", Now & " " & Errormess & Environment.NewLine, True)
            Catch ex As Exception
                Dim evlLogEntry As New EventLog(sLog, sMachine, sSource)
                evlLogEntry.WriteEntry(ex.Message, EventLogEntryType.Error, 7016)
            End Try
        End If
    End Sub
End Module
