' Maps one row of the ProspectLoad table to an object and writes it back. The ID constructor reads
' the row through _Load. Save, Create and Update all end in _Save, which runs one batch: it
' updates the row with the current _id or, when no row matches, inserts one and stores the new
' identity in _id. Delete removes the row and resets _id to 0, so the same object would be
' inserted again on its next Save. Each call opens and closes its own connection.
Imports System.Data.SqlClient

Public Class ProspectLoad

    Public ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property
    ''' <summary>
    ''' Zero marks an object with no stored row. Save uses it to choose Create over Update, and
    ''' _Save and Delete overwrite it.
    ''' </summary>
    Private _id As Integer = 0
    ''' <summary>
    ''' These four are set only by _Load. _Save does not reread them, so after Create or Update they
    ''' keep the values last loaded, or their defaults on a new object.
    ''' </summary>
    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String

    Public Property prospectId As Integer
    Public Property contractSpecialistId As Integer = 0
    Public Property contractLoad As Double = 0.0
    Public Property contractOvernight As Double = 0.0
    Public Property travelLoad As Double = 0.0

    Public Sub New()
        ' Nothing
    End Sub

    ''' <summary>
    ''' Looks up one row by primary key. If none matches, ArgumentOutOfRangeException is thrown
    ''' instead of returning an empty object.
    ''' </summary>
    Public Sub New(loadId As Integer)
        Dim cmdText As String = <![CDATA[
            SELECT *
            FROM ProspectLoad
            WHERE ID=@loadId
            ]]>.Value

        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.Parameters.AddWithValue("loadId", loadId)

            Dim dReader As SqlDataReader = cmd.ExecuteReader()
            If dReader.Read() Then
                ' Populates current object
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException("loadId", "Cannot find specified prospect load.")
            End If
        End Using
    End Sub

    Public Sub Create(createdBy As String)
        ' -- Creates a new prospect load
        _id = 0
        _Save(createdBy)
    End Sub

    Public Sub Delete()
        Dim cmdText As String = "DELETE FROM ProspectLoad WHERE ID=@loadId"
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.Parameters.AddWithValue("loadId", _id)

            cmd.ExecuteNonQuery()
            ' Clearing _id means a later Save inserts a new row with the same field values rather
            ' than updating the deleted one.
            _id = 0
        End Using
    End Sub

    Public Sub Save(modifiedBy As String)
        ' Main handler for saving this object
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(modifiedBy As String)
        ' -- Updates a prospect load
        _Save(modifiedBy)
    End Sub

#Region "Database Methods"

    ''' <summary>
    ''' Columns other than TravelLoad (NULL gives NaN) are assigned through implicit conversion, so
    ''' a NULL in any of them throws InvalidCastException.
    ''' </summary>
    Private Sub _Load(ByVal dReader As SqlDataReader)
        ' Actually populates this current object with data
        _id = dReader("ID")
        prospectId = dReader("ProspectID")
        contractSpecialistId = dReader("ContractSpecialistId")
        contractLoad = dReader("ContractLoad")
        contractOvernight = dReader("ContractOverNight")
        travelLoad = Conversion.ToDouble(dReader("TravelLoad"))
        ' A read-only auto-property is backed by a field named with a leading underscore, so these
        ' lines set enteredBy and its siblings from inside the class.
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub

    Private Sub _Save(modifiedBy As String)
        ' Generalized save method for the create and update methods
        Dim cmdText As String = <![CDATA[
            UPDATE ProspectLoad
            SET
                ProspectID=@prospectId,
                ContractSpecialistID=@contractSpecialistId,
                ContractLoad=@contractLoad,
                ContractOverNight=@contractOvernight,
                TravelLoad=@travelLoad,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@loadId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @loadId;
            END

            ELSE BEGIN
                INSERT INTO ProspectLoad (
                    ProspectID,
                    ContractSpecialistID,
                    ContractLoad,
                    ContractOverNight,
                    TravelLoad,
                    EnteredBy, EnteredDate,
                    EditedBy, EditedDate)
                VALUES (
                    @prospectId,
                    @contractSpecialistId,
                    @contractLoad,
                    @contractOvernight,
                    @travelLoad,
                    @modifiedBy, GETDATE(),
                    @modifiedBy, GETDATE());
                SELECT @@IDENTITY;
            END
            ]]>.Value
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand(cmdText, cn)
            With cmd.Parameters
                ' _id drives the WHERE clause. On a new object it is 0, so the update branch is
                ' expected to match nothing and the insert runs.
                .AddWithValue("loadId", _id)
                .AddWithValue("modifiedBy", modifiedBy)

                .AddWithValue("prospectId", prospectId)
                .AddWithValue("contractSpecialistId", contractSpecialistId)
                .AddWithValue("contractLoad", contractLoad)
                .AddWithValue("contractOvernight", contractOvernight)
                .AddWithSafeValue("travelLoad", travelLoad)
            End With

            ' ExecuteScalar returns the ID from whichever branch ran: the unchanged _id after a
            ' matched update, or @@IDENTITY after an insert, which CInt narrows to Integer. For
            ' example, Update on ID 42 whose row was since deleted matches nothing, inserts, and
            ' leaves _id at the new identity.
            _id = CInt(cmd.ExecuteScalar())
        End Using
    End Sub

#End Region

End Class
