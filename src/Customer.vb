' Customer maps one row of the Customer table, plus its CustomerPricing rows, to an object and
' also lists customer IDs with names. The constructors read a row through _Load. Save picks Create
' or Update by whether the ID is 0; both paths fill the same parameters in _FillParams and then
' rewrite prices through _SavePrices inside one transaction, which is either opened here or
' supplied by the caller. The related type objects and the price dictionary are loaded on first
' use and cached in private fields, and the ID setters clear those caches. Each create, update or
' delete is announced through the shared events of the nested DataEventing class, and an update
' first records a notification when the client type changes.
Imports System.Text

Public Class Customer
    ''' <summary>
    ''' The ID is 0 until the object is loaded or inserted. Save uses that 0 to choose between
    ''' Create and Update, and Delete sets it back to 0.
    ''' </summary>
    Public ReadOnly Property id As Integer
    ''' <summary>
    ''' The audit fields below can only be changed through their backing fields in _Load. The
    ''' database sets the dates with GETDATE() on insert and update, so an in-memory object keeps
    ''' the old values until it is reloaded.
    ''' </summary>
    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String
    Public Property name As String
    Public Property address1 As String
    Public Property address2 As String
    Public Property city As String
    Public Property state As String
    Public Property zip As String
    Public Property phone1 As String
    ''' <summary>
    ''' The phone type fields start as empty text, and the third slot of each group starts as "Fax".
    ''' A new customer therefore saves these defaults, and _Load replaces them with the stored
    ''' values.
    ''' </summary>
    Public Property phone1Type As String = ""
    Public Property phone2 As String
    Public Property phone2Type As String = ""
    Public Property fax As String
    Public Property phone3Type As String = "Fax"
    Public Property email As String
    Public Property website As String
    Public Property primaryContact As String
    Public Property primaryContactPhone1 As String
    Public Property primaryContactPhone1Type As String = ""
    Public Property primaryContactPhone2 As String
    Public Property primaryContactPhone2Type As String = ""
    Public Property primaryContactFax As String
    Public Property primaryContactPhone3Type As String = "Fax"
    Public Property primaryContactEmail As String
    Public Property primaryContactAddress As String
    Public Property primaryContactCity As String
    Public Property primaryContactState As String
    Public Property primaryContactZip As String
    Public Property secondaryContact As String
    Public Property secondaryContactPhone1 As String
    Public Property secondaryContactPhone1Type As String = ""
    Public Property secondaryContactPhone2 As String
    Public Property secondaryContactPhone2Type As String = ""
    Public Property secondaryContactFax As String
    Public Property secondaryContactPhone3Type As String = "Fax"
    Public Property secondaryContactEmail As String
    Public Property secondaryContactAddress As String
    Public Property secondaryContactCity As String
    Public Property secondaryContactState As String
    Public Property secondaryContactZip As String
    Public Property dotNumber As String
    Public Property notes As String
    Public Property inActive As Boolean
    Public Property iftaApplicable As Boolean
    Public Property hasmat As Boolean
    Public Property passengerCarrier As Boolean

    ''' <summary>
    ''' Backing field for typeID. It is kept separate so that a change can clear the cached
    ''' customerType object.
    ''' </summary>
    Private _typeId As Integer = 0
    Public Property typeID As Integer
        Get
            Return _typeId
        End Get
        Set(value As Integer)
            ' Returning early when the value is unchanged keeps an already built customerType
            ' cached. For example, setting 3 when the field is already 3 clears nothing.
            If value = _typeId Then Return 'value is unchanged
            _typeId = value
            'force reload of the associated object, if necessary
            _customerType = Nothing
        End Set
    End Property
    Public Property tanker As Boolean
    Private _clientTypeId As Integer = 0
    Public Property clientTypeID As Integer
        Get
            Return _clientTypeId
        End Get
        Set(value As Integer)
            ' The same rule as typeID: only a real change drops the cached clientType, so the next
            ' read builds it again from the new ID.
            If value = _clientTypeId Then Return 'value is unchanged
            _clientTypeId = value
            'force reload of the associated object, if necessary
            _clientType = Nothing
        End Set
    End Property
    Public Property mcNumber As String
    Public Property notificationActive As Boolean
    Public Property notification As String

    Public Property ownerContractId As Integer

    Private _clientType As CustomerClientType
    Public ReadOnly Property clientType As CustomerClientType
        Get
            ' The object is built once and cached. A nonzero ID is treated as True, so ID 7 gives
            ' New CustomerClientType(7), while ID 0 gives an empty instance instead of Nothing,
            ' and callers can use the result without a null check.
            If _clientType Is Nothing Then
                If _clientTypeId Then
                    _clientType = New CustomerClientType(_clientTypeId)
                Else 'id=0 and should therefore have no type/object
                    _clientType = New CustomerClientType()
                End If
            End If
            Return _clientType
        End Get
    End Property

    Private _customerType As CustomerType
    Public ReadOnly Property customerType As CustomerType
        Get
            If _customerType Is Nothing Then
                ' The same lazy pattern as clientType. The ID is 0 for a new object, or until
                ' _Load sets it.
                If _typeId Then
                    _customerType = New CustomerType(_typeId)
                Else 'id=0 and should therefore have no type/object
                    _customerType = New CustomerType()
                End If
            End If
            Return _customerType
        End Get
    End Property


    Private _prices As Dictionary(Of Integer, Double)
    ''' <summary>
    ''' The getter loads prices from the database the first time it is read. Assigning a dictionary
    ''' replaces the cache without reading the stored prices, and the next save writes exactly that
    ''' dictionary. Assigning Nothing makes the next read reload from the database.
    ''' </summary>
    Public Property prices As Dictionary(Of Integer, Double)
        Get
            _LoadPrices()
            Return _prices
        End Get
        Set(value As Dictionary(Of Integer, Double))
            _prices = value
        End Set
    End Property

    ''' <summary>
    ''' Returns active customers as ID to name, added in the name order the query returns. The Using
    ''' block closes the connection, and the open reader with it.
    ''' </summary>
    Public Shared Function ListActive() As OrderedDictionary(Of Integer, String)
        Dim dict As New OrderedDictionary(Of Integer, String)
        Dim cmdTxt As String =
"
            SELECT ID, Name FROM Customer
            WHERE Inactive=0 ORDER BY Name"

        Using conn As New SqlClient.SqlConnection(Database.ConnectionString)
            conn.Open
            Dim cmd As New SqlClient.SqlCommand(cmdTxt, conn)
            Dim dreader = cmd.ExecuteReader()
            Do While dreader.Read()
                dict.Add(dreader(0), dreader(1))
            Loop
        End Using

        Return dict
    End Function
    ''' <summary>
    ''' ISNULL maps a NULL OwnerContractId to 0. Passing 0 therefore returns active customers with
    ''' no owner contract, whether the column is NULL or 0, and passing 12 returns only those whose
    ''' owner contract is 12.
    ''' </summary>
    Public Shared Function ListActiveForParent(parentId As Integer) As OrderedDictionary(Of Integer, String)
        Dim dict As New OrderedDictionary(Of Integer, String)
        Using conn As New SqlClient.SqlConnection(Database.ConnectionString)
            conn.Open
            Dim cmd As New SqlClient.SqlCommand("SELECT ID,Name FROM Customer
                WHERE Inactive=0 AND ISNULL(OwnerContractId,0)=@parentId
                ORDER BY Name", conn)
            cmd.Parameters.AddWithValue("parentId", parentId)
            Dim dreader = cmd.ExecuteReader()
            Do While dreader.Read()
                dict.Add(dreader(0), dreader(1))
            Loop
        End Using
        Return dict
    End Function

    ''' <summary>
    ''' Like ListActive, but inactive customers are included.
    ''' </summary>
    Public Shared Function ListAll() As OrderedDictionary(Of Integer, String)
        Dim dict As New OrderedDictionary(Of Integer, String)
        Dim cmdTxt As String =
"
            SELECT ID, Name FROM Customer
            ORDER BY Name"

        Using conn As New SqlClient.SqlConnection(Database.ConnectionString)
            conn.Open
            Dim cmd As New SqlClient.SqlCommand(cmdTxt, conn)
            Dim dreader = cmd.ExecuteReader()
            Do While dreader.Read()
                dict.Add(dreader(0), dreader(1))
            Loop
        End Using

        Return dict
    End Function
    
    ''' <summary>
    ''' Creates an unsaved customer. Because the ID is 0, Save inserts it, and the type IDs of 0
    ''' make the type getters return empty type objects.
    ''' </summary>
    Public Sub New()
        Me._id = 0
        Me._typeId = 0
        Me._clientTypeId = 0
    End Sub
    ''' <summary>
    ''' Loads one customer on its own connection. An ID with no row raises
    ''' ArgumentOutOfRangeException, so callers can't get back a half-filled object.
    ''' </summary>
    Public Sub New(customerId As Integer)
        'initialize these to 0 to signify that they haven't been retrieved yet
        Me._id = 0
        Me._typeId = 0
        Me._clientTypeId = 0
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim command As New SqlClient.SqlCommand("SELECT * FROM Customer WHERE ID=@customerId", connection)
            command.Parameters.AddWithValue("@customerId", customerId)
            Dim dreader = command.ExecuteReader()
            If dreader.Read() Then
                _Load(dreader)
            Else
                Throw New ArgumentOutOfRangeException("customerId", "Cannot find specified customer.")
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Reads inside the caller's connection and transaction, so rows written earlier in that
    ''' transaction are visible. The reader is disposed before returning because the connection
    ''' stays open for the caller's next command, which could not run while this reader was still
    ''' open.
    ''' </summary>
    Public Sub New(customerId As Integer, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        'initialize these to 0 to signify that they haven't been retrieved yet
        Me._id = 0
        Me._typeId = 0
        Me._clientTypeId = 0
        Dim command As New SqlClient.SqlCommand("SELECT * FROM Customer WHERE ID=@customerId", connection, transaction)
        command.Parameters.AddWithValue("@customerId", customerId)
        Using dreader = command.ExecuteReader()
            If dreader.Read() Then
                _Load(dreader)
            Else
                Throw New ArgumentOutOfRangeException("customerId", "Cannot find specified customer.")
            End If
        End Using
    End Sub
    Public Sub Create(createdBy As String)
        ' The ID is cleared while inserting and restored if anything fails. This covers a failure
        ' after the insert has already given _id a new value, for example in _SavePrices, so the
        ' object does not keep the ID of a row that was rolled back.
        Dim savedId = _id
        Try
            _id = 0
            _Create(createdBy)
        Catch ex As Exception
            _id = savedId
            Throw
        End Try

        ' The event fires only after _Create returned without an exception. In this overload that
        ' is after the commit in _Create.
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub
    ''' <summary>
    ''' The caller owns the connection and transaction, so the creation event below fires before the
    ''' caller commits. Handlers can see an ID whose row is later rolled back.
    ''' </summary>
    Public Sub Create(createdBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim savedId = _id
        Try
            _id = 0
            _Create(createdBy, connection, transaction)
        Catch ex As Exception
            _id = savedId
            Throw
        End Try

        DataEventing.RaiseCreationEvent(_id, name)
    End Sub
    Public Sub Delete()
        ' A customer referenced by any ServiceContract row is refused before anything is deleted.
        ' The check runs on its own connection.
        If _IsUsed() Then
            Dim errMsg = "This client cannot be deleted because it is used in one or more Service Contracts."
            Throw New InvalidOperationException(errMsg)
        End If

        ' One batch removes the customer row and both of its pricing tables, all keyed by the same
        ' customerId parameter.
        Dim cmdText As String =
        "
            DELETE FROM Customer WHERE ID=@customerId;
            DELETE FROM CustomerPricing WHERE CustomerID=@customerId;
            DELETE FROM CustomerPricingByState WHERE CustomerID=@customerId;"

        Using conn As New SqlClient.SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlClient.SqlCommand(cmdText, conn)
            cmd.Parameters.AddWithValue("customerId", _id)
            cmd.ExecuteNonQuery()

            ' Handlers get the old ID before the field is reset. After the reset, a later Save
            ' inserts this object as a new customer.
            DataEventing.RaiseDeletionEvent(_id)
            _id = 0
        End Using
    End Sub

    Public Function IsEqualTo(ByVal other As Customer) As Boolean
        'This only compares the current state of the object to the state
        'of another. If you want to detect whether the current object
        'has unsaved changes, you'll need to compare it to a version
        'that is obtained fresh from the database. This is a simple way
        'to get the state of the object from the DB: create a new copy
        'of itself, using the same ID. For example:
        '
        'Dim latestVersion as New Customer(myObject.ID)
        '
        'and now:
        '
        'if latestVersion.IsEqualTo(myObject) Then
        '  'this state of the object is the same as whatever's in the DB
        'Else
        '  'the object is changed in some way
        'End If

        Return _id = other._id AndAlso
        _enteredDate = other._enteredDate AndAlso
        _enteredBy = other._enteredBy AndAlso
        _editedDate = other._editedDate AndAlso
        _editedBy = other._editedBy AndAlso
        name = other.name AndAlso
        address1 = other.address1 AndAlso
        address2 = other.address2 AndAlso
        city = other.city AndAlso
        state = other.state AndAlso
        zip = other.zip AndAlso
        phone1 = other.phone1 AndAlso
        phone1Type = other.phone1Type AndAlso
        phone2 = other.phone2 AndAlso
        phone2Type = other.phone2Type AndAlso
        fax = other.fax AndAlso
        phone3Type = other.phone3Type AndAlso
        email = other.email AndAlso
        website = other.website AndAlso
        primaryContact = other.primaryContact AndAlso
        primaryContactPhone1 = other.primaryContactPhone1 AndAlso
        primaryContactPhone1Type = other.primaryContactPhone1Type AndAlso
        primaryContactPhone2 = other.primaryContactPhone2 AndAlso
        primaryContactPhone2Type = other.primaryContactPhone2Type AndAlso
        primaryContactFax = other.primaryContactFax AndAlso
        primaryContactPhone3Type = other.primaryContactPhone3Type AndAlso
        primaryContactEmail = other.primaryContactEmail AndAlso
        primaryContactAddress = other.primaryContactAddress AndAlso
        primaryContactCity = other.primaryContactCity AndAlso
        primaryContactState = other.primaryContactState AndAlso
        primaryContactZip = other.primaryContactZip AndAlso
        secondaryContact = other.secondaryContact AndAlso
        secondaryContactPhone1 = other.secondaryContactPhone1 AndAlso
        secondaryContactPhone1Type = other.secondaryContactPhone1Type AndAlso
        secondaryContactPhone2 = other.secondaryContactPhone2 AndAlso
        secondaryContactPhone2Type = other.secondaryContactPhone2Type AndAlso
        secondaryContactFax = other.secondaryContactFax AndAlso
        secondaryContactPhone3Type = other.secondaryContactPhone3Type AndAlso
        secondaryContactEmail = other.secondaryContactEmail AndAlso
        secondaryContactAddress = other.secondaryContactAddress AndAlso
        secondaryContactCity = other.secondaryContactCity AndAlso
        secondaryContactState = other.secondaryContactState AndAlso
        secondaryContactZip = other.secondaryContactZip AndAlso
        dotNumber = other.dotNumber AndAlso
        notes = other.notes AndAlso
        inActive = other.inActive AndAlso
        iftaApplicable = other.iftaApplicable AndAlso
        hasmat = other.hasmat AndAlso
        passengerCarrier = other.passengerCarrier AndAlso
        _typeId = other._typeId AndAlso
        tanker = other.tanker AndAlso
        _clientTypeId = other._clientTypeId AndAlso
        mcNumber = other.mcNumber AndAlso
        notificationActive = other.notificationActive AndAlso
        notification = other.notification AndAlso
        ownerContractId = other.ownerContractId AndAlso
            (_prices Is Nothing OrElse _prices.IsEqualTo(other.prices))
    End Function

    ''' <summary>
    ''' An ID of 0 means no row exists yet, so the object is inserted; any other ID updates the row
    ''' with that ID.
    ''' </summary>
    Public Sub Save(modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub
    ''' <summary>
    ''' The same choice as the overload above, run in the caller's transaction. Committing or
    ''' rolling back stays with the caller.
    ''' </summary>
    Public Sub Save(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        If _id = 0 Then
            Create(modifiedBy, connection, transaction)
        Else
            Update(modifiedBy, connection, transaction)
        End If
    End Sub
    ''' <summary>
    ''' The update event fires after _Update has committed its own transaction. If _Update throws,
    ''' no event fires.
    ''' </summary>
    Public Sub Update(modifiedBy As String)
        _Update(modifiedBy)
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub
    ''' <summary>
    ''' As with the transaction overload of Create, the event fires before the caller commits.
    ''' </summary>
    Public Sub Update(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        _Update(modifiedBy, connection, transaction)
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub


    ''' <summary>
    ''' Opens a connection and transaction for the insert. If an exception leaves the inner Using
    ''' before Commit, disposing the transaction rolls it back, so the customer row and its prices
    ''' are stored together or not at all.
    ''' </summary>
    Private Sub _Create(createdBy As String)
        Using conn As New SqlClient.SqlConnection(Database.ConnectionString)
            conn.Open()
            Using tran = conn.BeginTransaction()
                _Create(createdBy, conn, tran)
                tran.Commit()
            End Using
        End Using
    End Sub
    Private Sub _Create(createdBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim cmd As New SqlClient.SqlCommand(
        "INSERT INTO Customer (
                Name, Address1, Address2, City, State, Zip, Phone1, Phone2, Fax, Email, Website, 
				PrimaryContact, PrimaryContactPhone1, PrimaryContactPhone2, PrimaryContactFax, PrimaryContactEmail, 
				PrimaryContactAddress, PrimaryContactCity, PrimaryContactState, PrimaryContactZip, 
				SecondaryContact, SecondaryContactPhone1, SecondaryContactPhone2, SecondaryContactFax, SecondaryContactEmail, 
				SecondaryContactAddress, SecondaryContactCity, SecondaryContactState, SecondaryContactZip, 
				DOTNumber, Notes, InActive, IFTAApplicable, HASMAT, PassengerCarrier, TypeID, Tanker, ClientTypeID, 
				MCNumber, NotificationActive, Notification, EnteredBy, EnteredDate, EditedBy, EditedDate,
                Phone1Type, Phone2Type, Phone3Type, 
                PrimaryContactPhone1Type, PrimaryContactPhone2Type, PrimaryContactPhone3Type, 
                SecondaryContactPhone1Type, SecondaryContactPhone2Type, SecondaryContactPhone3Type,
                OwnerContractId)
            VALUES (
                @Name, @Address1, @Address2, @City, @State, @Zip, @Phone1, @Phone2, @Fax, @Email, @Website, 
				@PrimaryContact, @PrimaryContactPhone1, @PrimaryContactPhone2, @PrimaryContactFax, @PrimaryContactEmail, 
				@PrimaryContactAddress, @PrimaryContactCity, @PrimaryContactState, @PrimaryContactZip, 
				@SecondaryContact, @SecondaryContactPhone1, @SecondaryContactPhone2, @SecondaryContactFax, @SecondaryContactEmail, 
				@SecondaryContactAddress, @SecondaryContactCity, @SecondaryContactState, @SecondaryContactZip, 
				@DOTNumber, @Notes, @InActive, @IFTAApplicable, @HASMAT, @PassengerCarrier, @TypeID, @Tanker, @ClientTypeID, 
				@MCNumber, @NotificationActive, @Notification, @modifiedBy, GETDATE(), @modifiedBy, GETDATE(),
                @Phone1Type, @Phone2Type, @Phone3Type, 
                @PrimaryContactPhone1Type, @PrimaryContactPhone2Type, @PrimaryContactPhone3Type, 
                @SecondaryContactPhone1Type, @SecondaryContactPhone2Type, @SecondaryContactPhone3Type,
                @OwnerContractId);
            SELECT @@IDENTITY;", connection, transaction)
        _FillParams(cmd.Parameters, createdBy)
        ' The scalar is the new identity value, converted to Integer here. _SavePrices needs it
        ' next, to key the pricing rows.
        _id = cmd.ExecuteScalar()
        _SavePrices(connection, transaction)
    End Sub

    ''' <summary>
    ''' Must run before the UPDATE, because the query reads ClientTypeID from the stored row and
    ''' compares it with the in-memory value. The message is stored in the same transaction as the
    ''' update, so it is kept only if the update commits.
    ''' </summary>
    Private Sub _EmailImportantChanges(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim cmd As New SqlClient.SqlCommand("", connection, transaction)
        ' Parameters added to this one command stay on it, so every later query below reuses
        ' customerId and clientTypeId.
        cmd.Parameters.AddWithValue("customerId", id)
        Dim hasChanges = False

        'Notify important people if we have any changes
        Dim recipients As New HashSet(Of String) From {
            "staff1@mail.example",
            "staff2@mail.example",
            "staff3@mail.example",
            "accounting@mail.example",
            "staff4@mail.example"
        }
        ' Now is the local time of the machine running this code, not of the database server.
        Dim message As New StringBuilder($"At timestamp {Now}, user {modifiedBy} made these changes to the client {name} - {id}:{vbCrLf}")

        'Change of Client Type
        cmd.CommandText = "SELECT oct.ID oldId, oct.Name oldName, nct.Name newName
            FROM Customer cust
            LEFT JOIN CustomerClientType oct ON oct.ID=cust.ClientTypeID
            LEFT JOIN CustomerClientType nct ON nct.ID=@clientTypeId
            WHERE cust.ID=@customerId"
        ' Both joins are LEFT JOINs, so a row comes back whenever the customer exists. oldId is
        ' NULL when the stored ClientTypeID is NULL or matches no type, and newName is NULL when
        ' the new ID matches no type.
        cmd.Parameters.AddWithValue("clientTypeId", clientTypeID)
        Using dreader = cmd.ExecuteReader()
            If dreader.Read Then
                ' A change is reported only when the stored type existed and differs. For example,
                ' stored 2 with in-memory 5 adds a line; stored NULL with in-memory 5 adds
                ' nothing, and so does stored 5 with in-memory 5.
                If dreader("oldId") IsNot DBNull.Value Then
                    If dreader("oldId") <> clientTypeID Then
                        hasChanges = True
                        message.AppendFormat(" Client Type changed from '{0}' to '{1}'", dreader("oldName"), dreader("newName"))
                        message.AppendLine()
                    End If
                End If
            End If
        End Using

        ' Recipients from contracts are added only when a change was found. The HashSet drops an
        ' address that appears more than once, for example a manager on several contracts; a
        ' manager or specialist with no address is left out.
        If hasChanges Then
            'get emails of the people who would care about this client
            'ServiceContract.ContractManager
            cmd.CommandText = "SELECT emp.Email
            FROM ServiceContract sc LEFT JOIN Employee emp ON emp.ID=sc.ContractManagerID
            WHERE sc.CustomerID=@customerId"
            Using dreader = cmd.ExecuteReader()
                Do While dreader.Read()
                    If Not IsDBNull(dreader(0)) Then recipients.Add(dreader(0))
                Loop
            End Using
            'ContractLoad.ContractSpecialist
            cmd.CommandText = "SELECT emp.Email
            FROM ContractLoad cl LEFT JOIN Employee emp ON emp.ID=cl.ContractSpecialistId
            WHERE cl.ContractId IN (SELECT ID From ServiceContract WHERE CustomerID=@customerId)"
            Using dreader = cmd.ExecuteReader()
                Do While dreader.Read()
                    If Not IsDBNull(dreader(0)) Then recipients.Add(dreader(0))
                Loop
            End Using

            'record the email
            message.AppendLine()
            ' The message is saved as a record through AutomationServer_EmailsSent on the current
            ' transaction, with addresses joined by semicolons. This method does not send it.
            Dim newEmail As New AutomationServer_EmailsSent()
            newEmail.EmailTo = String.Join(";", recipients)
            newEmail.EmailSubject = "Notification of Changes to Client"
            newEmail.EmailBody = message.ToString
            newEmail.Create(connection, transaction)
        End If
    End Sub

    ''' <summary>
    ''' Shared by insert and update, so every column parameter must be present for both statements.
    ''' customerId is used only by the UPDATE's WHERE clause; the INSERT does not reference it.
    ''' </summary>
    Private Sub _FillParams(ByVal params As SqlClient.SqlParameterCollection, ByVal modifiedBy As String)
        With params
            .AddWithValue("modifiedBy", modifiedBy)
            .AddWithValue("customerId", _id)
            .AddWithValue("Name", name)
            .AddWithValue("Address1", address1)
            .AddWithValue("Address2", address2)
            .AddWithValue("City", city)
            .AddWithValue("State", state)
            .AddWithValue("Zip", zip)
            .AddWithValue("Phone1", phone1)
            .AddWithValue("Phone2", phone2)
            .AddWithValue("Fax", fax)
            .AddWithValue("Email", email)
            .AddWithValue("Website", website)
            .AddWithValue("PrimaryContact", primaryContact)
            .AddWithValue("PrimaryContactPhone1", primaryContactPhone1)
            .AddWithValue("PrimaryContactPhone2", primaryContactPhone2)
            .AddWithValue("PrimaryContactFax", primaryContactFax)
            .AddWithValue("PrimaryContactEmail", primaryContactEmail)
            .AddWithValue("PrimaryContactAddress", primaryContactAddress)
            .AddWithValue("PrimaryContactCity", primaryContactCity)
            .AddWithValue("PrimaryContactState", primaryContactState)
            .AddWithValue("PrimaryContactZip", primaryContactZip)
            .AddWithValue("SecondaryContact", secondaryContact)
            .AddWithValue("SecondaryContactPhone1", secondaryContactPhone1)
            .AddWithValue("SecondaryContactPhone2", secondaryContactPhone2)
            .AddWithValue("SecondaryContactFax", secondaryContactFax)
            .AddWithValue("SecondaryContactEmail", secondaryContactEmail)
            .AddWithValue("SecondaryContactAddress", secondaryContactAddress)
            .AddWithValue("SecondaryContactCity", secondaryContactCity)
            .AddWithValue("SecondaryContactState", secondaryContactState)
            .AddWithValue("SecondaryContactZip", secondaryContactZip)
            .AddWithValue("DOTNumber", dotNumber)
            .AddWithValue("Notes", notes)
            .AddWithValue("InActive", inActive)
            .AddWithValue("IFTAApplicable", iftaApplicable)
            .AddWithValue("HASMAT", hasmat)
            .AddWithValue("PassengerCarrier", passengerCarrier)
            ' The two type IDs go through AddWithSafeValue while the other values use
            ' AddWithValue. Keep that split when adding or moving parameters.
            .AddWithSafeValue("TypeID", typeID)
            .AddWithValue("Tanker", tanker)
            .AddWithSafeValue("ClientTypeID", clientTypeID)
            .AddWithValue("MCNumber", mcNumber)
            .AddWithValue("NotificationActive", notificationActive)
            .AddWithValue("Notification", notification)

            .AddWithValue("Phone1Type", phone1Type)
            .AddWithValue("Phone2Type", phone2Type)
            .AddWithValue("Phone3Type", phone3Type)
            .AddWithValue("PrimaryContactPhone1Type", primaryContactPhone1Type)
            .AddWithValue("PrimaryContactPhone2Type", primaryContactPhone2Type)
            .AddWithValue("PrimaryContactPhone3Type", primaryContactPhone3Type)
            .AddWithValue("SecondaryContactPhone1Type", secondaryContactPhone1Type)
            .AddWithValue("SecondaryContactPhone2Type", secondaryContactPhone2Type)
            .AddWithValue("SecondaryContactPhone3Type", secondaryContactPhone3Type)
            .AddWithValue("OwnerContractId", ownerContractId)
        End With
    End Sub

    ''' <summary>
    ''' Counts ServiceContract rows for this ID on a separate connection. Any count above 0 blocks
    ''' Delete.
    ''' </summary>
    Private Function _IsUsed() As Boolean
        Dim cmdText = "SELECT COUNT(*) FROM ServiceContract WHERE CustomerID=@customerId"
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim command As New SqlClient.SqlCommand(cmdText, connection)
            command.Parameters.AddWithValue("customerId", _id)
            Return command.ExecuteScalar() > 0
        End Using
    End Function
    ''' <summary>
    ''' Reads the current reader row into the object. typeID and clientTypeID are set through their
    ''' properties, so a loaded nonzero ID clears any cached type object. Later columns pass through
    ''' Conversion helpers, while earlier ones are assigned from the reader directly.
    ''' </summary>
    Private Sub _Load(dReader As SqlClient.SqlDataReader)
        _id = dReader("ID")
        name = dReader("Name")
        address1 = dReader("Address1")
        address2 = dReader("Address2")
        city = dReader("City")
        state = dReader("State")
        zip = dReader("Zip")
        phone1 = dReader("Phone1")
        phone2 = dReader("Phone2")
        fax = dReader("Fax")
        email = dReader("Email")
        website = dReader("Website")
        primaryContact = dReader("PrimaryContact")
        primaryContactPhone1 = dReader("PrimaryContactPhone1")
        primaryContactPhone2 = dReader("PrimaryContactPhone2")
        primaryContactFax = dReader("PrimaryContactFax")
        primaryContactEmail = dReader("PrimaryContactEmail")
        primaryContactAddress = dReader("PrimaryContactAddress")
        primaryContactCity = dReader("PrimaryContactCity")
        primaryContactState = dReader("PrimaryContactState")
        primaryContactZip = dReader("PrimaryContactZip")
        secondaryContact = dReader("SecondaryContact")
        secondaryContactPhone1 = dReader("SecondaryContactPhone1")
        secondaryContactPhone2 = dReader("SecondaryContactPhone2")
        secondaryContactFax = dReader("SecondaryContactFax")
        secondaryContactEmail = dReader("SecondaryContactEmail")
        secondaryContactAddress = dReader("SecondaryContactAddress")
        secondaryContactCity = dReader("SecondaryContactCity")
        secondaryContactState = dReader("SecondaryContactState")
        secondaryContactZip = dReader("SecondaryContactZip")
        dotNumber = dReader("DOTNumber")
        notes = dReader("Notes")
        inActive = dReader("InActive")
        iftaApplicable = dReader("IFTAApplicable")
        hasmat = dReader("HASMAT")
        passengerCarrier = dReader("PassengerCarrier")
        typeID = Conversion.ToInteger(dReader("TypeID"))
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
        tanker = Conversion.ToBoolean(dReader("Tanker"))
        clientTypeID = Conversion.ToInteger(dReader("ClientTypeID"))
        mcNumber = Conversion.ToString(dReader("MCNumber"))
        notificationActive = Conversion.ToBoolean(dReader("NotificationActive"))
        notification = Conversion.ToString(dReader("Notification"))

        Me.phone1Type = Conversion.ToString(dReader("Phone1Type"))
        Me.phone2Type = Conversion.ToString(dReader("Phone2Type"))
        Me.phone3Type = Conversion.ToString(dReader("Phone3Type"))
        Me.primaryContactPhone1Type = Conversion.ToString(dReader("PrimaryContactPhone1Type"))
        Me.primaryContactPhone2Type = Conversion.ToString(dReader("PrimaryContactPhone2Type"))
        Me.primaryContactPhone3Type = Conversion.ToString(dReader("PrimaryContactPhone3Type"))
        Me.secondaryContactPhone1Type = Conversion.ToString(dReader("SecondaryContactPhone1Type"))
        Me.secondaryContactPhone2Type = Conversion.ToString(dReader("SecondaryContactPhone2Type"))
        Me.secondaryContactPhone3Type = Conversion.ToString(dReader("SecondaryContactPhone3Type"))
        Me.ownerContractId = Conversion.ToInteger(dReader("OwnerContractId"))
    End Sub
    Private Sub _LoadPrices()
        ' Loads at most once while the cache is set. An unsaved customer queries with ID 0 and
        ' gets whatever rows are stored under that ID, usually none, which gives an empty
        ' dictionary.
        If _prices IsNot Nothing Then Return

        ' Filled here and kept only once every row is read, so a failed read leaves no partial
        ' cache for the next save to write over the stored prices.
        Dim loaded As New Dictionary(Of Integer, Double)
        Dim cmdTxt As String = "SELECT TaskID,Price FROM CustomerPricing WHERE CustomerID=@customerId"
        Using connect As New SqlClient.SqlConnection(Database.ConnectionString)
            connect.Open()
            Dim cmd As New SqlClient.SqlCommand(cmdTxt, connect)
            cmd.Parameters.AddWithValue("customerId", _id)
            Dim dreader = cmd.ExecuteReader()
            Do While dreader.Read()
                loaded.Add(dreader(0), dreader(1))
            Loop
        End Using
        _prices = loaded
    End Sub
    Private Sub _SavePrices(connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        ' Stored prices are left alone when the dictionary was never read or assigned, so an
        ' update that doesn't touch prices keeps them.
        If _prices Is Nothing Then Return

        ' Saving replaces all prices: every existing row is deleted, then each dictionary entry is
        ' inserted. An empty dictionary therefore clears all stored prices for the customer.
        Dim deletePricesCmdTxt = "DELETE FROM CustomerPricing WHERE CustomerID=@customerId"
        Dim addPricesCmdTxt =
        "
            INSERT INTO CustomerPricing (CustomerID, TaskID, Price)
            VALUES (@customerId, @taskid, @price);"
        Dim cmd As New SqlClient.SqlCommand(deletePricesCmdTxt, connection, transaction)
        cmd.Parameters.AddWithValue("customerId", _id)
        cmd.ExecuteNonQuery()

        cmd.CommandText = addPricesCmdTxt
        ' The parameters are created once with placeholder values and then reassigned for each
        ' entry, so one command object inserts every row. Dictionary keys are unique, so no task
        ' is inserted twice.
        cmd.Parameters.AddWithValue("taskId", 0)
        cmd.Parameters.AddWithValue("price", 0.0)
        For Each kvp In _prices
            cmd.Parameters("taskId").Value = kvp.Key
            cmd.Parameters("price").Value = kvp.Value
            cmd.ExecuteNonQuery()
        Next
    End Sub
    ''' <summary>
    ''' Same transaction wrapper as _Create. The notification record, the row update and the price
    ''' rewrite commit together or roll back together.
    ''' </summary>
    Private Sub _Update(modifiedBy As String)
        Using conn As New SqlClient.SqlConnection(Database.ConnectionString)
            conn.Open()
            Using tran = conn.BeginTransaction()
                _Update(modifiedBy, conn, tran)
                tran.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The order matters. The notification check reads the old ClientTypeID, so moving it after the
    ''' UPDATE would hide every client type change.
    ''' </summary>
    Private Sub _Update(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        _EmailImportantChanges(modifiedBy, connection, transaction)

        Dim cmd As New SqlClient.SqlCommand("UPDATE Customer SET
                Name=@Name, Address1=@Address1, Address2=@Address2, City=@City, State=@State, Zip=@Zip, 
				Phone1=@Phone1, Phone2=@Phone2, Fax=@Fax, Email=@Email, Website=@Website, 
				PrimaryContact=@PrimaryContact, PrimaryContactPhone1=@PrimaryContactPhone1, 
				PrimaryContactPhone2=@PrimaryContactPhone2, PrimaryContactFax=@PrimaryContactFax, 
				PrimaryContactEmail=@PrimaryContactEmail, PrimaryContactAddress=@PrimaryContactAddress, 
				PrimaryContactCity=@PrimaryContactCity, PrimaryContactState=@PrimaryContactState, 
				PrimaryContactZip=@PrimaryContactZip, 
				SecondaryContact=@SecondaryContact, SecondaryContactPhone1=@SecondaryContactPhone1, 
				SecondaryContactPhone2=@SecondaryContactPhone2, SecondaryContactFax=@SecondaryContactFax, 
				SecondaryContactEmail=@SecondaryContactEmail, SecondaryContactAddress=@SecondaryContactAddress, 
				SecondaryContactCity=@SecondaryContactCity, SecondaryContactState=@SecondaryContactState, 
				SecondaryContactZip=@SecondaryContactZip, 
				DOTNumber=@DOTNumber, Notes=@Notes, InActive=@InActive, IFTAApplicable=@IFTAApplicable, HASMAT=@HASMAT, 
				PassengerCarrier=@PassengerCarrier, TypeID=@TypeID, Tanker=@Tanker, ClientTypeID=@ClientTypeID, 
				MCNumber=@MCNumber, NotificationActive=@NotificationActive, Notification=@Notification, 
				EditedBy=@modifiedBy, EditedDate=GETDATE(),
                Phone1Type=@Phone1Type, Phone2Type=@Phone2Type, Phone3Type=@Phone3Type, 
                PrimaryContactPhone1Type=@PrimaryContactPhone1Type, PrimaryContactPhone2Type=@PrimaryContactPhone2Type, PrimaryContactPhone3Type=@PrimaryContactPhone3Type, 
                SecondaryContactPhone1Type=@SecondaryContactPhone1Type, SecondaryContactPhone2Type=@SecondaryContactPhone2Type, SecondaryContactPhone3Type=@SecondaryContactPhone3Type,
                OwnerContractId=@OwnerContractId
            WHERE ID=@customerId;", connection, transaction)
        _FillParams(cmd.Parameters, modifiedBy)
        ' The UPDATE returns no result set; ExecuteScalar is used only to run it. The WHERE clause
        ' matches on customerId from _FillParams, so an ID with no row updates nothing and raises
        ' no error.
        cmd.ExecuteScalar()
        _SavePrices(connection, transaction)
    End Sub

    ''' <summary>
    ''' The events are Shared, so one handler receives notices for every Customer instance.
    ''' RaiseEvent calls handlers one after another on the calling thread, and an exception in a
    ''' handler reaches the caller of Create, Update or Delete after the database work is done.
    ''' </summary>
    Public Class DataEventing
        Public Shared Event Creation(id As Integer, name As String)
        Public Shared Event Deletion(id As Integer)
        Public Shared Event Update(id As Integer, name As String)

        ''' <summary>
        ''' Friend keeps raising inside the assembly, while code outside can still subscribe to the
        ''' public events.
        ''' </summary>
        Friend Shared Sub RaiseCreationEvent(id As Integer, name As String)
            RaiseEvent Creation(id, name)
        End Sub
        Friend Shared Sub RaiseDeletionEvent(id As Integer)
            RaiseEvent Deletion(id)
        End Sub
        Friend Shared Sub RaiseUpdateEvent(id As Integer, name As String)
            RaiseEvent Update(id, name)
        End Sub
    End Class
End Class
