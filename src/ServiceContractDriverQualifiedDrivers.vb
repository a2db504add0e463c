' Replaces the set of agency ids mapped to one contract in ContractAgencyMap, using the caller's
' connection and transaction. Assigning assignedAgencyIds marks the list as changed. A save then
' deletes the contract's existing rows and inserts one row for each id.
Imports System.Data.SqlClient
Public Class ServiceContractDriverQualifiedDrivers
    Private _assignedAgencyIds As List(Of Integer)
    ''' <summary>
    ''' Starts True, so a save on a fresh instance rewrites the mappings, and the list must already
    ''' be set because a Nothing list makes the loop throw.
    ''' </summary>
    Private _assignedAgencyIds_Changed As Boolean = True

    Public Property assignedAgencyIds As List(Of Integer)
        Get
            Return _assignedAgencyIds
        End Get
        Set(value As List(Of Integer))
            _assignedAgencyIds = value
            _assignedAgencyIds_Changed = True

        End Set
    End Property

    Public Sub _SaveDriverQualfiedDrivers(ContractID As Long, ModifiedBy As String, connection As SqlConnection, transaction As SqlTransaction)
        'Customized Driver qualified drivers    
        Dim cmd As New SqlCommand("", connection, transaction)
        cmd.Parameters.AddWithValue("contractId", ContractID)
        If _assignedAgencyIds_Changed Then
            cmd.CommandText = "DELETE From ContractAgencyMap WHERE contractId=@contractId"
            cmd.ExecuteNonQuery()
            cmd.CommandText =
                "INSERT INTO ContractAgencyMap (contractId,agencyId)
                VALUES (@contractId,@agencyId)"
            ' Added once with a placeholder and overwritten for each id, so one command and its
            ' shared contractId parameter serve every insert.
            cmd.Parameters.AddWithValue("agencyId", 0)
            For Each agencyId In _assignedAgencyIds
                cmd.Parameters("agencyId").Value = agencyId
                cmd.ExecuteNonQuery()
            Next
        End If

    End Sub
End Class
