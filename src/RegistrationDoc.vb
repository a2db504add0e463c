''' <summary>
''' Reads, writes and deletes one row of the RegistrationDoc table through SqlClient, opening a
''' fresh connection for each call. The row id held in _id decides what Save does: 0 sends the
''' object to Create, and any other value sends it to Update. Both end in _Save, whose single SQL
''' batch updates the row if it exists and otherwise inserts it, then puts the resulting id back
''' into _id. The audit columns are set by the database and exposed read-only.
''' </summary>
Public Class RegistrationDoc

    Public Shared Sub Delete(docId As Integer)

        Const Q As String = "DELETE FROM RegistrationDoc WHERE ID=@docId"

        Using cn = New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            ' An id with no matching row simply affects no rows, and nothing is thrown.
            Dim cm = New SqlClient.SqlCommand(Q, cn)
            cm.Parameters.AddWithValue("docId", docId)
            cm.ExecuteNonQuery()

        End Using

    End Sub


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

    Public Property contractID As Integer
    Public Property typeId As Integer
    Public Property expDate As Date
    Public Property notes As String = ""


    Public Sub New()
        _id = 0
    End Sub

    Public Sub New(inspectionId As Integer)

        _id = 0

        Dim Q As String = <![CDATA[
            SELECT *
            FROM RegistrationDoc
            WHERE ID=@inspectionId
            ]]>.Value

        Using cn = New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cm = New SqlClient.SqlCommand(Q, cn)

            cm.Parameters.AddWithValue("@inspectionId", inspectionId)

            Dim dReader = cm.ExecuteReader()

            ' Only the first matching row is read; when nothing matches, the constructor throws
            ' instead of leaving a blank object with _id 0.
            If (dReader.Read()) Then
                _Load(dReader)

            Else
                Throw New ArgumentOutOfRangeException("inspectionId", "Cannot find specified registration document.")

            End If
        End Using

    End Sub


    Public Sub Create(createdBy As String)
        ' Forcing _id to 0 makes _Save insert, so even an object loaded from the database is
        ' stored as a new row.
        _id = 0
        _Save(createdBy)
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
    End Sub


    Private Sub _Load(dReader As SqlClient.SqlDataReader)
        ' Values are assigned straight from the reader, so every one of these columns must be
        ' non-null; DBNull cannot convert to these types and throws.
        _id = dReader("ID")
        Me.contractID = dReader("ContractID")
        Me.typeId = dReader("TypeID")
        Me.expDate = dReader("ExpDate")
        Me.notes = dReader("Notes")

        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub

    Private Sub _Save(modifiedBy As String)

        Dim Q As String = <![CDATA[
            UPDATE RegistrationDoc
            SET
                ContractID=@contractId,
                TypeID=@typeId,
                ExpDate=@expDate,
                Notes=@notes,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@docId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @docId;
            END

            ELSE BEGIN
                INSERT INTO RegistrationDoc (
                    ContractID,
                    TypeID,
                    ExpDate,
                    Notes,
                    EnteredBy, EnteredDate,
                    EditedBy, EditedDate)
                VALUES (
                    @contractId,
                    @typeId,
                    @expDate,
                    @notes,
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
                .AddWithValue("docId", _id)
                .AddWithValue("contractId", Me.contractID)
                .AddWithValue("typeId", Me.typeId)
                .AddWithValue("expDate", Me.expDate)
                .AddWithValue("notes", Me.notes)
            End With

            ' ExecuteScalar yields either @docId or @@IDENTITY, and the returned Object is
            ' converted implicitly to Integer.
            _id = cm.ExecuteScalar()

        End Using

    End Sub


End Class
