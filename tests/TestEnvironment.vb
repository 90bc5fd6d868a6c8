Imports Microsoft.Win32
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One WorkingFolder and one set of registry settings for the whole run (the parts read their
''' settings once), made before any part's Globals is first used.
''' </summary>
Public Module TestEnvironment
    Public Const ConfigKey As String = "HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration"
    Public WorkingFolder As String

    ''' <summary>Called by each test class before it touches a part.</summary>
    Public Sub Prepare()
        If WorkingFolder IsNot Nothing Then Return
        WorkingFolder = Path.Combine(Path.GetTempPath(), "backend-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(WorkingFolder, "Logs"))
        Directory.CreateDirectory(Path.Combine(WorkingFolder, "TMP"))
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), File.ReadAllText(DataFile("Batch.sql")))
        Execute(Path.Combine(WorkingFolder, "Statistics.mdb"), File.ReadAllText(DataFile("Statistics.sql")))
        Environment.SetEnvironmentVariable("ACDB_BATCHES", Folder("batches"))
        SetValues(ConfigKey, "WorkingFolder=" & WorkingFolder, "LoggingToFile=1", "ConvertFiles=1",
                  "e-MailSyncTime=60000", "SaveUnknownAttachment=1", "CreateIndexFile=1", "BackUpeMailOnDisk=1", "BackUpeMailDeleteAfter=30", "DelChar=_",
                  "OutgoingSMTPsrv=127.0.0.1", "OutgoingSMTPport=" & SmtpPort, "OutgoingSMTPencryption=None", "OutgoingSMTPfromAddress=import@localhost",
                  "EnableAutoReply=1", "AutoReplySuccess=1", "AutoReplyFailure=1", "AuthenticationYESNO=0",
                  "GraphAuthorityFormat=https://127.0.0.1:9/{0}", "GraphBaseUrl=http://127.0.0.1:" & Environment.GetEnvironmentVariable("GRAPH_PORT") & "/v1.0", "GraphScope=https://graph.microsoft.com/.default",
                  "SaveUnknownAttachmentPath=" & Folder("unknown"), "BackUpeMailPath=" & Folder("backup"),
                  "SyncTime=60000", "UnsupportedFilePath=" & Folder("unsupported"), "Back-Upfolder=" & Folder("import-backup"), "BackUpYesNo=1", "Statistics=1",
                  "BatchNaming={Batch profilename}", "unZIPenabled=1", "CheckSecuredPDF=1", "CheckSecPDFmoveORbreak=Break", "CheckColorPDF=1",
                  "CheckColPDFconvertORmove=Convert", "BWThreshold=50", "IndexFileExtension=csv", "IndexFileDelimiter=;")
        SetValues(ConfigKey & "\BatchQueue", "WatchFolder=" & Folder("watch"), "ErrorFolder=" & Folder("error"), "DeleteWatchFile=0",
                  "OutgoingSMTPsrv=127.0.0.1", "OutgoingSMTPport=" & SmtpPort, "OutgoingSMTPencryption=None", "OutgoingSMTPfromAddress=backend@localhost")
        SetValues(ConfigKey & "\Folder", "SendemailToONOFF=1", "SendemailToAddress=admin@example.com", "StartaProgramONOFF=0", "WriteToEventViewerONOFF=1", "FreqTime=0")
        SetValues(ConfigKey.Replace("Configuration", "email"), "emailErrorFolder=" & Folder("mailerror"))
        SetValues("HKEY_LOCAL_MACHINE\SOFTWARE\Auto Import - Folder\Engine", "CheckStartOK=1")
        ' The files that the parts' WorkingFolder holds (tools, mail bodies, templates).
        For Each shipped As String In Directory.GetFiles(DataFile("WorkingFolder"), "*", SearchOption.AllDirectories)
            Dim target As String = Path.Combine(WorkingFolder, shipped.Substring(DataFile("WorkingFolder").Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(shipped, target)
        Next
        Diagnostics.Process.Start("chmod", "+x """ & WorkingFolder & """/wkhtmltopdf.exe """ & WorkingFolder & """/gswin32c.exe").WaitForExit()
    End Sub

    Private Sub SetValues(ByVal key As String, ParamArray settings() As String)
        For Each setting As String In settings
            Registry.SetValue(key, setting.Substring(0, setting.IndexOf("="c)), setting.Substring(setting.IndexOf("="c) + 1))
        Next
    End Sub

    ''' <summary>A folder of the WorkingFolder, as a folder setting: ending with a separator.</summary>
    Private Function Folder(ByVal name As String) As String
        Return Directory.CreateDirectory(Path.Combine(WorkingFolder, name)).FullName & "/"
    End Function

    ''' <summary>The servers that tests/run.sh starts on 127.0.0.1 (servers.sh): SMTP delivers into Servers/smtp, POP3, IMAP and Graph serve Servers/mailboxes.</summary>
    Public ReadOnly Servers As String = Environment.GetEnvironmentVariable("SERVERS")
    Public ReadOnly SmtpPort As String = Environment.GetEnvironmentVariable("SMTP_PORT")
    Public ReadOnly SmtpMaildir As String = Path.Combine(Servers, "smtp")

    ''' <summary>The mails delivered to an address so far, as text.</summary>
    Public Function MailsTo(ByVal address As String) As String()
        Return Directory.GetFiles(Path.Combine(SmtpMaildir, "new")).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("X-RcptTo: " & address)).ToArray()
    End Function

    ''' <summary>The text of one page, by poppler's pdftotext.</summary>
    Public Function PageText(ByVal pdf As String, ByVal page As Integer) As String
        Dim info As New Diagnostics.ProcessStartInfo("pdftotext", $"-f {page} -l {page} ""{pdf}"" -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Waits up to a minute for a condition, checking every half second; true as soon as it held
    ''' once, not read again (Mono reads a registry key that another thread saves meanwhile as empty).
    ''' </summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As DateTime = Now.AddMinutes(1)
        Do Until condition()
            If Now > deadline Then Return False
            Threading.Thread.Sleep(500)
        Loop
        Return True
    End Function

    Public Function DataFile(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    ''' <summary>Runs SQL with positional values on a SQLite file (made if missing).</summary>
    Public Sub Execute(ByVal database As String, ByVal sql As String, ParamArray values() As Object)
        Using cn As New SqliteConnection("Data Source=" & database)
            cn.Open()
            Using cmd As New SqliteCommand(sql, cn)
                For Each value As Object In values
                    cmd.Parameters.Add(New SqliteParameter With {.Value = value})
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Runs a program with a registry of its own (MONO_REGISTRY_PATH), as another process.</summary>
    Public Sub RunWithRegistry(ByVal registryPath As String, ByVal program As String, ByVal arguments As String)
        Dim info As New Diagnostics.ProcessStartInfo(program, arguments) With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = registryPath
        Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>Writes settings with settings.sh into a registry of its own, as another program does.</summary>
    Public Sub WriteSettings(ByVal registryPath As String, ByVal subkey As String, ParamArray settings() As String)
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        RunWithRegistry(registryPath, "bash", $"""{root}/settings.sh"" ""{subkey}"" """ & String.Join(""" """, settings) & """")
    End Sub

    ''' <summary>A new empty folder under the WorkingFolder.</summary>
    Public Function NewFolder(ByVal name As String) As String
        Dim folder As String = Path.Combine(WorkingFolder, name & "-" & Guid.NewGuid().ToString("N").Substring(0, 6))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
