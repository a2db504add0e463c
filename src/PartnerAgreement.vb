' Reads every PartnerAgreement row into a map from ID to Name, adding entries in ascending Name
' order as the query returns them.
Imports System.Data.SqlClient

Public Class PartnerAgreement
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim result As New OrderedDictionary(Of Integer, String)
        Dim listSQL As String = <![CDATA[
            SELECT ID, Name
            FROM PartnerAgreement
            ORDER BY Name
            ]]>.Value

        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()

            Dim cmd As New SqlCommand(listSQL, conn)
            Dim reader As SqlDataReader = cmd.ExecuteReader

            While reader.Read
                ' reader(0) and reader(1) are ID and Name by their positions in the SELECT list.
                result.Add(CInt(reader(0)), CStr(reader(1)))
            End While
        End Using

        Return result
    End Function
End Class
