''' <summary>
''' Reads every Name from the DrugAlcoholTestStatus table in name order into a new list, opening a
''' fresh connection per call; an empty table yields an empty list.
''' </summary>
Public Class DrugAlcoholTestStatus

    Public Shared Function List() As List(Of String)
        Dim result As New List(Of String)
        Dim sSQL As String = "SELECT Name FROM DrugAlcoholTestStatus ORDER BY Name"
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sSQL, cn)
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
            While dr.Read()
                result.Add(dr(0))
            End While
        End Using
        Return result
    End Function

End Class
