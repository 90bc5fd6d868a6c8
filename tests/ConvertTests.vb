Imports Microsoft.Win32

Public Class ConvertTests
    Public Sub New()
        Prepare()
    End Sub

    Private Class StartableConvert
        Inherits Global.Convert.Convert

        Public Sub Start()
            OnStart(Nothing)
        End Sub
    End Class

    Private Shared Function AddBatchFolder(ByVal enabled As Boolean, ParamArray files() As String) As String
        Dim folder As String = NewFolder("batch")
        For Each name As String In files
            Dim target As String = Path.Combine(folder, name)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(DataFile(Path.GetFileName(name)), target)
        Next
        Execute(Path.Combine(WorkingFolder, "Batch.mdb"), "INSERT INTO Batch1 (Path, Enabled) VALUES (?, ?)", folder, enabled)
        Return folder
    End Function

    <Fact>
    Public Sub StartConvert_TurnsOfficeFilesOfEnabledRowsIntoPdf()
        Dim first As String = AddBatchFolder(True, "letter.docx", Path.Combine("sub", "sheet.xlsx"))
        Dim second As String = AddBatchFolder(True, "slides.pptx")
        Dim disabled As String = AddBatchFolder(False, "letter.docx")

        Using service As New StartableConvert()
            service.Start()
            service.Timer1.Stop()
            Registry.SetValue(ConfigKey, "ConvertReady", "1")
            service.StartConvert()
        End Using

        Assert.Equal({"letter.pdf", Path.Combine("sub", "sheet.pdf")}, Directory.GetFiles(first, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(first.Length + 1)).OrderBy(Function(f) f))
        Assert.Equal({Path.Combine(second, "slides.pdf")}, Directory.GetFiles(second))
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(first, "letter.pdf")))
        Assert.Equal({Path.Combine(disabled, "letter.docx")}, Directory.GetFiles(disabled))
        Assert.Equal("0", Registry.GetValue(ConfigKey, "ConvertReady", Nothing))
    End Sub

    <Fact>
    Public Sub OnStart_WithConvertFilesNotOne_StaysIdle()
        Global.Convert.Globals.ConvertFiles = "0"
        Registry.SetValue(ConfigKey, "ConvertReady", "1")
        Try
            Using service As New StartableConvert()
                service.Start()

                Assert.False(service.Timer1.Enabled)
                Assert.Equal("1", Registry.GetValue(ConfigKey, "ConvertReady", Nothing))
            End Using
        Finally
            Global.Convert.Globals.ConvertFiles = "1"
            Registry.SetValue(ConfigKey, "ConvertReady", "0")
        End Try
    End Sub
End Class
