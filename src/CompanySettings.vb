' Loads the single company configuration and its ten safety-score definitions from the database,
' and writes edits back. The constructor runs one query that cross-joins the Company and
' SafetyScoreSetup tables, hands the first row to _Load, and stores the instance as the shared
' copy that LoadCached returns. Update also replaces that shared copy with the instance it saves.
' Update writes most properties and all scores in one batch, then writes the logo in a second
' statement only if the logo setter has run since loading. _Load must set the company code before
' it touches logoFilePath, because the temp folder the logo is written to depends on that code.
Imports System.Data.SqlClient
Imports nsoftware.InQB

Public Class CompanySettings
    ''' <summary>
    ''' Database row ID. It stays 0 until _Load runs, and Save checks it for a positive value.
    ''' </summary>
    Public ReadOnly Property id As Int32
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' Database server clock minus local clock, captured once during _Load. For example, a server
    ''' time of 10:05:00 and a local time of 10:00:00 give +5 minutes, so adding this to Now()
    ''' estimates the server's current time.
    ''' </summary>
    Public ReadOnly Property serverTimeDifference As TimeSpan
        Get
            Return _serverTimeDifference
        End Get
    End Property

    ''' <summary>
    ''' Set only by _Load and never written by Update, so changes to the column reach this class
    ''' only on a fresh load.
    ''' </summary>
    Public ReadOnly Property WebAppBaseUrl As String
        Get
            Return _WebAppBaseUrl
        End Get
    End Property

    ''' <summary>
    ''' Safety Score Setup - Allows for definition of up to 10 custom scores
    ''' </summary>
    ''' <remarks>UI may or may not display all of these - they may or may not require more than one
    ''' numeric value (for example, could have Preventable, Chargeable, etc.)</remarks>
    Public Structure SafetyScore
        Public name As String
        Public passenger As Double
        Public hazmat As Double
        Public general As Double

        ''' <summary>
        ''' Value equality over all four fields, with the doubles compared exactly. Two scores whose
        ''' numbers differ only by rounding, such as 0.1+0.2 and 0.3, do not compare equal.
        ''' </summary>
        Public Shared Operator =(a As SafetyScore, b As SafetyScore) As Boolean
            Return (a.name = b.name AndAlso a.passenger = b.passenger AndAlso a.hazmat = b.hazmat AndAlso a.general = b.general)
        End Operator

        Public Shared Operator <>(a As SafetyScore, b As SafetyScore) As Boolean
            ' Defined as the negation of = so that the two operators cannot disagree.
            Return Not (a = b)
        End Operator
    End Structure

    Public Property name As String

    Public Property phone As String

    Public Property fax As String

    Public Property website As String

    Public Property email As String

    Public Property address1 As String

    Public Property address2 As String

    Public Property city As String

    Public Property state As String

    Public Property zip As String

    Public Property keypressDelay As Int32

    Public Property taxRate As Double

    Public Property filePreviewMaxSize As Integer

    Public Property logoFilename As String

    ''' <summary>
    ''' Each read rebuilds the path from the system temp folder, a subfolder and logoFilename, and
    ''' creates the folder if it is missing. Reading this property can therefore touch the disk.
    ''' </summary>
    Public ReadOnly Property logoFilePath As String
        Get
            ' The subfolder depends on isOBDAVIO, which reads _CompanyCode. That field must be
            ' set before this getter runs.
            Dim path = IO.Path.GetTempPath + If(isOBDAVIO, "CAMS\", "Tech\")

            If Not IO.Directory.Exists(path) Then
                IO.Directory.CreateDirectory(path)
            End If

            ' The subfolder literal ends in a backslash, so plain concatenation gives a path such
            ' as <temp>\Tech\<logoFilename>.
            Return path + logoFilename
        End Get
    End Property

    ''' <summary>
    ''' Width divided by height of the logo. It is filled from the LogoRatio column on load and
    ''' recomputed by the logo setter; outside code can only read it, while the class writes its
    ''' backing field.
    ''' </summary>
    Public ReadOnly Property logoRatio As Double

    Public Property logo As Image
        Get
            Return _logo
        End Get
        Set(value As Image)
            ' This flag is what makes Update run its second, logo-only statement.
            _logoWasChanged = True
            ' VB's / operator yields a Double even for integer sizes: a 200x100 image gives 2.0,
            ' and a 100x300 image gives about 0.333. Assigning Nothing throws here, after the flag
            ' is already set but before _logo changes.
            _logoRatio = value.Width / value.Height
            _logo = value
        End Set
    End Property

    ''' <summary>
    ''' Each email setting is a sender id, a subject and a body, and the first two groups also carry
    ''' a send flag. The same names appear as SQL parameters in Update, as column reads in _Load and
    ''' in the UPDATE text. Adding a setting means touching all three places.
    ''' </summary>
    Public Property dpqCompleteSendEmail As Boolean

    Public Property dpqCompleteEmailFromId As Integer

    Public Property dpqCompleteEmailSubject As String

    Public Property dpqCompleteEmailBody As String

    Public Property drugTestChangedSendEmail As Boolean

    Public Property drugTestChangedEmailFromId As Integer

    Public Property drugTestChangedEmailSubject As String

    Public Property drugTestChangedEmailBody As String

    Public Property emailDrugSelectionSummaryFromId As Integer
    Public Property emailDrugSelectionSummarySubject As String
    Public Property emailDrugSelectionSummaryBody As String

    Public Property emailDrugSelectionDetailsFromId As Integer
    Public Property emailDrugSelectionDetailsSubject As String
    Public Property emailDrugSelectionDetailsBody As String

    Public Property emailWebAppSubmittedFromId As Integer
    Public Property emailWebAppSubmittedSubject As String
    Public Property emailWebAppSubmittedBody As String

    Public Property emailSPHRequestFromId As Integer
    Public Property emailSPHRequestSubject As String
    Public Property emailSPHRequestBody As String

    Public Property emailSPHResponseReviewFromId As Integer
    Public Property emailSPHResponseReviewSubject As String
    Public Property emailSPHResponseReviewBody As String

    Public Property emailContractServicesChangedFromId As Integer
    Public Property emailContractServicesChangedSubject As String
    Public Property emailContractServicesChangedBody As String

    Public Property emailReassignDriverFromId As Integer
    Public Property emailReassignDriverSubject As String
    Public Property emailReassignDriverBody As String

    Public Property emailReassignedDriverFromId As Integer
    Public Property emailReassignedDriverSubject As String
    Public Property emailReassignedDriverBody As String

    Public Property emailDrugTestScheduledFromId As Integer
    Public Property emailDrugTestScheduledSubject As String
    Public Property emailDrugTestScheduledBody As String

    Public Property emailDriverAppLinkFromId As Integer
    Public Property emailDriverAppLinkSubject As String
    Public Property emailDriverAppLinkBody As String

    Public Property emailNewDriverFromId As Integer
    Public Property emailNewDriverSubject As String
    Public Property emailNewDriverBody As String

    ''' <summary>
    ''' Raw three-character codes as stored in Company. The *Count properties translate them into
    ''' numbers. They are loaded but not written by Update.
    ''' </summary>
    Public Property limitClients As String
    Public Property limitDrivers As String
    Public Property limitVehicles As String

    ''' <summary>
    ''' Loaded and saved like the email groups, except drugRandomizer, which _Load reads and Update
    ''' never writes. The server port is kept as a string.
    ''' </summary>
    Public Property automationServerPoll As Integer
    Public Property automationServerEmailFrom As String
    Public Property automationServerEmailServer As String
    Public Property automationServerEmailServerPort As String
    Public Property automationServerEmailUser As String
    Public Property automationServerEmailPassword As String
    Public Property automationServerEmailFooter As String
    Public Property drugRandomizer As Boolean
    Public Property automationServerEmailUseSSLTLS As Boolean
    Public Property automationServerEmailLicenseCode As String

    ''' <summary>
    ''' Read in _Load and written back by Update, with no change in between.
    ''' </summary>
    Public Property QBConnectionStringURL As String
    Public Property QBConnectionStringUser As String
    Public Property QBConnectionStringPW As String

    ' Computed fields and ctor-loaded items
    Private Shared _cached As CompanySettings

    ''' <summary>
    ''' Stays 0 until _Load assigns the row ID. Save relies on this value to tell a loaded instance
    ''' from an unloaded one.
    ''' </summary>
    Private _id As Integer = 0

    Private _WebAppBaseUrl As String = ""

    ''' <summary>
    ''' Difference captured once at load time. Later drift between the two clocks is not tracked.
    ''' </summary>
    Private _serverTimeDifference As TimeSpan

    Private _logo As Image

    ''' <summary>
    ''' Set by the logo setter and cleared by _Load. Update does not clear it, so every later Update
    ''' on the same instance writes the logo again.
    ''' </summary>
    Private _logoWasChanged As Boolean = False

    ''' <summary>
    ''' Assigned first in _Load. Until then it is Nothing, which makes isOBDAVIO false and sends
    ''' logoFilePath to the other subfolder.
    ''' </summary>
    Private _CompanyCode As String

    ''' <summary>
    ''' True only when the loaded company code equals this one fixed literal. The result chooses the
    ''' temp subfolder used for the logo file.
    ''' </summary>
    Public ReadOnly Property isOBDAVIO() As Boolean
        Get
            Return (_CompanyCode = "stir wiweqi")
        End Get
    End Property

    ''' <summary>
    ''' All three count properties decode their code on every read through _ConvertLimit. An
    ''' unrecognised code yields 0.
    ''' </summary>
    Public ReadOnly Property limitClientsCount() As Integer
        Get
            Return _ConvertLimit(limitClients)
        End Get
    End Property

    Public ReadOnly Property limitDriversCount() As Integer
        Get
            Return _ConvertLimit(limitDrivers)
        End Get
    End Property

    Public ReadOnly Property limitVehiclesCount() As Integer
        Get
            Return _ConvertLimit(limitVehicles)
        End Get
    End Property

    ''' <summary>
    ''' Load the CompanySettings Class instance only once per app instance
    ''' </summary>
    Public Shared Function LoadCached() As CompanySettings
        ' Returns the shared instance if one exists, otherwise builds a new one. The constructor
        ' itself stores the new instance in _cached, so this method does not need to. A failed
        ' construction leaves the cache unchanged, and the next call tries again.
        Return If(_cached Is Nothing, New CompanySettings(), _cached)
    End Function

    ''' <summary>
    ''' Ten elements, indexes 0 to 9, which match the Score1 to Score10 column groups in
    ''' SafetyScoreSetup. Both the load loop and the save loop walk the array with UBound, so its
    ''' size must match the columns.
    ''' </summary>
    Public scores(9) As SafetyScore

    ''' <summary>
    ''' Every construction queries the database, whether or not a cached instance already exists.
    ''' Only LoadCached avoids the round trip.
    ''' </summary>
    Public Sub New()
        Using dbConnection As New SqlConnection(Database.ConnectionString)
            dbConnection.Open()

            ' The JOIN ON 1=1 pairs every Company row with every SafetyScoreSetup row, and
            ' GETDATE() adds the server clock to the same row. With one row in each table, this
            ' yields exactly the single combined row that _Load expects.
            Dim sqlCmd = New SqlCommand("SELECT GETDATE() AS ServerTime,*
                FROM Company JOIN SafetyScoreSetup ON 1=1", dbConnection)

            Dim dReader As SqlDataReader = sqlCmd.ExecuteReader()

            ' If either table is empty, the join yields no row, and construction fails with this
            ' exception. If there is more than one row, only the first is read.
            If Not dReader.Read() Then
                Throw New ApplicationException("Unable to load company settings.")
            End If

            ' Runs while the reader is still open, since _Load reads columns straight from it. Any
            ' missing column, or a DBNull in a CType-converted column, throws out of the
            ' constructor.
            _Load(dReader)
        End Using

        ' Done only after _Load succeeds, so a partly loaded object never becomes the shared
        ' instance.
        _cached = Me
    End Sub

    Public Sub Save()
        ' Debug.Assert only runs in debug builds. In release builds Save goes straight to Update
        ' even on an unloaded instance.
        Debug.Assert(_id > 0)

        Update()
    End Sub

    Public Sub Update()
        ' Two UPDATE statements run as one batch. Neither has a WHERE clause, so each writes every
        ' row of its table. This fits the single-row layout the constructor reads. LimitClients,
        ' LimitDrivers, LimitVehicles, WebAppBaseUrl and DrugRandomizer are absent, so in-memory
        ' changes to them are not saved.
        Dim sql As String = "
            UPDATE Company SET
                Name=@name, Phone=@phone, Fax=@fax, Website=@website, Email=@email,
                Address1=@address1, Address2=@address2, City=@city, State=@state, Zip=@zip,
                KeyPressDelay=@keypressDelay, TaxRate=@taxRate, FilePreviewMaxSize=@filePreviewMaxSize,
                AutomationServerPoll = @automationServerPoll,
                AutomationServerEmailFrom = @automationServerEmailFrom,
                AutomationServerEmailServer = @automationServerEmailServer,
                AutomationServerEmailServerPort = @automationServerEmailServerPort,
                AutomationServerEmailUser = @automationServerEmailUser,
                AutomationServerEmailPassword = @automationServerEmailPassword,
                AutomationServerEmailFooter = @automationServerEmailFooter,
                AutomationServerEmailUseSSLTLS = @automationServerEmailUseSSLTLS,
                AutomationServerEmailLicenseCode = @automationServerEmailLicenseCode,
                DrugTestChangedSendEmail = @drugTestChangedSendEmail,
                DrugTestChangedEmailFromId = @drugTestChangedEmailFromId,
                DrugTestChangedEmailSubject = @drugTestChangedEmailSubject,
                DrugTestChangedEmailBody = @drugTestChangedEmailBody,
                QBConnectionStringURL = @QBConnectionStringURL,
                QBConnectionStringUser = @QBConnectionStringUser,
                QBConnectionStringPW = @QBConnectionStringPW,
                DPQCompleteSendEmail = @dpqCompleteSendEmail,
                DPQCompleteEmailFromId = @dpqCompleteEmailFromId,
                DPQCompleteEmailSubject = @dpqCompleteEmailSubject,
                DPQCompleteEmailBody = @dpqCompleteEmailBody,
                emailDrugSelectionSummaryFromId = @emailDrugSelectionSummaryFromId,
                emailDrugSelectionSummarySubject = @emailDrugSelectionSummarySubject,
                emailDrugSelectionSummaryBody = @emailDrugSelectionSummaryBody,
                emailDrugSelectionDetailsFromId = @emailDrugSelectionDetailsFromId,
                emailDrugSelectionDetailsSubject = @emailDrugSelectionDetailsSubject,
                emailDrugSelectionDetailsBody = @emailDrugSelectionDetailsBody,
                emailWebAppSubmittedFromId = @emailWebappSubmittedFromId,
                emailWebAppSubmittedSubject = @emailWebAppSubmittedSubject,
                emailWebAppSubmittedBody = @emailWebAppSubmittedBody,
                emailSPHRequestFromId = @emailSPHRequestFromId,
                emailSPHRequestSubject = @emailSPHRequestSubject,
                emailSPHRequestBody = @emailSPHRequestBody,
                emailSPHResponseReviewFromId = @emailSPHResponseReviewFromId,
                emailSPHResponseReviewSubject = @emailSPHResponseReviewSubject,
                emailSPHResponseReviewBody = @emailSPHResponseReviewBody,
                emailContractServicesChangedFromId = @emailContractServicesChangedFromId,
                emailContractServicesChangedSubject = @emailContractServicesChangedSubject,
                emailContractServicesChangedBody = @emailContractServicesChangedBody,
                emailReassignDriverFromId=@emailReassignDriverFromId,
                emailReassignDriverSubject=@emailReassignDriverSubject,
                emailReassignDriverBody=@emailReassignDriverBody,
                emailReassignedDriverFromId=@emailReassignedDriverFromId,
                emailReassignedDriverSubject=@emailReassignedDriverSubject,
                emailReassignedDriverBody=@emailReassignedDriverBody,
                emailDrugTestScheduledFromId=@emailDrugTestScheduledFromId,
                emailDrugTestScheduledSubject=@emailDrugTestScheduledSubject,
                emailDrugTestScheduledBody=@emailDrugTestScheduledBody,
                emailDriverAppLinkFromId=@emailDriverAppLinkFromId,
                emailDriverAppLinkSubject=@emailDriverAppLinkSubject,
                emailDriverAppLinkBody=@emailDriverAppLinkBody,
                emailNewDriverFromId=@emailNewDriverFromId,
                emailNewDriverSubject=@emailNewDriverSubject,
                emailNewDriverBody=@emailNewDriverBody;
            UPDATE SafetyScoreSetup SET
                Score1Name=@score1Name, Score1Passenger=@score1Passenger,
                Score1Hazmat=@score1Hazmat, Score1=@score1General,
                Score2Name=@score2Name, Score2Passenger=@score2Passenger,
                Score2Hazmat=@score2Hazmat, Score2=@score2General,
                Score3Name=@score3Name, Score3Passenger=@score3Passenger,
                Score3Hazmat=@score3Hazmat, Score3=@score3General,
                Score4Name=@score4Name, Score4Passenger=@score4Passenger,
                Score4Hazmat=@score4Hazmat, Score4=@score4General,
                Score5Name=@score5Name, Score5Passenger=@score5Passenger,
                Score5Hazmat=@score5Hazmat, Score5=@score5General,
                Score6Name=@score6Name, Score6Passenger=@score6Passenger,
                Score6Hazmat=@score6Hazmat, Score6=@score6General,
                Score7Name=@score7Name, Score7Passenger=@score7Passenger,
                Score7Hazmat=@score7Hazmat, Score7=@score7General,
                Score8Name=@score8Name, Score8Passenger=@score8Passenger,
                Score8Hazmat=@score8Hazmat, Score8=@score8General,
                Score9Name=@score9Name, Score9Passenger=@score9Passenger,
                Score9Hazmat=@score9Hazmat, Score9=@score9General,
                Score10Name=@score10Name, Score10Passenger=@score10Passenger,
                Score10Hazmat=@score10Hazmat, Score10=@score10General"

        Using dbConnection As New SqlConnection(Database.ConnectionString)
            dbConnection.Open()

            Dim sqlCmd = New SqlCommand(sql, dbConnection)

            ' Parameter names must match the @names in the SQL text. The order they are added in
            ' does not matter.
            With sqlCmd.Parameters
                .AddWithValue("name", name)
                .AddWithValue("phone", phone)
                .AddWithValue("fax", fax)
                .AddWithValue("website", website)
                .AddWithValue("email", email)
                .AddWithValue("address1", address1)
                .AddWithValue("address2", address2)
                .AddWithValue("city", city)
                .AddWithValue("state", state)
                .AddWithValue("zip", zip)
                .AddWithValue("keypressDelay", keypressDelay)
                .AddWithValue("taxRate", taxRate)
                .AddWithValue("filePreviewMaxSize", filePreviewMaxSize)
                .AddWithValue("dpqCompleteSendEmail", dpqCompleteSendEmail)
                .AddWithValue("dpqCompleteEmailFromId", dpqCompleteEmailFromId)
                .AddWithValue("dpqCompleteEmailSubject", dpqCompleteEmailSubject)
                .AddWithValue("dpqCompleteEmailBody", dpqCompleteEmailBody)
                .AddWithValue("automationServerPoll", automationServerPoll)
                .AddWithValue("automationServerEmailFrom", automationServerEmailFrom)
                .AddWithValue("automationServerEmailServer", automationServerEmailServer)
                .AddWithValue("automationServerEmailServerPort", automationServerEmailServerPort)
                .AddWithValue("automationServerEmailUser", automationServerEmailUser)
                .AddWithValue("automationServerEmailPassword", automationServerEmailPassword)
                .AddWithValue("automationServerEmailFooter", automationServerEmailFooter)
                .AddWithValue("automationServerEmailUseSSLTLS", automationServerEmailUseSSLTLS)
                .AddWithValue("automationServerEmailLicenseCode", automationServerEmailLicenseCode)
                .AddWithValue("drugTestChangedSendEmail", drugTestChangedSendEmail)
                .AddWithValue("drugTestChangedEmailFromId", drugTestChangedEmailFromId)
                .AddWithValue("drugTestChangedEmailSubject", drugTestChangedEmailSubject)
                .AddWithValue("drugTestChangedEmailBody", drugTestChangedEmailBody)
                .AddWithValue("QBConnectionStringURL", QBConnectionStringURL)
                .AddWithValue("QBConnectionStringUser", QBConnectionStringUser)
                .AddWithValue("QBConnectionStringPW", QBConnectionStringPW)
                .AddWithValue("emailDrugSelectionSummaryFromId", emailDrugSelectionSummaryFromId)
                .AddWithValue("emailDrugSelectionSummarySubject", emailDrugSelectionSummarySubject)
                .AddWithValue("emailDrugSelectionSummaryBody", emailDrugSelectionSummaryBody)
                .AddWithValue("emailDrugSelectionDetailsFromId", emailDrugSelectionDetailsFromId)
                .AddWithValue("emailDrugSelectionDetailsSubject", emailDrugSelectionDetailsSubject)
                .AddWithValue("emailDrugSelectionDetailsBody", emailDrugSelectionDetailsBody)
                .AddWithValue("emailWebAppSubmittedFromId", emailWebAppSubmittedFromId)
                .AddWithValue("emailWebAppSubmittedSubject", emailWebAppSubmittedSubject)
                .AddWithValue("emailWebAppSubmittedBody", emailWebAppSubmittedBody)
                .AddWithValue("emailSPHRequestFromId", emailSPHRequestFromId)
                .AddWithValue("emailSPHRequestSubject", emailSPHRequestSubject)
                .AddWithValue("emailSPHRequestBody", emailSPHRequestBody)

                .AddWithValue("emailSPHResponseReviewFromId", emailSPHResponseReviewFromId)
                .AddWithValue("emailSPHResponseReviewSubject", emailSPHResponseReviewSubject)
                .AddWithValue("emailSPHResponseReviewBody", emailSPHResponseReviewBody)

                .AddWithValue("emailContractServicesChangedFromId", emailContractServicesChangedFromId)
                .AddWithValue("emailContractServicesChangedSubject", emailContractServicesChangedSubject)
                .AddWithValue("emailContractServicesChangedBody", emailContractServicesChangedBody)

                .AddWithValue("emailReassignDriverFromId", emailReassignDriverFromId)
                .AddWithValue("emailReassignDriverSubject", emailReassignDriverSubject)
                .AddWithValue("emailReassignDriverBody", emailReassignDriverBody)


                .AddWithValue("emailReassignedDriverFromId", emailReassignedDriverFromId)
                .AddWithValue("emailReassignedDriverSubject", emailReassignedDriverSubject)
                .AddWithValue("emailReassignedDriverBody", emailReassignedDriverBody)

                .AddWithValue("emailDrugTestScheduledFromId", emailDrugTestScheduledFromId)
                .AddWithValue("emailDrugTestScheduledSubject", emailDrugTestScheduledSubject)
                .AddWithValue("emailDrugTestScheduledBody", emailDrugTestScheduledBody)

                .AddWithValue("emailDriverAppLinkFromId", emailDriverAppLinkFromId)
                .AddWithValue("emailDriverAppLinkSubject", emailDriverAppLinkSubject)
                .AddWithValue("emailDriverAppLinkBody", emailDriverAppLinkBody)


                .AddWithValue("emailNewDriverFromId", emailNewDriverFromId)
                .AddWithValue("emailNewDriverSubject", emailNewDriverSubject)
                .AddWithValue("emailNewDriverBody", emailNewDriverBody)

                ' Builds names such as score1Name, score1Passenger, score1Hazmat and score1General
                ' for i=0. The General value maps to the bare Score1 column in the SQL text.
                For i = 0 To UBound(scores)
                    Dim prefix = "score" + CStr(i + 1)
                    Dim score = scores(i)
                    .AddWithValue(prefix + "Name", score.name)
                    .AddWithValue(prefix + "Passenger", score.passenger)
                    .AddWithValue(prefix + "Hazmat", score.hazmat)
                    .AddWithValue(prefix + "General", score.general)
                Next
            End With

            ' Writes both tables in one round trip. The logo statement below runs separately,
            ' after this one has completed.
            sqlCmd.ExecuteNonQuery()

            ' The same command is reused: its text is replaced, and the earlier parameters stay
            ' attached alongside the three new ones. The new SQL references only the logo
            ' parameters.
            If _logoWasChanged Then
                sqlCmd.CommandText = "UPDATE Company SET LogoFilename=@logoFilename, LogoRatio=@logoRatio, LogoBlob=@logoBlob;"
                sqlCmd.Parameters.AddWithValue("logoFilename", _logoFilename)
                sqlCmd.Parameters.AddWithValue("logoRatio", logoRatio)
                ' The image is re-encoded into bytes here, so what is stored is the current
                ' in-memory image rather than the bytes it was first loaded from.
                sqlCmd.Parameters.AddWithValue("logoBlob", _LoadBytes(_logo))
                sqlCmd.ExecuteNonQuery()
            End If
        End Using

        ' After a save, LoadCached returns this instance, even if it was not the cached one
        ' before.
        _cached = Me
    End Sub

    ''' <summary>
    ''' Three-character limit code
    ''' </summary>
    Private Function _ConvertLimit(code As String) As Integer
        ' Matches the code exactly. For example, "Z34" returns 5 and "D80" returns 20000,
        ' following the table as written.
        Select Case code
            Case "Y78"
                Return 1
            Case "Z34"
                Return 5
            Case "9R5"
                Return 10
            Case "B11"
                Return 20
            Case "J8Z"
                Return 50
            Case "Q69"
                Return 100
            Case "3YB"
                Return 250
            Case "8FF"
                Return 500
            Case "V53"
                Return 1000
            Case "EK4"
                Return 5000
            Case "D80"
                Return 20000
        End Select

        ' Any code not listed, including Nothing, falls through to 0.
        Return 0
    End Function

    Private Sub _Load(dReader As SqlDataReader)
        ' Must come first, because logoFilePath below depends on isOBDAVIO.
        _CompanyCode = dReader("CompanyCode")

        ' Each CType below requires its column to exist and to hold a convertible, non-null value.
        ' Any failure ends _Load part-way, and the constructor then throws.
        _id = CType(dReader("ID"), Integer)

        name = CType(dReader("Name"), String)
        phone = CType(dReader("Phone"), String)
        fax = CType(dReader("Fax"), String)
        website = CType(dReader("Website"), String)
        email = CType(dReader("Email"), String)

        address1 = CType(dReader("Address1"), String)
        address2 = CType(dReader("Address2"), String)

        city = CType(dReader("City"), String)
        state = CType(dReader("State"), String)
        zip = CType(dReader("Zip"), String)

        ' This value is written to the backing field because the public property is read-only.
        _WebAppBaseUrl = CType(dReader("WebAppBaseUrl"), String)

        logoFilename = CType(dReader("LogoFileName"), String)
        ' The stored ratio is used as loaded and is not recomputed from the image.
        _logoRatio = CType(dReader("LogoRatio"), Double)

        ' Decoding happens outside the Try below, so an unreadable blob throws out of the
        ' constructor. Only the disk write is allowed to fail quietly.
        _logo = _LoadImage(CType(dReader("LogoBlob"), Byte()))
        ' Reset here so that a freshly loaded logo is not written back by the next Update.
        _logoWasChanged = False

        'save the image to disk for reports
        Try
            ' Writes the logo to the temp path so that other code can use it as a file. A failure
            ' is logged and loading continues with the image still in memory.
            _logo.Save(logoFilePath)
        Catch ex As Exception
            [Error].Log(ex)
        End Try

        keypressDelay = CType(dReader("KeyPressDelay"), Int32)
        taxRate = CType(dReader("TaxRate"), Double)
        filePreviewMaxSize = CType(dReader("FilePreviewMaxSize"), Integer)

        ' Measured after the query has returned, so the difference also includes the query's
        ' round-trip time.
        _serverTimeDifference = CType(dReader("ServerTime"), DateTime) - Now()

        limitClients = CType(dReader("LimitClients"), String)
        limitDrivers = CType(dReader("LimitDrivers"), String)
        limitVehicles = CType(dReader("LimitVehicles"), String)

        automationServerPoll = CType(dReader("AutomationServerPoll"), Integer)
        automationServerEmailFrom = CType(dReader("AutomationServerEmailFrom"), String)
        automationServerEmailServer = CType(dReader("AutomationServerEmailServer"), String)
        automationServerEmailServerPort = CType(dReader("AutomationServerEmailServerPort"), String)
        automationServerEmailUser = CType(dReader("AutomationServerEmailUser"), String)
        automationServerEmailPassword = CType(dReader("AutomationServerEmailPassword"), String)
        automationServerEmailFooter = CType(dReader("AutomationServerEmailFooter"), String)
        drugRandomizer = CType(dReader("DrugRandomizer"), Boolean)
        automationServerEmailUseSSLTLS = CType(dReader("AutomationServerEmailUseSSLTLS"), Boolean)
        automationServerEmailLicenseCode = CType(dReader("AutomationServerEmailLicenseCode"), String)

        drugTestChangedSendEmail = CType(dReader("DrugTestChangedSendEmail"), Boolean)
        drugTestChangedEmailFromId = CType(dReader("DrugTestChangedEmailFromId"), Integer)
        drugTestChangedEmailSubject = CType(dReader("DrugTestChangedEmailSubject"), String)
        drugTestChangedEmailBody = CType(dReader("DrugTestChangedEmailBody"), String)

        QBConnectionStringURL = CType(dReader("QBConnectionStringURL"), String)
        QBConnectionStringUser = CType(dReader("QBConnectionStringUser"), String)
        QBConnectionStringPW = CType(dReader("QBConnectionStringPW"), String)

        ' The column prefix is capitalised here, but the General value comes from the bare column:
        ' for i=0 the reads are Score1Name, Score1Passenger, Score1Hazmat and Score1.
        For i = 0 To UBound(scores)
            Dim prefix = "Score" + CStr(i + 1)
            ' The With block works on the array element itself, so these assignments change the
            ' stored structure and not a copy.
            With scores(i)
                .name = CType(dReader(prefix + "Name"), String)
                .passenger = CType(dReader(prefix + "Passenger"), Double)
                .hazmat = CType(dReader(prefix + "Hazmat"), Double)
                .general = CType(dReader(prefix), Double)
            End With
        Next

        dpqCompleteSendEmail = CType(dReader("DPQCompleteSendEmail"), Boolean)
        dpqCompleteEmailFromId = CType(dReader("DPQCompleteEmailFromId"), Integer)
        dpqCompleteEmailSubject = CType(dReader("DPQCompleteEmailSubject"), String)
        dpqCompleteEmailBody = CType(dReader("DPQCompleteEmailBody"), String)

        emailDrugSelectionSummaryFromId = CType(dReader("emailDrugSelectionSummaryFromId"), Integer)
        emailDrugSelectionSummarySubject = CType(dReader("emailDrugSelectionSummarySubject"), String)
        emailDrugSelectionSummaryBody = CType(dReader("emailDrugSelectionSummaryBody"), String)

        emailDrugSelectionDetailsFromId = CType(dReader("emailDrugSelectionDetailsFromId"), Integer)
        emailDrugSelectionDetailsSubject = CType(dReader("emailDrugSelectionDetailsSubject"), String)
        emailDrugSelectionDetailsBody = CType(dReader("emailDrugSelectionDetailsBody"), String)

        emailWebAppSubmittedFromId = CType(dReader("emailWebAppSubmittedFromId"), Integer)
        emailWebAppSubmittedSubject = CType(dReader("emailWebAppSubmittedSubject"), String)
        emailWebAppSubmittedBody = CType(dReader("emailWebAppSubmittedBody"), String)

        emailSPHRequestFromId = CType(dReader("emailSPHRequestFromId"), Integer)
        emailSPHRequestSubject = CType(dReader("emailSPHRequestSubject"), String)
        emailSPHRequestBody = CType(dReader("emailSPHRequestBody"), String)

        emailSPHResponseReviewFromId = CType(dReader("emailSPHResponseReviewFromId"), Integer)
        emailSPHResponseReviewSubject = CType(dReader("emailSPHResponseReviewSubject"), String)
        emailSPHResponseReviewBody = CType(dReader("emailSPHResponseReviewBody"), String)

        emailContractServicesChangedFromId = CType(dReader("emailContractServicesChangedFromId"), Integer)
        emailContractServicesChangedSubject = CType(dReader("emailContractServicesChangedSubject"), String)
        emailContractServicesChangedBody = CType(dReader("emailContractServicesChangedBody"), String)


        emailReassignDriverFromId = CType(dReader("emailReassignDriverFromId"), Integer)
        emailReassignDriverSubject = CType(dReader("emailReassignDriverSubject"), String)
        emailReassignDriverBody = CType(dReader("emailReassignDriverBody"), String)

        emailReassignedDriverFromId = CType(dReader("emailReassignedDriverFromId"), Integer)
        emailReassignedDriverSubject = CType(dReader("emailReassignedDriverSubject"), String)
        emailReassignedDriverBody = CType(dReader("emailReassignedDriverBody"), String)

        emailDrugTestScheduledFromId = CType(dReader("emailDrugTestScheduledFromId"), Integer)
        emailDrugTestScheduledSubject = CType(dReader("emailDrugTestScheduledSubject"), String)
        emailDrugTestScheduledBody = CType(dReader("emailDrugTestScheduledBody"), String)

        emailDriverAppLinkFromId = CType(dReader("emailDriverAppLinkFromId"), Integer)
        emailDriverAppLinkSubject = CType(dReader("emailDriverAppLinkSubject"), String)
        emailDriverAppLinkBody = CType(dReader("emailDriverAppLinkBody"), String)


        emailNewDriverFromId = CType(dReader("emailNewDriverFromId"), Integer)
        emailNewDriverSubject = CType(dReader("emailNewDriverSubject"), String)
        emailNewDriverBody = CType(dReader("emailNewDriverBody"), String)
    End Sub

    ''' <summary>
    ''' The MemoryStream is not disposed, because GDI+ images loaded with Image.FromStream need
    ''' their source stream to stay open for as long as the image is used.
    ''' </summary>
    Private Function _LoadImage(bytes As Byte()) As Image
        Dim mem = New IO.MemoryStream(bytes)
        Return Image.FromStream(mem)
    End Function

    Private Function _LoadBytes(src As Image) As Byte()
        ' ImageConverter turns the image into a byte array in its saved format. That array is the
        ' value written to LogoBlob in Update.
        Return New ImageConverter().ConvertTo(src, GetType(Byte()))
    End Function
End Class
