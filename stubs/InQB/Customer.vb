' Stand-in for the nsoftware.InQB QuickBooks component, used only to run the library here: no
' QuickBooks is reached. Customers, kept in CompanyFile.

Namespace nsoftware.InQB

    Public Class Customer
        Inherits QBObject

        Public Property CustomerName As String
        Public Property BillingAddress As String
        Public Property Phone As String
        Public Property AltPhone As String
        Public Property Fax As String
        Public Property ContactName As String
        Public Property Email As String

        ''' <summary>Loads the customer with this name; RefId stays empty when there is none.</summary>
        Public Sub GetByName(name As String)
            Dim found = FindAll(GetType(Customer)).FirstOrDefault(Function(c) String.Equals(DirectCast(c, Customer).CustomerName, name, StringComparison.OrdinalIgnoreCase))
            If found IsNot Nothing Then
                LoadFrom(found)
                RefId = found.RefId
            End If
        End Sub

        Friend Overrides Function Copy() As QBObject
            Return DirectCast(MemberwiseClone(), Customer)
        End Function

        Protected Overrides Sub LoadFrom(stored As QBObject)
            Dim s = DirectCast(stored, Customer)
            CustomerName = s.CustomerName
            BillingAddress = s.BillingAddress
            Phone = s.Phone
            AltPhone = s.AltPhone
            Fax = s.Fax
            ContactName = s.ContactName
            Email = s.Email
        End Sub
    End Class

End Namespace
