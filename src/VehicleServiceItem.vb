' Reads, inserts, updates and deletes rows of the VehicleServiceItems table, each row being one
' service entry for a vehicle. The id constructor loads a row and turns nullable columns into
' Nothing. Save calls Create when id is 0 and Update otherwise. Create and Update both fill their
' parameters through _FillParams, so they share the same rules for mapping empty values to DBNull.
' The shared Delete removes a row by id without loading it.
Imports System.Data.SqlClient

Public Class VehicleServiceItem

    ''' <summary>
    ''' Stays 0 until Create stores the new identity, and Save uses that 0 to choose an insert.
    ''' </summary>
    Public ReadOnly Property id As Integer = 0
    Public Property vehicleId As Integer
    Public Property contractId As Integer
    Public Property scheduleId As Integer? = Nothing
    Public Property mechanic As String
    Public Property label As String
    Public Property description As String
    ''' <summary>
    ''' Defaults to the moment the object is built, so a new item records today unless the caller
    ''' sets another date.
    ''' </summary>
    Public Property serviceDate As Date = Now
    Public Property nextServiceDate As Date? = Nothing
    Public Property miles As Integer? = Nothing
    Public Property cost As Double? = Nothing

    ''' <summary>
    ''' These defaults are never sent to the database, because Create and Update write GETDATE() on
    ''' the server and send only the user name.
    ''' </summary>
    Public Property enteredDate As Date = Now
    Public Property enteredBy As String
    Public Property editedDate As Date = Now
    Public Property editedBy As String


    ''' <summary>
    ''' Works only by id; an id with no row deletes nothing and raises no error.
    ''' </summary>
    Public Shared Sub Delete(itemId As Integer)
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand("DELETE FROM VehicleServiceItems WHERE id=@itemId", cn)
            cmd.Parameters.AddWithValue("itemId", itemId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    Public Sub New()
    End Sub


    ''' <summary>
    ''' Throws ArgumentOutOfRangeException when no row has this id; otherwise it copies every column
    ''' into the properties.
    ''' </summary>
    Public Sub New(itemId As Integer)
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            Dim cmd As New SqlCommand("SELECT * FROM VehicleServiceItems WHERE id=@itemId", cn)
            cmd.Parameters.AddWithValue("itemId", itemId)
            Dim oReader As SqlDataReader = cmd.ExecuteReader()
            If Not oReader.Read() Then
                Throw New ArgumentOutOfRangeException("itemId", "Cannot find specified vehicle service item.")
            End If

            _id = oReader("id")
            vehicleId = Conversion.ToInteger(oReader("vehicleId"))

            ' Each nullable column is tested with IsDBNull first, so a database NULL becomes
            ' Nothing instead of failing the conversion.
            If IsDBNull(oReader("mechanic")) Then
                mechanic = Nothing
            Else
                mechanic = oReader("mechanic")
            End If

            If IsDBNull(oReader("scheduleId")) Then
                scheduleId = Nothing
            Else
                scheduleId = CInt(oReader("scheduleId"))
            End If

            label = oReader("label")
            description = oReader("description")
            serviceDate = oReader("serviceDate")

            If IsDBNull(oReader("nextServiceDate")) Then
                nextServiceDate = Nothing
            Else
                nextServiceDate = CDate(oReader("nextServiceDate"))
            End If

            If IsDBNull(oReader("miles")) Then
                miles = Nothing
            Else
                miles = CInt(oReader("miles"))
            End If

            If IsDBNull(oReader("cost")) Then
                cost = Nothing
            Else
                cost = CDbl(oReader("cost"))
            End If

            contractId = Conversion.ToInteger(oReader("contractId"))

            enteredBy = oReader("enteredBy")
            enteredDate = oReader("enteredDate")
            editedBy = oReader("editedBy")
            editedDate = oReader("editedDate")
        End Using
    End Sub


    Public Sub Create(createdBy As String)
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            ' The INSERT and SELECT @@IDENTITY run in one batch, so ExecuteScalar returns the new
            ' row's id.
            Dim cmd As New SqlCommand("INSERT INTO VehicleServiceItems (vehicleId, scheduleId, label, description,
                    serviceDate, nextServiceDate, miles, cost, mechanic, contractId,
                    enteredDate, enteredBy, editedDate, editedBy)
                VALUES (@vehicleId, @scheduleId, @label, @description, 
                    @serviceDate, @nextServiceDate, @miles, @cost, @mechanic, @contractId,
                    GETDATE(), @modifiedBy, GETDATE(), @modifiedBy);
                SELECT @@IDENTITY;", cn)

            _FillParams(cmd.Parameters, createdBy)
            _id = cmd.ExecuteScalar()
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
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()

            ' Matches the row by @itemId, which _FillParams takes from id; if no row has that id,
            ' nothing changes and no error is raised.
            Dim cmd As New SqlCommand("UPDATE VehicleServiceItems SET vehicleId=@vehicleId, scheduleId=@scheduleId, 
                    label=@label, description=@description, serviceDate=@serviceDate, 
                    nextServiceDate=@nextServiceDate, miles=@miles, cost=@cost, 
                    mechanic=@mechanic, contractId=@contractId,
                    editedDate=GETDATE(), editedBy=@modifiedBy
                WHERE id=@itemId", cn)
            _FillParams(cmd.Parameters, modifiedBy)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    Private Sub _FillParams(params As SqlParameterCollection, modifiedBy As String)
        params.AddWithValue("itemId", id)
        ' A vehicleId of 0 or less is stored as NULL; for example, an unset vehicleId of 0 writes
        ' NULL rather than 0.
        params.AddWithValue("vehicleId", If(vehicleId > 0, vehicleId, DBNull.Value))
        ' CObj gives If() a common Object type for the String and DBNull branches, so a Nothing
        ' mechanic is sent as DBNull.
        params.AddWithValue("mechanic", If(CObj(mechanic), DBNull.Value))
        ' For a nullable value, If() returns the boxed value when it has one and DBNull when it is
        ' Nothing.
        params.AddWithValue("scheduleId", If(scheduleId, DBNull.Value))
        params.AddWithValue("label", label)
        params.AddWithValue("description", description)
        params.AddWithValue("serviceDate", serviceDate)
        params.AddWithValue("nextServiceDate", If(nextServiceDate, DBNull.Value))
        params.AddWithValue("miles", If(miles, DBNull.Value))
        params.AddWithValue("cost", If(cost, DBNull.Value))
        params.AddWithValue("modifiedBy", modifiedBy)
        ' Unlike vehicleId, contractId is sent unchanged, so 0 is stored as 0.
        params.AddWithValue("contractId", contractId)
    End Sub
End Class
