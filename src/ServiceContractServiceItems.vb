''' <summary>
''' Holds a contract's service-item selections and a set of access, camera, overnight and tracking
''' text fields, and saves them inside a caller's transaction. Assigning serviceItems marks the list
''' as changed. _SaveServiceItems then replaces the contract's ContractServiceMap rows with one row
''' per list entry, and on every call it updates the ServiceContract text columns through
''' _FillParams. Update opens its own connection and transaction, runs _EmailImportantChanges and
''' commits. A single SqlCommand is reused for the delete, the inserts and the update, so its
''' parameter collection grows as each step runs.
''' </summary>
Public Class ServiceContractServiceItems
    ''' <summary>
    ''' Each entry becomes one map row: id goes into ServiceItemID, and EditedBy, EditedDate and
    ''' Checked are copied into the row unchanged.
    ''' </summary>
    Public Structure ServiceItemData
        Property id As Integer
        Property EditedBy As String
        Property EditedDate As String
        Property Checked As Boolean
    End Structure
    Public Property _serviceItems As List(Of ServiceItemData)
    ''' <summary>
    ''' Set to True only by the serviceItems setter. While it is False, _SaveServiceItems leaves
    ''' ContractServiceMap untouched.
    ''' </summary>
    Public Property _serviceItems_Changed As Boolean = False

    Public Property accessToOnlineFiles As String
    Public Property collaboratorEmail1 As String
    Public Property accessLevel1 As String
    Public Property collaboratorEmail2 As String
    Public Property accessLevel2 As String
    Public Property clientAccessToCams As String
    Public Property camsInstallBillable As String
    Public Property overnightNeeded As String
    Public Property overnightBillable As String
    Public Property SuperVisionClientId As String
    Public Property GoogleAnalyticsTag As String

#Region "Load Of Associated/Child Tables"
    Public Property serviceItems As List(Of ServiceItemData)
        Get
        End Get
        Set(value As List(Of ServiceItemData))
            ' Assigning through serviceItems is what causes the map rows to be rewritten on the
            ' next save. Writing _serviceItems directly does not set the flag.
            _serviceItems = value
            _serviceItems_Changed = True
        End Set
    End Property
#End Region

#Region "Update Of Associated/Child Tables"
    Public Sub Update(modifiedBy As String)
        Using conn As New SqlClient.SqlConnection(Database.ConnectionString)
            conn.Open()
            ' The commit is reached only if _EmailImportantChanges returns normally. An exception
            ' disposes the transaction without committing it.
            Using transaction = conn.BeginTransaction
                _EmailImportantChanges(modifiedBy, conn, transaction)

                transaction.Commit()
            End Using
        End Using
    End Sub

#Region "Email Important Changes"
    Private Sub _EmailImportantChanges(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim cmd As New SqlClient.SqlCommand("", connection, transaction)
    End Sub
#End Region

#Region "Save Items in their Associated Tables"
    Public Sub _SaveServiceItems(ContractID As Long, ModifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim cmd As New SqlClient.SqlCommand("", connection, transaction)
        ' contractId is added once and is shared by the DELETE, every INSERT and the final UPDATE.
        cmd.Parameters.AddWithValue("contractId", ContractID)

        Dim sqlClear = "
            DELETE FROM ContractServiceMap WHERE ServiceContractID=@contractId;"
        Dim sqlInsert = "
            INSERT INTO ContractServiceMap (ServiceContractID, ServiceItemID, EditedBy, EditedDate, Checked)
            VALUES (@contractId, @serviceItemId, @editedBy, @editedDate, @checked);"

        ' Deleting and then inserting makes the stored rows an exact copy of the list. An empty
        ' list leaves the contract with no map rows.
        If _serviceItems_Changed Then
            cmd.CommandText = sqlClear
            cmd.ExecuteNonQuery()

            cmd.CommandText = sqlInsert
            ' The insert parameters are created once with placeholder values, and only their Value
            ' changes for each item. For example, a list of 3 items issues 1 DELETE and then 3
            ' INSERTs on the same command.
            cmd.Parameters.AddWithValue("serviceItemId", 0)
            cmd.Parameters.AddWithValue("editedBy", "")
            cmd.Parameters.AddWithValue("editedDate", (DateExtensions.NullDate).Clip)
            cmd.Parameters.AddWithValue("checked", False)
            For Each data As ServiceItemData In _serviceItems
                cmd.Parameters("serviceItemId").Value = data.id
                cmd.Parameters("editedBy").Value = data.EditedBy
                cmd.Parameters("editedDate").Value = data.EditedDate
                cmd.Parameters("checked").Value = data.Checked
                cmd.ExecuteNonQuery()
            Next
        End If

        ' This update runs on every save, whether or not the item list changed.
        Dim sql = "UPDATE ServiceContract
            SET AccessToOnlineFiles=@AccessToOnlineFiles, CollaboratorEmail1=@CollaboratorEmail1, 
                AccessLevel1=@AccessLevel1, CollaboratorEmail2=@CollaboratorEmail2, AccessLevel2=@AccessLevel2, ClientAccessToCams=@ClientAccessToCams, 
				CamsInstallBillable=@CamsInstallBillable, OvernightNeeded=@OvernightNeeded, OvernightBillable=@OvernightBillable, 
				SuperVisionClientId=@SuperVisionClientId, GoogleAnalyticsTag=@GoogleAnalyticsTag  
				 WHERE ID=@contractId;"
        cmd.CommandText = sql
        ' Parameters left over from the inserts stay on the command. The UPDATE text does not
        ' reference them, so they have no effect.
        _FillParams(cmd.Parameters, ModifiedBy, ContractID)
        cmd.ExecuteNonQuery()
    End Sub

    Private Sub _FillParams(params As SqlClient.SqlParameterCollection, modifiedBy As String, ContractId As Long)
        With params
            .AddWithSafeValue("AccessToOnlineFiles", accessToOnlineFiles)
            .AddWithSafeValue("CollaboratorEmail1", collaboratorEmail1)
            .AddWithSafeValue("AccessLevel1", accessLevel1)
            .AddWithSafeValue("CollaboratorEmail2", collaboratorEmail2)
            .AddWithSafeValue("AccessLevel2", accessLevel2)
            .AddWithSafeValue("ClientAccessToCams", clientAccessToCams)
            .AddWithSafeValue("CamsInstallBillable", camsInstallBillable)
            .AddWithSafeValue("OvernightNeeded", overnightNeeded)
            .AddWithSafeValue("OvernightBillable", overnightBillable)
            .AddWithSafeValue("SuperVisionClientId", SuperVisionClientId)
            .AddWithSafeValue("GoogleAnalyticsTag", GoogleAnalyticsTag)
        End With
    End Sub

#End Region
#End Region

    Private Sub _LoadCommoditiesHauled()
    End Sub
End Class
