' Maps one row of the Accident table to an object and writes it back. An instance either starts
' blank from the parameterless constructor, which stamps the current user and time as entry and
' edit values, or is filled through _Load by the ID constructor. Save sends an object whose id is
' 0 to Create and any other to Update. Both go through _Save, whose single batch updates the row
' or inserts it when none matched, then stores the resulting ID. Only Create then calls
' _AddIssues, so the automatic missing-report issue is raised at first save and carries the new
' ID. Delete is shared and works by ID without loading an object.
Imports System.Data.SqlClient

Public Class Accident
    ''' <summary>
    ''' Zero until the record has been loaded or saved; only _Load, _Save and Create set it.
    ''' </summary>
    Public ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property
    ''' <summary>
    ''' The entry and edit stamps are read-only here. _Save lets the database set them with
    ''' GETDATE() and does not copy them back, so these values only change when the record is loaded
    ''' again.
    ''' </summary>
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

    Public Property contractID As Integer
    Public Property driverID As Integer
    Public Property driverName As String
    Public Property vehicleID As Integer
    Public Property vehicleDesc As String
    ''' <summary>
    ''' New accidents default to today's date and to being recordable. Because accidentReport
    ''' defaults to False, the first save of an object left at its defaults raises the
    ''' missing-report issue.
    ''' </summary>
    Public Property accidentDate As DateTime = Today
    Public Property cityState As String
    Public Property numberInjured As Integer
    Public Property numberFatal As Integer
    Public Property vehicleTowed As Boolean
    Public Property hazMatRelease As Boolean
    Public Property accidentReport As Boolean
    Public Property recordable As Boolean = True
    Public Property description As String
    Public Property cited As Boolean
    Public Property postAccidentDocumentation As Boolean
    Public Property vehicle2ID As Integer
    Public Property vehicle2Desc As String
    Public Property vehicle3ID As Integer
    Public Property vehicle3Desc As String

    ''' <summary>
    ''' Save routes on 0: an id of 0 goes to Create and any other value to Update.
    ''' </summary>
    Private _id As Integer = 0
    Private _enteredDate As DateTime
    Private _enteredBy As String
    Private _editedDate As DateTime
    Private _editedBy As String

    ' Constructors
    Sub New()
        ' Establish defaults
        Dim currentUser = If(User.current Is Nothing, "", User.current.username)
        Dim now As DateTime = DateAndTime.Now
        _enteredBy = currentUser
        _enteredDate = now
        _editedBy = currentUser
        _editedDate = now
    End Sub

    ''' <summary>
    ''' Loads one accident by ID using only the first row read. An ID with no row throws
    ''' ArgumentOutOfRangeException, so no half-filled object is returned.
    ''' </summary>
    Sub New(accidentId As Integer)
        Dim sql As String = <![CDATA[
            SELECT *
            FROM Accident
            WHERE ID=@accidentId
            ]]>.Value
        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            Dim sqlCommand As New SqlCommand(sql, sqlConnection)
            sqlCommand.Parameters.AddWithValue("@accidentId", accidentId)
            Dim dReader As SqlDataReader = sqlCommand.ExecuteReader()
            If (dReader.Read()) Then
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException("accidentId", "Cannot find specified accident.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Resetting _id makes _Save look for row 0 and insert a new row when none has that ID, even if
    ''' this object was loaded. The issue check runs after _Save so the issue carries the newly
    ''' assigned id.
    ''' </summary>
    Public Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)
        _AddIssues()
    End Sub

    ''' <summary>
    ''' An object with _id 0 is created, which includes the auto issue check; any other object is
    ''' only updated.
    ''' </summary>
    Public Sub Save(modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    ''' <summary>
    ''' Update never raises auto issues, even when recordable or accidentReport changed after
    ''' creation.
    ''' </summary>
    Public Sub Update(modifiedBy As String)
        _Save(modifiedBy)
    End Sub

    ''' <summary>
    ''' Raises an auto issue only for an accident that is recordable but has no accident report. The
    ''' item description is the accident date as M/d/yyyy, then " - ", then the driver name.
    ''' </summary>
    Private Sub _AddIssues()
        If recordable And Not accidentReport Then
            Dim issueDescription As String
            issueDescription = "(AUTO ISSUE) No Police Report for DOT Recordable Accident on: " & accidentDate.Format("M/d/yyyy")

            ' The issue is tied to the contract, the Accident category and this record's id, and
            ' it falls due immediately. Create is used rather than CreateUnique, so no existing
            ' open issue is checked first.
            Dim newIssue = New AutoIssue("No accident report on file") With {
                .contractID = contractID,
                .category = "Accident",
                .itemId = id,
                .itemDesc = accidentDate.Format("M/d/yyyy") & " - " & driverName,
                .dueDate = DateAndTime.Now,
                .description = issueDescription
                }
            newIssue.Create()
        End If
    End Sub

    ''' <summary>
    ''' Reads columns by name. The driver and vehicle IDs, and the columns from Cited on, pass
    ''' through Conversion helpers; the rest are converted implicitly by assignment.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        _id = dReader("ID")
        contractID = dReader("ContractID")
        driverID = Conversion.ToInteger(dReader("DriverID"))
        driverName = dReader("DriverName")
        vehicleID = Conversion.ToInteger(dReader("VehicleID"))
        vehicleDesc = dReader("VehicleDesc")
        accidentDate = dReader("AccidentDate")
        cityState = dReader("CityState")
        numberInjured = dReader("NumberInjured")
        numberFatal = dReader("NumberFatal")
        vehicleTowed = dReader("VehicleTowed")
        hazMatRelease = dReader("HazMatRelease")
        accidentReport = dReader("AccidentReport")
        recordable = dReader("Recordable")
        description = dReader("Description")
        ' The ID constructor does not run the parameterless one, so these reads are the only
        ' source of the stamps for a loaded record.
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
        cited = Conversion.ToBoolean(dReader("Cited"))
        postAccidentDocumentation = Conversion.ToBoolean(dReader("PostAccidentDocumentation"))
        vehicle2ID = Conversion.ToInteger(dReader("Vehicle2ID"))
        vehicle2Desc = Conversion.ToString(dReader("Vehicle2Desc"))
        vehicle3ID = Conversion.ToInteger(dReader("Vehicle3ID"))
        vehicle3Desc = Conversion.ToString(dReader("Vehicle3Desc"))
    End Sub

    Private Sub _Save(modifiedBy As String)
        Dim sql As String = <![CDATA[
            UPDATE Accident
            SET
                ContractID=@contractID,
                DriverID=@driverID,
                DriverName=@driverName,
                VehicleID=@vehicleID,
                VehicleDesc=@vehicleDesc,
                AccidentDate=@accidentDate,
                CityState=@cityState,
                NumberInjured=@numberInjured,
                NumberFatal=@numberFatal,
                VehicleTowed=@vehicleTowed,
                HazMatRelease=@hazMatRelease,
                AccidentReport=@accidentReport,
                Recordable=@recordable,
                Description=@description,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE(),
                Cited=@cited,
                PostAccidentDocumentation=@postAccidentDocumentation,
                Vehicle2ID=@vehicle2ID,
                Vehicle2Desc=@vehicle2Desc,
                Vehicle3ID=@vehicle3ID,
                Vehicle3Desc=@vehicle3Desc
            WHERE
                ID=@accidentId
            ;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @accidentId;
            END

            ELSE BEGIN
                INSERT INTO Accident (
                    ContractID,
                    DriverID,
                    DriverName,
                    VehicleID,
                    VehicleDesc,
                    AccidentDate,
                    CityState,
                    NumberInjured,
                    NumberFatal,
                    VehicleTowed,
                    HazMatRelease,
                    AccidentReport,
                    Recordable,
                    Description,
                    EnteredBy,
                    EnteredDate,
                    EditedBy,
                    EditedDate,
                    Cited,
                    PostAccidentDocumentation,
                    Vehicle2ID,
                    Vehicle2Desc,
                    Vehicle3ID,
                    Vehicle3Desc)
                VALUES (
                    @contractID,
                    @driverID,
                    @driverName,
                    @vehicleID,
                    @vehicleDesc,
                    @accidentDate,
                    @cityState,
                    @numberInjured,
                    @numberFatal,
                    @vehicleTowed,
                    @hazMatRelease,
                    @accidentReport,
                    @recordable,
                    @description,
                    @modifiedBy,
                    GETDATE(),
                    @modifiedBy,
                    GETDATE(),
                    @cited,
                    @postAccidentDocumentation,
                    @vehicle2ID,
                    @vehicle2Desc,
                    @vehicle3ID,
                    @vehicle3Desc)
                ;
                SELECT @@IDENTITY;
            END

            ]]>.Value
        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            Dim sqlCommand As New SqlCommand(sql, sqlConnection)
            With sqlCommand.Parameters
                ' @modifiedBy fills EditedBy on update and both EnteredBy and EditedBy on insert.
                .AddWithValue("@modifiedBy", modifiedBy)
                .AddWithValue("@accidentId", _id)
                .AddWithValue("@contractID", contractID)

                ' The driver and vehicle ID parameters go through AddWithSafeValue rather than
                ' AddWithValue.
                .AddWithSafeValue("@driverID", driverID)
                .AddWithValue("@driverName", driverName)
                .AddWithSafeValue("@vehicleID", vehicleID)
                .AddWithValue("@vehicleDesc", vehicleDesc)
                .AddWithValue("@accidentDate", accidentDate)
                .AddWithValue("@cityState", cityState)
                .AddWithValue("@numberInjured", numberInjured)
                .AddWithValue("@numberFatal", numberFatal)
                .AddWithValue("@vehicleTowed", vehicleTowed)
                .AddWithValue("@hazMatRelease", hazMatRelease)
                .AddWithValue("@accidentReport", accidentReport)
                .AddWithValue("@recordable", recordable)
                .AddWithValue("@description", description)
                .AddWithValue("@cited", cited)
                .AddWithValue("@postAccidentDocumentation", postAccidentDocumentation)
                .AddWithSafeValue("@vehicle2ID", vehicle2ID)
                .AddWithValue("@vehicle2Desc", vehicle2Desc)
                .AddWithSafeValue("@vehicle3ID", vehicle3ID)
                .AddWithValue("@vehicle3Desc", vehicle3Desc)
            End With
            ' The scalar is the existing ID after an update or the new identity after an insert;
            ' assigning it converts it to Integer.
            _id = sqlCommand.ExecuteScalar()
        End Using
    End Sub

    ' // Shared //
    Public Shared Sub Delete(accidentId As Integer)
        ' Deletes directly by ID without loading the record. An ID with no row deletes nothing and
        ' raises no error, and auto issues raised for the accident are not touched here.
        Dim sql As String = "DELETE FROM Accident WHERE ID=@accidentId"
        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            Dim sqlCommand As New SqlCommand(sql, sqlConnection)
            sqlCommand.Parameters.AddWithValue("accidentId", accidentId)
            sqlCommand.ExecuteNonQuery()
        End Using
    End Sub

End Class
