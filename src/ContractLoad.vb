' Maps one ContractLoad row, which links a contract to a specialist and holds contract, overnight
' and travel load figures, to an object that can be loaded, created, updated or deleted. Create,
' Update and Delete each open one connection and first pass it to _EmailImportantChanges. That
' method compares the specialist stored in the database with the one in memory and, when they
' differ, writes an AutomationServer_EmailsSent record before the caller's own write runs.
' _FillParams supplies the same parameter set to both the INSERT and the UPDATE, and Save chooses
' between them by whether id is still 0.
Imports System.Data.SqlClient

Public Class ContractLoad
    Property contractId As Integer
    ''' <summary>
    ''' A default of 0 means a new object has no specialist assigned. Delete also sets this to 0 so
    ''' that the change check sees the specialist being removed.
    ''' </summary>
    Property contractSpecialistId As Integer = 0
    Property contractLoad As Double = 0
    Property contractOvernight As Double = 0
    Property travelLoad As Double = 0
    ''' <summary>Database level ID</summary>
    Public ReadOnly Property id As Integer = 0


    Public ReadOnly Property enteredDate As Date

    Public ReadOnly Property enteredBy As String

    Public ReadOnly Property editedDate As Date

    Public ReadOnly Property editedBy As String


#Region " Constructors "

    Public Sub New()
        'this constructor is used for creation of new data item only (Create method); do not load an object this way
    End Sub

    ''' <summary>
    ''' Loads by ID. A missing row throws ArgumentOutOfRangeException instead of returning an empty
    ''' object.
    ''' </summary>
    Public Sub New(loadId As Integer)
        'this constructor is used for loading existing objects
        Dim sql As String = <![CDATA[
            SELECT *
            FROM ContractLoad
            WHERE ID=@loadId
            ]]>.Value
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("loadId", loadId)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            If dr.Read Then
                _Load(dr)
            Else
                Throw New ArgumentOutOfRangeException("loadId", "Cannot find specified contract load.")
            End If
        End Using
    End Sub
#End Region

#Region " Instance Methods "

    Public Sub Create(createdBy As String)
        ' Clearing id means the change check looks up ID 0 rather than any row this object was
        ' previously saved as. The INSERT then gets a fresh identity.
        _id = 0
        _Create(createdBy)
    End Sub

    Public Sub Delete(deletedBy As String)
        Dim sql As String = "DELETE FROM ContractLoad WHERE ID=@loadId"
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            ' Zeroing the specialist before the change check makes a delete read as a change from
            ' the stored specialist to 0. When a specialist was assigned, that person and the
            ' fixed recipients are notified.
            Me.contractSpecialistId = 0
            ' The notification runs on the same connection before the DELETE, while the row still
            ' exists so its stored specialist can be read.
            _EmailImportantChanges(deletedBy, conn)
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("loadId", Me.id)
            cmd.ExecuteNonQuery()
            ' id returns to 0 so a later Save inserts a new row instead of updating the deleted
            ' one.
            _id = 0
        End Using
    End Sub

    Public Sub Save(modifiedBy As String)
        If id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(modifiedBy As String)
        _Update(modifiedBy)
    End Sub


    Private Sub _Load(dReader As SqlDataReader)
        Me._id = dReader("ID")
        Me.contractId = dReader("ContractId")
        Me.contractSpecialistId = dReader("ContractSpecialistId")
        Me.contractLoad = dReader("ContractLoad")
        Me.contractOvernight = dReader("ContractOverNight")
        Me.travelLoad = Conversion.ToDouble(dReader("TravelLoad"))

        Me._enteredBy = dReader("EnteredBy")
        Me._enteredDate = dReader("EnteredDate")
        Me._editedBy = dReader("EditedBy")
        Me._editedDate = dReader("EditedDate")
    End Sub


    Private Sub _Create(modifiedBy As String)
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            ' The change check has to read the database before this write alters it, so it runs
            ' ahead of the INSERT.
            _EmailImportantChanges(modifiedBy, conn)
            Dim cmd As New SqlCommand("INSERT INTO ContractLoad (ContractID,ContractSpecialistID,ContractLoad,ContractOverNight,TravelLoad,EnteredBy,EnteredDate,EditedBy,EditedDate)
                VALUES (@contractId,@contractSpecialistId,@contractLoad,@contractOvernight,@travelLoad,@modifiedBy,GETDATE(),@modifiedBy,GETDATE());
                SELECT @@IDENTITY;", conn)
            _FillParams(cmd.Parameters, modifiedBy)
            ' SELECT @@IDENTITY ends the batch and is the scalar returned, so id becomes the new
            ' row's key.
            Me._id = cmd.ExecuteScalar
        End Using
    End Sub

    Private Sub _Update(modifiedBy As String)
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            ' The check runs before the UPDATE so it still reads the old specialist. After the
            ' UPDATE, stored and in-memory values would match and no email would be written.
            _EmailImportantChanges(modifiedBy, conn)
            Dim cmd As New SqlCommand("UPDATE ContractLoad
                SET ContractID=@contractId, ContractSpecialistID=@contractSpecialistId,
                    ContractLoad=@contractLoad, ContractOverNight=@contractOvernight,
                    TravelLoad=@travelLoad, EditedBy=@modifiedBy, EditedDate=GETDATE()
                WHERE ID=@loadId;", conn)
            _FillParams(cmd.Parameters, modifiedBy)
            ' If no row has this id, nothing is updated, no error is raised and id stays
            ' unchanged.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub _FillParams(params As SqlParameterCollection, modifiedBy As String)
        With params
            ' loadId is added for both statements even though the INSERT text never references it.
            ' Unreferenced parameters are passed to SQL Server without error.
            .AddWithValue("loadId", Me.id)
            .AddWithValue("modifiedBy", modifiedBy)
            .AddWithValue("contractId", Me.contractId)
            .AddWithValue("contractSpecialistId", Me.contractSpecialistId)
            .AddWithValue("contractLoad", Me.contractLoad)
            .AddWithValue("contractOvernight", Me.contractOvernight)
            .AddWithSafeValue("travelLoad", Me.travelLoad)
        End With
    End Sub


    Private Sub _EmailImportantChanges(modifiedBy As String, connection As SqlConnection)
        ' One command object is reused for every lookup. Its text changes between queries while
        ' the loadId and contractId parameters stay attached.
        Dim cmd As New SqlCommand("", connection)
        cmd.Parameters.AddWithValue("loadId", Me.id)
        cmd.Parameters.AddWithValue("contractId", Me.contractId)
        cmd.CommandText = "SELECT cust.Name
            FROM ServiceContract sc LEFT JOIN Customer cust ON cust.ID=sc.CustomerID
            WHERE sc.ID=@contractId"
        ' Looks up the customer name that appears in the email heading beside the contract ID.
        Dim custName As String = Conversion.ToString(cmd.ExecuteScalar)
        'email notification settings
        Dim changesFound As Boolean = False
        ' A HashSet drops duplicate addresses, so anyone already on the list, or the same person
        ' as both old and new specialist, is mailed only once.
        Dim emailsTo As New HashSet(Of String) From {
            "manager@company.example",
            "operations@company.example",
            "dispatch@company.example",
            "accounting@company.example",
            "office@company.example"
        }
        Dim email As New System.Text.StringBuilder($"At timestamp {Now}, user {modifiedBy} made these changes to the contract {custName} - {Me.contractId}:{vbCrLf}")
        cmd.CommandText = "SELECT contractSpecialistId FROM ContractLoad WHERE ID=@loadId"
        Dim oldSpecialistId As Integer = Conversion.ToInteger(cmd.ExecuteScalar())
        ' For example, if the stored specialist is 12 and the object holds 15, both employees are
        ' looked up and their emails join the recipients. The body then reads "Specialist changed
        ' from '<name of 12> - 12' to '<name of 15> - 15'".
        If oldSpecialistId <> Me.contractSpecialistId Then
            changesFound = True
            Dim oldSpecialistName As String = Nothing
            Dim oldSpecialistEmail As String = Nothing
            Dim newSpecialistName As String = Nothing
            Dim newSpecialistEmail As String = Nothing
            cmd.CommandText = "SELECT LastName+', '+FirstName, Email FROM Employee WHERE ID=@specialistId"
            ' specialistId is added only inside this branch. It then serves the second lookup by
            ' changing its Value rather than adding a new parameter.
            cmd.Parameters.AddWithValue("specialistId", oldSpecialistId)
            Using dr As SqlDataReader = cmd.ExecuteReader()
                If dr.Read() Then
                    oldSpecialistName = dr(0)
                    oldSpecialistEmail = dr(1)
                End If
            End Using
            cmd.Parameters("specialistId").Value = Me.contractSpecialistId
            Using dr As SqlDataReader = cmd.ExecuteReader()
                If dr.Read() Then
                    newSpecialistName = dr(0)
                    newSpecialistEmail = dr(1)
                End If
            End Using
            ' An employee who is not found, or who has no email, leaves the variable Nothing or
            ' empty, and IsNullOrEmpty skips it.
            If Not String.IsNullOrEmpty(oldSpecialistEmail) Then emailsTo.Add(oldSpecialistEmail)
            If Not String.IsNullOrEmpty(newSpecialistEmail) Then emailsTo.Add(newSpecialistEmail)
            email.AppendFormat("Specialist changed from '{0} - {1}' to '{2} - {3}'", oldSpecialistName, oldSpecialistId, newSpecialistName, Me.contractSpecialistId)
            email.AppendLine()
        End If
        ' Only the specialist is compared, so changing the load figures alone produces no email.
        If changesFound Then
            email.AppendLine()
            Dim BackgroundServerEmail As New AutomationServer_EmailsSent()
            ' The recipients are joined with semicolons into a single To string.
            BackgroundServerEmail.EmailTo = String.Join(";", emailsTo)
            BackgroundServerEmail.EmailSubject = "Notification of Changes to Service Contract"
            BackgroundServerEmail.EmailBody = email.ToString()
            ' The email record is written on the caller's connection, before the contract load
            ' write that follows in the caller.
            BackgroundServerEmail.Create(connection)
        End If
    End Sub
#End Region


End Class
