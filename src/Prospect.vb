' Loads, edits, saves, deletes and converts prospects stored in the Prospect table and in its
' ProspectPricing, ProspectServiceMap and ProspectCommoditiesHauled child tables. The constructor
' that takes an ID fills the scalar properties through _Load. The three collections load lazily on
' first read, and _Save rewrites them only after their property setters have flagged them as
' changed. Save picks Create or Update by whether the ID is 0, and both go through _Save, whose
' single transaction updates or inserts the row and returns the ID that child rows then use.
' Convert copies a stored prospect into Customer, ServiceContract and related tables, queues
' notification emails through _SendEmails in the same transaction, and marks the prospect
' InActive. Every write path ends by raising a shared DataEventing event after its database work
' is done.
Imports System.Data.SqlClient
Public Class Prospect

    ''' <summary>
    ''' Zero means the object has no stored row. Save routes a 0 to Create, both constructors start
    ''' at 0, Delete returns to 0, and _Save replaces it with the ID its batch returns. The same
    ''' value keys every child-table query, so lazy loads on a new object run with ProspectID 0.
    ''' </summary>
    Private _id As Integer
    ''' <summary>
    ''' The four audit fields are filled only by _Load. _Save stamps the user and GETDATE() into the
    ''' database but does not copy them back. After a save they therefore keep the values read at
    ''' load time, or the Date and String defaults on a new object, until the prospect is loaded
    ''' again.
    ''' </summary>
    Private _enteredDate As Date
    Private _enteredBy As String
    Private _editedDate As Date
    Private _editedBy As String

    ''' <summary>
    ''' Read-only from outside. Only the loading constructor, _Save and Delete change the backing
    ''' field, so callers cannot point an object at another row.
    ''' </summary>
    Public ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property enteredDate As Date
        Get
            Return _enteredDate
        End Get
    End Property
    Public ReadOnly Property enteredBy As String
        Get
            Return _enteredBy
        End Get
    End Property
    Public ReadOnly Property editedDate As Date
        Get
            Return _editedDate
        End Get
    End Property
    Public ReadOnly Property editedBy As String
        Get
            Return _editedBy
        End Get
    End Property

    ''' <summary>
    ''' Each plain property maps onto the Prospect column of the same name. _Load reads it and _Save
    ''' writes it as a like-named parameter. A new property needs an entry in _Load, in both the
    ''' UPDATE and INSERT halves of the _Save batch, in the parameter list and in IsEqualTo, or it
    ''' will not round-trip.
    ''' </summary>
    Public Property name As String
    Public Property dbaName As String
    Public Property address1 As String
    Public Property address2 As String
    Public Property city As String
    Public Property state As String
    Public Property zip As String
    Public Property phone1 As String
    Public Property phone1Type As String
    Public Property phone2 As String
    Public Property phone2Type As String
    Public Property fax As String
    ''' <summary>
    ''' Defaults to "Fax" only on a new object. _Load always overwrites it with the value converted
    ''' from the Phone3Type column, and the two contact-level Phone3Type defaults behave the same
    ''' way.
    ''' </summary>
    Public Property phone3Type As String = "Fax"
    Public Property email As String
    Public Property website As String
    Public Property primaryContact As String
    Public Property primaryContactTitle As String
    Public Property primaryContactPhone1 As String
    Public Property primaryContactPhone1Type As String
    Public Property primaryContactPhone2 As String
    Public Property primaryContactPhone2Type As String
    Public Property primaryContactFax As String
    Public Property primaryContactPhone3Type As String = "Fax"
    Public Property primaryContactEmail As String
    Public Property primaryContactAddress As String
    Public Property primaryContactCity As String
    Public Property primaryContactState As String
    Public Property primaryContactZip As String
    Public Property secondaryContact As String
    Public Property secondaryContactTitle As String
    Public Property secondaryContactPhone1 As String
    Public Property secondaryContactPhone1Type As String
    Public Property secondaryContactPhone2 As String
    Public Property secondaryContactPhone2Type As String
    Public Property secondaryContactFax As String
    Public Property secondaryContactPhone3Type As String = "Fax"
    Public Property secondaryContactEmail As String
    Public Property secondaryContactAddress As String
    Public Property secondaryContactCity As String
    Public Property secondaryContactState As String
    Public Property secondaryContactZip As String
    Public Property dotNumber As String
    Public Property mcNumber As String
    Public Property notes As String
    Public Property typeID As Integer
    ''' <summary>
    ''' clientTypeID also selects the client type name that the conversion email shows, looked up in
    ''' CustomerClientType.
    ''' </summary>
    Public Property clientTypeID As Integer
    Public Property iftaApplicable As Boolean
    ''' <summary>
    ''' Spelled hasmat here, but bound to the parameter named hazmat in _Save and to the HASMAT
    ''' column. Renaming one side alone breaks the save.
    ''' </summary>
    Public Property hasmat As Boolean
    Public Property passengerCarrier As Boolean
    Public Property tanker As Boolean
    Public Property logsRequired As Boolean
    Public Property timeSheetsRequired As Boolean
    ''' <summary>
    ''' The counts are Doubles, so NaN can occur. IsEqualTo treats two NaNs as equal. _Save writes
    ''' these counts with AddWithSafeValue instead of AddWithValue, as it does for typeID, soldByID
    ''' and the three money fields.
    ''' </summary>
    Public Property trucks As Double
    Public Property trucksNonCDL As Double
    Public Property trailers As Double
    Public Property drivers As Double
    Public Property driversNonCDL As Double

    ''' <summary>
    ''' Create and Update derive the isActive flag of their events from this text: a status counts
    ''' as active when its lower-cased form starts with "active". For example, "Active - follow up"
    ''' gives IndexOf 0 and true, while "InActive" lower-cases to "inactive", where the match sits
    ''' at index 2, giving false. ListActive filters the same column with LIKE 'Active%'. The
    ''' property must not be Nothing at save time, because ToLower is called on it.
    ''' </summary>
    Public Property status As String
    Public Property nextActionID As Integer
    ''' <summary>
    ''' Both dates default to the moment the object is constructed. _Load replaces them: actionDate
    ''' through CDate, which throws on a NULL column, and billingStartDate through
    ''' Conversion.ToDate.
    ''' </summary>
    Public Property actionDate As Date = Now
    ''' <summary>
    ''' On conversion assignedToID becomes the contract manager and, when positive, a recipient of
    ''' the notification email. soldByID does the same for the seller.
    ''' </summary>
    Public Property assignedToID As Integer
    Public Property sourceID As Integer
    Public Property reference As String
    Public Property soldByID As Integer
    ''' <summary>
    ''' Conversion copies BMSFee into ServiceContract.BillAmount. The notification email shows it
    ''' with FormatCurrency to two decimals, and it shows paidAmountAtSigning as the setup fee.
    ''' </summary>
    Public Property bmsFee As Double
    Public Property hourlyRate As Double
    Public Property paidAmountAtSigning As Double
    ''' <summary>
    ''' Conversion copies BillingStartDate into ServiceContract.ContractDate.
    ''' </summary>
    Public Property billingStartDate As Date = Now

    Public Property creditCardAuth As String
    Public Property mileageBillFrom As String
    Public Property splitMileageWith As String
    ''' <summary>
    ''' Kept as free text. Convert stores it in ServiceContract.ProjectedMileage only when SQL
    ''' Server's ISNUMERIC accepts it. "120" becomes 120.0, while "about 120" becomes NULL instead
    ''' of failing the conversion.
    ''' </summary>
    Public Property projectedMilesPerVisit As String

    ''' <summary>
    ''' The four der fields are copied into the DERName, DEREmail, DERPhone and DERTitle columns of
    ''' the new service contract. Name, email and phone also appear in the notification email.
    ''' </summary>
    Public Property derName As String
    Public Property derEmail As String
    Public Property derTitle As String
    Public Property derPhone As String

    ''' <summary>
    ''' Conversion writes this value to the Contact column of ServiceContract, not to a column named
    ''' billingPOC.
    ''' </summary>
    Public Property billingPOC As String

    ''' <summary>
    ''' The getter loads the ProspectPricing rows for the current ID on the first read only, and
    ''' later reads return the same dictionary. The setter flags the collection as changed, which is
    ''' the only trigger for _Save to delete and rewrite the pricing rows. In-place edits to the
    ''' returned dictionary are therefore saved only after it is assigned back. Keys are task IDs
    ''' and values are prices. The value must not be Nothing, because _Save reads its Count.
    ''' </summary>
    Public Property prices() As Dictionary(Of Integer, Double)
        Get
            _LoadPrices()
            Return _prices
        End Get
        Set(ByVal value As Dictionary(Of Integer, Double))
            _prices = value
            _prices_Changed = True
        End Set
    End Property


    ''' <summary>
    ''' Same lazy pattern for ProspectServiceMap rows: loaded once on first read and rewritten by
    ''' _Save only after this setter runs. Because the elements are structures, changing one means
    ''' storing a modified copy back into the list and then assigning the list again.
    ''' </summary>
    Public Property serviceItems() As List(Of ServiceItemData)
        Get
            _LoadServiceItems()
            Return _serviceItems
        End Get
        Set(ByVal value As List(Of ServiceItemData))
            _serviceItems = value
            _serviceItems_Changed = True
        End Set
    End Property

    ''' <summary>
    ''' Lazy like the other two collections. Keys are commodity IDs and values are their text, added
    ''' in the order the unsorted query returns them. Assigning an empty collection makes _Save
    ''' delete every commodity row of the prospect.
    ''' </summary>
    Public Property commoditiesHauled() As OrderedDictionary(Of Integer, String)
        Get
            _LoadCommoditiesHauled()
            Return _commoditiesHauled
        End Get
        Set(ByVal value As OrderedDictionary(Of Integer, String))
            _commoditiesHauled = value
            _commoditiesHauled_Changed = True
        End Set
    End Property



    ''' <summary>
    ''' Returns ID-to-name pairs for the prospects whose Status begins with Active. Sorting by Name
    ''' and then ID keeps prospects that share a name in a fixed order. Converted prospects, which
    ''' are set to InActive, drop out of this list.
    ''' </summary>
    Public Shared Function ListActive() As OrderedDictionary(Of Integer, String)
        Dim itemList = New OrderedDictionary(Of Integer, String)
        ' The XCData wrapper only holds the multi-line text. Its Value is the same SQL string, and
        ' SqlCommand receives it unchanged.
        Dim sqlText As String =
            New XCData("
            SELECT ID, Name
            FROM Prospect
            WHERE Status LIKE 'Active%'
            ORDER BY Name, ID
            ").Value

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()

            Dim sqlCmd As New SqlCommand(sqlText, sqlConnection)
            Dim dReader = sqlCmd.ExecuteReader
            Do Until Not dReader.Read
                ' Each column comes back as Object and is converted implicitly to the key and
                ' value types, so a NULL Name fails that conversion.
                itemList.Add(dReader(0), dReader(1))
            Loop
        End Using
        Return itemList
    End Function

    ''' <summary>
    ''' Same pairs as ListActive but without the status filter, so inactive and converted prospects
    ''' are included.
    ''' </summary>
    Public Shared Function ListAll() As OrderedDictionary(Of Integer, String)
        Dim itemList = New OrderedDictionary(Of Integer, String)
        Dim sqlText As String =
            New XCData("
            SELECT ID, Name
            FROM Prospect
            ORDER BY Name, ID
            ").Value

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()

            Dim sqlCmd As New SqlCommand(sqlText, sqlConnection)
            Dim dReader = sqlCmd.ExecuteReader
            Do Until Not dReader.Read
                itemList.Add(dReader(0), dReader(1))
            Loop
        End Using
        Return itemList
    End Function

    ''' <summary>
    ''' Starts an unsaved prospect with ID 0 and all three collections unloaded and unflagged.
    ''' Reading a collection before the first Save queries its child table with ProspectID 0.
    ''' Assigning a collection instead makes the first Save write it under the new ID.
    ''' </summary>
    Public Sub New()
        _id = 0
        _serviceItems_Changed = False
        _prices_Changed = False
        _commoditiesHauled_Changed = False
    End Sub

    ''' <summary>
    ''' Loads one prospect by ID with SELECT *. _Load then reads columns by name, so extra columns
    ''' in the result are ignored, but every column _Load names must exist. The change flags stay
    ''' false, so saving straight after loading leaves the child tables untouched.
    ''' </summary>
    Public Sub New(ByVal prospectId As Integer)
        _id = 0
        _serviceItems_Changed = False
        _prices_Changed = False
        _commoditiesHauled_Changed = False

        Dim sqlText As String =
            New XCData("
            SELECT *
            FROM Prospect
            WHERE ID=@prospectId
            ").Value

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            Dim sqlCmd As New SqlCommand(sqlText, sqlConnection)
            sqlCmd.Parameters.AddWithValue("@prospectId", prospectId)
            Dim dReader As SqlDataReader = sqlCmd.ExecuteReader
            If dReader.Read Then
                ' _Load fills every scalar property from the row, and it runs only when the query
                ' found the ID.
                _Load(dReader)
            Else
                ' An unknown ID throws here, inside the Using block, so the connection is still
                ' closed and the caller never receives a half-filled object.
                Throw New ArgumentOutOfRangeException("prospectId", "Cannot find specified prospect.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Turns the stored prospect into a customer and a service contract and returns the new
    ''' contract ID. Every copy selects from the database tables, not from this object's properties,
    ''' so unsaved edits are not carried over; only the email body uses in-memory values. All
    ''' statements share one command and one transaction, so a failure at any step, including in
    ''' _SendEmails, leaves no customer, contract or queued email behind.
    ''' </summary>
    Public Function Convert(convertedBy As String) As Integer
        Dim contractId As Integer = 0
        ' The user recorded as EnteredBy and EditedBy on the customer and the contract comes from
        ' User.current.username, read once before the transaction opens.
        Dim userName As String = User.current.username
        Using connection As SqlConnection = New SqlConnection(Database.ConnectionString)
            connection.Open()
            Using transaction = connection.BeginTransaction()
                ' One command serves every step, and its parameters accumulate. prospectId and
                ' username come first, then customerId and contractId are added as each identity
                ' becomes known, so later statements can reference any earlier value.
                Dim cmd As SqlCommand = New SqlCommand("", connection, transaction)

                cmd.Parameters.AddWithValue("prospectId", _id)
                cmd.Parameters.AddWithValue("username", userName)

                ' Copies the prospect row into a new active customer (InActive 0) with fresh audit
                ' stamps. The trailing SELECT @@IDENTITY makes ExecuteScalar return the new
                ' customer ID. The pricing and contract inserts need that ID, so this statement
                ' must run first.
                cmd.CommandText = "
                    INSERT INTO Customer (
                        Name, Address1, Address2, City, State, Zip, Phone1, Phone2, Fax, Email, Website, 
                        PrimaryContact, PrimaryContactPhone1, PrimaryContactPhone2, PrimaryContactFax, 
                        PrimaryContactEmail, PrimaryContactAddress, PrimaryContactCity, PrimaryContactState, 
                        PrimaryContactZip, SecondaryContact, SecondaryContactPhone1, SecondaryContactPhone2, 
                        SecondaryContactFax, SecondaryContactEmail, SecondaryContactAddress, 
                        SecondaryContactCity, SecondaryContactState, SecondaryContactZip, DOTNumber, MCNumber, 
                        Notes, TypeID, ClientTypeID, IFTAApplicable, HASMAT, PassengerCarrier, Tanker,
                        InActive, EnteredBy, EnteredDate, EditedBy, EditedDate,
                        Phone1Type, Phone2Type, Phone3Type, PrimaryContactPhone1Type, PrimaryContactPhone2Type, PrimaryContactPhone3Type, 
                        SecondaryContactPhone1Type, SecondaryContactPhone2Type, SecondaryContactPhone3Type)
                    SELECT TOP 1
                        Name, Address1, Address2, City, State, Zip, Phone1, Phone2, Fax, Email, Website, 
                        PrimaryContact, PrimaryContactPhone1, PrimaryContactPhone2, PrimaryContactFax, 
                        PrimaryContactEmail, PrimaryContactAddress, PrimaryContactCity, PrimaryContactState, 
                        PrimaryContactZip, SecondaryContact, SecondaryContactPhone1, SecondaryContactPhone2, 
                        SecondaryContactFax, SecondaryContactEmail, SecondaryContactAddress, 
                        SecondaryContactCity, SecondaryContactState, SecondaryContactZip, DOTNumber, MCNumber, 
                        Notes, TypeID, ClientTypeID, IFTAApplicable, HASMAT, PassengerCarrier, Tanker,
                        0, @username, GETDATE(), @username, GETDATE(),
                        Phone1Type, Phone2Type, Phone3Type, PrimaryContactPhone1Type, PrimaryContactPhone2Type, PrimaryContactPhone3Type, 
                        SecondaryContactPhone1Type, SecondaryContactPhone2Type, SecondaryContactPhone3Type
                    FROM Prospect WHERE ID=@prospectId;
                    SELECT @@IDENTITY;"
                ' Kept as the Object that ExecuteScalar returns and bound directly as the
                ' customerId parameter, with no conversion in between.
                Dim objCustomerId As Object
                objCustomerId = cmd.ExecuteScalar
                cmd.Parameters.AddWithValue("customerId", objCustomerId)

                ' Each pricing row of the prospect becomes a customer pricing row with the same
                ' task and price.
                cmd.CommandText = "
                    INSERT INTO CustomerPricing (CustomerID, TaskID, Price)
                    SELECT @customerId, TaskID, Price
                    FROM ProspectPricing WHERE ProspectID=@prospectId;"
                cmd.ExecuteNonQuery()

                ' Creates the contract from the prospect row, and several columns change meaning
                ' on the way. AssignedToID becomes ContractManagerID, Name becomes BillTo,
                ' Reference becomes ReferredBy, BMSFee becomes BillAmount, BillingStartDate
                ' becomes ContractDate and BillingPOC becomes Contact. Status is fixed to 'Active'
                ' and BillPeriodID to 1. The OBDAVIO-prefixed columns and QualityDA feed
                ' differently named contract columns. The many columns this class does not model
                ' are copied straight from the table.
                cmd.CommandText = "
                    INSERT INTO ServiceContract (
                        CustomerID, ContractManagerID, DbaName, BillTo, Address1, Address2, City, State, Zip, 
                        Phone1, Phone2, Fax, Email, PrimaryContact, PrimaryContactPhone1, 
                        PrimaryContactPhone2, PrimaryContactFax, PrimaryContactEmail, PrimaryContactAddress, 
                        PrimaryContactCity, PrimaryContactState, PrimaryContactZip, SecondaryContact, 
                        SecondaryContactPhone1, SecondaryContactPhone2, SecondaryContactFax, 
                        SecondaryContactEmail, SecondaryContactAddress, SecondaryContactCity, 
                        SecondaryContactState, SecondaryContactZip, Status, EnteredBy, EnteredDate,
                        EditedBy, EditedDate, SourceID, ReferredBy, SoldByID, BillPeriodID, BillAmount,
                        ContractDate, DERName, DERPhone, DEREmail, Notes, 
                        ProjectedMileage,
                        MileageBillFrom, SplitMileageWith, HourlyRate, CreditCardAuth, PaidAmountAtSigning, DERTitle,
                        NonDOTRequested, TCSOnSiteTest, QualifyDA, TCSHandle, LabToUse, SendCCFsTo, AccessToOnlineFiles, 
                        CollaboratorEmail1, AccessLevel1, CollaboratorEmail2, AccessLevel2, 
                        ClientAccessToCams, CamsInstallBillable, OvernightNeeded, OvernightBillable,
                        Phone1Type, Phone2Type, Phone3Type, PrimaryContactPhone1Type, PrimaryContactPhone2Type, PrimaryContactPhone3Type, 
                        SecondaryContactPhone1Type, SecondaryContactPhone2Type, SecondaryContactPhone3Type,
                        PrimaryContactTitle, SecondaryContactTitle, Contact)
                    SELECT TOP 1
                        @customerId, AssignedToID, DbaName, Name, Address1, Address2, City, State, Zip, 
                        Phone1, Phone2, Fax, Email, PrimaryContact, PrimaryContactPhone1, 
                        PrimaryContactPhone2, PrimaryContactFax, PrimaryContactEmail, PrimaryContactAddress, 
                        PrimaryContactCity, PrimaryContactState, PrimaryContactZip, SecondaryContact, 
                        SecondaryContactPhone1, SecondaryContactPhone2, SecondaryContactFax, 
                        SecondaryContactEmail, SecondaryContactAddress, SecondaryContactCity, 
                        SecondaryContactState, SecondaryContactZip, 'Active', @username, GETDATE(), 
                        @username, GETDATE(), SourceID, Reference, SoldByID, 1, BMSFee,
                        BillingStartDate, DERName, DERPhone, DEREmail, Notes, 
                        CASE ISNUMERIC(ProjectedMilesPerVisit) WHEN 1 THEN CAST(ProjectedMilesPerVisit AS FLOAT) ELSE NULL END,
                        MileageBillFrom, SplitMileageWith, HourlyRate, CreditCardAuth, PaidAmountAtSigning, DERTitle,
                        NonDOTRequested, OBDAVIOOnSiteTest, QualityDA, OBDAVIOHandle, LabToUse, SendCCFsTo, AccessToOnlineFiles, 
                        CollaboratorEmail1, AccessLevel1, CollaboratorEmail2, AccessLevel2, 
                        ClientAccessToCams, CamsInstallBillable, OvernightNeeded, OvernightBillable,
                        Phone1Type, Phone2Type, Phone3Type, PrimaryContactPhone1Type, PrimaryContactPhone2Type, PrimaryContactPhone3Type, 
                        SecondaryContactPhone1Type, SecondaryContactPhone2Type, SecondaryContactPhone3Type,
                        PrimaryContactTitle, SecondaryContactTitle, BillingPOC
                    FROM Prospect WHERE ID=@prospectId;
                    SELECT @@IDENTITY;"
                ' ExecuteScalar returns the identity as an Object, which is converted implicitly
                ' to Integer. Every remaining step keys on this ID.
                contractId = cmd.ExecuteScalar
                cmd.Parameters.AddWithValue("contractId", contractId)


                ' Activity records move to the contract with their own employee, times, status and
                ' audit values. EnteredBy here therefore stays with whoever logged the activity,
                ' not the user doing the conversion.
                cmd.CommandText = "
                    INSERT INTO CustomerContact (
                        ContractID, EmployeeID, StartTime, EndTime, TravelTime, ContactTypeID, 
                        ShortDescription, Description, Location, Status, EnteredBy, EnteredDate, 
                        EditedBy, EditedDate)
                    SELECT
                        @contractId, EmployeeId, StartTime, EndTime, TravelTime, ContactTypeID,
                        ShortDescription, Description, Location, Status, EnteredBy, EnteredDate,
                        EditedBy, EditedDate
                    FROM ProspectContact WHERE ProspectID=@prospectId;"
                cmd.ExecuteNonQuery()


                ' Every employee flagged both as contract specialist and as OBDAVIO employee is
                ' attached to the new contract, whatever the prospect held. The ORDER BY only sets
                ' the insert order.
                cmd.CommandText = "
                    INSERT INTO ServiceContractSpecialist (ServiceContractID, EmployeeID)
                    SELECT @contractId, ID FROM Employee
                    WHERE ContractSpecialist=1 AND OBDAVIOEmployee=1
                    ORDER BY LastName, FirstName, ID"
                cmd.ExecuteNonQuery()

                ' Specialist load rows are copied per specialist ID as stored for the prospect,
                ' independently of the specialist list inserted above.
                cmd.CommandText = "
                    INSERT INTO ContractLoad (
                        ContractID, ContractSpecialistID, ContractLoad, ContractOvernight, TravelLoad,
                        EnteredBy, EnteredDate, EditedBy, EditedDate)
                    SELECT @contractId, ContractSpecialistID, ContractLoad, ContractOvernight, TravelLoad,
                        EnteredBy, EnteredDate, EditedBy, EditedDate
                    FROM ProspectLoad WHERE ProspectID=@prospectId;"
                cmd.ExecuteNonQuery()

                ' Copies the service selections with their Checked flags. _SendEmails reads these
                ' rows back through the same transaction, so this insert must come before the
                ' email step.
                cmd.CommandText = "
                    INSERT INTO ContractServiceMap (ServiceContractID, ServiceItemID, EditedBy, EditedDate, Checked)
                    SELECT @contractId, ServiceItemID, EditedBy, EditedDate, Checked
                    FROM ProspectServiceMap WHERE ProspectID=@prospectId;"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "
                    INSERT INTO ServiceContractCommoditiesHauled
                    (ServiceContractID, CommodityHauledId, CommodityHauledText)
                    SELECT @contractId, CommodityHauledId, CommodityHauledText
                    FROM ProspectCommoditiesHauled WHERE ProspectID=@prospectId"
                cmd.ExecuteNonQuery()

                ' Marks the prospect InActive, which removes it from ListActive. The prospect row
                ' and its child rows stay in place.
                cmd.CommandText = "UPDATE Prospect Set Status='InActive' WHERE ID=@prospectId;"
                cmd.ExecuteNonQuery()

                ' Runs on the same connection and transaction, so it sees the uncommitted contract
                ' rows, and its queued emails commit or roll back together with the conversion.
                _SendEmails(contractId, connection, transaction)
                transaction.Commit()
            End Using
        End Using
        ' The events fire only after the commit and outside the Using blocks, so handlers see the
        ' committed rows. The contract is announced as active. The prospect update passes false
        ' directly instead of testing status. Both events use this object's in-memory name.
        ServiceContract.DataEventing.RaiseCreationEvent(contractId, name, True)
        Prospect.DataEventing.RaiseUpdateEvent(_id, name, False)

        Return contractId
    End Function

    ''' <summary>
    ''' Always inserts. Resetting the ID makes the UPDATE in _Save match no row, as long as no
    ''' prospect has ID 0, so the batch falls through to INSERT and _id takes the new identity.
    ''' Calling this on a loaded object therefore writes a copy. The copy gets child rows only for
    ''' collections whose setters ran, because unchanged loaded collections are not written.
    ''' </summary>
    Public Sub Create(ByVal createdBy As String)
        _id = 0
        _Save(createdBy)

        ' Active when the lower-cased status starts with "active". The result only feeds the
        ' event.
        Dim active As Boolean = (status.ToLower.IndexOf("active") = 0)
        Prospect.DataEventing.RaiseCreationEvent(_id, name, active)
    End Sub

    ''' <summary>
    ''' Removes the pricing, service-map and commodity rows before the prospect row, in one batch on
    ''' one command. The deletion event then fires with the old ID, and the object returns to ID 0.
    ''' A later Save would therefore insert it as a new prospect with a new ID.
    ''' </summary>
    Public Sub Delete()
        Dim sqlText As String =
            New XCData("
            DELETE FROM ProspectPricing WHERE ProspectID=@prospectId;
            DELETE FROM ProspectServiceMap WHERE ProspectID=@prospectId;
            DELETE FROM ProspectCommoditiesHauled WHERE ProspectID=@prospectId;

            DELETE FROM Prospect WHERE ID=@prospectId;
            ").Value
        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            Dim sqlCmd As New SqlCommand(sqlText, sqlConnection)
            sqlCmd.Parameters.AddWithValue("prospectId", _id)
            sqlCmd.ExecuteNonQuery()
        End Using
        Prospect.DataEventing.RaiseDeletionEvent(_id)
        _id = 0
    End Sub


    ''' <summary>
    ''' Compares every field, including the audit values and the three collections. Reading those
    ''' collections loads them from the database for both objects if they are not loaded yet. Two
    ''' NaN values of trucks, trucksNonCDL, trailers, drivers, driversNonCDL, bmsFee, hourlyRate or
    ''' paidAmountAtSigning count as equal, which = alone would reject because NaN never equals itself.
    ''' other must not be Nothing.
    ''' </summary>
    Public Function IsEqualTo(other As Prospect) As Boolean
        ' VB's = on strings treats Nothing and an empty string as equal, so a new object holding
        ' Nothing matches a loaded one holding "" in that field. The AndAlso chain stops at the
        ' first difference. The collection comparisons near the end, and any queries they trigger,
        ' therefore run only when every earlier field matches.
        Return _id = other._id AndAlso
                _enteredDate = other._enteredDate AndAlso
                _enteredBy = other._enteredBy AndAlso
                _editedDate = other._editedDate AndAlso
                _editedBy = other._editedBy AndAlso
                name = other.name AndAlso
                dbaName = other.dbaName AndAlso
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
                primaryContactTitle = other.primaryContactTitle AndAlso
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
                secondaryContactTitle = other.secondaryContactTitle AndAlso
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
                mcNumber = other.mcNumber AndAlso
                notes = other.notes AndAlso
                typeID = other.typeID AndAlso
                clientTypeID = other.clientTypeID AndAlso
                iftaApplicable = other.iftaApplicable AndAlso
                hasmat = other.hasmat AndAlso
                passengerCarrier = other.passengerCarrier AndAlso
                tanker = other.tanker AndAlso
                logsRequired = other.logsRequired AndAlso
                timeSheetsRequired = other.timeSheetsRequired AndAlso
                (trucks = other.trucks OrElse (Double.IsNaN(trucks) AndAlso Double.IsNaN(other.trucks))) AndAlso
                (trucksNonCDL = other.trucksNonCDL OrElse (Double.IsNaN(trucksNonCDL) AndAlso Double.IsNaN(other.trucksNonCDL))) AndAlso
                (trailers = other.trailers OrElse (Double.IsNaN(trailers) AndAlso Double.IsNaN(other.trailers))) AndAlso
                (drivers = other.drivers OrElse (Double.IsNaN(drivers) AndAlso Double.IsNaN(other.drivers))) AndAlso
                (driversNonCDL = other.driversNonCDL OrElse (Double.IsNaN(driversNonCDL) AndAlso Double.IsNaN(other.driversNonCDL))) AndAlso
                status = other.status AndAlso
                nextActionID = other.nextActionID AndAlso
                actionDate = other.actionDate AndAlso
                assignedToID = other.assignedToID AndAlso
                sourceID = other.sourceID AndAlso
                reference = other.reference AndAlso
                soldByID = other.soldByID AndAlso
                (bmsFee = other.bmsFee OrElse (Double.IsNaN(bmsFee) AndAlso Double.IsNaN(other.bmsFee))) AndAlso
                (hourlyRate = other.hourlyRate OrElse (Double.IsNaN(hourlyRate) AndAlso Double.IsNaN(other.hourlyRate))) AndAlso
                (paidAmountAtSigning = other.paidAmountAtSigning OrElse (Double.IsNaN(paidAmountAtSigning) AndAlso Double.IsNaN(other.paidAmountAtSigning))) AndAlso
                billingStartDate = other.billingStartDate AndAlso
                creditCardAuth = other.creditCardAuth AndAlso
                mileageBillFrom = other.mileageBillFrom AndAlso
                splitMileageWith = other.splitMileageWith AndAlso
                projectedMilesPerVisit = other.projectedMilesPerVisit AndAlso
                derName = other.derName AndAlso
                derEmail = other.derEmail AndAlso
                derTitle = other.derTitle AndAlso
                derPhone = other.derPhone AndAlso
                serviceItems.IsEqualTo(other.serviceItems) AndAlso
                prices.IsEqualTo(other.prices) AndAlso
                commoditiesHauled.IsEqualTo(other.commoditiesHauled) AndAlso
                billingPOC = other.billingPOC
    End Function

    ''' <summary>
    ''' Chooses the path by ID. A new object (0) goes through Create and raises Creation. A loaded
    ''' one, for example ID 57, goes through Update and raises Update.
    ''' </summary>
    Public Sub Save(ByVal modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub
    ''' <summary>
    ''' Writes through _Save and raises the Update event. If the row for the current ID has been
    ''' deleted in the meantime, the batch's UPDATE matches nothing and falls through to INSERT. The
    ''' object then gets a new ID, and the Update event carries that new ID.
    ''' </summary>
    Public Sub Update(ByVal modifiedBy As String)
        _Save(modifiedBy)
        Dim active As Boolean = (status.ToLower.IndexOf("active") = 0)
        Prospect.DataEventing.RaiseUpdateEvent(_id, name, active)
    End Sub

    ''' <summary>
    ''' Columns read without Conversion, such as Name, Address1 or Status, must not be NULL,
    ''' because converting DBNull to String, Integer, Double or Date throws InvalidCastException.
    ''' Collections are not read here; they load on first access.
    ''' </summary>
    Private Sub _Load(ByVal dReader As SqlDataReader)
        _id = dReader("ID")
        name = dReader("Name")
        dbaName = Conversion.ToString(dReader("DbaName"))
        address1 = dReader("Address1")
        address2 = dReader("Address2")
        city = dReader("City")
        state = dReader("State")
        zip = dReader("Zip")
        phone1 = dReader("Phone1")
        phone1Type = Conversion.ToString(dReader("Phone1Type"))
        phone2 = dReader("Phone2")
        phone2Type = Conversion.ToString(dReader("Phone2Type"))
        fax = dReader("Fax")
        phone3Type = Conversion.ToString(dReader("Phone3Type"))
        email = dReader("Email")
        website = dReader("Website")
        primaryContact = dReader("PrimaryContact")
        primaryContactTitle = Conversion.ToString(dReader("PrimaryContactTitle"))
        primaryContactPhone1 = dReader("PrimaryContactPhone1")
        primaryContactPhone1Type = Conversion.ToString(dReader("PrimaryContactPhone1Type"))
        primaryContactPhone2 = dReader("PrimaryContactPhone2")
        primaryContactPhone2Type = Conversion.ToString(dReader("PrimaryContactPhone2Type"))
        primaryContactFax = dReader("PrimaryContactFax")
        primaryContactPhone3Type = Conversion.ToString(dReader("PrimaryContactPhone3Type"))
        primaryContactEmail = dReader("PrimaryContactEmail")
        primaryContactAddress = dReader("PrimaryContactAddress")
        primaryContactCity = dReader("PrimaryContactCity")
        primaryContactState = dReader("PrimaryContactState")
        primaryContactZip = dReader("PrimaryContactZip")
        secondaryContact = dReader("SecondaryContact")
        secondaryContactTitle = Conversion.ToString(dReader("SecondaryContactTitle"))
        secondaryContactPhone1 = dReader("SecondaryContactPhone1")
        secondaryContactPhone1Type = Conversion.ToString(dReader("SecondaryContactPhone1Type"))
        secondaryContactPhone2 = dReader("SecondaryContactPhone2")
        secondaryContactPhone2Type = Conversion.ToString(dReader("SecondaryContactPhone2Type"))
        secondaryContactFax = dReader("SecondaryContactFax")
        secondaryContactPhone3Type = Conversion.ToString(dReader("SecondaryContactPhone3Type"))
        secondaryContactEmail = dReader("SecondaryContactEmail")
        secondaryContactAddress = dReader("SecondaryContactAddress")
        secondaryContactCity = dReader("SecondaryContactCity")
        secondaryContactState = dReader("SecondaryContactState")
        secondaryContactZip = dReader("SecondaryContactZip")
        dotNumber = dReader("DOTNumber")
        mcNumber = dReader("MCNumber")
        notes = dReader("Notes")
        typeID = Conversion.ToInteger(dReader("TypeID"))
        clientTypeID = dReader("ClientTypeID")
        iftaApplicable = Conversion.ToBoolean(dReader("IFTAApplicable"))
        hasmat = Conversion.ToBoolean(dReader("HASMAT"))
        passengerCarrier = Conversion.ToBoolean(dReader("PassengerCarrier"))
        tanker = Conversion.ToBoolean(dReader("Tanker"))
        logsRequired = Conversion.ToBoolean(dReader("LogsRequired"))
        timeSheetsRequired = Conversion.ToBoolean(dReader("TimeSheetsRequired"))

        trucks = Conversion.ToDouble(dReader("Trucks"))
        trucksNonCDL = Conversion.ToDouble(dReader("TrucksNonCDL"))
        trailers = Conversion.ToDouble(dReader("Trailers"))
        drivers = Conversion.ToDouble(dReader("Drivers"))
        driversNonCDL = Conversion.ToDouble(dReader("DriversNonCDL"))

        status = dReader("Status")
        nextActionID = dReader("NextActionID")
        actionDate = CDate(dReader("ActionDate"))
        assignedToID = dReader("AssignedToID")
        sourceID = dReader("SourceID")
        reference = dReader("Reference")
        soldByID = Conversion.ToInteger(dReader("SoldByID"))
        bmsFee = Conversion.ToDouble(dReader("BMSFee"))
        hourlyRate = Conversion.ToDouble(dReader("HourlyRate"))
        paidAmountAtSigning = Conversion.ToDouble(dReader("PaidAmountAtSigning"))
        billingStartDate = Conversion.ToDate(dReader("BillingStartDate"))
        creditCardAuth = Conversion.ToString(dReader("CreditCardAuth"))
        mileageBillFrom = Conversion.ToString(dReader("MileageBillFrom"))
        splitMileageWith = Conversion.ToString(dReader("SplitMileageWith"))
        projectedMilesPerVisit = Conversion.ToString(dReader("ProjectedMilesPerVisit"))

        derName = Conversion.ToString(dReader("DERName"))
        derEmail = Conversion.ToString(dReader("DEREmail"))
        derTitle = Conversion.ToString(dReader("DERTitle"))
        derPhone = Conversion.ToString(dReader("DERPhone"))

        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")

        ' The lower-case column name still resolves, because SqlDataReader falls back to a
        ' case-insensitive match when no exact name exists.
        billingPOC = Conversion.ToString(dReader("billingPOC"))
    End Sub

    ''' <summary>
    ''' Nothing means not yet loaded. _LoadCommoditiesHauled fills it on the first read, and the
    ''' setter replaces it.
    ''' </summary>
    Private _commoditiesHauled As OrderedDictionary(Of Integer, String)
    ''' <summary>
    ''' Set only by the property setter and never cleared. Once a collection has been assigned,
    ''' every later Save of the same object deletes and rewrites its rows again. The pricing and
    ''' service-item flags work the same way.
    ''' </summary>
    Private _commoditiesHauled_Changed As Boolean
    ''' <summary>
    ''' Runs on its own connection, outside any transaction, using the ID current at the first read.
    ''' A collection read before the first Save keeps its ProspectID 0 result and is not reloaded
    ''' afterwards.
    ''' </summary>
    Private Sub _LoadCommoditiesHauled()
        If _commoditiesHauled Is Nothing Then
            _commoditiesHauled = New OrderedDictionary(Of Integer, String)


            Dim sqlText As String = "
            SELECT CommodityHauledId, CommodityHauledtext
            FROM ProspectCommoditiesHauled
            WHERE ProspectID=@prospectId"
            Using sqlConnection As New SqlConnection(Database.ConnectionString)
                sqlConnection.Open()
                Dim sqlCmd As New SqlCommand(sqlText, sqlConnection)
                sqlCmd.Parameters.AddWithValue("prospectId", _id)
                Dim dReader = sqlCmd.ExecuteReader
                Do Until Not dReader.Read
                    ' CInt and CStr throw on NULL, so every stored commodity row needs both an ID
                    ' and a text.
                    _commoditiesHauled.Add(CInt(dReader(0)),
                                CStr(dReader(1)))
                Loop
            End Using
        End If
    End Sub

    Private _prices As Dictionary(Of Integer, Double)
    Private _prices_Changed As Boolean
    ''' <summary>
    ''' Loaded the same way as the commodities, keyed by task ID.
    ''' </summary>
    Private Sub _LoadPrices()
        If _prices Is Nothing Then
            _prices = New Dictionary(Of Integer, Double)

            Dim sqlText As String =
                New XCData("
                SELECT TaskID, Price
                FROM ProspectPricing
                WHERE ProspectID = @prospectId
                ").Value

            Using sqlConnection As New SqlConnection(Database.ConnectionString)
                sqlConnection.Open()
                Dim sqlCmd As New SqlCommand(sqlText, sqlConnection)
                sqlCmd.Parameters.AddWithValue("@prospectId", _id)
                Dim dReader = sqlCmd.ExecuteReader
                Do Until Not dReader.Read
                    ' Dictionary.Add throws ArgumentException on a repeated key. Two
                    ' ProspectPricing rows with the same TaskID for one prospect therefore make
                    ' the first read of prices fail.
                    _prices.Add(CInt(dReader(0)),
                                CDbl(dReader(1)))
                Loop
            End Using
        End If
    End Sub


    Private _serviceItems As List(Of ServiceItemData)
    Private _serviceItems_Changed As Boolean
    ''' <summary>
    ''' Builds one ServiceItemData per ProspectServiceMap row. EditedBy and EditedDate go through
    ''' Conversion, while ServiceItemID and Checked are converted implicitly and so must not be
    ''' NULL.
    ''' </summary>
    Private Sub _LoadServiceItems()
        If _serviceItems Is Nothing Then
            _serviceItems = New List(Of ServiceItemData)

            Using sqlConnection As New SqlConnection(Database.ConnectionString)
                sqlConnection.Open()
                Dim sqlCmd As New SqlCommand("SELECT ServiceItemID,EditedBy,EditedDate,Checked
                FROM ProspectServiceMap WHERE ProspectID=@prospectId", sqlConnection)
                sqlCmd.Parameters.AddWithValue("@prospectId", _id)
                Dim dReader = sqlCmd.ExecuteReader
                While dReader.Read
                    _serviceItems.Add(New ServiceItemData With {
                            .id = dReader(0),
                            .EditedBy = Conversion.ToString(dReader(1)),
                            .EditedDate = Conversion.ToDate(dReader(2)),
                            .Checked = dReader(3)
                        })
                End While
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Writes the whole prospect in one transaction. First the main row is updated or inserted by a
    ''' single batch that returns the ID. Then, for each collection whose flag is set, its child
    ''' rows are deleted and fresh ones inserted; child tables of collections never assigned are
    ''' left as they are. Nothing is visible to other connections until the final Commit, and an
    ''' exception at any step also rolls back the main row.
    ''' </summary>
    Private Sub _Save(ByVal modifiedBy As String)

        Dim sqlDeletePrices As String =
            New XCData("
            DELETE FROM ProspectPricing WHERE ProspectID=@prospectId;
            ").Value

        Dim sqlDeleteServiceItems As String =
            New XCData("
            DELETE FROM ProspectServiceMap WHERE ProspectID=@prospectId;
            ").Value

        ' The UPDATE runs first, and @@ROWCOUNT then tells whether a row with this ID existed. If
        ' it did, the batch selects the same ID back; if not, it inserts and selects the new
        ' identity. For example, an existing ID 57 returns 57, while ID 0 inserts and returns the
        ' next identity, say 58. Only the insert sets EnteredBy and EnteredDate; both paths stamp
        ' EditedBy and EditedDate.
        Dim sqlUpdateProspect As String =
            "
            UPDATE Prospect
            SET Name=@name, DbaName=@dbaName, Address1=@address1, Address2=@address2, City=@city, State=@state, Zip=@zip,
                Phone1=@phone1, Phone2=@phone2, Fax=@fax, Email=@email, Website=@website,
                PrimaryContact=@primaryContact, PrimaryContactPhone1=@primaryContactPhone1, PrimaryContactPhone2=@primaryContactPhone2,
                PrimaryContactFax=@primaryContactFax, PrimaryContactEmail=@primaryContactEmail, PrimaryContactAddress=@primaryContactAddress,
                PrimaryContactCity=@primaryContactCity, PrimaryContactState=@primaryContactState, PrimaryContactZip=@primaryContactZip,
                SecondaryContact=@secondaryContact, SecondaryContactPhone1=@secondaryContactPhone1, SecondaryContactPhone2=@secondaryContactPhone2,
                SecondaryContactFax=@secondaryContactFax, SecondaryContactEmail=@secondaryContactEmail, SecondaryContactAddress=@secondaryContactAddress,
                SecondaryContactCity=@secondaryContactCity, SecondaryContactState=@secondaryContactState, SecondaryContactZip=@secondaryContactZip,
                DOTNumber=@dotNumber, MCNumber=@mcNumber, Notes=@notes, TypeID=@typeID, ClientTypeID=@clientTypeID, IFTAApplicable=@iftaApplicable,
                HASMAT=@hazmat, PassengerCarrier=@passengerCarrier, Tanker=@tanker, LogsRequired=@logsRequired, TimeSheetsRequired=@timeSheetsRequired,
                Trucks=@trucks, TrucksNonCDL=@trucksNonCDL, Trailers=@trailers, Drivers=@drivers, DriversNonCDL=@driversNonCDL, Status=@status,
                NextActionID=@nextActionID, ActionDate=@actionDate, AssignedToID=@assignedToID, SourceID=@sourceID, Reference=@reference,
                SoldByID=@soldByID, BMSFee=@bmsFee, HourlyRate=@hourlyRate, PaidAmountAtSigning=@paidAmountAtSigning, BillingStartDate=@billingStartDate,
                CreditCardAuth=@creditCardAuth, MileageBillFrom=@mileageBillFrom, SplitMileageWith=@splitMileageWith, ProjectedMilesPerVisit=@projectedMilesPerVisit,
                DERName=@derName, DEREmail=@derEmail, DERTitle=@derTitle, DERPhone=@derPhone,
                EditedBy=@modifiedBy, EditedDate=GETDATE(),
                Phone1Type=@phone1Type, Phone2Type=@phone2Type, Phone3Type=@phone3Type,
                PrimaryContactPhone1Type=@PrimaryContactPhone1Type, PrimaryContactPhone2Type=@PrimaryContactPhone2Type, PrimaryContactPhone3Type=@PrimaryContactPhone3Type,
                SecondaryContactPhone1Type=@SecondaryContactPhone1Type, SecondaryContactPhone2Type=@secondaryContactPhone2Type, SecondaryContactPhone3Type=@secondaryContactPhone3Type,
                PrimaryContactTitle=@PrimaryContactTitle, SecondaryContactTitle=@SecondaryContactTitle, billingPOC=@billingPOC
            WHERE ID=@prospectId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @prospectId;
            END

            ELSE BEGIN
                INSERT INTO Prospect (
                    Name, DbaName, Address1, Address2, City, State, Zip, Phone1, Phone2, Fax, Email, Website,
                    PrimaryContact, PrimaryContactPhone1, PrimaryContactPhone2, PrimaryContactFax, PrimaryContactEmail, PrimaryContactAddress,
                    PrimaryContactCity, PrimaryContactState, PrimaryContactZip,
                    SecondaryContact, SecondaryContactPhone1, SecondaryContactPhone2, SecondaryContactFax, SecondaryContactEmail,
                    SecondaryContactAddress, SecondaryContactCity, SecondaryContactState, SecondaryContactZip,
                    DOTNumber, MCNumber, Notes, TypeID, ClientTypeID, IFTAApplicable, HASMAT, PassengerCarrier, Tanker, LogsRequired,
                    TimeSheetsRequired, Trucks, TrucksNonCDL, Trailers, Drivers, DriversNonCDL, Status, NextActionID, ActionDate,
                    AssignedToID, SourceID, Reference, SoldByID, BMSFee, HourlyRate, PaidAmountAtSigning, BillingStartDate,
                    CreditCardAuth, MileageBillFrom, SplitMileageWith, ProjectedMilesPerVisit, 
                    DERName, DEREmail, DERTitle, DERPhone, EnteredBy, EnteredDate, EditedBy, EditedDate,
                    Phone1Type, Phone2Type, Phone3Type, PrimaryContactPhone1Type, PrimaryContactPhone2Type, PrimaryContactPhone3Type,
                    SecondaryContactPhone1Type, SecondaryContactPhone2Type, SecondaryContactPhone3Type,
                    PrimaryContactTitle, SecondaryContactTitle, billingPOC)
                VALUES (
                    @name, @dbaName,  @address1, @address2, @city, @state, @zip, @phone1, @phone2, @fax, @email, @website,
                    @primaryContact, @primaryContactPhone1, @primaryContactPhone2, @primaryContactFax, @primaryContactEmail,
                    @primaryContactAddress, @primaryContactCity, @primaryContactState, @primaryContactZip,
                    @secondaryContact, @secondaryContactPhone1, @secondaryContactPhone2, @secondaryContactFax, @secondaryContactEmail,
                    @secondaryContactAddress, @secondaryContactCity, @secondaryContactState, @secondaryContactZip,
                    @dotNumber, @mcNumber, @notes, @typeID, @clientTypeID, @iftaApplicable, @hazmat,
                    @passengerCarrier, @tanker, @logsRequired, @timeSheetsRequired, @trucks, @trucksNonCDL, @trailers, @drivers, @driversNonCDL,
                    @status, @nextActionID, @actionDate, @assignedToID, @sourceID, @reference, @soldByID, @bmsFee, @hourlyRate, @paidAmountAtSigning,
                    @billingStartDate, @creditCardAuth, @mileageBillFrom, @splitMileageWith, @projectedMilesPerVisit,
                    @derName, @derEmail, @derTitle, @derPhone, @modifiedBy, GETDATE(), @modifiedBy, GETDATE(),
                    @Phone1Type, @Phone2Type, @Phone3Type, @PrimaryContactPhone1Type, @PrimaryContactPhone2Type, @PrimaryContactPhone3Type,
                    @SecondaryContactPhone1Type, @SecondaryContactPhone2Type, @SecondaryContactPhone3Type,
                    @PrimaryContactTitle, @SecondaryContactTitle, @billingPOC);
                SELECT @@IDENTITY;
            END"

        ' @values is not a SQL parameter but a text marker. It is replaced before execution with
        ' the list of row tuples built from the prices.
        Dim sqlInsertPrices As String =
            "
            INSERT INTO ProspectPricing (ProspectID, TaskID, Price)
            VALUES @values;"
        Dim sqlInsertServiceItems As String =
            "
            INSERT INTO ProspectServiceMap (ProspectID, ServiceItemID, EditedBy, EditedDate, Checked)
            VALUES (@prospectId, @serviceItemId, @editedBy, @editedDate, @checked);"

        Dim sqlDeleteCommoditiesHauled As String =
            "
            DELETE FROM ProspectCommoditiesHauled WHERE ProspectID=@prospectId;"


        Dim sqlAddCommoditiesHauled As String =
            "
            INSERT INTO ProspectCommoditiesHauled (ProspectID, CommodityHauledId, CommodityHauledText)
            VALUES (@prospectId, @hauledId, @hauledText)"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            Using transaction As SqlTransaction = sqlConnection.BeginTransaction
                Dim sqlCmd As New SqlCommand(sqlUpdateProspect, sqlConnection, transaction)
                ' Names are given without the @ prefix, which SqlClient accepts. AddWithValue
                ' derives each parameter's type from the .NET value. A string property left as
                ' Nothing gives a parameter with no value, which SQL Server reports as not
                ' supplied, so string fields need at least an empty string before saving.
                With sqlCmd.Parameters
                    .AddWithValue("prospectId", _id)
                    .AddWithValue("modifiedBy", modifiedBy)
                    .AddWithValue("name", name)
                    .AddWithValue("dbaName", dbaName)
                    .AddWithValue("address1", address1)
                    .AddWithValue("address2", address2)
                    .AddWithValue("city", city)
                    .AddWithValue("state", state)
                    .AddWithValue("zip", zip)
                    .AddWithValue("phone1", phone1)
                    .AddWithValue("phone1Type", phone1Type)
                    .AddWithValue("phone2", phone2)
                    .AddWithValue("phone2Type", phone2Type)
                    .AddWithValue("fax", fax)
                    .AddWithValue("phone3Type", phone3Type)
                    .AddWithValue("email", email)
                    .AddWithValue("website", website)
                    .AddWithValue("primaryContact", primaryContact)
                    .AddWithValue("primaryContactTitle", primaryContactTitle)
                    .AddWithValue("primaryContactPhone1", primaryContactPhone1)
                    .AddWithValue("primaryContactPhone1Type", primaryContactPhone1Type)
                    .AddWithValue("primaryContactPhone2", primaryContactPhone2)
                    .AddWithValue("primaryContactPhone2Type", primaryContactPhone2Type)
                    .AddWithValue("primaryContactFax", primaryContactFax)
                    .AddWithValue("primaryContactPhone3Type", primaryContactPhone3Type)
                    .AddWithValue("primaryContactEmail", primaryContactEmail)
                    .AddWithValue("primaryContactAddress", primaryContactAddress)
                    .AddWithValue("primaryContactCity", primaryContactCity)
                    .AddWithValue("primaryContactState", primaryContactState)
                    .AddWithValue("primaryContactZip", primaryContactZip)
                    .AddWithValue("secondaryContact", secondaryContact)
                    .AddWithValue("secondaryContactTitle", secondaryContactTitle)
                    .AddWithValue("secondaryContactPhone1", secondaryContactPhone1)
                    .AddWithValue("secondaryContactPhone1Type", secondaryContactPhone1Type)
                    .AddWithValue("secondaryContactPhone2", secondaryContactPhone2)
                    .AddWithValue("secondaryContactPhone2Type", secondaryContactPhone2Type)
                    .AddWithValue("secondaryContactFax", secondaryContactFax)
                    .AddWithValue("secondaryContactPhone3Type", secondaryContactPhone3Type)
                    .AddWithValue("secondaryContactEmail", secondaryContactEmail)
                    .AddWithValue("secondaryContactAddress", secondaryContactAddress)
                    .AddWithValue("secondaryContactCity", secondaryContactCity)
                    .AddWithValue("secondaryContactState", secondaryContactState)
                    .AddWithValue("secondaryContactZip", secondaryContactZip)
                    .AddWithValue("dotNumber", dotNumber)
                    .AddWithValue("mcNumber", mcNumber)
                    .AddWithValue("notes", notes)
                    .AddWithSafeValue("typeID", typeID)
                    .AddWithValue("clientTypeID", clientTypeID)
                    .AddWithValue("iftaApplicable", iftaApplicable)
                    .AddWithValue("hazmat", hasmat)
                    .AddWithValue("passengerCarrier", passengerCarrier)
                    .AddWithValue("tanker", tanker)
                    .AddWithValue("logsRequired", logsRequired)
                    .AddWithValue("timeSheetsRequired", timeSheetsRequired)
                    .AddWithSafeValue("trucks", trucks)
                    .AddWithSafeValue("trucksNonCDL", trucksNonCDL)
                    .AddWithSafeValue("trailers", trailers)
                    .AddWithSafeValue("drivers", drivers)
                    .AddWithSafeValue("driversNonCDL", driversNonCDL)
                    .AddWithValue("status", status)
                    .AddWithValue("nextActionID", nextActionID)
                    .AddWithValue("actionDate", actionDate)
                    .AddWithValue("assignedToID", assignedToID)
                    .AddWithValue("sourceID", sourceID)
                    .AddWithValue("reference", reference)
                    .AddWithSafeValue("soldByID", soldByID)
                    .AddWithSafeValue("bmsFee", bmsFee)
                    .AddWithSafeValue("hourlyRate", hourlyRate)
                    .AddWithSafeValue("paidAmountAtSigning", paidAmountAtSigning)
                    .AddWithValue("billingStartDate", billingStartDate)
                    .AddWithValue("creditCardAuth", creditCardAuth)
                    .AddWithValue("mileageBillFrom", mileageBillFrom)
                    .AddWithValue("splitMileageWith", splitMileageWith)
                    .AddWithValue("projectedMilesPerVisit", projectedMilesPerVisit)

                    .AddWithValue("derName", derName)
                    .AddWithValue("derEmail", derEmail)
                    .AddWithValue("derTitle", derTitle)
                    .AddWithValue("derPhone", derPhone)

                    .AddWithValue("billingPOC", billingPOC)
                End With

                ' The batch's single SELECT yields the ID, existing or new, and it is converted
                ' implicitly to Integer.
                _id = sqlCmd.ExecuteScalar
                ' Pointing the shared prospectId parameter at that ID lets every child statement
                ' below reuse it. For a fresh insert the parameter held 0 until this line.
                sqlCmd.Parameters("prospectId").Value = _id

                ' Pricing is replaced wholesale: every row is deleted, then the current set is
                ' inserted in one multi-row statement.
                If _prices_Changed Then
                    sqlCmd.CommandText = sqlDeletePrices
                    sqlCmd.ExecuteNonQuery()
                    ' Count is used as a Boolean. An empty dictionary skips the insert, so the
                    ' delete above leaves the prospect with no pricing.
                    If _prices.Count Then
                        ' Task IDs and prices go in as numbered parameters. Example: {3: 12.5,
                        ' 7: 40} gives "(@prospectId,@taskId0,@price0),(@prospectId,@taskId1,@price1)".
                        ' A NaN price (none set) writes no row.
                        Dim valuesText As String = String.Join(",", _prices.Where(Function(price) Not Double.IsNaN(price.Value)).Select(Function(price As KeyValuePair(Of Integer, Double), i As Integer)
                                                                                       ' The index counts only the prices that passed the
                                                                                       ' NaN filter, so the names stay contiguous. {3:
                                                                                       ' 12.5, 5: NaN, 7: 40} yields taskId0/price0 for
                                                                                       ' task 3 and taskId1/price1 for task 7. Adding
                                                                                       ' parameters inside Select works because String.Join
                                                                                       ' enumerates the sequence exactly once.
                                                                                       sqlCmd.Parameters.AddWithValue("taskId" & i, price.Key)
                                                                                       sqlCmd.Parameters.AddWithValue("price" & i, price.Value)
                                                                                       Return "(@prospectId,@taskId" & i & ",@price" & i & ")"
                                                                                   End Function))
                        sqlCmd.CommandText = sqlInsertPrices.Replace("@values", valuesText)
                        ' When every price is NaN the text is empty and the insert is skipped,
                        ' because VALUES with no tuples is not valid SQL.
                        If valuesText <> "" Then sqlCmd.ExecuteNonQuery()
                    End If

                End If


                ' Service items follow the same replace-all rule, with one INSERT per item.
                If _serviceItems_Changed Then
                    sqlCmd.CommandText = sqlDeleteServiceItems
                    sqlCmd.ExecuteNonQuery()

                    sqlCmd.CommandText = sqlInsertServiceItems
                    ' The typed parameters are created once with placeholder values and then
                    ' overwritten for each item, so one command serves every row.
                    sqlCmd.Parameters.Add("serviceItemId", SqlDbType.BigInt).Value = 0
                    sqlCmd.Parameters.Add("editedBy", SqlDbType.VarChar).Value = ""
                    sqlCmd.Parameters.Add("editedDate", SqlDbType.DateTime).Value = Today
                    sqlCmd.Parameters.Add("checked", SqlDbType.Bit).Value = False

                    For Each serviceItem As ServiceItemData In _serviceItems
                        sqlCmd.Parameters("serviceItemId").Value = serviceItem.id
                        ' An item without an editor is stored as NULL instead of failing as a
                        ' parameter with no value.
                        sqlCmd.Parameters("editedBy").Value = If(serviceItem.EditedBy, DBNull.Value)
                        sqlCmd.Parameters("editedDate").Value = Conversion.ToDate(serviceItem.EditedDate).Clip
                        sqlCmd.Parameters("checked").Value = serviceItem.Checked

                        sqlCmd.ExecuteNonQuery()
                    Next
                End If

                ' Commodities are replaced the same way. The two parameters start without values,
                ' and each loop pass fills them before its insert. An empty collection leaves only
                ' the delete.
                If _commoditiesHauled_Changed Then
                    sqlCmd.CommandText = sqlDeleteCommoditiesHauled
                    sqlCmd.ExecuteNonQuery()

                    sqlCmd.CommandText = sqlAddCommoditiesHauled
                    sqlCmd.Parameters.Add(New SqlParameter("hauledId", SqlDbType.BigInt))
                    sqlCmd.Parameters.Add(New SqlParameter("hauledText", SqlDbType.VarChar))

                    For Each item As KeyValuePair(Of Integer, String) In _commoditiesHauled
                        sqlCmd.Parameters("hauledId").Value = item.Key
                        sqlCmd.Parameters("hauledText").Value = item.Value

                        sqlCmd.ExecuteNonQuery()
                    Next
                End If

                ' The commit covers the main row and every child rewrite. The events raised by
                ' Create and Update come after this returns.
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Queues the new-client notification for a conversion. It builds a plain-text body from this
    ''' object's in-memory fields, fills three placeholders from lookups and appends the checked
    ''' service items grouped by category. It then inserts one row per recipient into
    ''' AutomationServer_EmailsSent with EmailSent 0. Every query uses the caller's connection and
    ''' transaction, so it must be called from Convert after the contract rows exist.
    ''' </summary>
    Private Sub _SendEmails(ByVal contractId As Integer, connection As SqlConnection, transaction As SqlTransaction)
        Dim settings As CompanySettings = CompanySettings.LoadCached
        Dim fromEmail As String = settings.automationServerEmailFrom
        Dim fromName As String = settings.automationServerEmailUser

        ' %clientType%, %assignedTo% and %soldBy% are placeholders filled after the lookup query
        ' below. The BMS Fee and Setup Fee lines are formatted as currency with two decimals.
        Dim emailBody As String = "Client: " & name & vbCrLf &
            "Contract ID: " & contractId & vbCrLf &
            "Client Type: %clientType%" & vbCrLf &
            "Compliance Contact: " & primaryContact & vbCrLf &
            "Compliance Contact Address: " & primaryContactAddress & vbCrLf &
            "Compliance Contact City: " & primaryContactCity & vbCrLf &
            "Compliance Contact State: " & primaryContactState & vbCrLf &
            "Compliance Contact Email: " & primaryContactEmail & vbCrLf &
            "Assigned To: %assignedTo%" & vbCrLf &
            "Sold By: %soldBy%" & vbCrLf &
            "BMS Fee: " & FormatCurrency(bmsFee, 2) & vbCrLf &
            "Setup Fee: " & FormatCurrency(paidAmountAtSigning, 2) & vbCrLf &
            "DER Name: " & derName & vbCrLf &
            "DER Email: " & derEmail & vbCrLf &
            "DER Phone: " & derPhone & vbCrLf

        ' Employee names come back as last name and first name joined by a comma with no space.
        Dim sqlGetContractInfo As String = "SELECT
	        (SELECT Name FROM CustomerClientType WHERE ID=@typeId) as ClientType,
	        (SELECT (LastName + ',' + FirstName ) AS Name FROM Employee WHERE ID=@assignedId) AS AssignedTo,
	        (SELECT (LastName + ',' + FirstName ) AS Name FROM Employee WHERE ID=@soldId) AS SoldBy
            "
        Dim cmdContractInfo As New SqlCommand(sqlGetContractInfo, connection, transaction)
        cmdContractInfo.Parameters.AddWithValue("typeId", clientTypeID)
        cmdContractInfo.Parameters.AddWithValue("assignedId", assignedToID)
        cmdContractInfo.Parameters.AddWithValue("soldId", soldByID)
        Using dReader As SqlDataReader = cmdContractInfo.ExecuteReader
            ' The query has no FROM clause, so it always returns exactly one row. A subquery that
            ' finds nothing yields NULL. No assignee or seller (ID 0) gives an empty name, but a
            ' client type with no row throws when its NULL is converted to String for Replace,
            ' which leaves the conversion uncommitted.
            dReader.Read()
            emailBody = emailBody.Replace("%clientType%", dReader("ClientType")).Replace("%assignedTo%", Conversion.ToString(dReader("AssignedTo"))).Replace("%soldBy%", Conversion.ToString(dReader("SoldBy")))
        End Using

        Dim itemsByCategory As New OrderedDictionary(Of String, List(Of String))
        ' Lists only the checked service items of the new contract, with their category names. The
        ' two LEFT JOINs keep items whose category or item record is missing, with NULL in that
        ' column. The ORDER BY sets the order in which headings and items are first added.
        cmdContractInfo.CommandText = "SELECT cat.Name catName, item.Name itemName
            FROM ContractServiceMap map LEFT JOIN ContractServiceItems item ON map.ServiceItemId=item.ID
            LEFT JOIN ContractServiceItems cat ON item.CategoryId=cat.ID
            WHERE ServiceContractId=@contractId AND Checked=1 
            ORDER BY cat.OrderBy,cat.Name,item.OrderBy,item.Name"
        ' Added to the same command. The earlier lookup parameters stay attached but are not
        ' referenced.
        cmdContractInfo.Parameters.AddWithValue("contractId", contractId)
        Using dReader As SqlDataReader = cmdContractInfo.ExecuteReader
            While dReader.Read
                ' An item without a category becomes a heading of its own with an empty list, so
                ' it prints as a top-level line without sub-items. Items with a category are
                ' grouped under it. For example, rows (A, x), (A, y) and (NULL, z) give heading A
                ' with x and y, and z alone.
                If IsDBNull(dReader(0)) Then
                    If Not itemsByCategory.ContainsKey(dReader(1)) Then
                        itemsByCategory.Add(New KeyValuePair(Of String, List(Of String))(dReader(1), New List(Of String)))
                    End If
                Else
                    If Not itemsByCategory.ContainsKey(dReader(0)) Then
                        itemsByCategory.Add(New KeyValuePair(Of String, List(Of String))(dReader(0), New List(Of String)))
                    End If
                    itemsByCategory(dReader(0)).Add(dReader(1))
                End If
            End While
        End Using
        ' Produces lines such as " - A" followed by "     - x" for each item. The section heading
        ' is written even when no items are checked.
        emailBody &= "Service Items:" & vbCrLf
        For Each category In itemsByCategory
            emailBody &= " - " & category.Key & vbCrLf
            For Each item In category.Value
                emailBody &= "     - " & item & vbCrLf
            Next
        Next

        ' The same insert runs once per recipient, with only emailTo changed between runs.
        cmdContractInfo.CommandText = "
            INSERT INTO AutomationServer_EmailsSent (EmailFrom, EmailFromName, EmailTo, EmailSubject, EmailBody, EmailSent)
            VALUES (@emailFrom, @emailFromName, @emailTo, 'New Client Notification', @emailBody, 0);"
        With cmdContractInfo.Parameters
            .AddWithValue("emailFrom", fromEmail)
            .AddWithValue("emailFromName", fromName)
            .AddWithValue("emailBody", emailBody)
            .Add(New SqlParameter("emailTo", DbType.String))
        End With


        ' The assignee and the seller are mailed only when their IDs are positive, with addresses
        ' from Employee.GetEmailPerId. With assignedToID 12 and soldByID 0, two rows are queued:
        ' the assignee's and the fixed address's. Equal IDs queue the same address twice.
        If assignedToID > 0 Then
            cmdContractInfo.Parameters("emailTo").Value = Employee.GetEmailPerId(assignedToID)
            cmdContractInfo.ExecuteNonQuery()
        End If
        If soldByID > 0 Then
            cmdContractInfo.Parameters("emailTo").Value = Employee.GetEmailPerId(soldByID)
            cmdContractInfo.ExecuteNonQuery()
        End If
        ' The address in the application setting emailNewContract always receives a copy.
        cmdContractInfo.Parameters("emailTo").Value = My.Settings.emailNewContract
        cmdContractInfo.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' One service selection of a prospect, mirroring a ProspectServiceMap row, with id holding the
    ''' ServiceItemID. As a structure it is copied on assignment, so a value taken from the list
    ''' must be stored back for a change to count.
    ''' </summary>
    Public Structure ServiceItemData
        Public Property id As Integer
        Public Property EditedBy As String
        Public Property EditedDate As Date
        Public Property [Checked] As Boolean
    End Structure

    ''' <summary>
    ''' Publishes prospect lifecycle notifications through shared events, so listeners subscribe
    ''' once with AddHandler without holding any instance. The raisers are Friend, so only code in
    ''' this assembly fires them. RaiseEvent runs every handler synchronously on the caller's thread
    ''' after the database work has finished. An exception in a handler therefore reaches the caller
    ''' of Save, Delete or Convert even though the data is already written.
    ''' </summary>
    Public Class DataEventing
        Public Shared Event Creation(ByVal id As Integer, ByVal name As String, isActive As Boolean)
        Public Shared Event Deletion(ByVal id As Integer)
        Public Shared Event Update(ByVal id As Integer, ByVal name As String, isActive As Boolean)

        Public Sub New()
        End Sub

        Friend Shared Sub RaiseCreationEvent(ByVal id As Integer, ByVal name As String, isActive As Boolean)
            RaiseEvent Creation(id, name, isActive)
        End Sub
        Friend Shared Sub RaiseDeletionEvent(ByVal id As Integer)
            RaiseEvent Deletion(id)
        End Sub
        Friend Shared Sub RaiseUpdateEvent(ByVal id As Integer, ByVal name As String, isActive As Boolean)
            RaiseEvent Update(id, name, isActive)
        End Sub
    End Class

End Class
