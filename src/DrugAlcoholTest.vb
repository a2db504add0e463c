' Represents one drug and alcohol test record and handles loading, inserting, updating and
' deleting its DrugAlcoholTest row in SQL Server, along with a few related reads and side effects.
' Loading goes through _New and _Load. Create and Update first snapshot the six stored test/result
' pairs, then write the row, then raise auto issues, then email about results that became
' Positive, all on one caller-supplied connection and transaction. The overloads without a
' connection open their own connection and transaction and commit them. Several read-only
' properties query the database lazily, and the property setters they depend on reset their
' caches.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Utilities
Public Class DrugAlcoholTest
    Public ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property
    ''' <summary>
    ''' Zero means the test has not been inserted yet: Save uses this to choose between Create and
    ''' Update, and the row's identity is stored here after insert.
    ''' </summary>
    Private _id As New Integer
    Public ReadOnly Property enteredDate As DateTime
        Get
            Return _enteredDate
        End Get
    End Property
    Private _enteredDate As DateTime
    Public ReadOnly Property enteredBy As String
        Get
            Return _enteredBy
        End Get
    End Property
    Private _enteredBy As String
    Public ReadOnly Property editedDate As DateTime
        Get
            Return _editedDate
        End Get
    End Property
    Private _editedDate As DateTime
    Public ReadOnly Property editedBy As String
        Get
            Return _editedBy
        End Get
    End Property
    Private _editedBy As String
    Private _contractId As Integer
    Public Property contractID As Integer
        Get
            Return _contractId
        End Get
        Set(
            value As Integer)
            ' The default overage fee and note depend on the contract, collection facility, lab
            ' and MRO. Clearing the note here makes the next read of defaultOverageFee or
            ' defaultOverageFeeNote query again.
            _defaultOverageFeeNote = Nothing
            _contractId = value
        End Set
    End Property 'Required
    Public Property testDate As Date 'Required
    Public Property driverID As Integer
    Public Property driverName As String
    Private _TestTypeId As Integer
    Public Property testTypeID As Integer 'Required
        Get
            Return _TestTypeId
        End Get
        Set(
            value As Integer)
            _TestTypeId = value
            ' Clears the cached type name so testTypeName looks up the name for the new ID on its
            ' next read.
            _testTypeName = Nothing
        End Set
    End Property
    Public Property testPositive As Boolean 'Required
    Public Property billable As Boolean 'Required
    Public Property notes As String = ""
    Public Property invoiceID As Integer
    Public Property dueDate As Date = NullDate
    Public Property completed As Boolean
    Public Property laboratory As String = ""
    Public Property administeredBy As String = ""
    Public Property status As String = ""
    Public Property test1 As String = ""
    Public Property result1 As String = ""
    Public Property test2 As String = ""
    Public Property result2 As String = ""
    Public Property test3 As String = ""
    Public Property result3 As String = ""
    Public Property test4 As String = ""
    Public Property result4 As String = ""
    Public Property test5 As String = ""
    Public Property result5 As String = ""
    Public Property test6 As String = ""
    Public Property result6 As String = ""
    Public Property ccf As Boolean 'Required
    Public Property results As Boolean 'Required
    Public Property completedDate As Date = NullDate
    Public Property completedDateBy As String = ""
    Public Property resultsDate As Date 'Required
    Public Property resultsDateBy As String = ""
    Public Property revenueAssignment As String = ""
    Public Property revenueAssignmentID As Integer
    Public Property ccfDate As Date = NullDate
    Public Property ccfDateBy As String = ""
    Public Property specimenID As String = ""
    Private _collectionFacilityId As Integer
    Public Property collectionFacilityID As Integer
        Get
            Return _collectionFacilityId
        End Get
        Set(
            value As Integer)
            _defaultOverageFeeNote = Nothing
            _collectionFacilityId = value
        End Set
    End Property
    Public Property collectionInvoice As String = ""
    Private _labId As Integer
    Public Property labId As Integer
        Get
            Return _labId
        End Get
        Set(
            value As Integer)
            _defaultOverageFeeNote = Nothing
            _labId = value
        End Set
    End Property
    Private _mroId As Integer
    Public Property mroId As Integer
        Get
            Return _mroId
        End Get
        Set(
            value As Integer)
            _defaultOverageFeeNote = Nothing
            _mroId = value
        End Set
    End Property
    Public Property overageFee As Double
    Public Property overageFeeNote As String = ""
    Public Property ssn As String = ""
    Public Property dpq As Boolean
    Public Property i3ScreenId As String = ""
    Public Property isDot As Boolean?
    Public Property dlNumber As String = ""
    Public Property dlState As String = ""
    ''' <summary>
    ''' Nothing until the first read of hasBeenBilled. After that it holds the cached result and is
    ''' never reset.
    ''' </summary>
    Private _hasBeenBilled As Boolean?
    Private _defaultOverageFee As Double
    ''' <summary>
    ''' Acts as the cache marker for both default-fee fields: _LoadDefaultOverageFee skips its query
    ''' only while this is non-empty.
    ''' </summary>
    Private _defaultOverageFeeNote As String
    ''' <summary>
    ''' The fee is summed over the clinic, lab and MRO rows that _LoadDefaultOverageFee finds. It is
    ''' zero once the test has been billed.
    ''' </summary>
    Public ReadOnly Property defaultOverageFee As Double
        Get
            _LoadDefaultOverageFee()
            Return _defaultOverageFee
        End Get
    End Property
    Public ReadOnly Property defaultOverageFeeNote As String
        Get
            _LoadDefaultOverageFee()
            Return _defaultOverageFeeNote
        End Get
    End Property
    ''' <summary>
    ''' True when any InvoiceItems row of the two overage item types points at this test's ID. The
    ''' result is cached after the first query.
    ''' </summary>
    Public ReadOnly Property hasBeenBilled As Boolean
        Get
            _LoadHasBeenBilled()
            Return _hasBeenBilled.Value
        End Get
    End Property
    ''' <summary>
    ''' Queries the database on every read and is not cached. It returns one line per matching
    ''' prequalified driver, or an empty string.
    ''' </summary>
    Public ReadOnly Property driverPreQual As String
        Get
            Return _GetDriverPrequal()
        End Get
    End Property
    Private _testTypeName As String
    ''' <summary>
    ''' When the test was loaded from the database, _Load already filled this from the joined type
    ''' name. Otherwise it is fetched on demand.
    ''' </summary>
    Public ReadOnly Property testTypeName As String
        Get
            If _testTypeName Is Nothing Then
                _LoadTestTypeName()
            End If
            Return _testTypeName
        End Get
    End Property
    ''' <summary>
    ''' Returns the first word of the type name without caching it. Appending a space makes a
    ''' one-word name work too: "Drug Random" gives "Drug", and "Alcohol" + " " finds the space at 8
    ''' and gives "Alcohol".
    ''' </summary>
    Public ReadOnly Property testTypePrefix As String
        Get
            Using connection As New SqlConnection(Database.ConnectionString)
                connection.Open()

                Dim command As New SqlCommand("SELECT SUBSTRING([Name],1,CHARINDEX(' ',[Name] + ' ')-1) 
                    FROM DrugAlcoholTestType WHERE ID=@typeId", connection)

                command.Parameters.AddWithValue("typeId", testTypeID)

                Return command.ExecuteScalar
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Removes the row by ID on its own connection, outside any transaction. Deleting an ID that
    ''' does not exist affects no rows and raises no error.
    ''' </summary>
    Public Shared Sub Delete(testId As Integer)
        Dim query = "DELETE FROM DrugAlcoholTest WHERE ID=@testId"

        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim cmd As New SqlClient.SqlCommand(query, connection)
            cmd.Parameters.AddWithValue("testId", testId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    'New
    Public Sub New()
        Dim quarterIndex, startMonth As Double
        ' Default due date is the last day of the current calendar quarter. For a date in May:
        ' quarterIndex = Fix(4 / 3) = 1, startMonth = 4, April 1 plus 3 months is July 1, minus one
        ' day gives June 30.
        quarterIndex = Fix((Month(Today()) - 1) / 3)
        startMonth = quarterIndex * 3 + 1
        Dim quarterStart As Date = New DateTime(Year(Today()), startMonth, 1)
        Dim quarterEnd As Date = quarterStart.AddMonths(3).AddDays(-1)
        ' A new test starts with today for all of its date fields except dueDate.
        Me.testDate = Today()
        Me.completedDate = Today()
        Me.resultsDate = Today()
        Me.ccfDate = Today()
        Me.dueDate = quarterEnd
    End Sub
    ''' <summary>
    ''' Joins the caller's open connection and transaction. Nothing is committed here.
    ''' </summary>
    Public Sub New(testId As Integer, connection As sqlconnection, transaction As sqltransaction)
        _New(testId, connection, transaction)
    End Sub
    ''' <summary>
    ''' Runs the load inside its own short transaction and commits it once _Load has finished.
    ''' </summary>
    Public Sub New(testId As Integer)
        Using connection As New SqlConnection(Database.ConnectionString)
            connection.Open()
            Using transaction As SqlTransaction = connection.BeginTransaction
                _New(testId, connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The LEFT JOIN keeps the test even when its type row is missing; in that case TestTypeName
    ''' comes back as NULL.
    ''' </summary>
    Private Sub _New(testId As Integer, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim query As String = "
            SELECT testType.[Name] AS TestTypeName, test.*
            FROM DrugAlcoholTest test
            LEFT JOIN DrugAlcoholTestType testType ON test.TestTypeID = testType.ID
            WHERE test.ID=@testId"

        Dim command As New SqlClient.SqlCommand(query, connection, transaction)
        command.Parameters.AddWithValue("@testId", testId)

        Using dReader As SqlDataReader = command.ExecuteReader
            If dReader.Read Then
                _Load(dReader)
            Else
                ' Raised when no row has this ID, so a caller never receives a half-filled object.
                Throw New ArgumentOutOfRangeException("testId", "Cannot find specified drug & alcohol test.")
            End If
        End Using
    End Sub
    'Create
    Public Sub Create(createdBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        ' Clearing _id first means _FillParameters and the results diff see zero rather than an
        ' old ID. The diff must run before _Create so it reads the stored values, not the new
        ' ones.
        Try
            _id = Nothing
            Dim resultChanges = _GetResultsChanges(connection, transaction)
            _Create(createdBy, connection, transaction)
            _AddIssues(connection, transaction)
            _EmailResultsChanges(resultChanges, connection, transaction)
        Catch ex As Exception
            ' Resets the ID after a failure so that a later Save tries an insert again instead of
            ' updating a row the rolled-back transaction never kept.
            _id = Nothing
            Throw
        End Try
    End Sub
    Public Sub Create(createdBy As String)
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction
                Create(createdBy, connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Dispatches on _id: zero means insert, anything else means update of that ID.
    ''' </summary>
    Public Sub Save(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        If _id = 0 Then
            Create(modifiedBy, connection, transaction)
        Else
            Update(modifiedBy, connection, transaction)
        End If
    End Sub
    Public Sub Save(modifiedBy As String)
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction
                Save(modifiedBy, connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub
    'Update
    Public Sub Update(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        ' Order matters here. The diff has to read the stored results before _Update overwrites
        ' them, and the issues and email run afterwards on the same transaction, so a failure
        ' rolls back all of it.
        Dim resultChanges = _GetResultsChanges(connection, transaction)
        _Update(modifiedBy, connection, transaction)
        _AddIssues(connection, transaction)
        _EmailResultsChanges(resultChanges, connection, transaction)
    End Sub
    Public Sub Update(modifiedBy As String)
        Using connection As New SqlClient.SqlConnection(Database.ConnectionString)
            connection.Open()
            Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction
                Update(modifiedBy, connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Builds one auto issue tied to this test's contract and ID and described by its date and
    ''' driver name, then hands it to CreateUnique on the current transaction.
    ''' </summary>
    Private Sub _AddIssue(title As String, description As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim issue = New AutoIssue(title)
        issue.contractID = contractID
        issue.category = "Drug & Alcohol Test"
        issue.itemId = id
        issue.itemDesc = testDate & " - " & driverName
        ' The issue falls due 60 days after the current moment.
        issue.dueDate = DateAdd("d", 60, Now())
        issue.description = description
        issue.CreateUnique(connection, transaction)
    End Sub
    Private Sub _AddIssues(connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        ' Pre-employment types are exempt. The pattern is case-sensitive and matches "PreEmp" as
        ' well as "Pre Emp" anywhere in the type name.
        Dim preEmpPattern As New Regex("Pre ?Emp")
        Dim match = preEmpPattern.Match(testTypeName)

        If Not match.Success Then
            ' The two checks are independent, so a completed test with neither CCF nor results
            ' gets two issues.
            If Me.completed And Not Me.ccf Then
                Me._AddIssue(
                    "Drug & Alcohol Test: No CCF",
                    "(AUTO ISSUE) Drug/Alcohol Test Completed but no copy of Test Custody & Control Form.",
                    connection, transaction)
            End If
            If Me.completed And Not Me.results Then
                Me._AddIssue(
                    "Drug & Alcohol Test: No Test Results",
                    "(AUTO ISSUE) Drug/Alcohol Test Completed but no Test Results.",
                    connection, transaction)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Every column comes from _FillParameters. The entered and edited user and timestamp are both
    ''' set from createdBy and the server clock.
    ''' </summary>
    Private Sub _Create(createdBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim query As String = "
            INSERT INTO DrugAlcoholTest (
                ContractID, TestDate, DriverID, DriverName, TestTypeID, TestPositive, Billable, Notes, InvoiceID, DueDate, Completed,
                Laboratory, AdministeredBy, Status, Test1, Result1, Test2, Result2, Test3, Result3, Test4, Result4, Test5, Result5, Test6, Result6,
                CCF, Results, CompletedDate, CompletedDateBy, ResultsDate, ResultsDateBy, RevenueAssignment, RevenueAssignmentID,
                CCFDate, CCFDateBy, SpecimenID, CollectionFacilityID, LabID, MROID, OverageFee, OverageFeeNote, SSN, DPQ, i3ScreenId,
                isDot, CollectionInvoice, EnteredBy, EnteredDate, EditedBy, EditedDate, DLState,DLNumber)
            VALUES (
                @contractID, @testDate, @driverID, @driverName, @testTypeID, @testPositive, @billable, @notes, @invoiceID, @dueDate, @completed,
                @laboratory, @administeredBy, @status, @test1, @result1, @test2, @result2, @test3, @result3, @test4, @result4, @test5, @result5, @test6, @result6,
                @ccf, @results, @completedDate, @completedDateBy, @resultsDate, @resultsDateBy, @revenueAssignment, @revenueAssignmentID, @ccfDate, @ccfDateBy,
                @specimenID, @collectionFacilityID, @labID, @mroID, @overageFee, @overageFeeNote, @ssn, @dpq, @i3ScreenId,
                @isDot, @collectionInvoice, @modifiedBy, GETDATE(), @modifiedBy, GETDATE(), @dlState, @dlNumber);
            SELECT @@IDENTITY;"

        Dim command As New SqlClient.SqlCommand(query, connection, transaction)
        _FillParameters(command.Parameters, createdBy)
        ' The scalar from SELECT @@IDENTITY becomes the new _id, which the following _AddIssues
        ' then uses as the issue's itemId.
        _id = command.ExecuteScalar
    End Sub
    ''' <summary>
    ''' Shared by insert, update and the results diff. It adds testId and modifiedBy to the
    ''' collection even when the query does not reference them.
    ''' </summary>
    Private Sub _FillParameters(params As SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithValue("testId", _id)
            .AddWithValue("modifiedBy", modifiedBy)
            .AddWithValue("contractID", contractID)
            .AddWithValue("testDate", testDate)
            .AddWithValue("driverID", driverID)
            .AddWithValue("driverName", driverName)
            .AddWithValue("testTypeID", testTypeID)
            .AddWithValue("testPositive", testPositive)
            .AddWithValue("billable", billable)
            .AddWithValue("notes", notes)
            .AddWithSafeValue("invoiceID", invoiceID)
            .AddWithValue("dueDate", dueDate)
            .AddWithValue("completed", completed)
            .AddWithValue("laboratory", laboratory)
            .AddWithValue("administeredBy", administeredBy)
            .AddWithValue("status", status)
            .AddWithValue("test1", test1)
            .AddWithValue("result1", result1)
            .AddWithValue("test2", test2)
            .AddWithValue("result2", result2)
            .AddWithValue("test3", test3)
            .AddWithValue("result3", result3)
            .AddWithValue("test4", test4)
            .AddWithValue("result4", result4)
            .AddWithValue("test5", test5)
            .AddWithValue("result5", result5)
            .AddWithValue("test6", test6)
            ' Unlike the other strings, result6 is coalesced, so a Nothing value is sent as an
            ' empty string.
            .AddWithValue("result6", If(result6, ""))
            .AddWithValue("ccf", ccf)
            .AddWithValue("results", results)
            .AddWithValue("completedDate", completedDate)
            .AddWithValue("completedDateBy", completedDateBy)
            .AddWithValue("resultsDate", resultsDate)
            .AddWithValue("resultsDateBy", resultsDateBy)
            .AddWithValue("revenueAssignment", revenueAssignment)
            .AddWithSafeValue("revenueAssignmentID", revenueAssignmentID)
            .AddWithValue("ccfDate", ccfDate)
            .AddWithValue("ccfDateBy", ccfDateBy)
            .AddWithValue("specimenID", specimenID)
            .AddWithSafeValue("collectionFacilityID", collectionFacilityID)
            .AddWithSafeValue("labID", labId)
            .AddWithSafeValue("mroID", mroId)
            .AddWithSafeValue("overageFee", overageFee)
            .AddWithValue("overageFeeNote", overageFeeNote)
            .AddWithValue("ssn", ssn)
            .AddWithValue("dpq", dpq)
            .AddWithValue("i3ScreenId", i3ScreenId)
            .AddWithSafeValue("isDot", isDot)
            .AddWithValue("collectionInvoice", collectionInvoice)
            .AddWithValue("dlState", dlState)
            .AddWithValue("dlNumber", dlNumber)
        End With
    End Sub
    ''' <summary>
    ''' Opens a separate connection, outside any caller transaction, each time it is called.
    ''' </summary>
    Private Function _GetDriverPrequal() As String
        Dim rtn As String = ""

        ' Does a substring match of this test's SSN against prequalified drivers. The two @ssn
        ' conditions make the query return no rows when the SSN is empty or equals that literal.
        Dim query As String = "
            SELECT ContractID, LastName, FirstName
            FROM Driver
            WHERE PreQual=1 AND SSN LIKE '%' + @ssn + '%' AND @ssn<>'' AND @ssn<>'   -  -'"

        Using connection As New SqlConnection(Database.ConnectionString)
            connection.Open()

            Dim command As New SqlCommand(query, connection)
            command.Parameters.AddWithValue("ssn", ssn)

            Dim dReader = command.ExecuteReader()
            Do While dReader.Read
                ' Each line reads, for example, "Driver found on contract 12 for Smith, Ann"
                ' followed by a newline.
                rtn &= "Driver found on contract " & dReader(0) & " for " & dReader(1) & ", " & dReader(2) & vbNewLine
            Loop
        End Using
        Return rtn
    End Function
    ''' <summary>
    ''' One test name and result pair from one of the six slots, used for both the old side and the
    ''' new side of a change.
    ''' </summary>
    Private Structure ResultsInfo
        Public Property Name As String
        Public Property Value As String
    End Structure
    ''' <summary>
    ''' Returns an (old, new) pair for each slot whose stored test name or result differs from the
    ''' value held in memory. It returns an empty list when change emails are turned off, so the
    ''' email step has nothing to send.
    ''' </summary>
    Private Function _GetResultsChanges(connection As SqlConnection, transaction As SqlTransaction) As List(Of Tuple(Of ResultsInfo, ResultsInfo))
        Dim diffs As New List(Of Tuple(Of ResultsInfo, ResultsInfo))

        Dim settings = CompanySettings.LoadCached()
        If Not settings.drugTestChangedSendEmail Then Return diffs

        ' The CTE reads the stored row once. The six UNION branches then turn it into one row per
        ' slot: number, old test, old result, new test, new result. If no row has @TestId, the
        ' result is empty.
        Dim query As String = "
            WITH results AS (
	            SELECT Test1, Result1, Test2, Result2, Test3, Result3, Test4, Result4, Test5, Result5, Test6, Result6
	            FROM DrugAlcoholTest WHERE ID=@TestId)
            SELECT * FROM (
	            SELECT 1 AS Number, Test1 As OldTest, Result1 As OldResult, @Test1 As NewTest, @Result1 As NewResult FROM results
	            UNION SELECT 2, Test2, Result2, @Test2, @Result2 FROM results
	            UNION SELECT 3, Test3, Result3, @Test3, @Result3 FROM results
	            UNION SELECT 4, Test4, Result4, @Test4, @Result4 FROM results
	            UNION SELECT 5, Test5, Result5, @Test5, @Result5 FROM results
	            UNION SELECT 6, Test6, Result6, @Test6, @Result6 FROM results) res
            ORDER BY number"

        Dim command As New SqlClient.SqlCommand(query, connection, transaction)
        _FillParameters(command.Parameters, "")
        Using dReader As SqlDataReader = command.ExecuteReader
            Do While dReader.Read
                ' Reader columns 1 to 4 are old test, old result, new test and new result. A
                ' change in either the name or the result counts as a difference.
                If dReader(1) <> dReader(3) OrElse dReader(2) <> dReader(4) Then
                    Dim oldInfo As New ResultsInfo With {.Name = dReader(1), .Value = dReader(2)}
                    Dim newInfo As New ResultsInfo With {.Name = dReader(3), .Value = dReader(4)}
                    diffs.Add(Tuple.Create(oldInfo, newInfo))
                End If
            Loop
        End Using
        Return diffs
    End Function
    ''' <summary>
    ''' Sends one email per changed slot whose result moved to exactly "Positive". Other changes are
    ''' ignored even though _GetResultsChanges collected them.
    ''' </summary>
    Private Sub _EmailResultsChanges(changes As List(Of Tuple(Of ResultsInfo, ResultsInfo)),
        connection As SqlConnection, transaction As SqlTransaction)
        Dim settings = CompanySettings.LoadCached()
        ' The setting is checked again here because this method can be called with a list built
        ' while the setting had a different value.
        If Not settings.drugTestChangedSendEmail OrElse changes.Count = 0 Then Return

        Dim fromId As Integer = settings.drugTestChangedEmailFromId
        Dim EmailTo As String = ServiceContract.GetDEREmailForId(contractID)
        Dim EmailSubject As String = settings.drugTestChangedEmailSubject

        ' Get info from driver
        Dim driverName As String = "", ssn As String = "", driverDob As Date = NullDate
        ' A linked driver record supplies the name, SSN and date of birth. Without one, the test's
        ' own name and SSN are used and the date of birth stays NullDate.
        If driverID > 0 Then
            Dim driver As New Logic.Driver(driverID, connection, transaction)
            driverName = driver.name
            ssn = driver.ssn
            driverDob = driver.dob
        Else
            driverName = Me.driverName
            ssn = Me.ssn
        End If

        ' Replace pieces in email body EXCEPT test and result since there may be more than one
        Dim EmailBodyTemplate As String = settings.drugTestChangedEmailBody
        ' The TEST and RESULT entries start empty and are overwritten for each change, so every
        ' email gets that slot's test and result.
        Dim EmailDict = New Dictionary(Of String, String) From {
            {"DRIVERNAME", driverName}, {"SSN", ssn}, {"DOB", driverDob.Format("M/d/yyyy")}, {"TEST", ""}, {"RESULT", ""}}

        For Each oneChange As Tuple(Of ResultsInfo, ResultsInfo) In changes
            Dim OldResult As ResultsInfo = oneChange.Item1
            Dim NewResult As ResultsInfo = oneChange.Item2

            ' For example, a slot going from "Negative" to "Positive" sends mail, while "Positive"
            ' to "Positive" with only the test name changed, or "Negative" to "Dilute", does not.
            If OldResult.Value = NewResult.Value OrElse NewResult.Value <> "Positive" Then Continue For

            EmailDict("TEST") = NewResult.Name
            EmailDict("RESULT") = NewResult.Value

            ' Replace pieces and send the email
            Dim EmailBody As String = EmailBodyTemplate
            For Each pair In EmailDict
                ' Placeholders in the template take the form #KEY#, for example #DRIVERNAME#. Keys
                ' that do not appear in the template are ignored.
                EmailBody = EmailBody.Replace("#" + pair.Key + "#", pair.Value)
            Next
            ' Apostrophes are removed from the whole body after substitution, including any inside
            ' the driver name.
            EmailBody = EmailBody.Replace("'", "")

            ' Don't care about actual value so not set on me
            Dim eSent = New AutomationServer_EmailsSent With {.EmailFromId = fromId, .EmailTo = EmailTo,
                   .EmailSubject = EmailSubject, .EmailBody = EmailBody}
            eSent.Create(connection, transaction)
        Next
    End Sub
    'Load
    Private Sub _Load(dReader As SqlClient.SqlDataReader)
        ' Reads every column by name and expects non-NULL values in the columns that are assigned
        ' directly. Only the ID-like columns and isDot go through Conversion helpers.
        _id = dReader("ID")
        ' Assigning through the properties runs their setters, which clears the default overage
        ' note cache.
        contractID = dReader("ContractID")
        testDate = dReader("TestDate")
        driverID = dReader("DriverID")
        driverName = dReader("DriverName")
        ' This setter clears _testTypeName, so the joined name has to be assigned afterwards, as
        ' the last line of this method does.
        testTypeID = dReader("TestTypeID")
        testPositive = dReader("TestPositive")
        billable = dReader("Billable")
        notes = dReader("Notes")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")

        invoiceID = Conversion.ToInteger(dReader("InvoiceID"))
        dueDate = dReader("DueDate")
        completed = dReader("Completed")
        laboratory = dReader("Laboratory")
        administeredBy = dReader("AdministeredBy")
        status = dReader("Status")
        test1 = dReader("Test1")
        result1 = dReader("Result1")
        test2 = dReader("Test2")
        result2 = dReader("Result2")
        test3 = dReader("Test3")
        result3 = dReader("Result3")
        test4 = dReader("Test4")
        result4 = dReader("Result4")
        test5 = dReader("Test5")
        result5 = dReader("Result5")
        test6 = dReader("Test6")
        result6 = dReader("Result6")
        ccf = dReader("CCF")
        results = dReader("Results")
        completedDate = dReader("CompletedDate")
        completedDateBy = dReader("CompletedDateBy")
        resultsDate = dReader("ResultsDate")
        resultsDateBy = dReader("ResultsDateBy")
        revenueAssignment = dReader("RevenueAssignment")
        revenueAssignmentID = Conversion.ToInteger(dReader("RevenueAssignmentID"))
        ccfDate = dReader("CCFDate")
        ccfDateBy = dReader("CCFDateBy")
        specimenID = dReader("SpecimenID")
        collectionFacilityID = Conversion.ToInteger(dReader("CollectionFacilityID"))
        labId = Conversion.ToInteger(dReader("LabID"))
        mroId = Conversion.ToInteger(dReader("MROID"))
        overageFee = dReader("OverageFee")
        overageFeeNote = dReader("OverageFeeNote")
        ssn = dReader("SSN")
        dpq = dReader("DPQ")
        i3ScreenId = dReader("i3ScreenId")
        isDot = Conversion.ToNullableBoolean(dReader("isDot"))
        collectionInvoice = dReader("collectionInvoice")
        dlNumber = dReader("dlNumber")
        dlState = dReader("dlState")
        _testTypeName = dReader("TestTypeName")
    End Sub
    ''' <summary>
    ''' Builds the default overage fee and its note from the VendorClient rows of the test's
    ''' contract, and short-circuits to zero and empty once the test has been billed.
    ''' </summary>
    Private Sub _LoadDefaultOverageFee()
        ' An empty note counts as not yet loaded. A lookup that found no vendor rows therefore
        ' leaves the note empty and runs the query again on the next read.
        If String.IsNullOrEmpty(_defaultOverageFeeNote) = False Then Return

        _defaultOverageFee = 0
        _defaultOverageFeeNote = ""

        ' Reading hasBeenBilled may run its own query. A billed test keeps a fee of 0 and an empty
        ' note.
        If hasBeenBilled Then Return

        ' Grab the first 4 characters of the test type name. This will be Drug or Alco, which we can use to grab the correct overage fee
        Dim testType = testTypeName
        ' Shortens the type name to four characters to match the CASE in the query: "Alcohol
        ' Random" becomes "Alco". A name of four characters or fewer is passed through unchanged.
        If testTypeName.Length > 4 Then
            testType = testType.Remove(4)
        End If

        ' Only the clinic row contributes a fee. It uses the vendor's drug or alcohol fee when the
        ' prefix matches and that fee is non-NULL, then falls back to the contract-level fee, then
        ' to 0. The lab and MRO rows add only their notes. Each branch yields at most one row.
        Dim query As String = "
            WITH vs AS (
                SELECT vc.VendorID, vc.Notes, 
                    ISNULL(CASE @TestTypeName 
                    WHEN 'Drug' THEN Vendor.DrugOverageFee
                    WHEN 'Alco' THEN Vendor.AlcoholOverageFee
                    END, ISNULL(vc.OverageFee,0)) OverageFee
                FROM VendorClient vc LEFT JOIN Vendor ON Vendor.ID=vc.VendorID
                WHERE vc.ContractID=@contractId)
            SELECT TOP 1 OverageFee, Notes FROM vs WHERE VendorID=@clinicId UNION ALL
            SELECT TOP 1 0, Notes FROM vs WHERE VendorID=@labId UNION ALL
            SELECT TOP 1 0, Notes FROM vs WHERE VendorID=@mroId"

        Using connection As New SqlConnection(Database.ConnectionString)
            connection.Open()

            Dim command As New SqlCommand(query, connection)
            With command.Parameters
                .AddWithValue("contractId", contractID)
                .AddWithValue("clinicId", collectionFacilityID)
                .AddWithValue("labId", labId)
                .AddWithValue("mroId", mroId)
                .AddWithValue("TestTypeName", testType)
            End With

            Dim dReader As SqlDataReader = command.ExecuteReader
            Do While dReader.Read
                ' The fees are summed and every note is prefixed with " / ". For example, a clinic
                ' fee of 25 with note "A" and a lab note "B" gives a fee of 25 and the note " / A
                ' / B".
                _defaultOverageFee += dReader(0)
                _defaultOverageFeeNote &= " / " & dReader(1)
            Loop
        End Using
    End Sub
    ''' <summary>
    ''' ExecuteScalar returns Nothing when the type ID has no row, which leaves the name unset so
    ''' the next read queries again.
    ''' </summary>
    Private Sub _LoadTestTypeName()
        Using connection As New SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim command As SqlCommand = New SqlCommand("SELECT [Name] FROM DrugAlcoholTestType WHERE ID=@typeId", connection)
            command.Parameters.AddWithValue("typeId", testTypeID)
            _testTypeName = command.ExecuteScalar
        End Using
    End Sub
    ''' <summary>
    ''' The count is taken on a separate connection, so rows written in an uncommitted caller
    ''' transaction are not seen by it.
    ''' </summary>
    Private Sub _LoadHasBeenBilled()
        If _hasBeenBilled.HasValue Then Return

        Dim query As String = "
            SELECT COUNT(ID) FROM InvoiceItems 
            WHERE (ItemType='3rd Party Collection Overage' OR ItemType='Out of Network Collection Fee')
                AND ItemID=@itemId"

        Using connection As New SqlConnection(Database.ConnectionString)
            connection.Open()
            Dim command As New SqlClient.SqlCommand(query, connection)
            command.Parameters.AddWithValue("itemId", _id)
            ' Any matching invoice item, from either of the two item types, marks the test as
            ' billed.
            _hasBeenBilled = command.ExecuteScalar > 0
        End Using
    End Sub
    'Update
    Private Sub _Update(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        ' Overwrites every editable column of the row whose ID is @testId and stamps the editor
        ' and server time. EnteredBy and EnteredDate are left as they are.
        Dim query As String = "
            UPDATE DrugAlcoholTest
            SET ContractID=@contractID, TestDate=@testDate, DriverID=@driverID, DriverName=@driverName, TestTypeID=@testTypeID, TestPositive=@testPositive,
                Billable=@billable, Notes=@notes, InvoiceID=@invoiceID, DueDate=@dueDate, Completed=@completed, Laboratory=@laboratory, AdministeredBy=@administeredBy,
                Status=@status, Test1=@test1, Result1=@result1, Test2=@test2, Result2=@result2, Test3=@test3, Result3=@result3,
                Test4=@test4, Result4=@result4, Test5=@test5, Result5=@result5, Test6=@test6, Result6=@result6,
                CCF=@ccf, Results=@results, CompletedDate=@completedDate, CompletedDateBy=@completedDateBy,
                ResultsDate=@resultsDate, ResultsDateBy=@resultsDateBy, RevenueAssignment=@revenueAssignment, RevenueAssignmentID=@revenueAssignmentID,
                CCFDate=@ccfDate, CCFDateBy=@ccfDateBy, SpecimenID=@specimenID, CollectionFacilityID=@collectionFacilityID, LabID=@labID, MROID=@mroId,
                OverageFee=@overageFee, OverageFeeNote=@overageFeeNote, SSN=@ssn, DPQ=@dpq, i3ScreenId=@i3ScreenId, isDot=@isDot,
                CollectionInvoice=@collectionInvoice, EditedBy=@modifiedBy, EditedDate=GETDATE(), DLNumber=@dlNumber, DLState=@dlState
            WHERE ID=@testId;"

        Dim command As New SqlClient.SqlCommand(query, connection, transaction)
        _FillParameters(command.Parameters, modifiedBy)
        ' If no row has this ID, the update affects nothing and raises no error, but the issue and
        ' email steps in Update still run.
        command.ExecuteNonQuery()
    End Sub
End Class
