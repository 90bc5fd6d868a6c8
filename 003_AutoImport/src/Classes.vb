''' <summary>
''' Order carries one order's error-file and profile header text plus a list of OrderItem lines. The
''' constructor creates that list empty, so items can be added without a null check. Each OrderItem
''' stores a name, a quantity kept as text and a decimal price.
''' </summary>
Class Order
    Public ErrorFile As String
    Public ProfileName As String
    Public Currency As String
    Public FilesHeader As String
    Public Header_Errorfiles As String
    Public Header_ProfileName As String
    Public ErrorMessage As String
    Public Items As List(Of OrderItem)


    Public Sub New()
        Items = New List(Of OrderItem)
    End Sub
End Class

Class OrderItem
    Public Name As String
    Public Quantity As String
    Public Price As Decimal

    Public Sub New(Name As String, quantity As String, price As Decimal)
        Me.Name = Name
        Me.Quantity = quantity
        Me.Price = price
    End Sub
End Class
