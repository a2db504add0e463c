''' <summary>
''' Loads every bill period as ID-to-name pairs sorted by name, using its own newly opened
''' connection, which is closed on exit; the ordered dictionary keeps that sort order for callers.
''' </summary>
Public Class ServiceContractBillPeriod
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim output As New OrderedDictionary(Of Integer, String)
        Dim query = "SELECT ID, Name FROM ServiceContractBillPeriod ORDER BY Name"
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim command As New SqlClient.SqlCommand(query, connection)
            Dim dr = command.ExecuteReader

            While dr.Read
                output.Add(dr(0), dr(1))
            End While
        End Using

        Return output
    End Function
End Class
