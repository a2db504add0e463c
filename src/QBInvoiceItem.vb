''' <summary>
''' Plain data for one invoice line, which QBInvoice copies into InQB line items.
''' </summary>
Public Class QBInvoiceItem
    Public Property ItemName As String
    Public Property ItemDescription As String
    Public Property ItemClassName As String
    Public Property Quantity As Double
    Public Property PriceEach As Double
End Class
