Option Strict On

Imports System.Data.SqlClient

Public Class ContactTaskType

	''' <summary>
	''' ID of the ContactTaskType in the database.
	''' </summary>
	Public ReadOnly Property id As Integer

	''' <summary>
	''' Date and time that the ContactTaskType was entered or imported.
	''' </summary>
	Public ReadOnly Property enteredDate As Date

	''' <summary>
	''' Login with which the ContactTaskType was entered/imported.
	''' </summary>
	Public ReadOnly Property enteredBy As String

	''' <summary>
	''' Date and time of the last edit for the ContactTaskType.
	''' </summary>
	Public ReadOnly Property editedDate As Date

	''' <summary>
	''' Login with which the ContactTaskType was last edited or null for system maintained ContactTaskTypes.
	''' </summary>
	Public ReadOnly Property editedBy As String

	''' <summary>
	''' Name of the ContactTaskType.
	''' </summary>
	Public Property name As String

	''' <summary>
	''' Description of the contact task type.
	''' </summary>
	Public Property description As String

	''' <summary>
	''' Amount the definition chooses to bill for performing this task.
	''' </summary>
	Public Property billableAmount As Double

	''' <summary>
	''' Name of matching QuickBooks Item to use when invoicing tasks.
	''' </summary>
	Public Property qbItemName As String

	''' <summary>
	''' Is this task requirement a pre-existing qualification for drivers.
	''' </summary>
	Public Property driverPreQual As Boolean

	Private _statePrices As Dictionary(Of String, Double)
	Public Property statePrices As Dictionary(Of String, Double)
		Get
			' The prices load on first read, so this never returns Nothing. Once read,
			' _statePrices is set and Create/Update will rewrite the state rows.
			_LoadStatePrices()
			Return _statePrices
		End Get
		Set
			_statePrices = Value
		End Set
	End Property

	''' <summary>
	''' Get the A/R Item name for the specified contact task type.
	''' </summary>
	Public Shared Function GetQBItemName(typeId As Integer) As String

		Using connection As New SqlConnection(Database.ConnectionString)
			connection.Open()

			Dim command As New SqlCommand("SELECT ISNULL(QBItemName,'') FROM ContactTaskType WHERE ID=@TypeId", connection)
			command.Parameters.AddWithValue("TypeId", typeId)
			Dim result = Conversion.ToString(command.ExecuteScalar())

			' A NULL or empty QBItemName comes back as "NA".
			If result.Length <> 0 Then Return result Else Return "NA"
		End Using
	End Function

	''' <summary>
	''' Get the rate of the specified contact task type for the specified customer.
	''' </summary>
	Public Shared Function GetRate(TaskId As Integer, customerId As Integer) As Double

		Using connection As New SqlConnection(Database.ConnectionString)
			connection.Open()

			' Both parameters are added before any text is set, so the fallback query below
			' reuses the same command.
			Dim command As New SqlCommand("", connection)
			command.Parameters.AddWithValue("TaskId", TaskId)
			command.Parameters.AddWithValue("CustomerId", customerId)
			command.CommandText = "SELECT ISNULL(Price,0) From CustomerPricing WHERE CustomerID=@CustomerId AND TaskID=@TaskId"
			' ExecuteScalar returns Nothing only when no CustomerPricing row exists. A row
			' with a NULL Price yields 0 and does not fall back to the default amount.
			Dim Rate = command.ExecuteScalar
			If Rate Is Nothing Then
				command.CommandText = "SELECT ISNULL(BillableAmount,0) FROM ContactTaskType WHERE ID=@TaskId"
				Rate = command.ExecuteScalar
			End If

			' If neither query returns a row, Rate stays Nothing and CDbl gives 0.
			Return CDbl(Rate)

		End Using

	End Function

	''' <summary>
	''' Returns ID to name pairs, sorted by name.
	''' </summary>
	Public Shared Function List() As OrderedDictionary(Of Integer, String)

		Dim result As New OrderedDictionary(Of Integer, String)
		Dim query = <![CDATA[
            SELECT ID, Name
            FROM ContactTaskType
            ORDER BY Name
            ]]>.Value

		Using connection As New SqlConnection(Database.ConnectionString)
			connection.Open()

			Dim command As New SqlCommand(query, connection),
				reader = command.ExecuteReader
			While reader.Read
				result.Add(CInt(reader(0)), CStr(reader(1)))
			End While

		End Using

		Return result

	End Function

	Public Sub New()
		_id = 0
	End Sub

	''' <summary>
	''' Create a ContactTaskType from the database.
	''' </summary>
	Public Sub New(typeId As Integer)
		_id = 0

		Dim query = <![CDATA[
            SELECT *
            FROM ContactTaskType
            WHERE ID=@typeId
            ]]>.Value

		Using connection As New SqlConnection(Database.ConnectionString)
			connection.Open()

			Dim command As New SqlCommand(query, connection)
			command.Parameters.AddWithValue("@typeId", typeId)
			Dim dReader = command.ExecuteReader

			If dReader.Read Then
				_Load(dReader)
			Else
				' Thrown when no row has this ID.
				Throw New ArgumentOutOfRangeException("typeId", "Cannot find specified contact task type.")
			End If

		End Using
	End Sub

	Public Sub Create(createdBy As String)
		Dim isOBDAVIO = CompanySettings.LoadCached.isOBDAVIO
		' The placeholders become the DriverPreQual column and parameter only when isOBDAVIO
		' is on; otherwise they are removed, leaving a plain four-column insert.
		Dim query = <![CDATA[
            INSERT INTO ContactTaskType (
                Name,
                Description,
                BillableAmount,
                QBItemName,
                EnteredBy, EnteredDate,
                EditedBy, EditedDate
                @tcsfields)
            VALUES (
                @name,
                @description,
                @billableAmount,
                @qbItemName,
                @modifiedBy, GETDATE(),
                @modifiedBy, GETDATE()
                @tcsparams);
            SELECT @@IDENTITY;]]>.Value.Replace("@tcsfields", If(isOBDAVIO, ",DriverPreQual", String.Empty)).Replace("@tcsparams", If(isOBDAVIO, ",@DriverPreQual", String.Empty))

		Using connection As New SqlConnection(Database.ConnectionString)
			connection.Open()

			Dim command As New SqlCommand(query, connection)
			_AddParams(command.Parameters, createdBy)
			' SELECT @@IDENTITY returns the new row's ID, so state prices saved below point at
			' it.
			_id = CInt(command.ExecuteScalar)

			If Not _statePrices Is Nothing Then
				_SaveStates(connection)
			End If

		End Using

		DataEventing.RaiseCreationEvent(_id, name)

	End Sub

	''' <summary>
	''' Delete this ContactTaskType record.
	''' </summary>
	Public Sub Delete()

		' Refuses deletion while any CustomerContactTask row references this type. The check
		' runs on its own connection, before the delete.
		If _IsUsed() Then
			Dim message = "This item is used in at least one record. It cannot be deleted."
			Throw New InvalidOperationException(message)
		End If

		Dim query = <![CDATA[
            DELETE FROM ContactTaskType WHERE ID=@typeId;
            DELETE FROM CustomerContactTAskPricingByState WHERE TaskID=@typeId;
            ]]>.Value

		Using connection As New SqlConnection(Database.ConnectionString)
			connection.Open()

			Dim command As New SqlCommand(query, connection)
			command.Parameters.AddWithValue("typeId", _id)
			command.ExecuteNonQuery()

			DataEventing.RaiseDeletionEvent(_id)
			' With an ID of 0, a later Save inserts a new record.
			_id = 0	'	Mark this object as no longer referring to the database.

		End Using

	End Sub

	''' <summary>
	''' other must not be Nothing. Comparing statePrices loads the prices for both objects.
	''' </summary>
	Public Function IsEqualTo(other As ContactTaskType) As Boolean
		Return _id = other._id AndAlso
			_enteredDate = other._enteredDate AndAlso
			_enteredBy = other._enteredBy AndAlso
			_editedDate = other._editedDate AndAlso
			_editedBy = other._editedBy AndAlso
			name = other.name AndAlso
			description = other.description AndAlso
			billableAmount = other.billableAmount AndAlso
			qbItemName = other.qbItemName AndAlso
			driverPreQual = other.driverPreQual AndAlso
			ObjectExtensions.IsEqualTo(statePrices, other.statePrices)
	End Function

	Public Sub Save(modifiedBy As String)
		' An ID of 0 means the object was never stored or has been deleted.
		If _id = 0 Then
			Create(modifiedBy)
		Else
			Update(modifiedBy)
		End If
	End Sub

	Public Sub Update(modifiedBy As String)
		Dim isOBDAVIO = CompanySettings.LoadCached.isOBDAVIO
		' Like Create, the DriverPreQual assignment is included only when isOBDAVIO is on.
		Dim query = <![CDATA[
            UPDATE ContactTaskType
            SET
                Name=@name,
                Description=@description,
                BillableAmount=@billableAmount,
                QBItemName=@qbItemName,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
                @tcsfields
            WHERE ID=@taskId;]]>.Value.Replace("@tcsfields", If(isOBDAVIO, ",DriverPreQual=@driverPreQual", String.Empty))

		Using connection As New SqlConnection(Database.ConnectionString)
			connection.Open()

			Dim command As New SqlCommand(query, connection)
			_AddParams(command.Parameters, modifiedBy)
			command.ExecuteNonQuery()

			'	Apply a set children values if they were specified:

			If Not _statePrices Is Nothing Then
				_SaveStates(connection)
			End If

		End Using

		DataEventing.RaiseUpdateEvent(_id, name)

	End Sub

	Private Sub _AddParams(ByVal params As SqlParameterCollection, modifiedBy As String)
		With params
			.AddWithValue("modifiedBy", modifiedBy)
			.AddWithValue("taskId", _id)
			.AddWithValue("name", name)
			.AddWithValue("description", description)
			.AddWithValue("billableAmount", billableAmount)
			.AddWithValue("qbItemName", qbItemName)
			.AddWithValue("driverPreQual", driverPreQual)
		End With
	End Sub

#Region "Database Interaction: Loading"
	Private Function _IsUsed() As Boolean

		Dim query = "SELECT COUNT(*) FROM CustomerContactTask WHERE TaskID=@typeId"

		Using connection As New SqlConnection(Database.ConnectionString)
			connection.Open()

			Dim command As New SqlCommand(query, connection)
			command.Parameters.AddWithValue("typeId", _id)
			' A count above zero converts to True.
			Return CBool(command.ExecuteScalar)

		End Using
	End Function

	Private Sub _Load(dReader As SqlDataReader)
		_id = CInt(dReader("ID"))
		_name = CStr(dReader("Name"))
		_description = CStr(dReader("Description"))
		_billableAmount = CDbl(dReader("BillableAmount"))
		_qbItemName = Conversion.ToString(dReader("QBItemName"))
		_enteredBy = CStr(dReader("EnteredBy"))
		_enteredDate = CDate(dReader("EnteredDate"))
		_editedBy = Conversion.ToString(dReader("EditedBy"))
		_editedDate = CDate(dReader("EditedDate"))

		' Without isOBDAVIO the column is not read and driverPreQual keeps its default of
		' False.
		If CompanySettings.LoadCached.isOBDAVIO Then
			_driverPreQual = Conversion.ToBoolean(dReader("DriverPreQual"))
		End If
	End Sub

	''' <summary>
	''' Loads only once. When isOBDAVIO is off, the dictionary stays empty and is never filled.
	''' </summary>
	Private Sub _LoadStatePrices()

		If Not _statePrices Is Nothing Then Return
		' Filled here and kept only once every row is read, so a failed read leaves no partial
		' dictionary for Create/Update to write over the stored prices.
		Dim prices As New Dictionary(Of String, Double)
		If Not CompanySettings.LoadCached.isOBDAVIO Then
			_statePrices = prices
			Return
		End If

		Dim query = <![CDATA[
            SELECT s.[State], p.Price
            FROM [State] s
            LEFT JOIN CustomerContactTaskPricingByState p ON s.[State] = p.[State]
                AND TaskID=@typeId
            ORDER BY s.[State]
            ]]>.Value

		Using connection As New SqlConnection(Database.ConnectionString)
			connection.Open()

			Dim command As New SqlCommand(query, connection)
			command.Parameters.AddWithValue("typeId", _id)
			Dim dreader = command.ExecuteReader

			While dreader.Read
				' The LEFT JOIN yields one entry per row in State, so states without a price
				' row still get a key.
				prices.Add(CType(dreader(0), String), Conversion.ToDouble(dreader(1)))
			End While

		End Using
		_statePrices = prices

	End Sub

	''' <summary>
	''' Rewrites every state price for this task: all existing rows are deleted, then the
	''' dictionary goes into one multi-row INSERT. For example, {"CA": 12.5, "NV": NaN} stores
	''' CA at 12.5 and NV at 0.
	''' </summary>
	Private Sub _SaveStates(connection As SqlConnection)
		Dim clearQuery = <![CDATA[
            DELETE FROM CustomerContactTaskPricingByState WHERE TaskID=@taskId;
            ]]>.Value

		Dim insertQuery = <![CDATA[
            INSERT INTO CustomerContactTaskPricingByState (
                State, TaskID, Price)
            VALUES -- values will be inserted below:

            ]]>.Value

		Dim command As New SqlCommand("", connection)
		command.Parameters.AddWithValue("taskId", _id)

		'	Clear stale children.
		command.CommandText = clearQuery
		command.ExecuteNonQuery()

		'	Save current children.
		Dim somethingSet As Boolean = False
		Dim index As Integer = 0
		For Each pair In _statePrices

			Dim val = pair.Value
			' NaN marks a state without a price. It is written as 0 only when at least one
			' other state has a real value.
			If Double.IsNaN(val) Then
				val = 0.0
			Else
				somethingSet = True
			End If

			' Parameters are numbered per entry, giving @state0/@price0, @state1/@price1 and
			' so on, so each VALUES tuple has its own pair while sharing @taskId.
			command.Parameters.AddWithValue("state" & index, pair.Key)
			command.Parameters.AddWithValue("price" & index, val)
			insertQuery &= "(@state" & index & ",@taskId,@price" & index & "),"
			index += 1

		Next

		' When the dictionary is empty or every value is NaN, nothing is inserted, so the
		' delete above leaves the task with no state prices.
		If Not somethingSet Then Return

		' Drops the comma after the last VALUES tuple.
		insertQuery = insertQuery.Substring(0, insertQuery.Length - 1)
		command.CommandText = insertQuery
		command.ExecuteNonQuery()

	End Sub
#End Region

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
