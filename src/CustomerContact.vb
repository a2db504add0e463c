' Reads, saves and deletes rows in CustomerContact, and derives two facts from the contact's
' contract: whether its customer's client type is named "Hourly As Needed", and a mileage task to
' bill. The contactId constructor loads one row through _Load. Save updates when id is above 0 and
' otherwise inserts, storing the returned ID. isHourly runs its query once per instance through
' _LoadHourly and caches the answer in _isHourly. GenerateAutobillMileage builds an unsaved
' CustomerContactTask from contract and contact-type data.
Imports System.Data.SqlClient

Public Class CustomerContact


    ''' <summary>
    ''' Shared, so a contact can be removed by ID without loading it. No usage check is made and no
    ''' event is raised.
    ''' </summary>
    Public Shared Sub Delete(contactId As Integer)
        Dim sql As String = "DELETE FROM CustomerContact WHERE ID=@contactId"
        Using db As New SqlClient.SqlConnection(Database.ConnectionString)
            db.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, db)
            cmd.Parameters.AddWithValue("contactId", contactId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


#Region "PROPERTIES"
    ''' <summary>
    ''' 0 until Save stores the ID returned by the database.
    ''' </summary>
    Public ReadOnly Property id As Integer

    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String

    ''' <summary>
    ''' FK to the database record for the contract that this contact is for
    ''' </summary>
    Public Property contractID As Integer

    Public Property employeeID As Integer
    Public Property startTime As Date
    Public Property endTime As Date
    Public Property travelTime As Double

    ''' <summary>
    ''' Gets or sets the customer contact type.
    ''' </summary>
    Public Property contactTypeID As Integer
    Public Property shortDescription As String
    Public Property description As String
    Public Property location As String

    ''' <summary>
    ''' Describes whether this contact needs to have a detailed task list billed out on the next
    ''' invoicing round. Must be "Closed", "Open" can be used if the further tasks will be added
    ''' at a later date.
    ''' </summary>
    Public Property status As String

    ''' <summary>
    ''' Indicates whether the customer contact relates to a client of type "Hourly As Needed";
    ''' these clients have tasks that are units of time and any contact time is billed out against
    ''' the units of time purchased in the active contract.
    ''' </summary>
    Public ReadOnly Property isHourly As Boolean
        Get
            ' The first read queries the database, and later reads return the cached value. That
            ' value is not recomputed if contractID changes afterwards.
            _LoadHourly()
            Return _isHourly.Value
        End Get
    End Property
    ''' <summary>
    ''' Nothing means not yet looked up. This distinguishes "not queried" from a real False.
    ''' </summary>
    Private _isHourly As Boolean?
#End Region

    Public Sub New()
        _id = 0
        startTime = Now()
        ' The "n" interval is minutes, so a contact created at 9:00 defaults to ending at 9:15.
        endTime = DateAdd("n", 15, startTime)
        status = "Closed"
    End Sub

    Public Sub New(contactId As Integer)
        ' _id stays 0 unless a row is found. A missing ID raises ArgumentOutOfRangeException.
        _id = 0

        Dim sql As String = <sql>
            SELECT *
            FROM CustomerContact
            WHERE ID=@contactId
            </sql>.Value
        Using db As New SqlConnection(Database.ConnectionString)
            db.Open()
            Dim cmd As New SqlCommand(sql, db)
            cmd.Parameters.AddWithValue("@contactId", contactId)
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            If dr.Read() Then
                _Load(dr)
            Else
                Throw New ArgumentOutOfRangeException("contactId", "Cannot find specified client contact.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Create a mileage contact task appropriately linking the estimated per-diem task (daily kms) to the
    ''' there and back daily travel amount and calculating the daily travel needs based on the current
    ''' kms associated with the contract.
    ''' </summary>
    Public Function GenerateAutobillMileage() As CustomerContactTask
        Dim ct As CustomerContactTask = Nothing
        ' A row comes back only when all of the following hold: the contract exists and has
        ' ProjectedMileage; the contact type has a MileageTaskTypeId whose task type has a
        ' BillableAmount; and the contract has a checked service item flagged BillableMileageItem.
        ' The IS NULL filters make the LEFT JOINs behave like inner joins.
        Dim sql As String = "
            SELECT SC.ProjectedMileage, ContactType.MileageTaskTypeId, TaskType.BillableAmount
            FROM ServiceContract SC
            LEFT JOIN CustomerContactType ContactType ON ContactType.ID = @contactTypeID
            LEFT JOIN ContactTaskType TaskType ON TaskType.ID = ContactType.MileageTaskTypeId
            WHERE SC.ID=@contractId
                AND NOT ProjectedMileage IS NULL AND NOT MileageTaskTypeId IS NULL AND NOT BillableAmount IS NULL
                AND @contractid IN (SELECT ServiceContractID FROM ContractServiceMap LEFT JOIN ContractServiceItems 
					ON ContractServiceMap.ServiceItemID=ContractServiceItems.ID WHERE ContractServiceItems.BillableMileageItem=1 AND ContractServiceMap.Checked=1)"
        Using db As New SqlConnection(Database.ConnectionString)
            db.Open()
            Dim cmd As New SqlCommand(sql, db)
            cmd.Parameters.AddWithValue("contractId", contractID)
            cmd.Parameters.AddWithValue("contactTypeID", contactTypeID)
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            ' With no qualifying row, the function returns Nothing and the caller gets no mileage
            ' task.
            If dr.Read() AndAlso Not TypeOf dr("ProjectedMileage") Is DBNull Then
                ct = New CustomerContactTask
                With ct
                    ' The task links to the current _id, so on a contact that has not been saved
                    ' it carries 0. Save the contact first to get a real link.
                    .ContactID = _id

                    .TaskID = dr("MileageTaskTypeId")
                    ' Qty is the contract's projected distance, and Price is the mileage task
                    ' type's per-unit amount. The task is marked Complete from the start.
                    .Qty = dr("ProjectedMileage")
                    .Price = dr("BillableAmount")
                    .Complete = True
                End With
            End If
        End Using
        Return ct
    End Function

    Public Sub Save()
        Using db As New SqlConnection(Database.ConnectionString)
            db.Open()
            ' id above 0 selects the UPDATE, which returns the same ID. Otherwise the INSERT
            ' stamps both entered and edited fields with the current user and GETDATE(), then
            ' returns @@IDENTITY.
            Dim sql As String =
                If(id > 0, <sql>
                    UPDATE CustomerContact SET ContractID=@contractId, EditedBy=@username, EditedDate=GETDATE(),
                        EmployeeID=@employeeId, StartTime=@startTime, EndTime=@endTime, TravelTime=@travelTime,
                        ContactTypeID=@contactTypeId, ShortDescription=@shortDescription, Description=@description,
                        Location=@location, Status=@status
                    WHERE ID=@contactId;
                    SELECT @contactId
                </sql>.Value,
                <sql>
                    INSERT INTO CustomerContact (ContractID,EditedBy,EditedDate,EnteredBy,EnteredDate,
                        EmployeeID,StartTime,EndTime,TravelTime,ContactTypeID,ShortDescription,Description,
                        Location,Status)
                    VALUES (@contractId, @username, GETDATE(), @username, GETDATE(), @employeeId, @startTime,
                        @endTime, @travelTime, @contactTypeId, @shortDescription, @description, @location,
                        @status);
                    SELECT @@IDENTITY;
                </sql>.Value)
            Dim cmd As New SqlCommand(sql, db)
            cmd.Parameters.AddWithValue("contractId", contractID)
            ' The audit user always comes from User.current, not from a caller-supplied name as in
            ' CustomerClientType.
            cmd.Parameters.AddWithValue("username", User.current.username)
            cmd.Parameters.AddWithValue("employeeId", employeeID)
            cmd.Parameters.AddWithValue("startTime", startTime)
            cmd.Parameters.AddWithValue("endTime", endTime)
            cmd.Parameters.AddWithValue("travelTime", travelTime)
            cmd.Parameters.AddWithValue("contactTypeId", contactTypeID)
            cmd.Parameters.AddWithValue("shortDescription", shortDescription)
            cmd.Parameters.AddWithValue("description", description)
            cmd.Parameters.AddWithValue("location", location)
            cmd.Parameters.AddWithValue("status", status)
            ' Every parameter is added for both statements. The INSERT simply does not use
            ' contactId.
            cmd.Parameters.AddWithValue("contactId", id)
            _id = cmd.ExecuteScalar()
        End Using
    End Sub

    Private Sub _Load(dReader As SqlDataReader)
        ' Read-only properties are filled through their backing fields, which only code inside the
        ' class can set.
        _id = dReader("ID")
        contractID = dReader("ContractID")
        employeeID = dReader("EmployeeID")
        startTime = dReader("StartTime")
        endTime = dReader("EndTime")
        travelTime = dReader("TravelTime")
        contactTypeID = dReader("ContactTypeID")
        shortDescription = dReader("ShortDescription")
        description = dReader("Description")
        location = dReader("Location")
        status = dReader("Status")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub

    Private Sub _LoadHourly()
        ' A stored value, True or False, skips the query, so each instance queries at most once.
        If _isHourly.HasValue Then Exit Sub
        Using db As New SqlClient.SqlConnection(Database.ConnectionString)
            db.Open()
            ' The query counts client types named 'Hourly As Needed' reached through contract,
            ' then customer, then client type. A contract with no customer or a differently named
            ' type counts 0 and gives False.
            Dim cmd As New SqlCommand("SELECT COUNT(cct.ID) FROM ServiceContract sc 
                LEFT JOIN Customer cust ON cust.Id=sc.customerId
                LEFT JOIN CustomerclientType cct ON cct.Id=cust.ClientTypeId
                WHERE cct.Name='Hourly As Needed' AND sc.Id=@contractId", db)
            cmd.Parameters.AddWithValue("contractId", contractID)
            _isHourly = (cmd.ExecuteScalar() > 0)
        End Using
    End Sub

End Class
