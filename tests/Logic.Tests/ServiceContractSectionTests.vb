''' <summary>
''' The per-tab savers (SC11-SC18): each writes its part of a contract with the caller's
''' connection and transaction.
''' </summary>
Public Class ServiceContractSectionTests
    Inherits ServiceContractTestBase

    ' SC11
    <Fact>
    Public Sub BillingSaverWritesTheBillingColumns()
        ' Tag() is added to the seeded names and emails, so the lookups in each test match only
        ' that test's rows.
        Dim t = Tag()
        Dim annual = Seed("ServiceContractBillPeriod", "Name", "Annual " & t)
        Dim id = SeedContract(SeedCustomer("Bil " & t), "SoldByID", 7)
        Dim billing = Blank(New ServiceContractBIllingInformation With {
            .ContractId = id, .billTo = "Acme AP", .billPeriodID = annual, .contractDate = #1/2/2024#, .soldByID = 0})
        ' The saver uses the connection and transaction passed in by InTransaction, which commits
        ' unless commit:=False is given.
        InTransaction(Sub(cn, tx) billing.Update("tester", cn, tx))
        Assert.Equal($"Acme AP|{annual}|0|tester", Row("SELECT BillTo, BillPeriodID, SoldByID, EditedBy FROM ServiceContract WHERE ID=@id", "id", id))
        Assert.Equal(#1/2/2024#, CDate(Scalar("SELECT ContractDate FROM ServiceContract WHERE ID=@id", "id", id)))

        ' The new-contract setup update writes the same columns and three more.
        billing.phone3Type = "Cell" : billing.ProjectedMileage = 1200 : billing.SafetyRating = "Satisfactory"
        ' This setup method is not public, so the test reaches it by reflection. Invoke passes the
        ' editor name, connection and transaction in that order.
        Dim setup = GetType(ServiceContractBIllingInformation).GetMethod("_UpdateServiceContractNewContractSetup", BindingFlags.NonPublic Or BindingFlags.Instance)
        InTransaction(Sub(cn, tx) setup.Invoke(billing, {"setup", cn, tx}))
        Assert.Equal("Acme AP|Cell|1200|Satisfactory|setup", Row("SELECT BillTo, Phone3Type, ProjectedMileage, SafetyRating, EditedBy FROM ServiceContract WHERE ID=@id", "id", id))
    End Sub

    <Fact>
    Public Sub BillingSaverOnAnUnknownContractChangesNothing()
        ' ContractId -1 matches no row. Counting by the unique billTo shows that no row was
        ' inserted either.
        Dim billing = Blank(New ServiceContractBIllingInformation With {.ContractId = -1, .billTo = "Nobody " & Tag()})
        InTransaction(Sub(cn, tx) billing.Update("tester", cn, tx))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM ServiceContract WHERE BillTo=@b", "b", billing.billTo)))
    End Sub

    ' SC12
    <Fact>
    Public Sub ClientInfoSaverWritesContactsCustomerNumbersAndTheChangeNotice()
        Dim t = Tag()
        Dim jane = SeedEmployee("Doe", "Jane", "jane" & t & "@x.test")
        Dim rick = SeedEmployee("Roe", "Rick", "rick" & t & "@x.test")
        Dim name = "Cli " & t
        Dim customer = SeedCustomer(name)
        Dim id = SeedContract(customer, "ContractManagerID", jane)
        Dim info = Blank(New ServiceContractClientInfo With {
            .ContractId = id, .customerID = customer, .contractManagerID = rick, .primaryContact = "Pat", .mcNumber = "MC1", .dotNumber = "DOT1"})
        info.Update("tester")
        ' The contract columns and the customer's DOT and MC numbers are stamped with the same
        ' editor.
        Assert.Equal($"{rick}|Pat|Active|tester", Row("SELECT ContractManagerID, PrimaryContact, Status, EditedBy FROM ServiceContract WHERE ID=@id", "id", id))
        Assert.Equal("DOT1|MC1|tester", Row("SELECT DOTNumber, MCNumber, EditedBy FROM Customer WHERE ID=@id", "id", customer))
        ' Mails filters by subject and a LIKE pattern on the body. Exactly one notice must mention
        ' this contract's name and id.
        Dim mail = Assert.Single(Mails("Notification of Changes to Service Contract", "%contract " & name & " - " & id & ":%"))
        ' Each manager is shown as "Last, First - id", in the order old, then new.
        Assert.Contains($" Contract Manager changed from 'Doe, Jane - {jane}' to 'Roe, Rick - {rick}'", CStr(mail(1)))
        ' Recipients are separated by semicolons, and both the old and the new manager must be
        ' among them.
        Assert.Subset(CStr(mail(0)).Split(";"c).ToHashSet(), {"jane" & t & "@x.test", "rick" & t & "@x.test"}.ToHashSet())
    End Sub

    <Fact>
    Public Sub ClientInfoSaverKeepsAContractWithoutAManagerAndLeavesMissingAddressesOut()
        Dim t = Tag()
        Dim rick = SeedEmployee("Roe", "Rick", "rick" & t & "@x.test")
        Dim name = "Bare " & t
        Dim customer = SeedCustomer(name)
        Dim id = SeedContract(customer)
        ' The specialist id 999999 matches no seeded employee, so it has no address to add. The
        ' later counts show it adds no recipient.
        Seed("ContractLoad", "ContractId", id, "ContractSpecialistId", 999999)
        Dim info = Blank(New ServiceContractClientInfo With {.ContractId = id, .customerID = customer, .status = "Inactive"})
        info.Update("tester")
        ' With no manager assigned, the saved contract reports 0.
        Assert.Equal(0, New ServiceContract(id).contractManagerID)
        info.contractManagerID = rick
        info.Update("tester")
        Assert.Equal(rick, New ServiceContract(id).contractManagerID)
        ' The five fixed recipients for the status change, and Rick too for the manager change.
        Dim sentTo = Mails("Notification of Changes to Service Contract", "%contract " & name & " - " & id & ":%").Select(Function(m) CStr(m(0)).Split(";"c))
        ' There are two notices: the status change goes to 5 addresses, and the manager change
        ' goes to 6, which include the new manager.
        Assert.Equal({5, 6}, sentTo.Select(Function(r) r.Length).OrderBy(Function(n) n))
        Assert.Contains("rick" & t & "@x.test", sentTo.SelectMany(Function(r) r))
    End Sub

    <Fact>
    Public Sub ClientInfoSavesCommoditiesOnlyOnceAssigned()
        Dim id = SeedContract(SeedCustomer("Com " & Tag()))
        Put("ServiceContractCommoditiesHauled", "ServiceContractID", id, "CommodityHauledId", 1, "CommodityHauledText", "Old")
        Dim info As New ServiceContractClientInfo With {.ContractId = id}
        ' When commoditiesHauled is unset, the saver leaves the existing row with key 1 as it was.
        InTransaction(Sub(cn, tx) info._saveCommoditiesHauled("tester", cn, tx))
        Assert.Equal({1}, New ServiceContract(id).commoditiesHauled.Select(Function(p) p.Key))

        ' Once a list is assigned, it replaces the rows, so only keys 3 and 4 remain.
        info.commoditiesHauled = New OrderedDictionary(Of Integer, String) From {{3, "Steel"}, {4, "Sand"}}
        InTransaction(Sub(cn, tx) info._saveCommoditiesHauled("tester", cn, tx))
        Assert.Equal({"3 Steel", "4 Sand"}, New ServiceContract(id).commoditiesHauled.Select(Function(p) p.Key & " " & p.Value).OrderBy(Function(s) s))
    End Sub

    ' SC13
    <Fact>
    Public Sub DriverApplicationSaverWritesItsSettings()
        Dim id = SeedContract(SeedCustomer("App " & Tag()))
        Dim app As New ServiceContractDriverApplication With {.AppIncludePSP = True, .ApplicationSubmissionEmail = "apps@x.test", .UsesDPQ = True}
        InTransaction(Sub(cn, tx) app._SaveDriverApplication(id, "tester", cn, tx))
        Dim sc As New ServiceContract(id)
        ' UsesCBC was never set, so it saves as False.
        Assert.Equal({True, True, False}, {sc.AppIncludePSP, sc.UsesDPQ, sc.UsesCBC})
        ' The submission email is read through a shared lookup by id, not through the loaded
        ' contract.
        Assert.Equal("apps@x.test", ServiceContract.GetApplicationSubmissionEmailForId(id))
        Assert.Equal("tester", sc.editedBy)
    End Sub

    ' SC14
    <Fact>
    Public Sub QualifiedDriversSaverMapsTheAgencies()
        Dim id = SeedContract(SeedCustomer("Dqd " & Tag()))
        Dim dqd As New ServiceContractDriverQualifiedDrivers With {.assignedAgencyIds = New List(Of Integer) From {10, 11}}
        InTransaction(Sub(cn, tx) dqd._SaveDriverQualfiedDrivers(id, "tester", cn, tx))
        ' Rows come back in no fixed order, so the ids are sorted before comparing.
        Assert.Equal({10, 11}, New ServiceContract(id).assignedAgencyIds.OrderBy(Function(i) i))
    End Sub

    ' SC15
    <Fact>
    Public Sub DrugAndAlcoholSaverWritesTheDerAndThePoolProfiles()
        Dim id = SeedContract(SeedCustomer("Dna " & Tag()), "RandomDrugPoolProfileID", 9)
        Dim da = Blank(New ServiceContractDrugAndAlcohol With {.derName = "Dee", .derEmail = "der@x.test", .labToUse = "LabCo",
            .randomDrugPoolProfileIds = New List(Of Integer) From {3, 4}})
        InTransaction(Sub(cn, tx) da._Save(id, "tester", cn, tx))
        ' The seeded pool profile 9 in the column is cleared to NULL, which reads as empty. The
        ' assigned profiles go into ContractProfileMap rows instead.
        Assert.Equal("Dee|LabCo||tester", Row("SELECT DERName, LabToUse, RandomDrugPoolProfileID, EditedBy FROM ServiceContract WHERE ID=@id", "id", id))
        Assert.Equal("der@x.test", ServiceContract.GetDEREmailForId(id))
        Assert.Equal({3, 4}, Ids("SELECT profileId FROM ContractProfileMap WHERE contractId=@id ORDER BY profileId", "id", id))
    End Sub

    ' SC16
    <Fact>
    Public Sub NotificationSaversWriteEmailAndTabSettings()
        Dim id = SeedContract(SeedCustomer("Not " & Tag()))
        Dim notif = Blank(New ServiceContractNotifications With {.emailVehicle = "fleet@x.test", .enableDirectDriverNotificationEmails = True,
            .disableEmailNotifications24HourTimeStamp = #1/2/2024#, .TabNotification_Drivers = "Check CDL"})
        ' Both notification savers run in the same transaction.
        InTransaction(Sub(cn, tx)
                          notif._SaveEmailNotifications(id, "tester", cn, tx)
                          notif._SaveTabNotifications(id, "tester", cn, tx)
                      End Sub)
        Dim sc As New ServiceContract(id)
        Assert.Equal({CObj("fleet@x.test"), True, #1/2/2024#, "Check CDL"},
                     {CObj(sc.emailVehicle), sc.enableDirectDriverNotificationEmails, sc.disableEmailNotifications24HourTimeStamp, sc.TabNotification_Drivers})
    End Sub

    ' SC17
    <Fact>
    Public Sub ServiceItemsSaverMapsTheItemsAndWritesAccessSettings()
        Dim id = SeedContract(SeedCustomer("Svc " & Tag()))
        Dim items = Blank(New ServiceContractServiceItems With {.accessToOnlineFiles = "Yes"})
        items.serviceItems = New List(Of ServiceContractServiceItems.ServiceItemData) From {
            New ServiceContractServiceItems.ServiceItemData With {.id = 2, .EditedBy = "amy", .EditedDate = CStr(#1/2/2024#), .Checked = True}}
        InTransaction(Sub(cn, tx) items._SaveServiceItems(id, "tester", cn, tx))
        Dim sc As New ServiceContract(id)
        Assert.Equal("Yes", sc.accessToOnlineFiles)
        Dim item = Assert.Single(sc.serviceItems)
        Assert.Equal({CObj(2), "amy", #1/2/2024#, True}, {CObj(item.id), item.EditedBy, CDate(item.EditedDate), item.Checked})
    End Sub

    ' SC18
    <Fact>
    Public Sub SpecialistsSaverGivesTheSpecialistsTheContract()
        Dim t = Tag()
        Dim ann = SeedEmployee("Spe", "Ann", "ann" & t & "@x.test")
        Dim bob = SeedEmployee("Spe", "Bob", "bob" & t & "@x.test")
        Dim id = SeedContract(SeedCustomer("Spe " & t))
        Dim specialists As New ServiceContractSpecialistIds With {.specialistIds = New List(Of Integer) From {ann, bob}}
        InTransaction(Sub(cn, tx) specialists._Save(id, "tester", cn, tx))
        Assert.Equal({ann, bob}, New ServiceContract(id).specialistIds.OrderBy(Function(i) i))
        ' After the save, a Staff sign-in as one of the specialists lists the contract as active.
        ' KeysAmong narrows the result to this id.
        SignIn(bob, "Staff")
        Assert.Equal({id}, ServiceContract.ListActive().KeysAmong({id}))
    End Sub

    <Fact>
    Public Sub UnassignedListsLeaveTheirRowsAlone()
        ' Lists left unassigned leave their seeded mapping rows as they are.
        Dim id = SeedContract(SeedCustomer("Una " & Tag()))
        Put("ContractProfileMap", "contractId", id, "profileId", 4)
        Put("ContractServiceMap", "ServiceContractID", id, "ServiceItemID", 2, "EditedBy", "amy", "EditedDate", #1/2/2024#, "Checked", True)
        Put("ServiceContractSpecialist", "ServiceContractID", id, "EmployeeID", 5)
        Dim da = Blank(New ServiceContractDrugAndAlcohol)
        Dim items = Blank(New ServiceContractServiceItems)
        Dim specialists As New ServiceContractSpecialistIds
        InTransaction(Sub(cn, tx)
                          da._Save(id, "tester", cn, tx)
                          items._SaveServiceItems(id, "tester", cn, tx)
                          specialists._Save(id, "tester", cn, tx)
                      End Sub)
        Dim sc As New ServiceContract(id)
        ' All three seeded rows survive: profile 4, service item 2 and specialist 5.
        Assert.Equal({4, 2, 5}, {sc.randomDrugPoolProfileIds.Single(), sc.serviceItems.Single().id, sc.specialistIds.Single()})
    End Sub

    <Fact>
    Public Sub AnEmptySpecialistListClearsTheRowsAndInsertsNone()
        Dim id = SeedContract(SeedCustomer("Emp " & Tag()))
        Put("ServiceContractSpecialist", "ServiceContractID", id, "EmployeeID", 5)
        ' An assigned but empty list, unlike an unassigned one, deletes the existing rows.
        Dim specialists As New ServiceContractSpecialistIds With {.specialistIds = New List(Of Integer)}
        InTransaction(Sub(cn, tx) specialists._Save(id, "tester", cn, tx))
        Assert.Empty(New ServiceContract(id).specialistIds)
    End Sub

    <Fact>
    Public Sub SaversRollBackWithTheCallersTransaction()
        Dim id = SeedContract(SeedCustomer("Rol " & Tag()), "UsesCBC", False)
        Put("ServiceContractSpecialist", "ServiceContractID", id, "EmployeeID", 5)
        Dim app As New ServiceContractDriverApplication With {.UsesCBC = True}
        Dim specialists As New ServiceContractSpecialistIds With {.specialistIds = New List(Of Integer) From {6}}
        ' With commit:=False the transaction rolls back. The contract keeps UsesCBC False,
        ' specialist 5 and editor "seed", so both savers wrote only through the caller's
        ' transaction.
        InTransaction(Sub(cn, tx)
                          app._SaveDriverApplication(id, "tester", cn, tx)
                          specialists._Save(id, "tester", cn, tx)
                      End Sub, commit:=False)
        Dim sc As New ServiceContract(id)
        Assert.Equal({CObj(False), 5, "seed"}, {CObj(sc.UsesCBC), sc.specialistIds.Single(), sc.editedBy})
    End Sub
End Class
