''' <summary>
''' The attachments of one mail for the template reply: the column headers and one item a file.
''' </summary>
Class AttachmentFiles
    Public FileNameHeader As String
    Public FileStatusHeader As String
    Public Items As List(Of AttachmentItem)

    Public Sub New()
        Items = New List(Of AttachmentItem)
    End Sub
End Class

Class AttachmentItem
    Public Name As String
    Public Status As String

    Public Sub New(Name As String, status As String)
        Me.Name = Name
        Me.Status = status
    End Sub
End Class
