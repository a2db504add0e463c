' Persists two lookup tables, vehicle tire sizes and vehicle types, through one SQL Server pattern
' that both classes repeat. Each static list method fills an ID-to-name collection ordered by name
' for lookup controls. The ID constructor loads one row, and Save picks Create or Update depending
' on whether the id is still 0. Both of those go through _Save, whose single batch updates an
' existing row or inserts a new one and returns the row's ID. Every change is then announced
' through shared events on the nested DataEventing class.
Imports System.Data.SqlClient

Public Class VehicleTireSize
    ''' <summary>
    ''' The read-only properties are set only inside the class through their backing fields (_id,
    ''' _enteredBy and so on), and id = 0 marks a record that is not yet in the table.
    ''' </summary>
    Public ReadOnly Property id As Integer
    Public ReadOnly Property enteredDate As DateTime
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As DateTime
    Public ReadOnly Property editedBy As String

    ''' <summary>
    ''' Name has no default, so it must be set before saving; a Nothing value leaves the parameter
    ''' without a value and the command fails.
    ''' </summary>
    Public Property name As String
    ''' <summary>
    ''' Defaulting to an empty string means a new record stores an empty description rather than
    ''' sending a parameter with no value.
    ''' </summary>
    Public Property description As String = ""

    ''' <summary>
    ''' Reads the whole table on each call, keyed by ID and kept in Name order, so callers get
    ''' alphabetical display order.
    ''' </summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        'Return a collection of all vehicle tire types, for filling lookups.
        Dim lookupList As New OrderedDictionary(Of Integer, String)
        Dim cSql As String = <![CDATA[
            SELECT ID, Name
            FROM VehicleTireSize
            ORDER BY Name
            ]]>.Value

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open
            Dim cmd As New SqlCommand(cSql, cn)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            Do While dr.Read
                ' The reader returns Object values, which are converted late-bound to Integer and
                ' String when added.
                lookupList.Add(dr(0), dr(1))
            Loop
        End Using

        Return lookupList
    End Function

    Public Sub New()
        'Constructor for a new (unsaved) record.
        _id = 0
    End Sub
    ''' <summary>
    ''' Loads one existing row, so the object starts with its saved ID and audit fields; an unknown
    ''' ID raises ArgumentOutOfRangeException instead of returning an empty record.
    ''' </summary>
    Public Sub New(sizeId As Integer)
        _id = 0

        Dim cSql As String = <![CDATA[
            SELECT *
            FROM VehicleTireSize
            WHERE ID=@sizeId
            ]]>.Value

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(cSql, cn)
            cmd.Parameters.AddWithValue("@sizeId", sizeId)

            Dim dr As SqlDataReader = cmd.ExecuteReader
            If dr.Read Then
                _Load(dr)
            Else
                Throw New ArgumentOutOfRangeException("sizeId", "Cannot find specified tire size.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Forcing _id to 0 makes _Save's UPDATE match nothing (unless a row with ID 0 exists), so the
    ''' insert branch runs and _id becomes the new identity before the Creation event is raised.
    ''' </summary>
    Public Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub
    ''' <summary>
    ''' The usage check runs first, so a size still referenced by any Vehicle row is never deleted
    ''' and the method throws without touching the table.
    ''' </summary>
    Public Sub Delete()
        If _IsUsed Then
            Dim message As String = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(message)
        End If

        Dim cSql As String

        cSql = "DELETE FROM VehicleTireSize WHERE ID=@sizeId"

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open
            Dim cmd As New SqlCommand(cSql, cn)
            cmd.Parameters.AddWithValue("sizeId", _id)
            cmd.ExecuteNonQuery
            ' The event is raised before _id is reset, so handlers get the deleted row's ID;
            ' afterwards the object counts as unsaved and a later Save would insert it again.
            DataEventing.RaiseDeletionEvent(_id)
            _id = 0
        End Using
    End Sub
    ''' <summary>
    ''' For example, an object built with New() has id 0 and is created, while one loaded with
    ''' New(5) is updated as row 5.
    ''' </summary>
    Public Sub Save(modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub
    ''' <summary>
    ''' If no row has this ID any more, _Save inserts a new row and _id becomes its new ID, and the
    ''' Update event carries that new ID.
    ''' </summary>
    Public Sub Update(modifiedBy As String)
        _Save(modifiedBy)
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub

    ''' <summary>
    ''' Counts Vehicle rows whose TireSizeID matches this record; the Return inside Using still
    ''' disposes the connection.
    ''' </summary>
    Private Function _IsUsed() As Boolean
        Dim cSql As String

        cSql = "SELECT COUNT(*) FROM Vehicle WHERE TireSizeID=@sizeId"

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open
            Dim cmd As New SqlCommand(cSql, cn)
            cmd.Parameters.AddWithValue("sizeId", _id)

            Return cmd.ExecuteScalar > 0
        End Using
    End Function
    ''' <summary>
    ''' Every column read here must be non-NULL, since DBNull does not convert to String or Date.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        _id = dReader("ID")
        name = dReader("Name")
        description = dReader("Description")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub
    Private Sub _Save(modifiedBy As String)
        Dim cSql As String = <![CDATA[
            UPDATE VehicleTireSize
            SET
                Name=@name,
                Description=@description,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@sizeId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @sizeId;
            END

            ELSE BEGIN
                INSERT INTO VehicleTireSize (
                    Name, 
                    Description,
                    EnteredBy, EnteredDate,
                    EditedBy, EditedDate)
                VALUES (
                    @name,
                    @description,
                    @modifiedBy, GETDATE(),
                    @modifiedBy, GETDATE());
                SELECT @@IDENTITY;
            END
            ]]>.Value
        
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open
            Dim cmd As New SqlCommand(cSql, cn)
            With cmd.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("sizeId", _id)
                .AddWithValue("name", name)
                .AddWithValue("description", description)
            End With
            ' ExecuteScalar returns either the passed-in ID or a numeric identity value, which is
            ' converted to Integer here.
            _id = cmd.ExecuteScalar
        End Using
    End Sub

    ''' <summary>
    ''' The events are Shared, so one handler hears changes from every VehicleTireSize instance; the
    ''' raisers are Friend, so only this assembly can fire them.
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
End Class

''' <summary>
''' Follows the same load, upsert, delete and event pattern as VehicleTireSize, adding an Active
''' flag and five vehicle-category flags.
''' </summary>
Public Class VehicleType
    Public ReadOnly Property id As Integer
    Public ReadOnly Property enteredDate As DateTime
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As DateTime
    Public ReadOnly Property editedBy As String

    Public Property name As String
    Public Property description As String = ""
    Public Property tractor As Boolean
    Public Property trailer As Boolean
    Public Property tankTruck As Boolean
    Public Property tankTrailer As Boolean
    Public Property bobtail As Boolean
    ''' <summary>
    ''' New types start active, so under the filtered lookup they appear in ListActive until Active
    ''' is cleared and saved.
    ''' </summary>
    Public Property active As Boolean = True

    Public Shared Function ListActive() As OrderedDictionary(Of Integer, String)
        'Return a collection of all vehicle type, for filling lookups.
        Dim list As New OrderedDictionary(Of Integer, String)
        ' The settings come from a cached load, so the filter choice follows whatever
        ' CompanySettings currently holds in its cache.
        Dim settings As CompanySettings = Logic.CompanySettings.LoadCached
        Dim sql As String
        ' Inactive types are left out only when settings.isOBDAVIO is set. Otherwise this
        ' returns the same rows as ListAll.
        If settings.isOBDAVIO Then
            sql = "SELECT ID,Name From VehicleType WHERE Active=1 ORDER By Name"
        Else
            sql = "SELECT ID,Name From VehicleType ORDER By Name"
        End If

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open
            Dim cmd As New SqlCommand(sql, cn)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            Do While dr.Read
                list.Add(dr(0), dr(1))
            Loop
        End Using

        Return list
    End Function
    ''' <summary>
    ''' Always includes inactive types, for example so an existing record that points to a retired
    ''' type can still show its name.
    ''' </summary>
    Public Shared Function ListAll() As OrderedDictionary(Of Integer, String)
        'Return a collection of all vehicle type, for filling lookups.
        Dim list As New OrderedDictionary(Of Integer, String)
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand("SELECT ID,Name From VehicleType ORDER By Name", cn)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            Do While dr.Read
                list.Add(dr(0), dr(1))
            Loop
        End Using

        Return list
    End Function

    Public Sub New()
        'Constructor for a new (unsaved) record.
        _id = 0
    End Sub
    ''' <summary>
    ''' Loads one row by ID and throws ArgumentOutOfRangeException when no row matches, so a
    ''' constructed object always reflects a stored record.
    ''' </summary>
    Public Sub New(typeId As Integer)
        _id = 0

        Dim cSql As String = <![CDATA[
            SELECT *
            FROM VehicleType
            WHERE ID=@typeId
            ]]>.Value

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(cSql, cn)
            cmd.Parameters.AddWithValue("@typeId", typeId)

            Dim dr As SqlDataReader = cmd.ExecuteReader
            If dr.Read Then
                _Load(dr)
            Else
                Throw New ArgumentOutOfRangeException("typeId", "Cannot find specified vehicle type.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The same create path as for tire sizes: with _id forced to 0, _Save inserts and returns the
    ''' new identity for the Creation event.
    ''' </summary>
    Public Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub
    ''' <summary>
    ''' The type is refused while any Vehicle row still refers to it, which keeps vehicles from
    ''' pointing at a missing type.
    ''' </summary>
    Public Sub Delete()
        If _IsUsed() Then
            Dim message As String = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(message)
        End If

        Dim cSql As String

        cSql = "DELETE FROM VehicleType WHERE ID=@typeId"

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(cSql, cn)
            cmd.Parameters.AddWithValue("typeId", _id)
            cmd.ExecuteNonQuery()
            DataEventing.RaiseDeletionEvent(_id)
            _id = 0
        End Using
    End Sub
    Public Sub Save(modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub
    ''' <summary>
    ''' As with tire sizes, a row that no longer exists is re-inserted by _Save under a new ID, and
    ''' the event reports that ID.
    ''' </summary>
    Public Sub Update(modifiedBy As String)
        _Save(modifiedBy)
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub

    Private Function _IsUsed() As Boolean
        Dim cSql As String

        ' Usage is judged only by the Vehicle table's TypeID column.
        cSql = "SELECT COUNT(*) FROM Vehicle WHERE TypeID=@typeId"

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(cSql, cn)
            cmd.Parameters.AddWithValue("typeId", _id)

            Return cmd.ExecuteScalar > 0
        End Using
    End Function
    ''' <summary>
    ''' Active is read last, and like the other columns it must not be NULL for the conversions to
    ''' succeed.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        _id = dReader("ID")
        name = dReader("Name")
        description = dReader("Description")
        tractor = dReader("Tractor")
        trailer = dReader("Trailer")
        tankTruck = dReader("TankTruck")
        tankTrailer = dReader("TankTrailer")
        bobtail = dReader("Bobtail")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
        active = dReader("Active")
    End Sub
    ''' <summary>
    ''' The same update-else-insert batch as the tire-size version, also writing Active and the five
    ''' category flags. It is a plain string rather than an XML literal, with the same effect.
    ''' </summary>
    Private Sub _Save(modifiedBy As String)
        Dim cSql As String =
        "
            UPDATE VehicleType
            SET Name=@name, Description=@description, Active=@active, 
                Tractor=@tractor, Trailer=@trailer, TankTruck=@tankTruck, TankTrailer=@tankTrailer, Bobtail=@bobtail,
                EditedBy=@modifiedBy, EditedDate=GETDATE()
            WHERE ID=@typeId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @typeId;
            END

            ELSE BEGIN
                INSERT INTO VehicleType (Name, Description, Active,
                    Tractor, Trailer, TankTruck, TankTrailer, Bobtail,
                    EnteredBy, EnteredDate, EditedBy, EditedDate)
                VALUES (@name, @description, @active,
                    @tractor, @trailer, @tankTruck, @tankTrailer, @bobtail,
                    @modifiedBy, GETDATE(), @modifiedBy, GETDATE());
                SELECT @@IDENTITY;
            END"
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(cSql, cn)
            With cmd.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("typeId", _id)
                .AddWithValue("name", name)
                .AddWithValue("description", description)
                .AddWithValue("tractor", tractor)
                .AddWithValue("trailer", trailer)
                .AddWithValue("tankTruck", tankTruck)
                .AddWithValue("tankTrailer", tankTrailer)
                .AddWithValue("bobtail", bobtail)
                .AddWithValue("active", active)
            End With
            ' After this line _id holds either the unchanged ID or the new identity, so Create and
            ' Update can pass it to their events.
            _id = cmd.ExecuteScalar
        End Using
    End Sub

    ''' <summary>
    ''' This is a separate event class from the tire-size one, so handlers must subscribe to
    ''' VehicleType.DataEventing to hear changes to vehicle types.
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
End Class
