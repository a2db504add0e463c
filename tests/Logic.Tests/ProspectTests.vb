''' <summary>Prospects (catalog G3 J1-J7): pick-lists, the record, conversion, actions, sources, contacts, load.</summary>
Public Class ProspectTests
    Private Shared Function Tag() As String
        ' Eight hex characters from a new GUID keep names from colliding with rows left by earlier
        ' runs.
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>A new prospect with every String property "", as a caller fills a blank form.</summary>
    Private Shared Function NewProspect(name As String, status As String) As Prospect
        Dim p As New Prospect
        For Each prop In GetType(Prospect).GetProperties()
            ' Read-only string properties are skipped because SetValue throws on a property with
            ' no setter.
            If prop.PropertyType Is GetType(String) AndAlso prop.CanWrite Then prop.SetValue(p, "")
        Next
        p.name = name
        p.status = status
        Return p
    End Function

    Private Shared Function Count(sql As String, id As Integer) As Integer
        ' The query must name its parameter @id; the scalar result is converted with CInt.
        Return CInt(Scalar(sql, "id", id))
    End Function

    Private Shared Function Audit(ParamArray nameValues() As Object) As Object()
        ' Appends the four audit columns, stamped with Now, to the flat name/value list that
        ' Insert takes.
        Return nameValues.Concat({"EnteredBy", "setup", "EnteredDate", Now, "EditedBy", "setup", "EditedDate", Now}).ToArray()
    End Function

    Private Shared Function NewEmployee(last As String, first As String, specialist As Boolean) As Integer
        ' Employee ids are not generated here: the next id is the maximum plus one, or 1 for an
        ' empty table.
        Dim id = CInt(Scalar("SELECT ISNULL(MAX(ID),0)+1 FROM Employee"))
        ' The email joins the lowercased first name and the new id, so each employee gets a
        ' distinct address; the specialist flag sets ContractSpecialist.
        Scalar("INSERT INTO Employee (ID, LastName, FirstName, Email, ContractSpecialist, OBDAVIOEmployee) VALUES (@id, @last, @first, @email, @cs, 1)",
               "id", id, "last", last, "first", first, "email", first.ToLower & id & "@mail.example", "cs", specialist)
        Return id
    End Function

    ''' <summary>To and body of the "New Client Notification" rows queued for one contract.</summary>
    Private Shared Function Notifications(contractId As Integer) As List(Of String())
        ' Rows come back in queue order by ID and are matched on the "Contract ID: n" line with
        ' its CRLF, so contract 12 does not match a body for contract 123.
        Return Rows("SELECT EmailTo, EmailBody FROM AutomationServer_EmailsSent WHERE EmailSubject='New Client Notification' AND EmailSent=0 ORDER BY ID").
            Where(Function(r) CStr(r(1)).Contains("Contract ID: " & contractId & vbCrLf)).Select(Function(r) New String() {CStr(r(0)), CStr(r(1))}).ToList()
    End Function

    <Fact>
    Public Sub PickListsGiveActiveProspectsOrAllOfThemByName()
        Dim t = Tag()
        ' Statuses Active and Active - Hot are active and InActive is not; names are chosen so
        ' that name order differs from creation order.
        Dim beta = NewProspect("Beta Haul " & t, "Active") : beta.Create("amy")
        Dim alpha = NewProspect("Alpha Freight " & t, "Active - Hot") : alpha.Create("amy")
        Dim gamma = NewProspect("Gamma Lines " & t, "InActive") : gamma.Create("amy")
        Dim mine = {alpha.id, beta.id, gamma.id}

        ' Where keeps the list's own order, so this checks that the active list is ordered by
        ' name, with Alpha before Beta though Beta was created first.
        Assert.Equal({alpha.id, beta.id}, Prospect.ListActive().Select(Function(e) e.Key).Where(Function(k) mine.Contains(k)))
        ' The full list includes the inactive prospect and is ordered by name too.
        Assert.Equal(mine, Prospect.ListAll().Select(Function(e) e.Key).Where(Function(k) mine.Contains(k)))
        ' Each entry's value is the prospect's name.
        Assert.Equal("Gamma Lines " & t, Prospect.ListAll()(gamma.id))
    End Sub

    <Fact>
    Public Sub ProspectIsCreatedLoadedUpdatedAndDeletedWithItsChildRows()
        Dim heard As New List(Of String)
        ' Each handler records a letter, the id, the name and the active flag as one string, so
        ' the final list shows both the order and the arguments of the events.
        Dim onCreation As Prospect.DataEventing.CreationEventHandler = Sub(id, n, active) heard.Add("C" & id & n & active)
        Dim onUpdate As Prospect.DataEventing.UpdateEventHandler = Sub(id, n, active) heard.Add("U" & id & n & active)
        Dim onDeletion As Prospect.DataEventing.DeletionEventHandler = Sub(id) heard.Add("D" & id)
        AddHandler Prospect.DataEventing.Creation, onCreation
        AddHandler Prospect.DataEventing.Update, onUpdate
        AddHandler Prospect.DataEventing.Deletion, onDeletion
        ' The events are shared, so the Finally removes the handlers even if an assertion fails.
        Try
            Dim p = NewProspect("Acme Trucking", "Active")
            p.clientTypeID = 2 : p.nextActionID = 1 : p.assignedToID = 3 : p.sourceID = 1 : p.trucks = 4
            ' Prices map a task id to a price; commodities keep the order they are added in.
            p.prices = New Dictionary(Of Integer, Double) From {{3, 12.5}, {7, 40}}
            Dim commodities As New OrderedDictionary(Of Integer, String)
            commodities.Add(1, "Steel") : commodities.Add(4, "Grain")
            p.commoditiesHauled = commodities
            p.serviceItems = New List(Of Prospect.ServiceItemData) From {New Prospect.ServiceItemData With {.id = 10, .EditedBy = "amy", .EditedDate = #1/2/2024#, .Checked = True}}
            p.Create("amy")
            Dim id = p.id
            Assert.True(id > 0)
            ' Both audit names come from Create's argument, and TypeID and SoldByID, never set,
            ' are stored as NULL.
            Assert.Equal(1, Count("SELECT COUNT(*) FROM Prospect WHERE ID=@id AND EnteredBy='amy' AND EditedBy='amy' AND TypeID IS NULL AND SoldByID IS NULL", id))
            ' Each price is its own ProspectPricing row keyed by TaskID.
            Assert.Equal(40.0, CDbl(Scalar("SELECT Price FROM ProspectPricing WHERE ProspectID=@id AND TaskID=7", "id", id)))

            Dim loaded As New Prospect(id)
            Assert.Equal(4.0, loaded.trucks)
            Assert.Equal(12.5, loaded.prices(3))
            ' The commodities load back in the order they were added: Steel, then Grain.
            Assert.Equal({"Steel", "Grain"}, loaded.commoditiesHauled.Select(Function(e) e.Value))
            Assert.Equal(10, loaded.serviceItems.Single().id)
            Assert.True(loaded.serviceItems.Single().Checked)
            ' The service item keeps its own edited date and checked flag rather than taking the
            ' save's.
            Assert.Equal(#1/2/2024#, loaded.serviceItems.Single().EditedDate)

            loaded.status = "InActive"
            ' Update writes the new status and edited-by name; entered-by stays as created.
            loaded.Update("bob")
            Dim updated As New Prospect(id)
            Assert.Equal("amy", updated.enteredBy)
            Assert.Equal("bob", updated.editedBy)
            Assert.Equal("InActive", updated.status)
            ' Both price rows still exist after the update.
            Assert.Equal(2, Count("SELECT COUNT(*) FROM ProspectPricing WHERE ProspectID=@id", id))

            ' Delete clears the id to zero and removes the prospect together with its pricing,
            ' service map and commodity rows.
            loaded.Delete()
            Assert.Equal(0, loaded.id)
            Assert.Equal(0, Count("SELECT COUNT(*) FROM Prospect WHERE ID=@id", id))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM ProspectPricing WHERE ProspectID=@id", id))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM ProspectServiceMap WHERE ProspectID=@id", id))
            Assert.Equal(0, Count("SELECT COUNT(*) FROM ProspectCommoditiesHauled WHERE ProspectID=@id", id))
            ' Creation reports the prospect active with status Active, the update reports it
            ' inactive once its status is InActive, and deletion passes only the id.
            Assert.Equal({"C" & id & "Acme TruckingTrue", "U" & id & "Acme TruckingFalse", "D" & id}, heard)
        Finally
            RemoveHandler Prospect.DataEventing.Creation, onCreation
            RemoveHandler Prospect.DataEventing.Update, onUpdate
            RemoveHandler Prospect.DataEventing.Deletion, onDeletion
        End Try
    End Sub

    <Fact>
    Public Sub ChildRowsAreRewrittenOnlyWhenAssignedAndAnEmptyAssignmentClearsThem()
        Dim p = NewProspect("Child Rows " & Tag(), "Active")
        p.prices = New Dictionary(Of Integer, Double) From {{3, 12.5}}
        Dim commodities As New OrderedDictionary(Of Integer, String)
        commodities.Add(1, "Steel")
        p.commoditiesHauled = commodities
        p.serviceItems = New List(Of Prospect.ServiceItemData) From {New Prospect.ServiceItemData With {.id = 10}}
        ' Save on a record with no id creates it.
        p.Save("amy")

        Dim loaded As New Prospect(p.id)
        ' Changing an entry of the loaded dictionary in place does not mark prices for rewriting,
        ' so the stored price stays 12.5.
        loaded.prices(3) = 99
        loaded.Save("bob")
        ' Save on a loaded record updates it and keeps its id.
        Assert.Equal(p.id, loaded.id)
        Assert.Equal(12.5, CDbl(Scalar("SELECT Price FROM ProspectPricing WHERE ProspectID=@id", "id", p.id)))

        ' Assigning empty collections deletes their rows; service items are not reassigned, so
        ' their one row remains.
        loaded.prices = New Dictionary(Of Integer, Double)
        loaded.commoditiesHauled = New OrderedDictionary(Of Integer, String)
        loaded.Save("bob")
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ProspectPricing WHERE ProspectID=@id", p.id))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ProspectCommoditiesHauled WHERE ProspectID=@id", p.id))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM ProspectServiceMap WHERE ProspectID=@id", p.id))
    End Sub

    <Fact>
    Public Sub PricesAreSavedUnderACommaCultureAndANaNPriceWritesNoRow()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture writes 12.5 as "12,5", so a price formatted as text by the current
        ' culture would not store 12.5; the stored value must still be 12.5.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim p = NewProspect("Comma Prices " & Tag(), "Active")
            ' A NaN price writes no row, so only task 3 is stored and loaded back.
            p.prices = New Dictionary(Of Integer, Double) From {{3, 12.5}, {7, Double.NaN}}
            p.Create("amy")
            Assert.Equal({3}, New Prospect(p.id).prices.Keys)
            Assert.Equal(12.5, CDbl(Scalar("SELECT Price FROM ProspectPricing WHERE ProspectID=@id", "id", p.id)))
        Finally
            ' The thread's culture is put back for later tests on the same thread.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub IsEqualToComparesFieldsAndCollectionsAndTakesTwoNaNAsEqual()
        Dim p = NewProspect("Equal " & Tag(), "Active")
        ' Every numeric field is NaN; NaN is never equal to itself under =, so IsEqualTo must
        ' treat two NaNs as equal for two loads of one record to match.
        p.trucks = Double.NaN : p.trailers = Double.NaN : p.drivers = Double.NaN
        p.trucksNonCDL = Double.NaN : p.driversNonCDL = Double.NaN
        p.bmsFee = Double.NaN : p.hourlyRate = Double.NaN : p.paidAmountAtSigning = Double.NaN
        p.prices = New Dictionary(Of Integer, Double) From {{3, 12.5}}
        Dim commodities As New OrderedDictionary(Of Integer, String)
        commodities.Add(1, "Steel")
        p.commoditiesHauled = commodities
        p.Create("amy")

        Assert.True(New Prospect(p.id).IsEqualTo(New Prospect(p.id)))

        Dim otherCommodity As New Prospect(p.id)
        Dim grain As New OrderedDictionary(Of Integer, String)
        grain.Add(1, "Grain")
        otherCommodity.commoditiesHauled = grain
        ' Same commodity key with a different text makes the records unequal.
        Assert.False(New Prospect(p.id).IsEqualTo(otherCommodity))

        Dim otherPrice As New Prospect(p.id)
        otherPrice.prices = New Dictionary(Of Integer, Double) From {{3, 13}}
        ' A different price for the same task makes them unequal.
        Assert.False(New Prospect(p.id).IsEqualTo(otherPrice))

        Dim otherFee As New Prospect(p.id)
        otherFee.bmsFee = 100
        ' A single scalar field differing is enough too.
        Assert.False(New Prospect(p.id).IsEqualTo(otherFee))
    End Sub

    <Fact>
    Public Sub NaNNumbersAreStoredAsNullAndLoadBackAsNaN()
        Dim p = NewProspect("No Counts " & Tag(), "Active")
        p.trucks = Double.NaN : p.trailers = Double.NaN : p.drivers = Double.NaN
        p.Create("amy")
        ' NaN counts are stored as NULL.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Prospect WHERE ID=@id AND Trucks IS NULL AND Trailers IS NULL AND Drivers IS NULL", p.id))
        Dim loaded As New Prospect(p.id)
        ' NULL columns load back as NaN, not zero.
        Assert.True(Double.IsNaN(loaded.trucks) AndAlso Double.IsNaN(loaded.trailers) AndAlso Double.IsNaN(loaded.drivers))

        Dim load As New ProspectLoad With {.prospectId = p.id, .contractLoad = 1, .travelLoad = Double.NaN}
        load.Create("amy")
        ' ProspectLoad keeps the same rule: a NaN travel load is stored as NULL and loads back as
        ' NaN.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM ProspectLoad WHERE ID=@id AND TravelLoad IS NULL", load.id))
        Assert.True(Double.IsNaN(New ProspectLoad(load.id).travelLoad))
    End Sub

    <Fact>
    Public Sub ConvertMakesAClientAndAContractAndQueuesTheNotifications()
        ' Only the first employee is a contract specialist, so only that one may be linked to the
        ' new contract.
        Dim jane = NewEmployee("Doe", "Jane", specialist:=True)
        Dim rick = NewEmployee("Roe", "Rick", specialist:=False)
        ' Signing in as the assignee makes the new customer's EnteredBy "tester" followed by that
        ' employee's id.
        SignIn(jane)
        Dim fleet = Insert("CustomerClientType", Audit("Name", "Fleet", "Description", ""))
        Dim testing = Insert("ContractServiceItems", Audit("Name", "Testing", "Description", ""))
        ' The second service item sits under the first's category, which the email shows as an
        ' indented sub-item.
        Dim random = Insert("ContractServiceItems", Audit("Name", "Random", "Description", "", "CategoryId", testing))
        Dim name = "Acme Trucking " & Tag()
        Dim p = NewProspect(name, "Active")
        p.clientTypeID = fleet : p.assignedToID = jane : p.soldByID = rick : p.bmsFee = 250
        ' Mileage is text; "120" converts to 120 in ProjectedMileage.
        p.projectedMilesPerVisit = "120"
        p.prices = New Dictionary(Of Integer, Double) From {{3, 12.5}}
        Dim commodities As New OrderedDictionary(Of Integer, String)
        commodities.Add(4, "Grain")
        p.commoditiesHauled = commodities
        p.serviceItems = New List(Of Prospect.ServiceItemData) From {New Prospect.ServiceItemData With {.id = random, .EditedBy = "amy", .Checked = True}}
        p.Create("amy")
        ' Set straight in the table; the contract must carry it as TCSOnSiteTest.
        Scalar("UPDATE Prospect SET OBDAVIOOnSiteTest='Yes' WHERE ID=@id", "id", p.id)
        Dim contact As New ProspectContact With {.prospectId = p.id, .shortDescription = "Intro call", .description = "", .location = "Phone"}
        contact.Create("amy")
        Dim load As New ProspectLoad With {.prospectId = p.id, .contractSpecialistId = jane, .contractLoad = 2.5}
        load.Create("amy")

        Dim heard As New List(Of String)
        Dim onContract As ServiceContract.DataEventing.CreationEventHandler = Sub(id, n, active) heard.Add("SC" & id & n & active)
        Dim onUpdate As Prospect.DataEventing.UpdateEventHandler = Sub(id, n, active) heard.Add("P" & id & n & active)
        AddHandler ServiceContract.DataEventing.Creation, onContract
        AddHandler Prospect.DataEventing.Update, onUpdate
        Dim contractId As Integer
        Try
            ' Convert returns the id of the new contract.
            contractId = p.Convert("x")
        Finally
            RemoveHandler ServiceContract.DataEventing.Creation, onContract
            RemoveHandler Prospect.DataEventing.Update, onUpdate
        End Try

        ' The contract's creation event reports the prospect's name with " - " and the contract id
        ' appended, so contract 120 for "Acme" would read "Acme - 120", and it is active; the
        ' prospect's update event then reports it inactive.
        Assert.Equal({"SC" & contractId & name & " - " & contractId & "True", "P" & p.id & name & "False"}, heard)
        Dim customerId = CInt(Scalar("SELECT CustomerID FROM ServiceContract WHERE ID=@id", "id", contractId))
        ' The customer is active and its EnteredBy is the signed-in user's name, not Convert's
        ' argument.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Customer WHERE ID=@id AND InActive=0 AND EnteredBy='tester" & jane & "'", customerId))
        Assert.Equal(name, CStr(Scalar("SELECT Name FROM Customer WHERE ID=@id", "id", customerId)))
        Assert.Equal(12.5, CDbl(Scalar("SELECT Price FROM CustomerPricing WHERE CustomerID=@id AND TaskID=3", "id", customerId)))
        ' The contract takes the assignee as manager, the seller, bill period 1, the BMS fee as
        ' bill amount, the parsed mileage and the on-site test flag.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM ServiceContract WHERE ID=@id AND ContractManagerID=" & jane & " AND SoldByID=" & rick &
                              " AND Status='Active' AND BillPeriodID=1 AND BillAmount=250 AND ProjectedMileage=120 AND TCSOnSiteTest='Yes'", contractId))
        Assert.Equal(name, CStr(Scalar("SELECT BillTo FROM ServiceContract WHERE ID=@id", "id", contractId)))
        ' The prospect's contact, load, checked service item and commodity are copied onto the new
        ' contract's rows.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM CustomerContact WHERE ContractID=@id AND ShortDescription='Intro call'", contractId))
        Assert.Equal(2.5, CDbl(Scalar("SELECT ContractLoad FROM ContractLoad WHERE ContractID=@id", "id", contractId)))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM ContractServiceMap WHERE ServiceContractID=@id AND Checked=1", contractId))
        Assert.Equal("Grain", CStr(Scalar("SELECT CommodityHauledText FROM ServiceContractCommoditiesHauled WHERE ServiceContractID=@id", "id", contractId)))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM ServiceContractSpecialist WHERE ServiceContractID=@id AND EmployeeID=" & jane, contractId))
        ' The seller is not a contract specialist, so no specialist row is written for that
        ' employee.
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ServiceContractSpecialist WHERE ServiceContractID=@id AND EmployeeID=" & rick, contractId))
        ' Converting marks the prospect InActive.
        Assert.Equal("InActive", New Prospect(p.id).status)

        Dim mails = Notifications(contractId)
        ' Three mails are queued in order: to the assignee, to the seller, then to the fixed
        ' contracts address.
        Assert.Equal({Employee.GetEmailPerId(jane), Employee.GetEmailPerId(rick), "newcontracts@example.com"}, mails.Select(Function(m) m(0)))
        Dim body = mails(0)(1)
        Assert.Contains("Client Type: Fleet" & vbCrLf, body)
        ' Names are written as Last,First with no space after the comma.
        Assert.Contains("Assigned To: Doe,Jane" & vbCrLf & "Sold By: Roe,Rick" & vbCrLf, body)
        ' A category line starts with " - " and its sub-items with five spaces and a dash.
        Assert.Contains(" - Testing" & vbCrLf & "     - Random" & vbCrLf, body)
    End Sub

    <Fact>
    Public Sub ConvertWithNoAssigneeOrSellerNotifiesOnlyTheContractsAddressAndDropsAWordyMileage()
        SignIn(7)
        Dim fleet = Insert("CustomerClientType", Audit("Name", "Fleet", "Description", ""))
        Dim p = NewProspect("Lone Hauler " & Tag(), "Active")
        p.clientTypeID = fleet
        p.projectedMilesPerVisit = "about 100"
        p.Create("amy")

        Dim contractId = p.Convert("x")

        ' With no assignee the manager id is 0 and with no seller SoldByID is NULL; "about 100"
        ' does not convert, so ProjectedMileage is NULL.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM ServiceContract WHERE ID=@id AND ProjectedMileage IS NULL AND SoldByID IS NULL AND ContractManagerID=0", contractId))
        Dim mails = Notifications(contractId)
        ' Only the fixed contracts address gets a mail, and its Assigned To and Sold By lines are
        ' left empty.
        Assert.Equal({"newcontracts@example.com"}, mails.Select(Function(m) m(0)))
        Assert.Contains("Assigned To: " & vbCrLf & "Sold By: " & vbCrLf, mails(0)(1))
    End Sub

    <Fact>
    Public Sub ConvertWithAnUnknownClientTypeThrowsAndCommitsNothing()
        SignIn(7)
        Dim name = "No Type " & Tag()
        Dim p = NewProspect(name, "Active")
        ' An id 1000 past the current maximum matches no client type.
        p.clientTypeID = CInt(Scalar("SELECT ISNULL(MAX(ID),0)+1000 FROM CustomerClientType"))
        p.Create("amy")
        Dim heard As Integer = 0
        Dim onUpdate As Prospect.DataEventing.UpdateEventHandler = Sub(id, n, active) heard += 1
        AddHandler Prospect.DataEventing.Update, onUpdate
        Try
            ' Conversion throws InvalidCastException; afterwards no update event has fired, the
            ' status is still Active and no customer or contract row carries the name, so nothing
            ' was committed.
            Assert.Throws(Of InvalidCastException)(Function() p.Convert("x"))
        Finally
            RemoveHandler Prospect.DataEventing.Update, onUpdate
        End Try

        Assert.Equal(0, heard)
        Assert.Equal("Active", New Prospect(p.id).status)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM Customer WHERE Name=@name", "name", name)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM ServiceContract WHERE BillTo=@name", "name", name)))
    End Sub

    <Fact>
    Public Sub ProspectActionIsCreatedListedUpdatedAndDeleted()
        Dim plain As New ProspectAction
        plain.Create("amy")
        ' An action created with no fields set reads back an empty description.
        Assert.Equal("", New ProspectAction(plain.id).description)
        Dim heard As New List(Of String)
        ' Action events pass only id and name, with no active flag.
        Dim onCreation As ProspectAction.DataEventing.CreationEventHandler = Sub(id, n) heard.Add("C" & id & n)
        Dim onUpdate As ProspectAction.DataEventing.UpdateEventHandler = Sub(id, n) heard.Add("U" & id & n)
        Dim onDeletion As ProspectAction.DataEventing.DeletionEventHandler = Sub(id) heard.Add("D" & id)
        AddHandler ProspectAction.DataEventing.Creation, onCreation
        AddHandler ProspectAction.DataEventing.Update, onUpdate
        AddHandler ProspectAction.DataEventing.Deletion, onDeletion
        Try
            Dim action As New ProspectAction With {.name = "Call back", .description = "Phone in a week"}
            ' Save on a new action creates it and gives it an id.
            action.Save("amy")
            Dim id = action.id
            Assert.True(id > 0)
            ' List maps each action's id to its name.
            Assert.Equal("Call back", ProspectAction.List()(id))

            Dim loaded As New ProspectAction(id)
            Assert.Equal("Phone in a week", loaded.description)
            Assert.Equal("amy", loaded.enteredBy)
            loaded.name = "Call again"
            ' Save on a loaded action updates it and records the new editor.
            loaded.Save("bob")
            Assert.Equal("Call again", New ProspectAction(id).name)
            Assert.Equal("bob", New ProspectAction(id).editedBy)

            ' Delete zeroes the id and the action leaves the list; the events then read creation,
            ' update and deletion in that order.
            loaded.Delete()
            Assert.Equal(0, loaded.id)
            Assert.False(ProspectAction.List().Any(Function(e) e.Key = id))
            Assert.Equal({"C" & id & "Call back", "U" & id & "Call again", "D" & id}, heard)
        Finally
            RemoveHandler ProspectAction.DataEventing.Creation, onCreation
            RemoveHandler ProspectAction.DataEventing.Update, onUpdate
            RemoveHandler ProspectAction.DataEventing.Deletion, onDeletion
        End Try
    End Sub

    <Fact>
    Public Sub ProspectSourceIsCreatedListedUpdatedAndDeleted()
        Dim heard As New List(Of String)
        Dim onCreation As ProspectSource.DataEventing.CreationEventHandler = Sub(id, n) heard.Add("C" & id & n)
        Dim onUpdate As ProspectSource.DataEventing.UpdateEventHandler = Sub(id, n) heard.Add("U" & id & n)
        Dim onDeletion As ProspectSource.DataEventing.DeletionEventHandler = Sub(id) heard.Add("D" & id)
        AddHandler ProspectSource.DataEventing.Creation, onCreation
        AddHandler ProspectSource.DataEventing.Update, onUpdate
        AddHandler ProspectSource.DataEventing.Deletion, onDeletion
        Try
            Dim source As New ProspectSource With {.name = "Trade show", .description = "Booth 12"}
            ' Sources follow the same Save, List and Delete rules as actions, with the same
            ' two-argument events.
            source.Save("amy")
            Dim id = source.id
            Assert.True(id > 0)
            Assert.Equal("Trade show", ProspectSource.List()(id))

            Dim loaded As New ProspectSource(id)
            Assert.Equal("Booth 12", loaded.description)
            loaded.name = "Web form"
            loaded.Save("bob")
            Assert.Equal("Web form", New ProspectSource(id).name)
            ' The update leaves the creator's name in place.
            Assert.Equal("amy", New ProspectSource(id).enteredBy)

            loaded.Delete()
            Assert.Equal(0, loaded.id)
            Assert.False(ProspectSource.List().Any(Function(e) e.Key = id))
            Assert.Equal({"C" & id & "Trade show", "U" & id & "Web form", "D" & id}, heard)
        Finally
            RemoveHandler ProspectSource.DataEventing.Creation, onCreation
            RemoveHandler ProspectSource.DataEventing.Update, onUpdate
            RemoveHandler ProspectSource.DataEventing.Deletion, onDeletion
        End Try
    End Sub

    <Fact>
    Public Sub ActionsAndSourcesInUseByAProspectCannotBeDeleted()
        Dim action As New ProspectAction With {.name = "Visit", .description = ""}
        action.Create("amy")
        Dim source As New ProspectSource With {.name = "Referral", .description = ""}
        source.Create("amy")
        Dim p = NewProspect("User Of Both " & Tag(), "Active")
        p.nextActionID = action.id : p.sourceID = source.id
        p.Create("amy")

        ' An action referenced by a prospect's nextActionID refuses deletion with this exact
        ' message.
        Dim refused = Assert.Throws(Of InvalidOperationException)(Sub() action.Delete())
        Assert.Equal("This item is used in at least one record. It cannot be deleted.", refused.Message)
        ' A source referenced by sourceID is refused the same way, and both stay listed.
        Assert.Throws(Of InvalidOperationException)(Sub() source.Delete())
        Assert.Equal("Visit", ProspectAction.List()(action.id))
        Assert.Equal("Referral", ProspectSource.List()(source.id))
    End Sub

    <Fact>
    Public Sub ProspectContactIsLoggedLoadedUpdatedAndDeleted()
        SignIn(3)
        Dim typeId = Insert("CustomerContactType", Audit("Name", "Intro", "Description", "First call to a prospect"))
        Dim contact As New ProspectContact()
        ' A new contact takes the signed-in employee's id, spans 15 minutes and starts Closed.
        Assert.Equal(3, contact.employeeId)
        Assert.Equal(TimeSpan.FromMinutes(15), contact.endTime - contact.startTime)
        Assert.Equal("Closed", contact.status)

        ' No prospect with id 777001 is created; the contact saves all the same.
        contact.prospectId = 777001 : contact.contactTypeId = typeId
        contact.shortDescription = "Intro call" : contact.description = "" : contact.location = "Phone"
        contact.Save("amy")
        Dim id = contact.id
        Assert.True(id > 0)

        Dim loaded As New ProspectContact(id)
        Assert.Equal(777001, loaded.prospectId)
        Assert.Equal("Intro call", loaded.shortDescription)
        Assert.Equal("Phone", loaded.location)
        ' Start times are compared to within a second.
        Assert.Equal(contact.startTime, loaded.startTime, TimeSpan.FromSeconds(1))
        ' defaultDescription is the contact type's Description.
        Assert.Equal("First call to a prospect", loaded.defaultDescription)

        loaded.status = "Open"
        loaded.Save("bob")
        ' Save on a loaded contact updates it and keeps its id and creator.
        Assert.Equal(id, loaded.id)
        Assert.Equal("Open", New ProspectContact(id).status)
        Assert.Equal("amy", New ProspectContact(id).enteredBy)

        ' Delete is shared and takes the id.
        ProspectContact.Delete(id)
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ProspectContact WHERE ID=@id", id))

        Dim plain As New ProspectContact With {.prospectId = 777001, .contactTypeId = typeId}
        plain.Save("amy")
        ' A location left unset reads back as an empty string.
        Assert.Equal("", New ProspectContact(plain.id).location)
    End Sub

    <Fact>
    Public Sub DefaultDescriptionFollowsTheContactTypeAndIsNothingForAnUnknownType()
        SignIn(3)
        Dim phone = Insert("CustomerContactType", Audit("Name", "Call", "Description", "Phoned the prospect"))
        Dim visit = Insert("CustomerContactType", Audit("Name", "Visit", "Description", "Visited the yard"))
        Dim contact As New ProspectContact With {.contactTypeId = phone}
        ' defaultDescription follows contactTypeId whenever it changes, without saving.
        Assert.Equal("Phoned the prospect", contact.defaultDescription)
        contact.contactTypeId = visit
        Assert.Equal("Visited the yard", contact.defaultDescription)
        contact.contactTypeId = visit + 1000
        ' An id with no contact type gives Nothing, not an empty string.
        Assert.Null(contact.defaultDescription)
    End Sub

    <Fact>
    Public Sub ProspectLoadIsCreatedLoadedUpdatedAndDeleted()
        ' 777002 is not a created prospect; the load saves without one.
        Dim load As New ProspectLoad With {.prospectId = 777002, .contractSpecialistId = 3, .contractLoad = 2.5, .contractOvernight = 1, .travelLoad = 0.5}
        load.Save("amy")
        Dim id = load.id
        Assert.True(id > 0)

        Dim loaded As New ProspectLoad(id)
        Assert.Equal(777002, loaded.prospectId)
        Assert.Equal(2.5, loaded.contractLoad)
        Assert.Equal(1.0, loaded.contractOvernight)
        Assert.Equal(0.5, loaded.travelLoad)

        loaded.contractLoad = 3
        ' Save on a loaded record updates it, keeping the creator and recording the editor.
        loaded.Save("bob")
        Dim updated As New ProspectLoad(id)
        Assert.Equal(3.0, updated.contractLoad)
        Assert.Equal("amy", updated.enteredBy)
        Assert.Equal("bob", updated.editedBy)

        ' Delete zeroes the id and removes the row.
        loaded.Delete()
        Assert.Equal(0, loaded.id)
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ProspectLoad WHERE ID=@id", id))
    End Sub

    <Fact>
    Public Sub UnknownIdsThrowArgumentOutOfRangeNamingTheirParameter()
        ' Id -1 has no row; each constructor then throws ArgumentOutOfRangeException naming its
        ' own id parameter, and the prospect's message begins with a fixed text.
        Dim prospect = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Prospect(-1))
        Assert.Equal("prospectId", prospect.ParamName)
        Assert.StartsWith("Cannot find specified prospect.", prospect.Message)
        Assert.Equal("actionId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ProspectAction(-1)).ParamName)
        Assert.Equal("sourceId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ProspectSource(-1)).ParamName)
        Assert.Equal("contactId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ProspectContact(-1)).ParamName)
        Assert.Equal("loadId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ProspectLoad(-1)).ParamName)
    End Sub
End Class
