Imports Microsoft.Win32

Public Class ConvertTests
    Public Sub New()
        Prepare()
    End Sub

    ''' <summary>
    ''' OnStart is protected in ServiceBase, so this subclass exposes it as Start for the in-process
    ''' tests.
    ''' </summary>
    Private Class StartableConvert
        Inherits Global.Convert.Convert

        Public Sub Start()
            OnStart(Nothing)
        End Sub
    End Class

    ''' <summary>
    ''' Entries may hold subfolders, such as "sub/sheet.xlsx": the subfolder is created, while the
    ''' sample is chosen by file name alone. One Batch1 row with the folder and its Enabled flag is
    ''' added per call.
    ''' </summary>
    Private Shared Function AddBatchFolder(ByVal database As String, ByVal enabled As Boolean, ParamArray files() As String) As String
        Dim folder As String = NewFolder("batch")
        For Each name As String In files
            Dim target As String = Path.Combine(folder, name)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(DataFile(Path.GetFileName(name)), target)
        Next
        Execute(database, "INSERT INTO Batch1 (Path, Enabled) VALUES (?, ?)", folder, enabled)
        Return folder
    End Function

    <Fact>
    Public Sub ConvertReadyWrittenByAnotherProgram_TurnsOfficeFilesOfEnabledRowsIntoPdf()
        ' The service runs in its own process, with a registry and a WorkingFolder of its own.
        Dim service As String = NewFolder("convert-service")
        Dim log As String = Directory.CreateDirectory(Path.Combine(service, "Logs")).FullName
        ' Creates the Batch1 schema in the service's own Batch.mdb from Batch.sql before any rows
        ' are added.
        Execute(Path.Combine(service, "Batch.mdb"), File.ReadAllText(DataFile("Batch.sql")))
        Dim first As String = AddBatchFolder(Path.Combine(service, "Batch.mdb"), True, "letter.docx", Path.Combine("sub", "sheet.xlsx"))
        Dim second As String = AddBatchFolder(Path.Combine(service, "Batch.mdb"), True, "slides.pptx")
        ' Files that Office cannot open stay, under their claimed name.
        For Each damaged As String In {"damaged.docx", "damaged.xlsx"}
            File.WriteAllBytes(Path.Combine(second, damaged), File.ReadAllBytes(DataFile("letter.docx")).Take(300).ToArray())
        Next
        Dim disabled As String = AddBatchFolder(Path.Combine(service, "Batch.mdb"), False, "letter.docx")
        Dim registryPath As String = Path.Combine(service, "registry")
        ' WriteSettings writes registry values into registryPath, which RunWithRegistry gives the
        ' child process as its registry.
        WriteSettings(registryPath, "Configuration", "WorkingFolder=" & service, "LoggingToFile=1", "ConvertFiles=1")
        Dim lockFile As String = Path.Combine(service, "convert.lock")
        ' Searches every file in the service's log folder, so the test does not depend on how the
        ' log file is named.
        Dim logged As Func(Of String, Boolean) = Function(text) Directory.GetFiles(log).Any(Function(f) File.ReadAllText(f).Contains(text))

        RunWithRegistry(registryPath, "mono-service", $"-l:{lockFile} -d:{AppDomain.CurrentDomain.BaseDirectory} Convert.exe")
        Try
            ' OnStart sets ConvertReady to "0"; the other program's "1" comes after it.
            Assert.True(WaitFor(Function() logged("ConverFiles is 1")))
            WriteSettings(registryPath, "Configuration", "ConvertReady=1")
            ' "Close connection to DB" in the log marks the end of the conversion run.
            Assert.True(WaitFor(Function() logged("Close connection to DB")))
        Finally
            ' kill without a signal sends SIGTERM to the pid in the lock file, and mono-service
            ' then calls OnStop and exits.
            Diagnostics.Process.Start("kill", File.ReadAllText(lockFile)).WaitForExit()
        End Try

        ' Substring(first.Length + 1) strips the folder and its separator. The originals are gone,
        ' and each PDF sits where its source file was, including the subfolder.
        Assert.Equal({"letter.pdf", Path.Combine("sub", "sheet.pdf")}, Directory.GetFiles(first, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(first.Length + 1)).OrderBy(Function(f) f))
        Assert.Equal({"-damaged.docx", "-damaged.xlsx", "slides.pdf"}, Directory.GetFiles(second).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Contains("Convert test Word document", PageText(Path.Combine(first, "letter.pdf"), 1))
        Assert.Equal({Path.Combine(disabled, "letter.docx")}, Directory.GetFiles(disabled))
    End Sub

    <Fact>
    Public Sub TicksDuringARun_StartNoSecondRun()
        Dim folder As String = NewFolder("convert-ticks")
        Dim log As String = Directory.CreateDirectory(Path.Combine(folder, "Logs")).FullName
        Execute(Path.Combine(folder, "Batch.mdb"), File.ReadAllText(DataFile("Batch.sql")))
        AddBatchFolder(Path.Combine(folder, "Batch.mdb"), True, "letter.docx")
        ' The in-process service works on this folder until the Finally block points it back to
        ' the shared WorkingFolder.
        Global.Convert.Globals.WorkingFolder = folder
        Registry.SetValue(ConfigKey, "ConvertReady", "1")
        ' Before OnStart the timer ticks every 100 ms, while converting the letter takes seconds.
        Dim service As New StartableConvert()
        Try
            ' ConvertReady going back to "0" marks the end of the run, since OnStart, which also
            ' sets it, is never called here.
            Assert.True(WaitFor(Function() Registry.GetValue(ConfigKey, "ConvertReady", Nothing) = "0"))
        Finally
            service.Timer1.Stop()
            Global.Convert.Globals.WorkingFolder = WorkingFolder
        End Try

        ' Exactly one "Try open batch.mdb" line shows that the many 100 ms ticks during the long
        ' conversion started only one run.
        Assert.Single(File.ReadAllLines(Directory.GetFiles(log).Single()).Where(Function(line) line.EndsWith("Try open batch.mdb")))
    End Sub

    <Fact>
    Public Sub OnStart_WithConvertFilesNotOne_StaysIdle()
        ' With ConvertFiles not "1", OnStart must leave the timer off and must not touch
        ' ConvertReady, which the test sets to "1" to detect any reset.
        Global.Convert.Globals.ConvertFiles = "0"
        Registry.SetValue(ConfigKey, "ConvertReady", "1")
        Try
            Using service As New StartableConvert()
                ' The timer ticks every 100 ms until OnStart; no tick may start a run before it.
                service.Timer1.Interval = 60000
                service.Start()

                Assert.False(service.Timer1.Enabled)
                Assert.Equal("1", Registry.GetValue(ConfigKey, "ConvertReady", Nothing))
            End Using
        Finally
            ' Restores ConvertFiles and resets ConvertReady to "0" for the tests that follow.
            Global.Convert.Globals.ConvertFiles = "1"
            Registry.SetValue(ConfigKey, "ConvertReady", "0")
        End Try
    End Sub
End Class
