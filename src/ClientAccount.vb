''' <summary>
''' Maps one row of web_ClientAccount to an object and keeps its permission and contract link tables
''' in step with it. Constructors load a row by id, by username and password, or from an open
''' reader. Permission and contract lists are read lazily on first access. Create and Update write
''' the row and both link tables inside one transaction and record edits through EditLogger. After a
''' write succeeds, the nested DataEventing class tells subscribers which id was created, updated or
''' deleted.
''' </summary>
Public Class ClientAccount
    Public ReadOnly Property id As Integer
    Public ReadOnly Property dateCreated As Date
    Public ReadOnly Property dateLastLogin As Date?
    Public Property username As String
    Public Property nameFirst As String
    Public Property nameMiddle As String = ""
    Public Property nameLast As String
    Public Property nameSuffix As String = ""
    Public Property email As String
    Public Property primaryContractId As Integer
    Public Property CAMSLoginID As Long

    ''' <summary>
    ''' Built as "Last, First Middle", plus ", Suffix" only when a suffix is present. For example,
    ''' nameLast "Doe", nameFirst "Jane", nameMiddle "Q" and nameSuffix "Jr" give "Doe, Jane Q, Jr".
    ''' nameSuffix defaults to "", so a blank instance reaches the Length test without having one
    ''' set.
    ''' </summary>
    Public ReadOnly Property nameFull As String
        Get
            Return Me.nameLast + ", " + Me.nameFirst + " " + Me.nameMiddle + If(nameSuffix.Length > 0, ", " + Me.nameSuffix, "")
        End Get
    End Property

    ''' <summary>
    ''' The first read of either Permissions or PermissionIds fills both lists from one query. Row i
    ''' of the query supplies index i of each list, so an id and its name sit at the same position.
    ''' </summary>
    Public ReadOnly Property Permissions As List(Of String)
        Get
            If (_perms Is Nothing) Then
                _LoadPerms()
            End If
            Return _perms
        End Get
    End Property
    ''' <summary>
    ''' Setting ids leaves the name list as it was. Update later reloads both lists from the
    ''' database, so the names match the ids once the ids are saved.
    ''' </summary>
    Public Property PermissionIds As List(Of Integer)
        Get
            If (_permIds Is Nothing) Then
                _LoadPerms()
            End If
            Return _permIds
        End Get
        Set(value As List(Of Integer))
            Dim loadedPermissions = Me.Permissions ' The getter loads the values for the setter to replace. This line just ensures that _permIds won't be overwritten by the getter later.
            _permIds = value
        End Set
    End Property
    ''' <summary>
    ''' Opens a connection of its own so the lazy getters can load outside any save. The transaction
    ''' exists only because the overload takes one, and the overload runs a single SELECT.
    ''' </summary>
    Private Sub _LoadPerms()
        _perms = New List(Of String)
        _permIds = New List(Of Integer)
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()

            Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction()
                _LoadPerms(connection, transaction)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The lists are cleared rather than replaced, so Update can call this inside its transaction
    ''' and see the map rows it has just written.
    ''' </summary>
    Private Sub _LoadPerms(ByVal connection As SqlClient.SqlConnection, ByVal transaction As SqlClient.SqlTransaction)
        _permIds.Clear()
        _perms.Clear()

        Dim cmdPerms As New SqlClient.SqlCommand("SELECT p.id,[name] FROM web_ClientPermsMap m LEFT JOIN web_ClientPerms p ON m.permId=p.id
            WHERE m.clientId=@userId", connection, transaction)
        cmdPerms.Parameters.AddWithValue("userId", id)
        Using dReader As SqlClient.SqlDataReader = cmdPerms.ExecuteReader()
            While dReader.Read()
                Me._permIds.Add(dReader(0))
                Me._perms.Add(dReader(1))
            End While
        End Using
    End Sub
    ''' <summary>
    ''' A value of Nothing means the list has not been loaded yet, and the getters use that to
    ''' trigger _LoadPerms.
    ''' </summary>
    Private _perms As List(Of String)
    Private _permIds As List(Of Integer)

    ''' <summary>
    ''' Loaded lazily on first read. The setter replaces the whole set, and _SaveContracts writes
    ''' that set as this account's complete contract list.
    ''' </summary>
    Public Property ContractIds As List(Of Integer)
        Get
            If (_contractIds Is Nothing) Then
                _LoadContractIds()
            End If
            Return _contractIds
        End Get
        Set(value As List(Of Integer))
            _contractIds = value
        End Set
    End Property
    Private _contractIds As Object
    ''' <summary>
    ''' Reads every contractId mapped to this account. An account with no map rows ends with an
    ''' empty list, not Nothing, so it is not reloaded on every read.
    ''' </summary>
    Private Sub _LoadContractIds()
        _contractIds = New List(Of Integer)

        Using connection = New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmdContractIds As New SqlClient.SqlCommand("SELECT contractId FROM web_ClientContractsMap WHERE clientId=@clientId", connection)
            cmdContractIds.Parameters.AddWithValue("clientId", id)
            Dim dReader As SqlClient.SqlDataReader = cmdContractIds.ExecuteReader()
            While dReader.Read()
                _contractIds.add(dReader(0))
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Removes the account row and both of its link-table sets in one batch run by a single
    ''' command.
    ''' </summary>
    Public Shared Sub Delete(accountId As Integer)
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlClient.SqlCommand("DELETE FROM web_ClientAccount WHERE id=@accountId
                DELETE FROM web_ClientPermsMap WHERE clientId=@accountId
                DELETE FROM web_ClientContractsMap WHERE clientId=@accountId", connection)
            cmd.Parameters.AddWithValue("accountId", accountId)
            cmd.ExecuteNonQuery()
        End Using
        ' Raised only after the batch returns without throwing, so subscribers are told only of a
        ' delete that ran.
        DataEventing.RaiseDeletionEvent(accountId)
    End Sub

    ''' <summary>
    ''' Keys are account ids and values are usernames. The query's ORDER BY gives the insertion
    ''' order of the ordered dictionary, so callers enumerate alphabetically by username.
    ''' </summary>
    Public Shared Function ListAll() As OrderedDictionary(Of Integer, String)
        Dim returnList = New OrderedDictionary(Of Integer, String)
        Using connection = New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd = New SqlClient.SqlCommand("SELECT id,username FROM web_ClientAccount ORDER BY username", connection)
            Dim dReader As SqlClient.SqlDataReader = cmd.ExecuteReader()
            While dReader.Read()
                returnList.Add(dReader(0), dReader(1))
            End While
        End Using
        Return returnList
    End Function

    ''' <summary>
    ''' Several accounts may share one email, so every matching row becomes its own instance. No
    ''' match returns an empty list.
    ''' </summary>
    Public Shared Function ListForEmail(ByVal email As String) As List(Of ClientAccount)
        Dim AccountList = New List(Of ClientAccount)
        Dim qry = "
            SELECT * From web_ClientAccount
            WHERE email=@email"

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlClient.SqlCommand(qry, connection)
            cmd.Parameters.AddWithValue("email", email)
            Dim dReader As SqlClient.SqlDataReader = cmd.ExecuteReader()
            While dReader.Read()
                AccountList.Add(New ClientAccount(dReader))
            End While
        End Using

        Return AccountList
    End Function

    ''' <summary>
    ''' Creates/loads a blank instance of ClientAccount
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Throws ArgumentOutOfRangeException when no row has the id, so a constructed instance always
    ''' holds a stored row.
    ''' </summary>
    Public Sub New(userId As Integer)
        Dim qry = "
            SELECT * FROM web_ClientAccount
            WHERE id=@userId;"

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlClient.SqlCommand(qry, connection)
            cmd.Parameters.AddWithValue("userId", userId)
            Dim dReader As SqlClient.SqlDataReader = cmd.ExecuteReader()
            If (dReader.Read()) Then
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException()
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Verifies credentials and if successful loads an instance with all column values from the database.
    ''' </summary>
    ''' <param name="username">The userName column value for which to search.</param>
    ''' <param name="password">Plaintext password. This function will hash it for comparison with the hash value stored in the DB.</param>
    Public Sub New(username As String, password As String)
        ' An unknown username yields no salt, and a wrong password yields no row at the query
        ' below. Both cases end in ArgumentOutOfRangeException, so callers cannot tell them apart.
        Dim salt As Byte() = _GetUserSalt(username)
        If (salt Is Nothing) Then Throw New ArgumentOutOfRangeException()
        Dim pwdHash As Byte() = Security.Hash(password, salt)
        If pwdHash Is Nothing Then Throw New ArgumentOutOfRangeException
        Dim qry = "
            SELECT * FROM web_ClientAccount
            WHERE username=@username AND passwordHash=@hash"
        ' Runs only after a row matched. It stamps the last-login time and adds a row to
        ' web_Logins tagged 'client'.
        Dim qryUpdateLoginDate = "
            UPDATE web_ClientAccount SET dateLastLogin=GETDATE() WHERE id=@userId;
            INSERT INTO web_Logins (type,accountId,dateLogged) VALUES ('client',@userId,GETDATE());"
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlClient.SqlCommand(qry, connection)
            cmd.Parameters.AddWithValue("username", username)
            cmd.Parameters.AddWithValue("hash", pwdHash)
            Dim dReader As SqlClient.SqlDataReader = cmd.ExecuteReader()
            If (dReader.Read()) Then
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException()
            End If
            ' The reader must be closed before the same connection runs another command. The
            ' command is then reused: it keeps the username and hash parameters and gains userId.
            dReader.Close()
            cmd.CommandText = qryUpdateLoginDate
            cmd.Parameters.AddWithValue("userId", Me.id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Used by ListForEmail for each row. The reader must already be positioned on a row.
    ''' </summary>
    Private Sub New(dReader As SqlClient.SqlDataReader)
        _Load(dReader)
    End Sub

    ''' <summary>
    ''' Updates the account's password values.
    ''' </summary>
    ''' <param name="password">The new plaintext password. Will be hashed before storage.</param>
    Public Sub ChangePassword(password As String)
        ' A new salt is made on every change and is stored together with the hash. The salt lookup
        ' and hashing done at login then reproduce this hash.
        Dim salt As Byte() = Security.GenerateSalt()
        Dim hash() As Byte = Security.Hash(password, salt)
        Dim qry = "
            UPDATE web_ClientAccount
            SET passwordHash=@hash, passwordSalt=@salt
            WHERE id=@userId"
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd = New SqlClient.SqlCommand(qry, connection)
            cmd.Parameters.AddWithValue("userId", Me.id)
            cmd.Parameters.AddWithValue("hash", hash)
            cmd.Parameters.AddWithValue("salt", salt)
            cmd.ExecuteNonQuery()
        End Using
        ' Runs only after the UPDATE returns without throwing.
        PasswordReset.Cleanup(Me)
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order on one transaction: fill parameters, check the username is free,
    ''' insert, store the new id, write permissions and contracts, log, then commit. An exception
    ''' before Commit leaves the transaction uncommitted when it is disposed.
    ''' </summary>
    Public Sub Create()
        Using connection = New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction()
                Dim cmd As New SqlClient.SqlCommand("", connection, transaction)
                _FillSaveParameters(cmd)
                ' The same parameter set built by _FillSaveParameters serves both the count check
                ' and the INSERT.
                cmd.CommandText = "SELECT COUNT(id) FROM web_ClientAccount WHERE username=@username;"
                ' A username already stored stops the create before anything is inserted.
                If cmd.ExecuteScalar > 0 Then Throw New InvalidOperationException("The user already exists.")
                cmd.CommandText = "INSERT INTO web_ClientAccount (dateCreated, username,  nameFirst, nameMiddle, nameLast, nameSuffix, email, primaryContractId,CamsLoginID)
                    VALUES (GETDATE(), @username, @nameFirst, @nameMiddle, @nameLast, @nameSuffix, @email, @primaryContractId,@CamsLoginID);
                    SELECT @@IDENTITY;"
                ' _id must be set before _SavePerms and _SaveContracts, because both write it as
                ' clientId.
                _id = cmd.ExecuteScalar()

                _SavePerms(connection, transaction)
                _SaveContracts(connection, transaction)

                Dim editLogger As New EditLogger(Me, User.current.username)
                editLogger.LogChange("(creation)", "", "")
                editLogger = Nothing

                transaction.Commit()
            End Using
        End Using
        ' Raised after Commit and after the connection is disposed, so subscribers can read the
        ' committed row.
        DataEventing.RaiseCreationEvent(Me._id)
    End Sub

    ''' <summary>
    ''' Resetting _id to 0 makes a later Save on this instance go through Create again.
    ''' </summary>
    Public Sub Delete()
        ' The Shared Delete raises the Deletion event.
        ClientAccount.Delete(_id)
        Me._id = 0
    End Sub

    ''' <summary>
    ''' An id of 0 means the instance has no stored row, because it came from the blank constructor
    ''' or was deleted. Any other id is treated as an existing row.
    ''' </summary>
    Public Sub Save()
        If (Me.id = 0) Then
            Me.Create()
        Else
            Me.Update()
        End If
    End Sub

    ''' <summary>
    ''' Compares the stored row, loaded fresh by id on its own connection, against this instance
    ''' before writing. Each differing field is logged, then the row and both link tables are
    ''' written and the transaction is committed.
    ''' </summary>
    Public Sub Update()
        Using connection = New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction()
                Dim cAccount = New ClientAccount(Me.id)
                Dim editLogger = New EditLogger(Me, User.current.username)
                editLogger.LogIfChanged("Username", cAccount.username, username)
                editLogger.LogIfChanged("First Name", cAccount.nameFirst, nameFirst)
                editLogger.LogIfChanged("Middle Name", cAccount.nameMiddle, nameMiddle)
                editLogger.LogIfChanged("Last Name", cAccount.nameLast, nameLast)
                editLogger.LogIfChanged("Suffix", cAccount.nameSuffix, nameSuffix)
                editLogger.LogIfChanged("Email", cAccount.email, email)
                editLogger.LogIfChanged("Contract Ids", cAccount.ContractIds, ContractIds)
                editLogger.LogIfChanged("CAMS Login ID", cAccount.CAMSLoginID, CAMSLoginID)
                ' Reading the stored copy's permissions here forces its lazy load while the map
                ' rows are still unchanged. The comparison after the save then has the old names.
                Dim oldPermissions = cAccount.Permissions
                editLogger = Nothing

                Dim cmdUpdate As New SqlClient.SqlCommand("UPDATE web_ClientAccount
                    SET username=@username, nameFirst=@nameFirst, nameMiddle=@nameMiddle, nameLast=@nameLast, nameSuffix=@nameSuffix, email=@email, primaryContractId=@primaryContractId,CamsLoginID=@CamsLoginID
                    WHERE id=@userId", connection, transaction)
                _FillSaveParameters(cmdUpdate)
                cmdUpdate.ExecuteNonQuery()

                ' Both link tables are replaced from this instance's lists, so a list never read
                ' or set is first loaded from the database and written back unchanged.
                _SavePerms(connection, transaction)

                _SaveContracts(connection, transaction)

                ' Reloads ids and names through this transaction, so Permissions reflects what was
                ' just written even when only PermissionIds was set.
                _LoadPerms(connection, transaction)

                editLogger = New EditLogger(Me, User.current.username)
                editLogger.LogIfChanged("Permission ", oldPermissions, Permissions)
                editLogger = Nothing

                transaction.Commit()
            End Using
        End Using
        ' Raised only after Commit.
        DataEventing.RaiseUpdateEvent(_id)
    End Sub

    ''' <summary>
    ''' The salt is looked up by the in-memory username while the hash is matched by id. Both must
    ''' therefore point at the same stored row for the result to be True.
    ''' </summary>
    Public Function VerifyPassword(password As String) As Boolean
        Dim salt As Byte() = _GetUserSalt(username)
        If (salt Is Nothing) Then Throw New ArgumentOutOfRangeException()
        ' Hashing the candidate with the stored salt lets the comparison happen in SQL against
        ' passwordHash.
        Dim pwdHash As Byte() = Security.Hash(password, salt)
        If pwdHash Is Nothing Then Throw New ArgumentOutOfRangeException
        Dim qry = "SELECT COUNT(*) FROM web_ClientAccount WHERE id=@userId AND passwordHash=@hash"
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlClient.SqlCommand(qry, connection)
            cmd.Parameters.AddWithValue("userId", Me.id)
            cmd.Parameters.AddWithValue("hash", pwdHash)
            Return cmd.ExecuteScalar() > 0
        End Using
    End Function

    ''' <summary>
    ''' Throws a plain Exception naming the client and contract when the id is not in ContractIds.
    ''' The first call triggers the lazy contract load.
    ''' </summary>
    Public Sub VerifyContractAccess(contractId As Integer)
        If (Not Me.ContractIds.Contains(contractId)) Then
            Dim msg = String.Format("Client {0} does not have access to contract {1}.", Me.id, contractId)
            Throw New Exception(msg)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same membership test as VerifyContractAccess but returns False instead of throwing.
    ''' </summary>
    Public Function HasContractAccess(contractId As Integer) As Boolean
        Return Me.ContractIds.Contains(contractId)
    End Function

    ''' <summary>
    ''' Falls back to treating the passed id as an agencyId. For example, if the client holds
    ''' contract 5 and ContractAgencyMap has agencyId 9 mapped to contract 5, passing 9 succeeds.
    ''' </summary>
    Public Sub VerifyContractOrAgencyAccess(contractId As Integer)
        If (Not Me.ContractIds.Contains(contractId)) Then
            Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
                connection.Open()
                Dim cmd As New SqlClient.SqlCommand("SELECT COUNT(id)
                FROM ContractAgencyMap ca
                LEFT JOIN web_ClientContractsMap cc ON ca.contractId=cc.contractId
                WHERE ca.agencyId=@contractId AND cc.clientId=@clientId", connection)
                cmd.Parameters.AddWithValue("clientId", Me.id)
                cmd.Parameters.AddWithValue("contractId", contractId)
                ' Exit Sub leaves the Using block, which still disposes the connection before
                ' returning.
                If (CInt(cmd.ExecuteScalar) > 0) Then Exit Sub
            End Using
            Dim msg = String.Format("Client {0} does not have access to contract {1}.", Me.id, contractId)
            Throw New Exception(msg)
        End If
    End Sub


    ''' <summary>
    ''' Adds every column parameter plus userId. Create's statements do not reference userId, so its
    ''' value of 0 there has no effect.
    ''' </summary>
    Private Sub _FillSaveParameters(ByRef cmd As SqlClient.SqlCommand)
        With cmd.Parameters
            .AddWithValue("userId", id)
            .AddWithValue("username", username)
            .AddWithValue("nameFirst", nameFirst)
            .AddWithValue("nameMiddle", nameMiddle)
            .AddWithValue("nameLast", nameLast)
            .AddWithValue("nameSuffix", nameSuffix)
            .AddWithValue("email", email)
            .AddWithValue("primaryContractId", primaryContractId)
            .AddWithValue("CamsLoginID", Me.CAMSLoginID)
        End With
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row matches or the stored salt is DBNull. TryCast gives Nothing for
    ''' both, and each caller turns that into an exception.
    ''' </summary>
    Private Function _GetUserSalt(ByVal username As String) As Byte()
        Dim qry = "SELECT passwordSalt FROM web_ClientAccount WHERE username=@username"
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlClient.SqlCommand(qry, connection)
            cmd.Parameters.AddWithValue("username", username)
            Return TryCast(cmd.ExecuteScalar(), Byte())
        End Using
    End Function

    ''' <summary>
    ''' Expects the reader on a row of web_ClientAccount. A DBNull last-login time becomes Nothing,
    ''' and a DBNull CamsLoginID becomes 0.
    ''' </summary>
    Private Sub _Load(ByVal dReader As SqlClient.SqlDataReader)
        Dim loginDate = dReader("dateLastLogin")
        Me._id = dReader("id")
        Me._dateCreated = dReader("dateCreated")
        Me._dateLastLogin = If(TypeOf loginDate Is DBNull, Nothing, loginDate)
        Me.username = dReader("username")
        Me.nameFirst = dReader("nameFirst")
        Me.nameMiddle = dReader("nameMiddle")
        Me.nameLast = dReader("nameLast")
        Me.nameSuffix = dReader("nameSuffix")
        Me.email = dReader("email")
        Me.primaryContractId = Conversion.ToInteger(dReader("primaryContractId"))
        If dReader("CamsLoginID") Is DBNull.Value Then Me.CAMSLoginID = 0 Else Me.CAMSLoginID = dReader("CamsLoginID")
    End Sub
    ''' <summary>
    ''' Logs each field that differs from the stored row, covering Primary Contract Id and
    ''' Permission as well as Update's fields. It runs no command on the connection or transaction
    ''' it receives.
    ''' </summary>
    Private Sub _SaveEdits(connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim cAccount = New ClientAccount(Me.id)
        Dim editLogger As New EditLogger(Me, User.current.username)
        editLogger.LogIfChanged("Username", cAccount.username, username)
        editLogger.LogIfChanged("First Name", cAccount.nameFirst, nameFirst)
        editLogger.LogIfChanged("Middle Name", cAccount.nameMiddle, nameMiddle)
        editLogger.LogIfChanged("Last Name", cAccount.nameLast, nameLast)
        editLogger.LogIfChanged("Suffix", cAccount.nameSuffix, nameSuffix)
        editLogger.LogIfChanged("Email", cAccount.email, email)
        editLogger.LogIfChanged("Permission", cAccount.Permissions, Permissions)
        editLogger.LogIfChanged("Primary Contract Id", cAccount.primaryContractId, primaryContractId)
        editLogger.LogIfChanged("Contract Ids", cAccount.ContractIds, ContractIds)
        editLogger.LogIfChanged("CAMS Login ID", cAccount.CAMSLoginID, CAMSLoginID)
        editLogger = Nothing
    End Sub

    Private Sub _SavePerms(ByVal connection As SqlClient.SqlConnection, ByVal transaction As SqlClient.SqlTransaction)
        ' Read before the DELETE: the getter may load on a connection of its own, which would
        ' wait on the rows this transaction deletes.
        Dim ids = PermissionIds
        ' One command is reused for the DELETE and every INSERT, and @accountId stays bound
        ' throughout.
        Dim cmdPerms As New SqlClient.SqlCommand("", connection, transaction)
        cmdPerms.Parameters.AddWithValue("accountId", id)
        cmdPerms.CommandText = "DELETE FROM web_ClientPermsMap WHERE clientId=@accountId"
        cmdPerms.ExecuteNonQuery()

        ' The full set is deleted and then re-inserted from the captured ids, so an empty list
        ' leaves the account with no permission rows.
        cmdPerms.CommandText = "INSERT INTO web_ClientPermsMap (clientId, permId) VALUES (@accountId, @permId)"
        ' The permId parameter is typed once. Only its value changes on each pass of the loop.
        cmdPerms.Parameters.Add("permId", SqlDbType.BigInt)
        For Each permId In ids
            cmdPerms.Parameters("permId").Value = permId
            cmdPerms.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Replaces the account's contract rows with ContractIds in the same delete-then-insert pattern
    ''' as _SavePerms. An empty list removes every row.
    ''' </summary>
    Private Sub _SaveContracts(ByVal connection As SqlClient.SqlConnection, ByVal transaction As SqlClient.SqlTransaction)
        Dim cmdContracts As New SqlClient.SqlCommand("", connection, transaction)
        cmdContracts.Parameters.AddWithValue("accountId", id)
        cmdContracts.CommandText = "DELETE FROM web_ClientContractsMap WHERE clientId=@accountId"
        cmdContracts.ExecuteNonQuery()

        cmdContracts.CommandText = "INSERT INTO web_ClientContractsMap (clientId, contractId) VALUES (@accountId, @contractId)"
        cmdContracts.Parameters.Add("contractId", SqlDbType.BigInt)
        For Each contractId In ContractIds
            cmdContracts.Parameters("contractId").Value = contractId
            cmdContracts.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Shared events carry only the affected account id. The raisers are Friend, so code outside
    ''' this assembly can subscribe but cannot raise the events.
    ''' </summary>
    Public Class DataEventing
        Public Shared Event Creation(id As Integer)
        Public Shared Event Deletion(id As Integer)
        Public Shared Event Update(id As Integer)

        Friend Shared Sub RaiseCreationEvent(id As Integer)
            RaiseEvent Creation(id)
        End Sub

        Friend Shared Sub RaiseDeletionEvent(id As Integer)
            RaiseEvent Deletion(id)
        End Sub

        Friend Shared Sub RaiseUpdateEvent(id As Integer)
            RaiseEvent Update(id)
        End Sub
    End Class

End Class
