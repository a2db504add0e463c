' Loads, lists, saves and deletes customer client type records in the CustomerClientType table,
' and announces changes through shared events. The typeId constructor reads one row through _Load.
' Save picks Create or Update by whether id is 0, and both go through _Save, which updates the row
' or inserts one and writes the resulting ID back into _id. Delete first asks _IsUsed whether any
' Customer row still references the type. Each database step opens its own connection, and the
' DataEventing events are raised only after the database call has returned.
Imports System.Data.SqlClient

''' <summary>
''' Represents the billing type of a specific customer. If a customer uses any time frame billing type,
''' Logic.ContractServiceItems.BillableTimeFrame is set to true and the 
''' Logic.ContractClientBillableTimeFrame determines the criteria for that specific client type.
''' </summary>
Public Class CustomerClientType

    ''' <summary>
    ''' Database ID of this client type; can be 0 if not yet saved
    ''' </summary>
    Public ReadOnly Property id As Integer

    ''' <summary>when the client type was first created</summary>
    Public ReadOnly Property enteredDate As Date
    ''' <summary>user who created the client type</summary>
    Public ReadOnly Property enteredBy As String
    ''' <summary>when the client type was last edited</summary>
    Public ReadOnly Property editedDate As Date
    ''' <summary>user who last edited the client type</summary>
    Public ReadOnly Property editedBy As String

    ''' <summary>human-readable name of the client type</summary>
    Public Property name As String
    ''' <summary>Description of what the type defines (eg a government department)</summary>
    Public Property description As String
    ''' <summary>
    ''' Unlike name and description, _Load reads this column through Conversion.ToString rather than
    ''' assigning it directly.
    ''' </summary>
    Public Property internalCode As String

    ''' <summary>
    ''' Pulls together a complete list of client types usable from a "select" HTML input
    ''' </summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        ' Keyed by ID with the name as display text. Entries are added in the order the query
        ' returns them, sorted by Name.
        Dim clientTypes As New OrderedDictionary(Of Integer, String)
        Dim sql = <sql>
            SELECT ID, Name
            FROM CustomerClientType
            ORDER BY Name
            </sql>.Value
        Using db As New SqlConnection(Database.ConnectionString)
            db.Open()
            Dim cmd As New SqlCommand(sql, db)
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            While dr.Read()
                clientTypes.Add(dr(0), dr(1))
            End While
        End Using
        Return clientTypes
    End Function
    ''' <summary>Create a new Client Type object</summary>
    Public Sub New()
        ' An id of 0 marks an unsaved object, so a later Save routes to Create and inserts a new
        ' row.
        _id = 0

    End Sub
    Public Sub New(typeId As Integer)
        ' _id stays 0 unless _Load finds a row. A missing ID raises ArgumentOutOfRangeException
        ' instead of returning an empty object.
        _id = 0
        Dim sql = <sql>
            SELECT *
            FROM CustomerClientType
            WHERE ID=@typeId
            </sql>.Value
        Using db As New SqlConnection(Database.ConnectionString)
            db.Open()
            Dim cmd As New SqlCommand(sql, db)
            cmd.Parameters.AddWithValue("@typeId", typeId)
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            If dr.Read() Then
                _Load(dr)
            Else
                Throw New ArgumentOutOfRangeException("typeId", "Cannot find specified client type.")
            End If
        End Using
    End Sub

#Region " EVENTS "

    ''' <summary>
    ''' The events are Shared, so handlers subscribe once for the whole class rather than per
    ''' instance. The Friend raise methods keep firing inside this assembly.
    ''' </summary>
    Public Class DataEventing
        Public Shared Event Creation(id As Integer, name As String)
        Public Shared Event Deletion(id As Integer)
        Public Shared Event Update(id As Integer, name As String)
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

#End Region

#Region " CREATE / DELETE / SAVE "

    Public Overloads Sub Create(createdBy As String)
        ' Forcing _id to 0 makes _Save's UPDATE target ID 0 and, when that changes no row, take
        ' the INSERT branch. Calling Create on a loaded object therefore adds a new row rather
        ' than editing the existing one. The event then carries the new ID.
        _id = 0
        _Save(createdBy)
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub
    Public Overloads Sub Delete()
        ' Deletion is refused while any Customer row has this ClientTypeID, so no customer is left
        ' pointing at a removed type.
        If _IsUsed() Then
            Dim msg = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(msg)
        End If
        Dim sql As String = "DELETE FROM CustomerClientType WHERE ID=@typeId"
        Using db As New SqlConnection(Database.ConnectionString)
            db.Open()
            Dim cmd As New SqlCommand(sql, db)
            cmd.Parameters.AddWithValue("typeId", _id)
            cmd.ExecuteNonQuery()
            DataEventing.RaiseDeletionEvent(_id)
            ' The event gets the old ID first. Resetting to 0 afterwards means a later Save on
            ' this object inserts a fresh row.
            _id = 0
        End Using
    End Sub

    Public Overloads Sub Save(modifiedBy As String)
        If _id = 0 Then Create(modifiedBy) Else Update(modifiedBy)
    End Sub
    Public Sub Update(modifiedBy As String)
        ' If the row no longer exists, _Save inserts one and _id changes. The Update event then
        ' reports that new ID.
        _Save(modifiedBy)
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub
    Private Function _IsUsed() As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM Customer WHERE ClientTypeID=@typeId"
        Using db As New SqlConnection(Database.ConnectionString)
            db.Open()
            Dim cmd As New SqlCommand(sql, db)
            cmd.Parameters.AddWithValue("typeId", _id)
            ' The Object returned by ExecuteScalar is compared with 0 through Visual Basic late
            ' binding.
            Return (cmd.ExecuteScalar() > 0)
        End Using
    End Function

    Private Sub _Load(dReader As SqlDataReader)
        ' Read-only properties are filled through their backing fields (_id, _enteredBy, and so
        ' on), which only code inside the class can set.
        _id = dReader("ID")
        name = dReader("Name")
        description = dReader("Description")
        internalCode = Conversion.ToString(dReader("InternalCode"))
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub

    Private Sub _Save(modifiedBy As String)
        ' One batch updates by ID and returns that same ID when a row changed. Otherwise it
        ' inserts, sets both entered and edited audit fields to modifiedBy and GETDATE(), and
        ' returns @@IDENTITY. For example, _id 7 with an existing row yields 7, while _id 0 yields
        ' the new row's identity.
        Dim sql As String = "
            UPDATE CustomerClientType
            SET Name=@name, Description=@description, InternalCode=@code,
                EditedBy=@modifiedBy, EditedDate=GETDATE()
            WHERE ID=@typeId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @typeId;
            END
            ELSE BEGIN
                INSERT INTO CustomerClientType (
                    Name, Description, InternalCode,
                    EnteredBy, EnteredDate, EditedBy, EditedDate)
                VALUES (
                    @name, @description, @code,
                    @modifiedBy, GETDATE(), @modifiedBy, GETDATE());
                SELECT @@IDENTITY;
            END"
        Using db As New SqlConnection(Database.ConnectionString)
            db.Open()
            Dim cmd As New SqlCommand(sql, db)
            With cmd.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("typeId", _id)
                .AddWithValue("name", name)
                .AddWithValue("description", description)
                .AddWithValue("code", internalCode)
            End With
            ' Only _id is refreshed here. The entered and edited properties keep their previous
            ' values until the object is reloaded.
            _id = cmd.ExecuteScalar()
        End Using
    End Sub

#End Region

End Class
