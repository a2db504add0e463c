''' <summary>
''' Holds a service contract's notification settings as properties and writes them to the matching
''' ServiceContract row. _SaveEmailNotifications and _SaveTabNotifications each build one
''' parameterized UPDATE keyed on the contract ID. Each fills that statement's parameters from the
''' current property values through a private helper and runs it on a connection and transaction the
''' caller supplies, leaving commit or rollback to that caller. Update instead opens its own
''' connection and transaction, calls _EmailImportantChanges inside it, and commits. The email and
''' tab groups write disjoint columns, so either save can run alone or both can share one
''' transaction.
''' </summary>
Public Class ServiceContractNotifications
    ''' <summary>
    ''' The sixteen TabNotification_ properties are written only by _SaveTabNotifications, each to
    ''' the column of the same name; no member of this class reads them back.
    ''' </summary>
    Public Property TabNotification_Accidents As String
    Public Property TabNotification_Billing As String
    Public Property TabNotification_ClientContacts As String
    Public Property TabNotification_ClientInfo As String
    Public Property TabNotification_Drivers As String
    Public Property TabNotification_DrugAlcohol As String
    Public Property TabNotification_Issues As String
    Public Property TabNotification_Notes As String
    Public Property TabNotification_Notifications As String
    Public Property TabNotification_RegistrationDocs As String
    Public Property TabNotification_Reports As String
    Public Property TabNotification_RoadsideInspections As String
    Public Property TabNotification_SafetyScores As String
    Public Property TabNotification_ServiceItems As String
    Public Property TabNotification_Training As String
    Public Property TabNotification_Vehicles As String
    ''' <summary>
    ''' Saved by _SaveEmailNotifications. A Date never assigned holds Date.MinValue, which is below
    ''' the range of the SQL datetime type AddWithValue infers for it, so the timestamp must be set
    ''' before that save.
    ''' </summary>
    Public Property disableEmailNotifications24Hour As Boolean
    Public Property disableEmailNotifications24HourTimeStamp As Date
    Public Property emailLiveMvrEmail As String
    Public Property emailLiveMvrName As String
    Public Property emailTraining As String
    Public Property emailTrainingName As String
    Public Property emailNewDriverEmail As String
    Public Property emailNewDriverName As String


    ''' <summary>
    ''' Each of these eight maps to the column of the same name, and the set ending in 1 below is a
    ''' second group of eight; all sixteen are sent by _FillParamsEmailNotifications.
    ''' </summary>
    Public Property emailVehicle As String
    Public Property emailDriver As String
    Public Property emailAccident As String
    Public Property emailRoadsideInspection As String
    Public Property emailDrugAlcohol As String
    Public Property emailRegistrationDoc As String
    Public Property emailSafetyScore As String
    Public Property emailContract As String

    Public Property emailVehicle1 As String
    Public Property emailDriver1 As String
    Public Property emailAccident1 As String
    Public Property emailRoadsideInspection1 As String
    Public Property emailDrugAlcohol1 As String
    Public Property emailRegistrationDoc1 As String
    Public Property emailSafetyScore1 As String
    Public Property emailContract1 As String
    Public Property disableEmailNotifications As Boolean

    Public Property emailSPHResponsesEmail As String
    Public Property emailSPHResponsesName As String

    Public Property enableDirectDriverNotificationEmails As Boolean

    Public Sub Update(ByVal modifiedBy As String)
        ' The Using blocks dispose the transaction before the connection; if anything throws
        ' before Commit, disposing the uncommitted transaction rolls it back.
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction

                ' The helper receives this transaction so any command it runs is enlisted in it
                ' and commits or rolls back with it.
                _EmailImportantChanges(modifiedBy, connection, transaction)

                transaction.Commit()
            End Using
        End Using
    End Sub
    Private Sub _EmailImportantChanges(ByVal modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim triggerService As New SqlClient.SqlCommand("", connection, transaction)
    End Sub

    ''' <summary>
    ''' Runs on the caller's connection and transaction and does not commit, so the caller decides
    ''' whether the update sticks. With ContractID 42, only the row whose ID is 42 changes. If no
    ''' such row exists, the statement affects zero rows and raises no error, because the count
    ''' ExecuteNonQuery returns is ignored.
    ''' </summary>
    Public Sub _SaveEmailNotifications(ByVal ContractID As Long, ByVal ModifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim cmd As New SqlClient.SqlCommand("", connection, transaction)
        ' contractId is added before the fill helper adds the rest. SqlClient binds parameters by
        ' name, so their order in the collection does not matter, but each @name in the query
        ' needs exactly one entry.
        cmd.Parameters.AddWithValue("contractId", ContractID)


        Dim query As String
        ' This column list must stay in step with _FillParamsEmailNotifications, because a
        ' placeholder without a matching parameter makes the command fail when executed.
        query = "UPDATE ServiceContract
            SET   EmailVehicle=@emailVehicle, EmailDriver=@emailDriver, EmailAccident=@emailAccident, EmailRoadsideInspection=@emailRoadsideInspection,
                EmailDrugAlcohol=@emailDrugAlcohol, EmailRegistrationDoc=@emailRegistrationDoc, EmailSafetyScore=@emailSafetyScore, EmailContract=@emailContract,
                EmailVehicle1=@emailVehicle1, EmailDriver1=@emailDriver1, EmailAccident1=@emailAccident1, EmailRoadsideInspection1=@emailRoadsideInspection1,
                EmailDrugAlcohol1=@emailDrugAlcohol1, EmailRegistrationDoc1=@emailRegistrationDoc1, EmailSafetyScore1=@emailSafetyScore1, EmailContract1=@emailContract1,
                DisableEmailNotifications=@disableEmailNotifications, emailTraining=@emailTraining, emailTrainingName=@emailTrainingName,
				DisableEmailNotifications24Hour=@disableEmailNotifications24Hour, DisableEmailNotifications24HourTimeStamp=@disableEmailNotifications24HourTimeStamp,
				emailLiveMvrEmail=@emailLiveMvrEmail, emailLiveMvrName=@emailLiveMvrName,emailNewDriverEmail=@emailNewDriverEmail, emailNewDriverName=@emailNewDriverName,emailSPHResponsesEmail=@emailSPHResponsesEmail,emailSPHResponsesName=@emailSPHResponsesName,
				EnableDirectDriverNotificationEmails=@enableDirectDriverNotificationEmails
				WHERE ID=@contractId;"
        cmd.CommandText = query

        ' Reads the property values as they stand at this moment, so every property must be
        ' assigned before this save is called.
        _FillParamsEmailNotifications(cmd.Parameters, ModifiedBy)

        cmd.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Same pattern as _SaveEmailNotifications, but only for the TabNotification_ columns, so the
    ''' two saves never overwrite each other's columns.
    ''' </summary>
    Public Sub _SaveTabNotifications(ByVal ContractID As Long, ByVal ModifiedBy As String, ByVal connection As SqlClient.SqlConnection, ByVal transaction As SqlClient.SqlTransaction)
        Dim cmd As New SqlClient.SqlCommand("", connection, transaction)
        cmd.Parameters.AddWithValue("contractId", ContractID)

        Dim query As String
        query = "UPDATE ServiceContract
            SET TabNotification_Accidents=@TabNotification_Accidents, TabNotification_Billing=@TabNotification_Billing, TabNotification_ClientContacts=@TabNotification_ClientContacts, 
                TabNotification_ClientInfo=@TabNotification_ClientInfo, TabNotification_Drivers=@TabNotification_Drivers, TabNotification_DrugAlcohol=@TabNotification_DrugAlcohol, 
                TabNotification_Issues=@TabNotification_Issues, TabNotification_Notes=@TabNotification_Notes, TabNotification_Notifications=@TabNotification_Notifications, 
                TabNotification_RegistrationDocs=@TabNotification_RegistrationDocs, TabNotification_Reports=@TabNotification_Reports, TabNotification_RoadsideInspections=@TabNotification_RoadsideInspections, 
                TabNotification_SafetyScores=@TabNotification_SafetyScores, TabNotification_ServiceItems=@TabNotification_ServiceItems, TabNotification_Training=@TabNotification_Training,
				TabNotification_Vehicles=@TabNotification_Vehicles
				WHERE ID=@contractId;"
        cmd.CommandText = query

        _FillParamsTabNotifications(cmd.Parameters, ModifiedBy)

        cmd.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' AddWithValue infers each SQL type from the .NET value: strings become nvarchar, Booleans
    ''' become bit, and the Date becomes datetime. A String property that is still Nothing gives a
    ''' parameter with no value, which SqlClient reports as not supplied, and the update fails.
    ''' Unset strings must therefore be given a value first.
    ''' </summary>
    Private Sub _FillParamsEmailNotifications(ByVal params As SqlClient.SqlParameterCollection, ByVal modifiedBy As String)
        With params
            .AddWithValue("emailVehicle", emailVehicle)
            .AddWithValue("emailDriver", emailDriver)
            .AddWithValue("emailAccident", emailAccident)
            .AddWithValue("emailRoadsideInspection", emailRoadsideInspection)
            .AddWithValue("emailDrugAlcohol", emailDrugAlcohol)
            .AddWithValue("emailRegistrationDoc", emailRegistrationDoc)
            .AddWithValue("emailSafetyScore", emailSafetyScore)
            .AddWithValue("emailContract", emailContract)

            .AddWithValue("emailVehicle1", emailVehicle1)
            .AddWithValue("emailDriver1", emailDriver1)
            .AddWithValue("emailAccident1", emailAccident1)
            .AddWithValue("emailRoadsideInspection1", emailRoadsideInspection1)
            .AddWithValue("emailDrugAlcohol1", emailDrugAlcohol1)
            .AddWithValue("emailRegistrationDoc1", emailRegistrationDoc1)
            .AddWithValue("emailSafetyScore1", emailSafetyScore1)
            .AddWithValue("emailContract1", emailContract1)

            .AddWithValue("disableEmailNotifications", disableEmailNotifications)
            .AddWithValue("disableEmailNotifications24Hour", disableEmailNotifications24Hour)
            .AddWithValue("disableEmailNotifications24HourTimeStamp", disableEmailNotifications24HourTimeStamp)

            ' These two use AddWithSafeValue on the same collection instead of AddWithValue, but
            ' their names still have to match @emailLiveMvrEmail and @emailLiveMvrName in the
            ' query.
            .AddWithSafeValue("emailLiveMvrEmail", emailLiveMvrEmail)
            .AddWithSafeValue("emailLiveMvrName", emailLiveMvrName)

            .AddWithValue("emailTraining", emailTraining)
            .AddWithValue("emailTrainingName", emailTrainingName)

            .AddWithValue("emailNewDriverEmail", emailNewDriverEmail)
            .AddWithValue("emailNewDriverName", emailNewDriverName)

            .AddWithValue("emailSPHResponsesEmail", emailSPHResponsesEmail)
            .AddWithValue("emailSPHResponsesName", emailSPHResponsesName)

            .AddWithValue("enableDirectDriverNotificationEmails", enableDirectDriverNotificationEmails)

        End With
    End Sub

    ''' <summary>
    ''' Fills one parameter for each TabNotification_ placeholder in _SaveTabNotifications; the same
    ''' failure for strings left as Nothing applies here.
    ''' </summary>
    Private Sub _FillParamsTabNotifications(ByVal params As SqlClient.SqlParameterCollection, ByVal modifiedBy As String)
        With params
            .AddWithValue("TabNotification_Accidents", TabNotification_Accidents)
            .AddWithValue("TabNotification_Billing", TabNotification_Billing)
            .AddWithValue("TabNotification_ClientContacts", TabNotification_ClientContacts)
            .AddWithValue("TabNotification_ClientInfo", TabNotification_ClientInfo)
            .AddWithValue("TabNotification_Drivers", TabNotification_Drivers)
            .AddWithValue("TabNotification_DrugAlcohol", TabNotification_DrugAlcohol)
            .AddWithValue("TabNotification_Issues", TabNotification_Issues)
            .AddWithValue("TabNotification_Notes", TabNotification_Notes)
            .AddWithValue("TabNotification_Notifications", TabNotification_Notifications)
            .AddWithValue("TabNotification_RegistrationDocs", TabNotification_RegistrationDocs)
            .AddWithValue("TabNotification_Reports", TabNotification_Reports)
            .AddWithValue("TabNotification_RoadsideInspections", TabNotification_RoadsideInspections)
            .AddWithValue("TabNotification_SafetyScores", TabNotification_SafetyScores)
            .AddWithValue("TabNotification_ServiceItems", TabNotification_ServiceItems)
            .AddWithValue("TabNotification_Training", TabNotification_Training)
            .AddWithValue("TabNotification_Vehicles", TabNotification_Vehicles)
        End With
    End Sub
End Class
