''' <summary>
''' Round-trips contract lookup records (end reasons, specialist loads, notes, service items, and
''' onsite reports with their templates) through the test database. The tests check what each
''' Create, Save, Update and Delete writes, and which exceptions guard missing or referenced rows.
''' Mail checks take the highest queued e-mail ID before an action and then read only the rows after
''' it, so mail queued by other tests is ignored. The UserID 1 template is the shared fallback that
''' SharedTemplate inserts at most once and the report tests compare against.
''' </summary>
Public Class ContractLookupTests
    Inherits SettingsRows

    ''' <summary>The e-mails queued after the given mark, as "To|Body" lines.</summary>
    Private Shared Function MailsAfter(mark As Integer) As List(Of String)
        ' The mark excludes every e-mail queued before the caller's action, and ordering by ID
        ' keeps the returned lines in queue order.
        Dim mails = Rows("SELECT EmailTo, EmailSubject, EmailBody FROM AutomationServer_EmailsSent WHERE ID>@mark ORDER BY ID", "mark", mark)
        ' Every mail after the mark must carry the contract-change subject, so an unrelated mail
        ' inside the window fails the test instead of being counted.
        Assert.All(mails, Sub(m) Assert.Equal("Notification of Changes to Service Contract", m(1)))
        ' Each line joins the recipients and the body with a bar, so an assertion can match the
        ' end of the recipient list followed by "|".
        Return mails.Select(Function(m) CStr(m(0) & "|" & m(2))).ToList()
    End Function

    Private Shared Function MailMark() As Integer
        ' ISNULL turns an empty table into 0, so the first mail ever queued still has an ID above
        ' the mark.
        Return CInt(Scalar("SELECT ISNULL(MAX(ID), 0) FROM AutomationServer_EmailsSent"))
    End Function

    ''' <summary>The report template of UserID 1 that every user falls back to (one row, made once).</summary>
    Private Shared Function SharedTemplate() As String
        ' The IF NOT EXISTS guard inserts the UserID 1 row at most once; an existing row keeps its
        ' data, so the next line returns whatever is stored rather than the literal.
        Scalar("IF NOT EXISTS (SELECT * FROM OnsiteContractTemplate WHERE UserID=1) INSERT INTO OnsiteContractTemplate (UserID, ReportData) VALUES (1, @data)", "data", "Shared [HOS]")
        Return CStr(Scalar("SELECT TOP 1 ReportData FROM OnsiteContractTemplate WHERE UserID=1"))
    End Function

    <Fact>
    Public Sub EndReasonIsCreatedListedUpdatedAndDeletedWithEvents()
        Connect()
        ' The handlers are held in variables so the Finally block can remove the very same
        ' delegates; the events are reached through the type, so a leftover handler would keep
        ' firing in later tests.
        Dim heard As New List(Of String)
        Dim onCreate As ContractEndReason.DataEventing.CreationEventHandler = Sub(id, name) heard.Add("created " & id & " " & name)
        Dim onUpdate As ContractEndReason.DataEventing.UpdateEventHandler = Sub(id, name) heard.Add("updated " & id & " " & name)
        Dim onDelete As ContractEndReason.DataEventing.DeletionEventHandler = Sub(id) heard.Add("deleted " & id)
        AddHandler ContractEndReason.DataEventing.Creation, onCreate
        AddHandler ContractEndReason.DataEventing.Update, onUpdate
        AddHandler ContractEndReason.DataEventing.Deletion, onDelete
        Try
            Dim sold As New ContractEndReason() With {.name = "Reason Sold business"}
            ' Create and Save both insert here, since neither object has an id yet, and each
            ' raises Creation with the new id and name.
            sold.Create("amy")
            Dim closed As New ContractEndReason() With {.name = "Reason Closed"}
            closed.Save("amy")
            Dim ids = ContractEndReason.List().Select(Function(pair) pair.Key).ToList()
            ' The reason created second is expected to list first, so List does not follow
            ' creation order.
            Assert.True(ids.IndexOf(closed.id) < ids.IndexOf(sold.id))

            sold.name = "Reason Sold"
            ' Save on an object that has an id updates it: enteredBy keeps the creator, editedBy
            ' takes the new user, and Update fires instead of Creation.
            sold.Save("bob")
            Dim loaded As New ContractEndReason(sold.id)
            Assert.Equal("Reason Sold", loaded.name)
            Assert.Equal("amy", loaded.enteredBy)
            Assert.Equal("bob", loaded.editedBy)

            ' The id is copied before Delete, as other lookup types in this file reset id to 0
            ' when deleted.
            Dim closedId = closed.id
            closed.Delete()
            Assert.False(ContractEndReason.List().ContainsKey(closedId))
            ' Exact event order: two creations, one update and one deletion; the Deletion handler
            ' receives only the id.
            Assert.Equal({"created " & sold.id & " Reason Sold business", "created " & closedId & " Reason Closed",
                          "updated " & sold.id & " Reason Sold", "deleted " & closedId}, heard)
        Finally
            RemoveHandler ContractEndReason.DataEventing.Creation, onCreate
            RemoveHandler ContractEndReason.DataEventing.Update, onUpdate
            RemoveHandler ContractEndReason.DataEventing.Deletion, onDelete
        End Try
    End Sub

    <Fact>
    Public Sub EndReasonInUseIsKeptAndAMissingOneIsRefused()
        Dim reason As New ContractEndReason() With {.name = "Reason Merged"}
        reason.Create("amy")
        ' A contract that points at the reason through ContractEndReasonID puts it in use, so
        ' Delete must throw and the row must stay.
        NewContract("End Reason Freight", "ContractEndReasonID", reason.id)
        Dim refused = Assert.Throws(Of InvalidOperationException)(Sub() reason.Delete())
        Assert.Contains("cannot be deleted", refused.Message)
        Assert.Equal("Reason Merged", New ContractEndReason(reason.id).name)

        ' An id 100000 above a freshly created one is taken as absent; the constructor throws
        ' ArgumentOutOfRangeException naming reasonId.
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ContractEndReason(reason.id + 100000))
        Assert.Equal("reasonId", missing.ParamName)
    End Sub

    <Fact>
    Public Sub ContractLoadQueuesANoticeWhenTheSpecialistChanges()
        Dim contractId = NewContract("Load Freight")
        InsertRow("Employee", "ID", 610501, "LastName", "Doe", "FirstName", "Jane", "Email", "jane@load.example")
        InsertRow("Employee", "ID", 610502, "LastName", "Roe", "FirstName", "Rick", "Email", "rick@load.example")
        Dim mark = MailMark()
        ' A travelLoad of NaN stands for no value; the reload below shows that NaN comes back as
        ' NaN.
        Dim load As New ContractLoad() With {.contractId = contractId, .contractSpecialistId = 610501, .contractLoad = 3.5,
                                             .contractOvernight = 1, .travelLoad = Double.NaN}
        ' Create and Update together queue exactly one mail, reporting the specialist going from
        ' none, shown as " - 0", to the new employee; the load change adds no mail of its own.
        load.Create("amy")
        load.contractLoad = 4
        load.Update("amy")

        Dim loaded As New ContractLoad(load.id)
        Assert.Equal(4.0, loaded.contractLoad)
        Assert.True(Double.IsNaN(loaded.travelLoad))
        Dim mails = MailsAfter(mark)
        Assert.Single(mails)
        ' Recipients are the old and new specialists joined by ";"; with no old specialist the
        ' list starts with an empty entry, hence the leading ";".
        Assert.Contains(";jane@load.example|", mails(0))
        Assert.Contains("user amy made these changes to the contract Load Freight - " & contractId, mails(0))
        Assert.Contains("Specialist changed from ' - 0' to 'Doe, Jane - 610501'", mails(0))

        mark = MailMark()
        loaded.contractSpecialistId = 610502
        loaded.travelLoad = 2
        ' Save on a loaded record updates it, and a specialist change mails both the previous and
        ' the new specialist in one message.
        loaded.Save("bob")
        mails = MailsAfter(mark)
        Assert.Single(mails)
        Assert.Contains("jane@load.example;rick@load.example|", mails(0))
        Assert.Contains("Specialist changed from 'Doe, Jane - 610501' to 'Roe, Rick - 610502'", mails(0))
        ' The same Save also replaced the NaN travelLoad with a real value.
        Assert.Equal(2.0, New ContractLoad(load.id).travelLoad)
    End Sub

    <Fact>
    Public Sub ContractLoadDeletionNoticesTheSpecialistLeaving()
        Dim contractId = NewContract("Load Haulage")
        InsertRow("Employee", "ID", 610503, "LastName", "Poe", "FirstName", "Pat", "Email", "pat@load.example")
        Dim load As New ContractLoad() With {.contractId = contractId, .contractSpecialistId = 610503, .contractLoad = 1}
        load.Create("amy")
        Dim loadId = load.id
        Dim mark = MailMark()
        ' Delete reports the specialist leaving as a change to " - 0" and removes the row, so
        ' loading the old id throws naming loadId.
        load.Delete("cy")

        Dim mails = MailsAfter(mark)
        Assert.Single(mails)
        Assert.Contains("Specialist changed from 'Poe, Pat - 610503' to ' - 0'", mails(0))
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ContractLoad(loadId))
        Assert.Equal("loadId", missing.ParamName)
    End Sub

    <Fact>
    Public Sub ContractNoteIsSavedLoadedAndDeleted()
        Dim contractId = NewContract("Note Freight")
        Dim call1 As New ContractNote() With {.contractId = contractId, .note = "Called owner", .shortDescription = "call"}
        ' noteDate is left unset here; the loaded note shows today, so storing a note fills a
        ' missing date with today.
        call1.Save("amy")
        Dim call2 As New ContractNote() With {.contractId = contractId, .note = "Sent forms", .shortDescription = "", .noteDate = #4/1/2024#}
        call2.Create("amy")

        Dim loaded As New ContractNote(call1.id)
        Assert.Equal("Called owner", loaded.note)
        Assert.Equal(Today, loaded.noteDate)
        Assert.Equal("call", loaded.shortDescription)
        Assert.Equal(#4/1/2024#, New ContractNote(call2.id).noteDate)

        ' ContractNote.Delete is shared and takes an id; the other note on the same contract is
        ' left intact.
        ContractNote.Delete(call1.id)
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ContractNote(call1.id))
        Assert.Equal("noteId", missing.ParamName)
        Assert.Equal("Sent forms", New ContractNote(call2.id).note)
    End Sub

    <Fact>
    Public Sub ContractNoteDeletedElsewhereIsStoredAgainOnUpdate()
        Dim note As New ContractNote() With {.contractId = NewContract("Note Haulage"), .note = "First", .shortDescription = ""}
        note.Save("amy")
        Dim oldId = note.id
        ContractNote.Delete(oldId)
        note.note = "Again"
        ' Update on a note whose row was deleted elsewhere stores it again as a new row and gives
        ' the object the new id instead of failing.
        note.Update("bob")
        Assert.NotEqual(oldId, note.id)
        Assert.Equal("Again", New ContractNote(note.id).note)
    End Sub

    <Fact>
    Public Sub ServiceItemsAreListedUnderTheirCategory()
        ' An item without a categoryId acts as a category; the items below point at it through
        ' categoryId.
        Dim category As New ContractServiceItem() With {.name = "Item Drug testing", .description = "", .code = "DT"}
        category.Create("amy")
        Dim pool As New ContractServiceItem() With {.name = "Item Random pool", .description = "d", .code = "", .categoryId = category.id}
        pool.Create("amy")
        Dim review As New ContractServiceItem() With {.name = "Item Annual review", .description = "d", .code = "AR",
                                                       .categoryId = category.id, .orderBy = 2, .frequencyInDays = 365}
        review.Save("amy")

        ' ListNonCategories leaves out the category, and review (orderBy 2) must come before pool,
        ' whose orderBy was never set.
        Dim ids = ContractServiceItem.ListNonCategories().Select(Function(pair) pair.Key).ToList()
        Assert.DoesNotContain(category.id, ids)
        Assert.True(ids.IndexOf(review.id) >= 0 AndAlso ids.IndexOf(review.id) < ids.IndexOf(pool.id))
        ' A frequencyInDays that was never set is written as NULL, not 0.
        Assert.True(IsDBNull(Scalar("SELECT FrequencyInDays FROM ContractServiceItems WHERE ID=@id", "id", pool.id)))
        Dim loaded As New ContractServiceItem(review.id)
        Assert.Equal(2, loaded.orderBy)
        Assert.Equal(365, loaded.frequencyInDays)
        ' orderBy is nullable and reads back as Nothing when it was never set.
        Assert.Null(New ContractServiceItem(pool.id).orderBy)

        loaded.name = "Item Biennial review"
        loaded.Update("bob")
        Assert.Equal("Item Biennial review", New ContractServiceItem(review.id).name)
    End Sub

    <Fact>
    Public Sub ServiceItemRefusesSubcategoriesAndDeletionInUse()
        Dim category As New ContractServiceItem() With {.name = "Item Audits", .description = "", .code = ""}
        category.Create("amy")
        Dim used As New ContractServiceItem() With {.name = "Item Mock audit", .description = "", .code = "", .categoryId = category.id}
        used.Create("amy")
        Dim spare As New ContractServiceItem() With {.name = "Item Spare", .description = "", .code = "", .categoryId = category.id}
        spare.Create("amy")

        ' Giving a category a parent would make it a subcategory; Update refuses with this exact
        ' message and the stored categoryId stays 0.
        category.categoryId = used.id
        Dim refused = Assert.Throws(Of InvalidOperationException)(Sub() category.Update("amy"))
        Assert.Equal("Cannot create subcategories!", refused.Message)
        Assert.Equal(0, New ContractServiceItem(category.id).categoryId)

        ' Mapping the item to a contract through ContractServiceMap puts it in use, so Delete
        ' throws and the row stays.
        InsertRow("ContractServiceMap", "ServiceContractID", NewContract("Item Freight"), "ServiceItemID", used.id)
        Assert.Throws(Of InvalidOperationException)(Sub() used.Delete())
        Assert.Equal("Item Mock audit", New ContractServiceItem(used.id).name)

        Dim spareId = spare.id
        ' Deleting an unused item resets the object's id to 0, and loading the old id throws
        ' naming itemId.
        spare.Delete()
        Assert.Equal(0, spare.id)
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ContractServiceItem(spareId))
        Assert.Equal("itemId", missing.ParamName)
    End Sub

    <Fact>
    Public Sub OnsiteReportIsFilledFromTheUsersTemplate()
        Dim contractId = NewContract("Onsite Freight", "PrimaryContactAddress", "1 Main St", "PrimaryContactCity", "Austin",
                                     "PrimaryContactState", "TX", "PrimaryContactZip", "78701")
        ' The per-user template mixes known placeholders, an unknown one and literal separators;
        ' the expected text shows [NOPE] replaced by nothing.
        Insert("OnsiteContractTemplate", "UserID", 610801, "ReportData", "C:[CLIENT_NAME_AND_ADDRESS]|H:[HOS]|[NOPE]|[DRIVER_ISSUES]|[VEHICLE_ISSUES]|[COMP_CONTACT_INFO]")
        Const issueColumns = "ItemID IssueDate DueDate Priority EnteredBy EnteredDate EditedBy EditedDate"
        InsertFilled("Issues", issueColumns, "ContractID", contractId, "Category", "Driver", "Status", "Open", "ItemDesc", "John Roe", "Description", "MC MVR Expire (auto added)", "ItemID", 0)
        InsertFilled("Issues", issueColumns, "ContractID", contractId, "Category", "Vehicle", "Status", "Open", "ItemDesc", "Truck 9", "Description", "Brakes worn (Auto Issue)", "ItemID", 0)
        InsertFilled("Issues", issueColumns, "ContractID", contractId, "Category", "Vehicle", "Status", "Closed", "ItemDesc", "Truck 8", "Description", "Fixed", "ItemID", 0)

        Dim report As New OnsiteContract() With {.contractId = contractId, .notes = ""}
        ' The second argument replaces [HOS]; each line of an address block ends with the RTF
        ' control word {\line}.
        report.FillFromTemplateFor(610801, "ok")
        Dim company = CompanySettings.LoadCached()
        ' Only open issues are listed, so the closed vehicle row is absent. "(auto added)" is cut,
        ' and an explanation is appended for the MVR issue. "(Auto Issue)" is cut, leaving a
        ' trailing space. The company block comes from the cached settings.
        Assert.Equal("C:Onsite Freight{\line}1 Main St{\line}Austin, TX 78701{\line}|H:ok||" &
                     "* John Roe - MC MVR Expire  (MVR needs to be completed after the Medical Card has been submitted to the State.){\line}|" &
                     "* Truck 9 - Brakes worn {\line}|" &
                     company.name & "{\line}" & company.address1 & "{\line}" & company.city & ", " & company.state & " " & company.zip & "{\line}",
                     report.reportData)

        ' Saving stamps reportDate with today, and the loaded copy must hold identical report
        ' text.
        report.Save("amy")
        Dim loaded As New OnsiteContract(report.id)
        Assert.Equal(report.reportData, loaded.reportData)
        Assert.Equal(Today, loaded.reportDate)
        Dim reportId = report.id
        ' Delete resets the object's id to 0, and loading the old id throws naming reportId.
        report.Delete()
        Assert.Equal(0, report.id)
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New OnsiteContract(reportId))
        Assert.Equal("reportId", missing.ParamName)
    End Sub

    <Fact>
    Public Sub OnsiteReportFallsBackToTheSharedTemplate()
        Dim shared1 = SharedTemplate()
        Dim report As New OnsiteContract() With {.contractId = NewContract("Onsite Haulage"), .notes = ""}
        ' This user has no template of its own, so the shared UserID 1 template is used and only
        ' its [HOS] placeholder changes.
        report.FillFromTemplateFor(610802, "hours fine")
        Assert.Equal(shared1.Replace("[HOS]", "hours fine"), report.reportData)
    End Sub

    <Fact>
    Public Sub ReportTemplateIsCopiedFromTheSharedOneAndSavedPerUser()
        Dim shared1 = SharedTemplate()
        SignIn(610901)
        ' With no stored template for the signed-in user, the parameterless constructor returns a
        ' copy of the shared one, still carrying ID 0 and UserID 1.
        Dim template As New OnsiteContractTemplate()
        Assert.Equal(0, template.ID)
        Assert.Equal(1, template.UserID)
        Assert.Equal(shared1, template.ReportData)

        template.UserID = 610901
        template.ReportData = "Mine [HOS]"
        template.OutlookLocation = Nothing ' as when no stored template was found
        ' Because ID is 0, Save inserts a row and sets ID; an OutlookLocation of Nothing is stored
        ' and reads back as an empty string.
        template.Save()
        Assert.True(template.ID > 0)
        Dim loaded As New OnsiteContractTemplate()
        Assert.Equal(template.ID, loaded.ID)
        Assert.Equal({"Mine [HOS]", ""}, {loaded.ReportData, loaded.OutlookLocation})

        loaded.ReportData = "Mine again"
        ' Save on a loaded template updates its row: the user keeps exactly one row and the shared
        ' template is untouched.
        loaded.Save()
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM OnsiteContractTemplate WHERE UserID=610901")))
        Assert.Equal("Mine again", New OnsiteContractTemplate().ReportData)
        Assert.Equal(shared1, CStr(Scalar("SELECT TOP 1 ReportData FROM OnsiteContractTemplate WHERE UserID=1")))
    End Sub
End Class
