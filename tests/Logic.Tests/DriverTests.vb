''' <summary>Rows the driver tests build on: customers, contracts, drivers, web accounts and applications.</summary>
Public MustInherit Class DriverTestData
    ''' <summary>
    ''' Appends the first eight hex digits of a new GUID (format "N" has no hyphens), so names,
    ''' e-mail addresses and SSNs differ from run to run and from rows already in the database.
    ''' Unique("") yields just those eight digits.
    ''' </summary>
    Protected Shared Function Unique(name As String) As String
        Return name & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Inserts a row with each listed text column set to "" and the audit columns stamped now.</summary>
    Protected Shared Function InsertFilled(table As String, blanks As String, ParamArray nameValues() As Object) As Integer
        Dim all As New List(Of Object)(nameValues)
        ' An empty separator array makes Split break on white space, and RemoveEmptyEntries drops
        ' the runs of spaces and line breaks inside multi-line lists such as ContactColumns. An
        ' empty blanks string adds no pairs.
        For Each column In blanks.Split(New Char() {}, StringSplitOptions.RemoveEmptyEntries)
            ' Each blank column becomes a name/value pair set to "". It goes after the caller's
            ' pairs, in the same flat name, value, name, value layout that Insert takes.
            all.AddRange({column, ""})
        Next
        ' The four audit columns are always added here, so callers pass only data columns. The
        ' copy test later expects EnteredBy='t' on a training row copied from one of these.
        all.AddRange({"EnteredBy", "t", "EnteredDate", Now, "EditedBy", "t", "EditedDate", Now})
        ' Returns whatever Insert returns, and callers use it as the new row's id.
        Return Insert(table, all.ToArray)
    End Function

    ''' <summary>
    ''' The literal spans several lines, so its line breaks and indentation are part of the text,
    ''' and InsertFilled's white-space split discards them. The trailing space keeps
    ''' SecondaryContactZip apart from the column list concatenated after it.
    ''' </summary>
    Private Const ContactColumns = "PrimaryContact PrimaryContactPhone1 PrimaryContactPhone2 PrimaryContactFax PrimaryContactEmail
        PrimaryContactAddress PrimaryContactCity PrimaryContactState PrimaryContactZip SecondaryContact SecondaryContactPhone1
        SecondaryContactPhone2 SecondaryContactFax SecondaryContactEmail SecondaryContactAddress SecondaryContactCity
        SecondaryContactState SecondaryContactZip "

    ''' <summary>A customer and an Active contract of it; returns the contract id.</summary>
    Protected Shared Function NewContract(customer As String, Optional tanker As Boolean = False, Optional submissionEmail As Object = Nothing) As Integer
        ' The Tanker flag on the customer is what the tests later see as clientTanker and as a
        ' saved driver's tanker.
        Dim cust = InsertFilled("Customer", ContactColumns & "Address1 Address2 City State Zip Phone1 Phone2 Fax Email Website Notes",
                                "Name", customer, "Tanker", tanker)
        ' If(submissionEmail, DBNull.Value) stores NULL unless an address is given.
        ' emailNewDriverEmail is unique, so the create test can find its new-driver mail by
        ' recipient alone.
        Return InsertFilled("ServiceContract", ContactColumns & "DERName DERPhone DEREmail", "CustomerID", cust, "Status", "Active",
                            "ApplicationSubmissionEmail", If(submissionEmail, DBNull.Value),
                            "emailNewDriverEmail", Unique("new") & "@example.com", "emailNewDriverName", "New drivers")
    End Function

    Protected Shared Function NewDriver(contractId As Integer, first As String, middle As String, last As String) As Driver
        ' Builds the driver in memory only; it gets an id once Create runs. With suffix "", the
        ' tests expect names like "Lee, Ann B " with a trailing space, or "Doe, Jo  " with two
        ' spaces when the middle name is empty as well.
        Return New Driver With {.contractID = contractId, .firstName = first, .middleName = middle, .lastName = last, .suffix = ""}
    End Function

    Protected Shared Function NewAccount(first As String, last As String) As DriverAccount
        ' The unique e-mail lets the move test find the transfer mail sent to this account.
        Dim a As New DriverAccount With {.nameFirst = first, .nameMiddle = "B", .nameLast = last, .nameSuffix = "",
            .social = "123-45-6789", .dateBirth = #1/2/1980#, .email = Unique("acct") & "@example.com", .phone = "555-0100"}
        ' MovedDriver reads the account's id after this call to link the application to it.
        a.Create()
        Return a
    End Function

    Protected Shared Function NewApplication(accountId As Integer, contractId As Integer, status As String, Optional started As Date = #1/1/2020#) As Integer
        ' canDriverEdit is True only for status "incomplete", and dateUpdated equals dateStarted.
        ' The contract id is stored as clientId, the field that Move later repoints.
        Return Insert("web_DriverApplication", "driverAccountId", accountId, "clientId", contractId, "dateStarted", started,
                      "dateUpdated", started, "status", status, "canDriverEdit", status = "incomplete", "currentFile", "",
                      "applicantSocial", "123456789", "applicantNameFirst", "Ann", "applicantNameMiddle", "",
                      "applicantNameLast", "Lee", "applicantNameSuffix", "")
    End Function

    ''' <summary>Runs action with CompanySettings' cached e-mail templates set, then puts them back.</summary>
    Protected Shared Sub WithTemplates(action As Action, Optional dpqSend As Boolean = False)
        ' Edits go to the object LoadCached returns, and Finally undoes them even when action
        ' throws, so the fixed templates below do not leak into other tests.
        Dim cs = CompanySettings.LoadCached
        ' The four templates are saved by position and restored by the same indices.
        Dim saved = {cs.emailNewDriverSubject, cs.emailNewDriverBody, cs.emailReassignDriverBody, cs.dpqCompleteEmailBody}
        Dim savedSend = cs.dpqCompleteSendEmail
        Try
            ' Fixed templates make mail text predictable: for Ann B Lee, "New #DRIVERNAME#"
            ' becomes "New Lee, Ann B ", the subject the create test expects.
            cs.emailNewDriverSubject = "New #DRIVERNAME#"
            cs.emailNewDriverBody = "Driver #DRIVERID# for #CUSTOMERNAME#"
            cs.emailReassignDriverBody = "#DRIVERNAME#: #OLD_CUSTOMERNAME# to #NEW_CUSTOMERNAME# #LINK#"
            cs.dpqCompleteEmailBody = "#DRIVERNAME# done"
            ' False by default, so only a caller passing dpqSend:=True can get a
            ' prequalification-complete mail.
            cs.dpqCompleteSendEmail = dpqSend
            action()
        Finally
            cs.emailNewDriverSubject = saved(0) : cs.emailNewDriverBody = saved(1)
            cs.emailReassignDriverBody = saved(2) : cs.dpqCompleteEmailBody = saved(3)
            cs.dpqCompleteSendEmail = savedSend
        End Try
    End Sub

    ''' <summary>A created driver Ann B Lee with one note and one training row.</summary>
    Protected Shared Function DriverWithRecords(contractId As Integer) As Driver
        Dim d = NewDriver(contractId, "Ann", "B", "Lee")
        ' Create runs inside WithTemplates because creating a driver sends the new-driver mail
        ' built from those templates.
        WithTemplates(Sub() d.Create("tester", 1))
        ' One note and one training row on the same contract give Move and CopyToContract
        ' something to repoint or copy.
        InsertFilled("DriverNote", "", "ServiceContractID", contractId, "DriverID", d.id, "Note", "n")
        InsertFilled("Training", "Notes DriverName SpecificTopic", "ContractID", contractId, "DriverID", d.id, "TopicID", 1, "TrainingDate", Today)
        Return d
    End Function

    ''' <summary>
    ''' A driver with records (and a 'submitted' web application) on a contract of Acme, moved by
    ''' Driver.Move to a contract of Beta. Returns driver, application, old and new contract ids.
    ''' </summary>
    Protected Shared Function MovedDriver(Optional sendEmail As Boolean = True, Optional withApp As Boolean = True) As Integer()
        ' Two customers with different names let the reassign mail read "Acme to Beta".
        Dim c1 = NewContract("Acme"), c2 = NewContract("Beta")
        Dim d = DriverWithRecords(c1)
        Dim appId = 0
        If withApp Then
            ' The application stays on the old contract with status "submitted", the state that
            ' Move turns into a transfer.
            appId = NewApplication(NewAccount("Ann", "Lee").id, c1, "submitted")
            ' The link is written by SQL straight onto the Driver row, so d in memory does not
            ' carry the WebAppId.
            Scalar("UPDATE Driver SET WebAppId=@a WHERE ID=@d", "a", appId, "d", d.id)
        End If
        WithTemplates(Sub() Driver.Move(d.id, c2, "ops", sendEmail))
        ' Callers index the result as 0 driver, 1 application (0 when withApp is False), 2 old
        ' contract and 3 new contract.
        Return {d.id, appId, c1, c2}
    End Function
End Class

Public Class DriverTests
    Inherits DriverTestData

    ''' <summary>The AUTO_Item of each open driver issue of the driver, sorted.</summary>
    Private Shared Function Issues(driverId As Integer) As String()
        ' Ordinal sorting gives a fixed order to compare with expected arrays; "CDL Suspended",
        ' for example, sorts before every "Document:" item because C precedes D.
        Return Rows("SELECT AUTO_Item FROM Issues WHERE Category='Driver' AND ItemID=@id AND Status='Open'", "id", driverId).
            Select(Function(r) CStr(r(0))).OrderBy(Function(i) i, StringComparer.Ordinal).ToArray
    End Function

    <Fact>
    Public Sub CreateSavesTheDriverWithIssuesMailAndEvent()
        Dim contractId = NewContract("Acme")
        Dim d = NewDriver(contractId, "Ann", "B", "Lee")
        Dim got As Object() = Nothing
        ' The handler copies the event's three arguments, so the test can check what Create
        ' raised.
        Dim h As Driver.DataEventing.CreationEventHandler = Sub(i, n, c) got = {i, n, c}
        AddHandler Driver.DataEventing.Creation, h
        Try
            WithTemplates(Sub() d.Create("tester", 1))
        Finally
            ' Creation is a Shared event, so the handler is removed in Finally; left attached, it
            ' would keep firing in later tests.
            RemoveHandler Driver.DataEventing.Creation, h
        End Try

        Assert.True(d.id > 0)
        ' No hire date was set, so Create is expected to fill in today's date.
        Assert.Equal(Today, CDate(Scalar("SELECT HireDate FROM Driver WHERE ID=@id", "id", d.id)))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Driver WHERE ID=@id AND DocCOV=1 AND DocAnnualMVR=1 AND EnteredBy='tester' AND EditedBy='tester'", "id", d.id))
        ' A new driver with no documents is expected to get exactly these eight open document
        ' issues, listed in ordinal order to match Issues.
        Assert.Equal({"Document:Application", "Document:Copy of DL", "Document:MVR", "Document:MVR Release Form", "Document:Med Card",
                      "Document:NRCME", "Document:Prev Employer Requests", "Document:Statement On Duty Hours"}, Issues(d.id))
        Assert.Equal("New Lee, Ann B ", Scalar("SELECT EmailSubject FROM AutomationServer_EmailsSent WHERE EmailTo=(SELECT emailNewDriverEmail FROM ServiceContract WHERE ID=@c)", "c", contractId))
        ' The event carries the id, the formatted name and the contract id, in that order.
        Assert.Equal(New Object() {d.id, "Lee, Ann B ", contractId}, got)
    End Sub

    <Fact>
    Public Sub LoadReadsTheRowAndItsProfiles()
        Dim d = NewDriver(NewContract("Acme"), "Ann", "B", "Lee")
        ' Profile ids are saved with the driver, and the reload sorts them because the read order
        ' is not asserted.
        d.profileIds = New List(Of Integer) From {3, 5}
        WithTemplates(Sub() d.Create("tester", 1))

        Dim loaded As New Driver(d.id)
        Assert.Equal("Lee", loaded.lastName)
        Assert.Equal(Today, loaded.hireDate)
        Assert.Equal({3, 5}, loaded.profileIds.OrderBy(Function(i) i).ToArray)
        ' A negative id must throw ArgumentOutOfRangeException naming the driverId parameter.
        Dim ex = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Driver(-d.id))
        Assert.Equal("driverId", ex.ParamName)
    End Sub

    <Fact>
    Public Sub UpdateStampsLogsAndKeepsIssuesUnique()
        Dim created = NewDriver(NewContract("Acme"), "Ann", "B", "Lee")
        WithTemplates(Sub() created.Create("tester", 1))
        ' Reloading gives Update a driver whose other fields match the saved row, so only the four
        ' edited fields differ.
        Dim d As New Driver(created.id)
        d.docApplication = True
        d.hireDate = #1/15/2020#
        d.dpqMVRCompleted = True
        d.twicExpiration = #6/30/2030#
        Dim updated = 0
        Dim h As Driver.DataEventing.UpdateEventHandler = Sub(i, n, c) updated = i
        AddHandler Driver.DataEventing.Update, h
        Try
            d.Update("rev", 2)
        Finally
            RemoveHandler Driver.DataEventing.Update, h
        End Try

        ' EnteredBy stays 'tester' while EditedBy becomes 'rev'. Setting dpqMVRCompleted stamps
        ' DPQMVRCompletedBy with the user name followed by " - ".
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Driver WHERE ID=@id AND DocApplication=1 AND EditedBy='rev' AND EnteredBy='tester' AND DPQMVRCompletedBy LIKE 'rev - %'", "id", d.id))
        Assert.Equal(#1/15/2020#, CDate(Scalar("SELECT HireDate FROM Driver WHERE ID=@id", "id", d.id)))
        Assert.Equal(4, Count("SELECT COUNT(*) FROM EditLog WHERE Item='Driver' AND ItemID=@id AND EditBy='rev' AND FieldName IN ('Application','Hire Date','Motor Vehicle Report (MVR) Completed:','TWICE Expiration')", "id", d.id))
        ' The total of 4 equals the filtered count above, so no unchanged field is logged.
        Assert.Equal(4, Count("SELECT COUNT(*) FROM EditLog WHERE Item='Driver' AND ItemID=@id", "id", d.id))
        ' There are still eight open issues, as after Create, so Update must not add a second copy
        ' of an issue that is already open.
        Assert.Equal(8, Issues(d.id).Length)
        Assert.Equal(d.id, updated)
    End Sub

    <Fact>
    Public Sub DeleteRemovesOnlyTheDriverRow()
        Dim d = DriverWithRecords(NewContract("Acme"))
        Dim deleted = 0
        Dim h As Driver.DataEventing.DeletionEventHandler = Sub(i) deleted = i
        AddHandler Driver.DataEventing.Deletion, h
        Try
            Driver.Delete(d.id)
        Finally
            RemoveHandler Driver.DataEventing.Deletion, h
        End Try

        Assert.Equal(0, Count("SELECT COUNT(*) FROM Driver WHERE ID=@id", "id", d.id))
        ' The driver's note survives, because Delete removes the Driver row alone.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM DriverNote WHERE DriverID=@id", "id", d.id))
        Assert.Equal(d.id, deleted)
    End Sub

    <Fact>
    Public Sub ListForContractIsSortedByFullName()
        Dim contractId = NewContract("Acme")
        Dim lee = NewDriver(contractId, "Ann", "B", "Lee"), doe = NewDriver(contractId, "Jo", "", "Doe")
        WithTemplates(Sub()
                          lee.Create("tester", 1)
                          doe.Create("tester", 1)
                      End Sub)

        Dim pairs As New List(Of String)
        ' Each entry's Key is the driver id and its Value the display name. Doe comes first
        ' because the list is sorted by that name.
        For Each kv In Driver.ListForContract(contractId)
            pairs.Add(kv.Key & "=" & kv.Value)
        Next
        ' Doe has neither a middle name nor a suffix, hence the two trailing spaces in "Doe, Jo
        ' ".
        Assert.Equal({doe.id & "=Doe, Jo  ", lee.id & "=Lee, Ann B "}, pairs)
    End Sub

    <Fact>
    Public Sub MoveRepointsDriverNotesTrainingAndStartsATransfer()
        Dim ids = MovedDriver()
        Dim driverId = ids(0), appId = ids(1), c1 = ids(2), c2 = ids(3)

        ' After Move, the driver, its note and its training row must all point at the new
        ' contract.
        Assert.Equal(c2, CInt(Scalar("SELECT ContractID FROM Driver WHERE ID=@id", "id", driverId)))
        Assert.Equal(c2, CInt(Scalar("SELECT ServiceContractID FROM DriverNote WHERE DriverID=@id", "id", driverId)))
        Assert.Equal(c2, CInt(Scalar("SELECT ContractID FROM Training WHERE DriverID=@id", "id", driverId)))
        ' Move logs the contract change as text on the driver. For the linked application it logs
        ' both the clientId change and the status change from submitted to transfer pending.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM EditLog WHERE Item='Driver' AND FieldName='ContractID' AND ItemID=@id AND OldValue=@o AND NewValue=@n", "id", driverId, "o", c1.ToString, "n", c2.ToString))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM EditLog WHERE Item='WebApp' AND FieldName='clientId' AND ItemID=@id AND OldValue=@o AND NewValue=@n", "id", appId, "o", c1.ToString, "n", c2.ToString))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM EditLog WHERE Item='WebApp' AND FieldName='status' AND ItemID=@id AND OldValue='submitted' AND NewValue='transfer pending'", "id", appId))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_DriverApplication WHERE id=@id AND clientId=@c AND status='transfer pending'", "id", appId, "c", c2))
        ' The transfer row keeps the application's previous contract and status, and its id is the
        ' xferId in the mail link.
        Dim xferId = CInt(Scalar("SELECT id FROM web_DriverMoveApplication WHERE appId=@id AND previousContractId=@c AND previousStatus='submitted' AND driverId=@d", "id", appId, "c", c1, "d", driverId))
        Dim body = CStr(Scalar("SELECT EmailBody FROM AutomationServer_EmailsSent WHERE EmailTo=(SELECT a.email FROM web_DriverAccount a JOIN web_DriverApplication app ON app.driverAccountId=a.id WHERE app.id=@id)", "id", appId))
        ' The body comes from the template "#DRIVERNAME#: #OLD_CUSTOMERNAME# to #NEW_CUSTOMERNAME#
        ' #LINK#". Here the name has no trailing space before the colon, unlike in the new-driver
        ' subject.
        Assert.StartsWith("Lee, Ann B: Acme to Beta ", body)
        Assert.EndsWith("Driver/TransferApplication.aspx?xferId=" & xferId, body)
    End Sub

    <Fact>
    Public Sub MoveStartsATransferOnlyWithAWebApplicationAndSendEmail()
        Dim noApp = MovedDriver(withApp:=False)
        ' Without a linked application, the driver still moves but no transfer row is written.
        Assert.Equal(noApp(3), CInt(Scalar("SELECT ContractID FROM Driver WHERE ID=@id", "id", noApp(0))))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM web_DriverMoveApplication WHERE driverId=@id", "id", noApp(0)))

        Dim noMail = MovedDriver(sendEmail:=False)
        ' With sendEmail False, the application is still repointed to the new contract. It keeps
        ' status submitted, gets no transfer row and no logged status change.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_DriverApplication WHERE id=@id AND clientId=@c AND status='submitted'", "id", noMail(1), "c", noMail(3)))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM web_DriverMoveApplication WHERE appId=@id", "id", noMail(1)))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM EditLog WHERE Item='WebApp' AND FieldName='status' AND ItemID=@id", "id", noMail(1)))
    End Sub

    <Fact>
    Public Sub CopyToContractCopiesDriverNotesAndTraining()
        Dim d = DriverWithRecords(NewContract("Acme"))
        Dim target = NewContract("Gamma")
        Dim newId = 0
        WithTemplates(Sub() newId = d.CopyToContract(target, "ops", 4))

        ' The copy is a new driver on the target contract, while the original keeps its id and its
        ' own note.
        Assert.NotEqual(d.id, newId)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Driver WHERE ID=@id AND ContractID=@c AND LastName='Lee' AND FirstName='Ann' AND EnteredBy='ops'", "id", newId, "c", target))
        ' Copied notes are marked EnteredBy 'Copy Driver', while the copied training row keeps the
        ' 't' that InsertFilled stamped on the source.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM DriverNote WHERE DriverID=@id AND ServiceContractID=@c AND EnteredBy='Copy Driver'", "id", newId, "c", target))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Training WHERE DriverID=@id AND ContractID=@c AND EnteredBy='t'", "id", newId, "c", target))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM DriverNote WHERE DriverID=@id", "id", d.id))
    End Sub

    <Fact>
    Public Sub IsDuplicateForContractMatchesNamesOnTheSameContract()
        Dim contractId = NewContract("Acme")
        ' The two drivers differ only in middle name, yet each is expected to count as a duplicate
        ' of the other.
        Dim a = NewDriver(contractId, "Ann", "B", "Lee"), b = NewDriver(contractId, "Ann", "", "Lee")
        WithTemplates(Sub()
                          a.Create("tester", 1)
                          b.Create("tester", 1)
                      End Sub)
        Assert.True(a.IsDuplicateForContract())
        Assert.True(b.IsDuplicateForContract())
        ' Once b is on another contract, a has no match left, because the check looks only within
        ' the driver's own contract.
        Driver.Move(b.id, NewContract("Beta"), "ops")
        Assert.False(a.IsDuplicateForContract())
    End Sub

    <Fact>
    Public Sub DuplicateCheckMatchesDlButNotEmptyDlOrBlankSsn()
        Dim contractId = NewContract("Acme")
        Dim drivers = {NewDriver(contractId, "Ann", "", "Lee"), NewDriver(contractId, "Jo", "", "Doe"),
                       NewDriver(contractId, "Max", "", "Roe"), NewDriver(contractId, "Sue", "", "Poe")}
        ' Drivers 0 and 1 share the blank SSN mask "   -  -", which must not count as a match.
        drivers(0).ssn = "   -  -" : drivers(1).ssn = "   -  -"
        WithTemplates(Sub() Array.ForEach(drivers, Sub(d) d.Create("tester", 1)))
        Assert.False(drivers(0).IsDuplicateForContract())
        ' Neither driver 2 nor driver 3 has a licence number yet, and an empty licence number must
        ' not count as a match either.
        Assert.False(drivers(2).IsDuplicateForContract())

        ' The shared number is saved only for driver 3; driver 2's copy stays in memory and is
        ' expected to find driver 3. "D" & id keeps the number unique per run.
        drivers(2).dlNumber = "D" & drivers(2).id : drivers(3).dlNumber = drivers(2).dlNumber
        drivers(3).Update("rev", 2)
        Assert.True(drivers(2).IsDuplicateForContract())
    End Sub

    <Fact>
    Public Sub RequestMVRQueuesARequestForTheCurrentUser()
        ' The queued request is expected to carry User.current.email after SignIn(4) as
        ' emailAfterReceipt, and the 4 passed to RequestMVR as sentById.
        SignIn(4)
        Dim d = NewDriver(NewContract("Acme"), "Ann", "B", "Lee")
        WithTemplates(Sub() d.Create("tester", 1))
        d.RequestMVR("ops", 4)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM SuperVision_MVRRequest WHERE driverId=@id AND sentBy='ops' AND emailAfterReceipt=@e AND sentById=4 AND dateSent IS NOT NULL",
                              "id", d.id, "e", User.current.email))
    End Sub

    <Fact>
    Public Sub DerivedInformationComesFromTestsAndTheClient()
        Dim contractId = NewContract("Tank Co", tanker:=True)
        Dim d = NewDriver(contractId, "Ann", "B", "Lee")
        ' A unique SSN ties only the rows inserted next to this driver, which is not saved until
        ' later.
        d.ssn = Unique("")
        For Each billable In {True, False}
            ' This inserts two tests for the same SSN: a billable one on 3/5/2020 and a
            ' non-billable one on 3/6/2020. Only the billable one is expected in billableDrugTest.
            InsertFilled("DrugAlcoholTest", "Notes Laboratory AdministeredBy Status Test1 Result1 Test2 Result2 Test3 Result3 Test4 Result4 Test5 Result5 Test6 Result6",
                         "SSN", d.ssn, "Billable", billable, "TestDate", If(billable, #3/5/2020#, #3/6/2020#), "ContractID", contractId,
                         "DriverName", "Lee, Ann", "DriverID", 0, "TestTypeID", 0, "DueDate", Today)
        Next

        ' The expected text is "D/A Test found on ", the date, " for Contract ", the contract id,
        ' " for " and the test's DriverName, followed by a line break.
        Assert.Equal("D/A Test found on " & #3/5/2020# & " for Contract " & contractId & " for Lee, Ann" & vbCrLf, d.billableDrugTest)
        Assert.True(d.clientTanker)
        Assert.False(d.clientHazmat)
        Assert.Equal("Tank Co", d.customerName)
        Assert.Equal("Lee, Ann B ", d.name)
        ' Billable tests stored with an empty or masked SSN must not match a driver whose SSN is
        ' that same blank value.
        For Each blank In {"", "   -  -"}
            InsertFilled("DrugAlcoholTest", "Notes Laboratory AdministeredBy Status Test1 Result1 Test2 Result2 Test3 Result3 Test4 Result4 Test5 Result5 Test6 Result6",
                         "SSN", blank, "Billable", True, "TestDate", #3/5/2020#, "ContractID", contractId, "DriverName", "Doe, Jo", "DriverID", 0, "TestTypeID", 0, "DueDate", Today)
            d.ssn = blank
            Assert.Equal("", d.billableDrugTest)
        Next
        ' A fresh SSN with no tests also gives an empty string.
        d.ssn = Unique("")
        Assert.Equal("", d.billableDrugTest)
        WithTemplates(Sub() d.Create("tester", 1))
        ' A driver saved on a tanker customer reads back tanker True, and one on a customer
        ' created with tanker False reads back False.
        Assert.True(New Driver(d.id).tanker)
        Assert.False(New Driver(DriverWithRecords(NewContract("Dry Van Co")).id).tanker)
    End Sub

    <Fact>
    Public Sub IssuesFollowLicenceExperienceAndTankerClient()
        ' The setup has three drivers on a tanker client: a CDL driver with half a year of
        ' experience, a suspended licence and no N endorsement; an applicant-only driver; and a
        ' driver without a CDL.
        Dim contractId = NewContract("Tank Co", tanker:=True)
        Dim cdl = NewDriver(contractId, "Ann", "B", "Lee")
        cdl.cdl = True : cdl.cdlExperience = 0.5 : cdl.cdlSuspended = True
        Dim applicant = NewDriver(contractId, "Jo", "", "Doe")
        applicant.applicantOnly = True
        Dim nonCdl = NewDriver(contractId, "Max", "", "Roe")
        WithTemplates(Sub()
                          cdl.Create("tester", 1)
                          applicant.Create("tester", 1)
                          nonCdl.Create("tester", 1)
                      End Sub)

        Dim found = Issues(cdl.id)
        Assert.Equal(18, found.Length)
        For Each item In {"Document:Entry Level Training", "Document:CCF", "Document:Pre Emp DACH Query", "Document:DACH Release Form",
                          "CDL Suspended", "No N Endorsement"}
            Assert.Contains(item, found)
        Next
        ' With 0.5 years of CDL experience no road-test issue is raised, while the non-CDL driver
        ' gets one.
        Assert.DoesNotContain("Document:Copy of Road Test", found)
        ' An applicant-only driver gets no issues at all.
        Assert.Empty(Issues(applicant.id))
        Assert.Contains("Document:Copy of Road Test", Issues(nonCdl.id))

        cdl.n = True : cdl.cdlExperience = 2 : cdl.docCCF = True
        cdl.Update("rev", 2)
        ' The expected set is the first 18 plus Copy of Road Test. Issues already open stay open
        ' even though n and docCCF are now set, and 2 years of experience brings the road-test
        ' item.
        Assert.Equal(found.Concat({"Document:Copy of Road Test"}).OrderBy(Function(i) i, StringComparer.Ordinal), Issues(cdl.id))
    End Sub

    <Fact>
    Public Sub PrequalificationBillsOnceAndStampsSteps()
        ' A ContactTaskType flagged DriverPreQual must exist, since the billing check counts only
        ' tasks of such types.
        InsertFilled("ContactTaskType", "Description QBItemName", "Name", "DPQ", "DriverPreQual", True, "BillableAmount", 0)
        Dim d = NewDriver(NewContract("Acme"), "Ann", "B", "Lee")
        d.preQual = True : d.dpqMVRCompleted = True
        WithTemplates(Sub() d.Create("tester", 1))
        ' Billing means a closed CustomerContact on the driver's contract with a completed driver
        ' task of a prequalification type. ItemDesc is the name without its trailing space.
        Dim billed = "SELECT COUNT(*) FROM CustomerContactTask t JOIN CustomerContact c ON c.ID=t.ContactID
            WHERE t.ItemID=@id AND t.Category='Driver' AND t.ItemDesc='Lee, Ann B' AND t.Complete=1 AND c.Status='Closed' AND c.ContractID=@c
            AND t.TaskID IN (SELECT ID FROM ContactTaskType WHERE DriverPreQual=1)"

        Assert.Equal(1, Count(billed, "id", d.id, "c", d.contractID))
        ' A prequalified driver gets no open issues.
        Assert.Empty(Issues(d.id))
        Dim stamp = CStr(Scalar("SELECT DPQMVRCompletedBy FROM Driver WHERE ID=@id", "id", d.id))
        Assert.StartsWith("tester - ", stamp)

        d.dpqNotes = "called"
        d.Update("rev", 2)
        ' An unrelated edit must neither bill again nor restamp DPQMVRCompletedBy.
        Assert.Equal(1, Count(billed, "id", d.id, "c", d.contractID))
        Assert.Equal(stamp, Scalar("SELECT DPQMVRCompletedBy FROM Driver WHERE ID=@id", "id", d.id))
        d.dpqMVRCompleted = False
        d.Update("rev", 2)
        ' Clearing dpqMVRCompleted sets the stamp back to NULL.
        Assert.True(IsDBNull(Scalar("SELECT DPQMVRCompletedBy FROM Driver WHERE ID=@id", "id", d.id)))
    End Sub

    <Fact>
    Public Sub CompletionMailGoesOnceWhenPrequalificationCompletes()
        Dim address = Unique("apps") & "@example.com"
        Dim d = NewDriver(NewContract("Acme", submissionEmail:=address), "Ann", "B", "Lee")
        ' The template "#DRIVERNAME# done" with the name "Lee, Ann B " gives two spaces before
        ' "done".
        Dim mails = "SELECT COUNT(*) FROM AutomationServer_EmailsSent WHERE EmailTo=@to AND EmailBody='Lee, Ann B  done'"
        ' dpqSend:=True turns completion mail on for the whole action, and the unique submission
        ' address is where that mail goes.
        WithTemplates(Sub()
                          d.Create("tester", 1)
                          Assert.Equal(0, Count(mails, "to", address))
                          ' Only the update that turns dpqComplete on sends a mail; the following
                          ' Update, with dpqComplete still True, must not send another.
                          d.dpqComplete = True
                          d.Update("rev", 2)
                          Assert.Equal(1, Count(mails, "to", address))
                          d.Update("rev", 2)
                      End Sub, dpqSend:=True)
        Assert.Equal(1, Count(mails, "to", address))
    End Sub
End Class
