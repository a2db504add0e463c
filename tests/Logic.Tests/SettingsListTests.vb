''' <summary>
''' Tests small lookup and settings classes against the test database, with rows put in through
''' helpers inherited from SettingsRows, mostly under fixed IDs in the 611xxx range. The pick-lists
''' for partner agreements, registration document types and client permissions are checked for name
''' order. Password reset codes are checked for uniqueness, a one-day window, and cleanup per
''' account type. Registration documents and their types are taken through create, update and
''' delete, including change events and a type that cannot be deleted while in use. The remaining
''' tests cover the cached state list, a support request that lives or dies with the caller's
''' transaction, vendor fees and vendor lists gated by a company flag, and an invoice delete that
''' unlinks the rows pointing at it.
''' </summary>
Public Class SettingsListTests
    Inherits SettingsRows

    Private Shared Function NewClientAccount(username As String) As ClientAccount
        ' The account row gets the current time and empty name and email columns. The returned ID
        ' is handed to the ClientAccount constructor.
        Return New ClientAccount(Insert("web_ClientAccount", "dateCreated", Now, "username", username, "nameFirst", "", "nameMiddle", "",
                                        "nameLast", "", "nameSuffix", "", "email", ""))
    End Function

    <Fact>
    Public Sub PartnerAgreementsAreListedByName()
        InsertRow("PartnerAgreement", "ID", 611002, "Name", "Partner Beta")
        InsertRow("PartnerAgreement", "ID", 611001, "Name", "Partner Alpha")
        Dim keys = PartnerAgreement.List().Select(Function(pair) pair.Key).ToList()
        ' IndexOf gives -1 for a missing key, so presence is checked before the order.
        Assert.True(keys.IndexOf(611001) >= 0 AndAlso keys.IndexOf(611001) < keys.IndexOf(611002))
        Assert.Equal("Partner Beta", PartnerAgreement.List()(611002))
    End Sub

    <Fact>
    Public Sub PasswordResetCodeIsStoredFoundAndCleanedUp()
        Dim account = NewClientAccount("reset-client")
        Dim first As New PasswordReset(account)
        first.Create()
        Dim second As New PasswordReset(account)
        second.Create()
        Assert.Equal(44, first.code.Length)
        ' Two Create calls for the same account give two different codes, and both stay valid
        ' until Cleanup.
        Assert.NotEqual(first.code, second.code)

        Dim found As New PasswordReset(first.code)
        Assert.Equal("ClientAccount", found.accountType)
        Assert.Equal(account.id, found.accountId)

        PasswordReset.Cleanup(account)
        ' Cleanup removes every code of the account, and a removed code throws just like an
        ' unknown one.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New PasswordReset(first.code))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New PasswordReset(second.code))
    End Sub

    <Fact>
    Public Sub PasswordResetCodeHoldsForADayAndPerAccount()
        Dim client = NewClientAccount("reset-expiry")
        InsertRow("web_PasswordReset", "dateCreated", Now.AddHours(-23), "accountType", "ClientAccount", "accountId", client.id, "code", "reset-23h")
        InsertRow("web_PasswordReset", "dateCreated", Now.AddHours(-25), "accountType", "ClientAccount", "accountId", client.id, "code", "reset-25h")
        ' A 23-hour-old code still loads, while a 25-hour-old one throws like an unknown code.
        Assert.Equal(client.id, New PasswordReset("reset-23h").accountId)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New PasswordReset("reset-25h"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New PasswordReset("reset-unknown"))

        ' Cleanup takes the account's type into account: a client code under the driver's id stays.
        Dim driver As New DriverAccount(Insert("web_DriverAccount", "dateCreated", Now, "nameFirst", "", "nameMiddle", "", "nameLast", "",
                                               "nameSuffix", "", "social", "", "dateBirth", #1/1/1980#, "email", "", "phone", ""))
        Dim driverReset As New PasswordReset(driver)
        driverReset.Create()
        Assert.Equal("DriverAccount", New PasswordReset(driverReset.code).accountType)
        ' A client-type code under the driver's numeric id, so cleanup has to match on the type as
        ' well as the id.
        InsertRow("web_PasswordReset", "dateCreated", Now, "accountType", "ClientAccount", "accountId", driver.id, "code", "reset-same-id")
        PasswordReset.Cleanup(driver)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New PasswordReset(driverReset.code))
        ' The client-type code under the same id survives the driver's cleanup.
        Assert.Equal(driver.id, New PasswordReset("reset-same-id").accountId)
    End Sub

    <Fact>
    Public Sub RegistrationDocIsSavedLoadedAndDeleted()
        Dim contractId = NewContract("Registration Freight")
        Dim irp As New RegistrationDoc() With {.contractID = contractId, .typeId = 2, .expDate = #12/31/2025#, .notes = "IRP"}
        ' Save on a new document and Create both store a row; the second document is then checked
        ' to survive the first one's delete.
        irp.Save("amy")
        Dim ifta As New RegistrationDoc() With {.contractID = contractId, .typeId = 3, .expDate = #6/30/2026#, .notes = ""}
        ifta.Create("amy")

        Dim loaded As New RegistrationDoc(irp.id)
        Assert.Equal(#12/31/2025#, loaded.expDate)
        Assert.Equal(2, loaded.typeId)
        loaded.expDate = #12/31/2026#
        loaded.Update("bob")
        Assert.Equal(#12/31/2026#, New RegistrationDoc(irp.id).expDate)

        RegistrationDoc.Delete(irp.id)
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New RegistrationDoc(irp.id))
        ' StartsWith is used because an ArgumentOutOfRangeException message can carry a parameter
        ' suffix after the text.
        Assert.StartsWith("Cannot find specified registration document.", missing.Message)
        Assert.Equal(3, New RegistrationDoc(ifta.id).typeId)
        Dim bare As New RegistrationDoc() With {.contractID = contractId, .typeId = 3, .expDate = #1/31/2026#}
        bare.Create("amy")
        ' Notes left as Nothing come back as "".
        Assert.Equal("", New RegistrationDoc(bare.id).notes)
    End Sub

    <Fact>
    Public Sub RegistrationDocTypeIsListedAndGuardedWithEvents()
        Dim heard As New List(Of String)
        Dim onCreate As RegistrationDocType.DataEventing.CreationEventHandler = Sub(id, name) heard.Add("created " & name)
        Dim onUpdate As RegistrationDocType.DataEventing.UpdateEventHandler = Sub(id, name) heard.Add("updated " & name)
        Dim onDelete As RegistrationDocType.DataEventing.DeletionEventHandler = Sub(id) heard.Add("deleted " & id)
        AddHandler RegistrationDocType.DataEventing.Creation, onCreate
        AddHandler RegistrationDocType.DataEventing.Update, onUpdate
        AddHandler RegistrationDocType.DataEventing.Deletion, onDelete
        Try
            Dim irp As New RegistrationDocType() With {.name = "Doc IRP", .description = "apportioned"}
            irp.Create("amy")
            Dim ifta As New RegistrationDocType() With {.name = "Doc IFTA", .description = ""}
            ifta.Save("amy")
            Dim ids = RegistrationDocType.List().Select(Function(pair) pair.Key).ToList()
            ' "Doc IFTA" sorts before "Doc IRP" by name even though it was created second.
            Assert.True(ids.IndexOf(ifta.id) >= 0 AndAlso ids.IndexOf(ifta.id) < ids.IndexOf(irp.id))

            Dim doc As New RegistrationDoc() With {.contractID = 0, .typeId = irp.id, .expDate = #1/1/2030#, .notes = ""}
            doc.Save("amy")
            ' The type is in use by the document just saved, so Delete throws and the type stays,
            ' as the next line checks.
            Assert.Throws(Of InvalidOperationException)(Sub() irp.Delete())
            Assert.Equal("Doc IRP", New RegistrationDocType(irp.id).name)

            ifta.name = "Doc IFTA 2"
            ifta.Update("bob")
            Dim iftaId = ifta.id
            ifta.Delete()
            Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New RegistrationDocType(iftaId))
            Assert.Equal("typeId", missing.ParamName)
            ' The failed delete of the IRP type raised no Deletion event, and Save on a new type
            ' raised Creation.
            Assert.Equal({"created Doc IRP", "created Doc IFTA", "updated Doc IFTA 2", "deleted " & iftaId}, heard)
        Finally
            RemoveHandler RegistrationDocType.DataEventing.Creation, onCreate
            RemoveHandler RegistrationDocType.DataEventing.Update, onUpdate
            RemoveHandler RegistrationDocType.DataEventing.Deletion, onDelete
        End Try
        ' This runs after the handlers were removed, so nothing is recorded. A missing description
        ' comes back as "".
        Dim bare As New RegistrationDocType() With {.name = "Doc UCR"}
        bare.Create("amy")
        Assert.Equal("", New RegistrationDocType(bare.id).description)
    End Sub

    <Fact>
    Public Sub StateListIsSortedAndReadOnce()
        Dim add As Action(Of String) = Sub(code) Scalar("INSERT INTO [State] ([State]) VALUES (@code)", "code", code)
        add("ZT")
        add("ZA")
        Try
            Dim states = State.List()
            ' ZT was inserted before ZA but is listed after it.
            Assert.True(Array.IndexOf(states, "ZA") >= 0 AndAlso Array.IndexOf(states, "ZA") < Array.IndexOf(states, "ZT"))
            add("ZC")
            ' The second call returns the very same array, so the list is read once and ZC, added
            ' after that read, never appears.
            Assert.Same(states, State.List())
            Assert.DoesNotContain("ZC", State.List())
        Finally
            ' Other tests read every State row (task prices per state): take these out again.
            Scalar("DELETE FROM [State] WHERE [State] IN ('ZT', 'ZA', 'ZC')")
        End Try
    End Sub

    <Fact>
    Public Sub SupportServicesRequestIsStoredOnlyWhenTheCallerCommits()
        For Each commit In {True, False}
            Dim request As New SupportServicesRequest() With {.clientAccountId = 611501, .applicationId = 9, .requestorName = "Ann",
                                                               .requestorTitle = "Owner", .optionMVR = True}
            Using cn As New SqlConnection(Database.ConnectionString)
                cn.Open()
                Using tx = cn.BeginTransaction()
                    request.Submit(cn, tx)
                    ' The same request goes through twice, committed once and rolled back once.
                    If commit Then tx.Commit() Else tx.Rollback()
                End Using
            End Using
            ' The id is set on the object even when the transaction is rolled back, so only the
            ' stored row tells the two cases apart.
            Assert.True(request.id > 0)
            ' optionPSP was never set and must be stored as 0.
            Dim stored = Scalar("SELECT COUNT(*) FROM web_SupportServicesRequest WHERE ID=@id AND clientAccountId=611501 AND optionMVR=1 AND optionPSP=0", "id", request.id)
            Assert.Equal(If(commit, 1, 0), CInt(stored))
        Next
    End Sub

    <Fact>
    Public Sub VendorFeesAreReadWithMissingOnesAsNaN()
        InsertRow("Vendor", "ID", 611601, "Name", "Vendor Lab", "Type", "Clinic", "Type2", "Lab", "Fee", 25, "DrugOverageFee", 0)
        Dim fees = Vendor.ListPricesForVendor(611601)
        Assert.Equal(25.0, fees.DefaultFee)
        Assert.Equal(0.0, fees.DrugOverageFee)
        ' DrugCollectionFee was not given a value, and a missing fee reads as NaN rather than 0. A
        ' stored 0, as for DrugOverageFee, stays 0.
        Assert.True(Double.IsNaN(fees.DrugCollectionFee))
        Assert.Equal("Lab", fees.Type2)

        ' An unknown vendor gives NaN for every fee and Nothing for Type2 instead of throwing.
        Dim none = Vendor.ListPricesForVendor(611699)
        Assert.True(Double.IsNaN(none.DefaultFee))
        Assert.Null(none.Type2)
    End Sub

    <Fact>
    Public Sub ContractVendorsAreListedOnlyWithTheInHouseFlag()
        Dim contractId = NewContract("Vendor Freight")
        InsertRow("Vendor", "ID", 611611, "Name", "Vendor Clinic B", "Type", "Clinic")
        InsertRow("Vendor", "ID", 611612, "Name", "Vendor Clinic A", "Type", "clinic")
        InsertRow("Vendor", "ID", 611613, "Name", "Vendor MRO", "Type", "MRO")
        For Each vendorId In {611611, 611612, 611613}
            InsertRow("VendorClient", "VendorID", vendorId, "ContractID", contractId)
        Next
        Assert.False(CompanySettings.LoadCached().isOBDAVIO)
        ' With the in-house flag off, the list is empty even though the contract has clinic
        ' vendors.
        Assert.Empty(Vendor.ListForTypeForContract("Clinic", contractId))

        WithInHouseFlagOn(
            Sub()
                Dim clinics = Vendor.ListForTypeForContract("Clinic", contractId)
                ' "clinic" in lower case still matches "Clinic", and the results are in name
                ' order: A (611612) before B (611611). The MRO vendor is left out.
                Assert.Equal({611612, 611611}, clinics.Select(Function(pair) pair.Key))
                Assert.Equal("Vendor Clinic B", clinics(611611))
                ' Vendors linked to another contract are not listed.
                Assert.Empty(Vendor.ListForTypeForContract("Clinic", contractId + 1))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClientPermissionsAreListedByName()
        InsertRow("web_ClientPerms", "id", 611701, "name", "Perm view")
        InsertRow("web_ClientPerms", "id", 611702, "name", "Perm edit")
        Dim perms = WebClientPerms.ListAll()
        Dim keys = perms.Select(Function(pair) pair.Key).ToList()
        ' "Perm edit" is listed before "Perm view" although its id is higher.
        Assert.True(keys.IndexOf(611702) >= 0 AndAlso keys.IndexOf(611702) < keys.IndexOf(611701))
        Assert.Equal("Perm view", perms(611701))
    End Sub

    <Fact>
    Public Sub InvoiceIsDeletedAndItsRecordsUnlinked()
        InsertRow("Invoice", "ID", 611801)
        InsertRow("Invoice", "ID", 611802)
        InsertRow("InvoiceItems", "ID", 611811, "InvoiceID", 611801)
        InsertRow("InvoiceItems", "ID", 611812, "InvoiceID", 611801)
        InsertRow("InvoiceItems", "ID", 611813, "InvoiceID", 611802)
        ' InsertFilled takes a list of column names, then the pairs for the numeric links. The
        ' test row points at the invoice that gets deleted.
        Dim test = InsertFilled("DrugAlcoholTest", "DriverName SSN Notes Laboratory AdministeredBy Status Test1 Result1 Test2 Result2 Test3 Result3 " &
                                "Test4 Result4 Test5 Result5 Test6 Result6 EnteredBy EnteredDate EditedBy EditedDate TestDate DueDate",
                                "ContractID", 0, "DriverID", 0, "TestTypeID", 0, "InvoiceID", 611801)
        Dim task = Insert("CustomerContactTask", "InvoiceId", 611801, "Notes", "Audit")
        Dim otherTask = Insert("CustomerContactTask", "InvoiceId", 611802, "Notes", "Visit")

        Invoice.Delete(611801)
        ' Scalar returns the first value, so each of these checks holds only when a single
        ' matching row is left.
        Assert.Equal(611802, CInt(Scalar("SELECT ID FROM Invoice WHERE ID IN (611801, 611802)")))
        Assert.Equal(611813, CInt(Scalar("SELECT ID FROM InvoiceItems WHERE InvoiceID IN (611801, 611802)")))
        Assert.True(IsDBNull(Scalar("SELECT InvoiceID FROM DrugAlcoholTest WHERE ID=@id", "id", test)))
        ' The task linked to the deleted invoice stays but loses its InvoiceId, while the other
        ' invoice's task keeps its link.
        Assert.True(IsDBNull(Scalar("SELECT InvoiceId FROM CustomerContactTask WHERE ID=@id", "id", task)))
        Assert.Equal(611802, CInt(Scalar("SELECT InvoiceId FROM CustomerContactTask WHERE ID=@id", "id", otherTask)))
    End Sub
End Class
