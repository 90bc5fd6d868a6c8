''' <summary>
''' Tests the AutoImport service end to end. Each test adds its own import profiles as Batch1 rows
''' in the working folder's Batch.mdb, each row pointing at a fresh folder of sample files, and then
''' runs StartImport once in this process. It then inspects the batch files under the ACDB_BATCHES
''' folder, the FolderStat rows in Statistics.mdb, the unsupported folder and the captured mails.
''' Profile names carry a random six-character id, so each test picks out only its own batches.
''' Tests that change AutoImport.Globals put the values back in Finally blocks, because later tests
''' in the same process read the same settings.
''' </summary>
Public Class AutoImportTests
    Public Sub New()
        Prepare()
        ' Only the profiles of the test run: the other tests' rows are no AutoImport profiles.
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), "UPDATE Batch1 SET Enabled = 0")
    End Sub

    ''' <summary>Adds an import profile whose folder holds the data files; returns the folder.</summary>
    Private Shared Function AddProfile(ByVal name As String, ByVal enabled As Boolean, ByVal separation As String, ParamArray files() As String) As String
        ' The trailing "/" lets the callers build file paths by plain concatenation, as in folder
        ' & "indexed.pdf".
        Dim folder As String = NewFolder("in-" & name) & "/"
        For Each file As String In files
            IO.File.Copy(DataFile(file), folder & file)
        Next
        ' The four ? placeholders are positional and take name, folder, enabled and separation in
        ' that order. Every profile gets the same file types 'PDF,TIF', form type 'Invoices' and a
        ' single batch field, Source=Scanner.
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), "INSERT INTO Batch1 (ProfileName, Path, Enabled, FileTypes, FormType, BatchDescription, Separation, CSVfile, BatchFieldsEnabled, BatchFieldName01, BatchFieldValue01, BatchFieldName02, BatchFieldValue02, BatchFieldName03, BatchFieldValue03) VALUES (?, ?, ?, 'PDF,TIF', 'Invoices', 'Import test', ?, '1', '1', 'Source', 'Scanner', '', '', '', '')",
                name, folder, enabled, separation)
        Return folder
    End Function

    ''' <summary>The batch files of the host stand-in made for the profile.</summary>
    Private Shared Function Batches(ByVal profile As String) As String()()
        ' Keeps only batch files whose first line is "Name=" followed by the profile and an
        ' underscore. A file with an empty first line, or no lines at all, makes b(0) fail.
        Return Directory.GetFiles(Environment.GetEnvironmentVariable("ACDB_BATCHES"), "*.batch").Select(Function(f) File.ReadAllLines(f)).Where(Function(b) b(0).StartsWith("Name=" & profile & "_")).ToArray()
    End Function

    ''' <summary>
    ''' Statistics.mdb is opened with the SQLite provider despite its extension, and the profile is
    ''' bound as the single positional parameter.
    ''' </summary>
    Private Shared Function StatisticsRows(ByVal profile As String) As Long
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(WorkingFolder, "Statistics.mdb"))
            cn.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand("SELECT COUNT(*) FROM FolderStat WHERE BatchProfileName = ?", cn)
                cmd.Parameters.Add(New Mono.Data.Sqlite.SqliteParameter With {.Value = profile})
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    <Fact>
    Public Sub StartImport_ImportsTheFilesOfTheEnabledProfilesIntoBatches()
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim folder As String = AddProfile("Docs" & id, True, "1 File/Document", "invoice-a.pdf", "secured.pdf", "colour.pdf", "two.zip", "tool.exe")
        File.Copy(DataFile("invoice-b.pdf"), folder & "indexed.pdf")
        File.WriteAllText(folder & "indexed.csv", "4711;ACME")
        Dim perFile As String = AddProfile("Single" & id, True, "1 File/Batch", "invoice-a.pdf", "scan.tif")
        Dim disabled As String = AddProfile("Off" & id, False, "1 File/Batch", "invoice-a.pdf")

        Using service As New Global.AutoImport.AutoImport()
            service.StartImport()
        End Using

        ' Assert.Single checks that a "1 File/Document" profile puts all of its files into exactly
        ' one batch.
        Dim docs As String = String.Join(vbLf, Assert.Single(Batches("Docs" & id)))
        Assert.Contains("BatchField.Source=Scanner", docs)
        ' With Multiline set, ^ anchors at the start of every line, so this counts the Document
        ' lines of the batch.
        Assert.Equal(6, Text.RegularExpressions.Regex.Matches(docs, "^Document=Invoices\|", Text.RegularExpressions.RegexOptions.Multiline).Count)
        ' The "4711;ACME" line of indexed.csv shows up after the file name with its semicolon
        ' turned into a tab.
        Assert.Contains("|indexed.pdf|4711" & vbTab & "ACME", docs)
        Assert.Contains("|secured.pdf|", docs)
        ' Finds the imported copy of secured.pdf in the batch tree of this profile. The missing
        ' /Encrypt shows that the default Break mode stripped the protection and left the content
        ' readable.
        Dim unsecured As String = Directory.GetFiles(Environment.GetEnvironmentVariable("ACDB_BATCHES"), "secured.pdf", SearchOption.AllDirectories).First(Function(f) f.Contains("Docs" & id))
        Assert.DoesNotContain("/Encrypt", File.ReadAllText(unsecured))
        Assert.Contains("Invoice B", PageText(unsecured, 1))
        Assert.DoesNotContain("|colour.pdf|", docs)
        ' Members of two.zip come in with four digits and an underscore in front of their names.
        Assert.Matches("\|\d{4}_zipped-a\.pdf\|", docs)
        ' "1 File/Batch" makes one batch per file, so the two files of this profile give 2.
        Assert.Equal(2, Batches("Single" & id).Length)
        ' The test expects one FolderStat row per Document line, the same 6 as above.
        Assert.Equal(6, StatisticsRows("Docs" & id))
        ' The import folder is emptied. That includes tool.exe, which is moved to
        ' unsupported/<profile>, and exactly one mail about this profile goes to admin naming it.
        Assert.Empty(Directory.GetFiles(folder))
        Assert.True(File.Exists(Path.Combine(WorkingFolder, "unsupported", "Docs" & id, "tool.exe")))
        Assert.Contains("tool.exe", Assert.Single(MailsTo("admin@example.com").Where(Function(m) m.Contains("Docs" & id))))
        ' The disabled profile's folder is left as it was, and no batch is made for it.
        Assert.Equal({disabled & "invoice-a.pdf"}, Directory.GetFiles(disabled))
        Assert.Empty(Batches("Off" & id))
    End Sub

    <Fact>
    Public Sub PdfsThatGhostscriptCannotRead_AreImportedAsTheyAre()
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 6)
        ' locked.pdf asks for a password to open, which Break mode does not know.
        Dim folder As String = AddProfile("Damaged" & id, True, "1 File/Document", "locked.pdf")
        ' A plain text file with a .pdf name stands for a PDF that cannot be parsed.
        File.WriteAllText(folder & "damaged.pdf", "not a pdf")
        ' RecreatePDF is saved and set to "1" so that every PDF goes through the recreate path. It
        ' is restored afterwards because the setting is global.
        Dim recreate As String = Global.AutoImport.Globals.RecreatePDF
        Global.AutoImport.Globals.RecreatePDF = "1"
        Try
            Using service As New Global.AutoImport.AutoImport()
                service.StartImport()
            End Using
        Finally
            Global.AutoImport.Globals.RecreatePDF = recreate
        End Try

        ' Single fails if the profile's batch tree holds no file of that name, or more than one.
        Dim imported As Func(Of String, Byte()) = Function(name) File.ReadAllBytes(Directory.GetFiles(Environment.GetEnvironmentVariable("ACDB_BATCHES"), name, SearchOption.AllDirectories).Single(Function(f) f.Contains("Damaged" & id)))
        ' Both files must arrive byte for byte unchanged, which shows that a failed recreate falls
        ' back to the original.
        Assert.Equal("not a pdf", Text.Encoding.ASCII.GetString(imported("damaged.pdf")))
        Assert.Equal(File.ReadAllBytes(DataFile("locked.pdf")), imported("locked.pdf"))
        Assert.Empty(Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub SecuredAndColourPdfs_GoToTheErrorFolder_WhenSetToMove_BatchNamedAfterTheLastFolder()
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim folder As String = AddProfile("Move" & id, True, "1 File/Document", "secured.pdf", "colour.pdf", "invoice-a.pdf")
        ' "Move" makes secured and colour PDFs go aside instead of being broken or converted, and
        ' the batch takes its name from the import folder.
        Global.AutoImport.Globals.CheckSecPDFmoveORbreak = "Move"
        Global.AutoImport.Globals.CheckColPDFconvertORmove = "Move"
        Global.AutoImport.Globals.BatchNaming = "{Last folder in importpath}"
        Try
            Using service As New Global.AutoImport.AutoImport()
                service.StartImport()
            End Using
        Finally
            ' Puts back fixed values rather than the ones read before the test.
            Global.AutoImport.Globals.CheckSecPDFmoveORbreak = "Break"
            Global.AutoImport.Globals.CheckColPDFconvertORmove = "Convert"
            Global.AutoImport.Globals.BatchNaming = "{Batch profilename}"
        End Try

        ' TrimEnd drops the trailing "/", so GetFileName returns the import folder's own name,
        ' which is also the batch name. Only invoice-a.pdf may become a Document.
        Assert.Single(Text.RegularExpressions.Regex.Matches(String.Join(vbLf, Assert.Single(Batches(Path.GetFileName(folder.TrimEnd("/"c))))), "Document=.*invoice-a.pdf"))
        ' The two moved files, secured.pdf and colour.pdf, end up under unsupported/<profile>.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(WorkingFolder, "unsupported", "Move" & id)).Length)
    End Sub
End Class
