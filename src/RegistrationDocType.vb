''' <summary>
''' Manages rows of the RegistrationDocType table with the same pattern as RegistrationDoc: a
''' constructor loads a row by id, Save dispatches on _id to Create or Update, and _Save's batch
''' updates or inserts and returns the id. The shared List function supplies id-to-name pairs.
''' Create, Update and Delete announce each change through the shared events of DataEventing after
''' the database work. Delete refuses any type still referenced by RegistrationDoc rows.
''' </summary>
Public Class RegistrationDocType

    Public Shared Function List() As OrderedDictionary(Of Integer, String)

        Dim retval = New OrderedDictionary(Of Integer, String)

        ' Rows come sorted by Name, with ID breaking ties, and are added to retval in that order.
        Dim Q As String = <![CDATA[
            SELECT ID, Name
            FROM RegistrationDocType
            ORDER BY Name, ID
            ]]>.Value

        Using cn = New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cm = New SqlClient.SqlCommand(Q, cn)
            Dim dr = cm.ExecuteReader()

            While (dr.Read)
                ' CInt and CStr throw on a null ID or Name.
                retval.Add(CInt(dr(0)), CStr(dr(1)))
            End While
        End Using

        Return retval

    End Function


    Private _id As Integer
    Private _enteredDate As Date
    Private _enteredBy As String
    Private _editedDate As Date
    Private _editedBy As String

    Public ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property enteredDate As Date
        Get
            Return _enteredDate
        End Get
    End Property

    Public ReadOnly Property enteredBy As String
        Get
            Return _enteredBy
        End Get
    End Property

    Public ReadOnly Property editedDate As Date
        Get
            Return _editedDate
        End Get
    End Property

    Public ReadOnly Property editedBy As String
        Get
            Return _editedBy
        End Get
    End Property

    Public Property name As String
    Public Property description As String = ""


    ''' <summary>
    ''' The events are Shared, so a handler attached once hears about every instance. The raise
    ''' helpers are Friend, so only this assembly can fire them.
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


    Public Sub New()
        _id = 0
    End Sub

    Public Sub New(typeId As Integer)

        _id = 0

        Dim Q As String = <![CDATA[
            SELECT *
            FROM RegistrationDocType
            WHERE ID=@typeId
            ]]>.Value

        Using cn = New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cm = New SqlClient.SqlCommand(Q, cn)

            cm.Parameters.AddWithValue("typeId", typeId)

            Dim dReader = cm.ExecuteReader()

            If (dReader.Read()) Then
                _Load(dReader)

            Else
                Throw New ArgumentOutOfRangeException("typeId", "Cannot find specified registration document type.")

            End If
        End Using

    End Sub


    Public Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)
        ' Raised after _Save so that handlers receive the id assigned by the insert rather than 0.
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub

    Public Sub Delete()

        ' The usage check runs before anything is deleted; it counts the RegistrationDoc rows
        ' whose TypeID is this id.
        If (_IsUsed()) Then
            Const Msg = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(Msg)
        End If

        Const Q As String = "DELETE FROM RegistrationDocType WHERE ID=@typeId"

        Using cn = New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cm = New SqlClient.SqlCommand(Q, cn)
            cm.Parameters.AddWithValue("typeId", _id)
            cm.ExecuteNonQuery()
            ' The event fires whether or not a row was actually deleted. It fires before _id is
            ' reset, so handlers get the deleted id; after the reset, Save on this object would
            ' insert it again as a new row.
            DataEventing.RaiseDeletionEvent(_id)
            _id = 0
        End Using

    End Sub

    Public Sub Save(modifiedBy As String)
        If (_id = 0) Then
            Me.Create(modifiedBy)
        Else
            Me.Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(modifiedBy As String)
        _Save(modifiedBy)
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub


    Private Function _IsUsed() As Boolean

        Const Q As String = "SELECT COUNT(*) FROM RegistrationDoc WHERE TypeID=@typeId"

        Using cn = New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cm = New SqlClient.SqlCommand(Q, cn)
            cm.Parameters.AddWithValue("typeId", _id)

            ' COUNT(*) is 0 for an unused type, which gives False; ExecuteScalar returns Object,
            ' so this comparison is late-bound.
            Return (cm.ExecuteScalar() > 0)

        End Using

    End Function


    Private Sub _Load(dReader As SqlClient.SqlDataReader)
        _id = dReader("ID")

        name = dReader("Name")
        ' Name and Description must be non-null in the row; DBNull cannot be assigned to these
        ' String properties and throws.
        description = dReader("Description")

        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub

    Private Sub _Save(modifiedBy As String)

        Dim Q As String = <![CDATA[
            UPDATE RegistrationDocType
            SET
                Name=@name,
                Description=@description,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@typeId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @typeId;
            END

            ELSE BEGIN
                INSERT INTO RegistrationDocType (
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

        Using cn = New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cm = New SqlClient.SqlCommand(Q, cn)

            With cm.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("typeId", _id)
                .AddWithValue("name", Me.name)
                .AddWithValue("description", Me.description)
            End With

            _id = cm.ExecuteScalar()

        End Using

    End Sub

End Class
