Imports System.Data.SqlClient

''' <summary>
''' One row of CustomerContactType. An id of 0 means the instance has no database row yet, and Save
''' relies on that to choose between insert and update.
''' </summary>
Public Class CustomerContactType
    Public ReadOnly Property id As Integer
    ''' <summary>
    ''' The audit values are set only when a row is loaded. Create and Update write them in the
    ''' database but leave these in-memory values unchanged.
    ''' </summary>
    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String

    Public Property name As String
    Public Property description As String
    Public Property mgmtReport As Boolean
    Public Property quickEmailTask As Boolean
    Public Property quickPhoneTask As Boolean
    Public Property quickMvrTask As Boolean
    Public Property quickComplianceCheckTask As Boolean
    Public Property mileageTaskTypeId As Integer


    ''' <summary>
    ''' Obtains a list of all available contact types.
    ''' </summary>
    ''' <returns>The dictionary of contact type names indexed by their respective IDs.</returns>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        ' Initialize the list object.
        Dim custTypes As New OrderedDictionary(Of Integer, String)()
        ' Rows are added in Name order. Names that tie have no fixed order, unlike
        ' CustomerType.List, which also sorts by ID.
        Dim SQL As String =
            <![CDATA[
            SELECT ID, Name
            FROM CustomerContactType
            ORDER BY Name
            ]]>.Value

        ' Connect to the database.
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            Dim dReader As SqlDataReader = cmd.ExecuteReader()

            ' Add items to the dictionary.
            While dReader.Read()
                ' Columns are read by position, so this depends on the SELECT listing ID before
                ' Name.
                custTypes.Add(CInt(dReader(0)), CStr(dReader(1)))
            End While
        End Using

        Return custTypes
    End Function


    ''' <summary>
    ''' Initializes a new instance of this class.
    ''' </summary>
    Public Sub New()
        ' Set the ID to zero to
        ' denote a new item.
        _id = 0
    End Sub


    ''' <summary>
    ''' Initializes a new instance of this class.
    ''' </summary>
    ''' <param name="typeId">The ID of the contact type to be loaded.</param>
    Public Sub New(typeId As Integer)
        ' Set the ID to zero to
        ' denote a new item.
        _id = 0
        ' If no row matches, the constructor throws, so a caller never gets an instance for a
        ' missing ID. The Using still closes the connection on that throw.
        Dim SQL As String =
            <![CDATA[
            SELECT *
            FROM CustomerContactType
            WHERE ID=@typeId
            ]]>.Value

        ' Connect to the database.
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            cmd.Parameters.AddWithValue("@typeId", typeId)
            Dim dReader As SqlDataReader = cmd.ExecuteReader()

            ' Load data if record found.
            If dReader.Read() Then
                _Load(dReader)
            Else
                ' Throw exception if record not found.
                Throw New ArgumentOutOfRangeException("typeId", "Cannot find specified contact type.")
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Creates a new contact type record in the database.
    ''' </summary>
    ''' <param name="createdBy">The user who is creating this type.</param>
    Public Sub Create(createdBy As String)
        ' This INSERT and the UPDATE share one parameter set, so typeId is sent here but not used.
        ' The trailing SELECT returns the new identity value, which ExecuteScalar reads.
        Dim SQL As String =
            "
            INSERT INTO CustomerContactType(
                Name, Description, MgmtReport,
                QuickEmailTask, QuickPhoneTask, QuickMVRTask, QuickComplianceCheckTask,
                MileageTaskTypeId,
                EnteredBy, EnteredDate, EditedBy, EditedDate)
            VALUES (
                @name, @description, @mgmtReport,
                @quickEmailTask, @quickPhoneTask, @quickMVRTask, @quickComplianceCheckTask,
                @MileageTaskTypeId,
                @modifiedBy, GETDATE(), @modifiedBy, GETDATE());
            SELECT @@IDENTITY;"

        ' Connect to the database.
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            _AddParams(cmd.Parameters, createdBy)
            ' Get the new ID.
            Me._id = CInt(cmd.ExecuteScalar())
        End Using

        ' Raise event.
        DataEventing.RaiseCreationEvent(Me._id, Me.name)
    End Sub

    ''' <summary>
    ''' Deletes this record.
    ''' </summary>
    ''' <remarks>
    ''' Throws an error if record is in use by a record.
    ''' </remarks>
    Public Sub Delete()
        ' Contacts that reference this type block deletion. The count is read on its own
        ' connection before the DELETE runs.
        If _IsUsed() Then
            Dim msg As String = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(msg)
        End If

        Dim SQL As String = "DELETE FROM CustomerContactType WHERE ID=@typeId"

        ' Connect to the database.
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            cmd.Parameters.AddWithValue("typeId", _id)
            cmd.ExecuteNonQuery()

            ' This is raised before _id is reset so that listeners receive the deleted ID. It runs
            ' inside the Using, so the connection is still open while handlers run.
            DataEventing.RaiseDeletionEvent(_id)

            ' With id back at 0, a later Save inserts this instance as a new row.
            _id = 0
        End Using
    End Sub


    ''' <summary>
    ''' Saves changes to the current record.
    ''' </summary>
    ''' <param name="modifiedBy">The current logged-in user.</param>
    ''' <remarks>
    ''' If ID of zero is specified, it will be inserted as a new record.
    ''' </remarks>
    Public Sub Save(modifiedBy As String)
        ' Only 0 counts as new. Any other value goes to Update, even if no row has that ID.
        If id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub


    ''' <summary>
    ''' Updates an existing record in the database
    ''' with the values in this model.
    ''' </summary>
    ''' <param name="modifiedBy">The current system user.</param>
    Public Sub Update(modifiedBy As String)
        Dim SQL As String =
            "
            UPDATE CustomerContactType
            SET Name = @name, Description = @description, MgmtReport = @mgmtReport,
                QuickEmailTask = @quickEmailTask, QuickPhoneTask = @quickPhoneTask, 
                QuickMVRTask = @quickMVRTask, QuickComplianceCheckTask = @quickComplianceCheckTask,
                MileageTaskTypeId = @MileageTaskTypeId,
                EditedBy = @modifiedBy, EditedDate = GETDATE()
            WHERE ID=@typeId"

        ' Connect to the database.
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            _AddParams(cmd.Parameters, modifiedBy)
            ' The affected row count is not checked, so the update event is raised even when no
            ' row matched the ID.
            cmd.ExecuteNonQuery()
        End Using

        ' Raise event.
        DataEventing.RaiseUpdateEvent(Me._id, Me.name)
    End Sub


    ''' <summary>
    ''' Adds parameters to the SQL command.
    ''' </summary>
    ''' <param name="params">The parameter collection of the SQL command.</param>
    ''' <param name="modifiedBy">The current system user.</param>
    ''' <remarks>Factored out to make 'Create' and 'Update' more manageable.</remarks>
    Private Sub _AddParams(params As SqlParameterCollection, modifiedBy As String)
        ' Both the INSERT and the UPDATE take their values from here, so a placeholder added to
        ' either SQL text needs a matching entry.
        With params
            .AddWithValue("modifiedBy", modifiedBy)
            .AddWithValue("typeId", Me._id)
            .AddWithValue("name", Me.name)
            .AddWithValue("description", Me.description)
            .AddWithValue("mgmtReport", Me.mgmtReport)
            .AddWithValue("quickEmailTask", Me.quickEmailTask)
            .AddWithValue("quickPhoneTask", Me.quickPhoneTask)
            .AddWithValue("quickMVRTask", Me.quickMvrTask)
            .AddWithValue("quickComplianceCheckTask", Me.quickComplianceCheckTask)
            .AddWithValue("MileageTaskTypeId", Me.mileageTaskTypeId)
        End With
    End Sub


    ''' <summary>
    ''' Checks if the current record is in use elsewhere.
    ''' </summary>
    ''' <returns>
    ''' True - if the current record is in use.
    ''' False - if the current record is not in use.
    ''' </returns>
    Private Function _IsUsed() As Boolean
        Dim countSQL As String =
            "SELECT COUNT(*) FROM CustomerContact WHERE ContactTypeID=@typeId"

        ' Connect to the database.
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(countSQL, conn)
            cmd.Parameters.AddWithValue("typeId", _id)
            ' COUNT(*) always returns a row, so the result is never null. Comparing the Object
            ' result with 0 compiles only with Option Strict Off.
            Return (cmd.ExecuteScalar() > 0)
        End Using
    End Function


    ''' <summary>
    ''' Loads data into the current instance of this class with
    ''' data from the provided data reader.
    ''' </summary>
    ''' <param name="dReader">The data reader from which data is loaded.</param>
    Private Sub _Load(dReader As SqlDataReader)
        _id = CInt(dReader("ID"))
        name = CStr(dReader("Name"))
        ' CStr throws on a NULL column value, so Description, EnteredBy and EditedBy must hold
        ' text in every row that is loaded.
        description = CStr(dReader("Description"))
        mgmtReport = Conversion.ToBoolean(dReader("MgmtReport"))
        quickEmailTask = Conversion.ToBoolean(dReader("QuickEmailTask"))
        quickPhoneTask = Conversion.ToBoolean(dReader("QuickPhoneTask"))
        quickMvrTask = Conversion.ToBoolean(dReader("QuickMVRTask"))
        quickComplianceCheckTask = Conversion.ToBoolean(dReader("QuickComplianceCheckTask"))
        mileageTaskTypeId = Conversion.ToInteger(dReader("MileageTaskTypeId"))

        _enteredBy = CStr(dReader("EnteredBy"))
        _enteredDate = CDate(dReader("EnteredDate"))
        _editedBy = CStr(dReader("EditedBy"))
        _editedDate = CDate(dReader("EditedDate"))
    End Sub


    ''' <summary>
    ''' Notifies listeners of changes to contact type records.
    ''' </summary>
    Public Class DataEventing
        ''' <summary>
        ''' These are Shared events, so a handler stays attached, and its object stays reachable,
        ''' until it is removed with RemoveHandler.
        ''' </summary>
        Public Shared Event Creation(id As Integer, name As String)
        Public Shared Event Deletion(id As Integer)
        Public Shared Event Update(id As Integer, name As String)

        ''' <summary>
        ''' These are Friend, so only code in this assembly can raise the events.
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
