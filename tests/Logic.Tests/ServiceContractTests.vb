''' <summary>
''' Rows and objects the service-contract tests put in the stand-in database. Every name carries a
''' fresh tag, so a test finds its own rows among those of other tests.
''' </summary>
Public MustInherit Class ServiceContractTestBase
    ''' <summary>
    ''' Each test starts signed in as user 1, and the listing tests read the lists seen under that
    ''' sign-in as the full view before they call SignIn with the "Staff" role for the narrower one.
    ''' </summary>
    Protected Sub New()
        SignIn(1)
    End Sub

    ' The columns each table needs filled (NOT NULL in the schema, or cast plainly by the loader):
    ' "#" marks a number (0); names ending in Date, Time or Due get a date, in By "seed", others "".
    Private Shared ReadOnly Required As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"ServiceContract", "#CustomerID ContractDate #BillPeriodID #ContractManagerID BillTo Address1 Address2 City State Zip " &
            "Phone1 Phone2 Fax Email PrimaryContact PrimaryContactPhone1 PrimaryContactPhone2 PrimaryContactFax PrimaryContactEmail " &
            "PrimaryContactAddress PrimaryContactCity PrimaryContactState PrimaryContactZip SecondaryContact SecondaryContactPhone1 " &
            "SecondaryContactPhone2 SecondaryContactFax SecondaryContactEmail SecondaryContactAddress SecondaryContactCity " &
            "SecondaryContactState SecondaryContactZip Status DERName DERPhone DEREmail EnteredBy EnteredDate EditedBy EditedDate"},
        {"Customer", "Address1 Address2 City State Zip Phone1 Phone2 Fax Email Website PrimaryContact PrimaryContactPhone1 " &
            "PrimaryContactPhone2 PrimaryContactFax PrimaryContactEmail PrimaryContactAddress PrimaryContactCity PrimaryContactState " &
            "PrimaryContactZip SecondaryContact SecondaryContactPhone1 SecondaryContactPhone2 SecondaryContactFax SecondaryContactEmail " &
            "SecondaryContactAddress SecondaryContactCity SecondaryContactState SecondaryContactZip DOTNumber Notes " &
            "#InActive #IFTAApplicable #HASMAT #PassengerCarrier EnteredBy EnteredDate EditedBy EditedDate"},
        {"Driver", "FirstName MiddleName LastName Suffix Email SSN HireDate EnteredBy EnteredDate EditedBy EditedDate"},
        {"Vehicle", "Unit UnitYear Make Model VIN #GVWR PAIDue TagNumber TireSize #TypeID Location NotInServiceDate Notes " &
            "EnteredBy EnteredDate EditedBy EditedDate"},
        {"VehicleType", "Name Description EnteredBy EnteredDate EditedBy EditedDate"},
        {"CustomerContact", "#EmployeeID StartTime EndTime #TravelTime #ContactTypeID ShortDescription Description Location Status " &
            "EnteredBy EnteredDate EditedBy EditedDate"},
        {"ContractLoad", "#ContractLoad #ContractOverNight EnteredBy EnteredDate EditedBy EditedDate"}}
    ' Tables whose ID is no identity: the test gives the next free one.
    Private Shared ReadOnly NumberedByHand As String() = {"Employee", "ServiceContractBillPeriod", "ServiceContractStatus", "DocumentsNew", "Invoice", "InvoiceItems"}

    ''' <summary>
    ''' Eight hex digits from a new GUID ("N" format has no hyphens), put into names and emails so a
    ''' test can pick its own rows out of the shared tables with LIKE patterns or with the ids it
    ''' keeps.
    ''' </summary>
    Protected Shared Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Inserts a row with the required columns filled and the given pairs over them; returns its ID.</summary>
    Protected Shared Function Seed(table As String, ParamArray nameValues() As Object) As Integer
        ' Keys ignore case, so a caller's "contractId" replaces a default "ContractID" instead of
        ' adding a second column of the same name.
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim spec As String = Nothing
        ' A table missing from Required gets no defaults: the empty spec splits into no entries
        ' because of RemoveEmptyEntries.
        If Not Required.TryGetValue(table, spec) Then spec = ""
        For Each c In spec.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim name = c.TrimStart("#"c)
            ' The "#" test comes first, then the name endings. For Vehicle, "#GVWR" gives GVWR =
            ' 0, "PAIDue" gets 2 January 2024, "EnteredBy" gets "seed" and "Make" gets "".
            values(name) = If(c.StartsWith("#"), 0, If({"Date", "Time", "Due"}.Any(Function(e) name.EndsWith(e)), CObj(#1/2/2024#), If(name.EndsWith("By"), "seed", "")))
        Next
        ' The pairs are read two at a time, name then value, and written over the defaults, so a
        ' later duplicate name wins. An odd count makes nameValues(i + 1) run past the end.
        For i = 0 To nameValues.Length - 1 Step 2 : values(CStr(nameValues(i))) = nameValues(i + 1) : Next
        ' For these tables the ID is MAX(ID) + 1, or 1 on an empty table because of ISNULL. It
        ' replaces any ID the caller passed.
        If NumberedByHand.Contains(table) Then values("ID") = CInt(Scalar("SELECT ISNULL(MAX(ID), 0) + 1 FROM " & table))
        ' The dictionary is flattened back into alternating name and value entries, the form
        ' Insert and Put take.
        Dim pairs = values.SelectMany(Function(p) New Object() {p.Key, p.Value}).ToArray()
        ' Without an ID the row goes through Insert and its return value is used as the ID. With a
        ' hand-given ID, Put writes the row and the known ID is returned.
        If Not values.ContainsKey("ID") Then Return Insert(table, pairs)
        Put(table, pairs)
        Return CInt(values("ID"))
    End Function

    Protected Shared Function SeedCustomer(name As String, ParamArray extra() As Object) As Integer
        ' Name comes first, so an extra "Name" pair overrides it through Seed's last-wins rule.
        Return Seed("Customer", New Object() {"Name", name}.Concat(extra).ToArray())
    End Function

    ''' <summary>An active contract row with every column _Load needs; extra pairs override them.</summary>
    Protected Shared Function SeedContract(customerId As Integer, ParamArray extra() As Object) As Integer
        ' The extras come after the defaults, so a pair such as "Status", "Inactive" replaces
        ' "Active", as the ended contracts in the listing tests do.
        Return Seed("ServiceContract", New Object() {"CustomerID", customerId, "Status", "Active"}.Concat(extra).ToArray())
    End Function

    Protected Shared Function SeedEmployee(last As String, first As String, email As String) As Integer
        ' Employee has no entry in Required, so only these three columns and the hand-numbered ID
        ' are written.
        Return Seed("Employee", "LastName", last, "FirstName", first, "Email", email)
    End Function

    ''' <summary>Inserts a row into a table without an identity column (link tables).</summary>
    Protected Shared Sub Put(table As String, ParamArray nameValues() As Object)
        ' The column names are the even-indexed entries, and each becomes a parameter of the same
        ' name. ("T", "A", 1, "B", 2) gives INSERT INTO T (A, B) VALUES (@A, @B), with the whole
        ' pair array passed to Scalar for the values. The integer division drops an unpaired
        ' trailing name.
        Dim names = Enumerable.Range(0, nameValues.Length \ 2).Select(Function(i) CStr(nameValues(2 * i))).ToList()
        Scalar("INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" &
            String.Join(", ", names.Select(Function(n) "@" & n)) & ")", nameValues)
    End Sub

    ''' <summary>The first row of a query as its values joined by "|".</summary>
    Protected Shared Function Row(sql As String, ParamArray nameValues() As Object) As String
        ' First() throws when the query returns no rows. The save tests compare the joined text,
        ' such as "tester|tester|42", in one assertion.
        Return String.Join("|", Rows(sql, nameValues).First())
    End Function

    Protected Shared Function Ids(sql As String, ParamArray nameValues() As Object) As List(Of Integer)
        ' Only the first column of each row is kept, converted with CInt.
        Return Rows(sql, nameValues).Select(Function(r) CInt(r(0))).ToList()
    End Function

    ''' <summary>
    ''' Fills what a caller's form fills before saving: String properties still Nothing become "" and
    ''' Date properties never set become NullDate.
    ''' </summary>
    Protected Shared Function Blank(Of T)(item As T) As T
        ' Reflection runs over the public properties of the static type T. Read-only properties
        ' and indexed ones are skipped, because SetValue cannot write the first and GetValue needs
        ' index arguments for the second.
        For Each p In GetType(T).GetProperties()
            If Not p.CanWrite OrElse p.GetIndexParameters().Length > 0 Then Continue For
            If p.PropertyType Is GetType(String) AndAlso p.GetValue(item) Is Nothing Then p.SetValue(item, "")
            ' Date.MinValue is what an unset Date holds. The create-with-unset-date test shows
            ' that leaving it makes Save throw SqlTypeException, so every Date is moved to
            ' NullDate here.
            If p.PropertyType Is GetType(Date) AndAlso CDate(p.GetValue(item)) = Date.MinValue Then p.SetValue(item, NullDate)
        Next
        Return item
    End Function

    Protected Shared Function NewContract(customerId As Integer) As ServiceContract
        ' Only the customer is set; Blank fills every other writable String and Date, so a bare
        ' object can be saved.
        Return Blank(New ServiceContract With {.customerID = customerId})
    End Function

    ''' <summary>
    ''' Hands Save the caller's connection and transaction. With commit False the transaction is
    ''' disposed without Commit, which rolls back everything written inside work.
    ''' </summary>
    Protected Shared Sub InTransaction(work As Action(Of SqlConnection, SqlTransaction), Optional commit As Boolean = True)
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Using tx = cn.BeginTransaction()
                work(cn, tx)
                If commit Then tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' EmailSubject must match exactly while EmailBody goes through LIKE, so callers pass "%" where
    ''' they want a partial match. Sorting by EmailTo gives a stable order for comparisons.
    ''' </summary>
    Protected Shared Function Mails(subject As String, bodyLike As String) As List(Of Object())
        Return Rows("SELECT EmailTo, EmailBody, EmailSent FROM AutomationServer_EmailsSent WHERE EmailSubject=@s AND EmailBody LIKE @b ORDER BY EmailTo",
            "s", subject, "b", bodyLike)
    End Function
End Class

''' <summary>
''' The lists read here cover every row in the database, so each test keeps its own ids and compares
''' only those, in the list's order, through KeysAmong.
''' </summary>
Public Class ServiceContractTests
    Inherits ServiceContractTestBase

    ' SC1
    <Fact>
    Public Sub ListActiveShowsAdminsEveryActiveContractAndOthersTheirOwn()
        Dim t = Tag()
        Dim userId = SeedEmployee("Pick", "Sam", "sam" & t & "@x.test")
        Dim beta = SeedContract(SeedCustomer("Beta " & t), "ContractManagerID", userId)
        Dim alpha = SeedContract(SeedCustomer("Alpha " & t))
        Put("ServiceContractSpecialist", "ServiceContractID", alpha, "EmployeeID", userId)
        Dim gamma = SeedContract(SeedCustomer("Gamma " & t))
        Dim ended = SeedContract(SeedCustomer("Ended " & t), "Status", "Inactive", "ContractManagerID", userId)
        Dim owned = SeedContract(SeedCustomer("Owned " & t, "OwnerContractId", alpha), "ContractManagerID", userId)
        ' The ids of this test's contracts. The shared lists are narrowed to them so rows from
        ' other tests do not count.
        Dim mine = {alpha, beta, gamma, ended, owned}
        Dim admin = ServiceContract.ListActive().Where(Function(p) mine.Contains(p.Key)).ToList()
        ' The full view returns only active contracts, in customer-name order (Alpha, Beta, Gamma)
        ' rather than insert order. The Inactive one is left out, and so is the one whose customer
        ' has an OwnerContractId.
        Assert.Equal({alpha, beta, gamma}, admin.Select(Function(p) p.Key))
        ' The display text is the customer name, " - ", and the contract id.
        Assert.Equal("Alpha " & t & " - " & alpha, admin(0).Value)
        Dim dpq = SeedContract(SeedCustomer("Dpq " & t), "ContractManagerID", userId, "UsesDPQ", True)
        Dim withDpq = mine.Append(dpq)
        ' The contract flagged UsesDPQ is left out of the not-DPQ list, while the other results
        ' match the plain active list.
        Assert.Equal({alpha, beta, gamma}, ServiceContract.ListActiveNotDPQ().KeysAmong(withDpq))

        SignIn(userId, "Staff")
        ' A staff user sees only contracts where they are the manager (beta, dpq) or a listed
        ' specialist (alpha). Gamma drops out, and the ended and owned ones stay out even though
        ' this user manages them.
        Assert.Equal({alpha, beta, dpq}, ServiceContract.ListActive().KeysAmong(withDpq))
        Assert.Equal({alpha, beta}, ServiceContract.ListActiveNotDPQ().KeysAmong(withDpq))
    End Sub

    <Fact>
    Public Sub ListAllKeepsEndedContractsAndAgenciesNeedTheFlag()
        Dim t = Tag()
        Dim manager = SeedEmployee("List", "Lou", "lou" & t & "@x.test")
        Dim agency = SeedContract(SeedCustomer("Ann " & t), "IsEmploymentAgency", True)
        Dim plain = SeedContract(SeedCustomer("Bob " & t))
        Dim ended = SeedContract(SeedCustomer("Cal " & t), "Status", "Inactive", "ContractManagerID", manager)
        Dim owned = SeedContract(SeedCustomer("Dee " & t, "OwnerContractId", agency), "IsEmploymentAgency", True, "ContractManagerID", manager)
        Dim mine = {agency, plain, ended, owned}
        ' ListAll keeps the Inactive contract but still leaves out the one whose customer has an
        ' owner contract.
        Assert.Equal({agency, plain, ended}, ServiceContract.ListAll().KeysAmong(mine))
        ' Only the flagged, active, unowned contract is an agency here. The owned contract carries
        ' the flag and is still left out.
        Assert.Equal({agency}, ServiceContract.ListActiveAgencies().KeysAmong(mine))
        SignIn(manager, "Staff")
        ' The manager of both the ended and the owned contract sees only the ended one.
        Assert.Equal({ended}, ServiceContract.ListAll().KeysAmong(mine))
    End Sub

    ' SC2
    <Fact>
    Public Sub EmailLookupsReadOneContract()
        Dim id = SeedContract(SeedCustomer("Eve " & Tag()), "DEREmail", "der@x.test", "PrimaryContactEmail", "pc@x.test",
            "ApplicationSubmissionEmail", DBNull.Value)
        Assert.Equal("der@x.test", ServiceContract.GetDEREmailForId(id))
        Assert.Equal("pc@x.test", ServiceContract.GetPrimaryContactEmailForId(id))
        ' A NULL column reads back as "" here.
        Assert.Equal("", ServiceContract.GetApplicationSubmissionEmailForId(id))
        ' A negative id matches no row, and the lookup gives Nothing rather than throwing.
        Assert.Null(ServiceContract.GetDEREmailForId(-id))
    End Sub

    ' SC3
    <Fact>
    Public Sub LoadReadsTheRowTheCustomerNoticeAndTheLazyLists()
        Dim t = Tag()
        Dim id = SeedContract(SeedCustomer("Acme " & t, "Notification", "Call first", "NotificationActive", True), "BillTo", "Acme AP")
        ' Three documents, reviewed NULL, False and True. DocsToBeSorted is expected to count the
        ' first two.
        For Each reviewed In {DBNull.Value, CObj(False), CObj(True)}
            Seed("DocumentsNew", "ContractID", id, "DocReviewed", reviewed)
        Next
        Put("ServiceContractSpecialist", "ServiceContractID", id, "EmployeeID", 9)
        Put("ServiceContractSpecialist", "ServiceContractID", id, "EmployeeID", 5)
        Put("ContractServiceMap", "ServiceContractID", id, "ServiceItemID", 2, "EditedBy", "amy", "EditedDate", #1/2/2024#, "Checked", True)
        Put("ServiceContractCommoditiesHauled", "ServiceContractID", id, "CommodityHauledId", 3, "CommodityHauledText", "Steel")
        Put("ContractAgencyMap", "contractId", id, "agencyId", 10)
        Put("ContractProfileMap", "contractId", id, "profileId", 4)

        Dim sc As New ServiceContract(id)
        ' The count is compared as the Long 2L. Object elements are compared with Equals, so an
        ' Integer 2 would not match.
        Assert.Equal({CObj(id), "Acme AP", "Acme " & t, "Call first", True, 2L},
                     {CObj(sc.id), sc.billTo, sc.customer.name, sc.ClientNotification, sc.ClientNotificationActive, sc.DocsToBeSorted})
        ' The specialists were put in as 9 then 5. They are sorted here because the load order is
        ' not asserted.
        Assert.Equal({5, 9}, sc.specialistIds.OrderBy(Function(i) i))
        Dim item = Assert.Single(sc.serviceItems)
        Assert.Equal({CObj(2), "amy", #1/2/2024#, True}, {CObj(item.id), item.EditedBy, CDate(item.EditedDate), item.Checked})
        ' The list may hold other commodities, so only key 3 is picked out.
        Assert.Equal("Steel", Assert.Single(sc.commoditiesHauled.Where(Function(p) p.Key = 3)).Value)
        Assert.Equal({10}, sc.assignedAgencyIds)
        Assert.Equal({4}, sc.randomDrugPoolProfileIds)
    End Sub

    <Fact>
    Public Sub LoadingAnUnknownIdThrows()
        Dim ex = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ServiceContract(-1))
        Assert.Equal("contractId", ex.ParamName)
    End Sub

    <Fact>
    Public Sub MissingGrossRevenueLoadsAsNoValueAndSavesAgain()
        Dim id = SeedContract(SeedCustomer("Rev " & Tag()), "GrossRevenue", DBNull.Value)
        Dim sc As New ServiceContract(id)
        ' A NULL GrossRevenue loads as a Nullable with no value rather than 0.
        Assert.False(sc.grossRevenue.HasValue)
        sc.Save("tester")
        ' Saving an empty value writes NULL back rather than 0.
        Assert.IsType(Of DBNull)(Scalar("SELECT GrossRevenue FROM ServiceContract WHERE ID=@id", "id", id))
        sc.grossRevenue = 1234.5
        sc.Save("tester")
        Assert.Equal(1234.5, New ServiceContract(id).grossRevenue.Value)
    End Sub

    ' SC4
    <Fact>
    Public Sub SaveCreatesTheContractItsListsAndTheNewContractEmails()
        Dim t = Tag()
        Dim name = "Acme " & t
        Dim manager = SeedEmployee("Doe", "Jane", "jane" & t & "@x.test")
        Dim sc = NewContract(SeedCustomer(name))
        sc.contractManagerID = manager
        sc.specialistIds = New List(Of Integer) From {5, 9}
        sc.randomDrugPoolProfileIds = New List(Of Integer) From {4}
        sc.Save("tester")

        Assert.True(sc.id > 0)
        ' On create, both EnteredBy and EditedBy take the user name given to Save.
        Assert.Equal($"tester|tester|{manager}", Row("SELECT EnteredBy, EditedBy, ContractManagerID FROM ServiceContract WHERE ID=@id", "id", sc.id))
        Assert.Equal({5, 9}, Ids("SELECT EmployeeID FROM ServiceContractSpecialist WHERE ServiceContractID=@id ORDER BY EmployeeID", "id", sc.id))
        Assert.Equal({4}, Ids("SELECT profileId FROM ContractProfileMap WHERE contractId=@id", "id", sc.id))
        ' The pattern has no wildcard, so the body must be exactly these two lines.
        Dim queued = Mails("New Contract Entry", "Client: " & name & vbCrLf & "Contract ID: " & sc.id & vbCrLf)
        ' One notice goes to the contract manager and one to the configured emailNewContract
        ' address. Both sides are sorted because the queue order does not matter.
        Assert.Equal({"jane" & t & "@x.test", Global.Logic.My.MySettings.Default.emailNewContract}.OrderBy(Function(s) s),
                     queued.Select(Function(m) CStr(m(0))).OrderBy(Function(s) s))
        ' The mails are only queued; EmailSent stays false.
        Assert.All(queued, Sub(m) Assert.False(CBool(m(2))))
    End Sub

    <Fact>
    Public Sub FailedCreateRollsBackAndLeavesTheObjectUnsaved()
        Dim name = "Nix " & Tag()
        Dim customer = SeedCustomer(name)
        Dim sc = NewContract(customer)
        ' A service item without EditedBy fails at the server after the contract row was inserted.
        sc.serviceItems = New List(Of ServiceContract.ServiceItemData) From {
            New ServiceContract.ServiceItemData With {.id = 2, .EditedDate = CStr(#1/2/2024#)}}
        ' The server rejects the service item only after the contract row was inserted, so this
        ' checks that the whole create is undone.
        Assert.ThrowsAny(Of SqlException)(Sub() sc.Save("tester"))
        ' A failed create leaves id at 0, so the next Save creates again instead of updating a row
        ' that does not exist.
        Assert.Equal(0, sc.id)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM ServiceContract WHERE CustomerID=@c", "c", customer)))
        ' No new-contract notice is queued for the rolled-back row.
        Assert.Empty(Mails("New Contract Entry", "Client: " & name & "%"))

        ' The same object is saved again after the bad item is replaced, and exactly one row
        ' results.
        sc.serviceItems(0) = New ServiceContract.ServiceItemData With {.id = 2, .EditedBy = "amy", .EditedDate = CStr(#1/2/2024#)}
        sc.Save("tester")
        Assert.Equal({sc.id}, Ids("SELECT ID FROM ServiceContract WHERE CustomerID=@c", "c", customer))
    End Sub

    <Fact>
    Public Sub CreateWithAnUnsetDateFailsBeforeTheServerAndTheNextCallWorks()
        Dim customer = SeedCustomer("Min " & Tag())
        Dim sc = NewContract(customer)
        sc.annualMileageDate = Date.MinValue
        ' Date.MinValue lies outside the range SQL datetime accepts. The SqlTypeException comes
        ' before anything reaches the server, so there is nothing to roll back.
        Assert.ThrowsAny(Of SqlTypes.SqlTypeException)(Sub() sc.Save("tester"))
        sc.annualMileageDate = NullDate
        sc.Save("tester")
        Assert.Equal({sc.id}, Ids("SELECT ID FROM ServiceContract WHERE CustomerID=@c", "c", customer))
    End Sub

    <Fact>
    Public Sub ChecklistsReadBeforeCreateAreStoredUnderTheNewContract()
        Dim sc = NewContract(SeedCustomer("Chk " & Tag()))
        ' Both checklists are changed before the contract has an id; after Save they must load
        ' under the new one.
        sc.checklistNewClientSetup.isSharefileAccountCreated = True
        sc.checklistNewContractSetup.UpdateItem(7, True, "done")
        sc.Save("tester")
        Dim loaded As New ServiceContract(sc.id)
        Assert.True(loaded.checklistNewClientSetup.isSharefileAccountCreated)
        Assert.Equal("done", loaded.checklistNewContractSetup.GetItem(7).comments)
    End Sub

    <Fact>
    Public Sub SaveInTheCallersTransactionCommitsOrRollsBackWithIt()
        Dim customer = SeedCustomer("Txn " & Tag())
        Dim sc = NewContract(customer)
        InTransaction(Sub(cn, tx) sc.Save("tester", cn, tx))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM ServiceContract WHERE CustomerID=@c", "c", customer)))
        sc.billTo = "Changed"
        ' The second Save runs in a transaction that is never committed, so BillTo keeps the ""
        ' that Blank gave it.
        InTransaction(Sub(cn, tx) sc.Save("tester", cn, tx), commit:=False)
        Assert.Equal("", Scalar("SELECT BillTo FROM ServiceContract WHERE ID=@id", "id", sc.id))
    End Sub

    ' SC5
    <Fact>
    Public Sub SaveUpdatesTheRowAndQueuesOneChangeNotice()
        Dim t = Tag()
        Dim jane = SeedEmployee("Doe", "Jane", "jane" & t & "@x.test")
        Dim rick = SeedEmployee("Roe", "Rick", "rick" & t & "@x.test")
        Dim pam = SeedEmployee("Poe", "Pam", "pam" & t & "@x.test")
        ' ServiceContractBillPeriod is numbered by hand, so Seed gives each row the next free ID.
        Dim monthly = Seed("ServiceContractBillPeriod", "Name", "Monthly " & t)
        Dim annual = Seed("ServiceContractBillPeriod", "Name", "Annual " & t)
        Dim name = "Acme " & t
        Dim id = SeedContract(SeedCustomer(name), "ContractManagerID", jane, "BillPeriodID", monthly)
        ' The ContractLoad row makes Pam a specialist on the contract, which puts her among the
        ' change-notice recipients.
        Seed("ContractLoad", "ContractId", id, "ContractSpecialistId", pam)

        Dim sc As New ServiceContract(id)
        sc.contractManagerID = rick
        sc.billPeriodID = annual
        sc.status = "Inactive"
        sc.Save("tester")

        ' EditedBy becomes the saving user, while EnteredBy keeps Seed's default "seed".
        Assert.Equal($"{rick}|{annual}|Inactive|tester|seed",
                     Row("SELECT ContractManagerID, BillPeriodID, Status, EditedBy, EnteredBy FROM ServiceContract WHERE ID=@id", "id", id))
        ' The "%" on both sides matches the contract's "name - id:" anywhere in the body.
        Dim mail = Assert.Single(Mails("Notification of Changes to Service Contract", "%contract " & name & " - " & id & ":%"))
        Dim sentTo = CStr(mail(0)).Split(";"c)
        ' Assert.Subset checks that the three tagged addresses are all among the recipients. Other
        ' fixed addresses may be there too.
        Assert.Subset(sentTo.ToHashSet(), {"jane", "rick", "pam"}.Select(Function(n) n & t & "@x.test").ToHashSet())
        ' The manager appears as "Last, First - id" in both the old and the new value.
        Assert.Contains($" Contract Manager changed from 'Doe, Jane - {jane}' to 'Roe, Rick - {rick}'", CStr(mail(1)))
        Assert.Contains($" Bill Period changed from 'Monthly {t}' to 'Annual {t}'", CStr(mail(1)))
        Assert.Contains(" Status changed from 'Active' to 'Inactive'", CStr(mail(1)))

        sc.Save("tester")
        ' A Save with nothing changed queues no second notice.
        Assert.Single(Mails("Notification of Changes to Service Contract", "%contract " & name & " - " & id & ":%"))

        ' A contract with no manager, and a specialist with no Employee row, gets a manager and a new status.
        Dim bare = SeedContract(SeedCustomer("Bare " & t))
        ' Specialist 999999 has no Employee row, so it cannot add an address.
        Seed("ContractLoad", "ContractId", bare, "ContractSpecialistId", 999999)
        Dim managed As New ServiceContract(bare) With {.contractManagerID = jane, .status = "Inactive"}
        managed.Save("tester")
        Assert.Equal($"{jane}|Inactive", Row("SELECT ContractManagerID, Status FROM ServiceContract WHERE ID=@id", "id", bare))
        Dim bareMail = Assert.Single(Mails("Notification of Changes to Service Contract", "%contract Bare " & t & " - " & bare & ":%"))
        ' The count shows that the specialist without an Employee row added no recipient.
        Assert.Equal(6, CStr(bareMail(0)).Split(";"c).Length) ' the five fixed recipients and Jane
    End Sub

    <Fact>
    Public Sub UpdateRewritesAssignedListsAndKeepsTheStoredAgencies()
        Dim id = SeedContract(SeedCustomer("Lin " & Tag()))
        Put("ContractAgencyMap", "contractId", id, "agencyId", 10)
        Put("ContractAgencyMap", "contractId", id, "agencyId", 11)
        Put("ServiceContractSpecialist", "ServiceContractID", id, "EmployeeID", 5)
        Put("ContractProfileMap", "contractId", id, "profileId", 4)
        Dim sc As New ServiceContract(id)
        ' Only the profile list is replaced, with an empty one. The specialists keep what was
        ' loaded.
        sc.randomDrugPoolProfileIds = New List(Of Integer)
        sc.Save("tester")
        ' Both agency rows survive the update even though the test never touched the agency list.
        Assert.Equal({10, 11}, Ids("SELECT agencyId FROM ContractAgencyMap WHERE contractId=@id ORDER BY agencyId", "id", id))
        Assert.Equal({5}, Ids("SELECT EmployeeID FROM ServiceContractSpecialist WHERE ServiceContractID=@id", "id", id))
        Assert.Empty(Ids("SELECT profileId FROM ContractProfileMap WHERE contractId=@id", "id", id))
    End Sub

    ' SC6
    <Fact>
    Public Sub DeleteRemovesTheContractAndWhatHangsOffIt()
        Dim t = Tag()
        Dim other = SeedContract(SeedCustomer("Keep " & t))
        Dim id = SeedContract(SeedCustomer("Gone " & t))
        ' A driver under a different contract, checked at the end to show that Delete touches only
        ' this contract's rows.
        Seed("Driver", "ContractID", other)
        Seed("Driver", "ContractID", id)
        Seed("Vehicle", "ContractID", id)
        Dim contact = Seed("CustomerContact", "ContractID", id)
        ' CustomerContactTask hangs off the contact, and InvoiceItems hang off the invoice, so
        ' Delete has to reach two levels down.
        Insert("CustomerContactTask", "ContactID", contact)
        Dim invoice = Seed("Invoice", "ContractID", id)
        Seed("InvoiceItems", "InvoiceID", invoice)
        Seed("InvoiceItems", "InvoiceID", invoice)
        Put("ServiceContractSpecialist", "ServiceContractID", id, "EmployeeID", 5)
        Put("ContractServiceMap", "ServiceContractID", id, "ServiceItemID", 2, "EditedBy", "amy", "EditedDate", #1/2/2024#, "Checked", True)
        Put("ContractAgencyMap", "contractId", id, "agencyId", 10)

        Dim sc As New ServiceContract(id)
        sc.Delete()
        ' After Delete the object's id is back at 0.
        Assert.Equal(0, sc.id)
        For Each query In {"ServiceContract WHERE ID=@id", "Driver WHERE ContractID=@id", "Vehicle WHERE ContractID=@id",
                "CustomerContact WHERE ContractID=@id", "CustomerContactTask WHERE ContactID=@contact", "Invoice WHERE ContractID=@id",
                "InvoiceItems WHERE InvoiceID=@invoice", "ServiceContractSpecialist WHERE ServiceContractID=@id",
                "ContractServiceMap WHERE ServiceContractID=@id", "ContractAgencyMap WHERE contractId=@id"}
            ' The query text is part of both compared strings, so a failure names the table that
            ' still has rows. Every query is given all three values and uses the one it names.
            Assert.Equal(query & ": 0", query & ": " & CInt(Scalar("SELECT COUNT(*) FROM " & query, "id", id, "contact", contact, "invoice", invoice)))
        Next
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM Driver WHERE ContractID=@id", "id", other)))
    End Sub

    ' SC7
    <Fact>
    Public Sub CountsActiveDriversTrucksAndTrailers()
        Dim id = SeedContract(SeedCustomer("Cnt " & Tag()))
        ' Two drivers are not terminated, so 2 active drivers are expected.
        For Each terminated In {False, False, True}
            Seed("Driver", "ContractID", id, "Terminated", terminated)
        Next
        Dim tractor = Seed("VehicleType", "Name", "Tractor", "Trailer", False, "TankTrailer", False)
        Dim trailer = Seed("VehicleType", "Name", "Trailer", "Trailer", True, "TankTrailer", False)
        Dim tank = Seed("VehicleType", "Name", "Tank", "Trailer", False, "TankTrailer", True)
        For Each type In {tractor, trailer, tank}
            Seed("Vehicle", "ContractID", id, "TypeID", type, "NotInService", False)
        Next
        Seed("Vehicle", "ContractID", id, "TypeID", trailer, "NotInService", True)
        Dim sc As New ServiceContract(id)
        ' The expected numbers are 2 drivers, 3 trucks and 2 trailers. The trailer marked
        ' NotInService is the fourth vehicle.
        Assert.Equal({2, 3, 2}, {sc.CountActiveDrivers(), sc.CountActiveVehicles_Trucks(), sc.CountActiveVehicles_Trailers()})
    End Sub

    ' SC8
    <Fact>
    Public Sub ListDependentContractsGivesThoseBilledToThisOne()
        Dim t = Tag()
        Dim payer = SeedContract(SeedCustomer("Pay " & t))
        Dim zed = SeedContract(SeedCustomer("Zed " & t), "BillToContractID", payer)
        Dim ann = SeedContract(SeedCustomer("Ann " & t), "BillToContractID", payer)
        Dim list = New ServiceContract(payer).ListDependentContracts()
        ' Ann comes before Zed although Zed was seeded first, so the list is in name order.
        Assert.Equal({$"{ann} Ann {t}", $"{zed} Zed {t}"}, list.Select(Function(s) s.id & " " & s.name))
        ' A new contract that was never saved has no dependent contracts.
        Assert.Empty(New ServiceContract().ListDependentContracts())
    End Sub

    ' SC9
    <Fact>
    Public Sub BillPeriodAndStatusListsAreSortedByName()
        Dim t = Tag()
        Dim monthly = Seed("ServiceContractBillPeriod", "Name", "Monthly " & t)
        Dim annual = Seed("ServiceContractBillPeriod", "Name", "Annual " & t)
        Dim paused = Seed("ServiceContractStatus", "Name", "Paused " & t)
        Dim open = Seed("ServiceContractStatus", "Name", "Open " & t)
        ' Annual was seeded second but is listed first, by name. The status list below follows the
        ' same rule.
        Assert.Equal({annual, monthly}, ServiceContractBillPeriod.List().KeysAmong({monthly, annual}))
        Assert.Equal("Annual " & t, ServiceContractBillPeriod.List()(annual))
        Assert.Equal({open, paused}, ServiceContractStatus.List().KeysAmong({paused, open}))
    End Sub

    ' SC10
    <Fact>
    Public Sub EventsFollowCreateUpdateAndDelete()
        Dim t = Tag()
        Dim name = "Evt " & t
        Dim sc = NewContract(SeedCustomer(name))
        sc.contractManagerID = SeedEmployee("Vent", "Val", "val" & t & "@x.test")
        Dim heard As New List(Of String)
        ' The handlers get an id, a display name and a flag. Create is expected to pass True and
        ' Update False.
        Dim onCreate As ServiceContract.DataEventing.CreationEventHandler = Sub(i, n, a) heard.Add($"create {i} {n} {a}")
        Dim onUpdate As ServiceContract.DataEventing.UpdateEventHandler = Sub(i, n, a) heard.Add($"update {i} {n} {a}")
        Dim onDelete As ServiceContract.DataEventing.DeletionEventHandler = Sub(i) heard.Add($"delete {i}")
        AddHandler ServiceContract.DataEventing.Creation, onCreate
        AddHandler ServiceContract.DataEventing.Update, onUpdate
        AddHandler ServiceContract.DataEventing.Deletion, onDelete
        ' The events are reached through the type, so they outlive this test. Finally removes the
        ' handlers even when an assertion fails, so other tests' saves are not recorded here.
        Try
            sc.Save("tester")
            Dim id = sc.id
            sc.status = "Inactive"
            sc.Save("tester")
            sc.Delete()
            ' The name in both events is "customer - id", the same text the pick-lists show.
            Assert.Equal({$"create {id} {name} - {id} True", $"update {id} {name} - {id} False", $"delete {id}"}, heard)
        Finally
            RemoveHandler ServiceContract.DataEventing.Creation, onCreate
            RemoveHandler ServiceContract.DataEventing.Update, onUpdate
            RemoveHandler ServiceContract.DataEventing.Deletion, onDelete
        End Try
    End Sub
End Class

Friend Module ServiceContractPickLists
    ''' <summary>The keys of a pick-list that are among the given ids, in the list's order.</summary>
    <Runtime.CompilerServices.Extension>
    Function KeysAmong(list As OrderedDictionary(Of Integer, String), mine As IEnumerable(Of Integer)) As List(Of Integer)
        ' Keeps the list's own order and filters by membership. Ids in mine that the list lacks
        ' are simply absent.
        Return list.Select(Function(p) p.Key).Where(Function(k) mine.Contains(k)).ToList()
    End Function
End Module
