' Vehicle maps one row of the Vehicle table to an object and writes it back, together with its
' links in VehicleMaintenanceSchedules. A vehicle is either built fresh by the parameterless
' constructor with id 0, or loaded by id through _Load. Save sends id 0 to Create and any other id
' to Update; both run _Save, which upserts the row and rewrites the schedule links in one
' transaction, and then _AddIssues raises automatic issues for missing documents. Update first
' reads a fresh copy from the database so that _LogChangesFrom can record what changed. The
' schedule lists load lazily on first access, using the contractID and id the object holds at that
' moment.
Imports System.Data.SqlClient

Public Class Vehicle
    ' PROPERTIES
    Public ReadOnly Property id As Integer = 0
    ''' <summary>
    ''' The four audit fields are set to the current user and Now by the parameterless constructor,
    ''' or read by _Load; _Save writes EditedDate with GETDATE() on the server and does not read any
    ''' of them back, so after a save they keep their earlier values.
    ''' </summary>
    Public ReadOnly Property enteredDate As DateTime
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As DateTime
    Public ReadOnly Property editedBy As String

    Public Property contractID As Integer
    Public Property unit As String = ""
    Public Property unitYear As String = ""
    Public Property make As String = ""
    Public Property model As String = ""
    Public Property vin As String = ""
    ''' <summary>
    ''' A NaN here is sent as 0 by _Save.
    ''' </summary>
    Public Property gvwr As Double
    ''' <summary>
    ''' paiDue and tagExpiration start as NullDate, and the parameterless constructor replaces them
    ''' with Today unless the company is OBDAVIO.
    ''' </summary>
    Public Property paiDue As DateTime = DateExtensions.NullDate
    Public Property tagNumber As String = ""
    Public Property tagExpiration As DateTime = DateExtensions.NullDate
    Public Property tireSize As String = ""
    Public Property typeID As Integer
    Public Property location As String = ""
    Public Property notInService As Boolean
    Public Property notInServiceDate As DateTime = DateExtensions.NullDate
    Public Property notes As String = ""
    Public Property docPreventativeMaintSchedule As Boolean
    Public Property docVehRegistration As Boolean
    Public Property docPAI As Boolean
    Public Property tankerVExpire As Boolean
    Public Property tankerVExpireDate As DateTime = DateExtensions.NullDate
    Public Property tankerKExpire As Boolean
    Public Property tankerKExpireDate As DateTime = DateExtensions.NullDate
    Public Property tankerIExpire As Boolean
    Public Property tankerIExpireDate As DateTime = DateExtensions.NullDate
    Public Property tankerPExpire As Boolean
    Public Property tankerPExpireDate As DateTime = DateExtensions.NullDate
    Public Property tankerEExpire As Boolean
    Public Property tankerEExpireDate As DateTime = DateExtensions.NullDate
    Public Property docCabCard As Boolean
    ''' <summary>
    ''' Only the exact text "Leased" makes _AddIssues ask for a lease agreement.
    ''' </summary>
    Public Property ownedLeased As String = ""
    Public Property suspended As Boolean
    Public Property suspendedDate As DateTime = DateExtensions.NullDate
    Public Property dedicatedDriverID As Integer
    Public Property makeID As Integer
    Public Property tireSizeID As Integer
    Public Property docLeaseAgreement As Boolean
    Public Property tireSize1 As String = ""
    Public Property tireSize2 As String = ""
    Public Property tireSize3 As String = ""
    Public Property tireSizeMM As Boolean
    Public Property otherDateEnabled As Boolean
    Public Property otherDateDesc As String = ""
    Public Property otherDate As Date = DateExtensions.NullDate

    ''' <summary>
    ''' Stays Nothing until either schedule property is first read, then holds the active schedules
    ''' of the contract as it was at that moment; changing contractID later does not reload it.
    ''' </summary>
    Private _availableMaintenanceSchedules As SortedDictionary(Of Integer, String) = Nothing
    Public ReadOnly Property availableMaintenanceSchedules As SortedDictionary(Of Integer, String)
        Get
            ' A single call fills whichever of the two schedule fields is still Nothing, so
            ' reading either property can load both.
            If _availableMaintenanceSchedules Is Nothing Then _LoadMaintenanceSchedules()
            Return _availableMaintenanceSchedules
        End Get
    End Property

    ''' <summary>
    ''' Nothing until it is read or set. Reading it loads the stored links for the current id, while
    ''' setting it replaces the list without any query.
    ''' </summary>
    Private _selectedMaintenanceScheduleIds As List(Of Integer) = Nothing
    Public Property selectedMaintenanceScheduleIds As List(Of Integer)
        Get
            ' _SaveMaintenanceSchedules reads through this getter, so a list that was never read
            ' or set is first loaded from the stored links.
            If _selectedMaintenanceScheduleIds Is Nothing Then _LoadMaintenanceSchedules()
            Return _selectedMaintenanceScheduleIds
        End Get

        Set(value As List(Of Integer))
            ' The caller's list object itself is kept, so later changes the caller makes to that
            ' list are what gets saved.
            _selectedMaintenanceScheduleIds = value
        End Set
    End Property

    ' STRUCTURES
    Structure UnitVinPair
        Public Property unit As String
        Public Property vin As String
    End Structure

    ' METHODS
    Public Shared Function CountAll() As Integer
        ' Counts every vehicle row, whatever its contract.
        Dim sqlText = "SELECT COUNT(*) FROM Vehicle"
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlCommand(sqlText, connection)
            ' ExecuteScalar returns an Object, which is converted to Integer on return.
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Removes the Vehicle row only; no other table is touched here, and an id with no row deletes
    ''' nothing without raising an error.
    ''' </summary>
    Public Shared Sub Delete(vehicleId As Integer)
        Dim sqlText = "DELETE FROM Vehicle WHERE ID=@vehicleId"
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlCommand(sqlText, connection)
            cmd.Parameters.AddWithValue("vehicleId", vehicleId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns each vehicle of the contract keyed by its ID with its Unit and VIN. A contract with
    ''' no vehicles gives an empty dictionary.
    ''' </summary>
    Public Shared Function ListForContract(contractId As Integer) As Dictionary(Of Integer, UnitVinPair)
        Dim lookup As New Dictionary(Of Integer, UnitVinPair)
        Dim sqlText = <![CDATA[
            SELECT ID, Unit, VIN
            FROM Vehicle
            WHERE ContractID=@contractId
            ORDER BY Unit, ID
            ]]>.Value

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlCommand(sqlText, connection)
            cmd.Parameters.AddWithValue("@contractId", contractId)
            Dim reader = cmd.ExecuteReader
            While reader.Read
                ' Columns are read by position (0 = ID, 1 = Unit, 2 = VIN), so the order of the
                ' SELECT list must stay as it is. IDs are unique, so Add does not meet a duplicate
                ' key.
                lookup.Add(reader(0), New Vehicle.UnitVinPair() With {.unit = reader(1), .vin = reader(2)})
            End While
        End Using

        Return lookup
    End Function

    ' FUNCTIONS
    Public Sub New()
        MyBase.New()

        ' With no logged-in user the audit names are empty strings.
        Dim createdBy = If(Not User.current Is Nothing, User.current.username, "")
        Dim createdDate = Now

        ' defaults
        If Not CompanySettings.LoadCached.isOBDAVIO Then
            paiDue = Today
            tagExpiration = Today
        End If

        ' These audit values are only for the in-memory object. _Save stamps EnteredBy and
        ' EditedBy from its own argument.
        _enteredBy = createdBy
        _enteredDate = createdDate
        _editedBy = createdBy
        _editedDate = createdDate
    End Sub

    ''' <summary>
    ''' Loads one vehicle by primary key. The SELECT leaves out ImageBlob, so _Load must not ask for
    ''' that column.
    ''' </summary>
    Public Sub New(vehicleId As Integer)
        Dim sqlText = <![CDATA[
            SELECT 

                -- everything except ImageBlob
                ID,ContractID,Unit,UnitYear,Make,Model,VIN,GVWR,PAIDue,TagNumber,
                TagExpiration,TireSize,TypeID,Location,NotInService,NotInServiceDate,
                Notes,EnteredBy,EnteredDate,EditedBy,EditedDate,
                DocPreventativeMaintSchedule,DocVehRegistration,DocPAI,TankerVExpire,
                TankerVExpireDate,TankerKExpire,TankerKExpireDate,TankerIExpire,
                TankerIExpireDate,TankerPExpire,TankerPExpireDate,TankerEExpire,
                TankerEExpireDate,DocCabCard,OwnedLeased,Suspended,SuspendedDate,
                DedicatedDriverID,MakeID,TireSizeID,DocLeaseAgreement,TireSize1,
                TireSize2,TireSize3,TireSizeMM, OtherDateEnabled, OtherDateDesc, OtherDate

            FROM Vehicle
            WHERE ID=@vehicleId
            ]]>.Value

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlCommand(sqlText, connection)
            cmd.Parameters.AddWithValue("@vehicleId", vehicleId)

            Dim dReader As SqlDataReader
            dReader = cmd.ExecuteReader
            ' Zero rows means the id does not exist, which is reported as
            ' ArgumentOutOfRangeException on vehicleId.
            If dReader.Read = True Then
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException("vehicleId", "Cannot find specified vehicle.")
            End If
        End Using
    End Sub

    Public Function CopyToContract(contractId As Integer) As Integer
        Dim sqlText = "
            INSERT INTO Vehicle (
                ContractID, Unit, UnitYear, Make, Model, VIN, GVWR, PAIDue, TagNumber, TagExpiration, 
                TireSize, TypeID, Location, NotInService, NotInServiceDate, Notes, ImageBlob, 
                EnteredBy, EnteredDate, EditedBy, EditedDate, DocPreventativeMaintSchedule,
                DocVehRegistration, DocPAI, TankerVExpire, TankerVExpireDate, TankerKExpire, TankerKExpireDate,
                TankerIExpire, TankerIExpireDate,
                TankerPExpire, TankerPExpireDate, TankerEExpire, TankerEExpireDate,
                DocCabCard, OwnedLeased, Suspended, SuspendedDate, DedicatedDriverID, MakeID, TireSizeID,
                DocLeaseAgreement, TireSize1, TireSize2, TireSize3, TireSizeMM, 
                OtherDateEnabled, OtherDateDesc, OtherDate)
            SELECT
                @contractId, Unit, UnitYear, Make, Model, VIN, GVWR, PAIDue, TagNumber, TagExpiration, 
                TireSize, TypeID, Location, NotInService, NotInServiceDate, Notes, ImageBlob, 
                EnteredBy, EnteredDate, EditedBy, EditedDate, DocPreventativeMaintSchedule,
                DocVehRegistration, DocPAI, TankerVExpire, TankerVExpireDate, TankerKExpire, TankerKExpireDate,
                TankerIExpire, TankerIExpireDate,
                TankerPExpire, TankerPExpireDate, TankerEExpire, TankerEExpireDate,
                DocCabCard, OwnedLeased, Suspended, SuspendedDate, DedicatedDriverID, MakeID, TireSizeID,
                DocLeaseAgreement, TireSize1, TireSize2, TireSize3, TireSizeMM, 
                OtherDateEnabled, OtherDateDesc, OtherDate
            FROM Vehicle
            WHERE ID=@vehicleId;
            SELECT @@IDENTITY;
            "

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlCommand(sqlText, connection)
            ' Uses _id, so edits that have not been saved are not part of the copy.
            cmd.Parameters.AddWithValue("vehicleId", _id)
            cmd.Parameters.AddWithValue("contractId", contractId)

            ' The second statement of the batch, SELECT @@IDENTITY, supplies the scalar, which is
            ' converted to Integer.
            Return cmd.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' Forcing _id to 0 makes the UPDATE in _Save match no row unless one has ID 0, so it inserts.
    ''' Calling Create on a loaded vehicle therefore stores it again as a new row with a new id.
    ''' </summary>
    Public Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)
        ' Issues are raised only after _Save has assigned the real id, because each issue stores
        ' that id as its itemId.
        _AddIssues()
    End Sub

    ''' <summary>
    ''' The branch depends only on _id being 0, not on whether a row with that id still exists.
    ''' </summary>
    Public Sub Save(modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(modifiedBy As String)
        ' The old copy, with its schedule links, must be read before _Save overwrites them. This
        ' constructor throws if the row was deleted meanwhile.
        Dim old As New Vehicle(_id)
        ' Reading the property runs the lazy query on old now, before _Save replaces the links.
        ' The copied list is what _LogChangesFrom compares with the current selection.
        old.selectedMaintenanceScheduleIds = New List(Of Integer)(old.selectedMaintenanceScheduleIds)
        _Save(modifiedBy)
        ' Compares against this object's values, which _Save has just written, so the log shows
        ' what the database held before and after.
        _LogChangesFrom(old, modifiedBy)
        _AddIssues()
    End Sub

    ''' <summary>
    ''' Builds one AutoIssue for this vehicle and leaves CreateUnique to decide whether it is
    ''' stored. For unit "T7", vin "XYZ0000123456", unitYear "2018" and make "M", itemDesc becomes
    ''' "T7 | 123456 | 2018 M"; Right returns the whole VIN when it is shorter than six characters.
    ''' The due date is 60 days from the current date and time.
    ''' </summary>
    Private Sub _AddIssue(title As String, description As String)
        Dim issue As New AutoIssue(title) With {
            .contractID = contractID,
            .category = "Vehicle",
            .itemId = id,
            .itemDesc = unit & " | " & Right(vin, 6) & " | " & unitYear & " " & make,
            .dueDate = DateAdd("d", 60, Now()),
            .description = description
        }
        issue.CreateUnique()
    End Sub

    Private Sub _AddIssues()
        ' A suspended or out-of-service vehicle raises no document issues at all.
        If suspended Or notInService Then Exit Sub

        ' Each of the four checks is independent, so one save can raise up to four issues.
        ' docVehRegistration and the tanker flags are not checked here.
        If Not docPreventativeMaintSchedule Then
            _AddIssue("Document:Preventitive Maint Schedule", "(AUTO ISSUE) Document Needed: Maintenance Schedule & Service Records (Previous 12 Months)")
        End If

        If Not docPAI Then
            _AddIssue("Document:PAI", "(AUTO ISSUE) Document Needed: Copy of Annual Inspection.")
        End If

        If Not docCabCard Then
            _AddIssue("Document:Registration/Cab Card", "(AUTO ISSUE) Document Needed: Copy of Tag Registration and/or Cab Card")
        End If

        ' Not binds tighter than And, so this reads (Not docLeaseAgreement) And (ownedLeased =
        ' "Leased").
        If Not docLeaseAgreement And ownedLeased = "Leased" Then
            _AddIssue("Document:Lease Agreement", "(AUTO ISSUE) Documented Needed: Copy of Lease Agreement")
        End If
    End Sub

    ''' <summary>
    ''' Reads columns by name, so every name used here must appear in the SELECT of the loading
    ''' constructor. The first block assigns the reader values directly with implicit conversion,
    ''' and the later columns go through the Conversion helpers.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        _id = dReader("ID")
        contractID = dReader("ContractID")
        unit = dReader("Unit")
        unitYear = dReader("UnitYear")
        make = dReader("Make")
        model = dReader("Model")
        vin = dReader("VIN")
        gvwr = dReader("GVWR")
        paiDue = dReader("PAIDue")
        tagNumber = dReader("TagNumber")
        ' Unlike paiDue just above, tagExpiration goes through Conversion.ToDate.
        tagExpiration = Conversion.ToDate(dReader("TagExpiration"))
        tireSize = dReader("TireSize")
        typeID = dReader("TypeID")
        location = dReader("Location")
        notInService = dReader("NotInService")
        notInServiceDate = dReader("NotInServiceDate")
        notes = dReader("Notes")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
        docPreventativeMaintSchedule = Conversion.ToBoolean(dReader("DocPreventativeMaintSchedule"))
        docVehRegistration = Conversion.ToBoolean(dReader("DocVehRegistration"))
        docPAI = Conversion.ToBoolean(dReader("DocPAI"))
        tankerVExpire = Conversion.ToBoolean(dReader("TankerVExpire"))
        tankerVExpireDate = Conversion.ToDate(dReader("TankerVExpireDate"))
        tankerKExpire = Conversion.ToBoolean(dReader("TankerKExpire"))
        tankerKExpireDate = Conversion.ToDate(dReader("TankerKExpireDate"))
        tankerIExpire = Conversion.ToBoolean(dReader("TankerIExpire"))
        tankerIExpireDate = Conversion.ToDate(dReader("TankerIExpireDate"))
        tankerPExpire = Conversion.ToBoolean(dReader("TankerPExpire"))
        tankerPExpireDate = Conversion.ToDate(dReader("TankerPExpireDate"))
        tankerEExpire = Conversion.ToBoolean(dReader("TankerEExpire"))
        tankerEExpireDate = Conversion.ToDate(dReader("TankerEExpireDate"))
        docCabCard = Conversion.ToBoolean(dReader("DocCabCard"))
        ownedLeased = Conversion.ToString(dReader("OwnedLeased"))
        suspended = Conversion.ToBoolean(dReader("Suspended"))
        suspendedDate = Conversion.ToDate(dReader("SuspendedDate"))
        dedicatedDriverID = Conversion.ToInteger(dReader("DedicatedDriverID"))
        makeID = Conversion.ToInteger(dReader("MakeID"))
        tireSizeID = Conversion.ToInteger(dReader("TireSizeID"))
        docLeaseAgreement = Conversion.ToBoolean(dReader("DocLeaseAgreement"))
        tireSize1 = Conversion.ToString(dReader("TireSize1"))
        tireSize2 = Conversion.ToString(dReader("TireSize2"))
        tireSize3 = Conversion.ToString(dReader("TireSize3"))
        tireSizeMM = Conversion.ToBoolean(dReader("TireSizeMM"))
        otherDateEnabled = Conversion.ToBoolean(dReader("OtherDateEnabled"))
        otherDateDesc = Conversion.ToString(dReader("OtherDateDesc"))
        otherDate = Conversion.ToDate(dReader("OtherDate"))
    End Sub

    ''' <summary>
    ''' Both queries share one connection, and each runs only if its field is still Nothing, so a
    ''' list set by the caller is never overwritten. The selected ids are not filtered against the
    ''' available ones, so the selection can contain ids of inactive schedules or of schedules from
    ''' another contract.
    ''' </summary>
    Private Sub _LoadMaintenanceSchedules()
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()

            If _availableMaintenanceSchedules Is Nothing Then
                _availableMaintenanceSchedules = New SortedDictionary(Of Integer, String)
                ' Only schedules flagged isActive=1 for this vehicle's current contractID are
                ' offered.
                Dim cmd As New SqlClient.SqlCommand("SELECT id, label FROM MaintenanceSchedules WHERE contractId=@contractId AND isActive=1", connection)
                cmd.Parameters.AddWithValue("contractId", contractID)

                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ' SortedDictionary keeps the entries ordered by schedule id.
                        _availableMaintenanceSchedules.Add(dr(0), dr(1))
                    End While
                End Using
            End If

            If _selectedMaintenanceScheduleIds Is Nothing Then
                _selectedMaintenanceScheduleIds = New List(Of Integer)
                Dim cmd As New SqlClient.SqlCommand("SELECT scheduleId FROM VehicleMaintenanceSchedules WHERE vehicleId=@vehicleId", connection)
                ' For an unsaved vehicle the id is 0, so only links stored under vehicleId 0 would
                ' be found.
                cmd.Parameters.AddWithValue("vehicleId", id)

                Using dr = cmd.ExecuteReader
                    While dr.Read
                        _selectedMaintenanceScheduleIds.Add(dr(0))
                    End While
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Passes each pair to EditLogger, which is disposed at End Using. Only the fields listed here
    ''' are compared, so edits to unit, VIN, make, model, notes, tag number, tire sizes or
    ''' other-date text are not logged.
    ''' </summary>
    Private Sub _LogChangesFrom(old As Vehicle, modifiedBy As String)
        Using changes As New EditLogger(Me, modifiedBy)
            With changes
                .LogIfChanged("PAI Due", old.paiDue, paiDue)
                .LogIfChanged("Tag Expire", old.tagExpiration, tagExpiration)
                .LogIfChanged("Location", old.location, location)
                .LogIfChanged("Out of Service", old.notInService, notInService)
                .LogIfChanged("Out Of Service", old.notInServiceDate, notInServiceDate)
                .LogIfChanged("Preventative Maint Records", old.docPreventativeMaintSchedule, docPreventativeMaintSchedule)
                .LogIfChanged("Veh Registration", old.docVehRegistration, docVehRegistration)
                .LogIfChanged("PAI", old.docPAI, docPAI)
                .LogIfChanged("V - External Visual (1 Year) Due:", old.tankerVExpire, tankerVExpire)
                .LogIfChanged("Tanker V", old.tankerVExpireDate, tankerVExpireDate)
                .LogIfChanged("K - Leakage (1 Year) Due:", old.tankerKExpire, tankerKExpire)
                .LogIfChanged("Tanker K", old.tankerKExpireDate, tankerKExpireDate)
                .LogIfChanged("I - Internal Visual (5 Year) Due:", old.tankerIExpire, tankerIExpire)
                .LogIfChanged("Tanker I", old.tankerIExpireDate, tankerIExpireDate)
                .LogIfChanged("P - Pressure (5 Year) Due:", old.tankerPExpire, tankerPExpire)
                .LogIfChanged("Tanker P", old.tankerPExpireDate, tankerPExpireDate)
                .LogIfChanged("Emergency Exit Equip (90 Days) Due:", old.tankerEExpire, tankerEExpire)
                .LogIfChanged("Tanker E", old.tankerEExpireDate, tankerEExpireDate)
                .LogIfChanged("Registration/Cab Card Document", old.docCabCard, docCabCard)
                .LogIfChanged("Suspended", old.suspended, suspended)
                .LogIfChanged("Suspended", old.suspendedDate, suspendedDate)
                .LogIfChanged("Dedicated Driver", old.dedicatedDriverID, dedicatedDriverID)
                .LogIfChanged("Lease Agreement", old.docLeaseAgreement, docLeaseAgreement)
                .LogIfChanged("Other Date Enabled", old.otherDateEnabled, otherDateEnabled)
                ' old holds the copy made in Update, and the current side holds the selection that
                ' _Save has just written.
                .LogIfChanged("Maintenance Schedule", old.selectedMaintenanceScheduleIds, selectedMaintenanceScheduleIds)
            End With
        End Using
    End Sub

    Private Sub _Save(modifiedBy As String)
        Dim sqlText = <![CDATA[
            UPDATE Vehicle
            SET
                ContractID=@contractID,
                Unit=@unit,
                UnitYear=@unitYear,
                Make=@make,
                Model=@model,
                VIN=@VIN,
                GVWR=@GVWR,
                PAIDue=@PAIDue,
                TagNumber=@tagNumber,
                TagExpiration=@tagExpiration,
                TireSize=@tireSize,
                TypeID=@typeID,
                Location=@location,
                NotInService=@notInService,
                NotInServiceDate=@notInServiceDate,
                Notes=@notes,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE(),
                DocPreventativeMaintSchedule=@docPreventativeMaintSchedule,
                DocVehRegistration=@docVehRegistration,
                DocPAI=@docPAI,
                TankerVExpire=@tankerVExpire,
                TankerVExpireDate=@tankerVExpireDate,
                TankerKExpire=@tankerKExpire,
                TankerKExpireDate=@tankerKExpireDate,
                TankerIExpire=@tankerIExpire,
                TankerIExpireDate=@tankerIExpireDate,
                TankerPExpire=@tankerPExpire,
                TankerPExpireDate=@tankerPExpireDate,
                TankerEExpire=@tankerEExpire,
                TankerEExpireDate=@tankerEExpireDate,
                DocCabCard=@docCabCard,
                OwnedLeased=@ownedLeased,
                Suspended=@suspended,
                SuspendedDate=@suspendedDate,
                DedicatedDriverID=@dedicatedDriverID,
                MakeID=@makeID,
                TireSizeID=@tireSizeID,
                DocLeaseAgreement=@docLeaseAgreement,
                TireSize1=@tireSize1,
                TireSize2=@tireSize2,
                TireSize3=@tireSize3,
                TireSizeMM=@tireSizeMM,
                OtherDateEnabled=@OtherDateEnabled, OtherDateDesc=@OtherDateDesc, OtherDate=@OtherDate
            WHERE
                ID=@vehicleId
            ;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @vehicleId;
            END

            ELSE BEGIN
                INSERT INTO Vehicle (
                    ContractID,
                    Unit,
                    UnitYear,
                    Make,
                    Model,
                    VIN,
                    GVWR,
                    PAIDue,
                    TagNumber,
                    TagExpiration,
                    TireSize,
                    TypeID,
                    Location,
                    NotInService,
                    NotInServiceDate,
                    Notes,
                    EnteredBy,
                    EnteredDate,
                    EditedBy,
                    EditedDate,
                    DocPreventativeMaintSchedule,
                    DocVehRegistration,
                    DocPAI,
                    TankerVExpire,
                    TankerVExpireDate,
                    TankerKExpire,
                    TankerKExpireDate,
                    TankerIExpire,
                    TankerIExpireDate,
                    TankerPExpire,
                    TankerPExpireDate,
                    TankerEExpire,
                    TankerEExpireDate,
                    DocCabCard,
                    OwnedLeased,
                    Suspended,
                    SuspendedDate,
                    DedicatedDriverID,
                    MakeID,
                    TireSizeID,
                    DocLeaseAgreement,
                    TireSize1,
                    TireSize2,
                    TireSize3,
                    TireSizeMM,
                    OtherDateEnabled, OtherDateDesc, OtherDate)
                VALUES (
                    @contractID,
                    @unit,
                    @unitYear,
                    @make,
                    @model,
                    @VIN,
                    @GVWR,
                    @PAIDue,
                    @tagNumber,
                    @tagExpiration,
                    @tireSize,
                    @typeID,
                    @location,
                    @notInService,
                    @notInServiceDate,
                    @notes,
                    @modifiedBy,
                    GETDATE(),
                    @modifiedBy,
                    GETDATE(),
                    @docPreventativeMaintSchedule,
                    @docVehRegistration,
                    @docPAI,
                    @tankerVExpire,
                    @tankerVExpireDate,
                    @tankerKExpire,
                    @tankerKExpireDate,
                    @tankerIExpire,
                    @tankerIExpireDate,
                    @tankerPExpire,
                    @tankerPExpireDate,
                    @tankerEExpire,
                    @tankerEExpireDate,
                    @docCabCard,
                    @ownedLeased,
                    @suspended,
                    @suspendedDate,
                    @dedicatedDriverID,
                    @makeID,
                    @tireSizeID,
                    @docLeaseAgreement,
                    @tireSize1,
                    @tireSize2,
                    @tireSize3,
                    @tireSizeMM,
                    @OtherDateEnabled, @OtherDateDesc, @OtherDate)
                ;
                SELECT @@IDENTITY;
            END
            ]]>.Value

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()

            ' The row and its schedule links share this transaction. If _SaveMaintenanceSchedules
            ' throws, Commit is never reached and disposing the uncommitted transaction rolls the
            ' whole save back.
            Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction
                Dim cmd As New SqlClient.SqlCommand(sqlText, connection, transaction)

                With cmd.Parameters
                    .AddWithValue("@modifiedBy", modifiedBy)
                    .AddWithValue("@vehicleId", _id)
                    .AddWithValue("@contractID", contractID)
                    .AddWithValue("@unit", unit)
                    .AddWithValue("@unitYear", unitYear)
                    .AddWithValue("@make", make)
                    .AddWithValue("@model", model)
                    .AddWithValue("@VIN", vin)
                    ' SQL Server cannot store NaN in a float column, so NaN is written as 0.
                    .AddWithValue("@GVWR", If(Double.IsNaN(gvwr), 0, gvwr))
                    .AddWithValue("@PAIDue", paiDue)
                    .AddWithValue("@tagNumber", tagNumber)
                    .AddWithValue("@tagExpiration", tagExpiration)
                    .AddWithValue("@tireSize", tireSize)
                    .AddWithValue("@typeID", typeID)
                    .AddWithValue("@location", location)
                    .AddWithValue("@notInService", notInService)
                    .AddWithValue("@notInServiceDate", notInServiceDate)
                    .AddWithValue("@notes", notes)
                    .AddWithValue("@docPreventativeMaintSchedule", docPreventativeMaintSchedule)
                    .AddWithValue("@docVehRegistration", docVehRegistration)
                    .AddWithValue("@docPAI", docPAI)
                    .AddWithValue("@tankerVExpire", tankerVExpire)
                    .AddWithValue("@tankerVExpireDate", tankerVExpireDate)
                    .AddWithValue("@tankerKExpire", tankerKExpire)
                    .AddWithValue("@tankerKExpireDate", tankerKExpireDate)
                    .AddWithValue("@tankerIExpire", tankerIExpire)
                    .AddWithValue("@tankerIExpireDate", tankerIExpireDate)
                    .AddWithValue("@tankerPExpire", tankerPExpire)
                    .AddWithValue("@tankerPExpireDate", tankerPExpireDate)
                    .AddWithValue("@tankerEExpire", tankerEExpire)
                    .AddWithValue("@tankerEExpireDate", tankerEExpireDate)
                    .AddWithValue("@docCabCard", docCabCard)
                    .AddWithValue("@ownedLeased", ownedLeased)
                    .AddWithValue("@suspended", suspended)
                    .AddWithValue("@suspendedDate", suspendedDate)
                    .AddWithSafeValue("@dedicatedDriverID", dedicatedDriverID)
                    .AddWithSafeValue("@makeID", makeID)
                    .AddWithSafeValue("@tireSizeID", tireSizeID)
                    .AddWithValue("@docLeaseAgreement", docLeaseAgreement)
                    .AddWithValue("@tireSize1", tireSize1)
                    .AddWithValue("@tireSize2", tireSize2)
                    .AddWithValue("@tireSize3", tireSize3)
                    .AddWithValue("@tireSizeMM", tireSizeMM)
                    ' These three parameter names have no "@"; SqlClient still binds them to
                    ' @OtherDateEnabled, @OtherDateDesc and @OtherDate in the batch.
                    .AddWithValue("OtherDateEnabled", otherDateEnabled)
                    .AddWithValue("OtherDateDesc", otherDateDesc)
                    .AddWithValue("OtherDate", otherDate)
                End With
                ' The scalar is the existing id after an update or the new identity after an
                ' insert. It is stored before the links are saved because
                ' _SaveMaintenanceSchedules keys them by id.
                _id = cmd.ExecuteScalar

                ' save maintenance schedules
                _SaveMaintenanceSchedules(connection, transaction)

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the vehicle's links with selectedMaintenanceScheduleIds inside the caller's
    ''' transaction. Every stored link is deleted first, then one row is inserted per list entry, so
    ''' an entry listed twice is inserted twice.
    ''' </summary>
    Private Sub _SaveMaintenanceSchedules(connection As SqlConnection, transaction As SqlTransaction)
        ' A single command is reused for the delete and every insert. scheduleId starts as a
        ' placeholder 0 and is overwritten before each insert.
        Dim cmd As New SqlCommand("", connection, transaction)
        cmd.Parameters.AddWithValue("vehicleId", id)
        cmd.Parameters.AddWithValue("scheduleId", 0)

        ' NOTE: This is not particularly performant. But I don't care. Simplistic code is better than clever code.
        cmd.CommandText = "DELETE FROM VehicleMaintenanceSchedules WHERE vehicleId=@vehicleId"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "INSERT INTO VehicleMaintenanceSchedules (vehicleId, scheduleId) 
            VALUES (@vehicleId, @scheduleId)"
        ' An empty list leaves the vehicle with no links after the delete above.
        For Each schedule In selectedMaintenanceScheduleIds
            cmd.Parameters("scheduleId").Value = schedule
            cmd.ExecuteNonQuery()
        Next
    End Sub
End Class
