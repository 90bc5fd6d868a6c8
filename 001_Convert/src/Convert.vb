' Runs as a Windows service that turns Office documents in configured folders into PDF files
' whenever the ConvertReady registry value is "1"; the service itself only ever sets that value to
' "0". OnStart enables Timer1 only when ConvertFiles is "1". Every 20 seconds Timer1_Elapsed
' checks the flag and calls StartConvert. StartConvert reads the folder list from the Batch1 table
' in Batch.mdb, stores each enabled row's folder in Path and calls ConvertOfficeDokuments, which
' walks that folder tree and hands Word, Excel and PowerPoint files to ConvertFunction. The flag
' is reset after each run, so one setting yields one pass.
Imports System.Diagnostics
Imports System.ServiceProcess
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.configuration
Imports System.IO
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Convert

    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than on user Service may run within the save process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For exemple,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Convert}


        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'Service1
        '
        Me.ServiceName = "Service1"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents Timer1 As System.Timers.Timer
#End Region
    ' 1 while Timer1_Elapsed runs.
    Private Converting As Integer


    ''' <summary>
    ''' Only a ConvertFiles value of "1" starts polling. The flag is cleared at the same moment, so
    ''' a "1" left from before the start does not trigger a run until it is set again.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        If ConvertFiles = "1" Then
            WriteToLogFile("ConverFiles is 1")
            Timer1.Enabled = True
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ConvertReady", "0")
        Else
            ' With any other value the service keeps running but idle, and the interval below is
            ' never set.
            WriteToLogFile("ConvertFiles is 0")
            Timer1.Enabled = False
            Exit Sub
        End If
        Timer1.Interval = 20000

    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' A run that lasts longer than the interval is not joined by a second one: the tick that
        ' comes meanwhile returns at once.
        If Threading.Interlocked.Exchange(Converting, 1) = 1 Then Exit Sub
        Try
            ' Only the string "1" starts a run; any other value logs and waits for the next tick,
            ' and StartConvert clears the flag itself.
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ConvertReady", Nothing) = "1" Then

                WriteToLogFile("ConvertReady = 1")
                StartConvert()

            Else
                WriteToLogFile("ConvertReady = 0")
            End If
        Finally
            ' Released in Finally so that an exception from the check or the run does not block
            ' every later tick.
            Converting = 0
        End Try
    End Sub

    ''' <summary>
    ''' Path passes each row's folder to ConvertOfficeDokuments, which reads it instead of taking a
    ''' parameter, so it must be assigned before that call. An exception here, or one escaping
    ''' ConvertOfficeDokuments such as a folder that cannot be listed, ends the run for all
    ''' remaining rows.
    ''' </summary>
    Public Sub StartConvert()
        Try


            WriteToLogFile("Try open batch.mdb")
            cn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Batch.mdb;")
            cn.Open()
            db = New OleDbDataAdapter("select * from Batch1", cn)
            Dim dt As DataSet = New DataSet()


            db.Fill(dt)

            For Each rw As DataRow In dt.Tables(0).Rows
                WriteToLogFile("Search for Office files in " & Path)
                Path = rw("Path")

                ' A disabled row is skipped, though its folder has already been stored in Path.
                If rw("Enabled") = False Then
                    WriteToLogFile("Batch is disabled and not imported")
                Else
                    WriteToLogFile("Jump to ConvertOfficeDokuments")
                    ConvertOfficeDokuments()
                End If

            Next
            WriteToLogFile("Close connection to DB")
            cn.Close()
            cn.Dispose()

            cn = Nothing

        Catch ex As Exception
            WriteToLogFile(ex.Message)
            If Not (cn Is Nothing) Then cn.Close()
        End Try
        ' Outside the Try, so the flag returns to "0" after success and failure alike; a new run
        ' needs it set to "1" again.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ConvertReady", "0")

    End Sub

    ''' <summary>
    ''' Files are chosen by the first three characters after the last dot, ignoring case, so
    ''' "a.DOCX" is handled as "doc" and "b.xlsm" as "xls"; other files are passed over.
    ''' </summary>
    Public Sub ConvertOfficeDokuments()
        WriteToLogFile("Start ConvertofficeDokuments")
        Dim colFiles As Object
        ' The list is complete before the loop starts, so renamed files are not met again in this
        ' pass; listing sits outside the Try, so its errors reach StartConvert.
        colFiles = My.Computer.FileSystem.GetFiles( _
             Path, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.*")
        Try
            For Each sFile As Object In colFiles
                If (LCase(Mid(sFile, InStrRev(sFile, ".") + 1, 3))) = "doc" Then
                    ' A name already starting with "-" is converted as it is. The converters
                    ' delete a source only after exporting it, so a file whose export failed keeps
                    ' its "-" name for the next pass.
                    If Left(My.Computer.FileSystem.GetName(sFile), 1) = "-" Then
                        WriteToLogFile("Goto NOrenameDOC")
                    Else
                        Try
                            ' The prefix is needed because the converters drop the first character
                            ' of the name when naming the PDF: "C:\in\a.doc" becomes
                            ' "C:\in\-a.doc" and yields "C:\in\a.pdf". A file that cannot be
                            ' renamed, for example while it is in use, is skipped.
                            My.Computer.FileSystem.RenameFile(sFile, "-" & My.Computer.FileSystem.GetName(sFile))
                        Catch ex As Exception
                            WriteToLogFile(ex.Message)
                            GoTo Nextfile
                        End Try
                        WriteToLogFile("Start ConvertWord 1")
                        ' sFile still holds the old path, so the renamed path is rebuilt from its
                        ' folder, "\-" and the old name.
                        ConvertFunction.ConvertWord(My.Computer.FileSystem.GetParentPath(sFile) & "\-" & My.Computer.FileSystem.GetName(sFile))
                        GoTo Nextfile
                    End If
                    WriteToLogFile("Start ConvertWord 2")
                    ConvertFunction.ConvertWord(My.Computer.FileSystem.GetParentPath(sFile) & "\" & My.Computer.FileSystem.GetName(sFile))
                ElseIf (LCase(Mid(sFile, InStrRev(sFile, ".") + 1, 3))) = "xls" Then
                    If Left(My.Computer.FileSystem.GetName(sFile), 1) = "-" Then
                        WriteToLogFile("Goto NOrenameXLS")
                    Else
                        Try
                            My.Computer.FileSystem.RenameFile(sFile, "-" & My.Computer.FileSystem.GetName(sFile))
                        Catch ex As Exception
                            WriteToLogFile(ex.Message)
                            GoTo Nextfile
                        End Try
                        WriteToLogFile("Start ConvertExcel 1")
                        ConvertFunction.ConvertExcel(My.Computer.FileSystem.GetParentPath(sFile) & "\-" & My.Computer.FileSystem.GetName(sFile))
                        GoTo Nextfile
                    End If
                    WriteToLogFile("Start ConvertExcel 2")
                    ConvertFunction.ConvertExcel(My.Computer.FileSystem.GetParentPath(sFile) & "\" & My.Computer.FileSystem.GetName(sFile))
                ElseIf (LCase(Mid(sFile, InStrRev(sFile, ".") + 1, 3))) = "ppt" Then
                    If Left(My.Computer.FileSystem.GetName(sFile), 1) = "-" Then
                    Else
                        Try
                            My.Computer.FileSystem.RenameFile(sFile, "-" & My.computer.filesystem.getname(sFile))
                        Catch ex As Exception
                            WriteToLogFile(ex.Message)
                            GoTo Nextfile
                        End Try
                        WriteToLogFile("Start ConvertPowerPoint 1")
                        ConvertFunction.ConvertPowerPoint(My.Computer.FileSystem.GetParentPath(sFile) & "\-" & My.computer.filesystem.getname(sFile))
                        GoTo Nextfile
                    End If
                    WriteToLogFile("Start ConvertPowerPoint 2")
                    ConvertFunction.ConvertPowerPoint(My.Computer.FileSystem.GetParentPath(sFile) & "\" & My.computer.filesystem.getname(sFile))
                Else
                End If
Nextfile:
                WriteToLogFile("Take next file")
            Next
        Catch ex As Exception
            ' An exception escaping the per-file handling ends the loop for the rest of this
            ' folder; StartConvert then goes on with the next row.
            WriteToLogFile(ex.Message)

        End Try
    End Sub
    Protected Overrides Sub OnStop()
        WriteToLogFile("Stop Convert service has been called")
        Timer1.Enabled = False
        My.computer.registry.setvalue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ConvertReady", "0")
        ' A failure here, including when cn was already set to Nothing after a finished run, is
        ' only logged so the stop completes.
        Try
            cn.Close()
            cn.Dispose()
            cn = Nothing
        Catch ex As Exception
            WriteToLogFile(ex.Message)
        End Try
    End Sub

End Class
