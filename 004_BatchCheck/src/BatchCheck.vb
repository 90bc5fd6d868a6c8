Imports System.Text.RegularExpressions
''' <summary>
''' Windows service that polls a watch folder every ten seconds. A file named BatchList.txt holding
''' a mail address gets the full batch list mailed back as a tab-separated attachment. A file named
''' BatchDelete.txt in that same format has each line's first column deleted as a batch. Every other
''' file in the folder is deleted or moved to the error folder.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class BatchCheck
    Inherits System.ServiceProcess.ServiceBase

#Region "  Method - Offload  "
    Private Const m_strUniqueID = "ops.exe" 'Unique identifier for Online Pro Server Modules
    Public m_oLogin As ACDB.Login
    Public m_oRuntimeSession As ACDB.RuntimeSession
    Public m_oBatches As ACDB.BatchCollection
    ''' <summary>
    ''' Checks that the service can create and delete a file in the watch folder before any polling
    ''' is relied on. If it cannot, the timer and the service are stopped. watchfolder is joined
    ''' directly to file names, so it must end with a path separator.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        WriteToLogFile("Autoimport_Batch is started")
        ' Add code here to start your service. Processing should be added whenever it is necessary
        Timer1.Interval = 10000 '10 second interval
        Timer1.Start()
        ' InProgress is the string flag that Timer1_Elapsed uses to skip a tick while an earlier
        ' pass is still running.
        InProgress = "0"
        Try
            My.Computer.FileSystem.WriteAllText(watchfolder & "TestFile.txt", "Try to create a file, and direct after delete the file", False)
            EventLog.WriteEntry("Succesfully created a file in " & watchfolder & "TestFile.txt", EventLogEntryType.SuccessAudit)
            My.Computer.FileSystem.DeleteFile(watchfolder & "TestFile.txt")
            EventLog.WriteEntry("Succesfully Deleted the file " & watchfolder & "TestFile.txt", EventLogEntryType.SuccessAudit)
        Catch ex As Exception
            EventLog.WriteEntry(ex.Message, EventLogEntryType.Error)
            Timer1.Stop()
            EventLog.WriteEntry("Stopped the timer ", EventLogEntryType.Warning)
            ' ServiceController1 is bound to the service name AutoImport_Batch in
            ' InitializeComponent, so this asks the service control manager to stop that service.
            ServiceController1.Stop()
            EventLog.WriteEntry("Stopped the service Autoimport - batchcheck", EventLogEntryType.Warning)
        End Try


    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so a slow pass can overlap the
    ''' next tick. The InProgress check and set below make overlapping ticks return at once.
    ''' </summary>
    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        WriteToLogFile("Timer Elapsed")
        If InProgress = "1" Then
            WriteToLogFile("InProgress is already 1, wait for next loop")
            Return
        End If
        WriteToLogFile("Set InProgress to 1")
        InProgress = "1"

        ' Any exception escaping the loop ends this pass and leaves the remaining files for the
        ' next tick. InProgress is still reset afterwards because the reset sits outside the Try.
        Try
            'Get all files in folder, and delete any others that the ones we look for
            Dim di As New IO.DirectoryInfo(watchfolder)
            Dim aryFi As IO.FileInfo() = di.GetFiles("*.*")
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                ' Names are compared exactly, including case, so a file named batchlist.txt is
                ' treated as unknown and removed.
                If (fi.Name = "BatchList.txt") Or (fi.Name = "BatchDelete.txt") Then
                    WriteToLogFile("BatchList.txt or BatchDelete.txt is present")
                Else
                    WriteToLogFile("The file " & fi.Name & " is incorrect, move or delete file")
                    ' When DeleteWatchFile is "1" unknown files are deleted; any other value moves
                    ' them to ErrorFolder under the same name. A failure is logged and the loop
                    ' goes on to the next file.
                    If DeleteWatchFile = "1" Then
                        Try
                            WriteToLogFile("Try to delete " & fi.Name)
                            My.Computer.FileSystem.DeleteFile(fi.FullName)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                        End Try
                    Else
                        Try
                            WriteToLogFile("Try to move " & fi.Name)
                            My.Computer.FileSystem.MoveFile(fi.FullName, ErrorFolder & fi.Name)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                        End Try
                    End If
                    ' Skips the login and processing below, so no session is opened for a pass
                    ' that finds only unknown files.
                    Continue For
                End If

                'Do the login
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UserprofilONOFF", Nothing) = "1" Then
                    ' The runtime session is created once and kept in m_oRuntimeSession for the
                    ' life of the service. Later files and later ticks reuse it, so the registry
                    ' switch only matters for the first login.
                    WriteToLogFile("Userprofile is 1")
                    If m_oRuntimeSession Is Nothing Then
                        WriteToLogFile("m_oRuntimeSession is nothing")
                        m_oLogin = New ACDB.Login
                        m_oLogin.Login(UserprofilUsername, UserProfilPassword)
                        m_oLogin.ValidateUser(m_strUniqueID, True, "", "")
                        m_oRuntimeSession = m_oLogin.RuntimeSession
                    End If
                Else
                    WriteToLogFile("Userprofile is 0")
                    If m_oRuntimeSession Is Nothing Then
                        WriteToLogFile("m_oRuntimeSession is nothing")
                        m_oLogin = New ACDB.Login
                        m_oLogin.Login("", "")
                        m_oLogin.ValidateUser(m_strUniqueID, True, "", "")
                        m_oRuntimeSession = m_oLogin.RuntimeSession
                    End If
                End If


                'Process files
                If fi.Name = "BatchList.txt" Then
                    WriteToLogFile("BatchList.txt is found")
                    GetBatchList()
                    ' SendMail attaches the list that GetBatchList has just written to
                    ' WorkingFolder\TMP.
                    SendMail()
                ElseIf fi.Name = "BatchDelete.txt" Then
                    WriteToLogFile("BatchDelete.txt is found")
                    ReadBatchList()
                Else

                End If


            Next
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

        'No more files to be found, set inprogress = "0"
        WriteToLogFile("Set inProgress to 0")
        InProgress = "0"
    End Sub
#End Region

#Region "  Method - Get Batches "
    ''' <summary>
    ''' The mail address is the whole text of BatchList.txt and is kept in the shared BatchListMail
    ''' for SendMail. The only check is that the text contains an "@".
    ''' </summary>
    Sub GetBatchList()
        WriteToLogFile("Try get BatchList.txt")
        'Check for the mailaddress
        If My.Computer.FileSystem.FileExists(watchfolder & "BatchList.txt") Then
            WriteToLogFile("BatchList.txt is present in " & watchfolder)
            BatchListMail = My.Computer.FileSystem.ReadAllText(watchfolder & "BatchList.txt")
            If Regex.Match(BatchListMail, "@").Success Then
                'Ok Mail address
            Else
                WriteToLogFile("BatchList.txt does not include a correct mailaddress")
                My.Computer.FileSystem.DeleteFile(watchfolder & "BatchList.txt")
                Exit Sub
            End If
        End If

        ' When no session exists, nothing is written and the request file is still deleted below.
        Try
            WriteToLogFile("Check if m_oRuntimeSession i something")
            If Not m_oRuntimeSession Is Nothing Then

                WriteToLogFile("Try get BatchCollection")
                ' This asks for every batch, with no filter and no state filter, so the attachment
                ' lists all batches the session can see.
                m_oBatches = _
                    m_oRuntimeSession.get_BatchCollection(ACDB.DorvolinDbFilter.DorvolinDbNoFilter, _
                                                      0, _
                                                      ACDB.DorvolinDbState.DorvolinDbNoStateFilter, _
                                                      True)

                ' Batches are late-bound as Object, so property names such as name and
                ' BatchClassName are resolved at run time. Each batch appends one line to the temp
                ' file, in this column order: name, class, creation date, process, state, station
                ' and priority.
                For Each okBtc As Object In m_oBatches
                    My.Computer.FileSystem.WriteAllText(WorkingFolder & "\TMP\BatchList.txt", okBtc.name & vbTab & okBtc.BatchClassName & vbTab & okBtc.CreateDate & vbTab & get_ProcessString(okBtc.ProcessID) & vbTab & get_StateString(okBtc.state) & vbTab & okBtc.StationID & vbTab & okBtc.Priority & vbCrLf, True)

                Next
            End If

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        ' The request file is removed even when listing failed, so the same request is not handled
        ' again on every tick.
        Try
            WriteToLogFile("Try to delete " & watchfolder & "BatchList.txt")
            My.Computer.FileSystem.DeleteFile(watchfolder & "BatchList.txt")
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The batch collection is fetched again on each call so that deletions from earlier lines are
    ''' not seen as stale entries. The name must match a batch exactly. Each batch with that name is
    ''' opened under its own ProcessID and then deleted.
    ''' </summary>
    Sub DeleteBatch(ByVal FullBatchName As String)
        If Not m_oRuntimeSession Is Nothing Then
            m_oBatches = m_oRuntimeSession.get_BatchCollection(ACDB.DorvolinDbFilter.DorvolinDbNoFilter, 0, ACDB.DorvolinDbState.DorvolinDbNoStateFilter, True)
        End If
        WriteToLogFile("Loop every batch for " & FullBatchName)
        For Each okBtc As Object In m_oBatches
            If okBtc.Name = FullBatchName Then
                okBtc.batchopen(okBtc.ProcessID)
                okBtc.batchdelete()
                WriteToLogFile("Batch deleted")
            End If
        Next
    End Sub


    ''' <summary>
    ''' Each line is split on tabs and only the first column is used. A line such as
    ''' "Batch7&lt;TAB&gt;Class&lt;TAB&gt;..." deletes Batch7, and a line with no tab uses the whole
    ''' line as the name.
    ''' </summary>
    Sub ReadBatchList()
        Try
            WriteToLogFile("try reading file: BatchDelete.txt")
            Dim sr As IO.StreamReader = New IO.StreamReader(watchfolder & "BatchDelete.txt")
            Dim sLine As String
            Do
                sLine = sr.ReadLine()
                If sLine Is Nothing Then Exit Do
                Dim Batches As String() = sLine.Split(vbTab)
                'Delete the batch
                Try
                    WriteToLogFile("Send batch " & Batches(0) & " for deleting")
                    DeleteBatch(Batches(0))
                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                End Try

            Loop
            ' The reader is closed before the delete so that the file is no longer held open. If
            ' opening or reading fails, the outer Catch leaves BatchDelete.txt in place, and it is
            ' read again on the next tick.
            sr.Close()
            sr = Nothing
            My.Computer.FileSystem.DeleteFile(watchfolder & "BatchDelete.txt")
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Turns the numeric ProcessID of a batch into the text shown in the list's process column. Any
    ''' value not listed here gives "Unknown".
    ''' </summary>
    Private Function get_ProcessString(ByVal lProcess As Integer) As String
        If lProcess = 1 Then Return ("Scan")
        If lProcess = 2 Then Return ("Quality Control")
        If lProcess = 3 Then Return ("Recognition Server")
        If lProcess = 4 Then Return ("Validation")
        If lProcess = 5 Then Return ("Verification")
        If lProcess = 6 Then Return ("OCR Full Text")
        If lProcess = 7 Then Return ("Export")
        If lProcess = 14999 Then Return "Kofax PDF Generator"
        Return ("Unknown")
    End Function

    ''' <summary>
    ''' Turns the batch state into text by comparing against the ACDB state values. An unmatched
    ''' state trips the assert in debug builds and otherwise returns "Unknown".
    ''' </summary>
    Private Function get_StateString(ByVal lState As Integer) As String
        Select Case lState
            Case ACDB.DorvolinDbState.DorvolinDbBatchReady
                Return ("Ready")
            Case ACDB.DorvolinDbState.DorvolinDbBatchInProgress
                Return ("In Progress")
            Case ACDB.DorvolinDbState.DorvolinDbBatchSuspended
                Return ("Suspended")
            Case ACDB.DorvolinDbState.DorvolinDbBatchError
                Return ("Error")
            Case ACDB.DorvolinDbState.DorvolinDbBatchCompleted
                Return ("Completed")
            Case ACDB.DorvolinDbState.DorvolinDbBatchReserved
                Return ("Reserved")
        End Select
        Debug.Assert(False, "")
        Return ("Unknown")
    End Function

    Sub SendMail()
        'set the mailserversettings
        WriteToLogFile("Try sending mail")
        Try
            ' The SMTP password is stored in the registry as base64 and is decoded only when a
            ' login is made, further down.
            Dim regEmailPasswordGet As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "OutgoingSMTPpassword", Nothing)
            Dim builder As New Limilabs.Mail.MailBuilder()
            ' The same string is used as both the display name and the address for the sender and
            ' for the recipient.
            builder.From.Add(New Limilabs.Mail.Headers.MailBox(OutgoingSMTPfromAddress, OutgoingSMTPfromAddress))
            builder.To.Add(New Limilabs.Mail.Headers.MailBox(BatchListMail, BatchListMail))
            builder.Subject = "BatchList from Kofax"
            builder.Text = "Save this file as BatchDelete.txt in the watched folder, and include all batches that you want to delete from Kofax"
            ' The attachment is the file GetBatchList appended to. It is sent as plain text so the
            ' recipient can edit it and save it back as BatchDelete.txt.
            With builder.AddAttachment(WorkingFolder & "\TMP\BatchList.txt")
                .ContentType = Limilabs.Mail.Headers.ContentType.TextPlain
            End With
            Dim mail As Limilabs.Mail.IMail = builder.Create()

            Using smtp As New Limilabs.Client.SMTP.Smtp
                ' With "None" the connection is unencrypted and no login is made. With "SSL" the
                ' connection is encrypted from the start. With "TLS" it connects in plain and then
                ' upgrades with StartTLS before the login.
                If OutgoingSMTPencryption = "None" Then
                    smtp.Connect(OutgoingSMTPsrv, OutgoingSMTPport)
                Else
                    If OutgoingSMTPencryption = "SSL" Then
                        smtp.ConnectSSL(OutgoingSMTPsrv, OutgoingSMTPport)
                    ElseIf OutgoingSMTPencryption = "TLS" Then
                        smtp.Connect(OutgoingSMTPsrv, OutgoingSMTPport)
                        smtp.StartTLS()
                    End If
                    smtp.UseBestLogin(OutgoingSMTPusername, Encode_Decode.base64Decode(regEmailPasswordGet))
                End If
                smtp.SendMessage(mail)
                smtp.Close()
            End Using
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        ' The temp list is deleted whether or not the mail was sent. GetBatchList opens it in
        ' append mode, so leaving it would add old batches to the next request's attachment.
        Try
            WriteToLogFile("Try to delete the file " & WorkingFolder & "\TMP\BatchList.txt")
            My.Computer.FileSystem.DeleteFile(WorkingFolder & "\TMP\BatchList.txt")
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

#End Region

#Region " Windows Generated Code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    'UserService overrides dispose to clean up the component list.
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

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Only this one service instance is registered with the service control manager.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New BatchCheck}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        Me.ServiceController1 = New System.ServiceProcess.ServiceController()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000.0R
        '
        'ServiceController1
        '
        Me.ServiceController1.ServiceName = "AutoImport_Batch"
        '
        'Service1
        '
        Me.ServiceName = "Service1"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region
    ''' <summary>
    ''' WithEvents is what lets Timer1_Elapsed attach to this timer through its Handles clause.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer
    Friend WithEvents ServiceController1 As System.ServiceProcess.ServiceController

End Class
