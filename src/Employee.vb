Public Class Employee
    ''' <summary>
    ''' The e-mail address of an Employee row, "" when the row has none or does not exist.
    ''' </summary>
    Public Shared Function GetEmailPerId(id As Integer) As String
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand("SELECT Email FROM Employee WHERE ID=@id", cn)
            cmd.Parameters.AddWithValue("id", id)
            Return Conversion.ToString(cmd.ExecuteScalar)
        End Using
    End Function
End Class
