' Maps one row of the TrainingTopic table to an object and lists, loads, saves and deletes topics
' in SQL Server, opening a new connection for each operation. An instance is either new with id 0
' or loaded by the id constructor, which fills the read-only audit fields through _Load. Save
' chooses Create or Update by whether id is 0. Both go through _Save and then raise the matching
' shared event on DataEventing. Delete refuses while any Training row references the topic.
Imports System.Data.SqlClient

Public Class TrainingTopic
    Public ReadOnly Property id As Integer = 0
    Public Property name As String
    Public Property description As String
    Public ReadOnly Property enteredDate As DateTime
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As DateTime
    Public ReadOnly Property editedBy As String

    ''' <summary>
    ''' Returns id-to-name pairs added in the order of ORDER BY Name, so iterating the result gives
    ''' topics alphabetically.
    ''' </summary>
    Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim retVal As New OrderedDictionary(Of Integer, String)
        Dim sqlStr As String = "SELECT ID, Name FROM TrainingTopic ORDER BY Name"
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim comm As New SqlCommand(sqlStr, cn)
            Dim dReader As SqlDataReader = comm.ExecuteReader()
            Do While dReader.Read
                retVal.Add(dReader(0), dReader(1))
            Loop
        End Using
        Return retVal
    End Function

    Sub New()
        ' constructor to create a new instance of TrainingTopic.
    End Sub

    ''' <summary>
    ''' Throws ArgumentOutOfRangeException when no row has this id, so a caller never receives an
    ''' unfilled topic.
    ''' </summary>
    Sub New(topicId As Integer)
        Dim sqlStr As String = <![CDATA[
            SELECT *
            FROM TrainingTopic
            WHERE ID=@topicId
            ]]>.Value
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim comm As New SqlCommand(sqlStr, cn)
            comm.Parameters.AddWithValue("@topicId", topicId)
            Dim dReader As SqlDataReader = comm.ExecuteReader
            If dReader.Read Then
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException("topicId", "Cannot find specified training topic.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Resetting id to 0 makes _Save's UPDATE match no row, so the INSERT branch always runs, even
    ''' on a loaded instance. The event then receives the new id.
    ''' </summary>
    Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)
        DataEventing.RaiseCreationEvent(Me._id, Me.name)
    End Sub

    Sub Delete()
        ' The usage count runs on its own connection before the delete connection opens.
        If _IsUsed() Then
            Dim errStr As String = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(errStr)
        End If
        Dim sqlStr As String = "DELETE FROM TrainingTopic WHERE ID=@topicId"
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim comm As New SqlCommand(sqlStr, cn)
            comm.Parameters.AddWithValue("topicId", _id)
            comm.ExecuteNonQuery()
            DataEventing.RaiseDeletionEvent(_id)
            ' Clearing id afterwards means a later Save on this object goes through Create and
            ' inserts a fresh row.
            _id = 0
        End Using
    End Sub

    ''' <summary>
    ''' For example, a new instance has id 0 and goes to Create, while one built with New(5) has id
    ''' 5 and goes to Update.
    ''' </summary>
    Sub Save(modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    ''' <summary>
    ''' If no row has this id, _Save inserts a new row and changes id, and the update event still
    ''' fires.
    ''' </summary>
    Sub Update(modifiedBy As String)
        _Save(modifiedBy)
        DataEventing.RaiseUpdateEvent(Me._id, Me.name)
    End Sub


    Private Function _IsUsed() As Boolean
        Dim sqlStr As String = "SELECT COUNT(*) FROM Training WHERE TopicID=@topicId"
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim comm As New SqlCommand(sqlStr, cn)
            comm.Parameters.AddWithValue("topicId", _id)
            ' True when at least one Training row has this TopicID.
            Return comm.ExecuteScalar > 0
        End Using
    End Function

    ''' <summary>
    ''' Writes the backing fields of the read-only properties, which have no setters.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        _id = dReader("ID")
        Me.name = dReader("Name")
        Me.description = dReader("Description")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub

    Private Sub _Save(modifiedBy As String)
        Dim sqlStr As String = <![CDATA[
            UPDATE TrainingTopic
            SET
                Name=@name,
                Description=@description,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@topicId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @topicId;
            END

            ELSE BEGIN
                INSERT INTO TrainingTopic (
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
            Dim comm As New SqlCommand(sqlStr, cn)
            With comm.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("topicId", _id)
                .AddWithValue("name", name)
                .AddWithValue("description", description)
            End With
            Me._id = comm.ExecuteScalar()
        End Using
    End Sub

    ''' <summary>
    ''' The events are shared, so subscribers hear about changes from every TrainingTopic instance.
    ''' The raise methods are Friend, so only this assembly can fire them.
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
