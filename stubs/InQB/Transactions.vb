' Stand-in for the nsoftware.InQB QuickBooks component, used only to run the library here: no
' QuickBooks is reached. Invoices and credit memos with their lines, kept in CompanyFile.

Namespace nsoftware.InQB

    ''' <summary>Fields shared by invoices and credit memos. Dates travel as yyyy-MM-dd text.</summary>
    Public MustInherit Class QBTransaction(Of TLine As {QBLine, New})
        Inherits QBObject

        Public Property RefNumber As String
        Public Property CustomerName As String
        Public Property TransactionDate As String
        Public Property DueDate As String
        Public Property IsToBePrinted As Boolean
        Public Property LineItems As New List(Of TLine)

        Public Overrides Sub Add()
            MyBase.Add()
            ' QuickBooks numbers a transaction that arrives without a number.
            If String.IsNullOrEmpty(RefNumber) Then
                RefNumber = RefId
                Store(Me)
            End If
        End Sub

        Friend Overrides Function Copy() As QBObject
            Dim c = DirectCast(MemberwiseClone(), QBTransaction(Of TLine))
            c.LineItems = LineItems.Select(Function(l) DirectCast(l.Copy(), TLine)).ToList()
            Return c
        End Function

        Protected Overrides Sub LoadFrom(stored As QBObject)
            Dim s = DirectCast(stored, QBTransaction(Of TLine))
            RefNumber = s.RefNumber
            CustomerName = s.CustomerName
            TransactionDate = s.TransactionDate
            DueDate = s.DueDate
            IsToBePrinted = s.IsToBePrinted
            LineItems = s.LineItems
        End Sub
    End Class

    Public Class QBLine
        Public Property ItemName As String
        Public Property Description As String
        Public Property ClassName As String
        Public Property Rate As String
        Public Property Quantity As String

        Friend Function Copy() As QBLine
            Return DirectCast(MemberwiseClone(), QBLine)
        End Function
    End Class

    Public Class InvoiceItem
        Inherits QBLine
    End Class

    Public Class CreditMemoItem
        Inherits QBLine
    End Class

    Public Class Invoice
        Inherits QBTransaction(Of InvoiceItem)
    End Class

    Public Class Creditmemo
        Inherits QBTransaction(Of CreditMemoItem)
    End Class

End Namespace
