''' <summary>Driver web accounts (DR11-DR14), driver applications (DR15-DR20) and transfers (DR21).</summary>
Public Class DriverAccountTests
    Inherits DriverTestData

    ''' <summary>
    ''' Runs action with the company's web-application e-mail set (from apps@example.com, body
    ''' "#APPLICANTNAME# for #CUSTOMERNAME#"), then puts the Company columns back.
    ''' </summary>
    Private Shared Sub WithSubmittedMail(action As Action)
        ' Adds a sender row with the next id taken by hand (MAX plus one, or 1 on an empty table),
        ' then reads back the largest id, which is the one just inserted.
        Dim fromId = CInt(Scalar("INSERT INTO CompanyEmails (id, Address) SELECT ISNULL(MAX(id), 0) + 1, 'apps@example.com' FROM CompanyEmails;
            SELECT MAX(id) FROM CompanyEmails"))
        ' The three Company columns are saved first so the Finally block can restore them whatever
        ' the action does.
        Dim saved = {Scalar("SELECT emailWebAppSubmittedFromId FROM Company"), Scalar("SELECT emailWebAppSubmittedSubject FROM Company"),
                     Scalar("SELECT emailWebAppSubmittedBody FROM Company")}
        ' The body uses two placeholders, which Mails expects filled as the applicant's "Last,
        ' First" name and the contract name.
        Scalar("UPDATE Company SET emailWebAppSubmittedFromId=@f, emailWebAppSubmittedSubject='Application', emailWebAppSubmittedBody='#APPLICANTNAME# for #CUSTOMERNAME#'", "f", fromId)
        Try
            action()
        Finally
            ' Only the Company columns are restored; the CompanyEmails sender row stays in the
            ' table.
            Scalar("UPDATE Company SET emailWebAppSubmittedFromId=@f, emailWebAppSubmittedSubject=@s, emailWebAppSubmittedBody=@b", "f", saved(0), "s", saved(1), "b", saved(2))
        End Try
    End Sub

    Private Shared Function Mails(addresses As String) As Integer
        ' CHARINDEX counts each sent mail whose single recipient appears inside the ";"-joined
        ' list; the tests expect one mail per address.
        Return Count("SELECT COUNT(*) FROM AutomationServer_EmailsSent WHERE EmailFrom='apps@example.com' AND EmailBody='Lee, Ann for Acme' AND CHARINDEX(EmailTo, @a) > 0", "a", addresses)
    End Function

    <Fact>
    Public Sub CreateAndSaveWriteTheAccount()
        Dim a = NewAccount("Ann", "Lee")
        Assert.True(a.id > 0)
        ' A freshly created account has a creation date, but no last login and no password hash
        ' until ChangePassword runs.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_DriverAccount WHERE id=@id AND email=@e AND nameLast='Lee' AND dateCreated IS NOT NULL AND dateLastLogin IS NULL AND passwordHash IS NULL", "id", a.id, "e", a.email))

        a.phone = "555-0199"
        a.Save()
        Assert.Equal("555-0199", Scalar("SELECT phone FROM web_DriverAccount WHERE id=@id", "id", a.id))

        Dim plain As New DriverAccount With {.nameFirst = "Jo", .nameLast = "Roe", .email = Unique("plain") & "@example.com", .phone = ""}
        ' nameFull is "Last, First " with a trailing space when there is no middle name or suffix.
        Assert.Equal("Roe, Jo ", plain.nameFull)
        ' Save on an account without an id inserts it, just as Create does.
        plain.Save()
        Assert.Equal("Roe, Jo ", New DriverAccount(plain.id).nameFull)
    End Sub

    <Fact>
    Public Sub LoadByIdOrEmail()
        Dim a = NewAccount("Ann", "Lee")
        a.nameSuffix = "Jr"
        a.Update()

        ' With a suffix set, nameFull ends in ", " plus the suffix after the middle name.
        Assert.Equal("Lee, Ann B, Jr", New DriverAccount(a.id).nameFull)
        ' The String constructor loads the account by e-mail, and the Integer one loads it by id.
        Dim byEmail As New DriverAccount(a.email)
        Assert.Equal(a.id, byEmail.id)
        Assert.Equal(#1/2/1980#, byEmail.dateBirth)
        ' dateLastLogin is nullable and stays Nothing until a password login.
        Assert.Null(byEmail.dateLastLogin)
    End Sub

    <Fact>
    Public Sub LogInStampsTheAccountAndLogsTheLogin()
        Dim a = NewAccount("Ann", "Lee")
        a.ChangePassword("S3cret!")

        ' The two-string constructor is the login: it checks the password, stamps dateLastLogin
        ' and writes a "driver" row to web_Logins.
        Dim signedIn As New DriverAccount(a.email, "S3cret!")
        Assert.Equal(a.id, signedIn.id)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_DriverAccount WHERE id=@id AND dateLastLogin IS NOT NULL", "id", a.id))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_Logins WHERE type='driver' AND accountId=@id AND dateLogged IS NOT NULL", "id", a.id))
    End Sub

    <Fact>
    Public Sub ChangePasswordStoresSaltAndHashAndDropsDriverResets()
        Dim a = NewAccount("Ann", "Lee")
        For Each type In {"DriverAccount", "ClientAccount"}
            ' One reset code is added per account type for the same id, so the test can show that
            ' only the driver's reset is removed.
            Scalar("INSERT INTO web_PasswordReset (dateCreated, accountType, accountId, code) VALUES (GETDATE(), @t, @id, @c)", "t", type, "id", a.id, "c", Unique(type))
        Next
        a.ChangePassword("S3cret!")

        ' The stored salt is 64 bytes and the hash is 32, matching GenerateSalt and Hash.
        Assert.Equal(64, CType(Scalar("SELECT passwordSalt FROM web_DriverAccount WHERE id=@id", "id", a.id), Byte()).Length)
        Assert.Equal(32, CType(Scalar("SELECT passwordHash FROM web_DriverAccount WHERE id=@id", "id", a.id), Byte()).Length)
        Assert.Equal(0, Count("SELECT COUNT(*) FROM web_PasswordReset WHERE accountType='DriverAccount' AND accountId=@id", "id", a.id))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_PasswordReset WHERE accountType='ClientAccount' AND accountId=@id", "id", a.id))
        ' After a second change, the first password no longer logs in; a failed login throws
        ' ArgumentOutOfRangeException.
        a.ChangePassword("0ther!")
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DriverAccount(a.email, "S3cret!"))
    End Sub

    <Fact>
    Public Sub AccountRefusesAKnownEmailAWrongPasswordAndUnknownAccounts()
        Dim a = NewAccount("Ann", "Lee")
        a.ChangePassword("S3cret!")
        ' This account reuses an existing e-mail, so Create throws, leaves id at 0 and writes no
        ' second row.
        Dim twin As New DriverAccount With {.nameFirst = "Jo", .nameMiddle = "", .nameLast = "Doe", .nameSuffix = "", .email = a.email, .phone = ""}
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() twin.Create())
        Assert.Equal("The user already exists.", ex.Message)
        Assert.Equal(0, twin.id)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_DriverAccount WHERE email=@e", "e", a.email))

        ' A wrong password, an unknown e-mail with or without a password, and a negative id all
        ' throw the same exception type, and none of these failed attempts is logged.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DriverAccount(a.email, "wrong"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DriverAccount(Unique("nobody") & "@example.com", "S3cret!"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DriverAccount(-a.id))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DriverAccount(Unique("nobody") & "@example.com"))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM web_Logins WHERE type='driver' AND accountId=@id", "id", a.id))
    End Sub

    <Fact>
    Public Sub LoadApplicationWithClientAndLicence()
        Dim appId = NewApplication(NewAccount("Ann", "Lee").id, NewContract("Acme"), "submitted")
        Scalar("INSERT INTO web_DriverApplicationLicenses (appId, Endorsements) VALUES (@id, 'CDL-A')", "id", appId)

        ' The summary joins the contract for the client name and masks the applicant's SSN to its
        ' last four digits; transferId is 0 when no transfer row exists.
        Dim s As New DriverApplicationSummary(appId)
        Assert.Equal("submitted", s.status)
        Assert.Equal("Client", s.responsible)
        Assert.Equal("Acme", s.clientName)
        Assert.Equal("Lee, Ann", s.applicantName)
        Assert.Equal("***-**-6789", s.applicantSocialMasked)
        Assert.True(s.includeDach)
        Assert.Equal(0, s.transferId)
    End Sub

    <Fact>
    Public Sub LatestApplicationForAnAccountAndContract()
        Dim accountId = NewAccount("Ann", "Lee").id, contractId = NewContract("Acme")
        NewApplication(accountId, contractId, "submitted", #1/1/2020#)
        Dim february = NewApplication(accountId, contractId, "incomplete", #2/1/2020#)

        ' With two applications for the same account and contract, the (account, contract)
        ' constructor picks the one with the later date.
        Assert.Equal(february, New DriverApplicationSummary(accountId, contractId).id)
        ' When nothing matches, the summary has id 0 but keeps the account and contract ids it was
        ' asked for.
        Dim none As New DriverApplicationSummary(-accountId, contractId)
        Assert.Equal(0, none.id)
        Assert.Equal(-accountId, none.driverAccountId)
        Assert.Equal(contractId, none.contractId)
    End Sub

    <Fact>
    Public Sub ApplicationIdsAndContractsMustExist()
        Dim accountId = NewAccount("Ann", "Lee").id
        Dim inactive = NewContract("Acme")
        Scalar("UPDATE ServiceContract SET Status='Inactive' WHERE ID=@id", "id", inactive)

        ' An inactive or missing contract throws naming contractId, and a missing application
        ' throws naming appId, both in the constructor and in Delete.
        Assert.Equal("contractId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DriverApplicationSummary(accountId, inactive)).ParamName)
        Assert.Equal("contractId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DriverApplicationSummary(accountId, -inactive)).ParamName)
        Assert.Equal("appId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New DriverApplicationSummary(-accountId)).ParamName)
        Assert.Equal("appId", Assert.Throws(Of ArgumentOutOfRangeException)(Sub() DriverApplicationSummary.Delete(-accountId, "ops")).ParamName)
        ' A missing transfer does not throw; it just leaves id at 0.
        Dim xfer As New DriverMoveApplicationSummary(-accountId)
        Assert.Equal(0, xfer.id)
        ' An application or transfer whose contract is gone still loads.
        Assert.Equal("", New DriverApplicationSummary(NewApplication(accountId, -accountId, "submitted")).clientName)
        ' A transfer whose application and contract ids match nothing loads with empty names and
        ' zero ids.
        Dim orphan As New DriverMoveApplicationSummary(Insert("web_DriverMoveApplication", "appId", -accountId, "previousContractId", -accountId))
        Assert.Equal({"", "", "0", "0"}, {orphan.sourceName, orphan.targetName, orphan.driverAccountId.ToString, orphan.targetId.ToString})
    End Sub

    <Fact>
    Public Sub StartApplicationLinksItToTheOneItReplaces()
        Dim accountId = NewAccount("Ann", "Lee").id, contractId = NewContract("Acme")
        Dim first As New DriverApplicationSummary(accountId, contractId)
        ' Create on a summary with no id starts an incomplete, driver-editable application and
        ' writes no "[New Application]" log row.
        first.Create("x")
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_DriverApplication WHERE id=@id AND driverAccountId=@a AND clientId=@c AND status='incomplete' AND canDriverEdit=1", "id", first.id, "a", accountId, "c", contractId))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM EditLog WHERE FieldName='[New Application]' AND NewValue=@n", "n", first.id.ToString))

        Dim again As New DriverApplicationSummary(first.id)
        ' Create on a loaded application starts a new one and writes two "[New Application]" log
        ' rows, one under each id, both recording old id to new id.
        again.Create("x")
        Assert.NotEqual(first.id, again.id)
        Assert.Equal(2, Count("SELECT COUNT(*) FROM EditLog WHERE Item='WebApp' AND EditBy='[Driver]' AND FieldName='[New Application]' AND OldValue=@os AND NewValue=@ns AND ItemID IN (@o, @n)",
                              "os", first.id.ToString, "ns", again.id.ToString, "o", first.id, "n", again.id))

        ' From a submitted application in transfer: the new one starts editable, with no page and no transfer.
        Dim submitted = NewApplication(accountId, contractId, "submitted")
        ' Sets up that case: the application sits on the submit page and has a transfer row.
        Scalar("UPDATE web_DriverApplication SET currentFile='Submit.aspx' WHERE id=@id; INSERT INTO web_DriverMoveApplication (appId) VALUES (@id)", "id", submitted)
        Dim renewed As New DriverApplicationSummary(submitted)
        renewed.Create("x")
        Assert.Equal(0, renewed.transferId)
        ' After Create and Update, the new application is editable with no page, and no
        ' canDriverEdit change is logged.
        renewed.Update("x")
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_DriverApplication WHERE id=@id AND canDriverEdit=1 AND currentFile IS NULL", "id", renewed.id))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM EditLog WHERE Item='WebApp' AND ItemID=@id AND FieldName='canDriverEdit'", "id", renewed.id))
    End Sub

    <Fact>
    Public Sub UpdateApplicationSavesPageAndStatusAndLogsTheChange()
        Dim appId = NewApplication(NewAccount("Ann", "Lee").id, NewContract("Acme"), "submitted")
        Dim s As New DriverApplicationSummary(appId)
        s.status = "in review"
        s.currentFile = "Review.aspx"
        ' Update stores status and page and moves dateUpdated forward; exactly one log row is
        ' written, for status with its old and new values, so the page change is not logged.
        s.Update("rev")

        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_DriverApplication WHERE id=@id AND status='in review' AND currentFile='Review.aspx' AND dateUpdated>@d", "id", appId, "d", #1/1/2020#))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM EditLog WHERE Item='WebApp' AND ItemID=@id", "id", appId))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM EditLog WHERE Item='WebApp' AND ItemID=@id AND EditBy='rev' AND FieldName='status' AND OldValue='submitted' AND NewValue='in review'", "id", appId))
    End Sub

    <Fact>
    Public Sub ResubmitLocksEditingAndMailsOnlyWhenAllowed()
        Dim addresses = Unique("a") & "@example.com;" & Unique("b") & "@example.com"
        Dim contractId = 0
        ' Everything that could queue mail runs inside WithSubmittedMail, while the sender and
        ' body are set.
        WithSubmittedMail(Sub()
                              contractId = NewContract("Acme", submissionEmail:=addresses)
                              Dim accountId = NewAccount("Ann", "Lee").id
                              Dim quiet As New DriverApplicationSummary(NewApplication(accountId, contractId, "incomplete"))
                              Using cn As New SqlConnection(Database.ConnectionString)
                                  cn.Open()
                                  Using tr = cn.BeginTransaction
                                      ' The resubmit runs in the caller's transaction: it locks
                                      ' driver editing, while allowEmail set to False suppresses
                                      ' the mail.
                                      quiet.Update("rev", cn, tr, resubmit:=True, allowEmail:=False)
                                      tr.Commit()
                                  End Using
                              End Using
                              Assert.Equal(0, Mails(addresses))
                              Assert.Equal(0, Count("SELECT COUNT(*) FROM web_DriverApplication WHERE id=@id AND canDriverEdit=1", "id", quiet.id))

                              Dim s As New DriverApplicationSummary(NewApplication(accountId, contractId, "incomplete"))
                              s.Update("rev", resubmit:=True)
                          End Sub)
        ' Only the second resubmit, with mail allowed by default, queues mail: one per address, so
        ' two.
        Assert.Equal(2, Mails(addresses))
    End Sub

    <Fact>
    Public Sub SubmitMailsTheClientInTheCallersTransaction()
        Dim addresses = Unique("a") & "@example.com;" & Unique("b") & "@example.com"
        Dim appId = 0
        WithSubmittedMail(Sub()
                              appId = NewApplication(NewAccount("Ann", "Lee").id, NewContract("Acme", submissionEmail:=addresses), "incomplete")
                              Dim s As New DriverApplicationSummary(appId)
                              Using cn As New SqlConnection(Database.ConnectionString)
                                  cn.Open()
                                  Using tr = cn.BeginTransaction
                                      ' Submit works inside the given connection and transaction,
                                      ' so the commit makes both the status change and the queued
                                      ' mails visible.
                                      s.Submit("Driver", cn, tr)
                                      tr.Commit()
                                  End Using
                              End Using
                          End Sub)

        ' Submit sets status, moves to Submit.aspx, locks editing and stamps dateSubmitted.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_DriverApplication WHERE id=@id AND status='submitted' AND currentFile='Submit.aspx' AND canDriverEdit=0 AND dateSubmitted IS NOT NULL", "id", appId))
        Assert.Equal(2, Mails(addresses))
    End Sub

    <Fact>
    Public Sub SubmitLeavesNothingOnRollbackAndMailsNoOneWithoutAnAddress()
        Dim addresses = Unique("a") & "@example.com"
        Dim rolledBack = 0, noAddress = 0, before = 0
        WithSubmittedMail(Sub()
                              Dim accountId = NewAccount("Ann", "Lee").id
                              rolledBack = NewApplication(accountId, NewContract("Acme", submissionEmail:=addresses), "incomplete")
                              ' This contract is created without a submission address, so
                              ' submitting its application queues no mail but still marks it
                              ' submitted.
                              noAddress = NewApplication(accountId, NewContract("Acme"), "incomplete")
                              Dim first As New DriverApplicationSummary(rolledBack), second As New DriverApplicationSummary(noAddress)
                              before = Count("SELECT COUNT(*) FROM AutomationServer_EmailsSent")
                              Using cn As New SqlConnection(Database.ConnectionString)
                                  cn.Open()
                                  Using tr = cn.BeginTransaction
                                      first.Submit("Driver", cn, tr)
                                      ' Rolling back undoes both the status change and the mail
                                      ' queued in the same transaction.
                                      tr.Rollback()
                                  End Using
                                  Using tr = cn.BeginTransaction
                                      second.Submit("Driver", cn, tr)
                                      tr.Commit()
                                  End Using
                              End Using
                          End Sub)

        Assert.Equal("incomplete", Scalar("SELECT status FROM web_DriverApplication WHERE id=@id", "id", rolledBack))
        Assert.Equal("submitted", Scalar("SELECT status FROM web_DriverApplication WHERE id=@id", "id", noAddress))
        ' The total mail count is unchanged: the rolled-back mail is gone, and the application
        ' with no address never queued one.
        Assert.Equal(before, Count("SELECT COUNT(*) FROM AutomationServer_EmailsSent"))
    End Sub

    <Fact>
    Public Sub RejectAndDeleteOnlyChangeTheStatus()
        Dim accountId = NewAccount("Ann", "Lee").id, contractId = NewContract("Acme")
        Dim rejected = NewApplication(accountId, contractId, "submitted"), deleted = NewApplication(accountId, contractId, "submitted")
        Dim s As New DriverApplicationSummary(rejected)
        ' Reject and the shared Delete change only the status, to "rejected" and "deleted", and
        ' the rows remain.
        s.Reject("ops")
        DriverApplicationSummary.Delete(deleted, "ops")

        Assert.Equal("rejected", Scalar("SELECT status FROM web_DriverApplication WHERE id=@id", "id", rejected))
        Assert.Equal("deleted", Scalar("SELECT status FROM web_DriverApplication WHERE id=@id", "id", deleted))
    End Sub

    <Fact>
    Public Sub TransferLoadsSavesItsPageAndCompletes()
        Dim ids = MovedDriver()
        ' Of the ids MovedDriver returns, index 1 is used as the application and index 3 as the
        ' expected transfer target.
        Dim appId = ids(1)
        Dim xferId = CInt(Scalar("SELECT id FROM web_DriverMoveApplication WHERE appId=@id", "id", appId))
        ' While its transfer is open, the application summary reports that transfer's id.
        Assert.Equal(xferId, New DriverApplicationSummary(appId).transferId)

        Dim x As New DriverMoveApplicationSummary(xferId)
        Assert.Equal({"Acme", "Beta"}, {x.sourceName, x.targetName})
        Assert.Equal(ids(3), x.targetId)
        ' An unset page reads as empty text.
        Assert.Equal("", x.currentPage)
        Assert.False(x.isComplete)
        x.currentPage = "Step2.aspx"
        x.Update()
        Assert.Equal("Step2.aspx", New DriverMoveApplicationSummary(xferId).currentPage)

        ' Complete marks the transfer done, leaves the application submitted and detaches it, so
        ' its transferId reads 0.
        x.Complete()
        Assert.True(x.isComplete)
        Assert.True(New DriverMoveApplicationSummary(xferId).isComplete)
        Dim app As New DriverApplicationSummary(appId)
        Assert.Equal("submitted", app.status)
        Assert.Equal(0, app.transferId)
    End Sub
End Class
