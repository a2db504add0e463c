''' <summary>
''' An e-mail queued for the automation server, a separate program that reads
''' AutomationServer_EmailsSent and sends each row whose EmailSent is 0.
''' </summary>
Public Class AutomationServer_EmailsSent
    Public Property EmailFrom As String
    Public Property EmailFromName As String
    ''' <summary>The Employee id the automation server sends as; 0 for none.</summary>
    Public Property EmailFromId As Integer
    ''' <summary>One address, or several separated by ";".</summary>
    Public Property EmailTo As String
    Public Property EmailSubject As String
    Public Property EmailBody As String
    ''' <summary>True asks the automation server to send the subject exactly as given.</summary>
    Public Property KeepSubject As Boolean

    Public Sub Create()
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Create(cn)
        End Using
    End Sub

    Public Sub Create(connection As SqlConnection)
        Create(connection, Nothing)
    End Sub

    ''' <summary>Inserts the row on the caller's connection and transaction, so a rollback removes it.</summary>
    Public Sub Create(connection As SqlConnection, transaction As SqlTransaction)
        Dim cmd As New SqlCommand("
            INSERT INTO AutomationServer_EmailsSent (
                EmailFrom, EmailFromName, EmailFromId, EmailTo, EmailSubject, EmailBody, KeepSubject, EmailSent)
            VALUES (@emailFrom, @emailFromName, @emailFromId, @emailTo, @emailSubject, @emailBody, @keepSubject, 0)", connection, transaction)
        With cmd.Parameters
            .AddWithSafeValue("emailFrom", EmailFrom)
            .AddWithSafeValue("emailFromName", EmailFromName)
            .AddWithSafeValue("emailFromId", EmailFromId)
            .AddWithSafeValue("emailTo", EmailTo)
            .AddWithSafeValue("emailSubject", EmailSubject)
            .AddWithSafeValue("emailBody", EmailBody)
            .AddWithValue("keepSubject", KeepSubject)
        End With
        cmd.ExecuteNonQuery()
    End Sub
End Class
