''' <summary>Base of the settings and lookup tests: the rows they put in; tables with many NOT NULL text columns get "".</summary>
Public MustInherit Class SettingsRows
    Private Const ContactColumns As String = "PrimaryContact PrimaryContactPhone1 PrimaryContactPhone2 PrimaryContactFax PrimaryContactEmail PrimaryContactAddress PrimaryContactCity PrimaryContactState PrimaryContactZip SecondaryContact SecondaryContactPhone1 SecondaryContactPhone2 SecondaryContactFax SecondaryContactEmail SecondaryContactAddress SecondaryContactCity SecondaryContactState SecondaryContactZip EnteredBy EnteredDate EditedDate"

    ''' <summary>Inserts a row with the given values; every other column named in blanks gets "" (a date for *Date).</summary>
    Protected Shared Function InsertFilled(table As String, blanks As String, ParamArray nameValues() As Object) As Integer
        Dim values As New List(Of Object)(nameValues)
        For Each column In blanks.Split(" "c)
            If Not nameValues.Where(Function(v, i) i Mod 2 = 0).Contains(column) Then
                values.Add(column)
                values.Add(If(column.EndsWith("Date"), CObj(#1/1/2020#), ""))
            End If
        Next
        Return Insert(table, values.ToArray())
    End Function

    ''' <summary>Inserts a row into a table without an identity column.</summary>
    Protected Shared Sub InsertRow(table As String, ParamArray nameValues() As Object)
        Dim names = nameValues.Where(Function(v, i) i Mod 2 = 0).Select(Function(n) CStr(n)).ToList()
        Scalar("INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" &
               String.Join(", ", names.Select(Function(n) "@" & n)) & ")", nameValues)
    End Sub

    ''' <summary>A customer and its service contract; returns the contract id.</summary>
    Protected Shared Function NewContract(customerName As String, ParamArray contractValues() As Object) As Integer
        Dim customerId = InsertFilled("Customer", ContactColumns & " Name Address1 Address2 City State Zip Phone1 Phone2 Fax Email Website Notes", "Name", customerName)
        Return InsertFilled("ServiceContract", ContactColumns & " Status DERName DERPhone DEREmail",
                            contractValues.Concat({"CustomerID", customerId}).ToArray())
    End Function
End Class
