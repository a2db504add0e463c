' Reads, lists, stores and deletes rows of the EmployeeTimeType table, and callers can only read
' the audit fields. Save picks Create when _id is 0 and Update otherwise. Both run _Save, whose
' single batch updates by ID, inserts when nothing matched, and writes the resulting ID back to
' _id. Each create, update or delete then raises the matching shared event on DataEventing. Delete
' first checks EmployeeTime for references and refuses if any exist.
Imports System.Data.SqlClient

Public Class EmployeeTimeType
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
    Public Property description As String

    ''' <summary>
    ''' Zero marks an instance not yet stored: Save routes it to Create, and Delete sets it back to
    ''' zero.
    ''' </summary>
    Private _id As Integer = 0
    Private _enteredDate As Date
    Private _enteredBy As String
    Private _editedDate As Date
    Private _editedBy As String

    ''' <summary>
    ''' Returns ID-to-Name pairs for every type, added in the order the query sorts them by Name.
    ''' </summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim items As New OrderedDictionary(Of Integer, String)
        Dim sql As String = <sql>
            SELECT ID, Name
            FROM EmployeeTimeType
            ORDER BY Name
            </sql>.Value

        Using sqlConnect As New SqlConnection(Database.ConnectionString)
            sqlConnect.Open()

            Dim sqlComm As New SqlCommand(sql, sqlConnect)
            Dim reader As SqlDataReader = sqlComm.ExecuteReader
            While reader.Read
                items.Add(CInt(reader(0)), CStr(reader(1)))
            End While
        End Using

        Return items
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads the row with the given ID. When none matches, ArgumentOutOfRangeException is thrown,
    ''' so an instance built this way carries stored values.
    ''' </summary>
    Public Sub New(typeId As Integer)
        Dim sql As String = <sql>
            SELECT *
            FROM EmployeeTimeType
            WHERE ID=@typeId
            </sql>.Value

        Using sqlConnect As New SqlConnection(Database.ConnectionString)
            sqlConnect.Open()

            Dim sqlComm As New SqlCommand(sql, sqlConnect)
            sqlComm.Parameters.AddWithValue("@typeId", typeId)

            Dim reader As SqlDataReader = sqlComm.ExecuteReader
            If reader.Read Then
                _Load(reader)
            Else
                Throw New ArgumentOutOfRangeException("typeId", "Cannot find specified employee time type.")
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Zeroing _id makes _Save's UPDATE look for ID 0, so unless such a row exists the batch
    ''' inserts; on a loaded instance this stores a copy under a new ID. The event fires after _id
    ''' holds that ID.
    ''' </summary>
    Public Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)

        DataEventing.RaiseCreationEvent(_id, name)
    End Sub
    ''' <summary>
    ''' Throws InvalidOperationException before touching the table when any EmployeeTime row uses
    ''' this type.
    ''' </summary>
    Public Sub Delete()
        If _IsUsed() Then
            Dim message As String = "This item is used in at least one record. It cannot be deleted."

            Throw New InvalidOperationException(message)
        End If

        Dim sql As String = "DELETE FROM EmployeeTimeType WHERE ID=@typeId"

        Using sqlConnect As New SqlConnection(Database.ConnectionString)
            sqlConnect.Open()

            Dim sqlComm As New SqlCommand(sql, sqlConnect)
            sqlComm.Parameters.AddWithValue("typeId", _id)
            sqlComm.ExecuteNonQuery()

            ' The event carries the deleted ID because _id is cleared only afterwards. The cleared
            ' _id makes a later Save insert the object again as a new row.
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
    ''' Because _Save inserts when no row has this ID, updating a type that was deleted recreates
    ''' it, and the event then reports the new ID.
    ''' </summary>
    Public Sub Update(modifiedBy As String)
        _Save(modifiedBy)

        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub

    Private Function _IsUsed() As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM EmployeeTime WHERE TypeID=@typeId"

        Using sqlConnect As New SqlConnection(Database.ConnectionString)
            sqlConnect.Open()

            Dim sqlComm As New SqlCommand(sql, sqlConnect)
            sqlComm.Parameters.AddWithValue("typeId", _id)
            ' A count of one or more blocks Delete.
            Return (sqlComm.ExecuteScalar > 0)
        End Using
    End Function
    ''' <summary>
    ''' Reads the named columns returned by the constructor's SELECT *. The audit values are set
    ''' only here.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        _id = CInt(dReader("ID"))
        name = CStr(dReader("Name"))
        description = CStr(dReader("Description"))
        _enteredBy = CStr(dReader("EnteredBy"))
        _enteredDate = CDate(dReader("EnteredDate"))
        _editedBy = CStr(dReader("EditedBy"))
        _editedDate = CDate(dReader("EditedDate"))
    End Sub
    Private Sub _Save(modifiedBy As String)
        ' If the UPDATE changes a row, @@ROWCOUNT is above zero and the batch returns the passed
        ' ID, so 7 stays 7. Otherwise it inserts a row whose entered and edited fields are both
        ' set to modifiedBy and the server time, and returns the new identity value.
        Dim sql As String = <sql>
            UPDATE EmployeeTimeType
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
                INSERT INTO EmployeeTimeType (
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
            </sql>.Value

        Using sqlConnect As New SqlConnection(Database.ConnectionString)
            sqlConnect.Open()
            Dim sqlComm As New SqlCommand(sql, sqlConnect)
            With sqlComm.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("typeId", _id)
                .AddWithValue("name", name)
                .AddWithValue("description", description)

            End With

            ' ExecuteScalar yields the value from whichever SELECT ran, so _id ends as the
            ' existing ID or the newly assigned one.
            _id = CInt(sqlComm.ExecuteScalar)
        End Using
    End Sub

    ''' <summary>
    ''' The events are Shared, so handlers hear about changes from every instance. The raising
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
