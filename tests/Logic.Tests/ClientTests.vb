''' <summary>
''' Database-backed tests for clients and their lookup types (client type, customer type, contact
''' type, contact task type), for logged client contacts, and for billing helpers such as task rates
''' and mileage tasks. Each test connects, builds its own rows through the private helpers and
''' direct table inserts, then checks what the classes load, save, list, refuse or raise. The
''' helpers share one order: blank the required text first, then Create, which fills the new id.
''' Tests that change shared state, such as event handlers, the connection string or the company
''' code, put it back before they end.
''' </summary>
Public Class ClientTests
    ''' <summary>Gives every writable String property still at Nothing the value "", as a caller must.</summary>
    Private Shared Function Blank(Of T)(item As T) As T
        ' Reflection reaches every public property, so fields of any type T can be blanked without
        ' naming them; non-string, read-only and already-set properties are left alone.
        For Each prop In item.GetType().GetProperties()
            If prop.PropertyType Is GetType(String) AndAlso prop.CanWrite AndAlso prop.GetValue(item) Is Nothing Then prop.SetValue(item, "")
        Next
        Return item
    End Function

    ''' <summary>
    ''' Defaults of zero for type and owner contract and False for inActive give an active client
    ''' with no type and no owner, which the pick-list test relies on.
    ''' </summary>
    Private Shared Function NewClient(name As String, Optional clientTypeId As Integer = 0, Optional ownerContractId As Integer = 0, Optional inActive As Boolean = False) As Customer
        Dim client = Blank(New Customer With {.name = name, .clientTypeID = clientTypeId, .ownerContractId = ownerContractId, .inActive = inActive})
        ' The name passed to Create is recorded as the creator, as the load test later checks
        ' through enteredBy.
        client.Create("amy")
        Return client
    End Function

    ''' <summary>
    ''' Only the new id is returned, since callers just assign it as a client's clientTypeID.
    ''' </summary>
    Private Shared Function NewClientType(name As String) As Integer
        Dim type As New CustomerClientType With {.name = name, .description = "", .internalCode = ""}
        type.Create("amy")
        Return type.id
    End Function

    ''' <summary>A ServiceContract row for a client, with its required text columns empty; more is name, value pairs.</summary>
    Private Shared Function NewContract(customerId As Integer, ParamArray more() As Object) As Integer
        ' Values are a flat list of alternating column names and values, and Insert returns the
        ' new row's id. The loops below add 2 × 9 = 18 contact columns, such as "PrimaryContact"
        ' (empty field suffix) through "SecondaryContactZip", each set to "".
        Dim nv As New List(Of Object) From {"CustomerID", customerId, "Status", "Active", "EnteredBy", "t", "EnteredDate", Now, "EditedDate", Now, "DERName", "", "DERPhone", "", "DEREmail", ""}
        For Each who In {"Primary", "Secondary"}
            For Each field In {"", "Phone1", "Phone2", "Fax", "Email", "Address", "City", "State", "Zip"}
                nv.AddRange({who & "Contact" & field, ""})
            Next
        Next
        ' Extra pairs go after the defaults, so callers can add columns such as ContractManagerID
        ' or ProjectedMileage.
        nv.AddRange(more)
        Return Insert("ServiceContract", nv.ToArray())
    End Function

    ''' <summary>
    ''' The type object itself is returned, not just its id, because tests call Delete on it or read
    ''' its id.
    ''' </summary>
    Private Shared Function NewTaskType(name As String, amount As Double, Optional qbItem As String = "") As ContactTaskType
        Dim type As New ContactTaskType With {.name = name, .description = "", .billableAmount = amount, .qbItemName = qbItem}
        type.Create("amy")
        Return type
    End Function

    <Fact>
    Public Sub ClientPickListsLeaveOutInactiveClientsAndFilterByOwnerContract()
        Connect()
        ' The owner client gets a contract, and that contract's id is the owner value that scopes
        ' the second client.
        Dim owner = NewContract(NewClient("PR8 Owner").id)
        Dim beta = NewClient("PR8 Beta", ownerContractId:=owner)
        Dim alpha = NewClient("PR8 Alpha")
        ' Beta is created before alpha, so alpha showing up first in the active list proves that
        ' list is not in creation order.
        Dim gone = NewClient("PR8 Gamma", inActive:=True)

        Dim active = Customer.ListActive().Select(Function(p) p.Key).ToList()
        Assert.True(active.IndexOf(alpha.id) >= 0 AndAlso active.IndexOf(alpha.id) < active.IndexOf(beta.id))
        Assert.DoesNotContain(gone.id, active)
        ' Passing 0 asks for active clients that have no owner contract; beta has one, so it must
        ' be left out.
        Dim unowned = Customer.ListActiveForParent(0)
        Assert.True(unowned.ContainsKey(alpha.id))
        Assert.False(unowned.ContainsKey(beta.id))
        Assert.Equal({beta.id}, Customer.ListActiveForParent(owner).Select(Function(p) p.Key))
        ' ListAll still names the inactive client, unlike the active pick lists.
        Assert.Equal("PR8 Gamma", Customer.ListAll()(gone.id))
    End Sub

    <Fact>
    Public Sub ClientIsCreatedWithPricesLoadedUpdatedAndDeleted()
        Connect()
        Dim typeId = NewClientType("PR9 Fleet")
        Dim heard As New List(Of String)
        ' The handlers are kept in locals so that the same delegates can be removed in Finally;
        ' the events are shared, so leftover handlers would record events from later tests.
        Dim onCreate As Customer.DataEventing.CreationEventHandler = Sub(i, n) heard.Add("C" & i & n)
        Dim onUpdate As Customer.DataEventing.UpdateEventHandler = Sub(i, n) heard.Add("U" & i & n)
        Dim onDelete As Customer.DataEventing.DeletionEventHandler = Sub(i) heard.Add("D" & i)
        AddHandler Customer.DataEventing.Creation, onCreate
        AddHandler Customer.DataEventing.Update, onUpdate
        AddHandler Customer.DataEventing.Deletion, onDelete
        Try
            Dim client = Blank(New Customer With {.name = "Acme", .clientTypeID = typeId})
            ' Prices are keyed by integer, here 3 → 15 and 7 → 2.5, and are saved with the client
            ' by Create.
            client.prices = New Dictionary(Of Integer, Double) From {{3, 15}, {7, 2.5}}
            client.Create("amy")
            Dim id = client.id
            Assert.True(id > 0)
            Assert.True(Scalar("SELECT TypeID FROM Customer WHERE ID=@id", "id", id) Is DBNull.Value)

            Dim loaded As New Customer(id)
            Assert.Equal("PR9 Fleet", loaded.clientType.name)
            Assert.Equal(0, loaded.customerType.id)
            ' Clearing the connection string makes the first read of prices fail, which shows
            ' prices are fetched lazily on first access rather than in the constructor.
            Database.ConnectionString = ""
            Assert.ThrowsAny(Of Exception)(Function() loaded.prices)
            Connect()
            Assert.Equal(2.5, loaded.prices(7))
            Assert.Equal("amy", loaded.enteredBy)

            loaded.name = "Acme Inc"
            ' Update records its user as the editor and keeps the original creator, checked in the
            ' concatenated row below.
            loaded.Update("bob")
            Assert.Equal("Acme Inc|bob|amy", CStr(Scalar("SELECT Name + '|' + EditedBy + '|' + EnteredBy FROM Customer WHERE ID=@id", "id", id)))

            ' A state pricing row is added so that Delete must clear the client's rows in
            ' CustomerPricingByState as well as in CustomerPricing.
            Scalar("INSERT INTO CustomerPricingByState (CustomerID) VALUES (@id)", "id", id)
            loaded.Delete()
            ' After Delete the object's id is reset to 0, and the summed count of zero shows that
            ' the client row and both pricing tables are empty.
            Assert.Equal(0, loaded.id)
            Assert.Equal(0, Count("SELECT COUNT(*) FROM Customer WHERE ID=@id", "id", id) +
                Count("SELECT COUNT(*) FROM CustomerPricing WHERE CustomerID=@id", "id", id) +
                Count("SELECT COUNT(*) FROM CustomerPricingByState WHERE CustomerID=@id", "id", id))
            ' Exactly one event per operation, in order create, update, delete, each carrying the
            ' id and, for the first two, the name at that moment.
            Assert.Equal({"C" & id & "Acme", "U" & id & "Acme Inc", "D" & id}, heard)
        Finally
            RemoveHandler Customer.DataEventing.Creation, onCreate
            RemoveHandler Customer.DataEventing.Update, onUpdate
            RemoveHandler Customer.DataEventing.Deletion, onDelete
        End Try
    End Sub

    <Fact>
    Public Sub ClientInUseOrUnknownIsRefused()
        Connect()
        Dim client = NewClient("PR9 Busy")
        NewContract(client.id)
        ' A ServiceContract pointing at the client blocks deletion with this message, and the
        ' count below confirms the row survives.
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() client.Delete())
        Assert.Equal("This client cannot be deleted because it is used in one or more Service Contracts.", ex.Message)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Customer WHERE ID=@id", "id", client.id))
        ' Loading an id with no row throws rather than returning an empty client, naming the
        ' constructor's parameter.
        Assert.Equal("customerId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Customer(999999)).ParamName)
    End Sub

    <Fact>
    Public Sub ClientSavedInTheCallersTransactionGoesWithItsRollback()
        Connect()
        Dim id As Integer
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Using tran = cn.BeginTransaction()
                Dim client = Blank(New Customer With {.name = "PR9 Draft"})
                ' Save on a new client inserts it through the caller's connection and transaction,
                ' so the row only exists within that transaction.
                client.Save("amy", cn, tran)
                id = client.id
                ' The reload has to use the same connection and transaction to see the uncommitted
                ' row.
                Assert.Equal("PR9 Draft", New Customer(id, cn, tran).name)
                tran.Rollback()
            End Using
        End Using
        ' The id was assigned by the insert, yet after rollback no row with it remains.
        Assert.True(id > 0)
        Assert.Equal(0, Count("SELECT COUNT(*) FROM Customer WHERE ID=@id", "id", id))
    End Sub

    <Fact>
    Public Sub ClientsCompareEqualUntilAPriceOrTheOwnerContractDiffers()
        Connect()
        Dim client = Blank(New Customer With {.name = "PR9 Twin"})
        client.prices = New Dictionary(Of Integer, Double) From {{3, 15}}
        client.Create("amy")
        ' Two separate loads of the same row compare equal, including their lazily read prices.
        Dim first As New Customer(client.id), second As New Customer(client.id)
        Assert.Equal(15.0, first.prices(3))
        Assert.True(first.IsEqualTo(second))
        ' The With block sets ownerContractId after the load, so only the owner differs from
        ' first.
        Dim otherOwner As New Customer(client.id) With {.ownerContractId = 77}
        Assert.False(first.IsEqualTo(otherOwner))
        ' Replacing a single price value, 15 → 16, is enough to make the clients unequal.
        second.prices = New Dictionary(Of Integer, Double) From {{3, 16}}
        Assert.False(first.IsEqualTo(second))
    End Sub

    Private Shared Function Notices(client As Customer) As List(Of String)
        ' Each matching queued email returns "recipients|body"; the LIKE pattern finds bodies that
        ' mention "the client <name> - <id>:".
        Return Rows("SELECT EmailTo + '|' + EmailBody FROM AutomationServer_EmailsSent
                WHERE EmailSubject='Notification of Changes to Client' AND EmailBody LIKE @pattern",
                "pattern", "%the client " & client.name & " - " & client.id & ":%").Select(Function(r) CStr(r(0))).ToList()
    End Function

    <Fact>
    Public Sub ClientTypeChangeQueuesANoticeToStaffManagerAndSpecialist()
        Connect()
        ' Fixed ids 93001 and 93002 are the manager and specialist that the contract and contract
        ' load below point to.
        Scalar("INSERT INTO Employee (ID, LastName, FirstName, Email) VALUES (93001, 'Doe', 'Jane', 'jane.pr10@mail.example')")
        Scalar("INSERT INTO Employee (ID, LastName, FirstName, Email) VALUES (93002, 'Roe', 'Bob', 'bob.pr10@mail.example')")
        Dim client = NewClient("PR10 Haulers", NewClientType("PR10 Fleet"))
        ' This contract's manager is employee 93001; the ContractLoad row then makes employee
        ' 93002 its specialist.
        Dim contract = NewContract(client.id, "ContractManagerID", 93001)
        Insert("ContractLoad", "ContractID", contract, "ContractSpecialistID", 93002, "ContractLoad", 1.0, "ContractOverNight", 0.0,
               "EnteredBy", "t", "EnteredDate", Now, "EditedBy", "t", "EditedDate", Now)
        ' A second contract with no manager, and a specialist with no Employee row: no address, left out.
        Insert("ContractLoad", "ContractID", NewContract(client.id, "ContractManagerID", 0), "ContractSpecialistID", 93999, "ContractLoad", 1.0,
               "ContractOverNight", 0.0, "EnteredBy", "t", "EnteredDate", Now, "EditedBy", "t", "EditedDate", Now)

        client.clientTypeID = NewClientType("PR10 Hourly")
        ' Changing the type from a set value to another set value is what queues the notice.
        client.Update("bob")

        Dim notice = Assert.Single(Notices(client))
        ' The part before "|" holds the recipients, separated by semicolons.
        Dim emailTo = notice.Split("|"c)(0).Split(";"c)
        ' Seven addresses are expected, among them the accounting address and the manager and
        ' specialist from the first contract.
        Assert.Equal(7, emailTo.Length)
        Assert.Contains("accounting@mail.example", emailTo)
        Assert.Contains("jane.pr10@mail.example", emailTo)
        Assert.Contains("bob.pr10@mail.example", emailTo)
        Assert.Contains(" Client Type changed from 'PR10 Fleet' to 'PR10 Hourly'", notice)
    End Sub

    <Fact>
    Public Sub NoClientTypeNoticeWhenTheTypeIsUnchangedOrWasNeverSet()
        Connect()
        Dim typeId = NewClientType("PR10 Steady")
        Dim steady = NewClient("PR10 Steady Co", typeId)
        steady.notes = "called"
        steady.Update("bob")
        Dim untyped = NewClient("PR10 Untyped Co")
        untyped.clientTypeID = typeId
        untyped.Update("bob")

        Assert.Empty(Notices(steady))
        Assert.Empty(Notices(untyped))
        ' Even without a notice, the type change from 0 is still saved.
        Assert.Equal(typeId, New Customer(untyped.id).clientTypeID)
    End Sub

    <Fact>
    Public Sub ClientTypeIsCreatedListedUpdatedAndDeleted()
        Connect()
        Dim type As New CustomerClientType With {.name = "PR11 Fleet", .description = "Fleet clients", .internalCode = "FLT"}
        type.Create("amy")
        Dim id = type.id
        Dim loaded As New CustomerClientType(id)
        Assert.Equal("FLT", loaded.internalCode)
        ' List maps id to name.
        Assert.Equal("PR11 Fleet", CustomerClientType.List()(id))

        loaded.description = "Fleets"
        ' Save on a loaded type updates the row in place: the id is unchanged, and the creator is
        ' kept while the editor becomes the new user.
        loaded.Save("bob")
        Dim reloaded As New CustomerClientType(id)
        Assert.Equal(id, loaded.id)
        Assert.Equal("Fleets|amy|bob", reloaded.description & "|" & reloaded.enteredBy & "|" & reloaded.editedBy)

        reloaded.Delete()
        Assert.False(CustomerClientType.List().ContainsKey(id))
    End Sub

    <Fact>
    Public Sub CustomerTypesAreListedByNameThenId()
        Connect()
        ' Rows go in out of order with a repeated name. Sorted by name then id, they read 94001
        ' and 94002 (both "PR12 Broker") and then 94003 ("PR12 Carrier"), which is what the
        ' assertion below expects.
        For Each row In {(94003, "PR12 Carrier"), (94002, "PR12 Broker"), (94001, "PR12 Broker")}
            Scalar("INSERT INTO CustomerType (ID, Name, Description, EnteredDate, EnteredBy, EditedDate, EditedBy) VALUES (@id, @name, 'd', GETDATE(), 'x', GETDATE(), 'x')", "id", row.Item1, "name", row.Item2)
        Next
        ' The filter on the "PR12" prefix ignores any other rows in the table.
        Dim mine = CustomerType.List().Where(Function(p) p.Value.StartsWith("PR12")).Select(Function(p) p.Key)
        Assert.Equal({94001, 94002, 94003}, mine)
        Assert.Equal("PR12 Carrier", New CustomerType(94003).name)
    End Sub

    <Fact>
    Public Sub ContactTypeIsCreatedWithItsTaskFlagsUpdatedAndDeleted()
        Connect()
        Dim mileage = NewTaskType("PR13 Mileage", 0.5)
        ' Only quickPhoneTask is set, so the load should show quickEmailTask still False.
        Dim type As New CustomerContactType With {.name = "PR13 Phone call", .description = "Called client", .quickPhoneTask = True, .mileageTaskTypeId = mileage.id}
        type.Create("amy")
        Dim loaded As New CustomerContactType(type.id)
        Assert.True(loaded.quickPhoneTask)
        Assert.False(loaded.quickEmailTask)
        Assert.Equal(mileage.id, loaded.mileageTaskTypeId)
        Assert.Equal("PR13 Phone call", CustomerContactType.List()(type.id))

        loaded.description = "Called"
        loaded.Save("bob")
        Assert.Equal("Called|bob", CStr(Scalar("SELECT Description + '|' + EditedBy FROM CustomerContactType WHERE ID=@id", "id", type.id)))
        loaded.Delete()
        Assert.Equal(0, Count("SELECT COUNT(*) FROM CustomerContactType WHERE ID=@id", "id", type.id))
    End Sub

    <Fact>
    Public Sub LookupsInUseAreNotDeleted()
        Connect()
        Dim clientTypeId = NewClientType("PR11 Used")
        NewClient("PR11 User", clientTypeId)
        Dim contactType As New CustomerContactType With {.name = "PR13 Used", .description = ""}
        contactType.Create("amy")
        ' A contact row that uses the contact type is enough to make that type in use; ContractID
        ' and EmployeeID 0 do not matter for this check.
        Insert("CustomerContact", "ContractID", 0, "EmployeeID", 0, "StartTime", Now, "EndTime", Now, "TravelTime", 0.0, "ContactTypeID", contactType.id,
               "ShortDescription", "", "Description", "", "Location", "", "Status", "Closed", "EnteredBy", "t", "EnteredDate", Now, "EditedBy", "t", "EditedDate", Now)
        Dim taskType = NewTaskType("PR17 Used", 1)
        ' A task row referencing the task type by TaskID marks that type as in use.
        Insert("CustomerContactTask", "TaskID", taskType.id)

        ' Call is needed in Visual Basic to invoke Delete on a New expression used as a statement.
        Dim refusals = {Assert.Throws(Of InvalidOperationException)(Sub() Call New CustomerClientType(clientTypeId).Delete()),
                        Assert.Throws(Of InvalidOperationException)(Sub() contactType.Delete()),
                        Assert.Throws(Of InvalidOperationException)(Sub() taskType.Delete())}
        Assert.All(refusals, Sub(ex) Assert.Equal("This item is used in at least one record. It cannot be deleted.", ex.Message))
        ' A total of 3 means each of the three lookup rows survived its refused delete.
        Assert.Equal(3, Count("SELECT COUNT(*) FROM CustomerClientType WHERE ID=@a", "a", clientTypeId) +
            Count("SELECT COUNT(*) FROM CustomerContactType WHERE ID=@b", "b", contactType.id) +
            Count("SELECT COUNT(*) FROM ContactTaskType WHERE ID=@c", "c", taskType.id))
    End Sub

    <Fact>
    Public Sub UnknownLookupIdsAreRefusedNamingTheParameter()
        Connect()
        Dim refusals = {Assert.Throws(Of ArgumentOutOfRangeException)(Function() New CustomerClientType(999999)),
                        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New CustomerType(999999)),
                        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New CustomerContactType(999999)),
                        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ContactTaskType(999999))}
        ' All four lookup constructors name their parameter "typeId", while the contact
        ' constructor below names "contactId".
        Assert.All(refusals, Sub(ex) Assert.Equal("typeId", ex.ParamName))
        Assert.Equal("contactId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New CustomerContact(999999)).ParamName)
    End Sub

    <Fact>
    Public Sub ClientContactIsLoggedUnderTheSignedInUser()
        ' The signed-in id decides the user name recorded on saves, as the "tester93101" value
        ' below shows.
        SignIn(93101)
        Dim contact As New CustomerContact With {.contractID = 5, .employeeID = 93101, .contactTypeID = 2, .shortDescription = "Site visit", .description = "Audit", .location = "Yard"}
        ' A new contact starts with a 15-minute span between start and end.
        Assert.Equal(TimeSpan.FromMinutes(15), contact.endTime - contact.startTime)
        contact.Save()
        Dim id = contact.id
        Assert.True(id > 0)

        SignIn(93102)
        Dim loaded As New CustomerContact(id)
        ' The status defaults to "Closed", and the creator is the user signed in at the first
        ' save.
        Assert.Equal("Site visit|Closed|tester93101", loaded.shortDescription & "|" & loaded.status & "|" & loaded.enteredBy)
        loaded.description = "Audit, part 2"
        ' Saving a loaded contact updates the same id, keeps the creator and records the new
        ' signed-in user as editor.
        loaded.Save()
        Assert.Equal(id, loaded.id)
        Assert.Equal("Audit, part 2|tester93101|tester93102", CStr(Scalar("SELECT Description + '|' + EnteredBy + '|' + EditedBy FROM CustomerContact WHERE ID=@id", "id", id)))

        ' The shared Delete works by id; loading afterwards throws as for any unknown id.
        CustomerContact.Delete(id)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New CustomerContact(id))
    End Sub

    <Fact>
    Public Sub HourlyCheckFollowsTheClientTypeName()
        Connect()
        Dim hourly = NewContract(NewClient("PR15 Hourly Co", NewClientType("Hourly As Needed")).id)
        Dim fleet = NewContract(NewClient("PR15 Fleet Co", NewClientType("PR15 Fleet")).id)
        ' isHourly is true only for the client type named "Hourly As Needed"; another type name
        ' and an unknown contract (999999) both give False rather than an exception.
        Assert.True(New CustomerContact With {.contractID = hourly}.isHourly)
        Assert.False(New CustomerContact With {.contractID = fleet}.isHourly)
        Assert.False(New CustomerContact With {.contractID = 999999}.isHourly)
    End Sub

    ''' <summary>A contract with a mileage service item mapped to it, and a contact type billing mileage at the given amount.</summary>
    Private Shared Function MileageSetup(mileage As Object, itemChecked As Boolean, amount As Double, ByRef contactTypeId As Integer) As Integer
        ' mileage is typed Object so that DBNull.Value can be passed to store a NULL
        ' ProjectedMileage. The contract id is returned, while the contact type id comes back
        ' through ByRef.
        Dim contract = NewContract(NewClient("PR16 Mileage Co").id, "ProjectedMileage", mileage)
        Dim item = Insert("ContractServiceItems", "Name", "PR16 Mileage", "Description", "", "BillableMileageItem", True, "EnteredBy", "t", "EnteredDate", Now, "EditedBy", "t", "EditedDate", Now)
        ' itemChecked sets whether the mileage service item is actually ticked for this contract.
        Scalar("INSERT INTO ContractServiceMap (ServiceContractID, ServiceItemID, Checked) VALUES (@c, @i, @k)", "c", contract, "i", item, "k", itemChecked)
        Dim type As New CustomerContactType With {.name = "PR16 Visit", .description = "", .mileageTaskTypeId = NewTaskType("PR16 Km", amount).id}
        type.Create("amy")
        contactTypeId = type.id
        Return contract
    End Function

    <Fact>
    Public Sub MileageTaskIsBuiltFromTheContractMileageAndTheTaskAmount()
        Connect()
        Dim typeId As Integer
        Dim contract = MileageSetup(120.0, True, 0.5, typeId)
        Dim contact As New CustomerContact With {.contractID = contract, .contactTypeID = typeId}
        ' The task comes from the contact type's mileage task type (TaskID), the contract's
        ' projected mileage (Qty 120) and that task type's amount (Price 0.5). It is marked
        ' complete, and ContactID is 0 because the contact was never saved.
        Dim task = contact.GenerateAutobillMileage()
        Assert.Equal(New CustomerContactType(typeId).mileageTaskTypeId, task.TaskID)
        Assert.Equal(120.0, task.Qty)
        Assert.Equal(0.5, task.Price)
        Assert.True(task.Complete)
        Assert.Equal(0, task.ContactID)
    End Sub

    <Fact>
    Public Sub NoMileageTaskWithoutACheckedItemOrAProjectedMileage()
        Connect()
        Dim typeId As Integer
        Dim unchecked = MileageSetup(120.0, False, 0.5, typeId)
        ' Three cases return Nothing: the mileage item is unticked, the projected mileage is NULL,
        ' or the contact type has no mileage task type.
        Assert.Null(New CustomerContact With {.contractID = unchecked, .contactTypeID = typeId}.GenerateAutobillMileage())
        Dim noMileage = MileageSetup(DBNull.Value, True, 0.5, typeId)
        Assert.Null(New CustomerContact With {.contractID = noMileage, .contactTypeID = typeId}.GenerateAutobillMileage())
        ' Blank fills this type's text fields, while its mileageTaskTypeId keeps its default.
        Dim noMileageType = Blank(New CustomerContactType With {.name = "PR16 Plain"})
        noMileageType.Create("amy")
        Assert.Null(New CustomerContact With {.contractID = MileageSetup(80.0, True, 0.5, typeId), .contactTypeID = noMileageType.id}.GenerateAutobillMileage())
    End Sub

    <Fact>
    Public Sub TaskTypeIsSavedWithoutStatePricesWhileTheFlagIsOff()
        Connect()
        ' Precondition: the company flag is off, so state prices and driverPreQual are not kept.
        Assert.False(CompanySettings.LoadCached.isOBDAVIO)
        Dim heard As New List(Of String)
        Dim onCreate As ContactTaskType.DataEventing.CreationEventHandler = Sub(i, n) heard.Add("C" & i & n)
        Dim onUpdate As ContactTaskType.DataEventing.UpdateEventHandler = Sub(i, n) heard.Add("U" & i & n)
        AddHandler ContactTaskType.DataEventing.Creation, onCreate
        AddHandler ContactTaskType.DataEventing.Update, onUpdate
        Try
            Dim type As New ContactTaskType With {.name = "PR17 MVR", .description = "MVR pull", .billableAmount = 12.5, .qbItemName = "MVR", .driverPreQual = True}
            type.Create("amy")
            Dim loaded As New ContactTaskType(type.id)
            Assert.Equal(12.5, loaded.billableAmount)
            Assert.False(loaded.driverPreQual)
            Assert.Empty(loaded.statePrices)
            Assert.True(loaded.IsEqualTo(New ContactTaskType(type.id)))
            Assert.Equal("PR17 MVR", ContactTaskType.List()(type.id))

            ' The amount changes from 12.5 to 14 while the name stays, so both events below carry
            ' the same name.
            loaded.billableAmount = 14
            loaded.Save("bob")
            Assert.Equal(14.0, New ContactTaskType(type.id).billableAmount)
            Assert.True(Scalar("SELECT DriverPreQual FROM ContactTaskType WHERE ID=@id", "id", type.id) Is DBNull.Value)
            Assert.Equal({"C" & type.id & "PR17 MVR", "U" & type.id & "PR17 MVR"}, heard)
        Finally
            RemoveHandler ContactTaskType.DataEventing.Creation, onCreate
            RemoveHandler ContactTaskType.DataEventing.Update, onUpdate
        End Try
    End Sub

    <Fact>
    Public Sub TaskTypeKeepsStatePricesWhileTheFlagIsOn()
        Connect()
        For Each state In {"CA", "NV"}
            ' State rows are added only when missing, so repeated runs do not insert duplicates.
            If Count("SELECT COUNT(*) FROM [State] WHERE [State]=@s", "s", state) = 0 Then Scalar("INSERT INTO [State] ([State]) VALUES (@s)", "s", state)
        Next
        ' The current company code is saved so that Finally can restore it.
        Dim code = Scalar("SELECT CompanyCode FROM Company")
        ' With this code in place, a freshly built CompanySettings reports the flag as on.
        Scalar("UPDATE Company SET CompanyCode='stir wiweqi'")
        Try
            Assert.True(New CompanySettings().isOBDAVIO)
            Dim type As New ContactTaskType With {.name = "PR17 State MVR", .description = "", .billableAmount = 12.5, .qbItemName = "MVR", .driverPreQual = True}
            ' The NaN price for NV loads back as 0.0, as checked below.
            type.statePrices = New Dictionary(Of String, Double) From {{"CA", 12.5}, {"NV", Double.NaN}}
            type.Create("amy")
            Dim loaded As New ContactTaskType(type.id)
            Assert.True(loaded.driverPreQual)
            Assert.Equal(12.5, loaded.statePrices("CA"))
            Assert.Equal(0.0, loaded.statePrices("NV"))
            Dim other As New ContactTaskType(type.id)
            Assert.True(loaded.IsEqualTo(other))
            other.statePrices("CA") = 13
            Assert.False(loaded.IsEqualTo(other))
            ' unread never touches statePrices before Update; the failed read while disconnected
            ' shows they were still not loaded. Updating it leaves both state rows in place, with
            ' a count of 2.
            Dim unread As New ContactTaskType(type.id)
            Database.ConnectionString = ""
            Assert.ThrowsAny(Of Exception)(Function() unread.statePrices)
            Connect()
            unread.Update("bob")
            Assert.Equal(2, Count("SELECT COUNT(*) FROM CustomerContactTaskPricingByState WHERE TaskID=@id", "id", type.id))

            ' After this update no state rows remain for the task: NV is absent from the new map,
            ' and CA carries NaN.
            loaded.statePrices = New Dictionary(Of String, Double) From {{"CA", Double.NaN}}
            loaded.Update("bob")
            Assert.Equal(0, Count("SELECT COUNT(*) FROM CustomerContactTaskPricingByState WHERE TaskID=@id", "id", type.id))
        Finally
            Scalar("UPDATE Company SET CompanyCode=@code", "code", code)
            Dim restored As New CompanySettings()
        End Try
    End Sub

    <Fact>
    Public Sub TaskRateAndQuickBooksItemComeFromTheClientPriceOrTheTaskType()
        Connect()
        Dim type = NewTaskType("PR18 MVR", 12.5, "MVR")
        Dim client = NewClient("PR18 Priced")
        ' A client-specific price overrides the task type's amount: 9.75 is returned instead of
        ' 12.5.
        Scalar("INSERT INTO CustomerPricing (CustomerID, TaskID, Price) VALUES (@c, @t, 9.75)", "c", client.id, "t", type.id)
        Assert.Equal(9.75, ContactTaskType.GetRate(type.id, client.id))
        Assert.Equal("MVR", ContactTaskType.GetQBItemName(type.id))
    End Sub

    <Fact>
    Public Sub TaskRateAndQuickBooksItemFallBackWhenMissing()
        Connect()
        Dim type = NewTaskType("PR18 Plain", 12.5)
        ' An unknown client falls back to the task's own amount of 12.5, and an unknown task gives
        ' 0.0.
        Assert.Equal(12.5, ContactTaskType.GetRate(type.id, 999999))
        Assert.Equal(0.0, ContactTaskType.GetRate(999999, 999999))
        ' An empty item name is reported as "NA".
        Assert.Equal("NA", ContactTaskType.GetQBItemName(type.id))
        ' This row omits the QbItemName and EditedBy columns; the load below reads both as "", and
        ' the lookup still returns "NA".
        Dim system = Insert("ContactTaskType", "Name", "PR18 System", "Description", "", "BillableAmount", 2.0, "EnteredBy", "t", "EnteredDate", Now, "EditedDate", Now)
        Dim loaded As New ContactTaskType(system)
        Assert.Equal("NA", ContactTaskType.GetQBItemName(system))
        Assert.Equal("|", loaded.qbItemName & "|" & loaded.editedBy)
        Assert.Equal("NA", ContactTaskType.GetQBItemName(999999))
    End Sub
End Class
