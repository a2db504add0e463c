' Maps one ServiceContract row, and the mapping tables linked to it, to an in-memory object and
' back through SqlClient. The constructor loads a row by ID through _Load. Collections and
' checklists load on first read, and collection setters flag their tables for rewriting. Save
' picks Create or Update by whether _id is still 0. Both run the row write and _SaveLinkedData in
' one transaction, with _SendEmails after Create and _EmailImportantChanges before Update, then
' raise a DataEventing event. Shared functions answer single-column lookups and build ID-to-label
' lists filtered by the current user's type.
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Represents a contract between the company and a client, typically a company, to
''' deliver specific services, perhaps of multiple types, to multiple entities linked to the company.
''' </summary>
Public Class ServiceContract
#Region "FIELDS **************************************************************************************"
#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' _id is 0 until the object is loaded or created, and Save relies on that 0 to choose Create
    ''' over Update. Create puts the previous value back if any step fails, and Delete sets it back
    ''' to 0 after the rows are gone. The id property exposes it as Integer.
    ''' </summary>
    Protected _id As Int64 = 0
    ''' <summary>
    ''' Set only by _Load. It holds the count of DocumentsNew rows for this contract whose
    ''' DocReviewed is 0 or NULL. A new object keeps 0, and saving never writes or refreshes it.
    ''' </summary>
    Protected _docsToBeSorted As Int64 = 0
#Enable Warning IDE1006 ' Naming Styles
#End Region

#Region "AUDITING FIELDS (Type depends on master table) **********************************************"
    ''' <summary>
    ''' Filled only by _Load. Create stamps EnteredBy/EnteredDate and EditedBy/EditedDate in SQL
    ''' with the caller's name and GETDATE(), and Update stamps the edited pair. Neither copies
    ''' those values back, so these fields keep what was last read from the database until the
    ''' contract is loaded again.
    ''' </summary>
    Private _enteredDate As DateTime
    Private _enteredBy As String
    Private _editedDate As DateTime
    Private _editedBy As String
#End Region

#Region "SUB LOGIC (ONLY) OBJECTS TO THIS MODEL ******************************************************"

#Region "CHECKLISTS (AUTO-RELOAD) ********************************************************************"
    ''' <summary>
    ''' Created on first read of its property, never by the loading constructor. _SaveLinkedData
    ''' saves a checklist only when this field is not Nothing, so a contract whose checklists were
    ''' never read leaves their tables untouched.
    ''' </summary>
    Private _checklistNewClientSetup As NewClientSetupCheckList
    '    obsolete but keep for old data
    Private _checklistNewContractSetup As NewContractSetupCheckList
#End Region

#Region "SUB-OBJECT: CUSTOMER (AUTO-RELOAD ON ID CHANGE) **********************************************"
    ''' <summary>
    ''' _customerId and the cached _customer are kept in step through the customerID setter, which
    ''' drops the cache when the ID changes so that the customer property rebuilds it on the next
    ''' read.
    ''' </summary>
    Private _customerId As Int64
    Private _customer As Customer

    ''' <summary>
    ''' Reads the Int64 _id as an Integer. It stays 0 for an object made with the parameterless
    ''' constructor until Create assigns the new identity.
    ''' </summary>
    Public ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property enteredDate As DateTime
        Get
            Return _enteredDate
        End Get
    End Property
    Public ReadOnly Property enteredBy As String
        Get
            Return _enteredBy
        End Get
    End Property
    Public ReadOnly Property editedDate As DateTime
        Get
            Return _editedDate
        End Get
    End Property
    Public ReadOnly Property editedBy As String
        Get
            Return _editedBy
        End Get
    End Property

    Public Property customerID As Integer
        Get
            Return _customerId
        End Get
        Set(value As Integer)
            ' In a single-line If, every statement after the colon belongs to Then, so the cached
            ' Customer is dropped only when the ID really changes and setting the same ID keeps
            ' it. _Load also assigns through this property, so loading a contract resets the
            ' cache.
            If value <> _customerId Then _customerId = value : _customer = Nothing
        End Set
    End Property
    Public ReadOnly Property DocsToBeSorted As Int64
        Get
            Return _docsToBeSorted
        End Get
    End Property
    '------------------------------------------------------------------------------------------------------
    Public Property primaryContact As String
    ''' <summary>
    ''' Properties given "" start as empty strings on a new object. Those without an initializer
    ''' start as Nothing until they are set or loaded.
    ''' </summary>
    Public Property primaryContactTitle As String = ""
    Public Property primaryContactPhone1 As String
    Public Property primaryContactPhone1Type As String = ""
    Public Property primaryContactPhone2 As String
    Public Property primaryContactPhone2Type As String = ""
    Public Property primaryContactFax As String
    Public Property primaryContactPhone3Type As String = ""
    Public Property primaryContactEmail As String
    Public Property primaryContactAddress As String
    Public Property primaryContactCity As String
    Public Property primaryContactState As String
    Public Property primaryContactZip As String
    Public Property secondaryContact As String
    Public Property secondaryContactTitle As String = ""
    Public Property secondaryContactPhone1 As String
    Public Property secondaryContactPhone1Type As String = ""
    Public Property secondaryContactPhone2 As String
    Public Property secondaryContactPhone2Type As String = ""
    Public Property secondaryContactFax As String
    Public Property secondaryContactPhone3Type As String = ""
    Public Property secondaryContactEmail As String
    Public Property secondaryContactAddress As String
    Public Property secondaryContactCity As String
    Public Property secondaryContactState As String
    Public Property secondaryContactZip As String
    ''' <summary>
    ''' New contracts default to "Active". Create and Update pass status = "Active" as the isActive
    ''' flag of their events, and _EmailImportantChanges compares this value with the stored Status.
    ''' </summary>
    Public Property status As String = "Active"
    Public Property USDOTPIN As String
    Public Property FMCSAUserName As String
    Public Property FMCSAPassword As String
    Public Property annualMileage As Double
    Public Property annualMileageDate As Date
    ''' <summary>
    ''' Nullable so that an unknown revenue round-trips as NULL: _Load reads it with
    ''' ToNullableDouble, and _FillParams sends DBNull.Value when HasValue is False instead of
    ''' writing 0.
    ''' </summary>
    Public Property grossRevenue As Double?
    Public Property grossRevenueDate As Date
    Public Property commodityHauledID As Integer
    Public Property mileageBillFrom As String = ""
    Public Property splitMileageWith As String = ""
    Public Property contractOverNight As Double
    Public Property overnightNeeded As String
    Public Property overnightBillable As String
    Public Property billTo As String = ""
    Public Property address1 As String = ""
    Public Property address2 As String = ""
    Public Property city As String = ""
    Public Property state As String = ""
    Public Property zip As String = ""
    Public Property phone1 As String = ""
    Public Property phone1Type As String = ""
    Public Property phone2 As String = ""
    Public Property phone2Type As String = ""
    Public Property fax As String = ""
    Public Property phone3Type As String = ""
    Public Property email As String = ""
    ''' <summary>
    ''' Holds the ID of another contract that this one is billed through, with 0 for none.
    ''' ListDependentContracts looks for the contracts whose BillToContractID points at this one.
    ''' </summary>
    Public Property billToContractID As Integer = 0
    Public Property billPeriodID As Integer
    Public Property billAmount As Double
    Public Property dbaName As String = ""
    ''' <summary>
    ''' Every date property with this initializer starts with the same fixed date on a new object
    ''' and keeps it until set or until _Load overwrites it with the stored value.
    ''' </summary>
    Public Property contractDate As Date = #9/9/9998#
    Public Property contractManagerID As Integer
    Public Property hazmatExpirationDate As Date = #9/9/9998#
    Public Property hazmatRegistrationNo As String = ""
    Public Property randomDrugPoolProfileID As Integer
    Public Property contractLoad As Double
    Public Property emailVehicle As String
    Public Property emailDriver As String
    Public Property emailAccident As String
    Public Property emailRoadsideInspection As String
    Public Property emailDrugAlcohol As String
    Public Property emailRegistrationDoc As String
    Public Property emailSafetyScore As String
    Public Property emailContract As String
    Public Property emailVehicle1 As String
    Public Property emailDriver1 As String
    Public Property emailAccident1 As String
    Public Property emailRoadsideInspection1 As String
    Public Property emailDrugAlcohol1 As String
    Public Property emailRegistrationDoc1 As String
    Public Property emailSafetyScore1 As String
    Public Property emailContract1 As String
    Public Property disableEmailNotifications As Boolean
    Public Property derName As String
    Public Property derPhone As String
    Public Property derFax As String
    Public Property derEmail As String
    Public Property notes As String
    Public Property contractEndDate As Date = #9/9/9998#
    Public Property contractEndReason As String = ""
    Public Property qbClass As String = ""
    Public Property EIN As String
    Public Property MCS150UpdateDue As Date = #9/9/9998#
    ''' <summary>
    ''' A Double with no nullable form. _FillParams writes NaN as NULL, so NaN is how a missing
    ''' projected mileage is held in memory when saving.
    ''' </summary>
    Public Property ProjectedMileage As Double
    Public Property SafetyRating As String
    Public Property AppIncludePSP As Boolean = False
    Public Property ApplicationSubmissionEmail As String = ""
    Public Property UsesDPQ As Boolean = False
    Public Property UsesCBC As Boolean = False
    Public Property IsEmploymentAgency As Boolean = False
    ''' <summary>
    ''' ClientNotification and ClientNotificationActive come from the joined Customer row
    ''' (Notification, and NotificationActive with NULL read as 0), not from ServiceContract. As
    ''' read-only auto-properties they are set only by _Load through their generated backing fields.
    ''' _FillParams leaves them out, so saving a contract never writes them.
    ''' </summary>
    Public ReadOnly Property ClientNotification As String
    Public ReadOnly Property ClientNotificationActive As Boolean
    ''' <summary>
    ''' Each TabNotification_ property is read, inserted and updated column for column with the
    ''' ServiceContract column of the same name, as plain text.
    ''' </summary>
    Public Property TabNotification_Accidents As String
    Public Property TabNotification_Billing As String
    Public Property TabNotification_ClientContacts As String
    Public Property TabNotification_ClientInfo As String
    Public Property TabNotification_Drivers As String
    Public Property TabNotification_DrugAlcohol As String
    Public Property TabNotification_Issues As String
    Public Property TabNotification_Notes As String
    Public Property TabNotification_Notifications As String
    Public Property TabNotification_RegistrationDocs As String
    Public Property TabNotification_Reports As String
    Public Property TabNotification_RoadsideInspections As String
    Public Property TabNotification_SafetyScores As String
    Public Property TabNotification_ServiceItems As String
    Public Property TabNotification_Training As String
    Public Property TabNotification_Vehicles As String
    Public Property contractEndReasonID As Integer
    Public Property contact As String = ""
    Public Property referredBy As String = ""
    Public Property enableDirectDriverNotificationEmails As Boolean
    Public Property sourceID As Integer
    Public Property disableEmailNotifications24Hour As Boolean
    Public Property disableEmailNotifications24HourTimeStamp As Date
    Public Property soldByID As Integer
    Public Property percentDiscountEarlyPay As Double
    Public Property hourlyRate As Double
    Public Property creditCardAuth As String
    Public Property PartnerAgreementID As Int64
    Public Property paidAmountAtSigning As Double
    Public Property derTitle As String
    Public Property clinicName As String
    Public Property clinicAddress As String
    Public Property clinicCity As String
    Public Property clinicState As String
    Public Property clinicPhone As String
    Public Property clinicFax As String
    Public Property nonDOTRequested As String
    Public Property tcsOnSiteTest As String
    Public Property qualifyDA As String
    Public Property tcsHandle As String
    Public Property labToUse As String
    Public Property labAccountNumber As String
    Public Property nonDotLabAccountNumber As String
    Public Property sendCCFsTo As String
    Public Property accessToOnlineFiles As String
    Public Property collaboratorEmail1 As String
    Public Property accessLevel1 As String
    Public Property collaboratorEmail2 As String
    Public Property accessLevel2 As String
    Public Property clientAccessToCams As String
    Public Property camsInstallBillable As String
    Public Property i3OrgId As String
    Public Property i3LocationCode As String
    Public Property SuperVisionClientId As String
    Public Property GoogleAnalyticsTag As String
    Public Property emailLiveMvrEmail As String
    Public Property emailLiveMvrName As String
    Public Property emailTraining As String
    Public Property emailTrainingName As String
    Public Property emailNewDriverEmail As String
    Public Property emailNewDriverName As String
    Public Property emailSPHResponsesEmail As String
    Public Property emailSPHResponsesName As String
    Public Property ReviewPortalDocs As Boolean

    ''' <summary>
    ''' Built on first read with the _id current at that moment, which is 0 for a contract that has
    ''' not been created yet.
    ''' </summary>
    Public ReadOnly Property checklistNewClientSetup As NewClientSetupCheckList
        Get
            If _checklistNewClientSetup Is Nothing Then _checklistNewClientSetup = New NewClientSetupCheckList(_id)
            Return _checklistNewClientSetup
        End Get
    End Property
    ''' <summary>
    ''' Same on-demand creation for the second checklist. _SaveLinkedData saves it through
    ''' SaveChanges, passing the contract ID as an argument rather than setting a property first.
    ''' </summary>
    Public ReadOnly Property checklistNewContractSetup As NewContractSetupCheckList
        Get
            If _checklistNewContractSetup Is Nothing Then _checklistNewContractSetup = New NewContractSetupCheckList(_id)
            Return _checklistNewContractSetup
        End Get
    End Property
#End Region

    'CUSTOMER NAME is in the 'Name' datafields in ServiceContractSummary and in ServiceContractRow
    Public ReadOnly Property customer As Customer
        Get
            ' An unsaved or customerless contract (_customerId 0) gets an empty Customer rather
            ' than Nothing, so Create, Update and _EmailImportantChanges can read customer.name
            ' without a null check. The instance is reused until customerID changes.
            If _customer Is Nothing Then _customer = If(_customerId > 0, New Customer(_customerId), New Customer)
            Return _customer
        End Get
    End Property

    ''' <summary>
    ''' One ContractServiceMap row, where id is the ServiceItemID. Being a Structure, an element
    ''' read from a List is a copy, so changing Checked on list(i) directly is rejected by the
    ''' compiler; build a new value and store it back. EditedDate is a String, so dates travel
    ''' through it as text.
    ''' </summary>
    Public Structure ServiceItemData
        Public Property id As Integer
        Public Property EditedBy As String
        Public Property EditedDate As String
        Public Property Checked As Boolean
    End Structure
    ''' <summary>
    ''' _serviceItems is Nothing until first read or set. The flag turns True only through the
    ''' setter, so editing the returned list in place does not mark it for saving. Assign the list
    ''' back to serviceItems to have _SaveLinkedData rewrite ContractServiceMap.
    ''' </summary>
    Private _serviceItems As List(Of ServiceItemData)
    Private _serviceItems_Changed As Boolean = False
    Public Property serviceItems As List(Of ServiceItemData)
        Get
            ' Queries ContractServiceMap on the first read only. If the setter ran first, the
            ' assigned list is returned and nothing is queried.
            _LoadServiceItems()
            Return _serviceItems
        End Get
        Set(value As List(Of ServiceItemData))
            _serviceItems = value
            _serviceItems_Changed = True
        End Set
    End Property

    ''' <summary>
    ''' Employee IDs from ServiceContractSpecialist, following the same load-once and flag-on-set
    ''' rules as serviceItems. The same table decides which non-admin users see the contract in
    ''' ListActive, ListActiveNotDPQ and ListAll, so saving a changed list changes those results.
    ''' </summary>
    Private _specialistIds As List(Of Integer)
    Private _specialistIds_Changed As Boolean = False
    Public Property specialistIds As List(Of Integer)
        Get
            _LoadSpecialistIds()
            Return _specialistIds
        End Get
        Set(value As List(Of Integer))
            _specialistIds = value
            _specialistIds_Changed = True
        End Set
    End Property

    ''' <summary>
    ''' Keyed by CommodityHauledId with the stored text as value. Both key and value go back to
    ''' ServiceContractCommoditiesHauled when the setter has flagged a change.
    ''' </summary>
    Private _commoditiesHauled As OrderedDictionary(Of Integer, String)
    Private _commoditiesHauled_Changed As Boolean = False
    Public Property commoditiesHauled As OrderedDictionary(Of Integer, String)
        Get
            _LoadCommoditiesHauled()
            Return _commoditiesHauled
        End Get
        Set(value As OrderedDictionary(Of Integer, String))
            _commoditiesHauled = value
            _commoditiesHauled_Changed = True
        End Set
    End Property

    Private _assignedAgencyIds As List(Of Integer)
    Private _assignedAgencyIds_Changed As Boolean = True
    Public Property assignedAgencyIds As List(Of Integer)
        Get
            _LoadAssignedAgencyIds()
            Return _assignedAgencyIds
        End Get
        Set(value As List(Of Integer))
            _assignedAgencyIds = value
            _assignedAgencyIds_Changed = True
        End Set
    End Property

    Private _profileIds As List(Of Integer)
    Private _profileIds_Changed As Boolean = False
    ''' <summary>
    ''' Exposes _profileIds, the rows of ContractProfileMap, which are separate from the single
    ''' randomDrugPoolProfileID column on the contract row. Same load-once and flag-on-set rules as
    ''' serviceItems.
    ''' </summary>
    Public Property randomDrugPoolProfileIds As List(Of Integer)
        Get
            _LoadProfileIds()
            Return _profileIds
        End Get
        Set(value As List(Of Integer))
            _profileIds = value
            _profileIds_Changed = True
        End Set
    End Property
#End Region

    ''' <summary>
    ''' ISNULL turns a NULL DEREmail into "", while ExecuteScalar returns Nothing when no row
    ''' matches. An unknown ID therefore gives Nothing, and a known contract with no address gives
    ''' "".
    ''' </summary>
    Public Shared Function GetDEREmailForId(ServiceContractId As Integer) As String
        Dim query As String = "SELECT ISNULL(DEREmail, '') FROM ServiceContract WHERE ID=@contractId"
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim cmd As New SqlCommand(query, scon)
            cmd.Parameters.AddWithValue("contractId", ServiceContractId)
            Return cmd.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' Same single-value lookup as GetDEREmailForId, with the same split between "" for a NULL
    ''' column and Nothing for an unknown contract ID.
    ''' </summary>
    Public Shared Function GetPrimaryContactEmailForId(serviceContractId As Integer) As String
        Dim query As String = "SELECT ISNULL(PrimaryContactEmail,'') FROM ServiceContract WHERE ID=@contractId"
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim cmd As New SqlCommand(query, scon)
            cmd.Parameters.AddWithValue("contractId", serviceContractId)
            Return cmd.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' Same lookup pattern again, for ApplicationSubmissionEmail, with the same split between ""
    ''' for a NULL column and Nothing for an unknown contract ID.
    ''' </summary>
    Public Shared Function GetApplicationSubmissionEmailForId(serviceContractId As Integer) As String
        Dim query As String = "SELECT ISNULL(ApplicationSubmissionEmail,'') FROM ServiceContract WHERE ID=@contractId"
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim cmd As New SqlCommand(query, scon)
            cmd.Parameters.AddWithValue("contractId", serviceContractId)
            Return cmd.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' Lists active employment-agency contracts whose customer has no OwnerContractId (NULL or 0).
    ''' Each entry is keyed by contract ID and labelled with the customer name, " - " and the ID.
    ''' Unlike ListActive it does not look at the current user's type, so every user gets the same
    ''' list.
    ''' </summary>
    Public Shared Function ListActiveAgencies() As OrderedDictionary(Of Integer, String)
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            ' ORDER BY name sorts on the combined label as text. For one customer "Lakeside" with
            ' contracts 7 and 12, "Lakeside - 12" comes before "Lakeside - 7" because '1' sorts
            ' before '7'.
            Dim cmd As New SqlCommand("SELECT sc.ID, c.Name + ' - ' + CONVERT(VARCHAR(MAX), sc.ID) name
                FROM ServiceContract sc LEFT JOIN Customer c ON sc.CustomerID=c.ID
                WHERE sc.Status='Active' AND ISNULL(IsEmploymentAgency,0)=1 AND ISNULL(c.OwnerContractId,0)=0
                ORDER BY name", scon)
            cmd.Parameters.AddWithValue("userId", User.current.id)
            Dim result As New OrderedDictionary(Of Integer, String)
            Dim dreader As SqlDataReader = cmd.ExecuteReader
            While dreader.Read
                ' Entries are added in reader order, which is the SQL ordering, with the ID as key
                ' and the label as value.
                result.Add(dreader(0), dreader(1))
            End While
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Admins get every active top-level contract, meaning those whose customer has no
    ''' OwnerContractId. Any other user type gets only contracts where the user is listed in
    ''' ServiceContractSpecialist or is the ContractManagerID. The userId parameter is bound before
    ''' the text is chosen; the admin query simply does not reference it.
    ''' </summary>
    Public Shared Function ListActive() As OrderedDictionary(Of Integer, String)
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim cmd As New SqlCommand("", scon)
            cmd.Parameters.AddWithValue("userId", User.current.id)
            ' userType is compared with the exact text "Admin". Any other value, including a blank
            ' one, takes the restricted branch.
            If User.current.userType = "Admin" Then
                cmd.CommandText = "SELECT sc.ID, c.Name + ' - ' + CONVERT(VARCHAR(MAX), sc.ID) name
                    FROM ServiceContract sc LEFT JOIN Customer c ON sc.CustomerID=c.ID
                    WHERE sc.Status='Active' AND ISNULL(c.OwnerContractId,0)=0
                    ORDER BY name"
            Else
                cmd.CommandText = "SELECT sc.ID, c.Name + ' - ' + CONVERT(VARCHAR(MAX), sc.ID) name
                    FROM ServiceContract sc LEFT JOIN Customer c ON sc.CustomerID=c.ID
                    WHERE sc.Status='Active' AND ISNULL(c.OwnerContractId,0)=0 AND (
                        sc.ID IN (SELECT DISTINCT ServiceContractID FROM ServiceContractSpecialist WHERE EmployeeID=@userId)
                        OR sc.ContractManagerID=@userId)
                    ORDER BY name"
            End If
            Dim result As New OrderedDictionary(Of Integer, String)
            Dim dreader As SqlDataReader = cmd.ExecuteReader
            While dreader.Read
                result.Add(dreader(0), dreader(1))
            End While
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Same admin/non-admin split as ListActive, plus a UsesDPQ filter: only contracts where
    ''' UsesDPQ is NULL or 0 appear.
    ''' </summary>
    Public Shared Function ListActiveNotDPQ() As OrderedDictionary(Of Integer, String)
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim cmd As New SqlCommand("", scon)
            cmd.Parameters.AddWithValue("userId", User.current.id)
            If User.current.userType = "Admin" Then
                cmd.CommandText = "SELECT sc.ID, c.Name + ' - ' + CONVERT(VARCHAR(MAX), sc.ID) name
                    FROM ServiceContract sc LEFT JOIN Customer c ON sc.CustomerID=c.ID
                    WHERE sc.Status='Active' AND ISNULL(c.OwnerContractId,0)=0 AND ISNULL(sc.UsesDPQ,0)=0 ORDER BY name"
            Else
                cmd.CommandText = "SELECT sc.ID, c.Name + ' - ' + CONVERT(VARCHAR(MAX), sc.ID) name
                    FROM ServiceContract sc LEFT JOIN Customer c ON sc.CustomerID=c.ID
                    WHERE sc.Status='Active' AND ISNULL(c.OwnerContractId,0)=0 AND ISNULL(sc.UsesDPQ,0)=0 AND (
                        sc.ID IN (SELECT DISTINCT ServiceContractID FROM ServiceContractSpecialist WHERE EmployeeID=@userId)
                        OR sc.ContractManagerID=@userId)
                    ORDER BY name"
            End If
            Dim result As New OrderedDictionary(Of Integer, String)
            Dim dreader As SqlDataReader = cmd.ExecuteReader
            While dreader.Read
                result.Add(dreader(0), dreader(1))
            End While
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Unlike the ListActive variants there is no Status filter, so inactive contracts appear too.
    ''' Ordering is by customer name, then by numeric ID, so contracts 7 and 12 of one customer come
    ''' out 7 before 12, unlike the text sort of the label used elsewhere.
    ''' </summary>
    Public Shared Function ListAll() As OrderedDictionary(Of Integer, String)
        ' The .Value of a CDATA XML literal yields its text, which lets the query span several
        ' lines without string concatenation.
        Dim adminQuery As String = <![CDATA[
            SELECT ServiceContract.ID, Customer.Name + ' - ' + CONVERT(VARCHAR(MAX), ServiceContract.ID)
            FROM ServiceContract LEFT JOIN Customer ON ServiceContract.CustomerID = Customer.ID
            WHERE ISNULL(Customer.OwnerContractId,0)=0
            ORDER BY Customer.Name, ServiceContract.ID
            ]]>.Value
        Dim generalQuery As String = <![CDATA[
            SELECT ServiceContract.ID, Customer.Name + ' - ' + CONVERT(VARCHAR(MAX), ServiceContract.ID)
            FROM ServiceContract
            LEFT JOIN Customer ON ServiceContract.CustomerID = Customer.ID
            WHERE ISNULL(Customer.OwnerContractId,0)=0 AND (ServiceContract.ID IN (
                    SELECT DISTINCT ServiceContractID 
                    FROM ServiceContractSpecialist 
                    WHERE EmployeeID = @userId)
                OR ServiceContract.ContractManagerID = @userId)
            ORDER BY Customer.Name, ServiceContract.ID
            ]]>.Value
        ' Picks the query text once from the current user's type. Both texts run with the same
        ' userId binding; SqlClient accepts the parameter name with or without the leading @, so
        ' this call binds like the bare names used elsewhere.
        Dim query As String = If(User.current.userType = "Admin", adminQuery, generalQuery)
        Dim result As New OrderedDictionary(Of Integer, String)
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim cmd As New SqlCommand(query, scon)
            cmd.Parameters.AddWithValue("@userId", User.current.id)
            Dim dreader As SqlDataReader = cmd.ExecuteReader
            While dreader.Read
                result.Add(dreader(0), dreader(1))
            End While
        End Using
        ' The list is returned only after the connection is closed, and an exception while reading
        ' propagates without returning a partial list.
        Return result
    End Function

    ''' <summary>
    ''' Gives an unsaved contract with _id 0 and the property defaults, so the first Save goes
    ''' through Create.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads one contract row together with two columns from its Customer and a count of unreviewed
    ''' documents, all in a single query. A missing row throws ArgumentOutOfRangeException naming
    ''' contractId. Collections and checklists are not loaded here but on first access.
    ''' </summary>
    Public Sub New(contractId As Integer)
        ' SC.* supplies every ServiceContract column that _Load reads by name. A column _Load asks
        ' for that is neither in ServiceContract nor aliased here makes the reader indexer throw.
        Dim query As String = "
            SELECT SC.*, C.Notification AS ClientNotification,ISNULL(C.NotificationActive,0) AS ClientNotificationActive
            ,ISNULL((SELECT COUNT(ID) AS DocCount FROM DocumentsNew WHERE ContractID=@contractid AND ISNULL(DocumentsNew.DocReviewed,0)=0),0) AS DocsToBeSorted
            FROM ServiceContract SC
            LEFT JOIN Customer C ON SC.CustomerID = C.ID
            WHERE SC.ID=@contractId"
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim scom As New SqlCommand(query, scon)
            scom.Parameters.AddWithValue("@contractId", contractId)
            Dim dreader As SqlDataReader = scom.ExecuteReader
            If dreader.Read Then
                _Load(dreader)
            Else
                Throw New ArgumentOutOfRangeException("contractId", "Cannot find specified contract.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Counts drivers of this contract with Terminated = 0. Rows where Terminated is NULL fail that
    ''' comparison in SQL and are not counted.
    ''' </summary>
    Public Function CountActiveDrivers() As Integer
        Dim query As String = "
            SELECT COUNT(*) FROM Driver
            WHERE ContractID=@contractId AND Terminated=0"
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim scom As New SqlCommand(query, scon)
            scom.Parameters.AddWithValue("contractId", _id)
            Return scom.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' Counts every in-service vehicle of the contract (NotInService = 0) with no vehicle type
    ''' filter, so the trailers counted by CountActiveVehicles_Trailers are included here as well.
    ''' </summary>
    Public Function CountActiveVehicles_Trucks() As Integer
        Dim query As String = "
            SELECT COUNT(*) FROM Vehicle
            WHERE ContractID=@contractId AND NotInService=0"
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim scom As New SqlCommand(query, scon)
            scom.Parameters.AddWithValue("contractId", _id)
            Return scom.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps vehicles without a VehicleType row, but the Trailer/TankTrailer test is
    ''' then NULL and drops them. Only vehicles whose type is flagged Trailer or TankTrailer are
    ''' counted.
    ''' </summary>
    Public Function CountActiveVehicles_Trailers() As Integer
        Dim query As String = "
            SELECT COUNT(*) FROM Vehicle LEFT JOIN VehicleType ON Vehicle.TypeID=VehicleType.ID
            WHERE ContractID=@contractId AND NotInService=0 AND (VehicleType.Trailer=1 OR VehicleType.TankTrailer=1)"
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim scom As New SqlCommand(query, scon)
            scom.Parameters.AddWithValue("contractId", _id)
            Return scom.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' Creates a new object on the database. Do not call this directly. It should be called from
    ''' ServiceContract.Save.
    ''' Raises DataEventing.Creation event.
    ''' </summary>
    ''' <param name="createdBy"></param>
    Public Sub Create(createdBy As String)
        ' previousId lets a failure undo the new ID. _CreateContract sets _id before linked data
        ' and emails are written; if a later step throws, disposing the uncommitted transaction
        ' rolls the insert back, so _id is put back rather than pointing at a row that no longer
        ' exists.
        Dim previousId = _id
        Try
            Using scon As New SqlConnection(Database.ConnectionString)
                scon.Open()
                Using sTran As SqlTransaction = scon.BeginTransaction
                    _CreateContract(createdBy, scon, sTran)
                    _SaveLinkedData(scon, sTran)
                    ' _SendEmails runs inside the transaction, so its queued rows in
                    ' AutomationServer_EmailsSent are rolled back with everything else if Commit
                    ' is never reached.
                    _SendEmails(scon, sTran)
                    sTran.Commit()
                End Using
            End Using
        Catch ex As Exception
            _id = previousId
            Throw
        End Try
        ' Raised only after Commit. customer.name may build a Customer from customerID at this
        ' point. The event name becomes "name - id", and isActive is True only when status is
        ' exactly "Active".
        DataEventing.RaiseCreationEvent(_id, customer.name, status = "Active")
    End Sub

    ''' <summary>
    ''' Creates a new object on the database. Do not call this directly. It should be called from
    ''' ServiceContract.Save.
    ''' Raises DataEventing.Creation event.
    ''' </summary>
    ''' <param name="createdBy"></param>
    Public Sub Create(createdBy As String, connection As SqlConnection, transaction As SqlTransaction)
        ' Works inside the caller's transaction and never commits or rolls back. It still restores
        ' _id on failure, but the creation event fires as soon as these steps succeed, before the
        ' caller commits. Handlers may therefore see an ID whose row the caller later rolls back.
        Dim previousId = _id
        Try
            _CreateContract(createdBy, connection, transaction)
            _SaveLinkedData(connection, transaction)

            _SendEmails(connection, transaction)
        Catch ex As Exception
            _id = previousId
            Throw
        End Try
        DataEventing.RaiseCreationEvent(_id, customer.name, status = "Active")
    End Sub

    Public Sub Delete()
        ' Grandchild rows go first because they are found through their parents:
        ' CustomerContactTask through CustomerContact, and InvoiceItems through Invoice. Deleting
        ' CustomerContact or Invoice first would leave those subqueries matching nothing. Then
        ' come the contract's direct child tables, the ServiceContract row, and its map and
        ' checklist rows. The whole batch runs in one transaction.
        Dim query As String = "
            DELETE FROM CustomerContactTask WHERE ContactID IN (
                SELECT ID FROM CustomerContact WHERE ContractID=@contractId);
            DELETE FROM InvoiceItems WHERE InvoiceID IN (
                SELECT ID FROM Invoice WHERE ContractID=@contractId);

            DELETE FROM Accident WHERE ContractID=@contractId;
            DELETE FROM ContractNote WHERE ContractId=@contractId;
            DELETE FROM CustomerContact WHERE ContractID=@contractId;
            DELETE FROM Driver WHERE ContractID=@contractId;
            DELETE FROM DrugAlcoholTest WHERE ContractID=@contractId;
            DELETE FROM Invoice WHERE ContractID=@contractId;
            DELETE FROM Issues WHERE ContractID=@contractID;
            DELETE FROM OnsiteContract WHERE ContractID=@contractId;
            DELETE FROM RegistrationDoc WHERE ContractID=@contractId;
            DELETE FROM RoadsideInspection WHERE ContractID=@contractId;
            DELETE FROM SafetyScore WHERE ContractID=@contractId;
            DELETE FROM ServiceContractSpecialist WHERE ServiceContractID=@contractId;
            DELETE FROM Vehicle WHERE ContractID=@contractId;

            DELETE FROM ServiceContract WHERE ID=@contractId;
            DELETE FROM ContractServiceMap WHERE ServiceContractID=@contractId;
            DELETE FROM NewContractChecklist WHERE ContractId=@contractId;
            DELETE FROM NewContractSetupCheckList WHERE contractId=@contractId;
            DELETE FROM ContractAgencyMap WHERE contractId=@contractId;"
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Using sTran As SqlTransaction = scon.BeginTransaction
                Dim scom As New SqlCommand(query, scon, sTran)
                scom.Parameters.AddWithValue("contractId", _id)
                ' A SqlException from any statement stops before Commit, and disposing the
                ' transaction then rolls back every delete in the batch.
                scom.ExecuteNonQuery()
                sTran.Commit()
            End Using
        End Using
        ' Raised after Commit. Then _id goes to 0 so the object reads as unsaved; a later Save
        ' would insert a new row from the in-memory values.
        DataEventing.RaiseDeletionEvent(_id)
        _id = 0
    End Sub

    ''' <summary>
    ''' Returns contracts whose BillToContractID equals this contract's ID, sorted by customer name
    ''' and then ID. An unsaved contract returns an empty list without querying. Otherwise the query
    ''' with 0 would return every contract that bills to no other contract.
    ''' </summary>
    Public Function ListDependentContracts() As List(Of ServiceContractSummary)
        Dim result As New List(Of ServiceContractSummary)
        If _id = 0 Then Return result
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim cmd As New SqlCommand("SELECT sc.id, cust.[Name]
                FROM ServiceContract sc LEFT JOIN Customer cust ON cust.ID=sc.CustomerID
                WHERE billToContractID=@contractId ORDER BY cust.[Name], sc.id", scon)
            cmd.Parameters.AddWithValue("contractId", _id)
            Dim dreader As SqlDataReader = cmd.ExecuteReader
            While dreader.Read
                result.Add(New ServiceContractSummary() With {.id = dreader(0), .name = dreader(1)})
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' This simply calls Create or Update as appropriate based on the current ID.
    ''' </summary>
    ''' <param name="modifiedBy">Corresponding user name.</param>
    Public Sub Save(modifiedBy As String)
        ' _id 0 means never stored. Any other value is taken as an existing row, and after Delete
        ' resets _id the next Save creates a fresh row.
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    ''' <summary>
    ''' This simply calls Create or Update as appropriate based on the current ID.
    ''' </summary>
    ''' <param name="modifiedBy">Corresponding user name.</param>
    Public Sub Save(modifiedBy As String, connection As SqlConnection, transaction As SqlTransaction)
        ' Same choice, passing the caller's connection and transaction through. Neither branch
        ' commits, so the caller must.
        If _id = 0 Then
            Create(modifiedBy, connection, transaction)
        Else
            Update(modifiedBy, connection, transaction)
        End If
    End Sub

    ''' <summary>
    ''' Updates the underlying data store with the object's data. Do not call this directly. It
    ''' should be called from ServiceContract.Save.
    ''' Raises DataEventing.Update event.
    ''' </summary>
    ''' <param name="modifiedBy"></param>
    Public Sub Update(modifiedBy As String)
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Using sTran As SqlTransaction = scon.BeginTransaction
                ' _EmailImportantChanges must run before _UpdateContract. It reads the old
                ' ContractManagerID, BillPeriodID and Status from the stored row and compares them
                ' with the in-memory values. After the UPDATE the row already matches memory, so
                ' no change would be detected.
                _EmailImportantChanges(modifiedBy, scon, sTran)
                _UpdateContract(modifiedBy, scon, sTran)
                ' Linked tables are rewritten in the same transaction, so a failing mapping insert
                ' also undoes the row update and the queued change email.
                _SaveLinkedData(scon, sTran)
                sTran.Commit()
            End Using
        End Using

        ' Raised only after Commit, with the same "name - id" label and isActive rule as the
        ' creation event.
        DataEventing.RaiseUpdateEvent(_id, customer.name, status = "Active")
    End Sub

    ''' <summary>
    ''' Updates the underlying data store with the object's data. Do not call this directly. It
    ''' should be called from ServiceContract.Save.
    ''' Raises DataEventing.Update event.
    ''' </summary>
    ''' <param name="modifiedBy"></param>
    Public Sub Update(modifiedBy As String, connection As SqlConnection, transaction As SqlTransaction)
        ' Same order as Update, for the same reason. The caller owns Commit, and the update event
        ' fires before it.
        _EmailImportantChanges(modifiedBy, connection, transaction)
        _UpdateContract(modifiedBy, connection, transaction)
        _SaveLinkedData(connection, transaction)

        DataEventing.RaiseUpdateEvent(_id, customer.name, status = "Active")
    End Sub

    Private Sub _Load(dReader As SqlDataReader)
        ' Columns assigned straight from the reader, without a Conversion helper, must hold a
        ' value in every row, since DBNull.Value cannot be converted to those String, Date or
        ' numeric properties. The remaining columns go through Conversion helpers.
        _id = dReader("ID")
        ' Assigned through the customerID property rather than the field, so any cached Customer
        ' is dropped as well.
        customerID = dReader("CustomerID")
        contractDate = dReader("ContractDate")
        billPeriodID = dReader("BillPeriodID")
        billAmount = Conversion.ToDouble(dReader("BillAmount"))
        contractManagerID = dReader("ContractManagerID")
        billTo = dReader("BillTo")
        address1 = dReader("Address1")
        address2 = dReader("Address2")
        city = dReader("City")
        state = dReader("State")
        zip = dReader("Zip")
        phone1 = dReader("Phone1")
        phone2 = dReader("Phone2")
        fax = dReader("Fax")
        email = dReader("Email")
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
        status = dReader("Status")
        _enteredDate = dReader("EnteredDate")
        _enteredBy = dReader("EnteredBy")
        _editedDate = dReader("EditedDate")
        _editedBy = dReader("EditedBy")
        billToContractID = Conversion.ToInteger(dReader("BillToContractID"))
        hazmatExpirationDate = Conversion.ToDate(dReader("HazmatExpirationDate"))
        hazmatRegistrationNo = Conversion.ToString(dReader("HazmatRegistrationNo"))
        randomDrugPoolProfileID = Conversion.ToInteger(dReader("RandomDrugPoolProfileID"))
        contractLoad = Conversion.ToDouble(dReader("ContractLoad"))
        contractOverNight = Conversion.ToDouble(dReader("ContractOverNight"))
        emailVehicle = Conversion.ToString(dReader("EmailVehicle"))
        emailDriver = Conversion.ToString(dReader("EmailDriver"))
        emailAccident = Conversion.ToString(dReader("EmailAccident"))
        emailRoadsideInspection = Conversion.ToString(dReader("EmailRoadsideInspection"))
        emailDrugAlcohol = Conversion.ToString(dReader("EmailDrugAlcohol"))
        emailRegistrationDoc = Conversion.ToString(dReader("EmailRegistrationDoc"))
        emailSafetyScore = Conversion.ToString(dReader("EmailSafetyScore"))
        emailContract = Conversion.ToString(dReader("EmailContract"))
        emailVehicle1 = Conversion.ToString(dReader("EmailVehicle1"))
        emailDriver1 = Conversion.ToString(dReader("EmailDriver1"))
        emailAccident1 = Conversion.ToString(dReader("EmailAccident1"))
        emailRoadsideInspection1 = Conversion.ToString(dReader("EmailRoadsideInspection1"))
        emailDrugAlcohol1 = Conversion.ToString(dReader("EmailDrugAlcohol1"))
        emailRegistrationDoc1 = Conversion.ToString(dReader("EmailRegistrationDoc1"))
        emailSafetyScore1 = Conversion.ToString(dReader("EmailSafetyScore1"))
        emailContract1 = Conversion.ToString(dReader("EmailContract1"))
        disableEmailNotifications = Conversion.ToBoolean(dReader("DisableEmailNotifications"))
        derName = dReader("DERName")
        derPhone = dReader("DERPhone")
        derFax = Conversion.ToString(dReader("DERFax"))
        derEmail = dReader("DEREmail")
        notes = Conversion.ToString(dReader("Notes"))
        contractEndDate = Conversion.ToDate(dReader("ContractEndDate"))
        contractEndReason = Conversion.ToString(dReader("ContractEndReason"))
        qbClass = Conversion.ToString(dReader("QBClass"))
        grossRevenue = Conversion.ToNullableDouble(dReader("GrossRevenue"))
        grossRevenueDate = Conversion.ToDate(dReader("GrossRevenueDate"))
        annualMileage = Conversion.ToDouble(dReader("AnnualMileage"))
        annualMileageDate = Conversion.ToDate(dReader("AnnualMileageDate"))
        EIN = Conversion.ToString(dReader("EIN"))
        commodityHauledID = Conversion.ToInteger(dReader("CommodityHauledID"))
        MCS150UpdateDue = Conversion.ToDate(dReader("MCS150UpdateDue"))
        ProjectedMileage = Conversion.ToDouble(dReader("ProjectedMileage"))
        ' The generated backing fields are the only way to set these read-only auto-properties,
        ' and this is the only place that does so.
        _ClientNotification = Conversion.ToString(dReader("ClientNotification"))
        _ClientNotificationActive = Conversion.ToBoolean(dReader("ClientNotificationActive"))
        TabNotification_Accidents = Conversion.ToString(dReader("TabNotification_Accidents"))
        TabNotification_Billing = Conversion.ToString(dReader("TabNotification_Billing"))
        TabNotification_ClientContacts = Conversion.ToString(dReader("TabNotification_ClientContacts"))
        TabNotification_ClientInfo = Conversion.ToString(dReader("TabNotification_ClientInfo"))
        TabNotification_Drivers = Conversion.ToString(dReader("TabNotification_Drivers"))
        TabNotification_DrugAlcohol = Conversion.ToString(dReader("TabNotification_DrugAlcohol"))
        TabNotification_Issues = Conversion.ToString(dReader("TabNotification_Issues"))
        TabNotification_Notes = Conversion.ToString(dReader("TabNotification_Notes"))
        TabNotification_Notifications = Conversion.ToString(dReader("TabNotification_Notifications"))
        TabNotification_RegistrationDocs = Conversion.ToString(dReader("TabNotification_RegistrationDocs"))
        TabNotification_Reports = Conversion.ToString(dReader("TabNotification_Reports"))
        TabNotification_RoadsideInspections = Conversion.ToString(dReader("TabNotification_RoadsideInspections"))
        TabNotification_SafetyScores = Conversion.ToString(dReader("TabNotification_SafetyScores"))
        TabNotification_ServiceItems = Conversion.ToString(dReader("TabNotification_ServiceItems"))
        TabNotification_Training = Conversion.ToString(dReader("TabNotification_Training"))
        TabNotification_Vehicles = Conversion.ToString(dReader("TabNotification_Vehicles"))
        SafetyRating = Conversion.ToString(dReader("SafetyRating"))
        AppIncludePSP = Conversion.ToBoolean(dReader("AppIncludePSP"))
        ApplicationSubmissionEmail = Conversion.ToString(dReader("ApplicationSubmissionEmail"))
        UsesDPQ = Conversion.ToBoolean(dReader("UsesDPQ"))
        contact = Conversion.ToString(dReader("Contact"))
        emailTraining = Conversion.ToString(dReader("emailTraining"))
        emailTrainingName = Conversion.ToString(dReader("emailTrainingName"))
        dbaName = Conversion.ToString(dReader("DbaName"))
        contractEndReasonID = Conversion.ToInteger(dReader("ContractEndReasonID"))
        referredBy = Conversion.ToString(dReader("ReferredBy"))
        enableDirectDriverNotificationEmails = Conversion.ToBoolean(dReader("EnableDirectDriverNotificationEmails"))
        sourceID = Conversion.ToInteger(dReader("SourceID"))
        disableEmailNotifications24Hour = Conversion.ToBoolean(dReader("DisableEmailNotifications24Hour"))
        disableEmailNotifications24HourTimeStamp = Conversion.ToDate(dReader("DisableEmailNotifications24HourTimeStamp"))
        soldByID = Conversion.ToInteger(dReader("SoldByID"))
        percentDiscountEarlyPay = Conversion.ToDouble(dReader("PercentDiscountEarlyPay"))
        mileageBillFrom = Conversion.ToString(dReader("MileageBillFrom"))
        splitMileageWith = Conversion.ToString(dReader("SplitMileageWith"))
        hourlyRate = Conversion.ToDouble(dReader("HourlyRate"))
        creditCardAuth = Conversion.ToString(dReader("CreditCardAuth"))
        PartnerAgreementID = Conversion.ToInteger(dReader("PartnerAgreementID"))
        paidAmountAtSigning = Conversion.ToDouble(dReader("PaidAmountAtSigning"))
        derTitle = Conversion.ToString(dReader("DERTitle"))
        clinicName = Conversion.ToString(dReader("ClinicName"))
        clinicAddress = Conversion.ToString(dReader("ClinicAddress"))
        clinicCity = Conversion.ToString(dReader("ClinicCity"))
        clinicState = Conversion.ToString(dReader("ClinicState"))
        clinicPhone = Conversion.ToString(dReader("ClinicPhone"))
        clinicFax = Conversion.ToString(dReader("ClinicFax"))
        nonDOTRequested = Conversion.ToString(dReader("NonDOTRequested"))
        tcsOnSiteTest = Conversion.ToString(dReader("TCSOnSiteTest"))
        qualifyDA = Conversion.ToString(dReader("QualifyDA"))
        tcsHandle = Conversion.ToString(dReader("TCSHandle"))
        labToUse = Conversion.ToString(dReader("LabToUse"))
        labAccountNumber = Conversion.ToString(dReader("LabAccountNumber"))
        nonDotLabAccountNumber = Conversion.ToString(dReader("NonDotLabAccountNumber"))
        sendCCFsTo = Conversion.ToString(dReader("SendCCFsTo"))
        accessToOnlineFiles = Conversion.ToString(dReader("AccessToOnlineFiles"))
        collaboratorEmail1 = Conversion.ToString(dReader("CollaboratorEmail1"))
        accessLevel1 = Conversion.ToString(dReader("AccessLevel1"))
        collaboratorEmail2 = Conversion.ToString(dReader("CollaboratorEmail2"))
        accessLevel2 = Conversion.ToString(dReader("AccessLevel2"))
        clientAccessToCams = Conversion.ToString(dReader("ClientAccessToCams"))
        camsInstallBillable = Conversion.ToString(dReader("CamsInstallBillable"))
        overnightNeeded = Conversion.ToString(dReader("OvernightNeeded"))
        overnightBillable = Conversion.ToString(dReader("OvernightBillable"))
        USDOTPIN = Conversion.ToString(dReader("USDOTPIN"))
        FMCSAUserName = Conversion.ToString(dReader("FMCSAUserName"))
        FMCSAPassword = Conversion.ToString(dReader("FMCSAPassword"))
        primaryContactTitle = Conversion.ToString(dReader("PrimaryContactTitle"))
        secondaryContactTitle = Conversion.ToString(dReader("SecondaryContactTitle"))
        phone1Type = Conversion.ToString(dReader("Phone1Type"))
        phone2Type = Conversion.ToString(dReader("Phone2Type"))
        phone3Type = Conversion.ToString(dReader("Phone3Type"))
        primaryContactPhone1Type = Conversion.ToString(dReader("PrimaryContactPhone1Type"))
        primaryContactPhone2Type = Conversion.ToString(dReader("PrimaryContactPhone2Type"))
        primaryContactPhone3Type = Conversion.ToString(dReader("PrimaryContactPhone3Type"))
        secondaryContactPhone1Type = Conversion.ToString(dReader("SecondaryContactPhone1Type"))
        secondaryContactPhone2Type = Conversion.ToString(dReader("SecondaryContactPhone2Type"))
        secondaryContactPhone3Type = Conversion.ToString(dReader("SecondaryContactPhone3Type"))
        ' The i3 properties map to the columns i3ScreenOrgId and i3ScreenLocationCode. The INSERT
        ' and UPDATE bind them as @i3OrgId and @i3LocationCode.
        i3OrgId = Conversion.ToString(dReader("i3ScreenOrgId"))
        i3LocationCode = Conversion.ToString(dReader("i3ScreenLocationCode"))
        SuperVisionClientId = Conversion.ToString(dReader("SuperVisionClientId"))
        emailLiveMvrEmail = Conversion.ToString(dReader("emailLiveMvrEmail"))
        emailLiveMvrName = Conversion.ToString(dReader("emailLiveMvrName"))
        IsEmploymentAgency = Conversion.ToBoolean(dReader("IsEmploymentAgency"))
        UsesCBC = Conversion.ToBoolean(dReader("UsesCBC"))
        GoogleAnalyticsTag = Conversion.ToString(dReader("GoogleAnalyticsTag"))
        emailNewDriverEmail = Conversion.ToString(dReader("emailNewDriverEmail"))
        emailNewDriverName = Conversion.ToString(dReader("emailNewDriverName"))
        ' These two columns are tested for DBNull.Value here, so a NULL loads as an empty string.
        If dReader("emailSPHResponsesEmail") IsNot DBNull.Value Then
            emailSPHResponsesEmail = Conversion.ToString(dReader("emailSPHResponsesEmail"))
        Else : emailSPHResponsesEmail = ""
        End If
        If dReader("emailSPHResponsesName") IsNot DBNull.Value Then
            emailSPHResponsesName = Conversion.ToString(dReader("emailSPHResponsesName"))
        Else : emailSPHResponsesName = ""
        End If

        ' Assigned directly because the ISNULL around the subquery always yields a number. With no
        ' unreviewed documents, COUNT gives 0.
        _docsToBeSorted = dReader("DocsToBeSorted")
        ReviewPortalDocs = Conversion.ToBoolean(dReader("ReviewPortalDocs"))
    End Sub

    Private Sub _LoadAssignedAgencyIds()
        ' Loads only once. After the first call, or after the setter has assigned a list, the
        ' existing list is reused without a query.
        If _assignedAgencyIds IsNot Nothing Then Return
        _assignedAgencyIds = New List(Of Integer)
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim scom As New SqlCommand("SELECT agencyId FROM ContractAgencyMap 
                WHERE contractId=@contractId", scon)
            scom.Parameters.AddWithValue("contractId", _id)
            Dim dreader As SqlDataReader = scom.ExecuteReader
            While dreader.Read
                ' Each agencyId arrives as an Object and is converted to Integer when added. Order
                ' follows the reader, since the query has no ORDER BY.
                _assignedAgencyIds.Add(dreader(0))
            End While
        End Using
    End Sub

    Private Sub _LoadCommoditiesHauled()
        ' Same load-once rule. Entries are added in the order SQL Server returns them, as the
        ' query has no ORDER BY.
        If _commoditiesHauled IsNot Nothing Then Return
        _commoditiesHauled = New OrderedDictionary(Of Integer, String)
        Dim query As String = "
            SELECT CommodityHauledId, CommodityHauledtext
            FROM ServiceContractCommoditiesHauled
            WHERE ServiceContractID=@contractId"
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim scom As New SqlCommand(query, scon)
            scom.Parameters.AddWithValue("contractId", _id)
            Dim dreader As SqlDataReader = scom.ExecuteReader
            While dreader.Read
                _commoditiesHauled.Add(dreader(0), dreader(1))
            End While
        End Using
    End Sub

    Private Sub _LoadProfileIds()
        ' Same load-once rule, reading profile IDs from ContractProfileMap in no guaranteed order.
        If _profileIds IsNot Nothing Then Return
        _profileIds = New List(Of Integer)
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim scom As New SqlCommand("SELECT profileId FROM ContractProfileMap WHERE contractId=@contractId", scon)
            scom.Parameters.AddWithValue("contractId", _id)
            Dim dreader As SqlDataReader = scom.ExecuteReader
            While dreader.Read
                _profileIds.Add(dreader(0))
            End While
        End Using
    End Sub

    Private Sub _LoadServiceItems()
        ' Builds one ServiceItemData per ContractServiceMap row. SIData is a value type, so it is
        ' reset with New for each row, and Add stores a copy of it.
        If _serviceItems IsNot Nothing Then Return
        _serviceItems = New List(Of ServiceItemData)
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim scom As New SqlCommand("SELECT ServiceItemID,EditedBy,EditedDate,Checked
                FROM ContractServiceMap WHERE ServiceContractID = @contractId", scon)
            scom.Parameters.AddWithValue("contractId", _id)
            Dim dreader As SqlDataReader = scom.ExecuteReader
            Dim SIData As ServiceItemData
            While dreader.Read
                SIData = New ServiceItemData
                SIData.id = dreader(0)
                SIData.EditedBy = Conversion.ToString(dreader(1))
                ' The Date from Conversion.ToDate is converted to String to fit EditedDate, so its
                ' text follows the current culture's date format. _SaveLinkedData sends that text
                ' back as the editedDate parameter.
                SIData.EditedDate = Conversion.ToDate(dreader(2))
                SIData.Checked = Conversion.ToBoolean(dreader(3))
                _serviceItems.Add(SIData)
            End While
        End Using
    End Sub

    Private Sub _LoadSpecialistIds()
        ' Same load-once rule. The CDATA literal holds only the query text.
        If _specialistIds IsNot Nothing Then Return
        _specialistIds = New List(Of Integer)
        Dim query As String = <![CDATA[
            SELECT EmployeeID
            FROM ServiceContractSpecialist
            WHERE ServiceContractID = @contractId
            ]]>.Value
        Using scon As New SqlConnection(Database.ConnectionString)
            scon.Open()
            Dim scom As New SqlCommand(query, scon)
            scom.Parameters.AddWithValue("@contractId", _id)
            Dim dreader As SqlDataReader = scom.ExecuteReader
            While dreader.Read
                _specialistIds.Add(dreader(0))
            End While
        End Using
    End Sub
    Private Sub _CreateContract(createdBy As String, connection As SqlConnection, transaction As SqlTransaction)
        Dim newQuery As String = "
            INSERT INTO ServiceContract (
                CustomerID, ContractDate, BillPeriodID, BillAmount, ContractManagerID, BillTo, Address1, Address2, City, State, Zip, Phone1, Phone2, Fax, Email, 
                PrimaryContact, PrimaryContactPhone1, PrimaryContactPhone2, PrimaryContactFax, PrimaryContactEmail, PrimaryContactAddress, PrimaryContactCity, 
                PrimaryContactState, PrimaryContactZip, SecondaryContact, SecondaryContactPhone1, SecondaryContactPhone2, SecondaryContactFax, SecondaryContactEmail, 
                SecondaryContactAddress, SecondaryContactCity, SecondaryContactState, SecondaryContactZip, Status, BillToContractID, HazmatExpirationDate, HazmatRegistrationNo, 
                RandomDrugPoolProfileID, ContractLoad, ContractOverNight, EmailVehicle, EmailDriver, EmailAccident, EmailRoadsideInspection, EmailDrugAlcohol, 
                EmailRegistrationDoc, EmailSafetyScore, EmailContract, EmailVehicle1, EmailDriver1, EmailAccident1, EmailRoadsideInspection1, EmailDrugAlcohol1, 
                EmailRegistrationDoc1, EmailSafetyScore1, EmailContract1, DisableEmailNotifications, DERName, DERPhone, DERFax, DEREmail, Notes, ContractEndDate, 
                ContractEndReason, QBClass, GrossRevenue, GrossRevenueDate, AnnualMileage, AnnualMileageDate, EIN, CommodityHauledID, MCS150UpdateDue,
                ProjectedMileage, SafetyRating, AppIncludePSP,ApplicationSubmissionEmail,
                TabNotification_Accidents, TabNotification_Billing, TabNotification_ClientContacts, TabNotification_ClientInfo, 
                TabNotification_Drivers, TabNotification_DrugAlcohol, TabNotification_Issues, TabNotification_Notes, 
                TabNotification_Notifications, TabNotification_RegistrationDocs, TabNotification_Reports, TabNotification_RoadsideInspections, 
                TabNotification_SafetyScores, TabNotification_ServiceItems, TabNotification_Training, TabNotification_Vehicles, UsesDPQ, Contact,
                emailTraining, emailTrainingName,
                DbaName, ContractEndReasonID, ReferredBy, EnableDirectDriverNotificationEmails, SourceID, 
                DisableEmailNotifications24Hour, DisableEmailNotifications24HourTimeStamp, SoldByID, PercentDiscountEarlyPay,
                MileageBillFrom, SplitMileageWith, HourlyRate, CreditCardAuth,PartnerAgreementID, PaidAmountAtSigning, DERTitle, ClinicName, ClinicAddress, ClinicCity, ClinicState, ClinicPhone,ClinicFax, 
                NonDOTRequested, TCSOnSiteTest, QualifyDA, TCSHandle, LabToUse,LabAccountNumber, SendCCFsTo, AccessToOnlineFiles, CollaboratorEmail1, AccessLevel1, CollaboratorEmail2, AccessLevel2, 
                ClientAccessToCams, CamsInstallBillable, OvernightNeeded, OvernightBillable, USDOTPIN, FMCSAUserName, FMCSAPassword,
                Phone1Type, Phone2Type, Phone3Type, PrimaryContactPhone1Type, PrimaryContactPhone2Type, PrimaryContactPhone3Type, SecondaryContactPhone1Type, SecondaryContactPhone2Type, SecondaryContactPhone3Type,
                PrimaryContactTitle, SecondaryContactTitle, i3ScreenOrgId, i3ScreenLocationCode, SuperVisionClientId, emailLiveMvrEmail, emailLiveMvrName,
                EnteredBy, EnteredDate, EditedBy, EditedDate,
                IsEmploymentAgency, UsesCBC, GoogleAnalyticsTag, NonDotLabAccountNumber, emailNewDriverEmail, emailNewDriverName,emailSPHResponsesEmail,emailSPHResponsesName,ReviewPortalDocs)
            VALUES (
                @customerID, @contractDate, @billPeriodID, @billAmount, @contractManagerID, @billTo, @address1, @address2, @city, @state, @zip, @phone1, @phone2, @fax, @email, 
                @primaryContact, @primaryContactPhone1, @primaryContactPhone2, @primaryContactFax, @primaryContactEmail, @primaryContactAddress, @primaryContactCity, 
                @primaryContactState, @primaryContactZip, @secondaryContact, @secondaryContactPhone1, @secondaryContactPhone2, @secondaryContactFax, @secondaryContactEmail, 
                @secondaryContactAddress, @secondaryContactCity, @secondaryContactState, @secondaryContactZip, @status, @billToContractID, @hazmatExpirationDate, @hazmatRegistrationNo, 
                @randomDrugPoolProfileID, @contractLoad, @contractOverNight, @emailVehicle, @emailDriver, @emailAccident, @emailRoadsideInspection, @emailDrugAlcohol, 
                @emailRegistrationDoc, @emailSafetyScore, @emailContract, @emailVehicle1, @emailDriver1, @emailAccident1, @emailRoadsideInspection1, @emailDrugAlcohol1, 
                @emailRegistrationDoc1, @emailSafetyScore1, @emailContract1, @disableEmailNotifications, @derName, @derPhone, @derFax, @derEmail, @notes, @contractEndDate, 
                @contractEndReason, @qbClass, @grossRevenue, @grossRevenueDate, @annualMileage, @annualMileageDate, @ein, @commodityHauledID, @MCS150UpdateDue,
                @projectedMileage, @SafetyRating, @AppIncludePSP,@ApplicationSubmissionEmail,
                @TabNotification_Accidents, @TabNotification_Billing, @TabNotification_ClientContacts, @TabNotification_ClientInfo, @TabNotification_Drivers, @TabNotification_DrugAlcohol, 
                @TabNotification_Issues, @TabNotification_Notes, @TabNotification_Notifications, @TabNotification_RegistrationDocs, @TabNotification_Reports, @TabNotification_RoadsideInspections, 
                @TabNotification_SafetyScores, @TabNotification_ServiceItems, @TabNotification_Training, @TabNotification_Vehicles, @UsesDPQ, @contact,
                @emailTraining, @emailTrainingName,
                @dbaName, @contractEndReasonID, @referredBy, @enableDirectDriverNotificationEmails, @sourceID, 
                @disableEmailNotifications24Hour, @disableEmailNotifications24HourTimeStamp, @soldByID, @percentDiscountEarlyPay,
                @MileageBillFrom, @SplitMileageWith, @HourlyRate, @CreditCardAuth, @PartnerAgreementID, @PaidAmountAtSigning, @derTitle, @ClinicName, @ClinicAddress, @ClinicCity, @ClinicState, @ClinicPhone, @ClinicFax,
                @NonDOTRequested, @TCSOnSiteTest, @QualifyDA, @TCSHandle, @LabToUse,@LabAccountNumber, @sendCCFsTo, @AccessToOnlineFiles, @CollaboratorEmail1, @AccessLevel1, @CollaboratorEmail2, @AccessLevel2, 
                @ClientAccessToCams, @CamsInstallBillable, @OvernightNeeded, @OvernightBillable, @USDOTPIN, @FMCSAUserName, @FMCSAPassword,
                @Phone1Type, @Phone2Type, @Phone3Type, @PrimaryContactPhone1Type, @PrimaryContactPhone2Type, @PrimaryContactPhone3Type, @SecondaryContactPhone1Type, @SecondaryContactPhone2Type, @SecondaryContactPhone3Type,
                @PrimaryContactTitle, @SecondaryContactTitle, @i3OrgId, @i3LocationCode, @supervisionClientId, @emailLiveMvrEmail, @emailLiveMvrName,
                @modifiedBy, GETDATE(), @modifiedBy, GETDATE(),
                @isEmploymentAgency, @UsesCBC, @GoogleAnalyticsTag, @NonDotLabAccountNumber, @emailNewDriverEmail, @emailNewDriverName,@emailSPHResponsesEmail,@emailSPHResponsesName,@ReviewPortalDocs);
            SELECT @@IDENTITY;"
        Dim scom As New SqlCommand(newQuery, connection, transaction)
        ' _FillParams adds a parameter for every property, including contractId, which this INSERT
        ' never references; unreferenced parameters are ignored by the server. createdBy binds to
        ' @modifiedBy.
        _FillParams(scom.Parameters, createdBy)
        ' The identity comes back as a numeric value and is converted to Int64 on assignment.
        _id = scom.ExecuteScalar
    End Sub

    Private Sub _UpdateContract(modifiedBy As String, connection As SqlConnection, transaction As SqlTransaction)
        Dim updateQuery As String = "
            UPDATE ServiceContract
            SET CustomerID=@customerID, ContractDate=@contractDate, BillPeriodID=@billPeriodID, BillAmount=@billAmount, ContractManagerID=@contractManagerID,
                BillTo=@billTo, Address1=@address1, Address2=@address2, City=@city, State=@state, Zip=@zip, Phone1=@phone1, Phone2=@phone2, Fax=@fax, Email=@email,
                PrimaryContact=@primaryContact, PrimaryContactPhone1=@primaryContactPhone1, PrimaryContactPhone2=@primaryContactPhone2, PrimaryContactFax=@primaryContactFax,
                PrimaryContactEmail=@primaryContactEmail, PrimaryContactAddress=@primaryContactAddress, PrimaryContactCity=@primaryContactCity, 
                PrimaryContactState=@primaryContactState, PrimaryContactZip=@primaryContactZip, SecondaryContact=@secondaryContact, SecondaryContactPhone1=@secondaryContactPhone1,
                SecondaryContactPhone2=@secondaryContactPhone2, SecondaryContactFax=@secondaryContactFax, SecondaryContactEmail=@secondaryContactEmail,
                SecondaryContactAddress=@secondaryContactAddress, SecondaryContactCity=@secondaryContactCity, SecondaryContactState=@secondaryContactState, 
                SecondaryContactZip=@secondaryContactZip, Status=@status, BillToContractID=@billToContractID, HazmatExpirationDate=@hazmatExpirationDate, 
                HazmatRegistrationNo=@hazmatRegistrationNo, RandomDrugPoolProfileID=@randomDrugPoolProfileID, ContractLoad=@contractLoad, ContractOverNight=@contractOverNight,
                EmailVehicle=@emailVehicle, EmailDriver=@emailDriver, EmailAccident=@emailAccident, EmailRoadsideInspection=@emailRoadsideInspection,
                EmailDrugAlcohol=@emailDrugAlcohol, EmailRegistrationDoc=@emailRegistrationDoc, EmailSafetyScore=@emailSafetyScore, EmailContract=@emailContract,
                EmailVehicle1=@emailVehicle1, EmailDriver1=@emailDriver1, EmailAccident1=@emailAccident1, EmailRoadsideInspection1=@emailRoadsideInspection1,
                EmailDrugAlcohol1=@emailDrugAlcohol1, EmailRegistrationDoc1=@emailRegistrationDoc1, EmailSafetyScore1=@emailSafetyScore1, EmailContract1=@emailContract1,
                DisableEmailNotifications=@disableEmailNotifications, DERName=@derName, DERPhone=@derPhone, DERFax=@derFax, DEREmail=@derEmail, Notes=@notes,
                ContractEndDate=@contractEndDate, ContractEndReason=@contractEndReason, QBClass=@qbClass, GrossRevenue=@grossRevenue, GrossRevenueDate=@grossRevenueDate,
                AnnualMileage=@annualMileage, AnnualMileageDate=@annualMileageDate, EIN=@ein, CommodityHauledID=@commodityHauledID, MCS150UpdateDue=@MCS150UpdateDue, 
                ProjectedMileage=@projectedMileage, SafetyRating=@SafetyRating, AppIncludePSP=@AppIncludePSP, ApplicationSubmissionEmail=@ApplicationSubmissionEmail,
                TabNotification_Accidents=@TabNotification_Accidents, TabNotification_Billing=@TabNotification_Billing, TabNotification_ClientContacts=@TabNotification_ClientContacts, 
                TabNotification_ClientInfo=@TabNotification_ClientInfo, TabNotification_Drivers=@TabNotification_Drivers, TabNotification_DrugAlcohol=@TabNotification_DrugAlcohol, 
                TabNotification_Issues=@TabNotification_Issues, TabNotification_Notes=@TabNotification_Notes, TabNotification_Notifications=@TabNotification_Notifications, 
                TabNotification_RegistrationDocs=@TabNotification_RegistrationDocs, TabNotification_Reports=@TabNotification_Reports, TabNotification_RoadsideInspections=@TabNotification_RoadsideInspections, 
                TabNotification_SafetyScores=@TabNotification_SafetyScores, TabNotification_ServiceItems=@TabNotification_ServiceItems, TabNotification_Training=@TabNotification_Training, TabNotification_Vehicles=@TabNotification_Vehicles,
                UsesDPQ = @UsesDPQ, Contact=@contact, emailTraining=@emailTraining, emailTrainingName=@emailTrainingName,
                EditedBy=@modifiedBy, EditedDate=GETDATE()
                ,DbaName=@dbaName, ContractEndReasonID=@contractEndReasonID, ReferredBy=@referredBy, EnableDirectDriverNotificationEmails=@enableDirectDriverNotificationEmails,
                SourceID=@sourceID, DisableEmailNotifications24Hour=@disableEmailNotifications24Hour, DisableEmailNotifications24HourTimeStamp=@disableEmailNotifications24HourTimeStamp,
                SoldByID=@soldByID, PercentDiscountEarlyPay=@percentDiscountEarlyPay,
                MileageBillFrom=@MileageBillFrom, SplitMileageWith=@SplitMileageWith, HourlyRate=@HourlyRate, CreditCardAuth=@CreditCardAuth,PartnerAgreementID=@PartnerAgreementID, PaidAmountAtSigning=@PaidAmountAtSigning,
                DERTitle=@derTitle, ClinicName=@ClinicName, ClinicAddress=@ClinicAddress, ClinicCity=@ClinicCity, ClinicState=@ClinicState, ClinicPhone=@ClinicPhone,ClinicFax=@ClinicFax, NonDOTRequested=@NonDOTRequested,
                TCSOnSiteTest=@TCSOnSiteTest, QualifyDA=@QualifyDA, TCSHandle=@TCSHandle, LabToUse=@LabToUse,LabAccountNumber=@LabAccountNumber, SendCCFsTo=@sendCCFsTo, AccessToOnlineFiles=@AccessToOnlineFiles, CollaboratorEmail1=@CollaboratorEmail1, 
                AccessLevel1=@AccessLevel1, CollaboratorEmail2=@CollaboratorEmail2, AccessLevel2=@AccessLevel2, ClientAccessToCams=@ClientAccessToCams, CamsInstallBillable=@CamsInstallBillable, 
                OvernightNeeded=@OvernightNeeded, OvernightBillable=@OvernightBillable, USDOTPIN=@USDOTPIN, FMCSAUserName=@FMCSAUserName, FMCSAPassword=@FMCSAPassword,
                Phone1Type=@phone1Type, Phone2Type=@phone2Type, Phone3Type=@phone3Type, PrimaryContactPhone1Type=@primaryContactPhone1Type, PrimaryContactPhone2Type=@primaryContactPhone2Type,
                PrimaryContactPhone3Type=@primaryContactPhone3Type, SecondaryContactPhone1Type=@secondaryContactPhone1Type, SecondaryContactPhone2Type=@secondaryContactPhone2Type, 
                SecondaryContactPhone3Type=@SecondaryContactPhone3Type, PrimaryContactTitle=@PrimaryContactTitle, SecondaryContactTitle=@SecondaryContactTitle,
                i3ScreenOrgId=@i3OrgId, i3ScreenLocationCode=@i3LocationCode, SuperVisionClientId=@supervisionClientId, emailLiveMvrEmail=@emailLiveMvrEmail, emailLiveMvrName=@emailLiveMvrName,
                IsEmploymentAgency=@isEmploymentAgency, UsesCBC=@UsesCBC, GoogleAnalyticsTag=@GoogleAnalyticsTag, NonDotLabAccountNumber=@NonDotLabAccountNumber,
                emailNewDriverEmail=@emailNewDriverEmail, emailNewDriverName=@emailNewDriverName,ReviewPortalDocs=@ReviewPortalDocs,emailSPHResponsesEmail=@emailSPHResponsesEmail,emailSPHResponsesName=@emailSPHResponsesName
            WHERE ID=@contractId;"
        Dim scom As New SqlCommand(updateQuery, connection, transaction)
        _FillParams(scom.Parameters, modifiedBy)
        scom.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Compares three stored values with the object before the update is written. If any differ, it
    ''' queues one notification email in the same transaction. A manager change adds the old and new
    ''' managers to the recipients, a status change adds the stored manager and the specialists
    ''' listed in ContractLoad, and a bill-period change adds only text.
    ''' </summary>
    Private Sub _EmailImportantChanges(modifiedBy As String, connection As SqlConnection, transaction As SqlTransaction)
        Dim scom As New SqlCommand("", connection, transaction)
        ' One command serves every query here. Parameters added for earlier queries stay in the
        ' collection, and later texts ignore those they do not name.
        scom.Parameters.AddWithValue("contractId", id)

        Dim isChanged As Boolean = False
        ' Every change notification goes to this fixed set, and the checks below only add to it.
        Dim sendTo As New HashSet(Of String) From {
            "staff1@company.example", "staff2@company.example", "staff3@company.example", "accounting@company.example", "staff4@company.example"}

        ' {1} is Now, {2} the user, {3} the customer name, {4} the ID, and {0} a CRLF that ends
        ' the header. For user "user1", customer "Lakeside" and ID 42 it reads "...user user1 made
        ' these changes to the contract Lakeside - 42:", and each detected change appends one line
        ' after it.
        Dim notificationText As New StringBuilder(
                String.Format("At timestamp {1}, user {2} made these changes to the contract {3} - {4}:{0}", vbCrLf, Now, modifiedBy, customer.name, id))

        ' Look for CONTRACT MANAGER changes
        scom.CommandText = "SELECT sc.ContractManagerID oldId,
                oemp.LastName+', '+oemp.FirstName oldName, oemp.Email oldEmail,
                nemp.LastName+', '+nemp.FirstName newName, nemp.Email newEmail
            FROM ServiceContract sc
            LEFT JOIN Employee oemp ON oemp.ID=sc.ContractManagerID
            LEFT JOIN Employee nemp ON nemp.ID=@contractManagerId
            WHERE sc.ID=@contractId"
        ' The new name and email come from joining Employee on the in-memory contractManagerID. A
        ' new ID with no Employee row therefore shows an empty new name and adds no new address.
        scom.Parameters.AddWithValue("contractManagerId", contractManagerID)
        Using dreader As SqlDataReader = scom.ExecuteReader
            ' Compares the manager stored in the row with the one in memory. Both the old and new
            ' manager's addresses join the recipients; a manager with no address (none, or ID 0) is
            ' left out. The HashSet keeps a single entry when an address is already present.
            If dreader.Read AndAlso dreader("oldId") <> contractManagerID Then
                isChanged = True
                If Not IsDBNull(dreader("oldEmail")) Then sendTo.Add(dreader("oldEmail"))
                If Not IsDBNull(dreader("newEmail")) Then sendTo.Add(dreader("newEmail"))
                ' The old side shows the stored name and ID; the new side shows the joined name
                ' and the in-memory ID. For example: "Contract Manager changed from 'Last, First -
                ' 3' to 'Last2, First2 - 8'".
                notificationText.AppendFormat(" Contract Manager changed from '{0} - {1}' to '{2} - {3}'",
                    dreader("oldName"), dreader("oldId"), dreader("newName"), contractManagerID)
                notificationText.AppendLine()
            End If
        End Using

        ' Look for BILL PERIOD changes
        scom.CommandText = "SELECT sc.BillPeriodID oldId, obp.Name oldName, nbp.Name newName
            FROM ServiceContract sc
            LEFT JOIN ServiceContractBillPeriod obp ON obp.ID=sc.BillPeriodID
            LEFT JOIN ServiceContractBillPeriod nbp ON nbp.ID=@billPeriodId
            WHERE sc.ID=@contractId"
        scom.Parameters.AddWithValue("billPeriodId", billPeriodID)
        Using dreader As SqlDataReader = scom.ExecuteReader
            ' Only the names go into the text, but the comparison is on IDs, so renaming a bill
            ' period does not count as a change. No recipient is added for this case.
            If dreader.Read AndAlso dreader("oldId") <> billPeriodID Then
                isChanged = True
                notificationText.AppendFormat(" Bill Period changed from '{0}' to '{1}'",
                    dreader("oldName"), dreader("newName"))
                notificationText.AppendLine()
            End If
        End Using

        'Look for STATUS changes
        scom.CommandText = "SELECT Status FROM ServiceContract WHERE ID=@contractId"
        ' ExecuteScalar gives DBNull for a NULL Status and Nothing if the row is gone, and both
        ' end up as a Nothing oldStatus.
        Dim dbOldStatus = scom.ExecuteScalar
        Dim oldStatus As String = If(IsDBNull(dbOldStatus), Nothing, CStr(dbOldStatus))
        ' VB string comparison treats Nothing and "" as equal, so a NULL stored status against an
        ' empty in-memory status counts as unchanged. "Active" against "Inactive" counts as a
        ' change.
        If oldStatus <> status Then
            isChanged = True
            notificationText.AppendFormat(" Status changed from '{0}' to '{1}'", oldStatus, status)

            'add the contract manager to the notification email list
            scom.CommandText = "SELECT emp.Email 
                FROM ServiceContract sc LEFT JOIN Employee emp ON emp.ID=sc.ContractManagerID
                WHERE sc.ID=@contractId"
            ' The status change email also goes to this manager, on top of the fixed recipients,
            ' unless the contract has none with an address.
            Dim managerEmail = scom.ExecuteScalar
            If Not IsDBNull(managerEmail) Then sendTo.Add(managerEmail)

            'add the contract specialists to the notification email list
            scom.CommandText = "SELECT emp.Email
                FROM ContractLoad cl LEFT JOIN Employee emp ON emp.ID=cl.ContractSpecialistId
                WHERE cl.ContractId=@contractId"
            ' Specialists here come from ContractLoad.ContractSpecialistId, not from
            ' ServiceContractSpecialist. Rows without an Employee match or without an email are
            ' skipped.
            Using dreader As SqlDataReader = scom.ExecuteReader
                While dreader.Read
                    If Not IsDBNull(dreader(0)) Then sendTo.Add(dreader(0))
                End While
            End Using
        End If

        'See whether any changes were spotted, and if so,
        'finish the notification text and send out the email
        If isChanged Then
            notificationText.AppendLine()
            Dim email As New AutomationServer_EmailsSent
            ' Addresses are joined with semicolons into one EmailTo value. The HashSet uses its
            ' default case-sensitive comparer, so the same address in different letter case would
            ' appear twice.
            email.EmailTo = String.Join(";", sendTo)
            email.EmailSubject = "Notification of Changes to Service Contract"
            email.EmailBody = notificationText.ToString
            ' The email row is written on the update's own connection and transaction, so it
            ' survives only if the whole update commits.
            email.Create(connection, transaction)
        End If
    End Sub

    Private Sub _SaveServiceItems(connection As SqlConnection, transaction As SqlTransaction)
        Dim scom As New SqlCommand("", connection, transaction)
        scom.Parameters.AddWithValue("contractId", _id)

        Dim delQuery As String = "
            DELETE FROM ContractServiceMap WHERE ServiceContractID=@contractId;"
        Dim insQuery As String = "
            INSERT INTO ContractServiceMap (ServiceContractID, ServiceItemID, EditedBy, EditedDate, Checked)
            VALUES (@contractId, @serviceItemId, @editedBy, @editedDate, @checked);"
        If _serviceItems_Changed Then
            scom.CommandText = delQuery
            scom.ExecuteNonQuery()
            scom.CommandText = insQuery
            scom.Parameters.AddWithValue("serviceItemId", 0)
            scom.Parameters.AddWithValue("editedBy", "")
            scom.Parameters.AddWithValue("editedDate", NullDate.Clip)
            scom.Parameters.AddWithValue("checked", False)
            For Each si In _serviceItems
                scom.Parameters("serviceItemId").Value = si.id
                scom.Parameters("editedBy").Value = si.EditedBy
                scom.Parameters("editedDate").Value = si.EditedDate
                scom.Parameters("checked").Value = si.Checked
                scom.ExecuteNonQuery()
            Next
        End If
    End Sub


    ''' <summary>
    ''' Rewrites each child table only when its flag is set: it deletes every row for the contract,
    ''' then inserts the current items through one reused command. An empty collection therefore
    ''' leaves the table empty for this contract. The flags are not reset here, so a second Save on
    ''' the same object rewrites the same tables again.
    ''' </summary>
    Private Sub _SaveLinkedData(connection As SqlConnection, transaction As SqlTransaction)
        Dim scom As New SqlCommand("", connection, transaction)
        scom.Parameters.AddWithValue("contractId", _id)

        Dim delQuery = "
            DELETE FROM ContractServiceMap WHERE ServiceContractID=@contractId;"
        Dim insQuery = "
            INSERT INTO ContractServiceMap (ServiceContractID, ServiceItemID, EditedBy, EditedDate, Checked)
            VALUES (@contractId, @serviceItemId, @editedBy, @editedDate, @checked);"
        If _serviceItems_Changed Then
            scom.CommandText = delQuery
            scom.ExecuteNonQuery()
            scom.CommandText = insQuery
            ' Placeholders are added once with dummy values so that the loop only swaps .Value.
            ' Their names must match the @ names in insQuery.
            scom.Parameters.AddWithValue("serviceItemId", 0)
            scom.Parameters.AddWithValue("editedBy", "")
            scom.Parameters.AddWithValue("editedDate", NullDate.Clip)
            scom.Parameters.AddWithValue("checked", False)
            For Each si In _serviceItems
                scom.Parameters("serviceItemId").Value = si.id
                scom.Parameters("editedBy").Value = si.EditedBy
                scom.Parameters("editedDate").Value = si.EditedDate
                scom.Parameters("checked").Value = si.Checked
                scom.ExecuteNonQuery()
            Next
        End If

        If _profileIds_Changed Then
            scom.CommandText = "DELETE FROM ContractProfileMap WHERE contractId=@contractId"
            scom.ExecuteNonQuery()
            scom.CommandText = "INSERT INTO ContractProfileMap (contractId,profileId) VALUES (@contractId,@profileId)"
            ' profileId is typed BigInt explicitly, and the loop assigns the Integer IDs into it.
            scom.Parameters.Add("profileId", SqlDbType.BigInt).Value = 0
            For Each profileId As Integer In _profileIds
                scom.Parameters("profileId").Value = profileId
                scom.ExecuteNonQuery()
            Next
        End If

        Dim delSpecialists As String = "
            DELETE FROM ServiceContractSpecialist WHERE ServiceContractID=@contractId;"
        Dim insSpecialists As String = "
            INSERT INTO ServiceContractSpecialist (ServiceContractID, EmployeeID)
            VALUES @values;"
        If _specialistIds_Changed Then
            scom.CommandText = delSpecialists
            scom.ExecuteNonQuery()

            ' Specialists go in as one multi-row INSERT. With IDs 5 and 9 the text becomes "VALUES
            ' (@contractId,5),(@contractId,9)". An empty list skips the insert because "VALUES ;"
            ' would not parse; the DELETE above has still cleared the table.
            If _specialistIds.Count <> 0 Then
                Dim values As String
                values = String.Join(",", _specialistIds.Select(Function(specialistId) "(@contractId," & specialistId & ")"))
                scom.CommandText = insSpecialists.Replace("@values", values)
                scom.ExecuteNonQuery()
            End If
        End If

        Dim delHauled As String = "
            DELETE FROM ServiceContractCommoditiesHauled WHERE ServiceContractID=@contractId;"
        Dim insHauled As String = "
            INSERT INTO ServiceContractCommoditiesHauled (ServiceContractId, CommodityHauledId, CommodityHauledText)
            VALUES (@contractId, @hauledId, @hauledText)"
        If _commoditiesHauled_Changed Then
            scom.CommandText = delHauled
            scom.ExecuteNonQuery()
            scom.CommandText = insHauled
            scom.Parameters.AddWithValue("hauledId", 0)
            scom.Parameters.AddWithValue("hauledText", "")
            ' Each entry writes its key as CommodityHauledId and its value as CommodityHauledText,
            ' in the dictionary's enumeration order.
            For Each ch In _commoditiesHauled
                scom.Parameters("hauledId").Value = ch.Key
                scom.Parameters("hauledText").Value = ch.Value
                scom.ExecuteNonQuery()
            Next
        End If

        ' A checklist exists only after its property has been read, so an untouched checklist is
        ' never saved. Both checklists are handed _id, the new id after a create.
        If _checklistNewClientSetup IsNot Nothing Then
            _checklistNewClientSetup.ContractId = _id
            _checklistNewClientSetup.Save(connection, transaction)
        End If

        If _checklistNewContractSetup IsNot Nothing Then
            _checklistNewContractSetup.SaveChanges(_id, connection, transaction)
        End If

        ' This flag starts True, unlike the others, so every save clears ContractAgencyMap for the
        ' contract and rewrites it from assignedAgencyIds, which loads the stored list if untouched.
        If _assignedAgencyIds_Changed Then
            scom.CommandText = "DELETE From ContractAgencyMap WHERE contractId=@contractId"
            scom.ExecuteNonQuery()
            scom.CommandText = "INSERT INTO ContractAgencyMap (contractId,agencyId)
                VALUES (@contractId,@agencyId)"
            scom.Parameters.AddWithValue("agencyId", 0)
            For Each agencyId As Integer In assignedAgencyIds
                scom.Parameters("agencyId").Value = agencyId
                scom.ExecuteNonQuery()
            Next
        End If
    End Sub

    Private Sub _FillParams(params As SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithValue("contractId", _id)
            .AddWithValue("dbaName", dbaName)
            .AddWithValue("modifiedBy", modifiedBy)
            .AddWithValue("customerID", customerID)
            .AddWithValue("contractDate", contractDate)
            .AddWithValue("billPeriodID", billPeriodID)
            .AddWithSafeValue("billAmount", billAmount)
            .AddWithValue("contractManagerID", contractManagerID)
            .AddWithValue("billTo", billTo)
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
            .AddWithValue("status", status)
            .AddWithValue("billToContractID", billToContractID)
            .AddWithValue("hazmatExpirationDate", hazmatExpirationDate)
            .AddWithValue("hazmatRegistrationNo", hazmatRegistrationNo)
            .AddWithSafeValue("randomDrugPoolProfileID", randomDrugPoolProfileID)
            .AddWithSafeValue("contractLoad", contractLoad)
            .AddWithSafeValue("contractOverNight", contractOverNight)
            .AddWithValue("emailVehicle", emailVehicle)
            .AddWithValue("emailDriver", emailDriver)
            .AddWithValue("emailAccident", emailAccident)
            .AddWithValue("emailRoadsideInspection", emailRoadsideInspection)
            .AddWithValue("emailDrugAlcohol", emailDrugAlcohol)
            .AddWithValue("emailRegistrationDoc", emailRegistrationDoc)
            .AddWithValue("emailSafetyScore", emailSafetyScore)
            .AddWithValue("emailContract", emailContract)
            .AddWithValue("emailVehicle1", emailVehicle1)
            .AddWithValue("emailDriver1", emailDriver1)
            .AddWithValue("emailAccident1", emailAccident1)
            .AddWithValue("emailRoadsideInspection1", emailRoadsideInspection1)
            .AddWithValue("emailDrugAlcohol1", emailDrugAlcohol1)
            .AddWithValue("emailRegistrationDoc1", emailRegistrationDoc1)
            .AddWithValue("emailSafetyScore1", emailSafetyScore1)
            .AddWithValue("emailContract1", emailContract1)
            .AddWithValue("disableEmailNotifications", disableEmailNotifications)
            .AddWithValue("derName", derName)
            .AddWithValue("derPhone", derPhone)
            .AddWithValue("derFax", derFax)
            .AddWithValue("derEmail", derEmail)
            .AddWithValue("notes", notes)
            .AddWithValue("contractEndDate", contractEndDate)
            .AddWithValue("contractEndReason", contractEndReason)
            .AddWithValue("qbClass", qbClass)
            .AddWithSafeValue("contractEndReasonID", contractEndReasonID)
            .AddWithValue("contact", contact)
            .AddWithSafeValue("referredBy", referredBy)
            .AddWithValue("enableDirectDriverNotificationEmails", enableDirectDriverNotificationEmails)
            .AddWithSafeValue("sourceID", sourceID)
            ' HasValue False sends DBNull.Value, so the column stays NULL rather than becoming 0.
            .AddWithValue("grossRevenue", If(grossRevenue.HasValue, grossRevenue.Value, DBNull.Value))
            .AddWithValue("grossRevenueDate", grossRevenueDate)
            .AddWithSafeValue("annualMileage", annualMileage)
            .AddWithValue("annualMileageDate", annualMileageDate)
            .AddWithValue("ein", EIN)
            .AddWithSafeValue("commodityHauledID", commodityHauledID)
            .AddWithValue("disableEmailNotifications24Hour", disableEmailNotifications24Hour)
            .AddWithValue("disableEmailNotifications24HourTimeStamp", disableEmailNotifications24HourTimeStamp)
            .AddWithSafeValue("soldByID", soldByID)
            .AddWithSafeValue("percentDiscountEarlyPay", percentDiscountEarlyPay)
            .AddWithValue("MCS150UpdateDue", MCS150UpdateDue)
            ' CType to Object gives both branches of If a common type, and NaN becomes NULL.
            .AddWithValue("projectedMileage", If(Double.IsNaN(ProjectedMileage), DBNull.Value, CType(ProjectedMileage, Object)))
            .AddWithValue("TabNotification_Accidents", TabNotification_Accidents)
            .AddWithValue("TabNotification_Billing", TabNotification_Billing)
            .AddWithValue("TabNotification_ClientContacts", TabNotification_ClientContacts)
            .AddWithValue("TabNotification_ClientInfo", TabNotification_ClientInfo)
            .AddWithValue("TabNotification_Drivers", TabNotification_Drivers)
            .AddWithValue("TabNotification_DrugAlcohol", TabNotification_DrugAlcohol)
            .AddWithValue("TabNotification_Issues", TabNotification_Issues)
            .AddWithValue("TabNotification_Notes", TabNotification_Notes)
            .AddWithValue("TabNotification_Notifications", TabNotification_Notifications)
            .AddWithValue("TabNotification_RegistrationDocs", TabNotification_RegistrationDocs)
            .AddWithValue("TabNotification_Reports", TabNotification_Reports)
            .AddWithValue("TabNotification_RoadsideInspections", TabNotification_RoadsideInspections)
            .AddWithValue("TabNotification_SafetyScores", TabNotification_SafetyScores)
            .AddWithValue("TabNotification_ServiceItems", TabNotification_ServiceItems)
            .AddWithValue("TabNotification_Training", TabNotification_Training)
            .AddWithValue("TabNotification_Vehicles", TabNotification_Vehicles)
            .AddWithValue("SafetyRating", SafetyRating)
            .AddWithSafeValue("MileageBillFrom", mileageBillFrom)
            .AddWithSafeValue("SplitMileageWith", splitMileageWith)
            .AddWithSafeValue("HourlyRate", hourlyRate)
            .AddWithSafeValue("CreditCardAuth", creditCardAuth)
            .AddWithSafeValue("PartnerAgreementID", PartnerAgreementID)
            .AddWithSafeValue("PaidAmountAtSigning", paidAmountAtSigning)
            .AddWithSafeValue("derTitle", derTitle)
            .AddWithSafeValue("ClinicName", clinicName)
            .AddWithSafeValue("ClinicAddress", clinicAddress)
            .AddWithSafeValue("ClinicCity", clinicCity)
            .AddWithSafeValue("ClinicState", clinicState)
            .AddWithSafeValue("ClinicPhone", clinicPhone)
            .AddWithSafeValue("ClinicFax", clinicFax)
            .AddWithSafeValue("NonDOTRequested", nonDOTRequested)
            .AddWithSafeValue("TCSOnSiteTest", tcsOnSiteTest)
            .AddWithSafeValue("QualifyDA", qualifyDA)
            .AddWithSafeValue("TCSHandle", tcsHandle)
            .AddWithSafeValue("LabToUse", labToUse)
            .AddWithSafeValue("LabAccountNumber", labAccountNumber)
            .AddWithSafeValue("NonDotLabAccountNumber", nonDotLabAccountNumber)
            .AddWithSafeValue("sendCCFsTo", sendCCFsTo)
            .AddWithSafeValue("AccessToOnlineFiles", accessToOnlineFiles)
            .AddWithSafeValue("CollaboratorEmail1", collaboratorEmail1)
            .AddWithSafeValue("AccessLevel1", accessLevel1)
            .AddWithSafeValue("CollaboratorEmail2", collaboratorEmail2)
            .AddWithSafeValue("AccessLevel2", accessLevel2)
            .AddWithSafeValue("ClientAccessToCams", clientAccessToCams)
            .AddWithSafeValue("CamsInstallBillable", camsInstallBillable)
            .AddWithSafeValue("OvernightNeeded", overnightNeeded)
            .AddWithSafeValue("OvernightBillable", overnightBillable)
            .AddWithSafeValue("USDOTPIN", USDOTPIN)
            .AddWithSafeValue("FMCSAUserName", FMCSAUserName)
            .AddWithSafeValue("FMCSAPassword", FMCSAPassword)
            .AddWithSafeValue("i3OrgId", i3OrgId)
            .AddWithSafeValue("i3LocationCode", i3LocationCode)
            .AddWithValue("AppIncludePSP", AppIncludePSP)
            .AddWithValue("ApplicationSubmissionEmail", ApplicationSubmissionEmail)
            .AddWithSafeValue("supervisionClientId", SuperVisionClientId)
            .AddWithSafeValue("emailLiveMvrEmail", emailLiveMvrEmail)
            .AddWithSafeValue("emailLiveMvrName", emailLiveMvrName)
            .AddWithValue("UsesDPQ", UsesDPQ)
            .AddWithValue("emailTraining", emailTraining)
            .AddWithValue("emailTrainingName", emailTrainingName)
            .AddWithValue("isEmploymentAgency", IsEmploymentAgency)
            .AddWithValue("UsesCBC", UsesCBC)
            .AddWithValue("GoogleAnalyticsTag", GoogleAnalyticsTag)
            .AddWithValue("emailNewDriverEmail", emailNewDriverEmail)
            .AddWithValue("emailNewDriverName", emailNewDriverName)
            .AddWithValue("ReviewPortalDocs", ReviewPortalDocs)
            .AddWithValue("emailSPHResponsesEmail", emailSPHResponsesEmail)
            .AddWithValue("emailSPHResponsesName", emailSPHResponsesName)
        End With
    End Sub

    ''' <summary>
    ''' Queues one "New Contract Entry" row in AutomationServer_EmailsSent, with EmailSent 0, for
    ''' each recipient, all with the same sender and body. The contract manager and the seller each
    ''' get a row only when their ID is above 0, and My.Settings.emailNewContract always gets one.
    ''' With contractManagerID 12 and soldByID 0, two rows are written.
    ''' </summary>
    Private Sub _SendEmails(connection As SqlConnection, transaction As SqlTransaction)

        Dim cSet As CompanySettings = CompanySettings.LoadCached

        Dim emailFrom As String = cSet.automationServerEmailFrom
        Dim emailFromName As String = cSet.automationServerEmailUser
        ' The body uses customer.name and _id, so this must run after _CreateContract has set the
        ' new ID.
        Dim emailBod As String =
            "Client: " & customer.name & vbCrLf &
            "Contract ID: " & _id & vbCrLf
        Dim sqlT As String = "
            INSERT INTO AutomationServer_EmailsSent (
                EmailFrom, EmailFromName, EmailTo, EmailSubject, EmailBody, EmailSent)
            VALUES (@emailFrom, @emailFromName, @emailTo, 'New Contract Entry', @emailBody, 0);"
        Dim cmd As New SqlCommand(sqlT, connection, transaction)

        ' The same command runs up to three times, and only emailTo changes between executions.
        With cmd.Parameters
            .AddWithValue("emailFrom", emailFrom)
            .AddWithValue("emailFromName", emailFromName)
            .AddWithValue("emailBody", emailBod)
            .Add(New SqlParameter("emailTo", DbType.String))
        End With

        If contractManagerID > 0 Then
            cmd.Parameters("emailTo").Value = Employee.GetEmailPerId(contractManagerID)
            cmd.ExecuteNonQuery()
        End If
        If soldByID > 0 Then
            cmd.Parameters("emailTo").Value = Employee.GetEmailPerId(soldByID)
            cmd.ExecuteNonQuery()
        End If
        cmd.Parameters("emailTo").Value = My.Settings.emailNewContract
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Shared events let other parts of the program react to contract changes without holding a
    ''' ServiceContract. The Raise helpers are Friend, so only code in this assembly fires them.
    ''' Creation and Update pass the name as "customer name - id": "Lakeside" with 42 gives
    ''' "Lakeside - 42", the same label shape as the lists built above.
    ''' </summary>
    Public Class DataEventing

        Public Delegate Sub CreationEventHandler(id As Integer, name As String, isActive As Boolean)

        ''' <summary>
        ''' A handler attached to a Shared event with AddHandler stays attached for the life of the
        ''' application until it is removed with RemoveHandler.
        ''' </summary>
        Public Shared Event Creation As CreationEventHandler

        Public Delegate Sub DeletionEventHandler(id As Integer)

        Public Shared Event Deletion As DeletionEventHandler

        Public Delegate Sub UpdateEventHandler(id As Integer, name As String, isActive As Boolean)

        Public Shared Event Update As UpdateEventHandler

        Friend Shared Sub RaiseCreationEvent(id As Integer, name As String, isActive As Boolean)
            ' RaiseEvent does nothing when no handler is attached, so raising is harmless when
            ' nobody listens.
            RaiseEvent Creation(id, name & " - " & id, isActive)
        End Sub

        Friend Shared Sub RaiseDeletionEvent(id As Integer)
            ' Deletion carries only the ID, since the row is already gone when it is raised.
            RaiseEvent Deletion(id)
        End Sub

        Friend Shared Sub RaiseUpdateEvent(id As Integer, name As String, isActive As Boolean)
            RaiseEvent Update(id, name & " - " & id, isActive)
        End Sub
    End Class
End Class
