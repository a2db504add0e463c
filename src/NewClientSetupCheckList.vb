' Keeps one contract's setup checklist in memory and reads and writes it as a single row of the
' NewContractChecklist table, matched by ContractId. Each checklist item is held as three
' properties that share a suffix: a Boolean, a Date and a String. The contract constructor fills
' in defaults, then either loads the first matching row through _Load or, when there is none,
' records only the contract id. Save looks up the row id for the current ContractId and then
' updates that row or inserts a new one, with _AddParams supplying the same named values to both
' statements. The private _id field carries the row id from loading to saving and decides which of
' the two statements runs.
Imports System.Data.SqlClient

''' <summary>
''' Nothing here keeps an item's flag, date and by-text consistent with each other; each can be set
''' on its own, and Save writes whatever the properties hold.
''' </summary>
Public Class NewClientSetupCheckList

    ''' <summary>
    ''' This is the key both the loading constructor and Save use to find the row. The default
    ''' constructor leaves it at 0 until a caller sets it, and Save looks up and writes whatever
    ''' value it holds when it runs.
    ''' </summary>
    Public Property ContractId As Integer


    ''' <summary>
    ''' Every item follows this three-property pattern. Its suffix is also the column name, the SQL
    ''' parameter name and the reader field name, so adding or renaming an item means editing both
    ''' constructors, the insert column and value lists, the update SET list, _AddParams and _Load
    ''' together.
    ''' </summary>
    Public Property isSharefileAccountCreated As Boolean
    ''' <summary>
    ''' Date is a value type, so this can never be empty. The constructors give it a fixed start
    ''' value instead, and _Load replaces it with the column's value.
    ''' </summary>
    Public Property dateSharefileAccountCreated As Date
    ''' <summary>
    ''' Starts as an empty string in both constructors, and _Load replaces it with the column's
    ''' text.
    ''' </summary>
    Public Property bySharefileAccountCreated As String


    Public Property isServiceItemsChecked As Boolean
    Public Property dateServiceItemsChecked As Date
    Public Property byServiceItemsChecked As String


    Public Property isMCS150_OnFile As Boolean
    Public Property dateMCS150_OnFile As Date
    Public Property byMCS150_OnFile As String

    Public Property isMCS90_OnFile As Boolean
    Public Property dateMCS90_OnFile As Date
    Public Property byMCS90_OnFile As String

    Public Property isFmcsaPortalAccess As Boolean
    Public Property dateFmcsaPortalAccess As Date
    Public Property byFmcsaPortalAccess As String


    Public Property isDriversEntered As Boolean
    Public Property dateDriversEntered As Date
    Public Property byDriversEntered As String

    Public Property isDriverFoldersCreated As Boolean
    Public Property dateDriverFoldersCreated As Date
    Public Property byDriverFoldersCreated As String

    Public Property isVehiclesEntered As Boolean
    Public Property dateVehiclesEntered As Date
    Public Property byVehiclesEntered As String

    Public Property isVehicleFoldersCreated As Boolean
    Public Property dateVehicleFoldersCreated As Date
    Public Property byVehicleFoldersCreated As String


    Public Property isDAConsortiumSetup As Boolean
    Public Property dateDAConsortiumSetup As Date
    Public Property byDAConsortiumSetup As String

    Public Property isDACCFFormsSent As Boolean
    Public Property dateDACCFFormsSent As Date
    Public Property byDACCFFormsSent As String

    Public Property isDAClinicRelationshipsEstablished As Boolean
    Public Property dateDAClinicRelationshipsEstablished As Date
    Public Property byDAClinicRelationshipsEstablished As String


    Public Property isDAReasonableSuspicionTraining As Boolean
    Public Property dateDAReasonableSuspicionTraining As Date
    Public Property byDAReasonableSuspicionTraining As String


    Public Property isRoadsideInspectionsEntered As Boolean
    Public Property dateRoadsideInspectionsEntered As Date
    Public Property byRoadsideInspectionsEntered As String

    Public Property isSmsScoresEntered As Boolean
    Public Property dateSmsScoresEntered As Date
    Public Property bySmsScoresEntered As String
    Public Property isHazmatRegistration As Boolean
    Public Property dateHazmatRegistration As Date
    Public Property byHazmatRegistration As String

    Public Property isHazmatTrainingOnFile As Boolean
    Public Property dateHazmatTrainingOnFile As Date
    Public Property byHazmatTrainingOnFile As String


    ''' <summary>
    ''' The spelling isCompanyPolieisGenerated is matched exactly by the column and parameter names,
    ''' so correcting it here alone breaks Save and _Load.
    ''' </summary>
    Public Property isCompanyPolieisGenerated As Boolean
    Public Property dateCompanyPolieisGenerated As Date
    Public Property byCompanyPolieisGenerated As String

    Public Property isClientTrainingScheduled As Boolean
    Public Property dateClientTrainingScheduled As Date
    Public Property byClientTrainingScheduled As String

    Public Property isAccidentsEntered As Boolean
    Public Property dateAccidentsEntered As Date
    Public Property byAccidentsEntered As String

    Public Property isAccidentRegisterCreated As Boolean
    Public Property dateAccidentRegisterCreated As Date
    Public Property byAccidentRegisterCreated As String


    Public Property isDachSetup As Boolean
    Public Property dateDachSetup As Date
    Public Property byDachSetup As String

    ''' <summary>
    ''' Builds an unsaved checklist without touching the database: every flag False, every date
    ''' #9/9/9999# and every by-text empty. ContractId stays 0 until set, and with _id at 0 the
    ''' first Save looks up that contract and inserts a row if it finds none.
    ''' </summary>
    Sub New()
        isSharefileAccountCreated = False
        ' VB date literals read month/day/year, so this is 9 September 9999. The loading
        ' constructor repeats the same value, and the two must stay equal for an unloaded contract
        ' to start out like a default-constructed one.
        dateSharefileAccountCreated = #9/9/9999#
        bySharefileAccountCreated = ""

        isServiceItemsChecked = False
        dateServiceItemsChecked = #9/9/9999#
        byServiceItemsChecked = ""

        isMCS150_OnFile = False
        dateMCS150_OnFile = #9/9/9999#
        byMCS150_OnFile = ""

        isMCS90_OnFile = False
        dateMCS90_OnFile = #9/9/9999#
        byMCS90_OnFile = ""

        isFmcsaPortalAccess = False
        dateFmcsaPortalAccess = #9/9/9999#
        byFmcsaPortalAccess = ""

        isDriversEntered = False
        dateDriversEntered = #9/9/9999#
        byDriversEntered = ""

        isDriverFoldersCreated = False
        dateDriverFoldersCreated = #9/9/9999#
        byDriverFoldersCreated = ""

        isVehiclesEntered = False
        dateVehiclesEntered = #9/9/9999#
        byVehiclesEntered = ""

        isVehicleFoldersCreated = False
        dateVehicleFoldersCreated = #9/9/9999#
        byVehicleFoldersCreated = ""

        isDAConsortiumSetup = False
        dateDAConsortiumSetup = #9/9/9999#
        byDAConsortiumSetup = ""

        isDACCFFormsSent = False
        dateDACCFFormsSent = #9/9/9999#
        byDACCFFormsSent = ""

        isDAClinicRelationshipsEstablished = False
        dateDAClinicRelationshipsEstablished = #9/9/9999#
        byDAClinicRelationshipsEstablished = ""

        isDAReasonableSuspicionTraining = False
        dateDAReasonableSuspicionTraining = #9/9/9999#
        byDAReasonableSuspicionTraining = ""

        isRoadsideInspectionsEntered = False
        dateRoadsideInspectionsEntered = #9/9/9999#
        byRoadsideInspectionsEntered = ""

        isSmsScoresEntered = False
        dateSmsScoresEntered = #9/9/9999#
        bySmsScoresEntered = ""

        isHazmatRegistration = False
        dateHazmatRegistration = #9/9/9999#
        byHazmatRegistration = ""

        isHazmatTrainingOnFile = False
        dateHazmatTrainingOnFile = #9/9/9999#
        byHazmatTrainingOnFile = ""

        isCompanyPolieisGenerated = False
        dateCompanyPolieisGenerated = #9/9/9999#
        byCompanyPolieisGenerated = ""

        isClientTrainingScheduled = False
        dateClientTrainingScheduled = #9/9/9999#
        byClientTrainingScheduled = ""

        isAccidentsEntered = False
        dateAccidentsEntered = #9/9/9999#
        byAccidentsEntered = ""

        isAccidentRegisterCreated = False
        dateAccidentRegisterCreated = #9/9/9999#
        byAccidentRegisterCreated = ""

        isDachSetup = False
        dateDachSetup = #9/9/9999#
        byDachSetup = ""

        ' Save treats 0 as no known row. Only _Load, Save's id lookup and the insert ever set a
        ' positive value.
        _id = 0
    End Sub

    ''' <summary>
    ''' Opens its own connection to load the contract's checklist, so constructing one costs a
    ''' database round trip and can throw on connection or conversion errors.
    ''' </summary>
    Sub New(ByVal contractId As Integer)
        ' The defaults come first so that, when the contract has no row, the object ends up
        ' matching one from the default constructor in everything but ContractId.
        isSharefileAccountCreated = False
        dateSharefileAccountCreated = #9/9/9999#
        bySharefileAccountCreated = ""

        isServiceItemsChecked = False
        dateServiceItemsChecked = #9/9/9999#
        byServiceItemsChecked = ""

        isMCS150_OnFile = False
        dateMCS150_OnFile = #9/9/9999#
        byMCS150_OnFile = ""

        isMCS90_OnFile = False
        dateMCS90_OnFile = #9/9/9999#
        byMCS90_OnFile = ""

        isFmcsaPortalAccess = False
        dateFmcsaPortalAccess = #9/9/9999#
        byFmcsaPortalAccess = ""

        isDriversEntered = False
        dateDriversEntered = #9/9/9999#
        byDriversEntered = ""

        isDriverFoldersCreated = False
        dateDriverFoldersCreated = #9/9/9999#
        byDriverFoldersCreated = ""

        isVehiclesEntered = False
        dateVehiclesEntered = #9/9/9999#
        byVehiclesEntered = ""

        isVehicleFoldersCreated = False
        dateVehicleFoldersCreated = #9/9/9999#
        byVehicleFoldersCreated = ""

        isDAConsortiumSetup = False
        dateDAConsortiumSetup = #9/9/9999#
        byDAConsortiumSetup = ""

        isDACCFFormsSent = False
        dateDACCFFormsSent = #9/9/9999#
        byDACCFFormsSent = ""

        isDAClinicRelationshipsEstablished = False
        dateDAClinicRelationshipsEstablished = #9/9/9999#
        byDAClinicRelationshipsEstablished = ""

        isDAReasonableSuspicionTraining = False
        dateDAReasonableSuspicionTraining = #9/9/9999#
        byDAReasonableSuspicionTraining = ""

        isRoadsideInspectionsEntered = False
        dateRoadsideInspectionsEntered = #9/9/9999#
        byRoadsideInspectionsEntered = ""

        isSmsScoresEntered = False
        dateSmsScoresEntered = #9/9/9999#
        bySmsScoresEntered = ""

        isHazmatRegistration = False
        dateHazmatRegistration = #9/9/9999#
        byHazmatRegistration = ""

        isHazmatTrainingOnFile = False
        dateHazmatTrainingOnFile = #9/9/9999#
        byHazmatTrainingOnFile = ""

        isCompanyPolieisGenerated = False
        dateCompanyPolieisGenerated = #9/9/9999#
        byCompanyPolieisGenerated = ""

        isClientTrainingScheduled = False
        dateClientTrainingScheduled = #9/9/9999#
        byClientTrainingScheduled = ""

        isAccidentsEntered = False
        dateAccidentsEntered = #9/9/9999#
        byAccidentsEntered = ""

        isAccidentRegisterCreated = False
        dateAccidentRegisterCreated = #9/9/9999#
        byAccidentRegisterCreated = ""

        isDachSetup = False
        dateDachSetup = #9/9/9999#
        byDachSetup = ""

        _id = 0

        ' TOP 1 has no ORDER BY, so if a contract has several rows, whichever row the server
        ' returns first is the one loaded.
        Const _query As String = "SELECT TOP 1 * FROM NewContractChecklist WHERE ContractId=@contractId"
        ' Ending this Using closes the connection, which also ends the reader opened on it.
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cm As New SqlCommand(_query, cn)
            ' SqlClient accepts the parameter name without its @ prefix.
            cm.Parameters.AddWithValue("contractId", contractId)
            Dim dr = cm.ExecuteReader()
            If dr.Read() Then
                ' _Load overwrites every value set above, including _id and ContractId, with the
                ' row's values.
                _Load(dr)
            Else
                ' Me is needed here because the parameter contractId hides the property of the
                ' same name. _id stays 0, so the first Save inserts unless a row for this contract
                ' has appeared in the meantime.
                Me.ContractId = contractId
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Runs the two-argument Save inside a new connection and transaction, then commits. If that
    ''' Save throws, Commit is skipped and the Using disposes the uncommitted transaction, which
    ''' rolls the insert or update back.
    ''' </summary>
    Public Sub Save()
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Using tx As SqlTransaction = cn.BeginTransaction
                Save(cn, tx)
                tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' For callers that save several things in one transaction. The connection must already be open
    ''' and the transaction must belong to it, and committing or rolling back is left to the caller.
    ''' </summary>
    Public Sub Save(ByVal connection As SqlConnection, ByVal transaction As SqlTransaction)
        ' SqlClient rejects a command on a connection with a pending local transaction unless the
        ' command carries that transaction, so each command in this method is built with it.
        Dim idCommand As New SqlCommand("", connection, transaction)
        ' The lookup uses the current ContractId, not the one the object was loaded with, so after
        ' ContractId is changed it finds the other contract's row, if any.
        idCommand.CommandText = "select ID from NewContractChecklist where contractid=@contractid"
        idCommand.Parameters.AddWithValue("ContractId", ContractId)
        ' Worked example: New(42) for a contract without a row leaves _id at 0. This lookup
        ' returns Nothing and the insert runs; if the insert returns 17, _id becomes 17, so the
        ' next Save finds ID 17 here and updates that row. When several rows match, ExecuteScalar
        ' gives the first row's ID.
        Dim id = idCommand.ExecuteScalar
        ' The contract's row, when it has one, is the row to update.
        If id IsNot Nothing Then _id = CInt(id)

        ' One batch inserts the row and returns @@IDENTITY, the last identity value the session
        ' produced, which ExecuteScalar reads back as the new row's ID.
        Dim insert As String = "
            INSERT INTO NewContractChecklist
                (ContractId, isSharefileAccountCreated, dateSharefileAccountCreated, bySharefileAccountCreated, isServiceItemsChecked, dateServiceItemsChecked, byServiceItemsChecked, isMCS150_OnFile, dateMCS150_OnFile, byMCS150_OnFile, isMCS90_OnFile, dateMCS90_OnFile, byMCS90_OnFile, isFmcsaPortalAccess, dateFmcsaPortalAccess, byFmcsaPortalAccess, isDriversEntered, dateDriversEntered, byDriversEntered, isDriverFoldersCreated, dateDriverFoldersCreated, byDriverFoldersCreated, isVehiclesEntered, dateVehiclesEntered, byVehiclesEntered, isVehicleFoldersCreated, dateVehicleFoldersCreated, byVehicleFoldersCreated, isDAConsortiumSetup, dateDAConsortiumSetup, byDAConsortiumSetup, isDACCFFormsSent, dateDACCFFormsSent, byDACCFFormsSent, isDAClinicRelationshipsEstablished, dateDAClinicRelationshipsEstablished, byDAClinicRelationshipsEstablished, isDAReasonableSuspicionTraining, dateDAReasonableSuspicionTraining, byDAReasonableSuspicionTraining, isRoadsideInspectionsEntered, dateRoadsideInspectionsEntered, byRoadsideInspectionsEntered, isSmsScoresEntered, dateSmsScoresEntered, bySmsScoresEntered, isHazmatRegistration, dateHazmatRegistration, byHazmatRegistration, isHazmatTrainingOnFile, dateHazmatTrainingOnFile, byHazmatTrainingOnFile, isCompanyPolieisGenerated, dateCompanyPolieisGenerated, byCompanyPolieisGenerated, isClientTrainingScheduled, dateClientTrainingScheduled, byClientTrainingScheduled, isAccidentsEntered, dateAccidentsEntered, byAccidentsEntered, isAccidentRegisterCreated, dateAccidentRegisterCreated, byAccidentRegisterCreated, isDachSetup, dateDachSetup, byDachSetup)
                VALUES (@ContractId, @isSharefileAccountCreated, @dateSharefileAccountCreated, @bySharefileAccountCreated, @isServiceItemsChecked, @dateServiceItemsChecked, @byServiceItemsChecked, @isMCS150_OnFile, @dateMCS150_OnFile, @byMCS150_OnFile, @isMCS90_OnFile, @dateMCS90_OnFile, @byMCS90_OnFile, @isFmcsaPortalAccess, @dateFmcsaPortalAccess, @byFmcsaPortalAccess, @isDriversEntered, @dateDriversEntered, @byDriversEntered, @isDriverFoldersCreated, @dateDriverFoldersCreated, @byDriverFoldersCreated, @isVehiclesEntered, @dateVehiclesEntered, @byVehiclesEntered, @isVehicleFoldersCreated, @dateVehicleFoldersCreated, @byVehicleFoldersCreated, @isDAConsortiumSetup, @dateDAConsortiumSetup, @byDAConsortiumSetup, @isDACCFFormsSent, @dateDACCFFormsSent, @byDACCFFormsSent, @isDAClinicRelationshipsEstablished, @dateDAClinicRelationshipsEstablished, @byDAClinicRelationshipsEstablished, @isDAReasonableSuspicionTraining, @dateDAReasonableSuspicionTraining, @byDAReasonableSuspicionTraining, @isRoadsideInspectionsEntered, @dateRoadsideInspectionsEntered, @byRoadsideInspectionsEntered, @isSmsScoresEntered, @dateSmsScoresEntered, @bySmsScoresEntered, @isHazmatRegistration, @dateHazmatRegistration, @byHazmatRegistration, @isHazmatTrainingOnFile, @dateHazmatTrainingOnFile, @byHazmatTrainingOnFile, @isCompanyPolieisGenerated, @dateCompanyPolieisGenerated, @byCompanyPolieisGenerated, @isClientTrainingScheduled, @dateClientTrainingScheduled, @byClientTrainingScheduled, @isAccidentsEntered, @dateAccidentsEntered, @byAccidentsEntered, @isAccidentRegisterCreated, @dateAccidentRegisterCreated, @byAccidentRegisterCreated, @isDachSetup, @dateDachSetup, @byDachSetup);
            SELECT @@IDENTITY;"

        ' Rewrites every column of the row whose ID is @checklistId, including ContractId, so the
        ' row takes whatever ContractId the object holds.
        Dim update As String = "
            UPDATE NewContractChecklist
            SET ContractId = @ContractId, isSharefileAccountCreated = @isSharefileAccountCreated, dateSharefileAccountCreated = @dateSharefileAccountCreated, bySharefileAccountCreated = @bySharefileAccountCreated, isServiceItemsChecked = @isServiceItemsChecked, dateServiceItemsChecked = @dateServiceItemsChecked, byServiceItemsChecked = @byServiceItemsChecked, isMCS150_OnFile = @isMCS150_OnFile, dateMCS150_OnFile = @dateMCS150_OnFile, byMCS150_OnFile = @byMCS150_OnFile, isMCS90_OnFile = @isMCS90_OnFile, dateMCS90_OnFile = @dateMCS90_OnFile, byMCS90_OnFile = @byMCS90_OnFile, isFmcsaPortalAccess = @isFmcsaPortalAccess, dateFmcsaPortalAccess = @dateFmcsaPortalAccess, byFmcsaPortalAccess = @byFmcsaPortalAccess, isDriversEntered = @isDriversEntered, dateDriversEntered = @dateDriversEntered, byDriversEntered = @byDriversEntered, isDriverFoldersCreated = @isDriverFoldersCreated, dateDriverFoldersCreated = @dateDriverFoldersCreated, byDriverFoldersCreated = @byDriverFoldersCreated, isVehiclesEntered = @isVehiclesEntered, dateVehiclesEntered = @dateVehiclesEntered, byVehiclesEntered = @byVehiclesEntered, isVehicleFoldersCreated = @isVehicleFoldersCreated, dateVehicleFoldersCreated = @dateVehicleFoldersCreated, byVehicleFoldersCreated = @byVehicleFoldersCreated, isDAConsortiumSetup = @isDAConsortiumSetup, dateDAConsortiumSetup = @dateDAConsortiumSetup, byDAConsortiumSetup = @byDAConsortiumSetup, isDACCFFormsSent = @isDACCFFormsSent, dateDACCFFormsSent = @dateDACCFFormsSent, byDACCFFormsSent = @byDACCFFormsSent, isDAClinicRelationshipsEstablished = @isDAClinicRelationshipsEstablished, dateDAClinicRelationshipsEstablished = @dateDAClinicRelationshipsEstablished, byDAClinicRelationshipsEstablished = @byDAClinicRelationshipsEstablished, isDAReasonableSuspicionTraining = @isDAReasonableSuspicionTraining, dateDAReasonableSuspicionTraining = @dateDAReasonableSuspicionTraining, byDAReasonableSuspicionTraining = @byDAReasonableSuspicionTraining, isRoadsideInspectionsEntered = @isRoadsideInspectionsEntered, dateRoadsideInspectionsEntered = @dateRoadsideInspectionsEntered, byRoadsideInspectionsEntered = @byRoadsideInspectionsEntered, isSmsScoresEntered = @isSmsScoresEntered, dateSmsScoresEntered = @dateSmsScoresEntered, bySmsScoresEntered = @bySmsScoresEntered, isHazmatRegistration = @isHazmatRegistration, dateHazmatRegistration = @dateHazmatRegistration, byHazmatRegistration = @byHazmatRegistration, isHazmatTrainingOnFile = @isHazmatTrainingOnFile, dateHazmatTrainingOnFile = @dateHazmatTrainingOnFile, byHazmatTrainingOnFile = @byHazmatTrainingOnFile, isCompanyPolieisGenerated = @isCompanyPolieisGenerated, dateCompanyPolieisGenerated = @dateCompanyPolieisGenerated, byCompanyPolieisGenerated = @byCompanyPolieisGenerated, isClientTrainingScheduled = @isClientTrainingScheduled, dateClientTrainingScheduled = @dateClientTrainingScheduled, byClientTrainingScheduled = @byClientTrainingScheduled, isAccidentsEntered = @isAccidentsEntered, dateAccidentsEntered = @dateAccidentsEntered, byAccidentsEntered = @byAccidentsEntered, isAccidentRegisterCreated = @isAccidentRegisterCreated, dateAccidentRegisterCreated = @dateAccidentRegisterCreated, byAccidentRegisterCreated = @byAccidentRegisterCreated, isDachSetup=@isDachSetup, dateDachSetup=@dateDachSetup, byDachSetup=@byDachSetup
            WHERE ID = @checklistId"


        ' A loaded or already inserted checklist, or one whose contract has a row, has _id > 0 and
        ' updates. Only a contract without a row inserts.
        If _id > 0 Then
            ' Nothing resets _id to 0. If the lookup finds no row after _id was already set, the
            ' update still targets the old ID. If ContractId was changed to a contract without a
            ' row, that moves the old row to the new contract; if the row was deleted, no row
            ' changes.
            Dim command As New SqlCommand(update, connection, transaction)
            ' _AddParams copies _id into @checklistId at the moment it is called, so it must run
            ' after _id has its final value.
            _AddParams(command.Parameters)
            command.ExecuteNonQuery()
        Else
            Dim command As New SqlCommand(insert, connection, transaction)
            _AddParams(command.Parameters)
            ' @@IDENTITY comes back as a decimal, which CInt converts. Storing it here makes a
            ' later Save on this same object update this row instead of inserting again.
            _id = CInt(command.ExecuteScalar)
        End If


    End Sub


    ''' <summary>
    ''' Fills one parameter list that serves both the insert and the update. Every name must match
    ''' an @ name in those SQL strings; a name left out here makes SQL Server reject the statement.
    ''' </summary>
    Private Sub _AddParams(ByVal params As SqlParameterCollection)
        With params
            ' Only the update refers to @checklistId. SQL Server accepts an extra parameter, so
            ' one list works for both statements.
            .AddWithValue("checklistId", _id)
            .AddWithValue("ContractId", Me.ContractId)
            ' AddWithValue infers the SQL type from the .NET value: Boolean is sent as bit, Date
            ' as datetime and String as nvarchar.
            .AddWithValue("isSharefileAccountCreated", isSharefileAccountCreated)
            .AddWithValue("dateSharefileAccountCreated", dateSharefileAccountCreated)
            ' A by-property set to Nothing gives its parameter no value, and SQL Server then
            ' reports that parameter as not supplied. An empty string is sent as an empty string.
            .AddWithValue("bySharefileAccountCreated", bySharefileAccountCreated)
            .AddWithValue("isServiceItemsChecked", isServiceItemsChecked)
            .AddWithValue("dateServiceItemsChecked", dateServiceItemsChecked)
            .AddWithValue("byServiceItemsChecked", byServiceItemsChecked)
            .AddWithValue("isMCS150_OnFile", isMCS150_OnFile)
            .AddWithValue("dateMCS150_OnFile", dateMCS150_OnFile)
            .AddWithValue("byMCS150_OnFile", byMCS150_OnFile)
            .AddWithValue("isMCS90_OnFile", isMCS90_OnFile)
            .AddWithValue("dateMCS90_OnFile", dateMCS90_OnFile)
            .AddWithValue("byMCS90_OnFile", byMCS90_OnFile)
            .AddWithValue("isFmcsaPortalAccess", isFmcsaPortalAccess)
            .AddWithValue("dateFmcsaPortalAccess", dateFmcsaPortalAccess)
            .AddWithValue("byFmcsaPortalAccess", byFmcsaPortalAccess)
            .AddWithValue("isDriversEntered", isDriversEntered)
            .AddWithValue("dateDriversEntered", dateDriversEntered)
            .AddWithValue("byDriversEntered", byDriversEntered)
            .AddWithValue("isDriverFoldersCreated", isDriverFoldersCreated)
            .AddWithValue("dateDriverFoldersCreated", dateDriverFoldersCreated)
            .AddWithValue("byDriverFoldersCreated", byDriverFoldersCreated)
            .AddWithValue("isVehiclesEntered", isVehiclesEntered)
            .AddWithValue("dateVehiclesEntered", dateVehiclesEntered)
            .AddWithValue("byVehiclesEntered", byVehiclesEntered)
            .AddWithValue("isVehicleFoldersCreated", isVehicleFoldersCreated)
            .AddWithValue("dateVehicleFoldersCreated", dateVehicleFoldersCreated)
            .AddWithValue("byVehicleFoldersCreated", byVehicleFoldersCreated)
            .AddWithValue("isDAConsortiumSetup", isDAConsortiumSetup)
            .AddWithValue("dateDAConsortiumSetup", dateDAConsortiumSetup)
            .AddWithValue("byDAConsortiumSetup", byDAConsortiumSetup)
            .AddWithValue("isDACCFFormsSent", isDACCFFormsSent)
            .AddWithValue("dateDACCFFormsSent", dateDACCFFormsSent)
            .AddWithValue("byDACCFFormsSent", byDACCFFormsSent)
            .AddWithValue("isDAClinicRelationshipsEstablished", isDAClinicRelationshipsEstablished)
            .AddWithValue("dateDAClinicRelationshipsEstablished", dateDAClinicRelationshipsEstablished)
            .AddWithValue("byDAClinicRelationshipsEstablished", byDAClinicRelationshipsEstablished)
            .AddWithValue("isDAReasonableSuspicionTraining", isDAReasonableSuspicionTraining)
            .AddWithValue("dateDAReasonableSuspicionTraining", dateDAReasonableSuspicionTraining)
            .AddWithValue("byDAReasonableSuspicionTraining", byDAReasonableSuspicionTraining)
            .AddWithValue("isRoadsideInspectionsEntered", isRoadsideInspectionsEntered)
            .AddWithValue("dateRoadsideInspectionsEntered", dateRoadsideInspectionsEntered)
            .AddWithValue("byRoadsideInspectionsEntered", byRoadsideInspectionsEntered)
            .AddWithValue("isSmsScoresEntered", isSmsScoresEntered)
            .AddWithValue("dateSmsScoresEntered", dateSmsScoresEntered)
            .AddWithValue("bySmsScoresEntered", bySmsScoresEntered)
            .AddWithValue("isHazmatRegistration", isHazmatRegistration)
            .AddWithValue("dateHazmatRegistration", dateHazmatRegistration)
            .AddWithValue("byHazmatRegistration", byHazmatRegistration)
            .AddWithValue("isHazmatTrainingOnFile", isHazmatTrainingOnFile)
            .AddWithValue("dateHazmatTrainingOnFile", dateHazmatTrainingOnFile)
            .AddWithValue("byHazmatTrainingOnFile", byHazmatTrainingOnFile)
            .AddWithValue("isCompanyPolieisGenerated", isCompanyPolieisGenerated)
            .AddWithValue("dateCompanyPolieisGenerated", dateCompanyPolieisGenerated)
            .AddWithValue("byCompanyPolieisGenerated", byCompanyPolieisGenerated)
            .AddWithValue("isClientTrainingScheduled", isClientTrainingScheduled)
            .AddWithValue("dateClientTrainingScheduled", dateClientTrainingScheduled)
            .AddWithValue("byClientTrainingScheduled", byClientTrainingScheduled)
            .AddWithValue("isAccidentsEntered", isAccidentsEntered)
            .AddWithValue("dateAccidentsEntered", dateAccidentsEntered)
            .AddWithValue("byAccidentsEntered", byAccidentsEntered)
            .AddWithValue("isAccidentRegisterCreated", isAccidentRegisterCreated)
            .AddWithValue("dateAccidentRegisterCreated", dateAccidentRegisterCreated)
            .AddWithValue("byAccidentRegisterCreated", byAccidentRegisterCreated)
            .AddWithValue("isDachSetup", isDachSetup)
            .AddWithValue("dateDachSetup", dateDachSetup)
            .AddWithValue("byDachSetup", byDachSetup)
        End With
    End Sub

    ''' <summary>
    ''' This checklist's row ID in NewContractChecklist, or 0 when none is known. Save chooses
    ''' update or insert from it, and callers cannot read or set it.
    ''' </summary>
    Private _id As Integer

    ''' <summary>
    ''' Copies one reader row into the object. The reader must already be positioned on a row by
    ''' Read, and every named column must be in the result, which the SELECT * provides.
    ''' </summary>
    Private Sub _Load(ByVal dReader As SqlDataReader)
        ' Each assignment converts the column value implicitly, which needs Option Strict Off. A
        ' NULL in any column arrives as DBNull, makes its conversion throw and leaves the object
        ' partly loaded.
        _id = dReader("ID")
        ' For the loading constructor this equals the requested contract id, since the query
        ' filtered on it.
        Me.ContractId = dReader("ContractId")
        Me.isSharefileAccountCreated = dReader("isSharefileAccountCreated")
        ' Dates come back as stored, so a row saved with the defaults gives back #9/9/9999#.
        Me.dateSharefileAccountCreated = dReader("dateSharefileAccountCreated")
        Me.bySharefileAccountCreated = dReader("bySharefileAccountCreated")
        Me.isServiceItemsChecked = dReader("isServiceItemsChecked")
        Me.dateServiceItemsChecked = dReader("dateServiceItemsChecked")
        Me.byServiceItemsChecked = dReader("byServiceItemsChecked")
        Me.isMCS150_OnFile = dReader("isMCS150_OnFile")
        Me.dateMCS150_OnFile = dReader("dateMCS150_OnFile")
        Me.byMCS150_OnFile = dReader("byMCS150_OnFile")
        Me.isMCS90_OnFile = dReader("isMCS90_OnFile")
        Me.dateMCS90_OnFile = dReader("dateMCS90_OnFile")
        Me.byMCS90_OnFile = dReader("byMCS90_OnFile")
        Me.isFmcsaPortalAccess = dReader("isFmcsaPortalAccess")
        Me.dateFmcsaPortalAccess = dReader("dateFmcsaPortalAccess")
        Me.byFmcsaPortalAccess = dReader("byFmcsaPortalAccess")
        Me.isDriversEntered = dReader("isDriversEntered")
        Me.dateDriversEntered = dReader("dateDriversEntered")
        Me.byDriversEntered = dReader("byDriversEntered")
        Me.isDriverFoldersCreated = dReader("isDriverFoldersCreated")
        Me.dateDriverFoldersCreated = dReader("dateDriverFoldersCreated")
        Me.byDriverFoldersCreated = dReader("byDriverFoldersCreated")
        Me.isVehiclesEntered = dReader("isVehiclesEntered")
        Me.dateVehiclesEntered = dReader("dateVehiclesEntered")
        Me.byVehiclesEntered = dReader("byVehiclesEntered")
        Me.isVehicleFoldersCreated = dReader("isVehicleFoldersCreated")
        Me.dateVehicleFoldersCreated = dReader("dateVehicleFoldersCreated")
        Me.byVehicleFoldersCreated = dReader("byVehicleFoldersCreated")
        Me.isDAConsortiumSetup = dReader("isDAConsortiumSetup")
        Me.dateDAConsortiumSetup = dReader("dateDAConsortiumSetup")
        Me.byDAConsortiumSetup = dReader("byDAConsortiumSetup")
        Me.isDACCFFormsSent = dReader("isDACCFFormsSent")
        Me.dateDACCFFormsSent = dReader("dateDACCFFormsSent")
        Me.byDACCFFormsSent = dReader("byDACCFFormsSent")
        Me.isDAClinicRelationshipsEstablished = dReader("isDAClinicRelationshipsEstablished")
        Me.dateDAClinicRelationshipsEstablished = dReader("dateDAClinicRelationshipsEstablished")
        Me.byDAClinicRelationshipsEstablished = dReader("byDAClinicRelationshipsEstablished")
        Me.isDAReasonableSuspicionTraining = dReader("isDAReasonableSuspicionTraining")
        Me.dateDAReasonableSuspicionTraining = dReader("dateDAReasonableSuspicionTraining")
        Me.byDAReasonableSuspicionTraining = dReader("byDAReasonableSuspicionTraining")
        Me.isRoadsideInspectionsEntered = dReader("isRoadsideInspectionsEntered")
        Me.dateRoadsideInspectionsEntered = dReader("dateRoadsideInspectionsEntered")
        Me.byRoadsideInspectionsEntered = dReader("byRoadsideInspectionsEntered")
        Me.isSmsScoresEntered = dReader("isSmsScoresEntered")
        Me.dateSmsScoresEntered = dReader("dateSmsScoresEntered")
        Me.bySmsScoresEntered = dReader("bySmsScoresEntered")
        Me.isHazmatRegistration = dReader("isHazmatRegistration")
        Me.dateHazmatRegistration = dReader("dateHazmatRegistration")
        Me.byHazmatRegistration = dReader("byHazmatRegistration")
        Me.isHazmatTrainingOnFile = dReader("isHazmatTrainingOnFile")
        Me.dateHazmatTrainingOnFile = dReader("dateHazmatTrainingOnFile")
        Me.byHazmatTrainingOnFile = dReader("byHazmatTrainingOnFile")
        Me.isCompanyPolieisGenerated = dReader("isCompanyPolieisGenerated")
        Me.dateCompanyPolieisGenerated = dReader("dateCompanyPolieisGenerated")
        Me.byCompanyPolieisGenerated = dReader("byCompanyPolieisGenerated")
        Me.isClientTrainingScheduled = dReader("isClientTrainingScheduled")
        Me.dateClientTrainingScheduled = dReader("dateClientTrainingScheduled")
        Me.byClientTrainingScheduled = dReader("byClientTrainingScheduled")
        Me.isAccidentsEntered = dReader("isAccidentsEntered")
        Me.dateAccidentsEntered = dReader("dateAccidentsEntered")
        Me.byAccidentsEntered = dReader("byAccidentsEntered")
        Me.isAccidentRegisterCreated = dReader("isAccidentRegisterCreated")
        Me.dateAccidentRegisterCreated = dReader("dateAccidentRegisterCreated")
        Me.byAccidentRegisterCreated = dReader("byAccidentRegisterCreated")
        Me.isDachSetup = dReader("isDachSetup")
        Me.dateDachSetup = dReader("dateDachSetup")
        ' Columns the table has but this method does not name are ignored, and any property
        ' without a line here would keep its constructor default.
        Me.byDachSetup = dReader("byDachSetup")
    End Sub


End Class
