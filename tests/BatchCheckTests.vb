Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' Runs the BatchCheck service against batch files written straight into the ACDB_BATCHES folder
''' and against command files dropped into its watch folder. Batch names carry a random
''' eight-character id.
''' </summary>
Public Class BatchCheckTests
    Private ReadOnly watchFolder As String
    Private ReadOnly batchFolder As String

    Public Sub New()
        Prepare()
        ' Registry here is Microsoft.Win32.Registry, which gives Nothing when the key is missing.
        watchFolder = Registry.GetValue(ConfigKey & "\BatchQueue", "WatchFolder", Nothing)
        batchFolder = Environment.GetEnvironmentVariable("ACDB_BATCHES")
    End Sub

    Private Function AddBatch(ByVal name As String, ByVal processId As Integer, ByVal state As Integer) As String
        Dim file As String = Path.Combine(batchFolder, name & ".batch")
        ' Writes the batch file as LF-separated key=value lines. The ProcessID and State values
        ' map to the texts the list shows, for example 2/2 to "Quality Control"/"Ready" and 4/32
        ' to "Validation"/"Error".
        IO.File.WriteAllText(file, $"Name={name}{vbLf}BatchClassName=Invoices{vbLf}CreateDate=2026-12-16{vbLf}ProcessID={processId}{vbLf}State={state}{vbLf}StationID=1-1{vbLf}Priority=5{vbLf}")
        Return file
    End Function

    ''' <summary>Runs the service's timer, as OnStart leaves it, until the condition holds.</summary>
    Private Shared Function RunServiceUntil(ByVal condition As Func(Of Boolean)) As Boolean
        ' Constructing the service already starts Timer1, so the ticks begin without OnStart.
        Dim service As New Global.BatchCheck.BatchCheck()
        Try
            Return WaitFor(condition)
        Finally
            ' Stopping the timer and waiting for InProgress to go back to "0" keeps a tick that is
            ' still running from touching the next test's files.
            service.Timer1.Stop()
            WaitFor(Function() Global.BatchCheck.Globals.InProgress = "0")
        End Try
    End Function

    <Fact>
    Public Sub BatchListTxt_MailsTheListOfBatches_AndStrayFilesGoToTheErrorFolder()
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        AddBatch("List-" & id & "-a", 2, 2)
        AddBatch("List-" & id & "-b", 4, 32)
        Dim address As String = $"list-{id}@example.com"
        ' The content of BatchList.txt is the address the list is mailed to.
        File.WriteAllText(Path.Combine(watchFolder, "BatchList.txt"), address)
        File.WriteAllText(Path.Combine(watchFolder, $"stray-{id}.pdf"), "stray")

        Assert.True(RunServiceUntil(Function() MailsTo(address).Length = 1))

        ' The regex takes the line after the "filename=BatchList.txt" header, skips one more
        ' header line and the blank line, and captures the base64 body. FromBase64String skips the
        ' line breaks inside that body.
        Dim attachment As String = Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(Regex.Match(MailsTo(address)(0), "filename=BatchList.txt\r?\n[^\r\n]*\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)").Groups(1).Value))
        Assert.Contains("Save this file as BatchDelete.txt", MailsTo(address)(0))
        Assert.Contains($"List-{id}-a{vbTab}Invoices{vbTab}2026-12-16{vbTab}Quality Control{vbTab}Ready{vbTab}1-1{vbTab}5", attachment)
        Assert.Contains($"List-{id}-b{vbTab}Invoices{vbTab}2026-12-16{vbTab}Validation{vbTab}Error{vbTab}1-1{vbTab}5", attachment)
        ' The command file is consumed, and the stray PDF in the watch folder is moved to
        ' WorkingFolder/error.
        Assert.False(File.Exists(Path.Combine(watchFolder, "BatchList.txt")))
        Assert.True(File.Exists(Path.Combine(WorkingFolder, "error", $"stray-{id}.pdf")))
    End Sub

    <Fact>
    Public Sub BatchDeleteTxt_DeletesTheNamedBatches()
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim first As String = AddBatch("Del-" & id & "-1", 1, 2)
        Dim second As String = AddBatch("Del-" & id & "-2", 1, 2)
        Dim kept As String = AddBatch("Del-" & id & "-3", 1, 2)
        ' BatchDelete.txt uses the layout of the mailed list: the batch name, a tab and the class,
        ' with CRLF line ends. The third batch is not named, so it must stay.
        File.WriteAllText(Path.Combine(watchFolder, "BatchDelete.txt"), $"Del-{id}-1{vbTab}Invoices{vbCrLf}Del-{id}-2{vbTab}Invoices{vbCrLf}")

        Assert.True(RunServiceUntil(Function() Not File.Exists(Path.Combine(watchFolder, "BatchDelete.txt"))))

        Assert.False(File.Exists(first))
        Assert.False(File.Exists(second))
        Assert.True(File.Exists(kept))
    End Sub

    <Fact>
    Public Sub BatchListTxt_WithoutAnAddress_SendsNothing()
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        File.WriteAllText(Path.Combine(watchFolder, "BatchList.txt"), "list-" & id)
        ' The timer is stopped at once so that only the direct GetBatchList and SendMail calls act
        ' on the file.
        Dim service As New Global.BatchCheck.BatchCheck()
        service.Timer1.Stop()

        service.GetBatchList()
        service.SendMail()

        Assert.False(File.Exists(Path.Combine(watchFolder, "BatchList.txt")))
        ' "list-<id>" has no "@", so the file is still removed, yet no message in SmtpMaildir/new
        ' mentions it.
        Assert.Empty(Directory.GetFiles(Path.Combine(SmtpMaildir, "new")).Where(Function(f) File.ReadAllText(f).Contains("list-" & id)))
    End Sub

    <Fact>
    Public Sub ATickThatFails_LeavesTheServiceWorking()
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim batch As String = AddBatch("Fail-" & id, 1, 2)
        ' The first ticks (every second) cannot list the watch folder.
        Global.BatchCheck.Globals.watchfolder = "/nonexistent/watch/"
        Dim service As New Global.BatchCheck.BatchCheck()
        Try
            ' 2.5 seconds covers about two one-second ticks that fail on the missing folder. After
            ' that the same service instance must still carry out the delete.
            Threading.Thread.Sleep(2500)
            Global.BatchCheck.Globals.watchfolder = watchFolder
            File.WriteAllText(Path.Combine(watchFolder, "BatchDelete.txt"), $"Fail-{id}{vbTab}Invoices{vbCrLf}")

            Assert.True(WaitFor(Function() Not File.Exists(batch)))
        Finally
            Global.BatchCheck.Globals.watchfolder = watchFolder
            service.Timer1.Stop()
            WaitFor(Function() Global.BatchCheck.Globals.InProgress = "0")
        End Try
    End Sub

    <Fact>
    Public Sub OnStart_WithAWatchFolderThatCannotBeWritten_StopsTheService()
        ' Runs the service as a separate mono-service process that reads its own registry folder,
        ' where WatchFolder points to a path that does not exist.
        Dim registryPath As String = NewFolder("registry")
        WriteSettings(registryPath, "Configuration\BatchQueue", "WatchFolder=/nonexistent/watch/")
        Dim lockFile As String = Path.Combine(registryPath, "batchcheck.lock")

        RunWithRegistry(registryPath, "mono-service", $"-l:{lockFile} -d:{AppDomain.CurrentDomain.BaseDirectory} BatchCheck.exe")

        ' mono-service writes its process id into the -l lock file. The test waits for that id and
        ' then for /proc/<pid> to disappear, which means the process exited.
        Assert.True(WaitFor(Function() File.Exists(lockFile) AndAlso File.ReadAllText(lockFile).Trim() <> ""))
        Dim pid As String = File.ReadAllText(lockFile).Trim()
        Assert.True(WaitFor(Function() Not Directory.Exists("/proc/" & pid)))
    End Sub
End Class
