''' <summary>
''' Drug and alcohol testing (DA1-DA4): test records, billing helpers, pick-lists and test types.
''' DrugSelectionTests holds DA5, the quarterly random selection.
''' </summary>
Public Class DrugTestingTests
    ''' <summary>
    ''' Eight hex characters from a new GUID, appended to names so that rows from different runs or
    ''' tests stay distinct and can be picked out by their suffix.
    ''' </summary>
    Friend Shared Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Only the name varies, because the tests below choose behaviour (pre-employment, alcohol,
    ''' drug or other, prefix) by type name alone; the row gets a blank description and contact task
    ''' type 0, and the new ID is returned.
    ''' </summary>
    Friend Shared Function NewTestType(name As String) As Integer
        Return Insert("DrugAlcoholTestType", "Name", name, "Description", "", "ContactTaskTypeID", 0,
                      "EnteredBy", "setup", "EnteredDate", Now, "EditedBy", "setup", "EditedDate", Now)
    End Function

    ''' <summary>Name/value pairs that set the given columns and both contact blocks to "".</summary>
    Private Shared Function Blanks(ParamArray names() As String) As Object()
        ' A cross join of two prefixes with nine suffixes gives 18 column names, from
        ' PrimaryContact (the empty suffix) and PrimaryContactPhone1 through SecondaryContactZip.
        Dim contacts = From p In {"PrimaryContact", "SecondaryContact"}, s In {"", "Phone1", "Phone2", "Fax", "Email", "Address", "City", "State", "Zip"} Select p & s
        ' Each name becomes a pair (name, "") and the pairs are flattened, so Blanks("City") gives
        ' 38 items: 19 names, each followed by "".
        Return names.Concat(contacts).SelectMany(Function(n) New Object() {n, ""}).ToArray()
    End Function

    ''' <summary>
    ''' Makes a new customer and then a service contract for it, returning the contract ID; profile,
    ''' status and DER email are the only contract fields a caller can vary.
    ''' </summary>
    Friend Shared Function NewContract(Optional profileId As Integer = 0, Optional status As String = "Active", Optional derEmail As String = "") As Integer
        ' The tagged name gives each contract its own customer, and every other text column of the
        ' customer is set to "" through Blanks.
        Dim customerId = Insert("Customer", New Object() {"Name", "Fleet " & Tag(), "EnteredDate", Now, "EditedDate", Now}.Concat(
            Blanks("Address1", "Address2", "City", "State", "Zip", "Phone1", "Phone2", "Fax", "Email", "Website", "Notes", "EnteredBy")).ToArray())
        ' The DER email stored here is the address the positive-result email test later counts in
        ' the sent-emails table.
        Return Insert("ServiceContract", New Object() {"CustomerID", customerId, "Status", status, "RandomDrugPoolProfileID", profileId, "DEREmail", derEmail,
            "EnteredDate", Now, "EditedDate", Now}.Concat(Blanks("EnteredBy", "DERName", "DERPhone")).ToArray())
    End Function

    ''' <summary>Inserts into a table whose ID is not an identity, with the next free ID, and returns it.</summary>
    Friend Shared Function InsertWithId(table As String, ParamArray nameValues() As Object) As Integer
        ' The new ID is one above the current maximum, so an empty table gives ISNULL(NULL, 0) + 1
        ' = 1.
        Dim id = CInt(Scalar("SELECT ISNULL(MAX(ID), 0) + 1 FROM " & table))
        ' Even positions hold column names, so ("ItemType", "x", "ItemID", 5) gives ItemType and
        ' ItemID; integer division drops an odd trailing item.
        Dim names = Enumerable.Range(0, nameValues.Length \ 2).Select(Function(i) CStr(nameValues(2 * i))).ToList()
        ' Each column is bound to a parameter named @column, and the ("ID", id) pair is appended
        ' to the values so that @ID is bound too.
        Scalar("INSERT INTO " & table & " (ID, " & String.Join(", ", names) & ") VALUES (@ID, " & String.Join(", ", names.Select(Function(n) "@" & n)) & ")",
               nameValues.Concat({"ID", id}).ToArray())
        Return id
    End Function

    ''' <summary>
    ''' Adds a driver to a contract; the SSN and PreQual values are what the pre-qualification
    ''' lookup test varies.
    ''' </summary>
    Friend Shared Function NewDriver(contractId As Integer, lastName As String, Optional firstName As String = "Pat", Optional ssn As String = Nothing,
                                     Optional cdl As Boolean = True, Optional terminated As Boolean = False, Optional preQual As Object = False,
                                     Optional hireDate As Date = #1/1/2020#) As Integer
        ' Without an SSN a random one from 555-01-1000 to 555-01-9998 is made; a preQual of
        ' Nothing is stored as NULL, while the default False is stored as false.
        Return Insert("Driver", "ContractID", contractId, "LastName", lastName, "FirstName", firstName, "MiddleName", "Q", "Suffix", "", "Email", "",
                      "SSN", If(ssn, "555-01-" & New Random().Next(1000, 9999)), "CDL", cdl, "Terminated", terminated, "PreQual", If(preQual, DBNull.Value),
                      "HireDate", hireDate, "Location", "Depot", "EnteredBy", "setup", "EnteredDate", Now, "EditedBy", "setup", "EditedDate", Now)
    End Function

    ''' <summary>
    ''' Vendor IDs are not identities, so InsertWithId assigns them; a missing alcohol fee is stored
    ''' as NULL.
    ''' </summary>
    Private Shared Function NewVendor(drugFee As Object, Optional alcoholFee As Object = Nothing) As Integer
        Return InsertWithId("Vendor", "Name", "Clinic " & Tag(), "DrugOverageFee", drugFee, "AlcoholOverageFee", If(alcoholFee, DBNull.Value))
    End Function

    ''' <summary>
    ''' The test is built but not saved; CCF and results start False, so a completed test is missing
    ''' both papers when it is created.
    ''' </summary>
    Private Shared Function NewTest(contractId As Integer, typeId As Integer, Optional completed As Boolean = True) As DrugAlcoholTest
        Return New DrugAlcoholTest With {.contractID = contractId, .testTypeID = typeId, .driverName = "Doe, John",
            .dlNumber = "D123", .dlState = "TX", .completed = completed, .ccf = False, .results = False}
    End Function

    ''' <summary>
    ''' Auto-raised issue items for one test, sorted so that assertions can compare them as an
    ''' ordered list.
    ''' </summary>
    Private Shared Function AutoItems(testId As Integer) As List(Of String)
        Return Rows("SELECT AUTO_Item FROM Issues WHERE Category='Drug & Alcohol Test' AND ItemID=@id ORDER BY AUTO_Item", "id", testId).
            Select(Function(r) CStr(r(0))).ToList()
    End Function

    ' DA1
    <Fact>
    Public Sub TestIsCreatedWithIssuesLoadedUpdatedAndDeleted()
        Connect()
        Dim contractId = NewContract()
        Dim typeId = NewTestType("Drug Test: Random")
        Dim test = NewTest(contractId, typeId)
        ' Create assigns test.id and raises the automatic issues checked next.
        test.Create("alice")

        Assert.True(test.id > 0)
        ' A completed test with neither CCF nor results gets exactly these two items.
        Assert.Equal({"Drug & Alcohol Test: No CCF", "Drug & Alcohol Test: No Test Results"}, AutoItems(test.id))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM Issues WHERE ItemID=@id AND ContractID=@c AND Status='Open' AND Priority='Medium' AND EnteredBy='AUTO SERVER'",
                                    "id", test.id, "c", contractId)))

        ' No invoice, lab, MRO, facility or DOT flag: stored as NULL, and the test still opens.
        Dim loaded As New DrugAlcoholTest(test.id)
        Assert.Equal("Drug Test: Random", loaded.testTypeName)
        Assert.Equal("alice", loaded.enteredBy)
        Assert.Equal("Doe, John", loaded.driverName)
        ' The due date is the last day of the current quarter: in May, ((5 - 1) \ 3) * 3 + 1 = 4,
        ' so 1 April plus three months less one day gives 30 June.
        Assert.Equal(New Date(Today.Year, ((Today.Month - 1) \ 3) * 3 + 1, 1).AddMonths(3).AddDays(-1), loaded.dueDate)
        ' An unset lab reads back as 0 and an unset DOT flag as Nothing.
        Assert.Equal(0, loaded.labId)
        Assert.Null(loaded.isDot)

        Dim labId = NewVendor(0.0)
        loaded.labId = labId
        loaded.isDot = True
        loaded.ccf = True
        loaded.Save("bob")
        Dim reloaded As New DrugAlcoholTest(test.id)
        Assert.Equal("bob", reloaded.editedBy)
        Assert.Equal(labId, reloaded.labId)
        Assert.True(reloaded.isDot)
        ' Saving with ccf now True still leaves two auto items, so Save neither adds nor closes
        ' issues.
        Assert.Equal(2, AutoItems(test.id).Count)

        DrugAlcoholTest.Delete(test.id)
        ' Once deleted, the test fails to open like any missing ID.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DrugAlcoholTest(test.id))

        ' No licence given: saved and reopened as "".
        Dim noLicence As New DrugAlcoholTest With {.contractID = contractId, .testTypeID = typeId, .driverName = "Doe, John"}
        ' Save on a test that was never created still inserts it and sets its id.
        noLicence.Save("alice")
        Assert.Equal({"", ""}, {New DrugAlcoholTest(noLicence.id).dlNumber, New DrugAlcoholTest(noLicence.id).dlState})
    End Sub

    <Fact>
    Public Sub IssuesAreRaisedOnlyForCompletedTestsMissingPapersOutsidePreEmployment()
        Connect()
        Dim contractId = NewContract()
        ' Both the "PreEmp" and the "Pre Employment" spellings count as pre-employment, so neither
        ' raises issues even though it is completed without papers.
        Dim preEmp = NewTest(contractId, NewTestType("Drug PreEmp"))
        preEmp.Create("alice")
        Dim preEmpSpaced = NewTest(contractId, NewTestType("Drug Pre Employment"))
        preEmpSpaced.Create("alice")
        ' A test that is not completed raises no issues, whatever papers it has.
        Dim pending = NewTest(contractId, NewTestType("Drug Test: Random"), completed:=False)
        pending.Create("alice")
        Dim withCcf = NewTest(contractId, NewTestType("Drug Test: Random"))
        withCcf.ccf = True
        ' With a CCF, only the missing-results item is raised.
        withCcf.Create("alice")

        Assert.Empty(AutoItems(preEmp.id))
        Assert.Empty(AutoItems(preEmpSpaced.id))
        Assert.Empty(AutoItems(pending.id))
        Assert.Equal({"Drug & Alcohol Test: No Test Results"}, AutoItems(withCcf.id))
    End Sub

    <Fact>
    Public Sub MissingTestOrTestTypeIsRefusedAndNothingIsKept()
        Connect()
        ' ID 999999 is assumed to be absent, and the exception names the testId parameter.
        Dim ex = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DrugAlcoholTest(999999))
        Assert.Equal("testId", ex.ParamName)

        Dim driver = "Nobody " & Tag()
        Dim test = NewTest(NewContract(), 999999)
        test.driverName = driver
        ' Create with an unknown test type throws before anything is kept: id stays 0 and no row
        ' carries the tagged driver name.
        Assert.Throws(Of ArgumentNullException)(Sub() test.Create("alice"))
        Assert.Equal(0, test.id)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM DrugAlcoholTest WHERE DriverName=@n", "n", driver)))
    End Sub

    <Fact>
    Public Sub PositiveResultIsEmailedToTheDerWhenTheSettingIsOn()
        Connect()
        Dim settings = CompanySettings.LoadCached()
        ' The settings object is changed in place, so its four email settings are saved here and
        ' restored in Finally.
        Dim saved = (settings.drugTestChangedSendEmail, settings.drugTestChangedEmailFromId, settings.drugTestChangedEmailSubject, settings.drugTestChangedEmailBody)
        Dim der = "der-" & Tag() & "@example.com"
        Dim test = NewTest(NewContract(derEmail:=der), NewTestType("Drug Test: Random"))
        test.driverName = "O'Neil, Pat"
        test.ssn = "123-45-6789"
        test.test1 = "Marijuana"
        test.result1 = "Negative"
        test.test2 = "Cocaine"
        test.result2 = "Negative"
        Dim emails = Function() CInt(Scalar("SELECT COUNT(*) FROM AutomationServer_EmailsSent WHERE EmailTo=@to", "to", der))
        Try
            settings.drugTestChangedSendEmail = False
            test.Create("alice")
            test.result1 = "Positive"
            test.Update("bob")
            ' With the setting off, a change to Positive sends nothing.
            Assert.Equal(0, emails())

            settings.drugTestChangedSendEmail = True
            settings.drugTestChangedEmailFromId = 77
            settings.drugTestChangedEmailSubject = "Positive result"
            ' The placeholders are filled for the positive test; the expected body below shows the
            ' apostrophe removed from the driver name.
            settings.drugTestChangedEmailBody = "#DRIVERNAME#|#SSN#|#TEST#|#RESULT#"
            test.result1 = "Negative"
            ' The result goes back to Negative first, so the next update is a change to Positive.
            test.Update("bob")
            test.result1 = "Positive"
            test.result2 = "Dilute"
            test.Update("bob")
            ' Only one email results, for the first test's Positive result; the second test's
            ' Dilute result sends nothing.
            Assert.Equal(1, emails())
            ' The email is stored with EmailSent 0 and the configured sender ID and subject.
            Assert.Equal("ONeil, Pat|123-45-6789|Marijuana|Positive",
                         CStr(Scalar("SELECT EmailBody FROM AutomationServer_EmailsSent WHERE EmailTo=@to AND EmailFromId=77 AND EmailSubject='Positive result' AND EmailSent=0", "to", der)))

            test.result1 = "Negative"
            test.Update("bob")
            ' A change away from Positive sends no further email.
            Assert.Equal(1, emails())
        Finally
            settings.drugTestChangedSendEmail = saved.Item1
            settings.drugTestChangedEmailFromId = saved.Item2
            settings.drugTestChangedEmailSubject = saved.Item3
            settings.drugTestChangedEmailBody = saved.Item4
        End Try
    End Sub

    ' DA2
    <Fact>
    Public Sub BillingHelpersGiveFeeNoteBilledStatePreQualAndPrefix()
        Connect()
        Dim contractId = NewContract()
        Dim clinic = NewVendor(25.0)
        Dim lab = NewVendor(40.0)
        ' Contract-level entries give the clinic a fee of 15 and the lab a NULL fee, and their
        ' notes make up the fee note asserted below.
        Scalar("INSERT INTO VendorClient (ContractID, VendorID, Notes, OverageFee) VALUES (@c, @v, 'Clinic A', 15)", "c", contractId, "v", clinic)
        Scalar("INSERT INTO VendorClient (ContractID, VendorID, Notes, OverageFee) VALUES (@c, @v, 'Lab B', NULL)", "c", contractId, "v", lab)
        ' This SSN has nine digits, and the test stores only characters 3 to 7 of it, so the
        ' lookup matches drivers whose SSN contains that fragment.
        Dim ssn = "9" & New Random().Next(10000000, 99999999).ToString()
        Dim otherContract = NewContract()
        ' All three drivers on the other contract contain the fragment, but only the two with
        ' PreQual True are reported.
        NewDriver(otherContract, "Doe", "Jane", ssn, preQual:=True)
        NewDriver(otherContract, "Roe", "Rick", ssn & "0", preQual:=True)
        NewDriver(otherContract, "Poe", "Pam", ssn & "1", preQual:=False)

        Dim test = NewTest(contractId, NewTestType("Drug Test: Random"), completed:=False)
        test.collectionFacilityID = clinic
        test.labId = lab
        test.ssn = ssn.Substring(2, 5)
        test.Create("alice")

        ' The fee is the clinic vendor's own drug fee of 25, not the contract's 15, and the note
        ' joins each vendor's contract note with " / ".
        Assert.Equal(25.0, test.defaultOverageFee)
        Assert.Equal(" / Clinic A / Lab B", test.defaultOverageFeeNote)
        Assert.False(test.hasBeenBilled)
        ' For the type "Drug Test: Random" the prefix is "Drug".
        Assert.Equal("Drug", test.testTypePrefix)
        ' driverPreQual puts one match on each line; the lines are sorted so the assertion does
        ' not depend on their order.
        Dim found = test.driverPreQual.Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries).ToList()
        found.Sort()
        Assert.Equal({"Driver found on contract " & otherContract & " for Doe, Jane", "Driver found on contract " & otherContract & " for Roe, Rick"}, found)
        ' A pre-qualified driver with the blank-formatted SSN "   -  -" is added, yet an empty or
        ' blank-formatted test SSN still matches no one.
        NewDriver(otherContract, "Moe", "Max", "   -  -", preQual:=True)
        For Each blank In {"", "   -  -"}
            test.ssn = blank
            Assert.Equal("", test.driverPreQual)
        Next

        ' An invoice item of this type that points at the test marks it billed, after which the
        ' default fee is 0 and the note is "".
        InsertWithId("InvoiceItems", "ItemType", "3rd Party Collection Overage", "ItemID", test.id)
        Dim billed As New DrugAlcoholTest(test.id)
        Assert.True(billed.hasBeenBilled)
        Assert.Equal(0.0, billed.defaultOverageFee)
        Assert.Equal("", billed.defaultOverageFeeNote)
    End Sub

    <Fact>
    Public Sub OverageFeeFollowsTheTestKindAndFallsBackToTheContractFee()
        Connect()
        Dim contractId = NewContract()
        ' This clinic has a drug fee of 25 and an alcohol fee of 30, and plainClinic has neither.
        Dim clinic = NewVendor(25.0, 30.0)
        Dim plainClinic = NewVendor(DBNull.Value)
        Dim mro = NewVendor(50.0)
        Scalar("INSERT INTO VendorClient (ContractID, VendorID, Notes, OverageFee) VALUES (@c, @v, 'Clinic A', 15)", "c", contractId, "v", clinic)
        Scalar("INSERT INTO VendorClient (ContractID, VendorID, Notes, OverageFee) VALUES (@c, @v, 'Clinic P', 12)", "c", contractId, "v", plainClinic)
        Scalar("INSERT INTO VendorClient (ContractID, VendorID, Notes, OverageFee) VALUES (@c, @v, 'MRO M', 99)", "c", contractId, "v", mro)

        Dim alcohol = NewTest(contractId, NewTestType("Alcohol Test: Breath"), completed:=False)
        alcohol.collectionFacilityID = clinic
        alcohol.mroId = mro
        alcohol.Create("alice")
        ' An alcohol test takes the clinic's alcohol fee of 30.
        Assert.Equal(30.0, alcohol.defaultOverageFee)
        Assert.Equal(" / Clinic A / MRO M", alcohol.defaultOverageFeeNote)

        alcohol.collectionFacilityID = plainClinic
        ' With no vendor fee, the contract fee for that vendor (12) is used; the new facility
        ' takes effect without a save.
        Assert.Equal(12.0, alcohol.defaultOverageFee)
        Assert.Equal(" / Clinic P / MRO M", alcohol.defaultOverageFeeNote)

        Dim other = NewTest(contractId, NewTestType("Physical exam"), completed:=False)
        other.collectionFacilityID = clinic
        other.Create("alice")
        ' A type that is neither alcohol nor drug gets the contract fee of 15, even though the
        ' clinic has its own fees.
        Assert.Equal(15.0, other.defaultOverageFee)
        ' An item of type Out of Network Collection Fee also counts as billing.
        InsertWithId("InvoiceItems", "ItemType", "Out of Network Collection Fee", "ItemID", other.id)
        Assert.True(New DrugAlcoholTest(other.id).hasBeenBilled)
    End Sub

    ' DA3
    <Fact>
    Public Sub ResultNameAndStatusListsAreSortedByName()
        Connect()
        Dim t = Tag()
        ' Lower-case "negative" is expected between Dilute and Positive, so the order is not a
        ' case-sensitive ordinal sort.
        For Each name In {"Positive " & t, "negative " & t, "Dilute " & t}
            Scalar("INSERT INTO DrugAlcoholTestResultName (Name) VALUES (@n)", "n", name)
        Next
        For Each name In {"Completed " & t, "Awaiting Test " & t}
            Scalar("INSERT INTO DrugAlcoholTestStatus (Name) VALUES (@n)", "n", name)
        Next

        ' Filtering on the tag suffix leaves out rows from other runs.
        Assert.Equal({"Dilute " & t, "negative " & t, "Positive " & t}, DrugAlcoholTestResultName.List().Where(Function(n) n.EndsWith(t)))
        Assert.Equal({"Awaiting Test " & t, "Completed " & t}, DrugAlcoholTestStatus.List().Where(Function(n) n.EndsWith(t)))
    End Sub

    ' DA4
    <Fact>
    Public Sub TestTypeIsCreatedListedUpdatedAndDeletedWithEvents()
        Connect()
        Dim events As New List(Of String)
        ' The handlers are kept in variables so that Finally can remove them from the shared
        ' events and later tests are not recorded.
        Dim onCreate As DrugAlcoholTestType.DataEventing.CreationEventHandler = Sub(i, n) events.Add("create " & i & " " & n)
        Dim onUpdate As DrugAlcoholTestType.DataEventing.UpdateEventHandler = Sub(i, n) events.Add("update " & i & " " & n)
        Dim onDelete As DrugAlcoholTestType.DataEventing.DeletionEventHandler = Sub(i) events.Add("delete " & i)
        AddHandler DrugAlcoholTestType.DataEventing.Creation, onCreate
        AddHandler DrugAlcoholTestType.DataEventing.Update, onUpdate
        AddHandler DrugAlcoholTestType.DataEventing.Deletion, onDelete
        Try
            Dim type As New DrugAlcoholTestType With {.name = "Drug Test: Random", .description = "DOT random", .contactTaskTypeId = 2}
            type.Create("alice")
            Dim id = type.id
            Assert.True(id > 0)
            Dim loaded As New DrugAlcoholTestType(id)
            Assert.Equal("DOT random", loaded.description)
            Assert.Equal(2, loaded.contactTaskTypeId)
            Assert.Equal("alice", loaded.enteredBy)
            Assert.Equal("Drug Test: Random", DrugAlcoholTestType.List()(id))
            ' ListDrug gives the short name, the text after "Drug Test: ".
            Assert.Equal("Random", DrugAlcoholTestType.ListDrug()(id))

            loaded.name = "Drug Test: Follow-up"
            loaded.Save("bob")
            Dim reloaded As New DrugAlcoholTestType(id)
            Assert.Equal("Drug Test: Follow-up", reloaded.name)
            Assert.Equal("bob", reloaded.editedBy)

            ' Delete sets id to 0 and raises the deletion event, and the three events arrive in
            ' call order.
            reloaded.Delete()
            Assert.Equal(0, reloaded.id)
            Assert.False(DrugAlcoholTestType.List().ContainsKey(id))
            Assert.Equal({"create " & id & " Drug Test: Random", "update " & id & " Drug Test: Follow-up", "delete " & id}, events)
        Finally
            RemoveHandler DrugAlcoholTestType.DataEventing.Creation, onCreate
            RemoveHandler DrugAlcoholTestType.DataEventing.Update, onUpdate
            RemoveHandler DrugAlcoholTestType.DataEventing.Deletion, onDelete
        End Try
    End Sub

    <Fact>
    Public Sub TypeListsSplitAlcoholDrugAndOtherWithShortNames()
        Connect()
        Dim breath = NewTestType("Alcohol Test: Breath")
        ' The two spaces after the colon are trimmed from the short name.
        Dim urine = NewTestType("Drug Test:  Urine 5 panel")
        Dim physical = NewTestType("Physical")
        Dim returnToDuty = NewTestType("Return to duty")

        Dim alcohol = DrugAlcoholTestType.ListAlcohol()
        Dim drug = DrugAlcoholTestType.ListDrug()
        Dim other = DrugAlcoholTestType.ListOther()
        Assert.Equal("Breath", alcohol(breath))
        Assert.Equal("Urine 5 panel", drug(urine))
        ' Other types have short names that can be empty, as for Physical, or only part of the
        ' name, as with duty from Return to duty.
        Assert.Equal("", other(physical))
        Assert.Equal("duty", other(returnToDuty))
        ' Each type appears only in its own list.
        Assert.False(drug.ContainsKey(breath) OrElse other.ContainsKey(breath) OrElse alcohol.ContainsKey(urine) OrElse alcohol.ContainsKey(physical))
    End Sub

    <Fact>
    Public Sub TypeInUseOrMissingIsRefusedAndCreateAlwaysInserts()
        Connect()
        Dim type As New DrugAlcoholTestType With {.name = "Drug Test: Post-accident", .description = "", .contactTaskTypeId = 0}
        type.Create("alice")
        ' One saved test that uses the type is enough to put it in use.
        NewTest(NewContract(), type.id, completed:=False).Create("alice")

        ' Delete refuses with this message and the row is kept.
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() type.Delete())
        Assert.Equal("This item is used in at least one record. It cannot be deleted.", ex.Message)
        Assert.Equal("Drug Test: Post-accident", New DrugAlcoholTestType(type.id).name)

        Dim firstId = type.id
        ' Create on an object that already has an id inserts a second row and does not update the
        ' first.
        type.Create("alice")
        Assert.NotEqual(firstId, type.id)
        Assert.Equal("Drug Test: Post-accident", New DrugAlcoholTestType(firstId).name)

        ' A missing type ID is refused, and the exception names the typeId parameter.
        Assert.Equal("typeId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DrugAlcoholTestType(999999)).ParamName)
    End Sub
End Class
