' Reads and writes the ProspectSource lookup table and announces changes to it. The shared List
' returns every source as ID-to-name pairs sorted by name. Instances load one row by ID, and Save
' picks Create or Update by whether _id is 0; both write through the same update-or-insert batch
' in _Save. After each write or delete, the matching shared event in DataEventing is raised with
' the row's ID. Delete first counts referencing Prospect rows and refuses if there are any.
Imports System.Data.SqlClient

Public Class ProspectSource

    ''' <summary>
    ''' Adds pairs in the query's Name order. An empty table gives an empty dictionary, and a NULL
    ''' Name makes CStr throw InvalidCastException.
    ''' </summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim retval As New OrderedDictionary(Of Integer, String)

        Dim cmdText As String = <![CDATA[
            SELECT ID, Name
            FROM ProspectSource
            ORDER BY Name
            ]]>.Value

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand(cmdText, cn)
            Dim dReader As SqlDataReader = cmd.ExecuteReader()
            While dReader.Read()
                retval.Add(CInt(dReader(0)), CStr(dReader(1)))
            End While

        End Using

        Return retval
    End Function

#Region "Instance Code"
    Public ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property
    ''' <summary>
    ''' 0 means not yet stored: Save then inserts, and Delete sets it back to 0 after removing the
    ''' row.
    ''' </summary>
    Private _id As Integer = 0
    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String

    Public Property name As String
    Public Property description As String

    Public Sub New()
        ' Does Nothing
    End Sub

    Public Sub New(sourceId As Integer)
        ' Creates a new instance based on primary key lookup
        Dim cmdText As String = <![CDATA[
            SELECT *
            FROM ProspectSource
            WHERE ID=@sourceId
            ]]>.Value

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.Parameters.AddWithValue("@sourceId", sourceId)

            Dim dReader As SqlDataReader = cmd.ExecuteReader()
            If dReader.Read() Then
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException("sourceId", "Cannot find specified prospect source.")
            End If
        End Using
    End Sub

    Public Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)
        ' Raised only after _Save returns, so _id already holds the new identity. An exception
        ' from _Save skips the event, and one from a handler reaches the caller after the row is
        ' written.
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub

    Public Sub Delete()
        ' Encapsulate this test to avoid a database server unexpected error
        If _IsUsed() Then
            Dim msg As String = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(msg)
        End If

        Dim cmdText As String = "DELETE FROM ProspectSource WHERE ID=@sourceId"
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.Parameters.AddWithValue("sourceId", _id)

            cmd.ExecuteNonQuery()
            ' The event carries the old ID, so it must be raised before _id is cleared.
            DataEventing.RaiseDeletionEvent(_id)
            _id = 0
        End Using
    End Sub

    Public Sub Save(modifiedBy As String)
        ' Main handler for saving
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(modifiedBy As String)
        _Save(modifiedBy)
        ' Raised even if the batch fell through to an insert because the row was gone, in which
        ' case _id is now a new identity.
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub

#Region "Database Methods"

    Private Function _IsUsed() As Boolean
        ' -- Checks to see if this is referenced in another table and returns True if it is used
        Dim cmdText As String = "SELECT COUNT(*) FROM Prospect WHERE SourceID=@sourceId"
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.Parameters.AddWithValue("sourceId", _id)
            ' COUNT(*) comes back as an Object, so the comparison with 0 is resolved at run time.
            ' Any count above zero blocks Delete.
            Return (cmd.ExecuteScalar() > 0)
        End Using
    End Function
    Private Sub _Load(ByVal dReader As SqlDataReader)
        ' Actually populates the object with data
        _id = dReader("ID")
        ' -- Copy the data fields that should be public
        name = dReader("Name")
        description = dReader("Description")
        ' These set the backing fields of the read-only auto-properties. A NULL here, in Name or
        ' in Description makes the implicit conversion throw InvalidCastException.
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub
    Private Sub _Save(modifiedBy As String)
        ' Internal save method that handles save/update both
        Dim cmdText As String = <![CDATA[
            UPDATE ProspectSource
            SET
                Name=@name,
                Description=@description,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@sourceId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @sourceId;
            END

            ELSE BEGIN
                INSERT INTO ProspectSource (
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
                .AddWithValue("sourceId", _id)

                .AddWithValue("name", name)
                .AddWithValue("description", description)
            End With

            ' Yields @sourceId when the update touched a row, or @@IDENTITY after the insert. For
            ' example, a new object with _id 0 matches no row, inserts, and gets the table's next
            ' identity.
            _id = CInt(cmd.ExecuteScalar())
        End Using
    End Sub
#End Region

    Public Class DataEventing
        ''' <summary>
        ''' Shared events, so one subscription covers all instances. Only this assembly can raise
        ''' them, through the Friend methods below, and handlers run synchronously on the caller's
        ''' thread.
        ''' </summary>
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
End Class
