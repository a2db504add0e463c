''' <summary>
''' QuickBooks invoices, credit memos and customers through the library's classes; the InQB stand-in
''' (stubs/InQB) keeps the company file in memory, and the tests read it back with the component itself.
''' </summary>
Public Class QuickBooksTests
    ''' <summary>
    ''' Builds a line whose description is the name plus " service" and whose class is always "Ops",
    ''' so each expected stored line follows from name, quantity and price alone.
    ''' </summary>
    Private Shared Function Line(name As String, quantity As Double, price As Double) As QBInvoiceItem
        Return New QBInvoiceItem With {.ItemName = name, .ItemDescription = name & " service", .ItemClassName = "Ops", .Quantity = quantity, .PriceEach = price}
    End Function

    ''' <summary>
    ''' Turns each stored line into "item|description|class|rate|quantity" using default text for
    ''' the numbers, so a price of 12.5 and a quantity of 4 become "12.5" and "4".
    ''' </summary>
    Private Shared Function Lines(stored As IEnumerable(Of QBLine)) As String()
        Return stored.Select(Function(l) String.Join("|", l.ItemName, l.Description, l.ClassName, l.Rate, l.Quantity)).ToArray()
    End Function

    <Fact>
    Public Sub InvoiceIsCreatedUpdatedAndDeleted()
        Dim inv As New QBInvoice With {.CustomerName = "Acme Hauling", .TransactionDate = #3/5/2024#, .DueDate = #4/4/2024#,
            .IsToBePrinted = True, .Items = New List(Of QBInvoiceItem) From {Line("Audit", 4, 12.5), Line("MVR", 2, 9)}}
        ' Create must fill RefId and RefNumber on the invoice object, because the next lines use
        ' RefId to fetch the stored copy and compare RefNumber with it.
        inv.Create()

        Dim stored As New nsoftware.InQB.Invoice()
        stored.Get(inv.RefId)
        Assert.Equal(stored.RefNumber, inv.RefNumber)
        ' The component returns dates as yyyy-MM-dd text, so the expected values here are strings,
        ' while the invoice's own DueDate below is still a Date.
        Assert.Equal({"Acme Hauling", "2024-03-05", "2024-04-04"}, {stored.CustomerName, stored.TransactionDate, stored.DueDate})
        Assert.True(stored.IsToBePrinted)
        Assert.Equal({"Audit|Audit service|Ops|12.5|4", "MVR|MVR service|Ops|9|2"}, Lines(stored.LineItems))
        Assert.Equal(#4/4/2024#, inv.DueDate)

        ' Update replaces the lines with exactly the invoice's Items.
        inv.Items = New List(Of QBInvoiceItem) From {Line("Audit", 5, 14.25)}
        inv.DueDate = #5/1/2024#
        inv.Update()
        ' Calling Get again on the same object reloads its properties, so the asserts after it see
        ' the updated invoice.
        stored.Get(inv.RefId)
        Assert.Equal("2024-05-01", stored.DueDate)
        Assert.Equal({"Audit|Audit service|Ops|14.25|5"}, Lines(stored.LineItems))

        ' Delete is shared and needs only the id; after it, any Get on that id raises
        ' InQBException.
        QBInvoice.Delete(inv.RefId)
        Assert.Throws(Of InQBException)(Sub() stored.Get(inv.RefId))
        ' A deleted invoice can no longer be updated.
        Assert.Throws(Of InQBException)(Sub() inv.Update())
    End Sub

    <Fact>
    Public Sub CreditMemoIsCreatedUpdatedAndDeleted()
        ' Here the caller supplies RefNumber ("CM-7"), and the stored memo must keep it.
        Dim memo As New QBCreditMemo With {.RefNumber = "CM-7", .CustomerName = "Acme Hauling", .TransactionDate = #6/10/2024#,
            .DueDate = #7/10/2024#, .Items = New List(Of QBInvoiceItem) From {Line("Refund", 1, 40), Line("Audit", 3, 12.5)}}
        memo.Create()

        Dim stored As New Creditmemo()
        stored.Get(memo.RefId)
        Assert.Equal({"CM-7", "2024-06-10", "2024-07-10"}, {stored.RefNumber, stored.TransactionDate, stored.DueDate})
        ' Rate carries the price and Quantity the quantity.
        Assert.Equal({"Refund|Refund service|Ops|40|1", "Audit|Audit service|Ops|12.5|3"}, Lines(stored.LineItems))
        Assert.Equal(#6/10/2024#, memo.TransactionDate)

        ' The Items list is edited in place: Refund is dropped and Audit's quantity goes from 3 to
        ' 6. Update sends the list as it now stands, which leaves the single line "Audit|Audit
        ' service|Ops|12.5|6".
        memo.Items.RemoveAt(0)
        memo.Items(0).Quantity = 6
        memo.Update()
        stored.Get(memo.RefId)
        Assert.Equal({"Audit|Audit service|Ops|12.5|6"}, Lines(stored.LineItems))

        QBCreditMemo.Delete(memo.RefId)
        Assert.Throws(Of InQBException)(Sub() stored.Get(memo.RefId))
    End Sub

    <Fact>
    Public Sub CustomerIsCreatedAndFoundByName()
        Dim cust As New QBCustomer With {.CustomerName = "Blue Ridge Freight", .Street1 = "12 Main St", .Street2 = "Suite 4",
            .City = "Roanoke", .State = "VA", .Zip = "24011", .Phone1 = "540-555-0101", .Phone2 = "540-555-0102",
            .Fax = "540-555-0103", .ContactName = "Dana Fox", .Email = "dana@example.com"}
        ' The name is checked before Create, so the True that follows can only come from this
        ' test's customer; another name still gives False.
        Assert.False(QBCustomer.DoesNameExist("Blue Ridge Freight"))
        cust.Create()

        Assert.True(QBCustomer.DoesNameExist("Blue Ridge Freight"))
        Assert.False(QBCustomer.DoesNameExist("Green Valley Freight"))
        Dim stored As New nsoftware.InQB.Customer()
        stored.GetByName("Blue Ridge Freight")
        ' The customer's name heads the billing address; the street lines move down.
        Assert.Equal("<Addr1>Blue Ridge Freight</Addr1><Addr2>12 Main St</Addr2><Addr3>Suite 4</Addr3>" &
                     "<City>Roanoke</City><State>VA</State><PostalCode>24011</PostalCode>", stored.BillingAddress)
        Assert.Equal({"540-555-0101", "540-555-0102", "540-555-0103", "Dana Fox", "dana@example.com"},
                     {stored.Phone, stored.AltPhone, stored.Fax, stored.ContactName, stored.Email})

        ' The & and < in the name and street must be escaped inside the billing address XML. The
        ' Call keyword lets the method of the new object run as a statement.
        Call New QBCustomer With {.CustomerName = "Fox & Sons", .Street1 = "1 Elm St <rear>"}.Create()
        stored.GetByName("Fox & Sons")
        ' Wrapping the address in <a> gives the fragment one root, so XElement.Parse accepts it
        ' and returns the original unescaped text.
        Dim address = Xml.Linq.XElement.Parse("<a>" & stored.BillingAddress & "</a>")
        Assert.Equal({"Fox & Sons", "1 Elm St <rear>"}, {address.Element("Addr1").Value, address.Element("Addr2").Value})
    End Sub
End Class
