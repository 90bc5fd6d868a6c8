' Stand-in for the capture host's import module (Kofax.AscentCaptureModule, reached through COM,
' which does not exist here): only the members that 003_AutoImport calls. A closed batch is kept
' as the ACDB stand-in keeps its batches (stubs/ACDB): a file <name>.batch in the folder named by
' the environment variable ACDB_BATCHES, lines of Key=Value (Name, BatchClassName, CreateDate,
' ProcessID, State, StationID, Priority, BatchField.<name>, Document=<form type>|<pages>|<index
' values>, LoosePage=<file>), the imported files beside it in <name>.batch.files.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

Namespace Kofax.AscentCaptureModule
    Public Class ImportLogin
        ''' <summary>
        ''' The user name and password are ignored here, so any credentials give a session, whereas
        ''' the capture host's login can refuse them.
        ''' </summary>
        Public Function Login(ByVal userName As String, ByVal password As String) As Application
            Return New Application()
        End Function
    End Class

    ''' <summary>The import session: one open batch at a time.</summary>
    Public Class Application
        Private batch As Batch

        Public Function CreateBatch(ByVal batchClassName As String) As Batch
            batch = New Batch(batchClassName)
            Return batch
        End Function

        ''' <summary>Imports the file into the open batch as loose pages (one a PDF page, else one).</summary>
        Public Function ImportFile(ByVal fileName As String) As Pages
            Dim pages As New Pages(fileName)
            batch.LoosePages.Add(pages)
            Return pages
        End Function

        Public Sub CloseBatch()
            Dim file As String = Path.Combine(Environment.GetEnvironmentVariable("ACDB_BATCHES"), String.Concat(batch.Name.Select(Function(c) If(Char.IsLetterOrDigit(c) OrElse c = "-"c, c, "_"c))) & ".batch")
            Directory.CreateDirectory(file & ".files")
            Dim lines As New List(Of String) From {"Name=" & batch.Name, "BatchClassName=" & batch.BatchClassName, "CreateDate=" & batch.CreateDate.ToString("yyyy-MM-dd HH:mm:ss"), "ProcessID=1", "State=2", "StationID=" & Environment.MachineName, "Priority=5"}
            lines.AddRange(batch.Fields.Select(Function(f) "BatchField." & f.Key & "=" & f.Value.Value))
            For Each document As Document In batch.Documents
                lines.Add("Document=" & document.FormType.Name & "|" & String.Join(",", document.Pages.Select(Function(p) p.Store(file & ".files"))) & "|" & String.Join(vbTab, document.Fields.Select(Function(f) f.Value)))
            Next
            lines.AddRange(batch.LoosePages.Select(Function(p) "LoosePage=" & p.Store(file & ".files")))
            System.IO.File.WriteAllLines(file, lines)
            batch = Nothing
        End Sub

        Public Sub DeleteBatch()
            batch = Nothing
        End Sub
    End Class

    Public Class Batch
        Public Name As String
        Public ReadOnly BatchClassName As String
        Friend ReadOnly CreateDate As DateTime = Now
        Friend ReadOnly Fields As New Dictionary(Of String, BatchField)
        Friend ReadOnly LoosePages As New List(Of Pages)
        Public ReadOnly Documents As New List(Of Document)

        Friend Sub New(ByVal batchClassName As String)
            Me.BatchClassName = batchClassName
        End Sub

        Public ReadOnly Property BatchFields(ByVal name As String) As BatchField
            Get
                If Not Fields.ContainsKey(name) Then Fields(name) = New BatchField()
                Return Fields(name)
            End Get
        End Property

        Public ReadOnly Property FormTypes(ByVal name As String) As FormType
            Get
                Return New FormType(name)
            End Get
        End Property

        Public ReadOnly Property DocumentCount As Integer
            Get
                Return Documents.Count
            End Get
        End Property

        Public ReadOnly Property LoosePageCount As Integer
            Get
                Return LoosePages.Sum(Function(p) p.Count)
            End Get
        End Property

        Public Function CreateDocument(ByVal formType As FormType) As Document
            Dim document As New Document(formType, Me)
            Documents.Add(document)
            Return document
        End Function

        Public Sub DeleteDocument(ByVal document As Document)
            Documents.Remove(document)
        End Sub
    End Class

    Public Class BatchField
        Public Value As String
    End Class

    Public Class IndexField
        Public Value As String
    End Class

    Public Class FormType
        Public ReadOnly Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>The pages that one imported file gave.</summary>
    Public Class Pages
        Private ReadOnly content As Byte()
        Private ReadOnly fileName As String
        Public ReadOnly Count As Integer

        Friend Sub New(ByVal file As String)
            content = System.IO.File.ReadAllBytes(file)
            fileName = Path.GetFileName(file.Replace("\"c, Path.DirectorySeparatorChar))
            Count = If(fileName.ToUpper().EndsWith(".PDF"), Math.Max(1, Text.RegularExpressions.Regex.Matches(Text.Encoding.ASCII.GetString(content), "/Type\s*/Page[^s]").Count), 1)
        End Sub

        Friend Function Store(ByVal folder As String) As String
            System.IO.File.WriteAllBytes(Path.Combine(folder, fileName), content)
            Return fileName
        End Function
    End Class

    Public Class Document
        Public ReadOnly FormType As FormType
        Private ReadOnly batch As Batch
        Friend ReadOnly Pages As New List(Of Pages)
        Friend ReadOnly Fields As New List(Of IndexField)

        Friend Sub New(ByVal formType As FormType, ByVal batch As Batch)
            Me.FormType = formType
            Me.batch = batch
        End Sub

        Public ReadOnly Property IndexFields(ByVal index As Integer) As IndexField
            Get
                Do While Fields.Count <= index
                    Fields.Add(New IndexField())
                Loop
                Return Fields(index)
            End Get
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                Return Pages.Sum(Function(p) p.Count)
            End Get
        End Property

        ''' <summary>Moves the loose pages of one imported file into the document.</summary>
        Public Sub InsertPages(ByVal pages As Pages)
            batch.LoosePages.Remove(pages)
            Me.Pages.Add(pages)
        End Sub
    End Class
End Namespace
