''' <summary>
''' Holds four driver-application settings for a service contract and writes them to that contract's
''' ServiceContract row. _SaveDriverApplication builds an UPDATE keyed by the contract ID and has
''' _FillParams bind the current property values and the editor name. It runs on the caller's
''' connection and transaction, so commit and rollback stay with the caller.
''' </summary>
Public Class ServiceContractDriverApplication

#Region "Properties"
    Public Property AppIncludePSP As Boolean = False
    Public Property ApplicationSubmissionEmail As String = ""
    Public Property UsesDPQ As Boolean = False
    Public Property UsesCBC As Boolean = False
#End Region

#Region "Load Of Associated/Child Tables"
#End Region
#Region "Update Of Associated/Child Tables"
#Region "Save Items in their Associated Tables"
    ''' <summary>
    ''' The connection must already be open and the transaction must belong to it. If no row has the
    ''' given ID, nothing is updated and no error is raised.
    ''' </summary>
    Public Sub _SaveDriverApplication(ContractID As Long, ModifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim sql = "
            UPDATE ServiceContract
            SET AppIncludePSP=@AppIncludePSP, ApplicationSubmissionEmail=@ApplicationSubmissionEmail,
				UsesDPQ = @UsesDPQ, UsesCBC=@UsesCBC,
                EditedBy=@modifiedBy,
				EditedDate=GETDATE()  
            WHERE ID=@contractId;"
        Dim cmd = New SqlClient.SqlCommand(sql, connection, transaction)
        cmd.Parameters.AddWithValue("contractId", ContractID)
        _FillParams(cmd.Parameters, ModifiedBy)
        cmd.ExecuteNonQuery()
    End Sub

    Private Sub _FillParams(params As SqlClient.SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithValue("AppIncludePSP", AppIncludePSP)
            .AddWithValue("ApplicationSubmissionEmail", ApplicationSubmissionEmail)
            .AddWithValue("UsesDPQ", UsesDPQ)
            .AddWithValue("UsesCBC", UsesCBC)
            .AddWithSafeValue("modifiedBy", modifiedBy)
        End With
    End Sub

#End Region

#End Region

End Class
