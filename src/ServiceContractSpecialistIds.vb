Public Class ServiceContractSpecialistIds


    Private _specialistIds As List(Of Integer)
    Private _specialistIds_Changed As Boolean = False
    ''' <summary>
    ''' Assigning the list, even the same list again, marks it changed. Editing its items in place
    ''' does not.
    ''' </summary>
    Public Property specialistIds As List(Of Integer)
        Get
            Return _specialistIds
        End Get
        Set(value As List(Of Integer))
            _specialistIds = value
            _specialistIds_Changed = True
        End Set
    End Property

    ''' <summary>
    ''' Replaces the contract's specialists only after the list was assigned. The delete runs first,
    ''' so an empty list clears them all.
    ''' </summary>
    Public Sub _Save(ContractID As Long, ModifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim command As New SqlClient.SqlCommand("", connection, transaction)
        command.Parameters.AddWithValue("contractId", ContractID)
        Dim deleteSql As String = "
            DELETE FROM ServiceContractSpecialist WHERE ServiceContractID=@contractId;"
        Dim insertSql As String = "
            INSERT INTO ServiceContractSpecialist (ServiceContractID, EmployeeID)
            VALUES @values;"

        If _specialistIds_Changed Then
            command.CommandText = deleteSql
            command.ExecuteNonQuery()
            If _specialistIds.Count > 0 Then
                ' The IDs are Integers, so their text is only digits. For example, {5, 7} gives
                ' "(@contractId,5),(@contractId,7)".
                Dim values = String.Join(",", _specialistIds.Select(Function(specialistId) "(@contractId," & specialistId & ")"))
                command.CommandText = insertSql.Replace("@values", values)
                command.ExecuteNonQuery()
            End If
        End If
    End Sub

End Class
