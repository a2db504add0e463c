' Lists, loads and saves rows of the VehicleMake catalog table, and each method opens its own
' SqlConnection from Database.ConnectionString. An instance gets its data either from the id
' constructor, which fills it through _Load, or from a caller setting name and description. Save
' sends an id of 0 to Create and any other id to Update, and both go through _Save, which stores
' the id returned by the database. After each write, the nested DataEventing class raises a shared
' event so that listeners hear about creations, updates and deletions. Delete refuses to remove a
' make while any Vehicle row points to it through MakeID.
Imports System.Data.SqlClient

Public Class VehicleMake

    Public ReadOnly Property id As Integer
    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String

    Public Property name As String
    Public Property description As String


    ''' <summary>
    ''' Maps each make ID to its name, adding entries in the query's Name order so callers can bind
    ''' them as a sorted list.
    ''' </summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim makes As New OrderedDictionary(Of Integer, String)

        Dim cmdText As String = <![CDATA[
            SELECT ID, Name
            FROM VehicleMake
            ORDER BY Name
            ]]>.Value

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand(cmdText, cn)
            Dim dReader As SqlDataReader = cmd.ExecuteReader()

            While dReader.Read()
                ' Index 0 is ID and index 1 is Name, matching the column order of the SELECT
                ' above.
                makes.Add(dReader(0), dReader(1))
            End While
        End Using

        Return makes
    End Function

    ' Returns a simple list of distinct vehicle makes, not sourced from the VehicleMake table (which repesents a proper catalog).
    Public Shared Function ListCustom() As List(Of String)
        ' The values are free text from the Vehicle.Make column, so a make can appear here without
        ' having a catalog row.
        Dim list As New List(Of String)

        Dim cmdText As String = <![CDATA[
            SELECT DISTINCT Make
            FROM Vehicle
            ORDER BY Make
            ]]>.Value

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand(cmdText, cn)
            Dim dReader As SqlDataReader = cmd.ExecuteReader()

            While dReader.Read()
                list.Add(dReader(0))
            End While
        End Using

        Return list
    End Function


    ''' <summary>
    ''' Leaves id at 0, so the first Save on this instance inserts a new row.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Fills every property from the matching row, or throws ArgumentOutOfRangeException when no
    ''' row has this ID.
    ''' </summary>
    Public Sub New(makeId As Integer)
        Dim cmdText As String = <![CDATA[
            SELECT *
            FROM VehicleMake
            WHERE ID=@makeId
            ]]>.Value
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.Parameters.AddWithValue("@makeId", makeId)
            Dim dReader As SqlDataReader = cmd.ExecuteReader()
            If dReader.Read() Then
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException("makeId", "Cannot find specified vehicle make.")
            End If
        End Using
    End Sub


    Public Sub Create(createdBy As String)
        ' Clearing the id makes the UPDATE in _Save match no row, so it always inserts; calling
        ' Create on a loaded make therefore stores a copy under a new ID.
        Me._id = 0
        _Save(createdBy)

        ' By this point _id holds the identity that _Save got back, so listeners receive the new
        ' ID.
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub


    Public Sub Delete()
        ' Sanity check: first, make sure record is not used before attempting to delete it.
        If _IsUsed() Then
            Dim msg As String = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(msg)
        End If

        Dim cmdText As String = "DELETE FROM VehicleMake WHERE ID=@makeId"

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.Parameters.AddWithValue("makeId", _id)
            cmd.ExecuteNonQuery()

            ' The event is raised before _id is cleared, so listeners get the ID of the deleted
            ' row; clearing it afterwards means a later Save inserts again.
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


    Public Sub Update(modifiedBy As String)
        _Save(modifiedBy)
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub


    ''' <summary>
    ''' Counts the Vehicle rows whose MakeID equals this make's id and reports True when there is at
    ''' least one.
    ''' </summary>
    Private Function _IsUsed() As Boolean
        Dim cmdText As String = "SELECT COUNT(*) FROM Vehicle WHERE MakeID=@makeId"
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.Parameters.AddWithValue("makeId", _id)
            Return (cmd.ExecuteScalar() > 0)
        End Using
    End Function


    ''' <summary>
    ''' Writes straight into the backing fields, because the id and audit properties are read-only
    ''' and have no setters.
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
        ' Runs as one batch: the UPDATE tries the current id first, and when it changes a row the
        ' batch returns @makeId. Otherwise it inserts and returns @@IDENTITY. For example, id 7
        ' with an existing row returns 7, while id 0 matches nothing, inserts, and returns the new
        ' identity.
        Dim cmdText As String = <![CDATA[
            UPDATE VehicleMake
            SET
                Name=@name,
                Description=@description,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@makeId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @makeId;
            END

            ELSE BEGIN
                INSERT INTO VehicleMake (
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
            cn.Open()
            Dim cmd As New SqlCommand(cmdText, cn)
            With cmd.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("makeId", Me._id)
                .AddWithValue("name", Me.name)
                .AddWithValue("description", Me.description)
            End With
            ' Both branches of the batch return one scalar, so _id ends up correct after either an
            ' update or an insert. The audit date and user properties are not refreshed here.
            _id = cmd.ExecuteScalar
        End Using
    End Sub


    ''' <summary>
    ''' The events are Shared, so handlers attach to the class rather than to an instance. The Raise
    ''' methods are Friend, so only code in this assembly can fire them.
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
