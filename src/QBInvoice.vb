''' <summary>
''' Keeps an invoice in sync with the nsoftware InQB Invoice component. Create and Update push this
''' object's fields and Items into a new component through _CopyDataTo, call Add or Update, and then
''' read the stored values back with _CopyDataFrom. Each call creates and disposes its own
''' component. Delete needs only a reference id.
''' </summary>
Public Class QBInvoice

    Public Property RefId As String
    Public Property RefNumber As String
    Public Property CustomerName As String
    Public Property TransactionDate As Date
    Public Property DueDate As Date

    Public Property IsToBePrinted As Boolean

    Public Property Items As List(Of QBInvoiceItem)

    Public Shared Sub Delete(refId As String)
        Using inv As New nsoftware.InQB.Invoice()
            inv.Get(refId)
            inv.Delete()
        End Using
    End Sub

    Public Sub Create()
        Using inv As New nsoftware.InQB.Invoice()
            _CopyDataTo(inv)
            inv.Add()
            ' Read back after Add so that RefId and the other header fields match the stored
            ' invoice; Items is not refreshed here.
            _CopyDataFrom(inv)
        End Using
    End Sub

    Public Sub Update()
        Using inv As New nsoftware.InQB.Invoice()
            ' Get loads the existing invoice by RefId first, because _CopyDataTo never writes
            ' RefId and Update acts on the loaded record.
            inv.Get(Me.RefId)
            _CopyDataTo(inv)
            inv.Update()
            _CopyDataFrom(inv)
        End Using
    End Sub

    Private Sub _CopyDataFrom(inv As nsoftware.InQB.Invoice)
        Me.RefId = inv.RefId
        Me.RefNumber = inv.RefNumber
        Me.CustomerName = inv.CustomerName
        ' The component's dates must come back exactly as yyyy-MM-dd; any other text makes
        ' ParseExact throw.
        Me.TransactionDate = Date.ParseExact(inv.TransactionDate, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Me.DueDate = Date.ParseExact(inv.DueDate, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Me.IsToBePrinted = inv.IsToBePrinted
    End Sub

    Private Sub _CopyDataTo(inv As nsoftware.InQB.Invoice)
        inv.RefNumber = Me.RefNumber
        inv.CustomerName = Me.CustomerName
        inv.TransactionDate = Me.TransactionDate.ToString("yyyy-MM-dd")
        inv.DueDate = Me.DueDate.ToString("yyyy-MM-dd")
        inv.IsToBePrinted = Me.IsToBePrinted

        ' Existing lines are cleared so the invoice ends up with exactly the lines in Items, none
        ' duplicated. Items must be set, because For Each over Nothing throws.
        inv.LineItems.Clear()
        For Each invLine In Me.Items
            Dim iLine = New nsoftware.InQB.InvoiceItem()
            iLine.ItemName = invLine.ItemName
            iLine.Description = invLine.ItemDescription
            iLine.ClassName = invLine.ItemClassName
            iLine.Rate = CStr(invLine.PriceEach)
            iLine.Quantity = CStr(invLine.Quantity)
            inv.LineItems.Add(iLine)
        Next

    End Sub


End Class
