''' <summary>
''' An issue reported against a contract's equipment item. The id is 0 until the object is loaded or
''' created. The entered and edited fields are read-only and are set only from a loaded row.
''' </summary>
Public Class Issue
    ''' <summary>ID of issue</summary>
    Readonly Property id As Integer
        Get
            Return _id
        End Get
    End Property
    ''' <summary>Date when record was entered</summary>
    Readonly Property enteredDate As Date
        Get
            Return _enteredDate
        End Get
    End Property
    ''' <summary>User that entered the record</summary>
    Readonly Property enteredBy As String
        Get
            Return _enteredBy
        End Get
    End Property
    ''' <summary>Date when record was last edited</summary>
    Readonly Property editedDate As Date
        Get
            Return _editedDate
        End Get
    End Property
    ''' <summary>User that last edited the record</summary>
    Readonly Property editedBy As String
        Get
            Return _editedBy
        End Get
    End Property
    ''' <summary>ID of contract where the issue was first reported</summary>
    Property contractID As Integer
    ''' <summary>Equipment category at the time of reporting</summary>
    Property category As String
    ''' <summary>ID of the equipment item in relation to contract</summary>
    Property itemId As Integer
    ''' <summary>Description of the equipment item at the time of reporting</summary>
    Property itemDesc As String
    ''' <summary>Date when issue was first reported</summary>
    Property issueDate As Date
    ''' <summary>Date to attend to the issue report</summary>
    Property dueDate As Date
    ''' <summary>Detailed description of the issue</summary>
    Property description As String
    ''' <summary>Curent status of the issue</summary>
    Property status As String
    ''' <summary>Level of priority for the issue</summary>
    Property priority As String
    ' Auto Fields
    ' Administrator fields used for automation purposes
    ''' <summary>Only properly configured for AUTO = 1.BC.1.5: Off Normal</summary>
    Property AUTO_Item As String
    ''' <summary>Only properly configured for AUTO = 1.BC.1.5: Off Normal</summary>
    Property AUTO_Date As Date = NullDate

    ' Private members
    Private _id As Integer = 0
    Private _enteredDate As Date
    Private _enteredBy As String
    Private _editedDate As Date
    Private _editedBy As String

    ''' <summary>Initialize an Issue with blank data</summary>
    Sub New()
        ' Nothing to initialize
    End Sub

    ''' <summary>Retrieve Issue by specified id</summary>
    ''' <param name="issueId">ID of the issue to retrieve</param>
    ''' <exception cref="ArgumentOutOfRangeException">No issue has the specified ID.</exception>
    Sub New(issueId As Integer)
        Using con As New SqlClient.SqlConnection(Database.ConnectionString)
            con.Open()

            ' Columns are read back by name in _Load, so SELECT * does not depend on column order.
            Dim cmdText = "SELECT * FROM Issues WHERE ID=@issueId"
            Dim cmd As New SqlClient.SqlCommand(cmdText, con)
            cmd.Parameters.AddWithValue("issueId", issueId)

            Dim dReader As SqlClient.SqlDataReader
            dReader = cmd.ExecuteReader()

            If dReader.Read() Then
                _Load(dReader)
            Else
                ' This is thrown inside the Using block, so the connection is still disposed.
                Throw New ArgumentOutOfRangeException("issueId", "Cannot find specified issue.")
            End If
        End Using
    End Sub

    ''' <summary>Delete the item from the database</summary>
    ''' <remarks>Record is deleted immediately; you are encourage to start a transaction before calling this method if you need to be able to roll back the change.</remarks>'
    Sub Delete()
        Using con As New SqlClient.SqlConnection(Database.ConnectionString)
            con.Open()

            Dim cmdText = "DELETE FROM Issues WHERE ID=@issueId"
            Dim cmd As New SqlClient.SqlCommand(cmdText, con)
            cmd.Parameters.AddWithValue("issueId", _id)

            ' The row count is not checked. Deleting an ID that no longer exists raises no error
            ' and still clears _id.
            cmd.ExecuteNonQuery()

            ' Wipe ID to prevent accidental use of object after it's been deleted
            _id = 0
        End Using
    End Sub

    ''' <summary>Create a new database record</summary>
    ''' <param name="createdBy">User ID of the current user</param>
    Sub Create(createdBy As String)
        Using con As New SqlClient.SqlConnection(Database.ConnectionString)
            con.Open()

            ' Both audit pairs start equal, and their dates come from the server clock through
            ' GETDATE(), not from the client.
            Dim cmdText = "INSERT INTO Issues (
                    ContractID, Category, ItemID, ItemDesc, IssueDate, DueDate, Description,
                    Status, Priority, EnteredBy, EnteredDate, EditedBy, EditedDate, AUTO_Item, AUTO_Date)
                VALUES (
                    @ContractID, @Category, @ItemID, @ItemDesc, @IssueDate, @DueDate, @Description,
                    @Status, @Priority, @modifiedBy, GETDATE(), @modifiedBy, GETDATE(), @AUTO_Item, @AUTO_Date);
                SELECT @@IDENTITY;"
            Dim cmd As New SqlClient.SqlCommand(cmdText, con)
            _FillParams(cmd.Parameters, createdBy)

            ' The identity comes back as a Decimal and is narrowed to Integer on assignment. If
            ' the insert throws, _id keeps its previous value.
            _id = cmd.ExecuteScalar()
        End Using
    End Sub

    ''' <summary>Create a new database record</summary>
    ''' <param name="createdBy">User ID of the current user</param>
    ''' <param name="connection">The connection to create the issue over</param>
    ''' <param name="transaction">The transaction to execute under</param>
    Protected Sub Create(createdBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim cmdText = "INSERT INTO Issues (
                ContractID, Category, ItemID, ItemDesc, IssueDate, DueDate, Description,
                Status, Priority, EnteredBy, EnteredDate, EditedBy, EditedDate, AUTO_Item, AUTO_Date)
            VALUES (
                @ContractID, @Category, @ItemID, @ItemDesc, @IssueDate, @DueDate, @Description,
                @Status, @Priority, @modifiedBy, GETDATE(), @modifiedBy, GETDATE(), @AUTO_Item, @AUTO_Date);
            SELECT @@IDENTITY;"
        ' The caller owns the connection and the transaction. It must pass an open connection that
        ' the transaction belongs to, and it must commit or roll back itself. Nothing here opens,
        ' closes or commits.
        Dim cmd As New SqlClient.SqlCommand(cmdText, connection, transaction)
        _FillParams(cmd.Parameters, createdBy)

        _id = cmd.ExecuteScalar()
    End Sub

    ''' <summary>Save changes to a record or create a new database record</summary>
    ''' <param name="modifiedBy">User ID of the current user</param>
    Sub Save(modifiedBy As String)
        ' An ID of 0 marks an object with no record yet. Delete resets the ID to 0, so calling
        ' Save after Delete inserts a fresh row with a new ID.
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    ''' <summary>Update changes to an existing issue</summary>
    ''' <param name="modifiedBy">ID of the user that modified the object.</param>
    ''' <remarks>Does nothing if the object does not have an ID</remarks>
    Sub Update(modifiedBy As String)
        Using con As New SqlClient.SqlConnection(Database.ConnectionString)
            con.Open()

            Dim cmdText = "UPDATE Issues
                SET ContractID=@ContractID, Category=@Category, ItemID=@ItemID, ItemDesc=@ItemDesc,
                    IssueDate=@IssueDate, DueDate=@DueDate,
                    Description=@Description, Status=@Status, Priority=@Priority,
                    EditedBy=@modifiedBy, EditedDate=GETDATE(),
                    AUTO_Item=@AUTO_Item, AUTO_Date=@AUTO_Date
                WHERE ID=@issueId ;"
            Dim cmd As New SqlClient.SqlCommand(cmdText, con)
            _FillParams(cmd.Parameters, modifiedBy)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Roll up common parameters</summary>
    ''' <param name="params">Parameters collection to fill</param>
    ''' <param name="modifiedBy">ID of the user that modified the object.</param>
    Private Sub _FillParams(ByVal params As SqlClient.SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithValue("@modifiedBy", modifiedBy)
            ' The INSERT and UPDATE texts share this parameter set. INSERT leaves @issueId
            ' unreferenced, and UPDATE needs it for its WHERE clause.
            .AddWithValue("@issueId", _id)
            .AddWithValue("@ContractID", contractID)
            .AddWithValue("@Category", category)
            .AddWithValue("@ItemID", itemId)
            .AddWithValue("@ItemDesc", itemDesc)
            .AddWithValue("@IssueDate", issueDate)
            .AddWithValue("@DueDate", dueDate)
            .AddWithValue("@Description", description)
            .AddWithValue("@Status", status)
            .AddWithValue("@Priority", priority)
            ' AUTO_Item is stored only together with a date. When AUTO_Date is NullDate, both
            ' columns are written as NULL, so setting AUTO_Item alone leaves the record without
            ' it.
            .AddWithValue("@AUTO_Item", If(AUTO_Date <> NullDate, AUTO_Item, DBNull.Value))
            .AddWithValue("@AUTO_Date", If(AUTO_Date = NullDate, DBNull.Value, AUTO_Date))
        End With
    End Sub

    ''' <summary>Read a result set into member fields</summary>
    ''' <param name="dReader">Result set to parse</param>
    Private Sub _Load(ByVal dReader As SqlClient.SqlDataReader)
        ' Each of these columns must be non-NULL, because converting DBNull to Integer, String or
        ' Date raises InvalidCastException.
        _id = dReader("ID")
        contractID = dReader("ContractID")
        category = dReader("Category")
        itemId = dReader("ItemID")
        itemDesc = dReader("ItemDesc")
        issueDate = dReader("IssueDate")
        dueDate = dReader("DueDate")
        description = dReader("Description")
        status = dReader("Status")
        priority = dReader("Priority")

        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
        AUTO_Item = Conversion.ToString(dReader("AUTO_Item"))
        AUTO_Date = Conversion.ToDate(dReader("AUTO_Date"))
    End Sub
End Class

Public Class IssueCategory
    ''' <summary>List all categories</summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        ' Keys are the table IDs, and entries are added in the order the query returns them.
        Dim ret As New OrderedDictionary(Of Integer, String)
        Dim querySql As String = "SELECT ID, Name From IssueCategory ORDER BY ID"

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim command As New SqlClient.SqlCommand(querySql, connection)
            Dim dReader As SqlClient.SqlDataReader = command.ExecuteReader()

            While dReader.Read()
                ' Columns are read by position, so ID and Name must stay first and second in the
                ' SELECT.
                ret.Add(dReader(0), dReader(1))
            End While
        End Using

        Return ret
    End Function
End Class

Public Class IssuePriority
    ''' <summary>List all priorities</summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim ret As New OrderedDictionary(Of Integer, String)
        Dim querySql As String = "SELECT ID, Name From IssuePriority ORDER BY ID"

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim command As New SqlClient.SqlCommand(querySql, connection)
            Dim dReader As SqlClient.SqlDataReader = command.ExecuteReader()

            While dReader.Read()
                ret.Add(dReader(0), dReader(1))
            End While
        End Using

        Return ret
    End Function
End Class

Public Class IssueStatus
    ''' <summary>List all statuses</summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim ret As New OrderedDictionary(Of Integer, String)
        ' Unlike categories and priorities, statuses are ordered by name rather than by ID.
        Dim querySql As String = "SELECT ID, Name From IssueStatus ORDER BY Name"

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim command As New SqlClient.SqlCommand(querySql, connection)
            Dim dReader As SqlClient.SqlDataReader = command.ExecuteReader()

            While dReader.Read()
                ret.Add(dReader(0), dReader(1))
            End While
        End Using

        Return ret
    End Function
End Class


''' <summary>Maintenance schedule representation</summary>
Public Class MaintenanceSchedule

#Region "Static Methods"

    ''' <summary>Delete a schedule from the database</summary>
    ''' <param name="scheduleId">Database ID of the schedule to delete.</param>
    ''' <remarks>Deletion is immediate with no opportunity to roll back.</remarks>
    Public Shared Sub Delete(scheduleId As Integer)
        Using con As New SqlClient.SqlConnection(Database.ConnectionString)
            con.Open()
            ' No error is raised if no row matches, because the affected count is ignored.
            Dim cmd As New SqlClient.SqlCommand("DELETE FROM MaintenanceSchedules WHERE id=@scheduleId", con)
            cmd.Parameters.AddWithValue("scheduleId", scheduleId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region "Public Data"

    ''' <summary>Database ID of the maintenance schedule</summary>
    Public ReadOnly Property id As Integer = 0
    ''' <summary>Database ID of the contract that this schedule maps to</summary>
    Public Property contractId As Integer
    ''' <summary>Wether or not the schedule is active</summary>
    Public Property isActive As Boolean = True
    ''' <summary>Name of the schedule</summary>
    Public Property label As String
    ''' <summary>Description of the schedule</summary>
    Public Property description As String
    ''' <summary>Number of days for a schedule instance to come due, NULL for none.</summary>
    Public Property daySchedule As Integer? = Nothing
    ''' <summary>Number of miles for a schedule instance to come due, NULL for none.</summary>
    Public Property mileageSchedule As Integer? = Nothing
    ''' <summary>User that created the schedule</summary>
    Public ReadOnly Property enteredBy As String
    ''' <summary>Date the schedule was entered</summary>
    Public ReadOnly Property enteredDate As Date = Now
    ''' <summary>User that modified the schedule most recently</summary>
    Public ReadOnly Property editedBy As String
    ''' <summary>Date the schedule was most recently modified</summary>
    Public ReadOnly Property editedDate As String = Now

#End Region

    ''' <summary>Create a new, empty maintenance schedule object</summary>
    Sub New()

        ' Without a current user, enteredBy and editedBy stay Nothing until a record is loaded.
        If User.current IsNot Nothing Then
            _enteredBy = User.current.username
            _editedBy = User.current.username
        End If
    End Sub

    ''' <summary>Read an existing maintenance schedule from the database</summary>
    ''' <param name="scheduleId">Database ID of the schedule to read</param>
    ''' <exception cref="ArgumentOutOfRangeException">scheduleId exceeds the range of values contained in the database.</exception>
    Sub New(scheduleId As Integer)
        Using con As New SqlClient.SqlConnection(Database.ConnectionString)
            con.Open()

            Dim cmd As New SqlClient.SqlCommand("SELECT * FROM MaintenanceSchedules WHERE id=@scheduleId", con)
            cmd.Parameters.AddWithValue("scheduleId", scheduleId)
            Dim dReader As SqlClient.SqlDataReader = cmd.ExecuteReader()

            If Not dReader.Read() Then
                Throw New ArgumentOutOfRangeException("scheduleId", "Cannot find specified maintenance schedule.")
            End If

            _id = dReader("id")
            contractId = dReader("contractId")
            isActive = dReader("isActive")
            label = dReader("label")
            description = dReader("description")
            ' A NULL schedule column maps to Nothing, meaning that trigger is not used. The other
            ' columns are read directly and must not be NULL.
            If IsDBNull(dReader("daySchedule")) Then
                daySchedule = Nothing
            Else
                daySchedule = dReader("daySchedule")
            End If
            If IsDBNull(dReader("mileageSchedule")) Then
                mileageSchedule = Nothing
            Else
                mileageSchedule = dReader("mileageSchedule")
            End If
            _enteredBy = dReader("enteredBy")
            _enteredDate = dReader("enteredDate")
            _editedBy = dReader("editedBy")
            _editedDate = dReader("editedDate")
        End Using
    End Sub

    ''' <summary>Create a new maintenance schedule in the database</summary>
    ''' <param name="createdBy">User to perform the creation under the name of.</param>
    Sub Create(createdBy As String)
        Using con As New SqlClient.SqlConnection(Database.ConnectionString)
            con.Open()

            Dim cmdText = "INSERT INTO MaintenanceSchedules (contractId, isActive, label, description, 
                    daySchedule, mileageSchedule, 
                    enteredBy, enteredDate, editedBy, editedDate)
                VALUES (@contractId, @isActive, @label, @description, 
                    @daySchedule, @mileageSchedule, 
                    @modifiedBy, GETDATE(), @modifiedBy, GETDATE());
                SELECT @@IDENTITY;"
            Dim cmd As New SqlClient.SqlCommand(cmdText, con)
            _FillParams(cmd.Parameters, createdBy)

            ' The stored enteredBy and enteredDate come from createdBy and the server clock. This
            ' object's own entered and edited fields are not refreshed from the new row.
            _id = cmd.ExecuteScalar()
        End Using
    End Sub

    ''' <summary>Save changes to a record or create a new database record</summary>
    ''' <param name="modifiedBy">User ID of the current user</param>
    Sub Save(modifiedBy As String)
        ' An id of 0 means the schedule is not stored yet, which sends Save to Create instead of
        ' Update.
        If id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    ''' <summary>Update a maintenance schedule in the database</summary>
    ''' <param name="modifiedBy">User to make the modification under the name of.</param>
    Sub Update(modifiedBy As String)
        Using con As New SqlClient.SqlConnection(Database.ConnectionString)
            con.Open()

            Dim cmdText = "UPDATE MaintenanceSchedules SET contractId=@contractId, isActive=@isActive, 
                    label=@label, description=@description, 
                    daySchedule=@daySchedule, mileageSchedule=@mileageSchedule, 
                    editedBy=@modifiedBy, editedDate=GETDATE()
                WHERE id=@scheduleId"
            Dim cmd As New SqlClient.SqlCommand(cmdText, con)

            _FillParams(cmd.Parameters, modifiedBy)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub _FillParams(ByVal params As SqlClient.SqlParameterCollection, modifiedBy As String)
        ' SqlClient accepts parameter names without the @ prefix. The INSERT text ignores
        ' scheduleId, and UPDATE uses it in its WHERE clause.
        params.AddWithValue("scheduleId", id)
        params.AddWithValue("contractId", contractId)
        params.AddWithValue("isActive", isActive)
        params.AddWithValue("label", label)
        params.AddWithValue("description", description)
        ' Nothing is sent as NULL, so a schedule can be due by days, by mileage, by both or by
        ' neither.
        params.AddWithValue("daySchedule", If(daySchedule, DBNull.Value))
        params.AddWithValue("mileageSchedule", If(mileageSchedule, DBNull.Value))
        params.AddWithValue("modifiedBy", modifiedBy)
    End Sub

End Class
