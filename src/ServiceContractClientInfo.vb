' Holds the editable client details of one service contract and saves them to the ServiceContract
' row and its customer's MC and DOT numbers. Update first compares the stored manager and status
' with this object's values and, if either differs, queues one notification email, then writes the
' contract row and the customer row. All of these steps run on one connection and transaction, so
' the queued email and the writes commit or roll back together. Commodities hauled are saved only
' through their own method, and the customer object is loaded lazily from customerID.
Imports System.ComponentModel
Imports System.Text

Public Class ServiceContractClientInfo
    ''' <summary>
    ''' Raises a shared event, so any listener hears updates from every instance, not from one
    ''' contract.
    ''' </summary>
    Public Class DataEventing
        Public Shared Event Update(id As Integer, name As String, isActive As Boolean)
        ''' <summary>
        ''' The name passed to listeners gets the id appended: id 12 and name "X" arrive as "X -
        ''' 12".
        ''' </summary>
        Friend Shared Sub RaiseUpdateEvent(id As Integer, name As String, isActive As Boolean)
            RaiseEvent Update(id, name & " - " & id, isActive)
        End Sub
    End Class

    Protected _id As Integer = 0
    ''' <summary>
    ''' The customer is cached by the customer property, so this setter is the point where the cache
    ''' is kept in step with the id.
    ''' </summary>
    Public Property customerID As Integer
        Get
            Return _customerId
        End Get
        Set(ByVal value As Integer)
            ' Only a real change drops the cache. Setting 5 when the id is already 5 keeps the
            ' loaded customer, while setting 7 clears it so the next read loads customer 7.
            If value <> _customerId Then
                _customerId = value
                _customer = Nothing
            End If
        End Set
    End Property
    Private _customerId As Integer
    Public Property SafetyRating As String
    Public Property dbaName As String = ""

    Public Property ContractId As Integer = 0

    Private _enteredDate As DateTime
    Private _enteredBy As String

    Private _editedDate As DateTime
    Private _editedBy As String

    Public Property primaryContact As String
    Public Property primaryContactTitle As String = ""
    Public Property primaryContactPhone1 As String
    Public Property primaryContactPhone1Type As String = ""
    Public Property primaryContactPhone2 As String
    Public Property primaryContactPhone2Type As String = ""
    Public Property primaryContactFax As String
    Public Property primaryContactPhone3Type As String = ""
    Public Property primaryContactEmail As String
    Public Property primaryContactAddress As String
    Public Property primaryContactCity As String
    Public Property primaryContactState As String
    Public Property primaryContactZip As String

    Public Property secondaryContact As String
    Public Property secondaryContactTitle As String = ""
    Public Property secondaryContactPhone1 As String
    Public Property secondaryContactPhone1Type As String = ""
    Public Property secondaryContactPhone2 As String
    Public Property secondaryContactPhone2Type As String = ""
    Public Property secondaryContactFax As String
    Public Property secondaryContactPhone3Type As String = ""
    Public Property secondaryContactEmail As String
    Public Property secondaryContactAddress As String
    Public Property secondaryContactCity As String
    Public Property secondaryContactState As String
    Public Property secondaryContactZip As String

    ''' <summary>
    ''' New instances start as "Active". The status check in _EmailImportantChanges compares against
    ''' this value, so an unset object still reports a change when the stored status differs.
    ''' </summary>
    Public Property status As String = "Active"
    Public Property USDOT As String
    Public Property USDOTPIN As String
    Public Property EIN As String
    Public Property FMCSAUserName As String
    Public Property FMCSAPassword As String
    Public Property annualMileage As Double
    Public Property annualMileageDate As DateTime
    ''' <summary>
    ''' Nullable so that no revenue can be written as a database null instead of zero; see the
    ''' grossRevenue parameter in _FillParams.
    ''' </summary>
    Public Property grossRevenue As Double?
    Public Property grossRevenueDate As DateTime
    Public Property commodityHauledID As Integer
    Public Property mileageBillFrom As String = ""
    Public Property splitMileageWith As String = ""
    Public Property Notes As String
    Public Property contractManagerID As Integer
    Public Property contractOverNight As Double
    Public Property overnightNeeded As String
    Public Property overnightBillable As String
    Public Property ProjectedMileage As Double
    Public Property IsEmploymentAgency As Boolean = False
    Public Property contractLoad As Double
    ''' <summary>
    ''' Assigning the whole dictionary marks it changed. Editing the dictionary it returns in place
    ''' does not set the flag, so _saveCommoditiesHauled would then skip it.
    ''' </summary>
    Public Property commoditiesHauled As OrderedDictionary(Of Integer, String)
        Get
            Return _commoditiesHauled
        End Get
        Set(value As OrderedDictionary(Of Integer, String))
            _commoditiesHauled = value
            _commoditiesHauled_Changed = True
        End Set
    End Property
    Private _commoditiesHauled As OrderedDictionary(Of Integer, String)
    ''' <summary>
    ''' The only gate for _saveCommoditiesHauled; without an assignment through commoditiesHauled
    ''' that method writes nothing.
    ''' </summary>
    Private _commoditiesHauled_Changed As Boolean = False

    Public ReadOnly Property customer As Customer
        Get
            ' Loads on first read and then reuses the same object. An id above zero loads that
            ' customer; zero or a negative id gives an empty new Customer. The customerID setter
            ' resets the cache.
            _customer = If(_customer Is Nothing, If(_customerId > 0, New Customer(_customerId), New Customer()), _customer)
            Return _customer
        End Get
    End Property
    Private _customer As Customer

    Public Property mcNumber As String
    Public Property dotNumber As String
    Public Property ReviewPortalDocs As Boolean

    ''' <summary>
    ''' Owns its own connection and transaction. If either step throws, Commit is never reached, and
    ''' disposing the uncommitted transaction rolls back both the queued email and the row updates.
    ''' </summary>
    Public Sub Update(ByVal modifiedBy As String)
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            ' The change check must run before the update because it reads the old values from
            ' ServiceContract. After the update those values already match this object, so no
            ' change would be found and no email would be queued.
            Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction
                '//send change notification
                _EmailImportantChanges(modifiedBy, connection, transaction)

                '//update SC
                _UpdateServiceContractClientInfo(modifiedBy, connection, transaction)

                transaction.Commit()
            End Using
        End Using
    End Sub
    '//Update method for working with existing connection
    Public Sub Update(ByVal modifiedBy As String, ByVal connection As SqlClient.SqlConnection, ByVal transaction As SqlClient.SqlTransaction)
        '//send change notification
        _EmailImportantChanges(modifiedBy, connection, transaction)

        '//update SC
        _UpdateServiceContractClientInfo(modifiedBy, connection, transaction)
    End Sub
    ''' <summary>
    ''' Finds changes by reading the stored row with this object's values as parameters, collects
    ''' the recipients, and queues one email row in the same transaction. Only a manager change or a
    ''' status change triggers it; other fields are not compared.
    ''' </summary>
    Private Sub _EmailImportantChanges(modifiedBy As String, connection As System.Data.SqlClient.SqlConnection, transaction As System.Data.SqlClient.SqlTransaction)
        ' One command is reused for every query here. The contractId parameter added below stays
        ' on it for each statement.
        Dim command As New SqlClient.SqlCommand("", connection, transaction)
        command.Parameters.AddWithValue("contractId", ContractId)

        Dim sendEmail As Boolean = False
        ' Fixed staff recipients are always included when an email is sent; the set grows with
        ' manager and specialist addresses.
        Dim toEmails As New HashSet(Of String) From {"staff1@company.example", "staff2@company.example", "staff3@company.example", "accounting@company.example", "staff4@company.example"}
        ' Header placeholders: {0} is a newline, {1} the current time, {2} the user, {3} the
        ' customer name and {4} the contract id. Reading customer.name here may load the customer
        ' from the database.
        Dim changes As New StringBuilder(String.Format("At timestamp {1}, user {2} made these changes to the contract {3} - {4}:{0}", vbNewLine, Now, modifiedBy, customer.name, ContractId))

        '/get fields to compare
        command.CommandText = "SELECT sc.ContractManagerID oldId,
		              oemp.LastName+', '+oemp.FirstName oldName, oemp.Email oldEmail,
		              nemp.LastName+', '+nemp.FirstName newName, nemp.Email newEmail
		          FROM ServiceContract sc
		          LEFT JOIN Employee oemp ON oemp.ID=sc.ContractManagerID
		          LEFT JOIN Employee nemp ON nemp.ID=@contractManagerId
		          WHERE sc.ID=@contractId"
        ' Added before the first query runs because that query joins the new manager's employee
        ' row through this parameter, to get the new name and address.
        command.Parameters.AddWithValue("contractManagerId", contractManagerID)
        Using reader As SqlClient.SqlDataReader = command.ExecuteReader()
            If reader.Read Then
                'oldId - oldName - newName - newId
                If reader("oldId") <> contractManagerID Then
                    sendEmail = True
                    ' The HashSet keeps each address once, so a manager already on the fixed
                    ' staff list is not doubled. A manager with no address (none, or ID 0) is left out.
                    If Not IsDBNull(reader("oldEmail")) Then toEmails.Add(reader("oldEmail"))
                    If Not IsDBNull(reader("newEmail")) Then toEmails.Add(reader("newEmail"))
                    changes.AppendFormat(" Contract Manager changed from '{0} - {1}' to '{2} - {3}'", reader("oldName"), reader("oldId"), reader("newName"), contractManagerID)
                    changes.AppendLine()
                End If
            End If
        End Using

        Dim Status_GetOldValue As Object
        Dim Status_oldValue As String
        command.CommandText = "SELECT Status FROM ServiceContract WHERE ID=@contractId"

        Status_GetOldValue = command.ExecuteScalar()
        ' A database null becomes Nothing. In VB string comparison Nothing equals "", so a null
        ' stored status against "" counts as unchanged, while against "Active" it counts as a
        ' change.
        Status_oldValue = If(IsDBNull(Status_GetOldValue), Nothing, Status_GetOldValue)

        ' A status change widens the recipients to the contract manager and every contract
        ' specialist on the contract's loads.
        If Status_oldValue <> status Then
            sendEmail = True
            changes.AppendFormat(" Status changed from '{0}' to '{1}'", Status_oldValue, status)

            '//get sc contract manager
            command.CommandText = "SELECT emp.Email 
		              FROM ServiceContract sc LEFT JOIN Employee emp ON emp.ID=sc.ContractManagerID
		              WHERE sc.ID=@contractId"
            ' This reads the manager still stored on the contract, which is the old one when
            ' the manager changes in the same save. The new manager's address is added in the
            ' manager check above. A contract with no manager address adds none.
            Dim managerEmail = command.ExecuteScalar
            If Not IsDBNull(managerEmail) Then toEmails.Add(managerEmail)

            '//get cl contract specialists
            command.CommandText = "SELECT emp.Email
		              FROM ContractLoad cl LEFT JOIN Employee emp ON emp.ID=cl.ContractSpecialistId
		              WHERE cl.ContractId=@contractId"
            ' One row per ContractLoad row for the contract. Null addresses are skipped, and the
            ' set drops repeats when one specialist covers several loads.
            Using reader As SqlClient.SqlDataReader = command.ExecuteReader
                While reader.Read()
                    If Not IsDBNull(reader.Item(0)) Then toEmails.Add(reader.Item(0))
                End While
            End Using
        End If

        ' When nothing changed, no email row is written and the transaction holds only the
        ' updates.
        If sendEmail Then
            changes.AppendLine()
            ' The email is stored as a row through the shared connection and transaction rather
            ' than sent here. Recipients are joined with semicolons, so three addresses become
            ' "a;b;c".
            Dim automation As New AutomationServer_EmailsSent
            automation.EmailTo = String.Join(";", toEmails)
            automation.EmailSubject = "Notification of Changes to Service Contract"
            automation.EmailBody = changes.ToString
            automation.Create(connection, transaction)
        End If
    End Sub
    ''' <summary>
    ''' Runs two updates on the caller's transaction: the full contract row first, then the
    ''' customer's DOT and MC numbers. The customer id used is this object's customerID, so the
    ''' customer named on the contract is the one updated.
    ''' </summary>
    Private Sub _UpdateServiceContractClientInfo(modifiedBy As String, connection As System.Data.SqlClient.SqlConnection, transaction As System.Data.SqlClient.SqlTransaction)
        Dim updateQuery As String = "
            UPDATE ServiceContract
            SET CustomerID=@customerID, ContractManagerID=@contractManagerID,
				dbaName=@dbaName,
                PrimaryContact=@primaryContact, PrimaryContactPhone1=@primaryContactPhone1, PrimaryContactPhone2=@primaryContactPhone2, PrimaryContactFax=@primaryContactFax,
                PrimaryContactEmail=@primaryContactEmail, PrimaryContactAddress=@primaryContactAddress, PrimaryContactCity=@primaryContactCity, 
                PrimaryContactState=@primaryContactState, PrimaryContactZip=@primaryContactZip, SecondaryContact=@secondaryContact, SecondaryContactPhone1=@secondaryContactPhone1,
                SecondaryContactPhone2=@secondaryContactPhone2, SecondaryContactFax=@secondaryContactFax, SecondaryContactEmail=@secondaryContactEmail,
                SecondaryContactAddress=@secondaryContactAddress, SecondaryContactCity=@secondaryContactCity, SecondaryContactState=@secondaryContactState, 
                SecondaryContactZip=@secondaryContactZip, Status=@status,  
				Notes=@notes, GrossRevenue=@grossRevenue, GrossRevenueDate=@grossRevenueDate,
                AnnualMileage=@annualMileage, AnnualMileageDate=@annualMileageDate, EIN=@ein, CommodityHauledID=@commodityHauledID,
                ProjectedMileage=@projectedMileage, SafetyRating=@SafetyRating,  EditedBy=@modifiedBy,
				EditedDate=GETDATE() , MileageBillFrom=@MileageBillFrom, SplitMileageWith=@SplitMileageWith, 
                USDOTPIN=@USDOTPIN, FMCSAUserName=@FMCSAUserName, FMCSAPassword=@FMCSAPassword,
                PrimaryContactPhone1Type=@primaryContactPhone1Type, PrimaryContactPhone2Type=@primaryContactPhone2Type,
                PrimaryContactPhone3Type=@primaryContactPhone3Type, SecondaryContactPhone1Type=@secondaryContactPhone1Type, SecondaryContactPhone2Type=@secondaryContactPhone2Type, 
                SecondaryContactPhone3Type=@SecondaryContactPhone3Type, PrimaryContactTitle=@PrimaryContactTitle, SecondaryContactTitle=@SecondaryContactTitle,ReviewPortalDocs=@ReviewPortalDocs
            WHERE ID=@contractId;"

        ' EditedDate comes from GETDATE on the server, not from the client clock; EditedBy comes
        ' from modifiedBy.
        Dim command As New SqlClient.SqlCommand(updateQuery, connection, transaction)
        _FillParams(command.Parameters, modifiedBy)
        command.ExecuteNonQuery()

        'Customer has MCNumber and DOTNumber moved into the Logic project (from Payroll) and we are updating the existing customer record from the service contract. This is 
        'in a controversial attempt to make a future periodic load of data from the service contract table to work as seemlessly as possible without having to change all of the 
        'scripts (touching disparate parts of the system).
        command.CommandText = "UPDATE Customer SET DOTNumber=@DOTNumber, MCNumber=@MCNumber, EditedBy=@modifiedBy,EditedDate=GETDATE() WHERE ID=@CustomerID"
        ' Clears the contract parameters so the customer statement runs with only the four values
        ' that _FillParamsMCDot adds.
        command.Parameters.Clear()
        _FillParamsMCDot(command.Parameters, modifiedBy)
        command.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Runs the same customer update as the second half of _UpdateServiceContractClientInfo, but on
    ''' its own, without touching the ServiceContract row.
    ''' </summary>
    Public Sub _UpdateCustomerFields(modifiedBy As String, connection As System.Data.SqlClient.SqlConnection, transaction As System.Data.SqlClient.SqlTransaction)
        Dim command As New SqlClient.SqlCommand("", connection, transaction)
        command.CommandText = "UPDATE Customer SET DOTNumber=@DOTNumber, MCNumber=@MCNumber, EditedBy=@modifiedBy,EditedDate=GETDATE() WHERE ID=@CustomerID"
        command.Parameters.Clear()
        _FillParamsMCDot(command.Parameters, modifiedBy)
        command.ExecuteNonQuery()
    End Sub
    Private Sub _FillParams(params As SqlClient.SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithSafeValue("CustomerID", customerID)
            ' Uses the backing field of the ContractId auto-property, which holds the same value
            ' as ContractId.
            .AddWithValue("contractId", _ContractId)
            .AddWithValue("dbaName", dbaName)
            .AddWithValue("primaryContact", primaryContact)
            .AddWithValue("primaryContactTitle", primaryContactTitle)
            .AddWithValue("primaryContactPhone1", primaryContactPhone1)
            .AddWithValue("primaryContactPhone1Type", primaryContactPhone1Type)
            .AddWithValue("primaryContactPhone2", primaryContactPhone2)
            .AddWithValue("primaryContactPhone2Type", primaryContactPhone2Type)
            .AddWithValue("primaryContactFax", primaryContactFax)
            .AddWithValue("primaryContactPhone3Type", primaryContactPhone3Type)
            .AddWithValue("primaryContactEmail", primaryContactEmail)
            .AddWithValue("primaryContactAddress", primaryContactAddress)
            .AddWithValue("primaryContactCity", primaryContactCity)
            .AddWithValue("primaryContactState", primaryContactState)
            .AddWithValue("primaryContactZip", primaryContactZip)
            .AddWithValue("secondaryContact", secondaryContact)
            .AddWithValue("secondaryContactTitle", secondaryContactTitle)
            .AddWithValue("secondaryContactPhone1", secondaryContactPhone1)
            .AddWithValue("secondaryContactPhone1Type", secondaryContactPhone1Type)
            .AddWithValue("secondaryContactPhone2", secondaryContactPhone2)
            .AddWithValue("secondaryContactPhone2Type", secondaryContactPhone2Type)
            .AddWithValue("secondaryContactFax", secondaryContactFax)
            .AddWithValue("secondaryContactPhone3Type", secondaryContactPhone3Type)
            .AddWithValue("secondaryContactEmail", secondaryContactEmail)
            .AddWithValue("secondaryContactAddress", secondaryContactAddress)
            .AddWithValue("secondaryContactCity", secondaryContactCity)
            .AddWithValue("secondaryContactState", secondaryContactState)
            .AddWithValue("secondaryContactZip", secondaryContactZip)

            .AddWithValue("status", status)
            .AddWithSafeValue("contractOverNight", contractOverNight)
            ' A missing revenue is sent as DBNull, so the column becomes null rather than 0.
            .AddWithValue("grossRevenue", If(grossRevenue.HasValue, grossRevenue.Value, DBNull.Value))
            .AddWithValue("grossRevenueDate", grossRevenueDate)
            .AddWithSafeValue("annualMileage", annualMileage)
            .AddWithValue("annualMileageDate", annualMileageDate)
            .AddWithValue("ein", EIN)
            .AddWithSafeValue("commodityHauledID", commodityHauledID)
            .AddWithSafeValue("MileageBillFrom", mileageBillFrom)
            .AddWithSafeValue("SplitMileageWith", splitMileageWith)
            .AddWithSafeValue("OvernightNeeded", overnightNeeded)
            .AddWithSafeValue("OvernightBillable", overnightBillable)
            .AddWithSafeValue("USDOTPIN", USDOTPIN)
            .AddWithSafeValue("FMCSAUserName", FMCSAUserName)
            .AddWithSafeValue("FMCSAPassword", FMCSAPassword)
            .AddWithSafeValue("Notes", Notes)
            .AddWithSafeValue("SafetyRating", SafetyRating)
            .AddWithSafeValue("contractLoad", contractLoad)
            ' NaN cannot be stored as a SQL float, so a NaN projection is written as null.
            .AddWithValue("projectedMileage", If(Double.IsNaN(ProjectedMileage), DBNull.Value, ProjectedMileage))
            .AddWithValue("ContractManagerID", contractManagerID)
            .AddWithValue("modifiedBy", modifiedBy)
            .AddWithValue("ReviewPortalDocs", ReviewPortalDocs)
        End With
    End Sub
    ''' <summary>
    ''' Replaces the contract's commodity rows by deleting them all and inserting one row per
    ''' dictionary entry, in the dictionary's order. It must be called separately, because Update
    ''' does not call it.
    ''' </summary>
    Public Sub _saveCommoditiesHauled(modifiedBy As String, connection As System.Data.SqlClient.SqlConnection, transaction As System.Data.SqlClient.SqlTransaction)
        Dim command As New SqlClient.SqlCommand("", connection, transaction)
        Dim cmdDeleteHauled As String = "
            DELETE FROM ServiceContractCommoditiesHauled WHERE ServiceContractID=@contractId;"
        Dim cmdInsertHauled As String = "
            INSERT INTO ServiceContractCommoditiesHauled (ServiceContractId, CommodityHauledId, CommodityHauledText)
            VALUES (@contractId, @hauledId, @hauledText)"
        ' Skipped unless commoditiesHauled was assigned, which leaves the stored rows untouched.
        If _commoditiesHauled_Changed Then
            command.Parameters.AddWithValue("contractId", ContractId)
            ' Deleting first makes the save a full replace. An assigned empty dictionary removes
            ' every row and inserts none.
            command.CommandText = cmdDeleteHauled
            command.ExecuteNonQuery()
            command.CommandText = cmdInsertHauled
            ' Placeholder values only create the parameters; each pass of the loop overwrites
            ' them, so one command runs every insert.
            command.Parameters.AddWithValue("hauledId", 0)
            command.Parameters.AddWithValue("hauledText", "")
            For Each h In _commoditiesHauled
                command.Parameters("hauledId").Value = h.Key
                command.Parameters("hauledText").Value = h.Value
                command.ExecuteNonQuery()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Values for the customer update, shared by _UpdateServiceContractClientInfo and
    ''' _UpdateCustomerFields so both write the same fields.
    ''' </summary>
    Private Sub _FillParamsMCDot(params As SqlClient.SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithSafeValue("CustomerID", customerID)
            .AddWithSafeValue("MCNumber", mcNumber)
            .AddWithSafeValue("DOTNumber", dotNumber)
            .AddWithSafeValue("modifiedBy", modifiedBy)

        End With
    End Sub
End Class
