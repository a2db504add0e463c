' Deletes an invoice and its items. It also clears the invoice reference on drug and alcohol tests
' and on customer contact tasks, all in one batch that shares the invoiceId parameter.
Imports System.Data.SqlClient

Public Class Invoice
    Public Shared Sub Delete(invoiceId As Integer)
        Using sqlConnect As New SqlConnection(Database.ConnectionString)
            sqlConnect.Open()

            Dim sql As String = "DELETE FROM Invoice WHERE ID=@invoiceId;
                DELETE FROM InvoiceItems WHERE InvoiceID=@invoiceId;
                UPDATE DrugAlcoholTest SET InvoiceID=NULL WHERE InvoiceID=@invoiceId;
                UPDATE CustomerContactTask SET InvoiceId=NULL WHERE InvoiceID=@invoiceId;"

            Dim sqlComm As New SqlCommand(sql, sqlConnect)
            sqlComm.Parameters.AddWithValue("invoiceId", invoiceId)

            sqlComm.ExecuteNonQuery()
        End Using
    End Sub
End Class
