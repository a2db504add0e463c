''' <summary>
''' A short tour of the library as a back-office program uses it: connect, sign a staff member in,
''' create a client and a service contract for it, add a driver and a truck, then print the
''' contract's drivers, the open issues the library raised and the e-mails it queued.
''' Run: Example.exe "connection string" (or set LOGIC_CONNECTION).
''' </summary>
Module Program
    Sub Main(args As String())
        Database.ConnectionString = If(args.Length > 0, args(0), Environment.GetEnvironmentVariable("LOGIC_CONNECTION"))
        User.current = New User With {.id = 1, .username = "dispatch", .email = "dispatch@example.com", .userType = "Admin"}
        Dim firstMail = CInt(Query("SELECT ISNULL(MAX(ID), 0) FROM AutomationServer_EmailsSent", 0)(0)(0))

        Dim client = FormFilled(New Customer With {.name = "Cascade Freight", .city = "Boise", .state = "ID", .dotNumber = "1234567"})
        client.Create(User.current.username)
        Console.WriteLine("Client " & client.id & ": " & client.name)

        Dim contract = FormFilled(New ServiceContract With {.customerID = client.id, .billTo = client.name,
            .emailNewDriverEmail = "drivers@cascade.example", .emailNewDriverName = "Cascade dispatch"})
        contract.Save(User.current.username)
        Console.WriteLine("Contract " & contract.id & ": " & contract.customer.name & ", " & contract.status)

        Dim driver As New Driver With {.contractID = contract.id, .firstName = "Lee", .middleName = "", .lastName = "Park", .suffix = "",
            .dlNumber = "ID123456", .dlState = "ID", .dlClass = "A"}
        driver.Create(User.current.username, User.current.id)
        Dim truck As New Vehicle With {.contractID = contract.id, .unit = "12", .unitYear = "2019", .make = "Freightliner", .vin = "1FUJGLDR5KLKA1234"}
        truck.Create(User.current.username)
        Console.WriteLine("Vehicle " & truck.id & ": unit " & truck.unit & ", " & truck.unitYear & " " & truck.make)

        Console.WriteLine("Drivers of contract " & contract.id & ":")
        For Each entry In Driver.ListForContract(contract.id)
            Console.WriteLine("  " & entry.Key & ": " & entry.Value)
        Next
        Console.WriteLine("Open issues:")
        For Each row In Query("SELECT Category, ItemDesc, Description FROM Issues WHERE ContractID=@p AND Status='Open' ORDER BY Category, ItemDesc, Description", contract.id)
            Console.WriteLine("  " & String.Join(" | ", row))
        Next
        Console.WriteLine("Queued e-mails:")
        For Each row In Query("SELECT EmailTo, EmailSubject FROM AutomationServer_EmailsSent WHERE ID>@p AND EmailSent=0 ORDER BY ID", firstMail)
            Console.WriteLine("  to " & row(0) & ", subject """ & row(1) & """")
        Next
    End Sub

    ''' <summary>What an edit form hands over: every text box it leaves empty is "", every date it leaves empty is NullDate.</summary>
    Function FormFilled(Of T)(item As T) As T
        For Each p In GetType(T).GetProperties()
            If Not p.CanWrite OrElse p.GetIndexParameters().Length > 0 Then Continue For
            If p.PropertyType Is GetType(String) AndAlso p.GetValue(item) Is Nothing Then p.SetValue(item, "")
            If p.PropertyType Is GetType(Date) AndAlso CDate(p.GetValue(item)) = Date.MinValue Then p.SetValue(item, NullDate)
        Next
        Return item
    End Function

    ''' <summary>The rows of a query with one parameter @p, each as an array of its values.</summary>
    Function Query(sql As String, p As Object) As List(Of Object())
        Dim rows As New List(Of Object())
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("p", p)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim values(r.FieldCount - 1) As Object
                    r.GetValues(values)
                    rows.Add(values)
                End While
            End Using
        End Using
        Return rows
    End Function
End Module
