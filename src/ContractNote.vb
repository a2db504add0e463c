' Maps one ContractNote row, a dated note with a short description attached to a contract, to an
' object that can be loaded by ID, created or updated. A shared Delete removes a note by ID
' without loading it first. Both constructors default noteDate to today. Save sends objects with
' id 0 to Create and all others to Update, and both run the same _Save batch, which writes the
' stored row's ID back into id.
Imports System.Data.SqlClient
Public Class ContractNote

    Property contractId As Integer
    ''' <summary>Database level ID</summary>
    Public ReadOnly Property id As Integer

    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String
    Property noteDate As Date
    Property note As String
    Property shortDescription As String

#Region " Shared Methods "

    ''' <summary>
    ''' Being shared, this deletes by ID without constructing an object. An ID with no matching row
    ''' deletes nothing and raises no error.
    ''' </summary>
    Public Shared Sub Delete(noteId As Integer)
        Dim sql As String = "DELETE FROM ContractNote WHERE ID=@noteId"
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("noteId", noteId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region " Constructors "

    Public Sub New()
        'this constructor is used for creation of new data item only (Create method); do not load an object this way
        noteDate = Date.Today
        id = 0
    End Sub

    Public Sub New(noteId As Integer)
        'this constructor is used for loading existing objects
        noteDate = Date.Today
        id = 0
        Dim sql As String = <![CDATA[
            SELECT *
            FROM ContractNote
            WHERE ID=@noteId
            ]]>.Value
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@noteId", noteId)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            If dr.Read Then
                _Load(dr)
            Else
                Throw New ArgumentOutOfRangeException("noteId", "Cannot find specified contract note.")
            End If
        End Using
    End Sub

#End Region

#Region " Instance Methods "

    Public Sub Create(createdBy As String)
        ' With id at 0, the UPDATE in _Save matches nothing, so the batch inserts a new note.
        _id = 0
        _Save(createdBy)
    End Sub

    Public Sub Save(modifiedBy As String)
        If id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(modifiedBy As String)
        ' If the row has been deleted in the meantime, the UPDATE matches nothing and the batch
        ' inserts a new note, changing id.
        _Save(modifiedBy)
    End Sub

    Private Sub _Load(dReader As SqlDataReader)
        Me._id = dReader("ID")
        Me.contractId = dReader("ContractID")
        Me.noteDate = dReader("NoteDate")
        Me.note = dReader("Note")
        Me.shortDescription = Conversion.ToString(dReader("ShortDescription"))
        Me._enteredBy = dReader("EnteredBy")
        Me._enteredDate = dReader("EnteredDate")
        Me._editedBy = dReader("EditedBy")
        Me._editedDate = dReader("EditedDate")
    End Sub

    Private Sub _Save(modifiedBy As String)
        ' Upserts in one batch. It updates by ID and returns that ID when a row changed; otherwise
        ' it inserts with entered and edited stamps from the caller and the server time and
        ' returns the new identity. For example, id 0 matches nothing, so a row is inserted and id
        ' becomes its key.
        Dim sql As String = <![CDATA[
            UPDATE ContractNote
            SET
                ContractId=@contractId,
                NoteDate=@noteDate,
                Note=@note,
                ShortDescription=@shortDescription,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@noteId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @noteId;
            END

            ELSE BEGIN
                INSERT INTO ContractNote (
                    ContractId,
                    NoteDate,
                    Note, ShortDescription,
                    EnteredBy, EnteredDate,
                    EditedBy, EditedDate)
                VALUES (
                    @contractId,
                    @noteDate,
                    @note, @ShortDescription,
                    @modifiedBy, GETDATE(),
                    @modifiedBy, GETDATE());
                SELECT @@IDENTITY;
            END
            ]]>.Value
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            With cmd.Parameters
                .AddWithValue("contractId", Me.contractId)
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("noteId", Me.id)
                .AddWithValue("note", Me.note)
                .AddWithValue("noteDate", Me.noteDate)
                .AddWithValue("ShortDescription", shortDescription)
            End With
            ' The selected ID is read back so that a newly inserted note keeps its key and later
            ' saves update it.
            Me._id = cmd.ExecuteScalar
        End Using
    End Sub
#End Region

End Class
