Imports nsoftware.InQB

#Region "Quickbooks Classes and Functions"

' Quickbooks credit
Public Class QBCreditMemo
    ''' <summary>
    ''' RefId is the key QuickBooks assigns. Update and Delete locate the memo by it.
    ''' </summary>
    Public Property RefId As String
    Public Property RefNumber As String
    Public Property CustomerName As String
    Public Property TransactionDate As Date
    Public Property DueDate As Date
    Public Property IsToBePrinted As Boolean
    Public Property Items As List(Of QBInvoiceItem)


    ''' <summary>
    ''' The memo is loaded by RefId before it can be deleted.
    ''' </summary>
    Public Shared Sub Delete(refId As String)
        ' Deletes a credit memo by refId
        Using credit As New Creditmemo()
            credit.Get(refId)
            credit.Delete()
        End Using
    End Sub

    ''' <summary>
    ''' Copying back after Add brings in the RefId and RefNumber that QuickBooks assigned.
    ''' </summary>
    Public Sub Create()
        ' -- Creates a credit memo from this class
        Using memo As New Creditmemo()
            ' Move to memo Object
            _CopyDataTo(memo)
            ' Create in QB
            memo.Add()
            ' Update for any additional code created by QuickBooks
            _CopyDataFrom(memo)
        End Using
    End Sub


    Public Sub Update()
        ' -- Updates a credit memo that exists in QuickBooks
        Using memo As New Creditmemo()
            ' The existing memo is loaded first, and then its fields and lines are overwritten
            ' from this object.
            memo.Get(RefId)
            ' Move data
            _CopyDataTo(memo)
            memo.Update()
            _CopyDataFrom(memo)
        End Using
    End Sub

    Private Sub _CopyDataFrom(memo As Creditmemo)
        Me.RefId = memo.RefId
        Me.RefNumber = memo.RefNumber
        Me.CustomerName = memo.CustomerName
        ' Dates travel as yyyy-MM-dd text, and ParseExact throws FormatException for any other
        ' text, including an empty string.
        Me.TransactionDate = Date.ParseExact(memo.TransactionDate, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        Me.DueDate = Date.ParseExact(memo.DueDate, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        Me.IsToBePrinted = memo.IsToBePrinted
    End Sub

    Private Sub _CopyDataTo(memo As Creditmemo)
        memo.RefNumber = Me.RefNumber
        memo.CustomerName = Me.CustomerName
        memo.TransactionDate = Me.TransactionDate.ToString("yyyy-MM-dd")
        memo.DueDate = Me.DueDate.ToString("yyyy-MM-dd")
        memo.IsToBePrinted = Me.IsToBePrinted

        ' Now to copy all items
        memo.LineItems.Clear()
        For Each item As QBInvoiceItem In Items
            ' Rate receives PriceEach and Quantity receives Quantity.
            ' For example, price 12.50 with quantity 4 becomes Rate 12.50, Quantity 4.
            Dim rate As Double = item.PriceEach
            Dim qty As Double = item.Quantity
            memo.LineItems.Add(New CreditMemoItem() With {
                .ItemName = item.ItemName,
                .Description = item.ItemDescription,
                .ClassName = item.ItemClassName,
                .Rate = rate,
                .Quantity = qty
            })
        Next

    End Sub
End Class

' Quickbooks customer class
Public Class QBCustomer
    Public Property CustomerName As String
    Public Property Street1 As String
    Public Property Street2 As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property Phone1 As String
    Public Property Phone2 As String
    Public Property Fax As String
    Public Property ContactName As String
    Public Property Email As String

    ''' <summary>
    ''' A name counts as existing only when the lookup leaves a non-empty RefId.
    ''' </summary>
    Public Shared Function DoesNameExist(name As String) As Boolean
        ' Returns True if the given name is an existing customer in the system
        Using cust As New nsoftware.InQB.Customer()
            cust.GetByName(name)

            Return (Not String.IsNullOrEmpty(cust.RefId))
        End Using
    End Function


    Public Sub Create()
        ' -- Creates a customer record in the system with incomplete information
        Using cust As New nsoftware.InQB.Customer()
            cust.CustomerName = Me.CustomerName
            ' Addr1 holds the customer name, so Street1 and Street2 move down to Addr2 and
            ' Addr3. The address is XML, so each value is escaped (an "&" becomes "&amp;").
            cust.BillingAddress =
                "<Addr1>" & System.Security.SecurityElement.Escape(Me.CustomerName) & "</Addr1>" &
                "<Addr2>" & System.Security.SecurityElement.Escape(Me.Street1) & "</Addr2>" &
                "<Addr3>" & System.Security.SecurityElement.Escape(Me.Street2) & "</Addr3>" &
                "<City>" & System.Security.SecurityElement.Escape(Me.City) & "</City>" &
                "<State>" & System.Security.SecurityElement.Escape(Me.State) & "</State>" &
                "<PostalCode>" & System.Security.SecurityElement.Escape(Me.Zip) & "</PostalCode>"
            cust.Phone = Me.Phone1
            cust.AltPhone = Me.Phone2
            cust.Fax = Me.Fax
            cust.ContactName = Me.ContactName
            cust.Email = Me.Email
            cust.Add()
        End Using
    End Sub
End Class

#End Region
