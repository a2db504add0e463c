' An Issue variant raised by the system rather than by a user. Construction sets the auto date,
' the issue date, Medium priority and Open status, and the title goes into AUTO_Item. Every save
' passes "AUTO SERVER" as the acting user. CreateUnique skips creation when an Open or
' Non-Resolvable issue already matches on contract, category, item ID and AUTO_Item, and it runs
' the check and the insert in one transaction.
Imports System.Data.SqlClient

Public Class AutoIssue
    Inherits Issue

    Public Sub New()
        AUTO_Date = DateAndTime.Now()
        issueDate = DateAndTime.Now()
        priority = "Medium"
        status = "Open"
    End Sub

    Public Sub New(title As String)
        Me.New()
        AUTO_Item = title
    End Sub

    Public Shadows Sub Create()
        MyBase.Create("AUTO SERVER")
    End Sub

    Public Shadows Sub Save()
        MyBase.Save("AUTO SERVER")
    End Sub

    Public Shadows Sub Update()
        MyBase.Update("AUTO SERVER")
    End Sub

    Public Shadows Sub CreateUnique()
        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            CreateUnique(sqlConnection)
        End Using
    End Sub
    ''' <summary>
    ''' The transaction is committed only if both the check and the create finish. If either throws,
    ''' the Using block disposes the transaction without committing it.
    ''' </summary>
    Public Shadows Sub CreateUnique(connection As SqlConnection)
        Using sqlTrans As SqlTransaction = connection.BeginTransaction()
            CreateUnique(connection, sqlTrans)
            sqlTrans.Commit()
        End Using
    End Sub

    Public Shadows Sub CreateUnique(connection As SqlConnection, transaction As SqlTransaction)
        If (Not _DoesExist(connection, transaction)) Then
            MyBase.Create("AUTO SERVER", connection, transaction)
        End If

    End Sub

    Private Function _DoesExist(connection As SqlConnection, transaction As SqlTransaction) As Boolean
        Dim sql As String = "
            SELECT COUNT(*) FROM Issues
            WHERE (Status='Open' OR Status='Non-Resolvable')
                AND ContractID=@contractId AND Category=@category AND ItemID=@itemId 
                AND AUTO_Item=@autoItem"
        Dim sqlCommand As New SqlCommand(sql, connection, transaction)
        With sqlCommand.Parameters
            .AddWithValue("contractId", contractID)
            .AddWithValue("category", category)
            .AddWithValue("itemId", itemId)
            .AddWithValue("autoItem", AUTO_Item)
        End With

        ' Any count above zero counts as a duplicate, so a single matching issue is enough to stop
        ' another from being created.
        Return (sqlCommand.ExecuteScalar() > 0)

    End Function

End Class
