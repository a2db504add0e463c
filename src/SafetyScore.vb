' Maps one row of the SafetyScore table onto an object: the ID constructor loads a row through
' _Load, Save sends new objects (id 0) to Create and others to Update, and the shared Delete
' removes a row by ID. Create and Update share _AddParams for their SQL parameters. After writing,
' both pass the ten scores to _AddIssues, which compares each one with a threshold from the cached
' company settings and calls _AddIssue for each score at or above it. The Score9 and Score10
' columns are read and written only while the cached isOBDAVIO setting is on. The related customer
' is fetched lazily through the contract and then cached.
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Data.SqlClient

''' <summary>Link a customer's safety score results to their contract.</summary>
Public Class SafetyScore
    'Constructors
    ''' <summary>Pull an existing survey record.</summary>
    ''' <param name="scoreId">Survey ID #.</param>
    Sub New(scoreId As Integer)
        ' The XML literal's CDATA section keeps the multi-line SQL intact, and .Value turns it
        ' into a plain string.
        Dim cmdText As String = <![CDATA[
            SELECT *
            FROM SafetyScore
            WHERE ID=@scoreId
            ]]>.Value
        ' The connection is disposed at End Using, which also happens when the constructor throws
        ' below.
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(cmdText, conn)
            cmd.Parameters.AddWithValue("@scoreId", scoreId)
            Dim dReader As SqlDataReader = cmd.ExecuteReader
            ' ID is matched with equality, so at most the first returned row is loaded.
            If dReader.Read Then
                _Load(dReader)
            Else
                ' If no row matches, construction fails, so an object built this way never holds
                ' an ID that has no stored row.
                Throw New ArgumentOutOfRangeException("scoreId", "Cannot find specified safety score.")
            End If
        End Using
    End Sub

    ''' <summary>Default constructor necessary to use literal object initializers in code.</summary>
    Sub New()

    End Sub

    'Factory
    ''' <summary>Delete an existing safety score record.</summary>
    ''' <param name="scoreId">Survey ID #.</param>
    Public Shared Sub Delete(scoreId As Integer)
        ' The ID is the only input; nothing on an instance is touched, so a loaded object keeps
        ' its values after its row is deleted.
        Dim cmdText As String = "DELETE FROM SafetyScore WHERE ID=@scoreId"
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(cmdText, conn)
            ' The parameter name has no leading @ here; SqlClient accepts either form.
            cmd.Parameters.AddWithValue("scoreId", scoreId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    'Properties
    Private _contractId As Integer
    ''' <summary>Related service contract ID #.</summary>
    Public Property contractId As Integer
        Get
            Return _contractId
        End Get
        Set(value As Integer)
            _contractId = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the current date with no time part, so a new object built with the default
    ''' constructor is dated today.
    ''' </summary>
    Private _scoreDate As Date = Today
    ''' <summary>Date of survey.</summary>
    Public Property scoreDate As Date
        Get
            Return _scoreDate
        End Get
        Set(value As Date)
            _scoreDate = value
        End Set
    End Property

    Private _score1 As Double
    ''' <summary>Score number 1.</summary>
    Public Property score1 As Double
        Get
            Return _score1
        End Get
        Set(value As Double)
            _score1 = value
        End Set
    End Property

    Private _score2 As Double
    ''' <summary>Score number 2.</summary>
    Public Property score2 As Double
        Get
            Return _score2
        End Get
        Set(value As Double)
            _score2 = value
        End Set
    End Property

    Private _score3 As Double
    ''' <summary>Score number 3.</summary>
    Public Property score3 As Double
        Get
            Return _score3
        End Get
        Set(value As Double)
            _score3 = value
        End Set
    End Property

    Private _score4 As Double
    ''' <summary>Score number 4.</summary>
    Public Property score4 As Double
        Get
            Return _score4
        End Get
        Set(value As Double)
            _score4 = value
        End Set
    End Property

    Private _score5 As Double
    ''' <summary>Score number 5.</summary>
    Public Property score5 As Double
        Get
            Return _score5
        End Get
        Set(value As Double)
            _score5 = value
        End Set
    End Property

    Private _score6 As Double
    ''' <summary>Score number 6.</summary>
    Public Property score6 As Double
        Get
            Return _score6
        End Get
        Set(value As Double)
            _score6 = value
        End Set
    End Property

    Private _score7 As Double
    ''' <summary>Score number 7.</summary>
    Public Property score7 As Double
        Get
            Return _score7
        End Get
        Set(value As Double)
            _score7 = value
        End Set
    End Property

    Private _score8 As Double
    ''' <summary>Score number 8.</summary>
    Public Property score8 As Double
        Get
            Return _score8
        End Get
        Set(value As Double)
            _score8 = value
        End Set
    End Property

    Private _score9 As Double
    ''' <summary>Score number 9.</summary>
    Public Property score9 As Double
        Get
            Return _score9
        End Get
        Set(value As Double)
            _score9 = value
        End Set
    End Property

    Private _score10 As Double
    ''' <summary>Score number 10.</summary>
    Public Property score10 As Double
        Get
            Return _score10
        End Get
        Set(value As Double)
            _score10 = value
        End Set
    End Property


    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so a new record's notes column gets text, not
    ''' NULL.
    ''' </summary>
    Private _notes As String = ""
    ''' <summary>Additional notes.</summary>
    Public Property notes As String
        Get
            Return _notes
        End Get
        Set(value As String)
            _notes = value
        End Set
    End Property

    Private _customer As Customer
    ''' <summary>Related customer.</summary>
    Public ReadOnly Property customer As Customer
        Get
            ' The first read runs a query; later reads return the cached customer.
            _LoadCustomer()
            Return _customer
        End Get
    End Property
    Private Sub _LoadCustomer()
        ' Once a customer is cached it is kept, so a later change to contractId doesn't reload it
        ' here.
        If _customer IsNot Nothing Then Exit Sub
        Dim cmdText As String = "SELECT CustomerID FROM ServiceContract WHERE ID=@contractId"
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(cmdText, conn)
            ' VB names are case-insensitive, so contractID is the same contractId property.
            cmd.Parameters.AddWithValue("contractId", contractID)
            ' The contract's CustomerID scalar is converted with CInt and passed to the Customer
            ' constructor.
            _customer = New Customer(CInt(cmd.ExecuteScalar))
        End Using
    End Sub
    ''' <summary>
    ''' Zero marks a record that hasn't been inserted yet; Save uses it to choose between Create and
    ''' Update.
    ''' </summary>
    Private _id As Integer = 0
    Public ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property
    Private _enteredDate As Date
    Public ReadOnly Property enteredDate As Date
        Get
            Return _enteredDate
        End Get
    End Property
    Private _enteredBy As String
    Public ReadOnly Property enteredBy As String
        Get
            Return _enteredBy
        End Get
    End Property
    Private _editedDate As Date
    Public ReadOnly Property editedDate As Date
        Get
            Return _editedDate
        End Get
    End Property
    Private _editedBy As String
    Public ReadOnly Property editedBy As String
        Get
            Return _editedBy
        End Get
    End Property
    ''' <summary>
    ''' Fills the fields from the current reader row; the assignments to contractId through score8
    ''' and notes go through the property setters.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        ' These reader values are converted implicitly to the field types, so a NULL in any of
        ' these columns makes the assignment fail.
        _id = dReader("ID")
        contractId = dReader("ContractID")
        scoreDate = dReader("ScoreDate")
        score1 = dReader("Score1")
        score2 = dReader("Score2")
        score3 = dReader("Score3")
        score4 = dReader("Score4")
        score5 = dReader("Score5")
        score6 = dReader("Score6")
        score7 = dReader("Score7")
        score8 = dReader("Score8")
        notes = dReader("Notes")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
        ' Score9 and Score10 are read only when the company setting isOBDAVIO is on. Otherwise
        ' they keep their default of 0.
        If CompanySettings.LoadCached.isOBDAVIO Then
            score9 = Conversion.ToDouble(dReader("Score9"))
            score10 = Conversion.ToDouble(dReader("Score10"))
        End If
    End Sub
    'Methods
    ''' <summary>Create a new safety score record.</summary>
    ''' <param name="createdBy">Name of user entering the record.</param>
    ''' <param name="customer">Related customer.</param>
    Public Sub Create(createdBy As String, Optional customer As Customer = Nothing)
        ' The setting is read once, so the column list and the value list are always rewritten
        ' from the same value.
        Dim isOBDAVIO As Boolean = CompanySettings.LoadCached.isOBDAVIO
        ' With the setting off, both lists end at EditedDate and hold 15 entries each. With it on,
        ' the leading commas in the replacement text append Score9 and Score10 to each list,
        ' giving 17 and 17.
        Dim cmdText As String = "
            INSERT INTO SafetyScore (
                ContractId, ScoreDate, Notes,
                Score1, Score2, Score3, Score4, 
                Score5, Score6, Score7, Score8,
                EnteredBy, EnteredDate, EditedBy, EditedDate
                @tcsfields)
            VALUES (
                @contractId, @scoreDate, @notes,
                @score1, @score2, @score3, @score4, 
                @score5, @score6, @score7, @score8,
                @modifiedBy, GETDATE(), @modifiedBy, GETDATE()
                @tcsparams);
            SELECT @@IDENTITY;".Replace("@tcsfields", If(isOBDAVIO, ",Score9, Score10", "")).Replace("@tcsparams", If(isOBDAVIO, ",@score9, @score10", ""))
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(cmdText, conn)
            ' createdBy fills @modifiedBy, which the insert uses for both EnteredBy and EditedBy.
            _AddParams(cmd.Parameters, createdBy)
            ' Setting _id here means a later Save on this object runs Update instead of inserting
            ' again.
            _id = cmd.ExecuteScalar
        End Using
        ' When no customer is passed, one is taken from a ServiceContract built from contractId;
        ' passing one skips that step.
        If customer Is Nothing Then customer = New ServiceContract(contractID).customer
        ' Issues are checked after every insert, using the scores just written.
        _AddIssues(customer)
    End Sub
    ''' <summary>
    ''' Compares 18 values: the five audit and id fields, contractId, scoreDate, all ten scores and
    ''' notes. The customer is not compared, and the Doubles must match exactly.
    ''' </summary>
    Public Function IsEqualTo(other As SafetyScore) As Boolean
        Dim tests As New List(Of Boolean)
        With Me
            tests.Add(.id = other.id)
            tests.Add(.enteredDate = other.enteredDate)
            tests.Add(.enteredBy = other.enteredBy)
            tests.Add(.editedDate = other.editedDate)
            tests.Add(.editedBy = other.editedBy)
            tests.Add(.contractId = other.contractId)
            tests.Add(.scoreDate = other.scoreDate)
            tests.Add(.score1 = other.score1)
            tests.Add(.score2 = other.score2)
            tests.Add(.score3 = other.score3)
            tests.Add(.score4 = other.score4)
            tests.Add(.score5 = other.score5)
            tests.Add(.score6 = other.score6)
            tests.Add(.score7 = other.score7)
            tests.Add(.score8 = other.score8)
            tests.Add(.score9 = other.score9)
            tests.Add(.score10 = other.score10)
            tests.Add(.notes = other.notes)
        End With
        ' True only when none of the comparisons above came out False.
        Return Not tests.Contains(False)
    End Function

    ''' <summary>
    ''' Chooses the operation from _id: 0 means never inserted, so Create runs; any other value runs
    ''' Update on that row.
    ''' </summary>
    Public Sub Save(modifiedBy As String, Optional customer As Customer = Nothing)
        If Me._id = 0 Then
            Me.Create(modifiedBy, customer)
        Else
            Me.Update(modifiedBy, customer)
        End If
    End Sub
    ''' <summary>Update details for an existing safety score record.</summary>
    ''' <param name="modifiedBy">Name of user modifying the record.</param>
    ''' <param name="customer">Related customer.</param>
    Public Sub Update(modifiedBy As String, Optional customer As Customer = Nothing)
        ' The same one-time read of the setting as in Create decides whether Score9 and Score10
        ' are set.
        Dim isOBDAVIO As Boolean = CompanySettings.LoadCached.isOBDAVIO
        ' With the setting on, the replacement adds ",Score9=@score9, Score10=@score10" after
        ' EditedDate. EnteredBy and EnteredDate are never changed by an update.
        Dim cmdText As String = "
            UPDATE SafetyScore
            SET ContractId=@contractId, ScoreDate=@scoreDate, Notes=@notes,
                Score1=@score1, Score2=@score2, Score3=@score3, Score4=@score4, 
                Score5=@score5, Score6=@score6, Score7=@score7, Score8=@score8,
                EditedBy=@modifiedBy, EditedDate=GETDATE()
                @tcsfields
            WHERE ID=@scoreId;".Replace("@tcsfields", If(isOBDAVIO, ",Score9=@score9, Score10=@score10", ""))
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(cmdText, conn)
            _AddParams(cmd.Parameters, modifiedBy)
            cmd.ExecuteNonQuery()
        End Using
        If customer Is Nothing Then customer = New ServiceContract(contractID).customer
        ' Like Create, every update checks the scores again and may raise issues.
        _AddIssues(customer)
    End Sub
    Private Sub _AddIssue(title As String, description As String)
        ' The issue carries the contract, this record's ID and a description prefixed with the
        ' score date. It is due 60 days after the current moment.
        Dim issue As New AutoIssue(title) With {.contractID = contractID, _
                                                                    .category = "Safety Score", _
                                                                     .itemId = _id, _
                                                                     .itemDesc = scoreDate.Format("M/d/yyyy") & " - " & title, _
                                                                     .dueDate = DateAdd("d", 60, Now), _
                                                                     .description = description}
        issue.CreateUnique()
    End Sub
    ''' <summary>
    ''' The threshold for each of the ten scores comes from the matching entry of the cached
    ''' settings array, index 0 for score1 through index 9 for score10.
    ''' </summary>
    Private Sub _AddIssues(customer As Customer)
        Dim settings As CompanySettings.SafetyScore() = CompanySettings.LoadCached.scores
        ' All ten scores are checked even when the setting is off; then score9 and score10 hold
        ' whatever the object has, 0 for a record loaded from the table.
        Dim values As Double() = {score1, score2, score3, score4, score5, score6, score7, score8, score9, score10}
        For i As Integer = 0 To 9
            ' The passenger threshold wins when the customer is a passenger carrier; otherwise
            ' hasmat selects the hazmat threshold; otherwise the general one applies.
            Dim maxPermitted As Double = If(customer.passengerCarrier, settings(i).passenger, If(customer.hasmat, settings(i).hazmat, settings(i).general))
            ' The test is inclusive. For example, a score of 5 against a threshold of 5 raises an
            ' issue, while 4.9 does not.
            If values(i) >= maxPermitted Then
                Dim title As String = "Safety Score: " & settings(i).name
                ' For example, a setting named X, a value of 7 and a threshold of 5 give "(AUTO
                ' ISSUE) Safety Score - X (7) above Threshold (5)."
                Dim description As String = "(AUTO ISSUE) Safety Score - " & settings(i).name & " (" & values(i) & ") above Threshold (" & maxPermitted & ")."
                _AddIssue(title, description)
            End If
        Next
    End Sub
    ''' <summary>
    ''' One parameter set serves both the insert and the update. The insert never references
    ''' scoreId, and Score9 and Score10 appear in the SQL only when the setting is on.
    ''' </summary>
    Private Sub _AddParams(params As SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithValue("modifiedBy", modifiedBy)
            .AddWithValue("contractId", contractId)
            .AddWithValue("scoreId", _id)
            .AddWithValue("scoreDate", scoreDate)
            .AddWithValue("score1", score1)
            .AddWithValue("score2", score2)
            .AddWithValue("score3", score3)
            .AddWithValue("score4", score4)
            .AddWithValue("score5", score5)
            .AddWithValue("score6", score6)
            .AddWithValue("score7", score7)
            .AddWithValue("score8", score8)
            ' Unlike the other scores, the last two go through AddWithSafeValue.
            .AddWithSafeValue("score9", score9)
            .AddWithSafeValue("score10", score10)
            .AddWithValue("notes", notes)
        End With
    End Sub
End Class
