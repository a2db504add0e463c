' Stores a roadside inspection record in the RoadsideInspection table and raises follow-up issues
' from its flags. An instance is either new (id 0, with audit fields taken from the current user
' and clock) or loaded by ID from a reader that fills every property. Save sends id 0 to Create
' and any other id to Update. Both run one SQL batch that updates the row by ID, or inserts a row
' when none matches, and then keep the returned ID before issues are generated, so each issue
' points at the saved row. Delete needs only an ID, not an instance.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Public Class RoadsideInspection
    Public Property contractID As Integer
    ''' <summary>
    ''' Today carries no time part, so a new inspection starts at midnight of the current day.
    ''' </summary>
    Public Property inspectionDate As Date = Today
    Public Property driverID As Integer
    Public Property driverName As String
    Public Property vehicle1ID As Integer
    Public Property vehicle1Desc As String = ""
    Public Property vehicle2ID As Integer
    Public Property vehicle2Desc As String = ""
    Public Property vehicle3ID As Integer
    Public Property vehicle3Desc As String = ""
    Public Property haveCopy As Boolean
    Public Property inspectionDesc As String = ""
    Public Property levelOfInspection As String = ""
    Public Property jurisdiction As String = ""
    Public Property noViolations As Boolean
    Public Property evidenceOfRepair As Boolean
    Public Property violationDiscovered As Boolean

    ''' <summary>
    ''' Removes the row by ID without checking that a row matched, so deleting a missing ID does
    ''' nothing.
    ''' </summary>
    Public Shared Sub Delete(inspectionId As Integer)
        Dim sql = "DELETE FROM RoadsideInspection WHERE ID=@inspectionId"
        Using connection = New SqlConnection(Database.ConnectionString)
            connection.Open()
            With New SqlCommand(sql, connection)
                .Parameters.AddWithValue("inspectionId", inspectionId)
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' An id of 0 marks the record as unsaved, which sends Save to Create. With no current user,
    ''' both audit names are empty. One Now value is used for both dates, so entered and edited
    ''' times start equal. These audit values stay in memory only, because _Save writes its own name
    ''' and server time and never reads them back.
    ''' </summary>
    Public Sub New()
        _id = 0
        Dim currentUsername = If(User.current Is Nothing, "", User.current.username)
        Dim rightNow = Now
        _enteredBy = currentUsername
        _enteredDate = rightNow
        _editedBy = currentUsername
        _editedDate = rightNow
    End Sub

    ''' <summary>
    ''' Throws ArgumentOutOfRangeException when no row has the given ID, so a caller never gets a
    ''' half-filled instance.
    ''' </summary>
    Public Sub New(inspectionId As Integer)
        _id = 0
        Dim sql = <![CDATA[
            SELECT *
            FROM RoadsideInspection
            WHERE ID=@inspectionId
            ]]>.Value()
        Using connection = New SqlConnection(Database.ConnectionString)
            connection.Open()
            With New SqlCommand(sql, connection)
                .Parameters.AddWithValue("@inspectionId", inspectionId)
                Dim dReader = .ExecuteReader
                If dReader.Read Then
                    _Load(dReader)
                Else
                    Throw New ArgumentOutOfRangeException("inspectionId", "Cannot find specified roadside inspection.")
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Resetting _id to 0 makes the batch's UPDATE match nothing (unless a row with ID 0 exists),
    ''' so it falls through to INSERT. Issues are added only after _Save has set the new id.
    ''' </summary>
    Public Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)
        _AddIssues()
    End Sub

    Public Sub Save(modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    ''' <summary>
    ''' If the row was deleted since loading, the batch inserts a new row, and _id takes the new
    ''' identity.
    ''' </summary>
    Public Sub Update(modifiedBy As String)
        _Save(modifiedBy)
        _AddIssues()
    End Sub

    ''' <summary>
    ''' itemId comes from id, so this must run after _Save has set _id. The due date is 60 days
    ''' after the moment of saving. itemDesc formats the date with CStr, which follows the current
    ''' culture, unlike the fixed M/d/yyyy format in the descriptions.
    ''' </summary>
    Private Sub _AddIssue(title As String, description As String)
        Dim issue = New AutoIssue(title) With {
            .contractID = contractID,
            .category = "Roadside Inspection",
            .itemId = id,
            .itemDesc = CStr(inspectionDate) & " - " & driverName,
            .dueDate = DateAdd("d", 60, Now),
            .description = description
        }
        issue.CreateUnique()
    End Sub

    ''' <summary>
    ''' The two checks are independent, so one save can raise both issues. For example, haveCopy
    ''' False, violationDiscovered True and evidenceOfRepair False give two AutoIssues. noViolations
    ''' is not checked here.
    ''' </summary>
    Private Sub _AddIssues()
        If haveCopy = False Then
            _AddIssue("No Copy of Roadside Inspection", "(AUTO ISSUE) No copy of Roadside Inspection - " & inspectionDate.Format("M/d/yyyy"))
        End If
        ' An issue is raised only for a discovered violation with no repair evidence. A violation
        ' with evidenceOfRepair True raises none.
        If violationDiscovered = True And evidenceOfRepair = False Then
            _AddIssue("No Evidence of Corrective Action",
                      "(AUTO ISSUE) No evidence of corrective action - " & inspectionDate.Format("M/d/yyyy"))
        End If
    End Sub

    ''' <summary>
    ''' ID, ContractID, the dates, DriverID, DriverName, the vehicle descriptions, HaveCopy and the
    ''' audit columns go through CInt, CStr, CDate or CBool, which throw on DBNull. The vehicle IDs
    ''' and the last five columns go through the Conversion helpers instead.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        _id = CInt(dReader("ID"))
        contractID = CInt(dReader("ContractID"))
        inspectionDate = CDate(dReader("InspectionDate"))
        driverID = CInt(dReader("DriverID"))
        driverName = CStr(dReader("DriverName"))
        vehicle1ID = Conversion.ToInteger(dReader("Vehicle1ID"))
        vehicle1Desc = CStr(dReader("Vehicle1Desc"))
        vehicle2ID = Conversion.ToInteger(dReader("Vehicle2ID"))
        vehicle2Desc = CStr(dReader("Vehicle2Desc"))
        vehicle3ID = Conversion.ToInteger(dReader("Vehicle3ID"))
        vehicle3Desc = CStr(dReader("Vehicle3Desc"))
        haveCopy = CBool(dReader("HaveCopy"))
        inspectionDesc = CStr(dReader("InspectionDesc"))
        _enteredBy = CStr(dReader("EnteredBy"))
        _enteredDate = CDate(dReader("EnteredDate"))
        _editedBy = CStr(dReader("EditedBy"))
        _editedDate = CDate(dReader("EditedDate"))
        levelOfInspection = Conversion.ToString(dReader("LevelOfInspection"))
        jurisdiction = Conversion.ToString(dReader("Jurisdiction"))
        noViolations = Conversion.ToBoolean(dReader("NoViolations"))
        evidenceOfRepair = Conversion.ToBoolean(dReader("EvidenceOfRepair"))
        violationDiscovered = Conversion.ToBoolean(dReader("ViolationDiscovered"))
    End Sub

    Private Sub _Save(modifiedBy As String)
        ' The UPDATE runs first. If it touched a row, the batch returns the same ID. Otherwise it
        ' inserts, setting EnteredBy and EditedBy both to modifiedBy and both dates to the
        ' server's GETDATE(), and returns @@IDENTITY. Either way ExecuteScalar gets one value.
        Dim sql = <![CDATA[

            UPDATE RoadsideInspection
            SET
                ContractID=@contractID,
                InspectionDate=@inspectionDate,
                DriverID=@driverID,
                DriverName=@driverName,
                Vehicle1ID=@vehicle1ID,
                Vehicle1Desc=@vehicle1Desc,
                Vehicle2ID=@vehicle2ID,
                Vehicle2Desc=@vehicle2Desc,
                Vehicle3ID=@vehicle3ID,
                Vehicle3Desc=@vehicle3Desc,
                HaveCopy=@haveCopy,
                InspectionDesc=@inspectionDesc,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE(),
                LevelOfInspection=@levelOfInspection,
                Jurisdiction=@jurisdiction,
                NoViolations=@noViolations,
                EvidenceOfRepair=@evidenceOfRepair,
                ViolationDiscovered=@violationDiscovered
            WHERE ID=@inspectionId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @inspectionId;
            END

            ELSE BEGIN
                INSERT INTO RoadsideInspection (
                    ContractID,
                    InspectionDate,
                    DriverID,
                    DriverName,
                    Vehicle1ID,
                    Vehicle1Desc,
                    Vehicle2ID,
                    Vehicle2Desc,
                    Vehicle3ID,
                    Vehicle3Desc,
                    HaveCopy,
                    InspectionDesc,
                    EnteredBy,
                    EnteredDate,
                    EditedBy,
                    EditedDate,
                    LevelOfInspection,
                    Jurisdiction,
                    NoViolations,
                    EvidenceOfRepair,
                    ViolationDiscovered)
                VALUES (
                    @contractID,
                    @inspectionDate,
                    @driverID,
                    @driverName,
                    @vehicle1ID,
                    @vehicle1Desc,
                    @vehicle2ID,
                    @vehicle2Desc,
                    @vehicle3ID,
                    @vehicle3Desc,
                    @haveCopy,
                    @inspectionDesc,
                    @modifiedBy,
                    GETDATE(),
                    @modifiedBy,
                    GETDATE(),
                    @levelOfInspection,
                    @jurisdiction,
                    @noViolations,
                    @evidenceOfRepair,
                    @violationDiscovered);
                SELECT @@IDENTITY;
            END

            ]]>.Value()
        Using connection = New SqlConnection(Database.ConnectionString)
            connection.Open()
            With New SqlCommand(sql, connection)
                With .Parameters
                    .AddWithValue("modifiedBy", modifiedBy)
                    ' For a new record this is 0, the value that lets the UPDATE miss and the
                    ' INSERT run.
                    .AddWithValue("inspectionId", _id)
                    .AddWithValue("@contractID", contractID)
                    .AddWithValue("@inspectionDate", inspectionDate)
                    .AddWithValue("@driverID", driverID)
                    .AddWithValue("@driverName", driverName)
                    .AddWithSafeValue("@vehicle1ID", vehicle1ID)
                    .AddWithValue("@vehicle1Desc", vehicle1Desc)
                    .AddWithSafeValue("@vehicle2ID", vehicle2ID)
                    .AddWithValue("@vehicle2Desc", vehicle2Desc)
                    .AddWithSafeValue("@vehicle3ID", vehicle3ID)
                    .AddWithValue("@vehicle3Desc", vehicle3Desc)
                    .AddWithValue("@haveCopy", haveCopy)
                    .AddWithValue("@inspectionDesc", inspectionDesc)
                    .AddWithValue("@levelOfInspection", levelOfInspection)
                    .AddWithValue("@jurisdiction", jurisdiction)
                    .AddWithValue("@noViolations", noViolations)
                    .AddWithValue("@evidenceOfRepair", evidenceOfRepair)
                    .AddWithValue("@violationDiscovered", violationDiscovered)
                End With
                ' The scalar is either the existing ID or the new identity, which @@IDENTITY
                ' returns as a numeric value. CInt turns it into the id that _AddIssue later uses.
                _id = CInt(.ExecuteScalar())
            End With
        End Using
    End Sub

#Region "Support Properties"
    ''' <summary>
    ''' Only _Load and _Save change _id, and callers read it through this property.
    ''' </summary>
    ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property

    ReadOnly Property enteredDate As Date
        Get
            Return _enteredDate
        End Get
    End Property

    ReadOnly Property enteredBy As String
        Get
            Return _enteredBy
        End Get
    End Property

    ReadOnly Property editedDate As Date
        Get
            Return _editedDate
        End Get
    End Property

    ReadOnly Property editedBy As String
        Get
            Return _editedBy
        End Get
    End Property

    ''' <summary>
    ''' These fields back the read-only audit properties. They are set in the constructors and
    ''' _Load, and _Save updates only _id.
    ''' </summary>
    Private _id As Integer
    Private _enteredDate As Date
    Private _enteredBy As String
    Private _editedDate As Date
    Private _editedBy As String
#End Region
End Class
