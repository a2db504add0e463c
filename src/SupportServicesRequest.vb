Public Class SupportServicesRequest

    ' LOADED PROPERTIES

    Public ReadOnly Property id As Integer = 0
    Public Property clientAccountId As Integer
    Public Property applicationId As Integer
    Public Property requestorName As String
    Public Property requestorTitle As String
    Public Property requestorSignatureId As Integer
    Public Property optionBundle1 As Boolean
    Public Property optionAppReview As Boolean
    Public Property optionSPH As Boolean
    Public Property optionMVR As Boolean
    Public Property optionSubstanceTest As Boolean
    Public Property optionPSP As Boolean
    Public Property optionCriminalBackgroundDatabase As Boolean
    Public Property optionCriminalBackgroundInvestigation As Boolean = False

    ' LOADING / SAVING METHODS

    Public Sub Submit(connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        ' This runs on the caller's connection and transaction, and the caller commits or
        ' rolls back. Only the new id is read back.
        Dim sql As String = "
            INSERT INTO web_SupportServicesRequest (
                clientAccountId, applicationId, requestorName, requestorTitle, requestorSignatureId, 
                optionBundle1, optionAppReview, optionSPH, optionMVR, optionSubstanceTest, 
                optionPSP, optionCriminalBackgroundDatabase, optionCriminalBackgroundInvestigation)
            VALUES (
                @clientAccountId, @applicationId, @requestorName, @requestorTitle, @requestorSignatureId, 
                @optionBundle1, @optionAppReview, @optionSPH, @optionMVR, @optionSubstanceTest, 
                @optionPSP, @optionCriminalBackgroundDatabase, @optionCriminalBackgroundInvestigation);
            SELECT @@IDENTITY;"
        Dim cmd As New SqlClient.SqlCommand(sql, connection, transaction)
        _AddParams(cmd.Parameters)
        ' @@IDENTITY is the last identity created in the session, including any made by
        ' triggers. The scalar comes back as a Decimal and is narrowed to Integer.
        _id = cmd.ExecuteScalar()
    End Sub

    ''' <summary>
    ''' Names are given without @, and SqlClient adds the prefix. Every column in the INSERT
    ''' needs an entry here. requestorName and requestorTitle must not be Nothing, because such
    ''' a value is sent as not supplied and the insert fails.
    ''' </summary>
    Private Sub _AddParams(params As SqlClient.SqlParameterCollection)
        With params
            .AddWithValue("clientAccountId", clientAccountId)
            .AddWithValue("applicationid", applicationId)
            .AddWithValue("requestorName", requestorName)
            .AddWithValue("requestorTitle", requestorTitle)
            .AddWithValue("requestorSignatureId", requestorSignatureId)
            .AddWithValue("optionBundle1", optionBundle1)
            .AddWithValue("optionAppReview", optionAppReview)
            .AddWithValue("optionSPH", optionSPH)
            .AddWithValue("optionMVR", optionMVR)
            .AddWithValue("optionSubstanceTest", optionSubstanceTest)
            .AddWithValue("optionPSP", optionPSP)
            .AddWithValue("optionCriminalBackgroundDatabase", optionCriminalBackgroundDatabase)
            .AddWithValue("optionCriminalBackgroundInvestigation", optionCriminalBackgroundInvestigation)
        End With
    End Sub
  
End Class
