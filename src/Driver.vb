' Represents one driver record of a contract in the Driver table. It loads a row together with its
' customer's tanker flag and drug randomizer profile IDs, writes every field back with one upsert
' statement, and keeps prequalification stamps, an edit log, auto issues, billing entries and
' notification emails in step with each save. Loading runs _New, then _Load, then the profile map
' query. Create and Update both run _UpdateMetadata before _Save, so the completed-by stamps go
' out in the same statement, and then act on the saved id. Shared methods delete, list and move
' drivers, and the nested DataEventing class raises shared events after creation, update and
' deletion, while client flags are loaded lazily and cached per instance.
Imports System.Data.SqlClient
''' <summary>
''' An instance whose id is 0 has not been stored yet. Save uses that to choose Create or Update,
''' and Create forces id back to 0 so that _Save inserts a new row instead of updating one.
''' </summary>
Public Class Driver
    ' Primary key
    Public ReadOnly Property id As Integer

    ' Audit trail
    Public ReadOnly Property enteredDate As Date
    ''' <summary>
    ''' The audit values are read-only to callers and are filled only by _Load through their backing
    ''' fields. _Save sets EditedBy and EditedDate in SQL itself, so after a save these properties
    ''' still show the values from the last load, not the values just written.
    ''' </summary>
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String

    ' Data properties - simple
    Public Property contractID As Integer
    ''' <summary>
    ''' The four name parts have no default and start as Nothing on a new driver, unlike the address
    ''' and contact strings below, which start as "". _Load reads them with direct casts, so the
    ''' database columns must never hold NULL.
    ''' </summary>
    Public Property firstName As String
    Public Property middleName As String
    Public Property lastName As String
    Public Property suffix As String
    ''' <summary>
    ''' A default of "" keeps these values from being Nothing when a new driver is saved before a
    ''' caller sets them.
    ''' </summary>
    Public Property address1 As String = ""
    Public Property address2 As String = ""
    Public Property city As String = ""
    Public Property state As String = ""
    Public Property zip As String = ""
    Public Property phone1 As String = ""
    Public Property phone2 As String = ""
    Public Property phone3 As String = ""
    Public Property email As String = ""
    ''' <summary>
    ''' NullDate marks an unset date. For this date and the other driver dates, _Save passes the
    ''' value as it stands. Only the prequalification stage dates and annualDashExpire are turned
    ''' into DBNull when they equal NullDate.
    ''' </summary>
    Public Property dob As Date = NullDate
    Public Property ssn As String = ""
    Public Property passportNo As String = ""
    Public Property passportExpiration As Date = NullDate
    Public Property dlNumber As String = ""
    Public Property dlState As String = ""
    Public Property dlClass As String = ""
    Public Property dlExpire As Date = NullDate
    Public Property mcExpire As Date = NullDate
    Public Property mvrExpire As Date = NullDate
    Public Property covExpire As Date = NullDate
    ''' <summary>
    ''' Read and written as a plain flag. _Load casts it directly, so the column must not be NULL.
    ''' </summary>
    Public Property preEmp As Boolean
    Public Property hireDate As Date = NullDate
    Public Property terminated As Boolean
    Public Property termDate As Date = NullDate
    Public Property terminatedReason As String = ""
    Public Property suspended As Boolean
    Public Property notes As String = ""
    Public Property cdl As Boolean
    Public Property location As String = ""
    ''' <summary>
    ''' This is a flag, separate from the passportExpiration date above. _Load reads it with a
    ''' direct cast, and the change log records it under "Passport Expire".
    ''' </summary>
    Public Property passportExpire As Boolean
    Public Property twic As Boolean
    Public Property twicExpiration As Date = NullDate
    ''' <summary>
    ''' The one-letter flags map to the columns H, T, N, X, P and S and are logged as "Endorsement"
    ''' changes. _AddIssues reads n, x and t to decide the road test requirement and the
    ''' missing-tanker-endorsement issue.
    ''' </summary>
    Public Property h As Boolean
    Public Property t As Boolean
    Public Property n As Boolean
    Public Property x As Boolean
    Public Property p As Boolean
    Public Property s As Boolean
    ''' <summary>
    ''' tanker is not read from the Driver row. _New fills it from the tanker column of the
    ''' contract's customer, and _Save never writes it back.
    ''' </summary>
    Public Property tanker As Boolean
    Public Property restrictions As String = ""
    ''' <summary>
    ''' Unlike the other dates, this one starts as Today on every new instance, whatever the company
    ''' settings say.
    ''' </summary>
    Public Property hazmatTrainingExpiration As Date = Today
    ''' <summary>
    ''' Each doc flag records that a document is on file. _AddIssues raises an auto issue for any
    ''' required document whose flag is False, and _Load and _Save map each flag to a Doc column.
    ''' </summary>
    Public Property docApplication As Boolean
    Public Property docEntryLevelTraining As Boolean
    Public Property docPrevEmployerRequest As Boolean
    Public Property docPreEmployDrugTestResults As Boolean
    Public Property docCCF As Boolean
    Public Property docComplianceWCDLRequirements As Boolean
    Public Property docDAPolicyReceipt As Boolean
    Public Property docDAPrevDisclosure As Boolean
    Public Property docStatementOnDutyHours As Boolean
    Public Property docCOV As Boolean
    Public Property docMVR As Boolean
    Public Property docCopyOfDL As Boolean
    Public Property docMedCard As Boolean
    Public Property docAnnualMVR As Boolean
    Public Property docRoadTest As Boolean
    Public Property hosRequired As Boolean
    Public Property logRequired As Boolean
    Public Property intraInter As String = ""
    Public Property MCMVRExpire As Date = NullDate
    Public Property docNRCME As Boolean
    Public Property applicantOnly As Boolean
    Public Property cdlSuspended As Boolean
    Public Property otherDateEnabled As Boolean
    Public Property otherDateDesc As String = ""
    Public Property otherDate As Date = NullDate
    ''' <summary>
    ''' When this is NaN, _Save stores DBNull. _AddIssues treats a value below 1 on a cdl driver as
    ''' needing entry-level training.
    ''' </summary>
    Public Property cdlExperience As Double
    Public Property within100AirMiles As Boolean
    Public Property docCellPhonePolicy As Boolean
    Public Property docHOSPolicy As Boolean
    ''' <summary>
    ''' daOnly, like preQual, applicantOnly, unregulated and suspended, makes _AddIssues return
    ''' before any issue is raised.
    ''' </summary>
    Public Property daOnly As Boolean
    Public Property annualDashExpire As Date = NullDate
    Public Property docPreEmpDachQuery As Boolean
    Public Property DACHReleaseForm As Boolean = False
    ''' <summary>
    ''' The default of True matches the ISNULL(d.LiveMVR, 1) in the load query, so a NULL column and
    ''' a brand-new driver both read as True.
    ''' </summary>
    Public Property liveMVR As Boolean = True
    Public Property unregulated As Boolean
    Public Property docMVRReleaseForm As Boolean

    ' Data properties - prequalification
    Public Property preQual As Boolean = False
    ''' <summary>
    ''' Each prequalification stage has a flag, a date and a read-only By stamp, and some stages
    ''' also have an NA flag. _UpdateMetadata clears the date and stamp when neither the flag nor NA
    ''' is set, and restamps By with the user and time when the flags change.
    ''' </summary>
    Public Property dpqRequestMade As Date = NullDate
    Public Property dpqMVRCompleted As Boolean
    Public Property dpqMVRCompletedDate As Date = NullDate
    ''' <summary>
    ''' The By stamps are read-only to callers. _Load fills them from the row, and _UpdateMetadata
    ''' rewrites them before _Save, so a caller cannot set who completed a stage.
    ''' </summary>
    Public ReadOnly Property dpqMVRCompletedBy As String = ""
    Public Property dpqPSPCompleted As Boolean
    Public Property dpqPSPCompletedDate As Date = NullDate
    Public ReadOnly Property dpqPSPCompletedBy As String = ""
    Public Property dpqPSPCompletedNA As Boolean = False
    Public Property dpqCriminalBackgroundCheckCompleted As Boolean
    Public Property dpqCriminalBackgroundCheckCompletedDate As Date = NullDate
    Public ReadOnly Property dpqCriminalBackgroundCheckCompletedBy As String = ""
    Public Property dpqCriminalBackgroundCheckNA As Boolean = False
    Public Property dpqDrugTestResultsReceived As Boolean
    Public Property dpqDrugTestResultsReceivedDate As Date = NullDate
    Public ReadOnly Property dpqDrugTestResultsReceivedBy As String = ""
    Public Property dpqDrugTestResultsReceivedNA As Boolean = False
    Public Property dpqInitialReviewSent As Boolean
    Public Property dpqInitialReviewSentDate As Date = NullDate
    Public ReadOnly Property dpqInitialReviewSentBy As String = ""
    Public Property dpqShareFile As Boolean
    Public Property dpqShareFileDate As Date = NullDate
    Public ReadOnly Property dpqShareFileBy As String = ""
    Public Property dpqSPH1 As Boolean
    Public Property dpqSPHDate1 As Date = NullDate
    Public ReadOnly Property dpqSPHBy1 As String = ""
    Public Property dpqSPH1NA As Boolean = False
    Public Property dpqSPH2 As Boolean
    Public Property dpqSPHDate2 As Date = NullDate
    Public ReadOnly Property dpqSPHBy2 As String = ""
    Public Property dpqSPH2NA As Boolean = False
    Public Property dpqSPH3 As Boolean
    Public Property dpqSPHDate3 As Date = NullDate
    Public ReadOnly Property dpqSPHBy3 As String = ""
    Public Property dpqSPH3NA As Boolean = False
    Public Property dpqComplete As Boolean
    ''' <summary>
    ''' This counts as complete when _UpdateMetadata stamps the stage. The completion email in
    ''' Create and Update, however, depends on dpqComplete alone, so setting only this flag sends
    ''' nothing.
    ''' </summary>
    Public Property dpqComplete_NoEmail As Boolean = False
    Public Property dpqCompleteDate As Date = NullDate
    Public ReadOnly Property dpqCompleteBy As String = ""
    Public Property dpqNotHired As Boolean
    Public Property dpqHired As Boolean
    Public Property dpqHireDate As Date = NullDate
    Public Property dpqNotes As String = ""
    ''' <summary>
    ''' An empty status clears dpqDACHDate and dpqDACHBy in _UpdateMetadata. Any change of the
    ''' status text restamps dpqDACHBy.
    ''' </summary>
    Public Property dpqDACHStatus As String = ""
    Public Property dpqDACHDate As Date = NullDate
    Public ReadOnly Property dpqDACHBy As String = ""

    ' Linked data
    Public ReadOnly Property name() As String
        Get
            ' The parts are joined without trimming, so an empty middle name and suffix leave
            ' spaces. For example, "Last", "First", "" and "" give "Last, First" followed by two
            ' trailing spaces.
            Return lastName & ", " & firstName & " " & middleName & " " & suffix
        End Get
    End Property

    Public ReadOnly Property billableDrugTest() As String
        Get
            ' The text is built from the ssn currently held by this instance, even if that value
            ' has not been saved yet.
            Return _GetBillableDrugTest()
        End Get
    End Property

    ' Client linked data, with late loading
    Public ReadOnly Property clientHazmat() As Boolean
        Get
            ' The first read of any of the six client properties loads all of them in one query.
            ' Later reads return the cached values, even if contractID has changed since then.
            If Not _hasLoadedClientInfo Then _LoadClientInfo()
            ' The field is False until _LoadClientInfo has run, so it is read only after the load
            ' check above.
            Return _clientHazmat
        End Get
    End Property
    Public ReadOnly Property clientTanker() As Boolean
        Get
            If Not _hasLoadedClientInfo Then _LoadClientInfo()
            Return _clientTanker
        End Get
    End Property
    Public ReadOnly Property clientPassenger() As Boolean
        Get
            If Not _hasLoadedClientInfo Then _LoadClientInfo()
            Return _clientPassenger
        End Get
    End Property
    Public ReadOnly Property customerName() As String
        Get
            If Not _hasLoadedClientInfo Then _LoadClientInfo()
            Return _customerName
        End Get
    End Property
    Public ReadOnly Property clientNewDriverEmail() As String
        Get
            If Not _hasLoadedClientInfo Then _LoadClientInfo()
            Return _clientNewDriverEmail
        End Get
    End Property
    Public ReadOnly Property clientNewDriverEmailName() As String
        Get
            If Not _hasLoadedClientInfo Then _LoadClientInfo()
            Return _clientNewDriverEmailName
        End Get
    End Property

    ' Drug randomizer profiles
    Public Property profileIds() As List(Of Integer)
        Get
            ' The getter hands out the live list. Adding or removing items through it does not set
            ' _profileIdsEdited, so _Save rewrites the profile map only after a whole list has
            ' been assigned through the setter.
            Return _profileIds
        End Get
        Set(value As List(Of Integer))
            _profileIds = value
            ' This marks the map for a full delete and reinsert on the next _Save.
            _profileIdsEdited = True
        End Set
    End Property

    ''' <summary>
    ''' Deletes the driver row by id in a single statement and then raises the deletion event. The
    ''' event fires even when no row had that id, and it is raised while the connection is still
    ''' open inside the Using block.
    ''' </summary>
    Public Shared Sub Delete(driverId As Integer)
        Dim sql As String = "DELETE FROM Driver WHERE ID=@driverId"
        Using dConn As New SqlClient.SqlConnection(ConnectionString)
            dConn.Open()
            Dim sCmd As New SqlClient.SqlCommand(sql, dConn)
            ' The parameter is named without "@"; SqlClient accepts both forms when it matches
            ' @driverId in the SQL.
            sCmd.Parameters.AddWithValue("driverId", driverId)
            sCmd.ExecuteNonQuery()

            DataEventing.RaiseDeletionEvent(driverId)
        End Using
    End Sub

    ''' <summary>
    ''' Returns id-to-full-name pairs for one contract, ordered by the name built in SQL and then by
    ''' id, so drivers with equal names keep a stable order. The SQL builds the name with the same
    ''' pattern as the name property.
    ''' </summary>
    Public Shared Function ListForContract(contractId As Integer) As OrderedDictionary(Of Integer, String)
        Dim drivers As New OrderedDictionary(Of Integer, String)

        Dim sql As String = "
            SELECT ID, LastName+', '+FirstName+' '+MiddleName+' '+Suffix AS FullName
            From Driver WHERE ContractID = @contractId
            ORDER BY FullName, ID"
        Using dConn As New SqlClient.SqlConnection(ConnectionString)
            dConn.Open()

            Dim dCmd As New SqlClient.SqlCommand(sql, dConn)
            dCmd.Parameters.AddWithValue("@contractId", contractId)

            Dim dReader As SqlClient.SqlDataReader = dCmd.ExecuteReader

            Do While dReader.Read
                ' Both items come back as Object and are converted to the key and value types on
                ' Add. ID is the driver's primary key, so no key repeats.
                drivers.Add(dReader.Item(0), dReader.Item(1))
            Loop
        End Using
        Return drivers
    End Function

    ''' <summary>
    ''' Moves a driver, its notes, its training rows and any linked web application to another
    ''' contract in one transaction, logging each change. When sendEmail is True and an application
    ''' is linked, it also opens a transfer record, sets the application to transfer pending and
    ''' builds an email to the driver's web account. Nothing is committed until the last step.
    ''' </summary>
    Public Shared Sub Move(driverId As Integer, newContractId As Integer, modifiedBy As String, Optional sendEmail As Boolean = True)
        Using dConn As New SqlClient.SqlConnection(ConnectionString)
            dConn.Open()
            Using dTrans As SqlTransaction = dConn.BeginTransaction
                ' One command carries every statement in this method. Parameters added to it stay
                ' attached for each later CommandText, which is why oldContractId and appId are
                ' each added only once, as soon as they are known.
                Dim sCmd As New SqlClient.SqlCommand("", dConn, dTrans)
                sCmd.Parameters.AddWithValue("driverId", driverId)
                sCmd.Parameters.AddWithValue("newContractId", newContractId)
                sCmd.Parameters.AddWithValue("modifiedBy", modifiedBy)

                ' Load some basic facts for building email
                Dim oldContractCust As String
                Dim newContractCust As String
                ' The old contract and both customer names must be read before the UPDATE below,
                ' because afterwards Driver.ContractID already holds the new contract. Read is not
                ' checked and the values are cast directly, so the driver must exist, and both of
                ' its contracts must resolve to customers with names.
                sCmd.CommandText = "SELECT sc1.ID,cust1.Name,cust2.Name FROM Driver d
                    LEFT JOIN ServiceContract sc1 ON sc1.ID=d.ContractID LEFT JOIN Customer cust1 ON cust1.ID=sc1.CustomerID
                    LEFT JOIN ServiceContract sc2 ON sc2.ID=@newContractId LEFT JOIN Customer cust2 ON cust2.ID=sc2.CustomerID
                    WHERE d.ID=@driverId"
                Using sReader As SqlDataReader = sCmd.ExecuteReader
                    sReader.Read()
                    ' Storing the old contract id as a parameter lets the EditLog inserts below
                    ' record old and new values without reading the driver again.
                    sCmd.Parameters.AddWithValue("oldContractId", CInt(sReader.Item(0)))
                    oldContractCust = sReader.Item(1)
                    newContractCust = sReader.Item(2)
                End Using

                ' Move driver to new contract
                sCmd.CommandText = "
                    UPDATE DriverNote SET ServiceContractID=@newContractId WHERE DriverID=@driverId;
                    UPDATE Training SET ContractID=@newContractId WHERE DriverID=@driverId;
                    INSERT INTO EditLog (EditDate,EditBy,Item,FieldName,ItemId,OldValue,NewValue)
                        VALUES (GETDATE(),@modifiedBy,'Driver','ContractID',@driverId,@oldContractId,@newContractId);
                    UPDATE Driver SET ContractID=@newContractId WHERE id=@driverId;"
                ' This runs as one batch. Notes and training follow the driver, the edit log
                ' records the old and new contract ids, and then the driver row itself is updated.
                sCmd.ExecuteNonQuery()

                ' Update associated app (if any)
                sCmd.CommandText = "SELECT WebAppId FROM Driver WHERE id=@driverId"
                ' A NULL or missing WebAppId gives an empty Integer?, which skips both the
                ' application update and the email branch below.
                Dim appId As Integer? = Conversion.ToNullableInteger(sCmd.ExecuteScalar)
                If appId.HasValue Then
                    sCmd.Parameters.AddWithValue("appId", appId.Value)
                    sCmd.CommandText = "UPDATE web_DriverApplication SET clientId=@newContractId WHERE id=@appId;
                        INSERT INTO EditLog (EditDate,EditBy,Item,FieldName,ItemId,OldValue,NewValue)
                            VALUES (GETDATE(),@modifiedBy,'WebApp','clientId',@appId,@oldContractId,@newContractId);"
                    ' The application's clientId takes the new contract id, and the log records
                    ' that change under the item 'WebApp'.
                    sCmd.ExecuteNonQuery()
                End If

                ' Add move application for driver and send email
                If sendEmail And appId.HasValue Then

                    ' Add move application
                    sCmd.CommandText = "INSERT INTO web_DriverMoveApplication (appId,driverId,previousStatus,previousContractId,transferStartDate)
                            SELECT @appId,@driverId,status,@oldContractId,GETDATE() FROM web_DriverApplication WHERE id=@appId;
                        SELECT @@IDENTITY;"
                    ' SELECT @@IDENTITY after the INSERT returns the new transfer id on the same
                    ' connection and transaction. That id becomes the xferId in the email link.
                    Dim transferId As Integer = sCmd.ExecuteScalar

                    ' Put app in pending move status
                    sCmd.CommandText = "INSERT INTO EditLog (EditDate,EditBy,Item,FieldName,ItemId,OldValue,NewValue)
                            SELECT GETDATE(),@modifiedBy,'WebApp','status',@appId,status,'transfer pending'
                            FROM web_DriverApplication WHERE id=@appId;
                        UPDATE web_DriverApplication SET status='transfer pending' WHERE id=@appId;"
                    ' The EditLog row reads the current status before the UPDATE in the same batch
                    ' changes it, so OldValue holds the status that was replaced.
                    sCmd.ExecuteNonQuery()

                    ' Prepare email
                    Dim driverEmail As String = ""
                    Dim driverName As String = ""
                    ' The name parts and email come from the web account linked to the
                    ' application, not from the Driver row.
                    sCmd.CommandText = "SELECT acct.email, acct.nameFirst,acct.nameMiddle,acct.nameLast,acct.nameSuffix
                        FROM web_DriverApplication app LEFT JOIN web_DriverAccount acct ON acct.id=app.driverAccountId
                        WHERE app.id = @appId"
                    Using sReader As SqlDataReader = sCmd.ExecuteReader
                        sReader.Read()
                        driverEmail = sReader.Item(0)
                        ' RTrim drops the spaces left by an empty middle name or suffix. For
                        ' example, an account with only a last and first name gives "Last, First"
                        ' plus two spaces before trimming, and "Last, First" after. The direct
                        ' cast of Item(0) needs the account row and its email to be present.
                        driverName = RTrim(sReader.Item(3) & ", " & sReader.Item(1) & " " & sReader.Item(2) & " " & sReader.Item(4))
                    End Using

                    ' Draft email
                    Dim cSet As CompanySettings = CompanySettings.LoadCached
                    ' The sender, subject and body come from the cached company settings. Only the
                    ' body gets placeholder replacement; the subject is used as stored.
                    Dim emailFromId As Integer = cSet.emailReassignDriverFromId
                    Dim emailSubject As String = cSet.emailReassignDriverSubject
                    Dim emailBody As String = cSet.emailReassignDriverBody
                    Dim bodyReps As New Dictionary(Of String, String) From {
                        {"OLD_CUSTOMERNAME", oldContractCust},
                        {"NEW_CUSTOMERNAME", newContractCust},
                        {"DRIVERNAME", driverName},
                        {"LINK", cSet.WebAppBaseUrl & "Driver/TransferApplication.aspx?xferId=" & transferId}
                    }
                    For Each bodyRep As KeyValuePair(Of String, String) In bodyReps
                        ' Each #KEY# token in the body is replaced. For a transfer id of 42, LINK
                        ' becomes WebAppBaseUrl followed by
                        ' "Driver/TransferApplication.aspx?xferId=42". Tokens not in this
                        ' dictionary stay in the text.
                        emailBody = emailBody.Replace("#" & bodyRep.Key & "#", bodyRep.Value)
                    Next
                    ' Security conscious syntax cleaning
                    emailBody = emailBody.Replace("'", "")

                    ' Send email
                    Dim eSent As New AutomationServer_EmailsSent
                    ' The email record is created with the open connection and transaction that
                    ' the move itself uses.
                    eSent.EmailFromId = emailFromId
                    eSent.EmailTo = driverEmail
                    eSent.EmailSubject = emailSubject
                    eSent.EmailBody = emailBody
                    eSent.Create(dConn, dTrans)

                End If

                ' Commit is the last step. Any exception before it leaves the Using to dispose the
                ' uncommitted transaction, which rolls back every statement run on it above.
                dTrans.Commit()
            End Using
        End Using

    End Sub

    ' Constructor
    Public Sub New()
        ' Set some dates to defaults for new driver
        If Not CompanySettings.LoadCached.isOBDAVIO Then
            ' Unless the company setting isOBDAVIO is set, a new driver starts with the hire date
            ' and the expiry dates at today, and with the annual MVR and COV documents marked as
            ' present. Otherwise those members keep their declared defaults. New Date(Today.Year,
            ' Today.Month, Today.Day) equals Today.
            hireDate = New Date(Today.Year, Today.Month, Today.Day)
            docAnnualMVR = True
            docCOV = True
            dlExpire = Today
            mcExpire = Today
            MCMVRExpire = Today
            mvrExpire = Today
            covExpire = Today
            dob = Today
            twicExpiration = Today
        End If
    End Sub
    ''' <summary>
    ''' Loads through the caller's connection and transaction, so the read sees changes not yet
    ''' committed on that transaction.
    ''' </summary>
    Public Sub New(driverId As Integer, connection As SqlConnection, transaction As SqlTransaction)
        _New(driverId, connection, transaction)
    End Sub
    ''' <summary>
    ''' Opens its own connection and uses a transaction only around the two reads in _New. It throws
    ''' ArgumentOutOfRangeException when the id is not found.
    ''' </summary>
    Public Sub New(driverId As Integer)
        Using dConn As New SqlConnection(ConnectionString)
            dConn.Open()
            Using dTrans As SqlTransaction = dConn.BeginTransaction
                _New(driverId, dConn, dTrans)
                dTrans.Commit()
            End Using
        End Using
    End Sub

    ' Save / create methods
    Public Function CopyToContract(contractId As Integer, copiedBy As String, copiedById As Integer) As Integer
        ' The copy is loaded fresh from the database by this driver's id, so unsaved changes on
        ' this instance are not copied. Create then resets the copy's id and inserts it under the
        ' new contract, with the same issues, billing, emails and creation event as any new
        ' driver.
        Dim newDriver As New Driver(id) With {
            .contractID = contractId
        }
        ' The copy's profiles were loaded rather than assigned, so its _profileIdsEdited is False
        ' and no drug randomizer profile rows are written for it.
        newDriver.Create(copiedBy, copiedById)
        ' copy training records and driver notes
        Using dConn As New SqlClient.SqlConnection(ConnectionString)
            dConn.Open()
            ' Notes and training rows are copied after the new driver exists, so that NewDriverId
            ' is known. Notes get fresh entered and edited stamps of 'Copy Driver', while training
            ' rows keep their original stamps. These inserts run on a separate connection with no
            ' transaction shared with Create.
            Dim sCmd As New SqlCommand("
                INSERT INTO DriverNote (ServiceContractID, DriverID, Note, EnteredDate, EnteredBy, EditedDate, EditedBy)
                SELECT @ContractId, @NewDriverId, Note, GETDATE(), 'Copy Driver', GETDATE(), 'Copy Driver' FROM DriverNote WHERE DriverID=@OldDriverId;
                INSERT INTO Training (ContractID, DriverID, DriverName, TopicID, TrainingDate, Notes, EnteredBy, EnteredDate, EditedBy, EditedDate, SpecificTopic, Expires, ExpireDate, TrainingQuiz, TrainingQuizDate)
                SELECT @ContractId, @NewDriverId, DriverName, TopicID, TrainingDate, Notes, EnteredBy, EnteredDate, EditedBy, EditedDate, SpecificTopic, Expires, ExpireDate, TrainingQuiz, TrainingQuizDate FROM Training WHERE DriverID=@OldDriverId;
                ", dConn)
            sCmd.Parameters.AddWithValue("ContractId", contractId)
            sCmd.Parameters.AddWithValue("OldDriverId", id)
            sCmd.Parameters.AddWithValue("NewDriverId", newDriver.id)
            sCmd.ExecuteNonQuery()
        End Using
        Return newDriver.id
    End Function
    ''' <summary>
    ''' Order matters here. The metadata stamps are set before _Save so they are stored in the same
    ''' statement. Issues, billing, emails and the creation event follow the save because they need
    ''' the new id.
    ''' </summary>
    Public Sub Create(createdBy As String, createdById As Integer)
        Dim cSet As CompanySettings = CompanySettings.LoadCached

        ' _Save inserts when its UPDATE affects no row; with id 0 that is the expected path, and
        ' _Save then replaces _id with the new identity.
        _id = 0
        ' Passing Nothing as old works only because _id is 0 here. _UpdateMetadata then treats the
        ' driver as new and never reads old.
        _UpdateMetadata(Nothing, createdBy)
        _Save(createdBy)
        _AddIssues()

        ' The completion email is sent only when the driver is created already marked dpqComplete
        ' and the company setting allows it.
        If dpqComplete And cSet.dpqCompleteSendEmail Then _SendEmail()
        ' Billing is attempted for each preQual driver. _BillDPQ checks for an existing task
        ' before inserting, so a driver is billed at most once.
        If preQual Then _BillDPQ(createdBy, createdById)

        _SendCreationEmail()

        DataEventing.RaiseCreationEvent(_id, name, contractID)
    End Sub
    ''' <summary>
    ''' Counts drivers in the same contract that match by first and last name, by a non-empty
    ''' licence number, or by an SSN that is neither empty nor made only of blanks and dashes.
    ''' Because the names are matched with LIKE, any % or _ in a name acts as a wildcard.
    ''' </summary>
    Public Function IsDuplicateForContract() As Boolean
        Using dConn As New SqlConnection(ConnectionString)
            dConn.Open()
            Dim sCmd As New SqlCommand("SELECT COUNT(id) FROM Driver
                WHERE ContractID=@contractId AND (
                    (FirstName LIKE @firstName AND LastName LIKE @lastName)
                 OR (DLNumber=@dlNumber AND DLNumber<>'')
                 OR (SSN=@ssn AND SSN<>'' AND SSN<>'   -  -'))", dConn)
            sCmd.Parameters.AddRange(New SqlParameter() {
                New SqlParameter("contractId", contractID),
                New SqlParameter("firstName", firstName),
                New SqlParameter("lastName", lastName),
                New SqlParameter("dlNumber", dlNumber),
                New SqlParameter("ssn", ssn)
            })
            ' Returns True only when at least two rows match. A driver that is already saved
            ' matches its own row, which counts once, so one more matching row is needed to report
            ' a duplicate.
            Return sCmd.ExecuteScalar > 1
        End Using
    End Function
    ''' <summary>
    ''' Records an MVR request row for this driver. emailAfterReceipt takes the current user's email
    ''' rather than anything derived from sentBy, and id is written as it stands.
    ''' </summary>
    Public Sub RequestMVR(sentBy As String, sentById As Integer)
        Using dConn As New SqlConnection(ConnectionString)
            dConn.Open()
            Dim sCmd As New SqlCommand("INSERT INTO SuperVision_MVRRequest (driverId,dateSent,sentBy,emailAfterReceipt,sentById)
                VALUES (@driverId,GETDATE(),@sentBy,@emailAfterReceipt,@sentById)", dConn)
            sCmd.Parameters.AddWithValue("driverId", id)
            sCmd.Parameters.AddWithValue("sentBy", sentBy)
            sCmd.Parameters.AddWithValue("emailAfterReceipt", User.current.email)
            sCmd.Parameters.AddWithValue("sentById", sentById)
            sCmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Dispatches on the stored key: an id of 0 means the driver has never been saved.
    ''' </summary>
    Public Sub Save(modifiedBy As String, modifiedById As Integer)
        If _id = 0 Then
            Create(modifiedBy, modifiedById)
        Else
            Update(modifiedBy, modifiedById)
        End If
    End Sub
    ''' <summary>
    ''' The old copy is read from the database before anything is written. It holds the stored
    ''' values that metadata stamping, change logging and the completion email compare against.
    ''' </summary>
    Public Sub Update(modifiedBy As String, modifiedById As Integer)
        Dim cSet As CompanySettings = CompanySettings.LoadCached
        Dim old As New Driver(_id)
        _UpdateMetadata(old, modifiedBy)
        _Save(modifiedBy)
        _LogChangesFrom(old, modifiedBy)
        _AddIssues()

        ' The email is sent only when dpqComplete changes from False to True, so saving an
        ' already-completed driver again does not resend it.
        If dpqComplete And Not old.dpqComplete And cSet.dpqCompleteSendEmail Then _SendEmail()
        ' This runs on every update of a preQual driver. Repeat billing is prevented inside
        ' _BillDPQ by its count check.
        If preQual Then _BillDPQ(modifiedBy, modifiedById)

        DataEventing.RaiseUpdateEvent(_id, name, contractID)
    End Sub

    ' Event handling
    Public Class DataEventing
        ''' <summary>
        ''' The events are Shared, so a handler attached once receives notifications for every
        ''' Driver. Only code in the same assembly can raise them, through the Friend methods below.
        ''' </summary>
        Public Shared Event Creation(id As Integer, name As String, contractId As Integer)
        Public Shared Event Deletion(id As Integer)
        Public Shared Event Update(id As Integer, name As String, contractId As Integer)
        Friend Shared Sub RaiseCreationEvent(id As Integer, name As String, contractId As Integer)
            RaiseEvent Creation(id, name, contractId)
        End Sub
        Friend Shared Sub RaiseDeletionEvent(id As Integer)
            RaiseEvent Deletion(id)
        End Sub
        Friend Shared Sub RaiseUpdateEvent(id As Integer, name As String, contractId As Integer)
            RaiseEvent Update(id, name, contractId)
        End Sub
    End Class

    ' Private methods
    Private Sub _AddIssue(title As String, description As String)
        ' Builds an auto issue tied to this driver and contract, due 60 days from now. itemDesc
        ' puts the suffix after a comma, for example "Driver: Last, First Middle, Jr", and leaves
        ' it off when the suffix is empty.
        Dim issue As New AutoIssue(title) With {
            .contractID = contractID,
            .category = "Driver",
            .itemId = id,
            .itemDesc = "Driver: " & lastName & ", " & firstName & " " & middleName & If(suffix <> "", ", " & suffix, ""),
            .dueDate = DateAdd("d", 60, Now),
            .description = description
        }
        issue.CreateUnique()
    End Sub
    ''' <summary>
    ''' Decides which documents are required from the cdl flag, the experience and the client tanker
    ''' flag, and raises one issue for each required document that is missing. cdlSuspended and a
    ''' missing N endorsement at a tanker client raise their own issues. The callers run this after
    ''' _Save, so id is set.
    ''' </summary>
    Private Sub _AddIssues()
        ' Exclude active applicants
        If preQual Or applicantOnly Or unregulated Or daOnly Or suspended Then Return

        ' After the guard above, daOnly is always False, so every "Not daOnly" term below is True.
        ' Documents marked that way are always required, and those marked "cdl And Not daOnly" are
        ' required exactly when cdl is True.
        Dim docApplicationTmp As Boolean = Not daOnly
        ' For example, cdl True with a cdlExperience of 0.5 requires entry-level training, while
        ' 1.0 or more does not. A NaN experience compares as False and requires nothing.
        Dim docEntryLevelTrainingTmp As Boolean = cdl And cdlExperience < 1 ' Less than 1 year of experience
        Dim docPrevEmployerRequestTmp As Boolean = Not daOnly
        Dim docPreEmployDrugTestResultsTmp As Boolean = cdl And Not daOnly
        Dim docCCFTmp As Boolean = cdl And Not daOnly
        Dim docComplianceWCDLRequirementsTmp As Boolean = cdl And Not daOnly
        Dim docDAPolicyReceiptTmp As Boolean = cdl And Not daOnly
        Dim docDAPrevDisclosureTmp As Boolean = cdl And Not daOnly
        Dim docStatementOnDutyHoursTmp As Boolean = Not daOnly
        Dim docCOVTmp As Boolean = Not daOnly
        Dim docMVRTmp As Boolean = Not daOnly
        Dim docCopyOfDLTmp As Boolean = Not daOnly
        ' And binds tighter than Or, so this reads (((n Or x Or t) And cdl) Or Not cdl) And Not
        ' daOnly And clientTanker. For example, a cdl driver at a tanker client with none of n, x
        ' or t gives False, while a non-cdl driver at a tanker client gives True. Reading
        ' clientTanker may trigger the client info query.
        Dim docRoadTestTmp As Boolean = ((n Or x Or t) And cdl Or Not cdl) And Not daOnly And clientTanker
        Dim docMedCardTmp As Boolean = Not daOnly
        Dim docAnnualMVRTmp As Boolean = Not daOnly
        Dim docNRCMETmp As Boolean = Not daOnly
        Dim docMVRReleaseFormTmp As Boolean = Not daOnly
        ' The two DACH items depend on cdl alone.
        Dim docPreEmpDachQueryTmp As Boolean = cdl
        Dim DACHReleaseFormTmp As Boolean = cdl

        ' Each line raises an issue only when the document is required and its flag is False. A
        ' document already on file raises nothing, and no existing issue is closed here when a
        ' document arrives.
        If Not docApplication And docApplicationTmp Then _AddIssue("Document:Application", "(AUTO ISSUE) Document Needed: Application for Employment")
        If Not docEntryLevelTraining And docEntryLevelTrainingTmp Then _AddIssue("Document:Entry Level Training", "(AUTO ISSUE) Document Needed: Entry Level Driver Training")
        If Not docPrevEmployerRequest And docPrevEmployerRequestTmp Then _AddIssue("Document:Prev Employer Requests", "(AUTO ISSUE) Document Needed: Previous Employer Safety Performance History Requests")
        If Not docPreEmployDrugTestResults And docPreEmployDrugTestResultsTmp Then _AddIssue("Document:Pre Employ Drug Test Results", "(AUTO ISSUE) Document Needed: Pre-Employment Drug Test Results")
        If Not docCCF And docCCFTmp Then _AddIssue("Document:CCF", "(AUTO ISSUE) Document Needed: Employer's Copy of Pre-Employment Drug Test Custody & Control Form")
        If Not docComplianceWCDLRequirements And docComplianceWCDLRequirementsTmp Then _AddIssue("Document:Compliance w CDL Requirements", "(AUTO ISSUE) Document Needed: Certificate of Compliance with CDL Requirements.")
        If Not docDAPolicyReceipt And docDAPolicyReceiptTmp Then _AddIssue("Document:D/A Policy Receipt", "(AUTO ISSUE) Document Needed: Drug/Alcohol Testing Policy Receipt.")
        If Not docDAPrevDisclosure And docDAPrevDisclosureTmp Then _AddIssue("Document:D/A Prev Disclosure", "(AUTO ISSUE) Document Needed: Drug/Alcohol Previous Testing Disclosure.")
        If Not docStatementOnDutyHours And docStatementOnDutyHoursTmp Then _AddIssue("Document:Statement On Duty Hours", "(AUTO ISSUE) Document Needed: Driver's Statement of On-Duty Hours")
        If Not docCOV And docCOVTmp Then _AddIssue("Document:COV", "(AUTO ISSUE) Document Needed: Certificate of Violations Form")
        If Not docMVR And docMVRTmp Then _AddIssue("Document:MVR", "(AUTO ISSUE) Document Needed: Original Motor Vehicle Report (MVR)")
        If Not docCopyOfDL And docCopyOfDLTmp Then _AddIssue("Document:Copy of DL", "(AUTO ISSUE) Document Needed: Copy of Driver's License.")
        If Not docRoadTest And docRoadTestTmp Then _AddIssue("Document:Copy of Road Test", "(AUTO ISSUE) Document Needed: Copy of Road Test.")
        If Not docMedCard And docMedCardTmp Then _AddIssue("Document:Med Card", "(AUTO ISSUE) Document Needed: Copy of Medical Card.")
        If Not docAnnualMVR And docAnnualMVRTmp Then _AddIssue("Document:Annual MVR", "(AUTO ISSUE) Document Needed: Annual Motor Vehicle Report (MVR)")
        If Not docNRCME And docNRCMETmp Then _AddIssue("Document:NRCME", "(AUTO ISSUE) Document Needed: NRCME Verification")
        If Not docMVRReleaseForm And docMVRReleaseFormTmp Then _AddIssue("Document:MVR Release Form", "(AUTO ISSUE) Document Needed: MVR Release Form")
        If Not docPreEmpDachQuery And docPreEmpDachQueryTmp Then _AddIssue("Document:Pre Emp DACH Query", "(AUTO ISSUE) Document Needed: Pre-Employment Drug and Alcohol Clearinghouse (DACH) Query")
        If Not DACHReleaseForm And DACHReleaseFormTmp Then _AddIssue("Document:DACH Release Form", "(AUTO ISSUE) Document Needed: DACH Release Form")
        ' This issue does not depend on any document flag; it is raised whenever cdlSuspended is
        ' set and the guard above has passed.
        If cdlSuspended Then _AddIssue("CDL Suspended", "(AUTO ISSUE) Driver's License Suspended and/or Downgraded - Need Proof of Reinstatement")
        ' Raised for a cdl driver at a tanker client who lacks the N endorsement. daOnly is
        ' already False at this point because of the guard.
        If cdl And clientTanker And Not (n Or daOnly) Then _AddIssue("No N Endorsement", "(AUTO ISSUE) Tanker Company With CDL Driver but no N (Tanker) Endorsement")
    End Sub
    ''' <summary>
    ''' Bills the prequalification once per driver. It finds the first task type flagged
    ''' DriverPreQual and, unless this driver already has a task of that type, inserts a closed
    ''' customer contact and one completed task line pointing at the driver. When no task type is
    ''' flagged, it does nothing.
    ''' </summary>
    Private Sub _BillDPQ(modifiedBy As String, modifiedById As Integer)
        Dim dpqItemId As String = ""
        Dim dpqItemName As String = ""
        Dim billedAlready As Boolean

        Using dConn As New SqlClient.SqlConnection(ConnectionString)
            dConn.Open()
            Dim cmd As New SqlClient.SqlCommand("", dConn)

            ' Figure out the billable item
            cmd.CommandText = "SELECT TOP 1 ID,Name FROM ContactTaskType WHERE DriverPreQual=1"
            ' TOP 1 without ORDER BY leaves the choice among several flagged types to the
            ' database.
            Dim dReader As SqlDataReader = cmd.ExecuteReader
            If dReader.Read Then
                dpqItemId = dReader.Item("ID")
                dpqItemName = dReader.Item("Name")
            End If
            dReader.Close()
            ' An empty id means no flagged task type was found. Exit Sub still disposes the
            ' connection through the Using block.
            If dpqItemId.Length = 0 Then Exit Sub

            ' log event if we haven't already done so
            cmd.CommandText = "SELECT COUNT(ID) FROM CustomerContactTask WHERE TaskID=@taskId AND ItemID=@itemId"
            cmd.Parameters.AddWithValue("taskId", dpqItemId)
            cmd.Parameters.AddWithValue("itemId", _id)
            ' Counting on TaskID and ItemID is what prevents double billing, since Update calls
            ' this on every save of a preQual driver.
            billedAlready = cmd.ExecuteScalar > 0
            If Not billedAlready Then
                ' The contact starts and ends now with no travel time and is stored already
                ' Closed. The item name serves as both the short and the full description, and
                ' SELECT @@IDENTITY returns the new contact id on this connection.
                cmd.CommandText = "
                        INSERT INTO CustomerContact (
                            EnteredBy, EnteredDate, ContractID, EditedBy, EditedDate,
                            EmployeeID, StartTime, EndTime, TravelTime,
                            ContactTypeID, ShortDescription, Description,
                            Location,  Status)
                        VALUES (
                            @modifiedBy, GETDATE(), @contractId, @modifiedBy, GETDATE(),
                            @employeeId, GETDATE(), GETDATE(), 0, 
                            5, @dpqItemName, @dpqItemName,
                            '', 'Closed');
                        SELECT @@IDENTITY;"
                With cmd.Parameters
                    .AddWithValue("modifiedBy", modifiedBy)
                    .AddWithValue("contractId", contractID)
                    .AddWithValue("employeeId", modifiedById)
                    .AddWithValue("dpqItemName", dpqItemName)
                End With
                ' contactId stays as the Object returned by ExecuteScalar and is passed straight
                ' on as the next parameter value.
                Dim contactId = cmd.ExecuteScalar

                ' The line has a quantity of 1, Complete set to 1 and a NULL price. ItemID links
                ' it back to this driver, which is what the count check above looks for.
                cmd.CommandText = "
                        INSERT INTO CustomerContactTask (
                            ContactID, TaskID, Qty, Category,
                            ItemDesc, Notes, Complete, Price, ItemID)
                        VALUES (@id2, @dpqItemId, 1, 'Driver', 
                            @itemDesc, '', 1, NULL, @itemId)"
                With cmd.Parameters
                    .AddWithValue("id2", contactId)
                    .AddWithValue("dpqItemId", dpqItemId)
                    ' Here the suffix goes in parentheses, for example "Last, First Middle (Jr)".
                    ' suffix must not be Nothing, because its Length is read.
                    .AddWithValue("itemDesc", lastName & ", " & firstName & " " & middleName & If(suffix.Length > 0, " (" & suffix & ")", ""))
                End With
                cmd.ExecuteNonQuery()
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Lists billable drug and alcohol tests matched by SSN across all contracts, one line per
    ''' test, each ending in a newline. It returns "" when none match, and for an empty or blank
    ''' SSN. The query runs on every read of billableDrugTest.
    ''' </summary>
    Private Function _GetBillableDrugTest() As String
        Dim result As String = ""

        Dim sql As String = "
            SELECT TestDate, ContractID, DriverName
            FROM DrugAlcoholTest
            WHERE Billable=1 AND SSN=@ssn AND SSN<>'' AND SSN<>'   -  -'"
        Using dConn As New SqlConnection(ConnectionString)
            dConn.Open()
            Dim dCmd As New SqlCommand(sql, dConn)
            dCmd.Parameters.AddWithValue("ssn", ssn)
            Dim dReader As SqlDataReader = dCmd.ExecuteReader
            Do While dReader.Read
                ' Each row becomes one line, with the test date in its default string form. For
                ' example, a test on contract 12 gives "D/A Test found on <date> for Contract 12
                ' for Last, First" followed by a newline.
                result &= "D/A Test found on " & dReader.Item("TestDate") & " for Contract " & dReader.Item("ContractID") & " for " & dReader.Item("DriverName") & ControlChars.NewLine
            Loop
        End Using
        Return result
    End Function
    ''' <summary>
    ''' Copies one row of the _New query into the properties, setting the read-only audit and By
    ''' values through their backing fields. Columns read with a direct cast instead of Conversion
    ''' must not be NULL, or the cast throws. These are ID, ContractID, the four name parts, Email,
    ''' SSN, PreEmp, HireDate, Terminated, Suspended, the entered and edited audit values,
    ''' PassportExpire, TWIC and LiveMVR.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        ' Primary key
        _id = dReader.Item("ID")

        ' Foreign key
        contractID = dReader.Item("ContractID")

        ' Data properties - simple
        firstName = dReader.Item("FirstName")
        ' Name parts go in as stored, so any spaces in the columns carry into name and the email
        ' text.
        middleName = dReader.Item("MiddleName")
        lastName = dReader.Item("LastName")
        suffix = dReader.Item("Suffix")
        address1 = Conversion.ToString(dReader.Item("Address1"))
        address2 = Conversion.ToString(dReader.Item("Address2"))
        city = Conversion.ToString(dReader.Item("City"))
        state = Conversion.ToString(dReader.Item("State"))
        zip = Conversion.ToString(dReader.Item("Zip"))
        phone1 = Conversion.ToString(dReader.Item("Phone1"))
        phone2 = Conversion.ToString(dReader.Item("Phone2"))
        phone3 = Conversion.ToString(dReader.Item("Phone3"))
        email = dReader.Item("Email")
        dob = Conversion.ToDate(dReader.Item("DOB"))
        ssn = dReader.Item("SSN")
        passportNo = Conversion.ToString(dReader.Item("PassportNo"))
        passportExpiration = Conversion.ToDate(dReader.Item("PassportExpiration"))
        dlNumber = Conversion.ToString(dReader.Item("DLNumber"))
        dlState = Conversion.ToString(dReader.Item("DLState"))
        dlClass = Conversion.ToString(dReader.Item("DLClass"))
        dlExpire = Conversion.ToDate(dReader.Item("DLExpire"))
        mcExpire = Conversion.ToDate(dReader.Item("MCExpire"))
        mvrExpire = Conversion.ToDate(dReader.Item("MVRExpire"))
        covExpire = Conversion.ToDate(dReader.Item("COVExpire"))
        preEmp = dReader.Item("PreEmp")
        ' hireDate is cast directly, unlike the other dates, which go through Conversion.ToDate.
        hireDate = dReader.Item("HireDate")
        terminated = dReader.Item("Terminated")
        termDate = Conversion.ToDate(dReader.Item("TermDate"))
        terminatedReason = Conversion.ToString(dReader.Item("TerminatedReason"))
        suspended = dReader.Item("Suspended")
        notes = Conversion.ToString(dReader.Item("Notes"))
        ' The audit fields are read-only properties, so they are written through their backing
        ' fields.
        _enteredBy = dReader.Item("EnteredBy")
        _enteredDate = dReader.Item("EnteredDate")
        _editedBy = dReader.Item("EditedBy")
        _editedDate = dReader.Item("EditedDate")
        cdl = Conversion.ToBoolean(dReader.Item("CDL"))
        location = Conversion.ToString(dReader.Item("Location"))
        passportExpire = dReader.Item("PassportExpire")
        twic = dReader.Item("TWIC")
        twicExpiration = Conversion.ToDate(dReader.Item("TWICExpiration"))
        h = Conversion.ToBoolean(dReader.Item("H"))
        t = Conversion.ToBoolean(dReader.Item("T"))
        n = Conversion.ToBoolean(dReader.Item("N"))
        x = Conversion.ToBoolean(dReader.Item("X"))
        p = Conversion.ToBoolean(dReader.Item("P"))
        s = Conversion.ToBoolean(dReader.Item("S"))
        restrictions = Conversion.ToString(dReader.Item("Restrictions"))
        hazmatTrainingExpiration = Conversion.ToDate(dReader.Item("HazmatTrainingExpiration"))
        docApplication = Conversion.ToBoolean(dReader.Item("DocApplication"))
        docEntryLevelTraining = Conversion.ToBoolean(dReader.Item("DocEntryLevelTraining"))
        docPrevEmployerRequest = Conversion.ToBoolean(dReader.Item("DocPrevEmployerRequest"))
        docPreEmployDrugTestResults = Conversion.ToBoolean(dReader.Item("DocPreEmployDrugTestResults"))
        docCCF = Conversion.ToBoolean(dReader.Item("DocCCF"))
        docComplianceWCDLRequirements = Conversion.ToBoolean(dReader.Item("DocComplianceWCDLRequirements"))
        docDAPolicyReceipt = Conversion.ToBoolean(dReader.Item("DocDAPolicyReceipt"))
        docDAPrevDisclosure = Conversion.ToBoolean(dReader.Item("DocDAPrevDisclosure"))
        docStatementOnDutyHours = Conversion.ToBoolean(dReader.Item("DocStatementOnDutyHours"))
        docCOV = Conversion.ToBoolean(dReader.Item("DocCOV"))
        docMVR = Conversion.ToBoolean(dReader.Item("DocMVR"))
        docCopyOfDL = Conversion.ToBoolean(dReader.Item("DocCopyOfDL"))
        docMedCard = Conversion.ToBoolean(dReader.Item("DocMedCard"))
        docAnnualMVR = Conversion.ToBoolean(dReader.Item("DocAnnualMVR"))
        docRoadTest = Conversion.ToBoolean(dReader.Item("DOCRoadTest"))
        hosRequired = Conversion.ToBoolean(dReader.Item("HOSRequired"))
        logRequired = Conversion.ToBoolean(dReader.Item("LogRequired"))
        intraInter = Conversion.ToString(dReader.Item("IntraInter"))
        MCMVRExpire = Conversion.ToDate(dReader.Item("MCMVRExpire"))
        docNRCME = Conversion.ToBoolean(dReader.Item("DocNRCME"))
        applicantOnly = Conversion.ToBoolean(dReader.Item("ApplicantOnly"))
        cdlSuspended = Conversion.ToBoolean(dReader.Item("CDLSuspended"))
        otherDateEnabled = Conversion.ToBoolean(dReader.Item("OtherDateEnabled"))
        otherDateDesc = Conversion.ToString(dReader.Item("OtherDateDesc"))
        otherDate = Conversion.ToDate(dReader.Item("OtherDate"))
        cdlExperience = Conversion.ToDouble(dReader.Item("CDLExperience"))
        within100AirMiles = Conversion.ToBoolean(dReader.Item("Within100AirMiles"))
        docCellPhonePolicy = Conversion.ToBoolean(dReader.Item("DocCellPhonePolicy"))
        docHOSPolicy = Conversion.ToBoolean(dReader.Item("DocHOSPolicy"))
        daOnly = Conversion.ToBoolean(dReader.Item("DAOnly"))
        docMVRReleaseForm = Conversion.ToBoolean(dReader.Item("DocMVRReleaseForm"))
        ' LiveMVR cannot be NULL here because the query wraps it in ISNULL(..., 1).
        liveMVR = dReader.Item("LiveMVR")
        unregulated = Conversion.ToBoolean(dReader.Item("Unregulated"))

        ' Data properties - prequalification
        preQual = Conversion.ToBoolean(dReader.Item("PreQual"))
        ' tanker and profileIds are not set here; _New fills them after this call returns.
        dpqRequestMade = Conversion.ToDate(dReader.Item("DPQRequestMade"))
        dpqMVRCompleted = Conversion.ToBoolean(dReader.Item("DPQMVRCompleted"))
        dpqMVRCompletedDate = Conversion.ToDate(dReader.Item("DPQMVRCompletedDate"))
        _dpqMVRCompletedBy = Conversion.ToString(dReader.Item("DPQMVRCompletedBy"))
        dpqPSPCompleted = Conversion.ToBoolean(dReader.Item("DPQPSPCompleted"))
        dpqPSPCompletedDate = Conversion.ToDate(dReader.Item("DPQPSPCompletedDate"))
        _dpqPSPCompletedBy = Conversion.ToString(dReader.Item("DPQPSPCompletedBy"))
        dpqCriminalBackgroundCheckCompleted = Conversion.ToBoolean(dReader.Item("DPQCriminalBackgroundCheckCompleted"))
        dpqCriminalBackgroundCheckCompletedDate = Conversion.ToDate(dReader.Item("DPQCriminalBackgroundCheckCompletedDate"))
        _dpqCriminalBackgroundCheckCompletedBy = Conversion.ToString(dReader.Item("DPQCriminalBackgroundCheckCompletedBy"))
        dpqDrugTestResultsReceived = Conversion.ToBoolean(dReader.Item("DPQDrugTestResultsReceived"))
        dpqDrugTestResultsReceivedDate = Conversion.ToDate(dReader.Item("DPQDrugTestResultsReceivedDate"))
        _dpqDrugTestResultsReceivedBy = Conversion.ToString(dReader.Item("DPQDrugTestResultsReceivedBy"))
        dpqInitialReviewSent = Conversion.ToBoolean(dReader.Item("DPQInitialReviewSent"))
        dpqInitialReviewSentDate = Conversion.ToDate(dReader.Item("DPQInitialReviewSentDate"))
        _dpqInitialReviewSentBy = Conversion.ToString(dReader.Item("DPQInitialReviewSentBy"))
        dpqShareFile = Conversion.ToBoolean(dReader.Item("DPQShareFile"))
        dpqShareFileDate = Conversion.ToDate(dReader.Item("DPQShareFileDate"))
        _dpqShareFileBy = Conversion.ToString(dReader.Item("DPQShareFileBy"))
        dpqSPH1 = Conversion.ToBoolean(dReader.Item("DPQSPH1"))
        dpqSPHDate1 = Conversion.ToDate(dReader.Item("DPQSPHDate1"))
        _dpqSPHBy1 = Conversion.ToString(dReader.Item("DPQSPHBy1"))
        dpqSPH2 = Conversion.ToBoolean(dReader.Item("DPQSPH2"))
        dpqSPHDate2 = Conversion.ToDate(dReader.Item("DPQSPHDate2"))
        _dpqSPHBy2 = Conversion.ToString(dReader.Item("DPQSPHBy2"))
        dpqSPH3 = Conversion.ToBoolean(dReader.Item("DPQSPH3"))
        dpqSPHDate3 = Conversion.ToDate(dReader.Item("DPQSPHDate3"))
        _dpqSPHBy3 = Conversion.ToString(dReader.Item("DPQSPHBy3"))
        dpqComplete = Conversion.ToBoolean(dReader.Item("DPQComplete"))
        dpqCompleteDate = Conversion.ToDate(dReader.Item("DPQCompleteDate"))
        _dpqCompleteBy = Conversion.ToString(dReader.Item("DPQCompleteBy"))
        dpqNotHired = Conversion.ToBoolean(dReader.Item("DPQNotHired"))
        dpqHired = Conversion.ToBoolean(dReader.Item("DPQHired"))
        dpqHireDate = Conversion.ToDate(dReader.Item("DPQHireDate"))
        dpqNotes = Conversion.ToString(dReader.Item("DPQNotes"))
        dpqComplete_NoEmail = Conversion.ToBoolean(dReader.Item("DPQComplete_NoEmail"))
        dpqPSPCompletedNA = Conversion.ToBoolean(dReader.Item("DPQPSPNA"))
        dpqCriminalBackgroundCheckNA = Conversion.ToBoolean(dReader.Item("DPQBackgroundNA"))
        dpqDrugTestResultsReceivedNA = Conversion.ToBoolean(dReader.Item("DPQTestResultsNA"))
        dpqSPH1NA = Conversion.ToBoolean(dReader.Item("DPQSPH1NA"))
        dpqSPH2NA = Conversion.ToBoolean(dReader.Item("DPQSPH2NA"))
        dpqSPH3NA = Conversion.ToBoolean(dReader.Item("DPQSPH3NA"))
        annualDashExpire = Conversion.ToDate(dReader.Item("annualDashExpire"))
        docPreEmpDachQuery = Conversion.ToBoolean(dReader.Item("docPreEmpDachQuery"))
        DACHReleaseForm = Conversion.ToBoolean(dReader.Item("DACHReleaseForm"))
        dpqDACHStatus = Conversion.ToString(dReader.Item("DPQDACHStatus"))
        dpqDACHDate = Conversion.ToDate(dReader.Item("DPQDACHDate"))
        _dpqDACHBy = Conversion.ToString(dReader.Item("DPQDACHBy"))
    End Sub
    ''' <summary>
    ''' Writes one log entry for each listed field that changed, through EditLogger. Fields not
    ''' listed, such as the name, address, contact and licence number fields, are saved without any
    ''' log entry. Some labels are shared by a stage flag and its date, so entries for the same
    ''' stage carry the same label.
    ''' </summary>
    Private Sub _LogChangesFrom(old As Driver, modifiedBy As String)
        Using eLog As New EditLogger(Me, modifiedBy)
            With eLog
                .LogIfChanged("DOB", old.dob, dob)
                .LogIfChanged("Passport Expires", old.passportExpiration, passportExpiration)
                .LogIfChanged("DL Expire", old.dlExpire, dlExpire)
                .LogIfChanged("MC Expire", old.mcExpire, mcExpire)
                .LogIfChanged("MC MVR Expire", old.MCMVRExpire, MCMVRExpire)
                .LogIfChanged("MVR Expire", old.mvrExpire, mvrExpire)
                .LogIfChanged("COV Expire", old.covExpire, covExpire)
                .LogIfChanged("Hire Date", old.hireDate, hireDate)
                .LogIfChanged("Term Date", old.termDate, termDate)
                .LogIfChanged("Other Date", old.otherDate, otherDate)

                ' The label "Logs Required" belongs to hosRequired, and "Time Sheets Required"
                ' belongs to logRequired.
                .LogIfChanged("Logs Required", old.hosRequired, hosRequired)
                .LogIfChanged("Time Sheets Required", old.logRequired, logRequired)
                .LogIfChanged("CDL", old.cdl, cdl)
                .LogIfChanged("Endorsement H", old.h, h)
                .LogIfChanged("Endorsement T", old.t, t)
                .LogIfChanged("Endorsement N", old.n, n)
                .LogIfChanged("Endorsement X", old.x, x)
                .LogIfChanged("Endorsement P", old.p, p)
                .LogIfChanged("Endorsement S", old.s, s)

                .LogIfChanged("Passport Expire", old.passportExpire, passportExpire)
                ' The "Terminated:" label records changes to the terminatedReason text.
                .LogIfChanged("Terminated:", old.terminatedReason, terminatedReason)
                .LogIfChanged("Suspended:", old.suspended, suspended)
                .LogIfChanged("TWICE Expiration", old.twicExpiration, twicExpiration)

                ' log doc events
                .LogIfChanged("Application", old.docApplication, docApplication)
                .LogIfChanged("Entry Level Driver Training", old.docEntryLevelTraining, docEntryLevelTraining)
                .LogIfChanged("Pre Employ Drug Test Results", old.docPreEmployDrugTestResults, docPreEmployDrugTestResults)
                .LogIfChanged("Employer Copy of CCF", old.docCCF, docCCF)
                .LogIfChanged("Cert of Compliance w/CDL Requirements", old.docComplianceWCDLRequirements, docComplianceWCDLRequirements)
                .LogIfChanged("D/A Policy Receipt", old.docDAPolicyReceipt, docDAPolicyReceipt)
                .LogIfChanged("D/A Previous Disclosure", old.docDAPrevDisclosure, docDAPrevDisclosure)
                .LogIfChanged("Statement On Duty Hours", old.docStatementOnDutyHours, docStatementOnDutyHours)
                .LogIfChanged("Certificate of Violations", old.docCOV, docCOV)
                .LogIfChanged("Original MVR", old.docMVR, docMVR)
                .LogIfChanged("Copy of Drivers License", old.docCopyOfDL, docCopyOfDL)
                .LogIfChanged("Copy of Medical Card", old.docMedCard, docMedCard)
                .LogIfChanged("Annual MVR", old.docAnnualMVR, docAnnualMVR)
                .LogIfChanged("Copy of Road Test", old.docRoadTest, docRoadTest)
                .LogIfChanged("NRCME", old.docNRCME, docNRCME)
                .LogIfChanged("Applicant Only", old.applicantOnly, applicantOnly)
                .LogIfChanged("CDL Suspended", old.cdlSuspended, cdlSuspended)
                .LogIfChanged("Enabled", old.otherDateEnabled, otherDateEnabled)
                .LogIfChanged("MVR Release Form", old.docMVRReleaseForm, docMVRReleaseForm)
                .LogIfChanged("Cell Phone Policy", old.docCellPhonePolicy, docCellPhonePolicy)
                .LogIfChanged("HOS Policy", old.docHOSPolicy, docHOSPolicy)
                .LogIfChanged("LiveMVR", old.liveMVR, liveMVR)

                ' Data properties - prequalification
                .LogIfChanged("PreQual", old.preQual, preQual)
                .LogIfChanged("Motor Vehicle Report (MVR) Completed:", old.dpqMVRCompleted, dpqMVRCompleted)
                .LogIfChanged("Pre-Employment Screening Report (PSP) Completed:", old.dpqPSPCompleted, dpqPSPCompleted)
                .LogIfChanged("Criminal Background Check Completed:", old.dpqCriminalBackgroundCheckCompleted, dpqCriminalBackgroundCheckCompleted)
                .LogIfChanged("Drug Test Results Received:", old.dpqDrugTestResultsReceived, dpqDrugTestResultsReceived)
                .LogIfChanged("Initial Review of Driver Application sent to Client:", old.dpqInitialReviewSent, dpqInitialReviewSent)
                .LogIfChanged("Driver Documents Entered into ShareFile:", old.dpqShareFile, dpqShareFile)
                .LogIfChanged("First Safety Performance History (SPH) Request sent:", old.dpqSPH1, dpqSPH1)
                .LogIfChanged("Second Safety Performance History (SPH) Request sent:", old.dpqSPH2, dpqSPH2)
                .LogIfChanged("Third & Final Safety Performance History (SPH) Request sent:", old.dpqSPH3, dpqSPH3)
                .LogIfChanged("DPQ Process Completed:", old.dpqComplete, dpqComplete)
                .LogIfChanged("DPQ Request Date:", old.dpqRequestMade, dpqRequestMade)
                .LogIfChanged("Motor Vehicle Report (MVR) Completed:", old.dpqMVRCompletedDate, dpqMVRCompletedDate)
                .LogIfChanged("Pre-Employment Screening Report (PSP) Completed:", old.dpqPSPCompletedDate, dpqPSPCompletedDate)
                .LogIfChanged("Criminal Background Check Completed:", old.dpqCriminalBackgroundCheckCompletedDate, dpqCriminalBackgroundCheckCompletedDate)
                .LogIfChanged("Drug Test Results Received:", old.dpqDrugTestResultsReceivedDate, dpqDrugTestResultsReceivedDate)
                .LogIfChanged("Initial Review of Driver Application sent to Client:", old.dpqInitialReviewSentDate, dpqInitialReviewSentDate)
                .LogIfChanged("Driver Documents Entered into ShareFile", old.dpqShareFileDate, dpqShareFileDate)
                .LogIfChanged("First Safety Performance History (SPH) Request sent:", old.dpqSPHDate1, dpqSPHDate1)
                .LogIfChanged("Second Safety Performance History (SPH) Request sent:", old.dpqSPHDate2, dpqSPHDate2)
                .LogIfChanged("Third & Final Safety Performance History (SPH) Request sent:", old.dpqSPHDate3, dpqSPHDate3)
                .LogIfChanged("DPQ Process Completed - Email Client:", old.dpqCompleteDate, dpqCompleteDate)
                .LogIfChanged("DPQ Process Completed - Do Not Email Client:", old.dpqComplete_NoEmail, dpqComplete_NoEmail)

                .LogIfChanged("Pre-Employment Screening Report (PSP) - NA:", old.dpqPSPCompletedNA, dpqPSPCompletedNA)
                .LogIfChanged("Criminal Background Check Completed - NA:", old.dpqCriminalBackgroundCheckNA, dpqCriminalBackgroundCheckNA)
                .LogIfChanged("Drug Test Results Received - NA:", old.dpqDrugTestResultsReceivedNA, dpqDrugTestResultsReceivedNA)
                .LogIfChanged("First Safety Performance History (SPH) Request sent - NA:", old.dpqSPH1NA, dpqSPH1NA)
                .LogIfChanged("Second Safety Performance History (SPH) Request sent - NA:", old.dpqSPH2NA, dpqSPH2NA)
                .LogIfChanged("Third Safety Performance History (SPH) Request sent - NA:", old.dpqSPH3NA, dpqSPH3NA)
                .LogIfChanged("DPQ Notes:", old.dpqNotes, dpqNotes)
                ' Compares the profile list loaded with old against the current list. old always
                ' carries the stored list, because Update loads it fresh.
                .LogIfChanged("Drug Randomizer Profiles", old.profileIds, profileIds)

                ' DACH related
                .LogIfChanged("Annual DACH Expiration", old.annualDashExpire, annualDashExpire)
                ' The annual DACH date is logged from annualDashExpire as it stands, with no
                ' NullDate mapping.
                .LogIfChanged("Pre Emp DACH Query", old.docPreEmpDachQuery, docPreEmpDachQuery)
                .LogIfChanged("DACH Release Form", old.DACHReleaseForm, DACHReleaseForm)
                .LogIfChanged("DPQ DACH Status", old.dpqDACHStatus, dpqDACHStatus)
                .LogIfChanged("DPQ DACH", old.dpqDACHDate, dpqDACHDate)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Reads the driver row with its customer's tanker flag, then the profile map, both on the
    ''' given connection and transaction. A missing driver throws ArgumentOutOfRangeException before
    ''' the profile query runs.
    ''' </summary>
    Private Sub _New(driverId As Integer, connection As SqlConnection, transaction As SqlTransaction)
        ' Left joins keep the driver row even when its contract or customer is missing. In that
        ' case tanker is NULL and goes through Conversion.ToBoolean.
        Dim dCmd As New SqlCommand("
            SELECT c.tanker,

                -- Everything except ImageBlob
                d.ID,d.ContractID,d.FirstName,d.MiddleName,d.LastName,d.Suffix,d.Address1,d.Address2,d.City,d.State,d.Zip,d.Phone1,d.Phone2,
                d.Phone3,d.Email,d.DOB,d.SSN,d.PassportNo,d.PassportExpiration,d.DLNumber,d.DLState,d.DLClass,d.DLExpire,d.MCExpire,d.MVRExpire,
                d.COVExpire,d.PreEmp,d.HireDate,d.Terminated,d.TermDate,d.TerminatedReason,d.Suspended,d.Notes,d.EnteredBy,d.EnteredDate,
                d.EditedBy,d.EditedDate,d.CDL,d.Location,d.PassportExpire,d.TWIC,d.TWICExpiration,d.H,d.T,d.N,d.X,d.P,d.S,d.Restrictions,
                d.HazmatTrainingExpiration,d.DocApplication,d.DocEntryLevelTraining,d.DocPrevEmployerRequest,d.DocPreEmployDrugTestResults,d.DocCCF,
                d.DocComplianceWCDLRequirements,d.DocDAPolicyReceipt,d.DocDAPrevDisclosure,d.DocStatementOnDutyHours,d.DocCOV,d.DocMVR,
                d.DocCopyOfDL,d.DocMedCard,d.DocAnnualMVR,d.DOCRoadTest,d.HOSRequired,d.LogRequired,d.IntraInter,d.MCMVRExpire,d.DocNRCME,
                d.ApplicantOnly,d.CDLSuspended,d.OtherDateEnabled,d.OtherDateDesc,d.OtherDate,d.CDLExperience,d.Within100AirMiles,
                d.DocCellPhonePolicy,d.DocHOSPolicy,d.DAOnly,d.DocMVRReleaseForm,d.Unregulated,
                d.PreQual,d.DPQRequestMade,d.DPQMVRCompleted,d.DPQMVRCompletedDate,d.DPQMVRCompletedBy,d.DPQPSPCompleted,d.DPQPSPCompletedDate,
                d.DPQPSPCompletedBy,d.DPQCriminalBackgroundCheckCompleted,d.DPQCriminalBackgroundCheckCompletedDate,
                d.DPQCriminalBackgroundCheckCompletedBy,d.DPQDrugTestResultsReceived,d.DPQDrugTestResultsReceivedDate,d.DPQDrugTestResultsReceivedBy,
                d.DPQInitialReviewSent,d.DPQInitialReviewSentDate,d.DPQInitialReviewSentBy,d.DPQShareFile,d.DPQShareFileDate,
                d.DPQShareFileBy,d.DPQSPH1,d.DPQSPHDate1,d.DPQSPHBy1,d.DPQSPH2,d.DPQSPHDate2,d.DPQSPHBy2,d.DPQSPH3,d.DPQSPHDate3,d.DPQSPHBy3,
                d.DPQComplete,d.DPQCompleteDate,d.DPQCompleteBy,d.DPQNotHired,d.DPQHired, d.DPQHireDate, ISNULL(d.LiveMVR, 1) LiveMVR,
                d.DPQNotes, d.DPQComplete_NoEmail, d.DPQPSPNA, d.DPQBackgroundNA,d.DPQTestResultsNA, d.DPQSPH1NA, d.DPQSPH2NA, d.DPQSPH3NA,
                d.annualDashExpire, d.docPreEmpDachQuery, d.DACHReleaseForm
                ,d.DPQDACHStatus,d.DPQDACHDate,d.DPQDACHBy
            FROM Driver d LEFT JOIN ServiceContract s ON s.ID = d.ContractID LEFT JOIN Customer c ON c.ID = s.CustomerID
            WHERE d.ID=@driverId", connection, transaction)
        dCmd.Parameters.AddWithValue("@driverId", driverId)

        Using dReader As SqlDataReader = dCmd.ExecuteReader
            ' The first reader is closed by its Using before the second ExecuteReader runs,
            ' because a connection allows one open reader at a time unless multiple active result
            ' sets are enabled.
            If dReader.Read Then
                _Load(dReader)
                tanker = Conversion.ToBoolean(dReader.Item("tanker"))
            Else
                Throw New ArgumentOutOfRangeException("driverId", "Cannot find specified driver.")
            End If
        End Using

        ' Load profileIDs
        dCmd.CommandText = "SELECT profileId FROM DriverProfileMap WHERE driverId=@driverId"
        ' The command and its driverId parameter are reused for the second query. Profile ids are
        ' appended to the list created with the field.
        Using dReader As SqlDataReader = dCmd.ExecuteReader
            Do While dReader.Read
                _profileIds.Add(dReader.Item(0))
            Loop
        End Using
    End Sub
    ''' <summary>
    ''' Writes every field in one batch: an UPDATE by id and, when that affects no row, an INSERT.
    ''' Either branch returns the id, which replaces _id. Then, if a profile list was assigned, the
    ''' profile map is rewritten.
    ''' </summary>
    Private Sub _Save(modifiedBy As String)
        ' @@ROWCOUNT after the UPDATE decides the branch. EnteredDate and EnteredBy are set only
        ' by the INSERT, while both branches stamp EditedBy with modifiedBy and EditedDate with
        ' GETDATE().
        Dim sql As String = "
            UPDATE Driver
            SET ContractID = @ContractID, FirstName = @FirstName, MiddleName = @MiddleName, LastName = @LastName, Suffix = @Suffix,
                Address1 = @Address1, Address2 = @Address2, City = @City, State = @State, Zip = @Zip, Phone1 = @Phone1, Phone2 = @Phone2, Phone3 = @Phone3,
                Email = @Email, DOB = @DOB, SSN = @SSN, PassportNo = @PassportNo, PassportExpiration = @PassportExpiration, DLNumber = @DLNumber, DLState = @DLState,
                DLClass = @DLClass, DLExpire = @DLExpire, MCExpire = @MCExpire, MVRExpire = @MVRExpire, COVExpire = @COVExpire, PreEmp = @PreEmp, HireDate = @HireDate,
                Terminated = @Terminated, TermDate = @TermDate, TerminatedReason = @TerminatedReason, Suspended = @Suspended, Notes = @Notes, CDL = @CDL, Location = @Location,
                PassportExpire = @PassportExpire, TWIC = @TWIC, TWICExpiration = @TWICExpiration, H = @H, T = @T, N = @N, X = @X, P = @P, S = @S,
                Restrictions = @Restrictions, HazmatTrainingExpiration = @HazmatTrainingExpiration, DocApplication = @DocApplication, DocEntryLevelTraining = @DocEntryLevelTraining,
                DocPrevEmployerRequest = @DocPrevEmployerRequest, DocPreEmployDrugTestResults = @DocPreEmployDrugTestResults, DocCCF = @DocCCF,
                DocComplianceWCDLRequirements = @DocComplianceWCDLRequirements, DocDAPolicyReceipt = @DocDAPolicyReceipt, DocDAPrevDisclosure = @DocDAPrevDisclosure,
                DocStatementOnDutyHours = @DocStatementOnDutyHours, DocCOV = @DocCOV, DocMVR = @DocMVR, DocCopyOfDL = @DocCopyOfDL, DocMedCard = @DocMedCard, DocAnnualMVR = @DocAnnualMVR,
                DOCRoadTest = @DOCRoadTest, HOSRequired = @HOSRequired, LogRequired = @LogRequired, IntraInter = @IntraInter, MCMVRExpire = @MCMVRExpire, DocNRCME = @DocNRCME,
                ApplicantOnly = @ApplicantOnly, CDLSuspended = @CDLSuspended, OtherDateEnabled = @OtherDateEnabled, OtherDateDesc = @OtherDateDesc, OtherDate = @OtherDate,
                CDLExperience = @CDLExperience, Within100AirMiles = @Within100AirMiles, DocCellPhonePolicy = @DocCellPhonePolicy, DocHOSPolicy = @DocHOSPolicy, DAOnly = @DAOnly,
                DocMVRReleaseForm = @DocMVRReleaseForm,
                EditedBy=@modifiedBy, EditedDate=GETDATE()
                ,LiveMVR=@LiveMVR, Unregulated = @Unregulated, PreQual = @PreQual, DPQRequestMade = @DPQRequestMade, DPQMVRCompleted = @DPQMVRCompleted,
                DPQMVRCompletedDate = @DPQMVRCompletedDate, DPQMVRCompletedBy = @DPQMVRCompletedBy, DPQPSPCompleted = @DPQPSPCompleted, DPQPSPCompletedDate = @DPQPSPCompletedDate,
                DPQPSPCompletedBy = @DPQPSPCompletedBy, DPQCriminalBackgroundCheckCompleted = @DPQCriminalBackgroundCheckCompleted,
                DPQCriminalBackgroundCheckCompletedDate = @DPQCriminalBackgroundCheckCompletedDate, DPQCriminalBackgroundCheckCompletedBy = @DPQCriminalBackgroundCheckCompletedBy,
                DPQDrugTestResultsReceived = @DPQDrugTestResultsReceived, DPQDrugTestResultsReceivedDate = @DPQDrugTestResultsReceivedDate,
                DPQDrugTestResultsReceivedBy = @DPQDrugTestResultsReceivedBy, DPQInitialReviewSent = @DPQInitialReviewSent, DPQInitialReviewSentDate = @DPQInitialReviewSentDate,
                DPQInitialReviewSentBy = @DPQInitialReviewSentBy, DPQShareFile = @DPQShareFile, DPQShareFileDate = @DPQShareFileDate, DPQShareFileBy = @DPQShareFileBy,
                DPQSPH1 = @DPQSPH1, DPQSPHDate1 = @DPQSPHDate1, DPQSPHBy1 = @DPQSPHBy1, DPQSPH2 = @DPQSPH2, DPQSPHDate2 = @DPQSPHDate2, DPQSPHBy2 = @DPQSPHBy2, DPQSPH3 = @DPQSPH3,
                DPQSPHDate3 = @DPQSPHDate3, DPQSPHBy3 = @DPQSPHBy3, DPQComplete = @DPQComplete, DPQCompleteDate = @DPQCompleteDate, DPQCompleteBy = @DPQCompleteBy, DPQNotHired = @DPQNotHired,
                DPQHired = @DPQHired, DPQHireDate = @DPQHireDate,
                DPQNotes=@dpqNotes, DPQComplete_NoEmail=@dpqComplete_NoEmail, DPQPSPNA=@dpqPspNa, DPQBackgroundNA=@dpqBackgroundNa, DPQTestResultsNA=@dpqTestResultsNa,
                DPQSPH1NA=@dpqSph1Na, DPQSPH2NA=@dpqSph2Na, DPQSPH3NA=@dpqSph3Na,
                annualDashExpire=@annualDashExpire, docPreEmpDachQuery=@docPreEmpDachQuery, DACHReleaseForm=@DACHReleaseForm
                ,DPQDACHStatus=@DPQDACHStatus,DPQDACHDate=@DPQDACHDate,DPQDACHBy=@DPQDACHBy
            WHERE ID=@driverId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @driverId;
            END

            ELSE BEGIN
                INSERT INTO Driver (ContractID, FirstName, MiddleName, LastName, Suffix, Address1, Address2, City, State, Zip, Phone1, Phone2, Phone3, Email, DOB, SSN, PassportNo, PassportExpiration,
                    DLNumber, DLState, DLClass, DLExpire, MCExpire, MVRExpire, COVExpire, PreEmp, HireDate, Terminated, TermDate, TerminatedReason, Suspended, Notes, CDL, Location,
                    PassportExpire, TWIC, TWICExpiration, H, T, N, X, P, S, Restrictions, HazmatTrainingExpiration, DocApplication, DocEntryLevelTraining, DocPrevEmployerRequest,
                    DocPreEmployDrugTestResults, DocCCF, DocComplianceWCDLRequirements, DocDAPolicyReceipt, DocDAPrevDisclosure, DocStatementOnDutyHours, DocCOV, DocMVR, DocCopyOfDL,
                    DocMedCard, DocAnnualMVR, DOCRoadTest, HOSRequired, LogRequired, IntraInter, MCMVRExpire, DocNRCME, ApplicantOnly, CDLSuspended, OtherDateEnabled, OtherDateDesc, OtherDate,
                    CDLExperience, Within100AirMiles, DocCellPhonePolicy, DocHOSPolicy, DAOnly, DocMVRReleaseForm,
                    LiveMVR, Unregulated, PreQual, DPQRequestMade, DPQMVRCompleted, DPQMVRCompletedDate, DPQMVRCompletedBy, DPQPSPCompleted, DPQPSPCompletedDate, DPQPSPCompletedBy,
                    DPQCriminalBackgroundCheckCompleted, DPQCriminalBackgroundCheckCompletedDate, DPQCriminalBackgroundCheckCompletedBy,
                    DPQDrugTestResultsReceived, DPQDrugTestResultsReceivedDate, DPQDrugTestResultsReceivedBy, DPQInitialReviewSent, DPQInitialReviewSentDate, DPQInitialReviewSentBy,
                    DPQShareFile, DPQShareFileDate, DPQShareFileBy, DPQSPH1, DPQSPHDate1, DPQSPHBy1, DPQSPH2, DPQSPHDate2, DPQSPHBy2, DPQSPH3, DPQSPHDate3, DPQSPHBy3,
                    DPQComplete, DPQCompleteDate, DPQCompleteBy, DPQNotHired, DPQHired, DPQHireDate,
                    EnteredDate, EnteredBy, EditedDate, EditedBy,
                    DPQNotes, DPQComplete_NoEmail, DPQPSPNA, DPQBackgroundNA, DPQTestResultsNA, DPQSPH1NA, DPQSPH2NA, DPQSPH3NA,
                    annualDashExpire, docPreEmpDachQuery, DACHReleaseForm,DPQDACHStatus,DPQDACHDate,DPQDACHBy)
                VALUES (
                    @ContractID, @FirstName, @MiddleName, @LastName, @Suffix, @Address1, @Address2, @City, @State, @Zip, @Phone1, @Phone2, @Phone3, @Email, @DOB, @SSN,
                    @PassportNo, @PassportExpiration, @DLNumber, @DLState, @DLClass, @DLExpire, @MCExpire, @MVRExpire, @COVExpire, @PreEmp, @HireDate, @Terminated, @TermDate, @TerminatedReason,
                    @Suspended, @Notes, @CDL, @Location, @PassportExpire, @TWIC, @TWICExpiration, @H, @T, @N, @X, @P, @S, @Restrictions, @HazmatTrainingExpiration, @DocApplication,
                    @DocEntryLevelTraining, @DocPrevEmployerRequest, @DocPreEmployDrugTestResults, @DocCCF, @DocComplianceWCDLRequirements, @DocDAPolicyReceipt, @DocDAPrevDisclosure,
                    @DocStatementOnDutyHours, @DocCOV, @DocMVR, @DocCopyOfDL, @DocMedCard, @DocAnnualMVR, @DOCRoadTest, @HOSRequired, @LogRequired, @IntraInter, @MCMVRExpire, @DocNRCME,
                    @ApplicantOnly, @CDLSuspended, @OtherDateEnabled, @OtherDateDesc, @OtherDate, @CDLExperience, @Within100AirMiles, @DocCellPhonePolicy, @DocHOSPolicy, 
                    @DAOnly, @DocMVRReleaseForm,
                    @LiveMVR, @Unregulated, @PreQual, @DPQRequestMade, @DPQMVRCompleted, @DPQMVRCompletedDate, @DPQMVRCompletedBy, @DPQPSPCompleted, @DPQPSPCompletedDate, @DPQPSPCompletedBy,
                    @DPQCriminalBackgroundCheckCompleted, @DPQCriminalBackgroundCheckCompletedDate, @DPQCriminalBackgroundCheckCompletedBy, @DPQDrugTestResultsReceived,
                    @DPQDrugTestResultsReceivedDate, @DPQDrugTestResultsReceivedBy, @DPQInitialReviewSent, @DPQInitialReviewSentDate, @DPQInitialReviewSentBy, @DPQShareFile, @DPQShareFileDate,
                    @DPQShareFileBy, @DPQSPH1, @DPQSPHDate1, @DPQSPHBy1, @DPQSPH2, @DPQSPHDate2, @DPQSPHBy2, @DPQSPH3, @DPQSPHDate3, @DPQSPHBy3, @DPQComplete, @DPQCompleteDate, @DPQCompleteBy,
                    @DPQNotHired, @DPQHired, @DPQHireDate,
                    GETDATE(), @modifiedBy, GETDATE(), @modifiedBy,
                    @dpqNotes, @dpqComplete_NoEmail, @dpqPspNa, @dpqBackgroundNa, @dpqTestResultsNa, @dpqSph1Na, @dpqSph2Na, @dpqSph3Na,
                    @annualDashExpire, @docPreEmpDachQuery, @DACHReleaseForm,@DPQDACHStatus,@DPQDACHDate,@DPQDACHBy);
                SELECT @@IDENTITY;
            END
            "

        Using dConn As New SqlClient.SqlConnection(ConnectionString)
            dConn.Open()
            Dim dCmd As New SqlClient.SqlCommand(sql, dConn)
            With dCmd.Parameters
                ' Excluding id and editedDate properties. We don't want a modifiedDate but we do need an id.
                .AddWithValue("modifiedBy", modifiedBy)
                ' driverId is 0 for a new driver, which sends the batch to its INSERT branch.
                .AddWithValue("driverId", _id)
                .AddWithValue("ContractID", contractID)
                .AddWithValue("FirstName", firstName)
                .AddWithValue("MiddleName", middleName)
                .AddWithValue("LastName", lastName)
                .AddWithValue("Suffix", suffix)
                .AddWithValue("Address1", address1)
                .AddWithValue("Address2", address2)
                .AddWithValue("City", city)
                .AddWithValue("State", state)
                .AddWithValue("Zip", zip)
                .AddWithValue("Phone1", phone1)
                .AddWithValue("Phone2", phone2)
                .AddWithValue("Phone3", phone3)
                .AddWithValue("Email", email)
                .AddWithValue("DOB", dob)
                .AddWithValue("SSN", ssn)
                .AddWithValue("PassportNo", passportNo)
                .AddWithValue("PassportExpiration", passportExpiration)
                .AddWithValue("DLNumber", dlNumber)
                .AddWithValue("DLState", dlState)
                .AddWithValue("DLClass", dlClass)
                .AddWithValue("DLExpire", dlExpire)
                .AddWithValue("MCExpire", mcExpire)
                .AddWithValue("MVRExpire", mvrExpire)
                .AddWithValue("COVExpire", covExpire)
                .AddWithValue("PreEmp", preEmp)
                .AddWithValue("HireDate", hireDate)
                .AddWithValue("Terminated", terminated)
                .AddWithValue("TermDate", termDate)
                .AddWithValue("TerminatedReason", terminatedReason)
                .AddWithValue("Suspended", suspended)
                .AddWithValue("Notes", notes)
                .AddWithValue("CDL", cdl)
                .AddWithValue("Location", location)
                .AddWithValue("PassportExpire", passportExpire)
                .AddWithValue("TWIC", twic)
                .AddWithValue("TWICExpiration", twicExpiration)
                .AddWithValue("H", h)
                .AddWithValue("T", t)
                .AddWithValue("N", n)
                .AddWithValue("X", x)
                .AddWithValue("P", p)
                .AddWithValue("S", s)
                .AddWithValue("Restrictions", restrictions)
                .AddWithValue("HazmatTrainingExpiration", hazmatTrainingExpiration)
                .AddWithValue("DocApplication", docApplication)
                .AddWithValue("DocEntryLevelTraining", docEntryLevelTraining)
                .AddWithValue("DocPrevEmployerRequest", docPrevEmployerRequest)
                .AddWithValue("DocPreEmployDrugTestResults", docPreEmployDrugTestResults)
                .AddWithValue("DocCCF", docCCF)
                .AddWithValue("DocComplianceWCDLRequirements", docComplianceWCDLRequirements)
                .AddWithValue("DocDAPolicyReceipt", docDAPolicyReceipt)
                .AddWithValue("DocDAPrevDisclosure", docDAPrevDisclosure)
                .AddWithValue("DocStatementOnDutyHours", docStatementOnDutyHours)
                .AddWithValue("DocCOV", docCOV)
                .AddWithValue("DocMVR", docMVR)
                .AddWithValue("DocCopyOfDL", docCopyOfDL)
                .AddWithValue("DocMedCard", docMedCard)
                .AddWithValue("DocAnnualMVR", docAnnualMVR)
                .AddWithValue("DOCRoadTest", docRoadTest)
                .AddWithValue("HOSRequired", hosRequired)
                .AddWithValue("LogRequired", logRequired)
                .AddWithValue("IntraInter", intraInter)
                .AddWithValue("MCMVRExpire", MCMVRExpire)
                .AddWithValue("DocNRCME", docNRCME)
                .AddWithValue("ApplicantOnly", applicantOnly)
                .AddWithValue("CDLSuspended", cdlSuspended)
                .AddWithValue("OtherDateEnabled", otherDateEnabled)
                .AddWithValue("OtherDateDesc", otherDateDesc)
                .AddWithValue("OtherDate", otherDate)
                ' A NaN value is stored as NULL; any other value goes through as the number.
                .AddWithValue("CDLExperience", If(Double.IsNaN(cdlExperience), DBNull.Value, cdlExperience))
                .AddWithValue("Unregulated", unregulated)
                .AddWithValue("DocMVRReleaseForm", docMVRReleaseForm)
                .AddWithValue("Within100AirMiles", within100AirMiles)
                .AddWithValue("DocCellPhonePolicy", docCellPhonePolicy)
                .AddWithValue("DocHOSPolicy", docHOSPolicy)
                .AddWithValue("DAOnly", daOnly)
                .AddWithValue("PreQual", preQual)
                .AddWithValue("DPQRequestMade", dpqRequestMade)
                .AddWithValue("DPQMVRCompleted", dpqMVRCompleted)
                ' Stage dates equal to NullDate and By stamps that are Nothing are stored as NULL.
                ' Those are exactly the values _UpdateMetadata sets when a stage is unchecked.
                .AddWithValue("DPQMVRCompletedDate", If(dpqMVRCompletedDate = NullDate, DBNull.Value, CObj(dpqMVRCompletedDate)))
                .AddWithValue("DPQMVRCompletedBy", If(dpqMVRCompletedBy Is Nothing, DBNull.Value, CObj(dpqMVRCompletedBy)))
                .AddWithValue("DPQPSPCompleted", dpqPSPCompleted)
                .AddWithValue("DPQPSPCompletedDate", If(dpqPSPCompletedDate = NullDate, DBNull.Value, CObj(dpqPSPCompletedDate)))
                .AddWithValue("DPQPSPCompletedBy", If(dpqPSPCompletedBy Is Nothing, DBNull.Value, CObj(dpqPSPCompletedBy)))
                .AddWithValue("DPQCriminalBackgroundCheckCompleted", dpqCriminalBackgroundCheckCompleted)
                .AddWithValue("DPQCriminalBackgroundCheckCompletedDate", If(dpqCriminalBackgroundCheckCompletedDate = NullDate, DBNull.Value, CObj(dpqCriminalBackgroundCheckCompletedDate)))
                .AddWithValue("DPQCriminalBackgroundCheckCompletedBy", If(dpqCriminalBackgroundCheckCompletedBy Is Nothing, DBNull.Value, CObj(dpqCriminalBackgroundCheckCompletedBy)))
                .AddWithValue("DPQDrugTestResultsReceived", dpqDrugTestResultsReceived)
                .AddWithValue("DPQDrugTestResultsReceivedDate", If(dpqDrugTestResultsReceivedDate = NullDate, DBNull.Value, CObj(dpqDrugTestResultsReceivedDate)))
                .AddWithValue("DPQDrugTestResultsReceivedBy", If(dpqDrugTestResultsReceivedBy Is Nothing, DBNull.Value, CObj(dpqDrugTestResultsReceivedBy)))
                .AddWithValue("DPQInitialReviewSent", dpqInitialReviewSent)
                .AddWithValue("DPQInitialReviewSentDate", If(dpqInitialReviewSentDate = NullDate, DBNull.Value, CObj(dpqInitialReviewSentDate)))
                .AddWithValue("DPQInitialReviewSentBy", If(dpqInitialReviewSentBy Is Nothing, DBNull.Value, CObj(dpqInitialReviewSentBy)))
                .AddWithValue("DPQShareFile", dpqShareFile)
                .AddWithValue("DPQShareFileDate", If(dpqShareFileDate = NullDate, DBNull.Value, CObj(dpqShareFileDate)))
                .AddWithValue("DPQShareFileBy", If(dpqShareFileBy Is Nothing, DBNull.Value, CObj(dpqShareFileBy)))
                .AddWithValue("DPQSPH1", dpqSPH1)
                .AddWithValue("DPQSPHDate1", If(dpqSPHDate1 = NullDate, DBNull.Value, CObj(dpqSPHDate1)))
                .AddWithValue("DPQSPHBy1", If(dpqSPHBy1 Is Nothing, DBNull.Value, CObj(dpqSPHBy1)))
                .AddWithValue("DPQSPH2", dpqSPH2)
                .AddWithValue("DPQSPHDate2", If(dpqSPHDate2 = NullDate, DBNull.Value, CObj(dpqSPHDate2)))
                .AddWithValue("DPQSPHBy2", If(dpqSPHBy2 Is Nothing, DBNull.Value, CObj(dpqSPHBy2)))
                .AddWithValue("DPQSPH3", dpqSPH3)
                .AddWithValue("DPQSPHDate3", If(dpqSPHDate3 = NullDate, DBNull.Value, CObj(dpqSPHDate3)))
                .AddWithValue("DPQSPHBy3", If(dpqSPHBy3 Is Nothing, DBNull.Value, CObj(dpqSPHBy3)))
                .AddWithValue("DPQComplete", dpqComplete)
                .AddWithValue("DPQCompleteDate", If(dpqCompleteDate = NullDate, DBNull.Value, CObj(dpqCompleteDate)))
                .AddWithValue("DPQCompleteBy", If(dpqCompleteBy Is Nothing, DBNull.Value, CObj(dpqCompleteBy)))
                .AddWithValue("DPQNotHired", dpqNotHired)
                .AddWithValue("DPQHired", dpqHired)
                ' dpqHireDate, dpqRequestMade and the non-prequalification dates are passed as
                ' they stand, without the NullDate-to-NULL mapping.
                .AddWithValue("DPQHireDate", dpqHireDate)
                .AddWithValue("LiveMVR", liveMVR)
                .AddWithValue("dpqNotes", dpqNotes)
                .AddWithValue("dpqComplete_NoEmail", dpqComplete_NoEmail)
                .AddWithValue("dpqPspNa", dpqPSPCompletedNA)
                .AddWithValue("dpqBackgroundNa", dpqCriminalBackgroundCheckNA)
                .AddWithValue("dpqTestResultsNa", dpqDrugTestResultsReceivedNA)
                .AddWithValue("dpqSph1Na", dpqSPH1NA)
                .AddWithValue("dpqSph2Na", dpqSPH2NA)
                .AddWithValue("dpqSph3Na", dpqSPH3NA)
                .AddWithValue("annualDashExpire", If(annualDashExpire = NullDate, DBNull.Value, CObj(annualDashExpire)))
                .AddWithValue("docPreEmpDachQuery", docPreEmpDachQuery)
                .AddWithValue("DACHReleaseForm", DACHReleaseForm)
                .AddWithValue("DPQDACHStatus", dpqDACHStatus)
                .AddWithValue("DPQDACHDate", If(dpqDACHDate = NullDate, DBNull.Value, CObj(dpqDACHDate)))
                .AddWithValue("DPQDACHBy", If(dpqDACHBy Is Nothing, DBNull.Value, CObj(dpqDACHBy)))
            End With
            ' ExecuteScalar returns either @driverId or @@IDENTITY. The result is converted to
            ' Integer and becomes the id used by everything that follows the save.
            _id = dCmd.ExecuteScalar()

            ' save profile ids
            If _profileIdsEdited Then
                ' The map is replaced wholesale: every row for the driver is deleted, then one row
                ' is inserted per list entry. The driverId parameter is set again because an
                ' insert has just changed _id from 0.
                dCmd.CommandText = "DELETE FROM DriverProfileMap WHERE driverId=@driverId"
                dCmd.Parameters("driverId").Value = _id
                dCmd.ExecuteNonQuery()

                dCmd.CommandText = "INSERT INTO DriverProfileMap (driverId,profileId) VALUES (@driverId,@profileId)"
                ' The parameter is added once and its value changes on each pass of the loop. An
                ' empty list leaves the driver with no profile rows.
                dCmd.Parameters.Add("profileId", SqlDbType.BigInt)
                For Each pid In _profileIds
                    dCmd.Parameters("profileId").Value = pid
                    dCmd.ExecuteNonQuery()
                Next
            End If

        End Using
    End Sub
    ''' <summary>
    ''' Builds the DPQ completion email to the contract's application submission address, replacing
    ''' #DRIVERNAME#, #SSN#, #DOB# and #DL# in the body.
    ''' </summary>
    Private Sub _SendEmail()
        Dim cSet As CompanySettings = CompanySettings.LoadCached

        Dim eSent As AutomationServer_EmailsSent
        eSent = New AutomationServer_EmailsSent
        eSent.EmailFromId = cSet.dpqCompleteEmailFromId
        eSent.EmailTo = ServiceContract.GetApplicationSubmissionEmailForId(contractID)
        eSent.EmailSubject = cSet.dpqCompleteEmailSubject
        ' Apostrophes are removed after the replacements, so they are dropped from driver names
        ' and from the rest of the body alike. The DOB placeholder takes the date's default string
        ' form.
        eSent.EmailBody = cSet.dpqCompleteEmailBody.Replace("#DRIVERNAME#", lastName & ", " & firstName & " " & middleName & " " & suffix).Replace("#SSN#", ssn).Replace("#DOB#", dob).Replace("#DL#", dlNumber).Replace("'", "")
        ' Unlike the transfer email in Move, this record is created without any connection or
        ' transaction from the caller.
        eSent.Create()
    End Sub
    ''' <summary>
    ''' Keeps the read-only By stamps in step with the stage flags before _Save writes them. An
    ''' unchecked stage has its date and stamp cleared. A checked stage gets a fresh stamp only when
    ''' the driver is new or its flags changed since old, so saving again leaves the existing stamp
    ''' alone. The stage dates themselves are never set here when a stage is checked.
    ''' </summary>
    Private Sub _UpdateMetadata(old As Driver, modifiedBy As String)
        ' isNew is taken from _id before _Save runs, so Create sees True and Update sees False.
        Dim isNew As Boolean = (_id = 0)

        ' Calculate metadata for prequalification
        If Not dpqMVRCompleted Then
            dpqMVRCompletedDate = NullDate
            _dpqMVRCompletedBy = Nothing
        ElseIf isNew OrElse Not old.dpqMVRCompleted Then
            ' The stamp is the user and the current local time joined by " - ", for example "admin
            ' - " followed by Now in its default string form. OrElse keeps old from being read
            ' when isNew is True, which is what lets Create pass Nothing.
            _dpqMVRCompletedBy = modifiedBy & " - " & Now()
        End If
        ' Either flag keeps the stage active, so a stage marked NA keeps its date and gets a stamp
        ' just as a completed one does.
        If Not (dpqPSPCompleted Or dpqPSPCompletedNA) Then
            dpqPSPCompletedDate = NullDate
            _dpqPSPCompletedBy = Nothing
        ElseIf isNew OrElse (Not old.dpqPSPCompleted = dpqPSPCompleted Or Not old.dpqPSPCompletedNA = dpqPSPCompletedNA) Then
            ' Switching between Completed and NA also restamps, because a change in either flag
            ' counts. For example, Completed True with NA False becoming Completed False with NA
            ' True gives a new stamp.
            _dpqPSPCompletedBy = modifiedBy & " - " & Now()
        End If
        If Not (dpqCriminalBackgroundCheckCompleted Or dpqCriminalBackgroundCheckNA) Then
            dpqCriminalBackgroundCheckCompletedDate = NullDate
            _dpqCriminalBackgroundCheckCompletedBy = Nothing
        ElseIf isNew OrElse (Not old.dpqCriminalBackgroundCheckCompleted = dpqCriminalBackgroundCheckCompleted Or Not old.dpqCriminalBackgroundCheckNA = dpqCriminalBackgroundCheckNA) Then
            _dpqCriminalBackgroundCheckCompletedBy = modifiedBy & " - " & Now()
        End If
        If Not (dpqDrugTestResultsReceived Or dpqDrugTestResultsReceivedNA) Then
            dpqDrugTestResultsReceivedDate = NullDate
            _dpqDrugTestResultsReceivedBy = Nothing
        ElseIf isNew OrElse (Not old.dpqDrugTestResultsReceived = dpqDrugTestResultsReceived Or Not old.dpqDrugTestResultsReceivedNA = dpqDrugTestResultsReceivedNA) Then
            _dpqDrugTestResultsReceivedBy = modifiedBy & " - " & Now()
        End If
        If Not dpqInitialReviewSent Then
            dpqInitialReviewSentDate = NullDate
            _dpqInitialReviewSentBy = Nothing
        ElseIf isNew OrElse Not old.dpqInitialReviewSent Then
            _dpqInitialReviewSentBy = modifiedBy & " - " & Now()
        End If
        If Not dpqShareFile Then
            dpqShareFileDate = NullDate
            _dpqShareFileBy = Nothing
        ElseIf isNew OrElse Not old.dpqShareFile Then
            _dpqShareFileBy = modifiedBy & " - " & Now()
        End If
        If Not (dpqSPH1 Or dpqSPH1NA) Then
            dpqSPHDate1 = NullDate
            _dpqSPHBy1 = Nothing
        ElseIf isNew OrElse (Not old.dpqSPH1 = dpqSPH1 Or Not old.dpqSPH1NA = dpqSPH1NA) Then
            _dpqSPHBy1 = modifiedBy & " - " & Now()
        End If
        If Not (dpqSPH2 Or dpqSPH2NA) Then
            dpqSPHDate2 = NullDate
            _dpqSPHBy2 = Nothing
        ElseIf isNew OrElse (Not old.dpqSPH2 = dpqSPH2 Or Not old.dpqSPH2NA = dpqSPH2NA) Then
            _dpqSPHBy2 = modifiedBy & " - " & Now()
        End If
        If Not (dpqSPH3 Or dpqSPH3NA) Then
            dpqSPHDate3 = NullDate
            _dpqSPHBy3 = Nothing
        ElseIf isNew OrElse (Not old.dpqSPH3 = dpqSPH3 Or Not old.dpqSPH3NA = dpqSPH3NA) Then
            _dpqSPHBy3 = modifiedBy & " - " & Now()
        End If
        ' Either completion flag keeps the date and stamp; clearing both removes them.
        If Not (dpqComplete Or dpqComplete_NoEmail) Then
            dpqCompleteDate = NullDate
            _dpqCompleteBy = Nothing
        ElseIf isNew OrElse (Not old.dpqComplete = dpqComplete Or Not old.dpqComplete_NoEmail = dpqComplete_NoEmail) Then
            _dpqCompleteBy = modifiedBy & " - " & Now()
        End If
        ' DACH uses the status text instead of a flag: an empty status clears the date and stamp,
        ' and any other change of text restamps.
        If dpqDACHStatus = "" Then
            dpqDACHDate = NullDate
            _dpqDACHBy = Nothing
        ElseIf isNew OrElse old.dpqDACHStatus <> dpqDACHStatus Then
            _dpqDACHBy = modifiedBy & " - " & Now()
        End If
    End Sub

    ' Late Loading of client info
    Private _hasLoadedClientInfo As Boolean
    ''' <summary>
    ''' These cached client values are valid only once _hasLoadedClientInfo is True.
    ''' </summary>
    Private _clientHazmat As Boolean
    Private _clientTanker As Boolean
    Private _clientPassenger As Boolean
    Private _customerName As String
    Private _clientNewDriverEmail As String
    Private _clientNewDriverEmailName As String

    ''' <summary>
    ''' Reads the customer flags, the customer name and the contract's new-driver email settings for
    ''' the current contractID in one query. The loaded flag is set only after every read succeeds,
    ''' so a load that throws is tried again on the next read.
    ''' </summary>
    Private Sub _LoadClientInfo()
        Using dConn As New SqlConnection(ConnectionString)
            dConn.Open()
            Dim dCmd As New SqlClient.SqlCommand("SELECT c.Hasmat,c.Tanker,c.PassengerCarrier, c.Name, sc.emailNewDriverEmail, sc.emailNewDriverName
                FROM ServiceContract sc LEFT JOIN Customer c ON c.ID=sc.CustomerID
                WHERE sc.ID=@contractId", dConn)
            dCmd.Parameters.AddWithValue("contractId", contractID)
            Using dReader As SqlDataReader = dCmd.ExecuteReader
                ' Read is not checked, so the contract row must exist. The first four values are
                ' cast directly and must not be NULL, while the two email values go through
                ' Conversion.ToString.
                dReader.Read()
                _clientHazmat = dReader.Item(0)
                _clientTanker = dReader.Item(1)
                _clientPassenger = dReader.Item(2)
                _customerName = dReader.Item(3)
                _clientNewDriverEmail = Conversion.ToString(dReader.Item(4))
                _clientNewDriverEmailName = Conversion.ToString(dReader.Item(5))
            End Using
        End Using
        _hasLoadedClientInfo = True
    End Sub
    ''' <summary>
    ''' Builds the new-driver notice to the contract's configured address, replacing #CONTRACTID#,
    ''' #CUSTOMERNAME#, #DRIVERID# and #DRIVERNAME# in both subject and body. It reads id, so it
    ''' must run after _Save, and reading the client email may load the client info.
    ''' </summary>
    Private Sub _SendCreationEmail()
        Dim cSet As CompanySettings = CompanySettings.LoadCached

        Dim eSent As AutomationServer_EmailsSent
        eSent = New AutomationServer_EmailsSent
        eSent.EmailFromId = cSet.emailNewDriverFromId
        eSent.EmailTo = clientNewDriverEmail
        ' The subject gets the same replacements and apostrophe removal as the body.
        eSent.EmailSubject = cSet.emailNewDriverSubject.Replace("#CONTRACTID#", contractID).Replace("#CUSTOMERNAME#", customerName).Replace("#DRIVERID#", id).Replace("#DRIVERNAME#", lastName & ", " & firstName & " " & middleName & " " & suffix).Replace("'", "")
        eSent.KeepSubject = True
        eSent.EmailBody = cSet.emailNewDriverBody.Replace("#CONTRACTID#", contractID).Replace("#CUSTOMERNAME#", customerName).Replace("#DRIVERID#", id).Replace("#DRIVERNAME#", lastName & ", " & firstName & " " & middleName & " " & suffix).Replace("'", "")
        eSent.Create()
    End Sub

    ' Drug randomizer profiles
    Private _profileIds As New List(Of Integer)
    ''' <summary>
    ''' Only the profileIds setter sets this flag; _Save checks it before rewriting the profile map.
    ''' </summary>
    Private _profileIdsEdited As Boolean = False

End Class
