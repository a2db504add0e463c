
''' <summary>
''' Reads every ServiceContractStatus row into an ordered dictionary from ID to name, sorted by
''' name. Each call opens a new connection and queries again, with no caching.
''' </summary>
Public Class ServiceContractStatus
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim rtn As New OrderedDictionary(Of Integer, String)
        Dim sql As String = "SELECT ID,Name FROM ServiceContractStatus ORDER BY Name"
        Using cn As New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, cn)
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
            While dr.Read
                rtn.Add(dr(0), dr(1))
            End While
        End Using
        Return rtn
    End Function

End Class
