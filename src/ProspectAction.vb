' Reads, lists, saves and deletes rows of the ProspectAction table, opening a new SqlConnection
' for each operation. List returns ID-to-name pairs sorted by name. The ID constructor fills an
' object through _Load, while the parameterless one leaves it unsaved with ID 0. Save sends ID 0
' to Create and any other ID to Update; both go through _Save, whose single batch updates or
' inserts a row and writes the resulting ID back into _id. Each create, update and delete then
' raises the matching shared event on the nested DataEventing class.
Imports System.Data.SqlClient

Public Class ProspectAction
    ReadOnly Property id() As Integer
        Get
            Return _id
        End Get
    End Property
    ''' <summary>
    ''' An _id of 0 marks an object that has not been stored yet; Save, Create and Delete all rely
    ''' on this.
    ''' </summary>
    Private _id As Integer = 0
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

    Public Property name As String = ""
    Public Property description As String = ""

    ''' <summary>
    ''' Rows are added in the query's Name order, keyed by ID, so callers get the actions
    ''' alphabetically.
    ''' </summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim prospectActions As OrderedDictionary(Of Integer, String) = New OrderedDictionary(Of Integer, String)
        Dim selectStmt As String = <![CDATA[
            SELECT ID, Name
            FROM ProspectAction
            ORDER BY Name
            ]]>.Value
        Using conn As SqlConnection = New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As SqlCommand = New SqlCommand(selectStmt, conn)
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                prospectActions.Add(reader(0), reader(1))
            End While
        End Using
        Return prospectActions
    End Function

    Sub New()
    End Sub

    ''' <summary>
    ''' Loads one action through _Load; when no row matches, it throws ArgumentOutOfRangeException
    ''' naming actionId instead of returning an empty object.
    ''' </summary>
    Sub New(ByVal actionId As Integer)
        Dim selectStmt As String = <![CDATA[
            SELECT *
            FROM ProspectAction
            WHERE ID=@actionId
            ]]>.Value
        Using conn As SqlConnection = New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As SqlCommand = New SqlCommand(selectStmt, conn)
            cmd.Parameters.AddWithValue("@actionId", actionId)
            Dim actionReader As SqlDataReader = cmd.ExecuteReader()
            If actionReader.Read() Then
                _Load(actionReader)
            Else
                Throw New ArgumentOutOfRangeException("actionId", _
                    "Cannot find specified prospect action.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Resetting _id hands _Save ID 0 rather than any loaded ID, and the Creation event then
    ''' carries the ID that _Save wrote back.
    ''' </summary>
    Public Sub Create(ByVal createdBy As String)
        _id = 0
        _Save(createdBy)
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub

    Public Sub Delete()
        ' Refuses to delete while any prospect still names this action as its next action, so
        ' those rows do not point at a removed ID.
        If _IsUsed() Then
            Dim message As String = "This item is used in at least one record. It cannot be deleted."

            Throw New InvalidOperationException(message)
        End If

        Dim deleteStmt As String = "DELETE FROM ProspectAction WHERE ID=@actionId"
        Using conn As SqlConnection = New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As SqlCommand = New SqlCommand(deleteStmt, conn)
            cmd.Parameters.AddWithValue("actionId", _id)
            cmd.ExecuteNonQuery()

            ' The event gets the old ID before _id is reset to 0. After the reset the object
            ' counts as unsaved, and a later Save would route to Create.
            DataEventing.RaiseDeletionEvent(_id)

            _id = 0
        End Using
    End Sub

    ''' <summary>
    ''' The choice rests on _id alone: 0 means never stored or already deleted, and any other value
    ''' updates that row.
    ''' </summary>
    Public Sub Save(ByVal modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(ByVal modifiedBy As String)
        _Save(modifiedBy)
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub

    ''' <summary>
    ''' Counts Prospect rows whose NextActionID is this action; any count above zero means in use.
    ''' </summary>
    Private Function _IsUsed() As Boolean
        Dim stmt As String = "SELECT COUNT(*) FROM Prospect WHERE NextActionID=@actionId"
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(stmt, conn)
            cmd.Parameters.AddWithValue("actionId", _id)
            Return cmd.ExecuteScalar() > 0
        End Using
    End Function

    ''' <summary>
    ''' Column names read here must match the ProspectAction table; each value is converted
    ''' implicitly to the field's type.
    ''' </summary>
    Private Sub _Load(ByVal dReader As SqlDataReader)
        _id = dReader("ID")
        name = dReader("Name")
        description = dReader("Description")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub

    Private Sub _Save(ByVal modifiedBy As String)
        Dim saveStmt As String = <![CDATA[
            UPDATE ProspectAction
            SET
                Name=@name,
                Description=@description,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@actionId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @actionId;
            END

            ELSE BEGIN
                INSERT INTO ProspectAction (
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
        Using conn As SqlConnection = New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(saveStmt, conn)
            With cmd.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("actionId", _id)
                .AddWithValue("name", name)
                .AddWithValue("description", description)
            End With
            _id = cmd.ExecuteScalar()
        End Using
    End Sub

    ''' <summary>
    ''' Shared events let code subscribe once and hear about changes made through any ProspectAction
    ''' instance; only this assembly can raise them, through the Friend helpers.
    ''' </summary>
    Public Class DataEventing
        Public Shared Event Creation(ByVal id As Integer, ByVal name As String)
        Public Shared Event Deletion(ByVal id As Integer)
        Public Shared Event Update(ByVal id As Integer, ByVal name As String)

        Friend Shared Sub RaiseCreationEvent(ByVal id As Integer, ByVal name As String)
            RaiseEvent Creation(id, name)
        End Sub

        Friend Shared Sub RaiseDeletionEvent(ByVal id As Integer)
            RaiseEvent Deletion(id)
        End Sub

        Friend Shared Sub RaiseUpdateEvent(ByVal id As Integer, ByVal name As String)
            RaiseEvent Update(id, name)
        End Sub
    End Class
End Class
