' Loads the sorted state names once and keeps them in a shared array for every later call, so
' changes to the table after that first load are not seen.
Imports System.Data.SqlClient
Public Class State
    Public Shared Function List() As String()
        If _cachedList Is Nothing Then
            Dim rtn As New List(Of String)
            Dim sql As String = "SELECT * FROM [State] ORDER BY [State]"
            Using cn As New SqlConnection(Database.ConnectionString)
                cn.Open()
                Dim cmd As New SqlCommand(sql, cn)
                Dim dr As SqlDataReader = cmd.ExecuteReader
                While dr.Read
                    ' Only the first column of each row is kept.
                    rtn.Add(dr(0))
                End While
            End Using
            _cachedList = rtn.ToArray
        End If
        Return _cachedList
    End Function
    Private Shared _cachedList() As String
End Class
