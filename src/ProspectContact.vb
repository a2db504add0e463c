' Models one contact with a prospect and stores it as a row of the ProspectContact table, keyed by
' an ID that is 0 while unsaved. The parameterless constructor fills in working defaults, and the
' ID constructor reads a row through _Load. Save routes to Create or Update; both run _Save's
' update-or-insert batch and store the ID it returns. defaultDescription is read lazily from
' CustomerContactType for the current contactTypeId and cached until the type changes. No change
' events are raised here, and the shared Delete removes a row by ID without a usage check.
Imports System.Data.SqlClient

Public Class ProspectContact

    ReadOnly Property id() As Integer
        Get
            Return _id
        End Get
    End Property
    Private _id As Integer
    ReadOnly Property enteredDate() As DateTime
        Get
            Return _enteredDate
        End Get
    End Property
    Private _enteredDate As DateTime
    ReadOnly Property enteredBy() As String
        Get
            Return _enteredBy
        End Get
    End Property
    Private _enteredBy As String
    ReadOnly Property editedDate() As DateTime
        Get
            Return _editedDate
        End Get
    End Property
    Private _editedDate As DateTime
    ReadOnly Property editedBy() As String
        Get
            Return _editedBy
        End Get
    End Property
    Private _editedBy As String

    Public Property prospectId() As Integer
    Public Property employeeId() As Integer
    Public Property startTime() As DateTime
    Public Property endTime() As DateTime
    Public Property travelTime() As Double
    ''' <summary>
    ''' The setter drops the cached default description so that the next read of defaultDescription
    ''' queries the new type instead of returning the old text.
    ''' </summary>
    Public Property contactTypeId() As Integer
        Get
            Return _contactTypeId
        End Get
        Set
            _defaultDescription = Nothing
            _contactTypeId = value
        End Set
    End Property
    Public Property shortDescription() As String = ""
    Public Property description() As String = ""
    Public Property location() As String = ""
    Public Property status() As String


    ''' <summary>
    ''' Deletes by ID without loading an object first; an ID with no row deletes nothing and raises
    ''' no error.
    ''' </summary>
    Public Shared Sub Delete(ByVal contactId As Integer)
        Dim deleteStmt As String = "DELETE FROM ProspectContact WHERE ID=@contactId"
        Using conn As SqlConnection = New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As SqlCommand = New SqlCommand(deleteStmt, conn)
            cmd.Parameters.AddWithValue("contactId", contactId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Defaults for a new, unsaved contact: the employee is User.current's id, the start is now and
    ''' the end comes 15 minutes later, because the "n" interval of DateAdd counts minutes. For
    ''' example, a start of 10:00 gives an end of 10:15. Status starts as Closed.
    ''' </summary>
    Public Sub New()
        _id = 0
        _contactTypeId = 0
        employeeId = User.current.id
        startTime = Now()
        endTime = DateAdd("n", 15, startTime)
        status = "Closed"
    End Sub

    ''' <summary>
    ''' Reads the row through _Load, or throws ArgumentOutOfRangeException naming contactId when no
    ''' row has that ID.
    ''' </summary>
    Public Sub New(ByVal contactId As Integer)
        _id = 0
        _contactTypeId = 0
        Dim selectStmt As String = "SELECT * FROM ProspectContact WHERE ID=@contactId"
        Using conn As SqlConnection = New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As SqlCommand = New SqlCommand(selectStmt, conn)
            cmd.Parameters.AddWithValue("contactId", contactId)
            Dim contactReader = cmd.ExecuteReader
            If contactReader.Read Then
                _Load(contactReader)
            Else
                Throw New ArgumentOutOfRangeException("contactId", _
                    "Cannot find specified prospect contact.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Clearing _id hands _Save ID 0 instead of any loaded ID, and the ID that _Save returns
    ''' replaces it.
    ''' </summary>
    Public Sub Create(ByVal createdBy As String)
        _id = 0
        _Save(createdBy)
    End Sub

    Public Sub Save(ByVal modifiedBy As String)
        If id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    ''' <summary>
    ''' Passes the caller to _Save as modifiedBy, so that name is recorded in EditedBy.
    ''' </summary>
    Public Sub Update(ByVal createdBy As String)
        _Save(createdBy)
    End Sub


    ''' <summary>
    ''' Sets _contactTypeId directly rather than through the property, leaving the description cache
    ''' untouched. The cache is still Nothing after construction, so the first read of
    ''' defaultDescription queries the loaded type.
    ''' </summary>
    Private Sub _Load(ByVal dReader As SqlDataReader)
        _id = dReader("ID")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")

        prospectId = dReader("ProspectID")
        employeeId = dReader("EmployeeID")
        startTime = dReader("StartTime")
        endTime = dReader("EndTime")
        travelTime = dReader("TravelTime")
        _contactTypeId = dReader("ContactTypeID")
        shortDescription = dReader("ShortDescription")
        description = dReader("Description")
        location = dReader("Location")
        status = dReader("Status")
    End Sub

    ''' <summary>
    ''' Nothing means not yet loaded; the contactTypeId setter resets it to Nothing.
    ''' </summary>
    Private _defaultDescription As String = Nothing
    Public ReadOnly Property defaultDescription As String
        Get
            _LoadDefaultDescription()
            Return _defaultDescription
        End Get
    End Property
    Private _contactTypeId As Integer

    ''' <summary>
    ''' Queries only while the cache is empty, so repeated reads for one type cost a single query.
    ''' If no CustomerContactType row matches, ExecuteScalar returns Nothing, the cache stays empty,
    ''' and the next read queries again.
    ''' </summary>
    Private Sub _LoadDefaultDescription()
        If Me._defaultDescription IsNot Nothing Then
            Return
        End If

        Dim stmt As String = "SELECT Description FROM CustomerContactType WHERE ID=@typeId"
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(stmt, conn)
            cmd.Parameters.AddWithValue("typeId", contactTypeId)
            Me._defaultDescription = cmd.ExecuteScalar()
        End Using
    End Sub


    Private Sub _Save(ByVal modifiedBy As String)
        Dim saveStmt As String = <![CDATA[
            UPDATE ProspectContact
            SET
                ProspectID = @prospectID,
                EmployeeID = @employeeID,
                StartTime = @startTime,
                EndTime = @endTime,
                TravelTime = @travelTime,
                ContactTypeID = @contactTypeID,
                ShortDescription = @shortDescription,
                Description = @description,
                Location = @location,
                Status = @status,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@contactId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @contactId;
            END

            ELSE BEGIN
                INSERT INTO ProspectContact (
                    ProspectID,
                    EmployeeID,
                    StartTime,
                    EndTime,
                    TravelTime,
                    ContactTypeID,
                    ShortDescription,
                    Description,
                    Location,
                    Status,
                    EnteredDate, EnteredBy,
                    EditedDate, EditedBy)
                VALUES (
                    @prospectID,
                    @employeeID,
                    @startTime,
                    @endTime,
                    @travelTime,
                    @contactTypeID,
                    @shortDescription,
                    @description,
                    @location,
                    @status,
                    GETDATE(), @modifiedBy, 
                    GETDATE(), @modifiedBy);
                SELECT @@IDENTITY;
            END
            ]]>.Value
        Using conn As SqlConnection = New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(saveStmt, conn)
            ' Each placeholder in the batch gets a parameter here. AddWithValue infers the SQL
            ' type from each .NET value, for example Double for travelTime and DateTime for the
            ' start and end times.
            With cmd.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("contactId", id)
                .AddWithValue("prospectID", prospectId)
                .AddWithValue("employeeID", employeeId)
                .AddWithValue("startTime", startTime)
                .AddWithValue("endTime", endTime)
                .AddWithValue("travelTime", travelTime)
                .AddWithValue("contactTypeID", contactTypeId)
                .AddWithValue("shortDescription", shortDescription)
                .AddWithValue("description", description)
                .AddWithValue("location", location)
                .AddWithValue("status", status)
            End With
            _id = cmd.ExecuteScalar()
        End Using

    End Sub


End Class
