' Loads one contract's setup checklist rows keyed by titleId and collects checks and unchecks in
' memory until SaveChanges writes them. The constructor fills _checklist from the database.
' UpdateItem records each change in _pendingUpdates or _pendingDeletions. SaveChanges runs all
' deletions and then all upserts inside one transaction, and empties both pending sets. _checklist
' keeps the rows as they were loaded, so GetItem and HasItem do not show pending or saved changes
' made through this object.
Imports System.Data.SqlClient

Public Class NewContractSetupCheckList
	Public Structure CheckListItem
		Public Property comments As String
		Public Property completedBy As String
		Public Property completedDate As Date
	End Structure

	Private _checklist As Dictionary(Of Integer, CheckListItem) = New Dictionary(Of Integer, CheckListItem)
	''' <summary>
	''' Keyed by titleId, with at most one pending entry per title, because UpdateItem removes any
	''' existing key before calling Add.
	''' </summary>
	Private _pendingUpdates As Dictionary(Of Integer, CheckListItem) = New Dictionary(Of Integer, CheckListItem)
	''' <summary>
	''' Titles to delete, kept free of duplicates. A title here can also be in _pendingUpdates,
	''' which is why SaveChanges deletes before it upserts.
	''' </summary>
	Private _pendingDeletions As List(Of Integer) = New List(Of Integer)

	Public Sub New(contractId As Integer)
		Using conn As New SqlConnection(Database.ConnectionString)
			conn.Open()

			Dim cmd As SqlCommand
			cmd = New SqlCommand("
	            SELECT * FROM NewContractSetupCheckList 
	            WHERE contractId=@contractId", conn)
			cmd.Parameters.AddWithValue("contractId", contractId)

			Dim dReader As SqlDataReader = cmd.ExecuteReader()

			_Load(dReader)
		End Using
	End Sub

	''' <summary>
	''' Throws KeyNotFoundException for a title that was not loaded, so call HasItem first.
	''' </summary>
	Public Function GetItem(titleId As Integer) As CheckListItem
		Return _checklist.Item(titleId)
	End Function

	Public Function HasItem(titleId As Integer) As Boolean
		Return _checklist.ContainsKey(titleId)
	End Function

	Public Sub UpdateItem(titleId As Integer, completed As Boolean, comments As String)
		If completed Then
			_pendingUpdates.Remove(titleId)

			Dim entry As CheckListItem
			With entry
				.comments = comments
				.completedBy = User.current.username
				.completedDate = Now
			End With

			_pendingUpdates.Add(titleId, entry)
		Else
			' Unchecking drops any pending update, so the last choice before saving is the one stored.
			_pendingUpdates.Remove(titleId)
			If Not _pendingDeletions.Contains(titleId) Then
				_pendingDeletions.Add(titleId)
			End If
		End If
	End Sub

	Public Sub SaveChanges(contractId As Integer)
		Using conn As New SqlConnection(Database.ConnectionString)
			conn.Open()

			Using transaction As SqlTransaction = conn.BeginTransaction()
				SaveChanges(contractId, conn, transaction)
				transaction.Commit()
			End Using
		End Using
	End Sub

	''' <summary>
	''' Runs on the caller's connection and transaction so the checklist can be saved together with
	''' other writes. Example: unchecking and then rechecking title 7 leaves 7 in both pending sets;
	''' the delete runs first and the upsert re-inserts the row, so the checked state wins.
	''' </summary>
	Public Sub SaveChanges(contractId As Integer, connection As SqlConnection, transaction As SqlTransaction)
		Dim cmd As SqlCommand
		' One command is reused for both statements. Its parameters are created once with
		' placeholder values, and only their values change per row.
		cmd = New SqlCommand("", connection, transaction)
		cmd.Parameters.AddWithValue("contractId", contractId)
		cmd.Parameters.AddWithValue("titleId", 0)
		cmd.Parameters.AddWithValue("comments", "")
		cmd.Parameters.AddWithValue("completedBy", User.current.username)

		'	Execute all pending deletions
		cmd.CommandText = "
            DELETE FROM NewContractSetupCheckList 
            WHERE contractId=@contractId AND titleId=@titleId"

		Dim k As Integer
		For Each k In _pendingDeletions
			cmd.Parameters("titleId").Value = k
			cmd.ExecuteNonQuery()
		Next

		'	Execute all pending updates
		cmd.CommandText = "
            UPDATE NewContractSetupCheckList 
            SET comments=@comments, completedBy=@completedBy, completedDate=GETDATE()
            WHERE contractId=@contractId AND titleId=@titleId;
            IF @@ROWCOUNT = 0
            INSERT INTO NewContractSetupCheckList
            (contractId, titleId, comments, completedBy, completedDate)
            VALUES (@contractId, @titleId, @comments, @completedBy, GETDATE())"

		' Each statement is an upsert: UPDATE runs first, and INSERT runs only when no row
		' matched. completedDate comes from GETDATE() at save time, not from the entry's
		' completedDate.
		Dim kvp As KeyValuePair(Of Integer, CheckListItem)
		For Each kvp In _pendingUpdates
			cmd.Parameters("titleId").Value = kvp.Key
			cmd.Parameters("comments").Value = kvp.Value.comments
			cmd.Parameters("completedBy").Value = kvp.Value.completedBy
			cmd.ExecuteNonQuery()
		Next

		' Cleared only after every command has run, so an exception here leaves both sets intact
		' for a retry.
		_pendingDeletions.Clear()
		_pendingUpdates.Clear()
	End Sub

	Private Sub _Load(dReader As SqlDataReader)
		While dReader.Read()
			Dim entry As New CheckListItem
			With entry
				.comments = CStr(dReader.Item("comments"))
				.completedBy = CStr(dReader.Item("completedBy"))
				.completedDate = CDate(dReader.Item("completedDate"))
			End With
			_checklist.Add(CInt(dReader.Item("titleId")), entry)
		End While
	End Sub

End Class
