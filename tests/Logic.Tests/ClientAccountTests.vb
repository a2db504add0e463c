''' <summary>
''' Tests ClientAccount against the test database. Areas covered are: Create, load, Save, Update and
''' Delete together with the contract and permission maps; the EditLog rows and the shared Creation,
''' Update and Deletion events; login by username and password; password changes; and contract and
''' agency access checks. NewAccount fills fixed name fields, builds the email from the username and
''' calls Create, so each test starts from a stored account. Count and LogOf read stored rows back
''' by account id.
''' </summary>
Public Class ClientAccountTests
    Private Shared Function NewAccount(username As String, Optional contractIds As Integer() = Nothing, Optional permIds As Integer() = Nothing) As ClientAccount
        ' If(contractIds, {}) turns an omitted list into an empty one, so Create always gets
        ' non-null ContractIds and PermissionIds.
        Dim account As New ClientAccount With {.username = username, .nameFirst = "Jane", .nameMiddle = "", .nameLast = "Doe", .nameSuffix = "",
            .email = username & "@client.example", .ContractIds = New List(Of Integer)(If(contractIds, {})), .PermissionIds = New List(Of Integer)(If(permIds, {}))}
        account.Create()
        Return account
    End Function

    Private Shared Function Count(sql As String, id As Integer) As Integer
        Return CInt(Scalar(sql, "id", id))
    End Function

    Private Shared Function LogOf(id As Integer, field As String) As String
        ' OldValue and NewValue are joined with '>' so one string shows a logged change, such as
        ' "Doe>Smith". A field with no log row is expected to come back as Nothing.
        Return CStr(Scalar("SELECT OldValue + '>' + NewValue FROM EditLog WHERE Item='ClientAccount' AND ItemID=@id AND FieldName=@field", "id", id, "field", field))
    End Function

    Private Shared Sub EnsurePermissions()
        ' Inserts the two permission rows only when neither id is present yet, so tests needing
        ' them can run in any order without inserting them twice.
        If CInt(Scalar("SELECT COUNT(*) FROM web_ClientPerms WHERE id IN (95001, 95002)")) = 0 Then
            Scalar("INSERT INTO web_ClientPerms (id, [name]) VALUES (95001, 'View drivers')")
            Scalar("INSERT INTO web_ClientPerms (id, [name]) VALUES (95002, 'Edit drivers')")
        End If
    End Sub

    <Fact>
    Public Sub ClientPortalLoginLoadsTheAccountAndRecordsTheLogin()
        SignIn(95101)
        Dim account = NewAccount("pr19.jdoe")
        account.ChangePassword("s3cret")

        ' The upper-case username must still sign in. A successful login sets dateLastLogin and
        ' adds one client row to web_Logins.
        Dim signedIn As New ClientAccount("PR19.JDOE", "s3cret")
        Assert.Equal(account.id, signedIn.id)
        Assert.Equal("pr19.jdoe@client.example", signedIn.email)
        Assert.False(Scalar("SELECT dateLastLogin FROM web_ClientAccount WHERE id=@id", "id", account.id) Is DBNull.Value)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM web_Logins WHERE type='client' AND accountId=@id", account.id))
    End Sub

    <Fact>
    Public Sub WrongPasswordOrUnknownUserIsRefusedWithoutALogin()
        SignIn(95101)
        Dim account = NewAccount("pr19.wrong")
        account.ChangePassword("s3cret")
        ' A wrong password and an unknown username fail alike, and neither may record a login or
        ' set dateLastLogin.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ClientAccount("pr19.wrong", "guess"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ClientAccount("pr19.nobody", "s3cret"))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM web_Logins WHERE type='client' AND accountId=@id", account.id))
        Assert.True(Scalar("SELECT dateLastLogin FROM web_ClientAccount WHERE id=@id", "id", account.id) Is DBNull.Value)
    End Sub

    <Fact>
    Public Sub ClientAccountIsCreatedUpdatedAndDeletedWithItsMapsLogAndEvents()
        SignIn(95102)
        EnsurePermissions()
        Dim plain As New ClientAccount With {.username = "pr20.plain", .nameFirst = "Jo", .nameLast = "Roe", .email = "", .ContractIds = New List(Of Integer), .PermissionIds = New List(Of Integer)}
        plain.Create()
        ' nameFull is "last, first " with a trailing space. A middle name left as Nothing gives
        ' the same text as the empty one from NewAccount.
        Assert.Equal("Roe, Jo ", New ClientAccount(plain.id).nameFull)
        Dim heard As New List(Of String)
        Dim onCreate As ClientAccount.DataEventing.CreationEventHandler = Sub(i) heard.Add("C" & i)
        Dim onUpdate As ClientAccount.DataEventing.UpdateEventHandler = Sub(i) heard.Add("U" & i)
        Dim onDelete As ClientAccount.DataEventing.DeletionEventHandler = Sub(i) heard.Add("D" & i)
        ' These are shared events, so the handlers are removed in Finally. Otherwise they would
        ' keep firing in later tests.
        AddHandler ClientAccount.DataEventing.Creation, onCreate
        AddHandler ClientAccount.DataEventing.Update, onUpdate
        AddHandler ClientAccount.DataEventing.Deletion, onDelete
        Try
            Dim id = NewAccount("pr20.jdoe", {95701, 95702}, {95001, 95002}).id
            ' Creation is logged under the field "(creation)" with empty old and new values, so
            ' the joined text is just ">".
            Assert.Equal(">", LogOf(id, "(creation)"))
            Assert.Equal("tester95102", CStr(Scalar("SELECT EditBy FROM EditLog WHERE Item='ClientAccount' AND ItemID=@id", "id", id)))
            Assert.Equal("pr20.jdoe", ClientAccount.ListAll()(id))
            Assert.Equal(id, Assert.Single(ClientAccount.ListForEmail("PR20.JDOE@client.example")).id)

            Dim loaded As New ClientAccount(id)
            Assert.Equal("Doe, Jane ", loaded.nameFull)
            Assert.Equal({"View drivers", "Edit drivers"}, loaded.Permissions)
            loaded.nameLast = "Smith"
            loaded.username = "pr20.jsmith"
            loaded.ContractIds = New List(Of Integer) From {95701}
            loaded.Save()
            Assert.Equal("pr20.jsmith", ClientAccount.ListAll()(id))
            Assert.Equal("Smith", CStr(Scalar("SELECT nameLast FROM web_ClientAccount WHERE id=@id", "id", id)))
            Assert.Equal("Doe>Smith", LogOf(id, "Last Name"))
            ' Contract ids are logged as comma-joined lists, old value before new.
            Assert.Equal("95701,95702>95701", LogOf(id, "Contract Ids"))
            Assert.Equal({95701}, New ClientAccount(id).ContractIds)
            Assert.Equal({95001, 95002}, New ClientAccount(id).PermissionIds)

            loaded.Delete()
            Assert.Equal(0, loaded.id)
            Assert.Equal(0, Count("SELECT COUNT(*) FROM web_ClientAccount WHERE id=@id", id) +
                Count("SELECT COUNT(*) FROM web_ClientPermsMap WHERE clientId=@id", id) +
                Count("SELECT COUNT(*) FROM web_ClientContractsMap WHERE clientId=@id", id))
            ' Only the account created inside the Try raises events: one each for Create, Save and
            ' Delete, in that order.
            Assert.Equal({"C" & id, "U" & id, "D" & id}, heard)
        Finally
            RemoveHandler ClientAccount.DataEventing.Creation, onCreate
            RemoveHandler ClientAccount.DataEventing.Update, onUpdate
            RemoveHandler ClientAccount.DataEventing.Deletion, onDelete
        End Try
    End Sub

    <Fact>
    Public Sub PermissionChangeIsSavedAndLoggedByName()
        SignIn(95102)
        EnsurePermissions()
        Dim id = NewAccount("pr20.perms", permIds:={95001, 95002}).id
        Dim account As New ClientAccount(id)
        account.PermissionIds = New List(Of Integer) From {95002}
        ' The permission log stores names, not ids, under the field "Permission " with its
        ' trailing space. The unchanged Last Name gets no log row.
        account.Update()
        Assert.Equal({"Edit drivers"}, New ClientAccount(id).Permissions)
        Assert.Equal("View drivers,Edit drivers>Edit drivers", LogOf(id, "Permission "))
        Assert.Null(LogOf(id, "Last Name"))
    End Sub

    <Fact>
    Public Sub DuplicateOrUnknownAccountIsRefused()
        SignIn(95102)
        Dim first = NewAccount("pr20.twin")
        Dim created As New List(Of Integer)
        Dim onCreate As ClientAccount.DataEventing.CreationEventHandler = Sub(i) created.Add(i)
        AddHandler ClientAccount.DataEventing.Creation, onCreate
        Try
            ' Usernames clash regardless of case. The second Create must throw before raising
            ' Creation or mapping contract 95703.
            Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() NewAccount("PR20.Twin", {95703}))
            Assert.Equal("The user already exists.", ex.Message)
        Finally
            RemoveHandler ClientAccount.DataEventing.Creation, onCreate
        End Try
        Assert.Empty(created)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM web_ClientAccount WHERE username='pr20.twin'")))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM web_ClientContractsMap WHERE contractId=@id", 95703))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ClientAccount(999999))
    End Sub

    <Fact>
    Public Sub PasswordChangeIsCheckedAndClearsResetCodes()
        SignIn(95103)
        Dim account = NewAccount("pr21.jdoe")
        ' A pending reset code for the account must be deleted by the next ChangePassword.
        Scalar("INSERT INTO web_PasswordReset (dateCreated, accountType, accountId, code) VALUES (GETDATE(), 'ClientAccount', @id, 'pr21code')", "id", account.id)
        account.ChangePassword("old")
        Assert.Equal(0, Count("SELECT COUNT(*) FROM web_PasswordReset WHERE accountId=@id", account.id))
        account.ChangePassword("n3w")
        Assert.True(account.VerifyPassword("n3w"))
        Assert.False(account.VerifyPassword("old"))
    End Sub

    <Fact>
    Public Sub PasswordCheckForAUsernameNotStoredIsRefused()
        SignIn(95103)
        Dim account = NewAccount("pr21.renamed")
        account.username = "pr21.unsaved"
        ' A username changed in memory but never saved matches no stored account, so
        ' VerifyPassword throws instead of returning False.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() account.VerifyPassword("n3w"))
    End Sub

    <Fact>
    Public Sub ContractAccessFollowsTheContractMapAndItsAgencies()
        SignIn(95104)
        Dim account As New ClientAccount(NewAccount("pr22.jdoe", {95801, 95802}).id)
        Insert("ContractAgencyMap", "contractId", 95801, "agencyId", 95812)
        Assert.True(account.HasContractAccess(95802))
        Assert.False(account.HasContractAccess(95803))
        ' The Verify calls pass by not throwing. 95812 is allowed only through the agency row
        ' mapped to the client's contract 95801.
        account.VerifyContractAccess(95801)
        account.VerifyContractOrAgencyAccess(95801)
        account.VerifyContractOrAgencyAccess(95812)
    End Sub

    <Fact>
    Public Sub ContractAccessIsRefusedOutsideTheClientsContractsAndAgencies()
        SignIn(95104)
        Dim account As New ClientAccount(NewAccount("pr22.other", {95901}).id)
        Insert("ContractAgencyMap", "contractId", 95902, "agencyId", 95912)
        ' The agency 95912 belongs to contract 95902, which the client lacks. VerifyContractAccess
        ' rejects it with a plain Exception and this message, and VerifyContractOrAgencyAccess
        ' rejects it too.
        Dim ex = Assert.Throws(Of Exception)(Sub() account.VerifyContractAccess(95912))
        Assert.Equal($"Client {account.id} does not have access to contract 95912.", ex.Message)
        Assert.Throws(Of Exception)(Sub() account.VerifyContractOrAgencyAccess(95912))
    End Sub
End Class
