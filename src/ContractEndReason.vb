' Maps one row of the ContractEndReason table to an object that can be listed, loaded, created,
' updated or deleted, and each operation opens its own SqlConnection from ConnectionString. An
' object loaded by ID gets every column through _Load, while a new object starts with id 0, and
' Save uses that zero to choose Create over Update. Create and Update both go through _Save, whose
' single batch updates the row or inserts it and returns the stored ID. After each create, update
' or delete, the nested DataEventing class raises a shared event so listeners can react to the
' change.
Imports System.Data.SqlClient
Public Class ContractEndReason

    ''' <summary>Database level ID</summary>
    Public ReadOnly Property id As Integer

    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String

    ''' <summary>Name used for display purposes. May repeat.</summary>
    Public Property name As String

#Region " Shared Methods "
    ''' <summary>Returns a dictionary of list items, indexed by ID, suitable for combo box population.</summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        ' Rows are added in the order the query returns them, sorted by Name, and keyed by ID, so
        ' a reason appears once even when two reasons share a name. An empty table gives an empty
        ' dictionary.
        Dim results As New OrderedDictionary(Of Integer, String)
        Dim sql As String = <![CDATA[
            SELECT ID, Name
            FROM ContractEndReason
            ORDER BY Name
            ]]>.Value
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            Do While dr.Read()
                ' Column 0 is ID and column 1 is Name, following the order of the SELECT list.
                results.Add(dr(0), dr(1))
            Loop
        End Using
        Return results
    End Function

#End Region

#Region " Constructors "

    Public Sub New()
        'this constructor is used for creation of new data item only (Create method); do not load an object this way
        id = 0
    End Sub

    ''' <summary>
    ''' Loads the row whose ID equals reasonId. If no row matches, the constructor throws
    ''' ArgumentOutOfRangeException, so the caller never gets back an object that was not loaded.
    ''' </summary>
    Public Sub New(reasonId As Integer)
        'this constructor is used for loading existing objects
        id = 0
        Dim sql As String = <![CDATA[
            SELECT *
            FROM ContractEndReason
            WHERE ID=@reasonId
            ]]>.Value
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@reasonId", reasonId)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            If dr.Read Then
                _Load(dr)
            Else
                Throw New ArgumentOutOfRangeException("reasonId", "Cannot find specified end reason.")
            End If
        End Using
    End Sub

#End Region

#Region " Instance Methods "

    Public Sub Create(createdBy As String)
        ' With id forced to 0, the UPDATE in _Save matches no existing identity row, so the batch
        ' falls through to INSERT and returns the new key.
        _id = 0
        _Save(createdBy)
        'broadcast the new item
        DataEventing.RaiseCreationEvent(id, Me.name)
    End Sub

    Public Sub Delete()
        ' Deletion is refused while any ServiceContract row still references this reason, and the
        ' exception is thrown before the DELETE runs.
        If _IsUsed() Then
            Dim message As String = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(message)
        End If
        Dim sql As String = "DELETE FROM ContractEndReason WHERE ID=@reasonId"
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("reasonId", id)
            cmd.ExecuteNonQuery()
            'broadcast the change before id is erased
            DataEventing.RaiseDeletionEvent(id)
            ' Resetting id to 0 means a later Save on this object inserts a fresh row instead of
            ' updating the deleted one.
            _id = 0
        End Using
    End Sub

    Public Sub Save(modifiedBy As String)
        ' id 0 marks an object that is not yet stored. For example, New() followed by setting name
        ' goes to Create, while an object from New(5) goes to Update.
        If id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(modifiedBy As String)
        ' This path runs the same upsert as Create. If the row with this id no longer exists, the
        ' batch inserts a new row and id takes the new identity.
        _Save(modifiedBy)
        'broadcast the update
        DataEventing.RaiseUpdateEvent(id, Me.name)
    End Sub

    Private Function _IsUsed() As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM ServiceContract WHERE ContractEndReasonID=@reasonId"
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("reasonId", id)
            ' COUNT(*) returns one integer, and any count above zero means at least one contract
            ' uses this reason.
            Return cmd.ExecuteScalar > 0
        End Using
    End Function

    Private Sub _Load(dReader As SqlDataReader)
        ' Read-only auto-properties are assigned through their VB backing fields (_id, _enteredBy
        ' and so on), which the class itself can write.
        _id = dReader("ID")
        name = dReader("Name")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub

    Private Sub _Save(modifiedBy As String)
        ' One round trip covers both cases. It updates by ID and, if @@ROWCOUNT shows a changed
        ' row, selects that same ID. Otherwise it inserts with the entered and edited stamps set
        ' to the caller and the server time, then selects the new identity.
        Dim sql As String = <![CDATA[
            UPDATE ContractEndReason
            SET
                Name=@name,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@reasonId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @reasonId;
            END

            ELSE BEGIN
                INSERT INTO ContractEndReason (
                    Name, 
                    EnteredBy, EnteredDate,
                    EditedBy, EditedDate)
                VALUES (
                    @name,
                    @modifiedBy, GETDATE(),
                    @modifiedBy, GETDATE());
                SELECT @@IDENTITY;
            END
            ]]>.Value
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            With cmd.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("reasonId", id)
                .AddWithValue("name", Me.name)
            End With
            ' ExecuteScalar returns whichever ID the batch selected, so id holds the stored row's
            ' key after either an update or an insert.
            Me._id = cmd.ExecuteScalar
        End Using
    End Sub

#End Region

    Public Class DataEventing

#Region " Creation Event "

        Public Shared Event Creation(id As Integer, name As String)
        Friend Shared Sub RaiseCreationEvent(id As Integer, name As String)
            RaiseEvent Creation(id, name)
        End Sub

#End Region

#Region " Deletion Event "

        Public Shared Event Deletion(id As Integer)
        Friend Shared Sub RaiseDeletionEvent(id As Integer)
            RaiseEvent Deletion(id)
        End Sub

#End Region

#Region " Update Event "

        Public Shared Event Update(id As Integer, name As String)
        Friend Shared Sub RaiseUpdateEvent(id As Integer, name As String)
            RaiseEvent Update(id, name)
        End Sub

#End Region

    End Class

End Class
