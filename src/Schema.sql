-- Schema of the Logic library's database; the SQL Server stand-in in stubs/SqlServer builds it at start.

CREATE TABLE Accident (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    DriverID INT NULL,
    DriverName NVARCHAR(255) NOT NULL,
    VehicleID INT NULL,
    VehicleDesc NVARCHAR(255) NOT NULL,
    Vehicle2ID INT NULL,
    Vehicle2Desc NVARCHAR(255) NULL,
    Vehicle3ID INT NULL,
    Vehicle3Desc NVARCHAR(255) NULL,
    AccidentDate DATETIME NOT NULL,
    CityState NVARCHAR(255) NOT NULL,
    NumberInjured INT NOT NULL,
    NumberFatal INT NOT NULL,
    VehicleTowed BIT NOT NULL DEFAULT (0),
    HazMatRelease BIT NOT NULL DEFAULT (0),
    AccidentReport BIT NOT NULL DEFAULT (0),
    Recordable BIT NOT NULL DEFAULT (0),
    Cited BIT NULL,
    PostAccidentDocumentation BIT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE AutomationServer_EmailsSent (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    EmailFrom NVARCHAR(255) NULL,
    EmailFromName NVARCHAR(255) NULL,
    EmailFromId INT NULL,
    EmailTo NVARCHAR(MAX) NULL,
    EmailSubject NVARCHAR(255) NULL,
    EmailBody NVARCHAR(MAX) NULL,
    KeepSubject BIT NULL,
    EmailSent BIT NOT NULL DEFAULT (0)
);

CREATE TABLE Company (
    ID INT NOT NULL,
    CompanyCode NVARCHAR(50) NOT NULL,
    Name NVARCHAR(255) NOT NULL,
    Phone NVARCHAR(50) NOT NULL,
    Fax NVARCHAR(50) NOT NULL,
    Website NVARCHAR(255) NOT NULL,
    Email NVARCHAR(255) NOT NULL,
    Address1 NVARCHAR(255) NOT NULL,
    Address2 NVARCHAR(255) NOT NULL,
    City NVARCHAR(255) NOT NULL,
    [State] NVARCHAR(50) NOT NULL,
    Zip NVARCHAR(50) NOT NULL,
    WebAppBaseUrl NVARCHAR(255) NOT NULL,
    LogoFilename NVARCHAR(255) NOT NULL,
    LogoRatio FLOAT NOT NULL,
    LogoBlob VARBINARY(MAX) NOT NULL,
    KeyPressDelay INT NOT NULL,
    TaxRate FLOAT NOT NULL,
    FilePreviewMaxSize INT NOT NULL,
    LimitClients NVARCHAR(50) NOT NULL,
    LimitDrivers NVARCHAR(50) NOT NULL,
    LimitVehicles NVARCHAR(50) NOT NULL,
    AutomationServerPoll INT NOT NULL,
    AutomationServerEmailFrom NVARCHAR(255) NOT NULL,
    AutomationServerEmailServer NVARCHAR(255) NOT NULL,
    AutomationServerEmailServerPort NVARCHAR(50) NOT NULL,
    AutomationServerEmailUser NVARCHAR(255) NOT NULL,
    AutomationServerEmailPassword NVARCHAR(255) NOT NULL,
    AutomationServerEmailFooter NVARCHAR(MAX) NOT NULL,
    AutomationServerEmailUseSSLTLS BIT NOT NULL,
    AutomationServerEmailLicenseCode NVARCHAR(255) NOT NULL,
    DrugRandomizer BIT NOT NULL,
    DrugTestChangedSendEmail BIT NOT NULL,
    DrugTestChangedEmailFromId INT NOT NULL,
    DrugTestChangedEmailSubject NVARCHAR(255) NOT NULL,
    DrugTestChangedEmailBody NVARCHAR(MAX) NOT NULL,
    QBConnectionStringURL NVARCHAR(255) NOT NULL,
    QBConnectionStringUser NVARCHAR(255) NOT NULL,
    QBConnectionStringPW NVARCHAR(255) NOT NULL,
    DPQCompleteSendEmail BIT NOT NULL,
    DPQCompleteEmailFromId INT NOT NULL,
    DPQCompleteEmailSubject NVARCHAR(255) NOT NULL,
    DPQCompleteEmailBody NVARCHAR(MAX) NOT NULL,
    emailDrugSelectionSummaryFromId INT NOT NULL,
    emailDrugSelectionSummarySubject NVARCHAR(255) NOT NULL,
    emailDrugSelectionSummaryBody NVARCHAR(MAX) NOT NULL,
    emailDrugSelectionDetailsFromId INT NOT NULL,
    emailDrugSelectionDetailsSubject NVARCHAR(255) NOT NULL,
    emailDrugSelectionDetailsBody NVARCHAR(MAX) NOT NULL,
    emailWebAppSubmittedFromId INT NOT NULL,
    emailWebAppSubmittedSubject NVARCHAR(255) NOT NULL,
    emailWebAppSubmittedBody NVARCHAR(MAX) NOT NULL,
    emailSPHRequestFromId INT NOT NULL,
    emailSPHRequestSubject NVARCHAR(255) NOT NULL,
    emailSPHRequestBody NVARCHAR(MAX) NOT NULL,
    emailSPHResponseReviewFromId INT NOT NULL,
    emailSPHResponseReviewSubject NVARCHAR(255) NOT NULL,
    emailSPHResponseReviewBody NVARCHAR(MAX) NOT NULL,
    emailContractServicesChangedFromId INT NOT NULL,
    emailContractServicesChangedSubject NVARCHAR(255) NOT NULL,
    emailContractServicesChangedBody NVARCHAR(MAX) NOT NULL,
    emailReassignDriverFromId INT NOT NULL,
    emailReassignDriverSubject NVARCHAR(255) NOT NULL,
    emailReassignDriverBody NVARCHAR(MAX) NOT NULL,
    emailReassignedDriverFromId INT NOT NULL,
    emailReassignedDriverSubject NVARCHAR(255) NOT NULL,
    emailReassignedDriverBody NVARCHAR(MAX) NOT NULL,
    emailDrugTestScheduledFromId INT NOT NULL,
    emailDrugTestScheduledSubject NVARCHAR(255) NOT NULL,
    emailDrugTestScheduledBody NVARCHAR(MAX) NOT NULL,
    emailDriverAppLinkFromId INT NOT NULL,
    emailDriverAppLinkSubject NVARCHAR(255) NOT NULL,
    emailDriverAppLinkBody NVARCHAR(MAX) NOT NULL,
    emailNewDriverFromId INT NOT NULL,
    emailNewDriverSubject NVARCHAR(255) NOT NULL,
    emailNewDriverBody NVARCHAR(MAX) NOT NULL
);

CREATE TABLE CompanyEmails (
    id INT NOT NULL,
    Address NVARCHAR(255) NULL
);

CREATE TABLE ContactTaskType (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    BillableAmount FLOAT NOT NULL,
    QBItemName NVARCHAR(255) NULL,
    DriverPreQual BIT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ContractAgencyMap (
    id INT IDENTITY(1,1) PRIMARY KEY,
    contractId INT NOT NULL,
    agencyId INT NOT NULL
);

CREATE TABLE ContractEndReason (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ContractLoad (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    ContractSpecialistID INT NOT NULL,
    ContractLoad FLOAT NOT NULL,
    ContractOverNight FLOAT NOT NULL,
    TravelLoad FLOAT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ContractNote (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    NoteDate DATETIME NOT NULL,
    Note NVARCHAR(MAX) NOT NULL,
    ShortDescription NVARCHAR(255) NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ContractProfileMap (
    contractId INT NOT NULL,
    profileId INT NOT NULL
);

CREATE TABLE ContractServiceItems (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    InternalCode NVARCHAR(255) NULL,
    CategoryId INT NULL,
    OrderBy INT NULL,
    CustomerContactTypeID INT NULL,
    FrequencyInDays INT NULL,
    BillableMileageItem BIT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ContractServiceMap (
    ServiceContractID INT NOT NULL,
    ServiceItemID INT NOT NULL,
    EditedBy NVARCHAR(100) NULL,
    EditedDate DATETIME NULL,
    Checked BIT NULL
);

CREATE TABLE Customer (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Address1 NVARCHAR(255) NOT NULL,
    Address2 NVARCHAR(255) NOT NULL,
    City NVARCHAR(255) NOT NULL,
    [State] NVARCHAR(50) NOT NULL,
    Zip NVARCHAR(50) NOT NULL,
    Phone1 NVARCHAR(50) NOT NULL,
    Phone1Type NVARCHAR(50) NULL,
    Phone2 NVARCHAR(50) NOT NULL,
    Phone2Type NVARCHAR(50) NULL,
    Fax NVARCHAR(50) NOT NULL,
    Phone3Type NVARCHAR(50) NULL,
    Email NVARCHAR(255) NOT NULL,
    Website NVARCHAR(255) NOT NULL,
    PrimaryContact NVARCHAR(255) NOT NULL,
    PrimaryContactPhone1 NVARCHAR(50) NOT NULL,
    PrimaryContactPhone1Type NVARCHAR(50) NULL,
    PrimaryContactPhone2 NVARCHAR(50) NOT NULL,
    PrimaryContactPhone2Type NVARCHAR(50) NULL,
    PrimaryContactFax NVARCHAR(50) NOT NULL,
    PrimaryContactPhone3Type NVARCHAR(50) NULL,
    PrimaryContactEmail NVARCHAR(255) NOT NULL,
    PrimaryContactAddress NVARCHAR(255) NOT NULL,
    PrimaryContactCity NVARCHAR(255) NOT NULL,
    PrimaryContactState NVARCHAR(50) NOT NULL,
    PrimaryContactZip NVARCHAR(50) NOT NULL,
    SecondaryContact NVARCHAR(255) NOT NULL,
    SecondaryContactPhone1 NVARCHAR(50) NOT NULL,
    SecondaryContactPhone1Type NVARCHAR(50) NULL,
    SecondaryContactPhone2 NVARCHAR(50) NOT NULL,
    SecondaryContactPhone2Type NVARCHAR(50) NULL,
    SecondaryContactFax NVARCHAR(50) NOT NULL,
    SecondaryContactPhone3Type NVARCHAR(50) NULL,
    SecondaryContactEmail NVARCHAR(255) NOT NULL,
    SecondaryContactAddress NVARCHAR(255) NOT NULL,
    SecondaryContactCity NVARCHAR(255) NOT NULL,
    SecondaryContactState NVARCHAR(50) NOT NULL,
    SecondaryContactZip NVARCHAR(50) NOT NULL,
    DOTNumber NVARCHAR(50) NULL,
    MCNumber NVARCHAR(50) NULL,
    Notes NVARCHAR(MAX) NOT NULL,
    TypeID INT NULL,
    ClientTypeID INT NULL,
    InActive BIT NOT NULL DEFAULT (0),
    IFTAApplicable BIT NOT NULL DEFAULT (0),
    HASMAT BIT NOT NULL DEFAULT (0),
    PassengerCarrier BIT NOT NULL DEFAULT (0),
    Tanker BIT NOT NULL DEFAULT (0),
    NotificationActive BIT NULL,
    Notification NVARCHAR(MAX) NULL,
    OwnerContractId INT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE CustomerClientType (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    InternalCode NVARCHAR(50) NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE CustomerContact (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    EmployeeID INT NOT NULL,
    StartTime DATETIME NOT NULL,
    EndTime DATETIME NOT NULL,
    TravelTime FLOAT NOT NULL,
    ContactTypeID INT NOT NULL,
    ShortDescription NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    Location NVARCHAR(255) NOT NULL,
    Status NVARCHAR(50) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE CustomerContactTask (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContactID INT NULL,
    TaskID INT NULL,
    Qty FLOAT NULL,
    Category NVARCHAR(255) NULL,
    ItemDesc NVARCHAR(255) NULL,
    Notes NVARCHAR(MAX) NULL,
    Complete BIT NULL,
    InvoiceId INT NULL,
    Price FLOAT NULL,
    ItemID INT NULL
);

CREATE TABLE CustomerContactTaskPricingByState (
    [State] NVARCHAR(50) NULL,
    TaskID INT NULL,
    Price FLOAT NULL
);

CREATE TABLE CustomerContactType (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    MgmtReport BIT NULL,
    QuickEmailTask BIT NULL,
    QuickPhoneTask BIT NULL,
    QuickMVRTask BIT NULL,
    QuickComplianceCheckTask BIT NULL,
    MileageTaskTypeId INT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE CustomerPricing (
    CustomerID INT NOT NULL,
    TaskID INT NOT NULL,
    Price FLOAT NOT NULL
);

CREATE TABLE CustomerPricingByState (
    CustomerID INT NOT NULL
);

CREATE TABLE CustomerType (
    ID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE DocumentsNew (
    ID INT NOT NULL,
    ContractID INT NULL,
    DocReviewed BIT NULL
);

CREATE TABLE Driver (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    FirstName NVARCHAR(255) NOT NULL,
    MiddleName NVARCHAR(255) NOT NULL,
    LastName NVARCHAR(255) NOT NULL,
    Suffix NVARCHAR(50) NOT NULL,
    Address1 NVARCHAR(255) NULL,
    Address2 NVARCHAR(255) NULL,
    City NVARCHAR(255) NULL,
    [State] NVARCHAR(50) NULL,
    Zip NVARCHAR(50) NULL,
    Phone1 NVARCHAR(50) NULL,
    Phone2 NVARCHAR(50) NULL,
    Phone3 NVARCHAR(50) NULL,
    Email NVARCHAR(255) NOT NULL,
    DOB DATETIME NULL,
    SSN NVARCHAR(50) NOT NULL,
    PassportNo NVARCHAR(50) NULL,
    PassportExpiration DATETIME NULL,
    DLNumber NVARCHAR(50) NULL,
    DLState NVARCHAR(50) NULL,
    DLClass NVARCHAR(50) NULL,
    DLExpire DATETIME NULL,
    MCExpire DATETIME NULL,
    MVRExpire DATETIME NULL,
    COVExpire DATETIME NULL,
    MCMVRExpire DATETIME NULL,
    PreEmp BIT NOT NULL DEFAULT (0),
    HireDate DATETIME NOT NULL,
    Terminated BIT NOT NULL DEFAULT (0),
    TermDate DATETIME NULL,
    TerminatedReason NVARCHAR(255) NULL,
    Suspended BIT NOT NULL DEFAULT (0),
    Notes NVARCHAR(MAX) NULL,
    CDL BIT NULL,
    Location NVARCHAR(255) NULL,
    PassportExpire BIT NOT NULL DEFAULT (0),
    TWIC BIT NOT NULL DEFAULT (0),
    TWICExpiration DATETIME NULL,
    H BIT NULL,
    T BIT NULL,
    N BIT NULL,
    X BIT NULL,
    P BIT NULL,
    S BIT NULL,
    Restrictions NVARCHAR(255) NULL,
    HazmatTrainingExpiration DATETIME NULL,
    DocApplication BIT NULL,
    DocEntryLevelTraining BIT NULL,
    DocPrevEmployerRequest BIT NULL,
    DocPreEmployDrugTestResults BIT NULL,
    DocCCF BIT NULL,
    DocComplianceWCDLRequirements BIT NULL,
    DocDAPolicyReceipt BIT NULL,
    DocDAPrevDisclosure BIT NULL,
    DocStatementOnDutyHours BIT NULL,
    DocCOV BIT NULL,
    DocMVR BIT NULL,
    DocCopyOfDL BIT NULL,
    DocMedCard BIT NULL,
    DocAnnualMVR BIT NULL,
    DOCRoadTest BIT NULL,
    DocNRCME BIT NULL,
    DocCellPhonePolicy BIT NULL,
    DocHOSPolicy BIT NULL,
    DocMVRReleaseForm BIT NULL,
    docPreEmpDachQuery BIT NULL,
    DACHReleaseForm BIT NULL,
    HOSRequired BIT NULL,
    LogRequired BIT NULL,
    IntraInter NVARCHAR(50) NULL,
    ApplicantOnly BIT NULL,
    CDLSuspended BIT NULL,
    OtherDateEnabled BIT NULL,
    OtherDateDesc NVARCHAR(255) NULL,
    OtherDate DATETIME NULL,
    CDLExperience FLOAT NULL,
    Within100AirMiles BIT NULL,
    DAOnly BIT NULL,
    Unregulated BIT NULL,
    LiveMVR BIT NULL,
    PreQual BIT NULL,
    DPQRequestMade DATETIME NULL,
    DPQMVRCompleted BIT NULL,
    DPQMVRCompletedDate DATETIME NULL,
    DPQMVRCompletedBy NVARCHAR(100) NULL,
    DPQPSPCompleted BIT NULL,
    DPQPSPCompletedDate DATETIME NULL,
    DPQPSPCompletedBy NVARCHAR(100) NULL,
    DPQCriminalBackgroundCheckCompleted BIT NULL,
    DPQCriminalBackgroundCheckCompletedDate DATETIME NULL,
    DPQCriminalBackgroundCheckCompletedBy NVARCHAR(100) NULL,
    DPQDrugTestResultsReceived BIT NULL,
    DPQDrugTestResultsReceivedDate DATETIME NULL,
    DPQDrugTestResultsReceivedBy NVARCHAR(100) NULL,
    DPQInitialReviewSent BIT NULL,
    DPQInitialReviewSentDate DATETIME NULL,
    DPQInitialReviewSentBy NVARCHAR(100) NULL,
    DPQShareFile BIT NULL,
    DPQShareFileDate DATETIME NULL,
    DPQShareFileBy NVARCHAR(100) NULL,
    DPQSPH1 BIT NULL,
    DPQSPHDate1 DATETIME NULL,
    DPQSPHBy1 NVARCHAR(100) NULL,
    DPQSPH2 BIT NULL,
    DPQSPHDate2 DATETIME NULL,
    DPQSPHBy2 NVARCHAR(100) NULL,
    DPQSPH3 BIT NULL,
    DPQSPHDate3 DATETIME NULL,
    DPQSPHBy3 NVARCHAR(100) NULL,
    DPQComplete BIT NULL,
    DPQCompleteDate DATETIME NULL,
    DPQCompleteBy NVARCHAR(100) NULL,
    DPQNotHired BIT NULL,
    DPQHired BIT NULL,
    DPQHireDate DATETIME NULL,
    DPQNotes NVARCHAR(MAX) NULL,
    DPQComplete_NoEmail BIT NULL,
    DPQPSPNA BIT NULL,
    DPQBackgroundNA BIT NULL,
    DPQTestResultsNA BIT NULL,
    DPQSPH1NA BIT NULL,
    DPQSPH2NA BIT NULL,
    DPQSPH3NA BIT NULL,
    annualDashExpire DATETIME NULL,
    DPQDACHStatus NVARCHAR(50) NULL,
    DPQDACHDate DATETIME NULL,
    DPQDACHBy NVARCHAR(100) NULL,
    WebAppId INT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE DriverLogBook (
    DriverID INT NOT NULL,
    LogDate DATETIME NOT NULL,
    Location NVARCHAR(255) NULL,
    Error1 BIT NOT NULL DEFAULT (0),
    Error2 BIT NOT NULL DEFAULT (0),
    Error3 BIT NOT NULL DEFAULT (0),
    Error4 BIT NOT NULL DEFAULT (0),
    Error5 BIT NOT NULL DEFAULT (0),
    Error6 BIT NOT NULL DEFAULT (0),
    Error7 BIT NOT NULL DEFAULT (0),
    Error8 BIT NOT NULL DEFAULT (0),
    Error9 BIT NOT NULL DEFAULT (0),
    Error10 BIT NOT NULL DEFAULT (0)
);

CREATE TABLE DriverNote (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ServiceContractID INT NULL,
    DriverID INT NULL,
    Note NVARCHAR(MAX) NULL,
    EnteredBy NVARCHAR(100) NULL,
    EnteredDate DATETIME NULL,
    EditedBy NVARCHAR(100) NULL,
    EditedDate DATETIME NULL
);

CREATE TABLE DriverProfileMap (
    driverId INT NOT NULL,
    profileId INT NOT NULL
);

CREATE TABLE DrugAlcoholTest (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    TestDate DATETIME NOT NULL,
    DriverID INT NOT NULL,
    DriverName NVARCHAR(255) NOT NULL,
    SSN NVARCHAR(50) NOT NULL,
    DLNumber NVARCHAR(50) NOT NULL DEFAULT (''),
    DLState NVARCHAR(50) NOT NULL DEFAULT (''),
    TestTypeID INT NOT NULL,
    TestPositive BIT NOT NULL DEFAULT (0),
    Billable BIT NOT NULL DEFAULT (0),
    Notes NVARCHAR(MAX) NOT NULL,
    InvoiceID INT NULL,
    DueDate DATETIME NOT NULL,
    Completed BIT NOT NULL DEFAULT (0),
    Laboratory NVARCHAR(255) NOT NULL,
    AdministeredBy NVARCHAR(255) NOT NULL,
    Status NVARCHAR(50) NOT NULL,
    Test1 NVARCHAR(255) NOT NULL,
    Result1 NVARCHAR(255) NOT NULL,
    Test2 NVARCHAR(255) NOT NULL,
    Result2 NVARCHAR(255) NOT NULL,
    Test3 NVARCHAR(255) NOT NULL,
    Result3 NVARCHAR(255) NOT NULL,
    Test4 NVARCHAR(255) NOT NULL,
    Result4 NVARCHAR(255) NOT NULL,
    Test5 NVARCHAR(255) NOT NULL,
    Result5 NVARCHAR(255) NOT NULL,
    Test6 NVARCHAR(255) NOT NULL,
    Result6 NVARCHAR(255) NOT NULL,
    CCF BIT NOT NULL DEFAULT (0),
    CCFDate DATETIME NOT NULL DEFAULT ('9998-09-09'),
    CCFDateBy NVARCHAR(100) NOT NULL DEFAULT (''),
    Results BIT NOT NULL DEFAULT (0),
    ResultsDate DATETIME NOT NULL DEFAULT ('9998-09-09'),
    ResultsDateBy NVARCHAR(100) NOT NULL DEFAULT (''),
    CompletedDate DATETIME NOT NULL DEFAULT ('9998-09-09'),
    CompletedDateBy NVARCHAR(100) NOT NULL DEFAULT (''),
    RevenueAssignment NVARCHAR(255) NOT NULL DEFAULT (''),
    RevenueAssignmentID INT NULL,
    SpecimenID NVARCHAR(50) NOT NULL DEFAULT (''),
    CollectionFacilityID INT NULL,
    LabID INT NULL,
    MROID INT NULL,
    OverageFee FLOAT NULL DEFAULT (0),
    OverageFeeNote NVARCHAR(MAX) NOT NULL DEFAULT (''),
    DPQ BIT NOT NULL DEFAULT (0),
    i3ScreenId NVARCHAR(50) NOT NULL DEFAULT (''),
    isDot BIT NULL,
    CollectionInvoice NVARCHAR(50) NOT NULL DEFAULT (''),
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE DrugAlcoholTestResultName (
    Name NVARCHAR(255) NOT NULL
);

CREATE TABLE DrugAlcoholTestStatus (
    Name NVARCHAR(255) NOT NULL
);

CREATE TABLE DrugAlcoholTestType (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    ContactTaskTypeID INT NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE DrugRandomizerProfile (
    ID INT NOT NULL,
    DrugTestTypeID INT NULL,
    AlcoholTestTypeID INT NULL,
    NextOccurence DATETIME NULL
);

CREATE TABLE DrugRandomizerTest (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ProfileID INT NOT NULL,
    ProfileName NVARCHAR(255) NULL,
    TestDate DATETIME NOT NULL,
    DueDate DATETIME NULL,
    Occurence NVARCHAR(50) NULL,
    DrugRate FLOAT NULL,
    DrugAlternates INT NULL,
    AlcoholRate FLOAT NULL,
    AlcoholAlternates INT NULL,
    DrugPoolSize INT NULL,
    DrugSelected INT NULL,
    AlcoholPoolSize INT NULL,
    AlcoholSelected INT NULL,
    DrugAlternateSelected INT NULL,
    AlcoholAlternateSelected INT NULL,
    EnteredBy NVARCHAR(100) NULL,
    EnteredDate DATETIME NULL
);

CREATE TABLE DrugRandomizerTestDetail (
    TestID INT NULL,
    DriverID INT NULL,
    ContractID INT NULL,
    TestTypeID INT NULL,
    DriverName NVARCHAR(255) NULL,
    TestName NVARCHAR(255) NULL,
    DrugSelection BIT NULL,
    DrugAlternate BIT NULL,
    AlcoholSelection BIT NULL,
    AlcoholAlternate BIT NULL,
    DrugAlcoholTestID INT NULL
);

CREATE TABLE DrugRandomizerTestReportDetail (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    TestID INT NULL,
    PoolName NVARCHAR(255) NULL,
    ContractID INT NULL,
    GroupName NVARCHAR(255) NULL,
    GroupOrder INT NULL,
    DrugPoolSize INT NULL,
    DrugSelected INT NULL,
    AlcoholPoolSize INT NULL,
    AlcoholSelected INT NULL,
    DrugAlternateSelected INT NULL,
    AlcoholAlternateSelected INT NULL,
    DriverID INT NULL,
    DriverName NVARCHAR(255) NULL,
    DriverSSN NVARCHAR(50) NULL,
    TestNameDrug NVARCHAR(255) NULL,
    TestNameAlcohol NVARCHAR(255) NULL,
    DrugSelection BIT NULL,
    AlcoholSelection BIT NULL,
    DrugPoolSizeContract INT NULL,
    AlcoholPoolSizeContract INT NULL,
    DrugSelectedContract INT NULL,
    AlcoholSelectedContract INT NULL,
    DrugAlternateSelectedContract INT NULL,
    AlcoholAlternateSelectedContract INT NULL,
    DriverLocation NVARCHAR(255) NULL
);

CREATE TABLE EditLog (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    EditDate DATETIME NULL,
    EditBy NVARCHAR(100) NULL,
    Item NVARCHAR(100) NULL,
    FieldName NVARCHAR(255) NULL,
    ItemID INT NULL,
    OldValue NVARCHAR(MAX) NULL,
    NewValue NVARCHAR(MAX) NULL
);

CREATE TABLE Employee (
    ID INT NOT NULL,
    LastName NVARCHAR(255) NOT NULL,
    FirstName NVARCHAR(255) NOT NULL,
    Email NVARCHAR(255) NOT NULL,
    ContractSpecialist BIT NULL,
    OBDAVIOEmployee BIT NULL
);

CREATE TABLE EmployeeTime (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    EmployeeID INT NOT NULL,
    TranDate DATETIME NOT NULL,
    Hours FLOAT NOT NULL,
    TypeID INT NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE EmployeeTimeType (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ErrorLog (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    dateLogged DATETIME NULL,
    source NVARCHAR(255) NULL,
    message NVARCHAR(MAX) NULL,
    username NVARCHAR(100) NULL
);

CREATE TABLE HOSErrors (
    ID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL,
    InActive BIT NOT NULL DEFAULT (0),
    OrderBy INT NULL,
    ReportDescription NVARCHAR(255) NULL
);

CREATE TABLE Invoice (
    ID INT NOT NULL,
    ContractID INT NULL
);

CREATE TABLE InvoiceItems (
    ID INT NOT NULL,
    InvoiceID INT NULL,
    ItemType NVARCHAR(255) NULL,
    ItemID INT NULL
);

CREATE TABLE IssueCategory (
    ID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL
);

CREATE TABLE IssuePriority (
    ID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL
);

CREATE TABLE Issues (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    Category NVARCHAR(255) NOT NULL,
    ItemID INT NOT NULL,
    ItemDesc NVARCHAR(255) NOT NULL,
    IssueDate DATETIME NOT NULL,
    DueDate DATETIME NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    Status NVARCHAR(50) NOT NULL,
    Priority NVARCHAR(50) NOT NULL,
    AUTO_Item NVARCHAR(255) NULL,
    AUTO_Date DATETIME NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE IssueStatus (
    ID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL
);

CREATE TABLE MaintenanceSchedules (
    id INT IDENTITY(1,1) PRIMARY KEY,
    contractId INT NOT NULL,
    isActive BIT NOT NULL DEFAULT (0),
    label NVARCHAR(255) NOT NULL,
    description NVARCHAR(MAX) NOT NULL,
    daySchedule INT NULL,
    mileageSchedule INT NULL,
    enteredBy NVARCHAR(100) NOT NULL,
    enteredDate DATETIME NOT NULL,
    editedBy NVARCHAR(100) NOT NULL,
    editedDate DATETIME NOT NULL
);

CREATE TABLE NewContractChecklist (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractId INT NOT NULL,
    isSharefileAccountCreated BIT NOT NULL,
    dateSharefileAccountCreated DATETIME NOT NULL,
    bySharefileAccountCreated NVARCHAR(100) NOT NULL,
    isServiceItemsChecked BIT NOT NULL,
    dateServiceItemsChecked DATETIME NOT NULL,
    byServiceItemsChecked NVARCHAR(100) NOT NULL,
    isMCS150_OnFile BIT NOT NULL,
    dateMCS150_OnFile DATETIME NOT NULL,
    byMCS150_OnFile NVARCHAR(100) NOT NULL,
    isMCS90_OnFile BIT NOT NULL,
    dateMCS90_OnFile DATETIME NOT NULL,
    byMCS90_OnFile NVARCHAR(100) NOT NULL,
    isFmcsaPortalAccess BIT NOT NULL,
    dateFmcsaPortalAccess DATETIME NOT NULL,
    byFmcsaPortalAccess NVARCHAR(100) NOT NULL,
    isDriversEntered BIT NOT NULL,
    dateDriversEntered DATETIME NOT NULL,
    byDriversEntered NVARCHAR(100) NOT NULL,
    isDriverFoldersCreated BIT NOT NULL,
    dateDriverFoldersCreated DATETIME NOT NULL,
    byDriverFoldersCreated NVARCHAR(100) NOT NULL,
    isVehiclesEntered BIT NOT NULL,
    dateVehiclesEntered DATETIME NOT NULL,
    byVehiclesEntered NVARCHAR(100) NOT NULL,
    isVehicleFoldersCreated BIT NOT NULL,
    dateVehicleFoldersCreated DATETIME NOT NULL,
    byVehicleFoldersCreated NVARCHAR(100) NOT NULL,
    isDAConsortiumSetup BIT NOT NULL,
    dateDAConsortiumSetup DATETIME NOT NULL,
    byDAConsortiumSetup NVARCHAR(100) NOT NULL,
    isDACCFFormsSent BIT NOT NULL,
    dateDACCFFormsSent DATETIME NOT NULL,
    byDACCFFormsSent NVARCHAR(100) NOT NULL,
    isDAClinicRelationshipsEstablished BIT NOT NULL,
    dateDAClinicRelationshipsEstablished DATETIME NOT NULL,
    byDAClinicRelationshipsEstablished NVARCHAR(100) NOT NULL,
    isDAReasonableSuspicionTraining BIT NOT NULL,
    dateDAReasonableSuspicionTraining DATETIME NOT NULL,
    byDAReasonableSuspicionTraining NVARCHAR(100) NOT NULL,
    isRoadsideInspectionsEntered BIT NOT NULL,
    dateRoadsideInspectionsEntered DATETIME NOT NULL,
    byRoadsideInspectionsEntered NVARCHAR(100) NOT NULL,
    isSmsScoresEntered BIT NOT NULL,
    dateSmsScoresEntered DATETIME NOT NULL,
    bySmsScoresEntered NVARCHAR(100) NOT NULL,
    isHazmatRegistration BIT NOT NULL,
    dateHazmatRegistration DATETIME NOT NULL,
    byHazmatRegistration NVARCHAR(100) NOT NULL,
    isHazmatTrainingOnFile BIT NOT NULL,
    dateHazmatTrainingOnFile DATETIME NOT NULL,
    byHazmatTrainingOnFile NVARCHAR(100) NOT NULL,
    isCompanyPolieisGenerated BIT NOT NULL,
    dateCompanyPolieisGenerated DATETIME NOT NULL,
    byCompanyPolieisGenerated NVARCHAR(100) NOT NULL,
    isClientTrainingScheduled BIT NOT NULL,
    dateClientTrainingScheduled DATETIME NOT NULL,
    byClientTrainingScheduled NVARCHAR(100) NOT NULL,
    isAccidentsEntered BIT NOT NULL,
    dateAccidentsEntered DATETIME NOT NULL,
    byAccidentsEntered NVARCHAR(100) NOT NULL,
    isAccidentRegisterCreated BIT NOT NULL,
    dateAccidentRegisterCreated DATETIME NOT NULL,
    byAccidentRegisterCreated NVARCHAR(100) NOT NULL,
    isDachSetup BIT NOT NULL,
    dateDachSetup DATETIME NOT NULL,
    byDachSetup NVARCHAR(100) NOT NULL
);

CREATE TABLE NewContractSetupCheckList (
    contractId INT NOT NULL,
    titleId INT NOT NULL,
    comments NVARCHAR(MAX) NOT NULL,
    completedBy NVARCHAR(100) NOT NULL,
    completedDate DATETIME NOT NULL
);

CREATE TABLE OnsiteContract (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    ReportDate DATETIME NOT NULL,
    ReportData NVARCHAR(MAX) NOT NULL,
    Notes NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE OnsiteContractTemplate (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    UserID INT NOT NULL,
    ReportData NVARCHAR(MAX) NOT NULL,
    OutlookLocation NVARCHAR(255) NULL
);

CREATE TABLE PartnerAgreement (
    ID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL
);

CREATE TABLE Prospect (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    DbaName NVARCHAR(255) NULL,
    Address1 NVARCHAR(255) NOT NULL,
    Address2 NVARCHAR(255) NOT NULL,
    City NVARCHAR(255) NOT NULL,
    [State] NVARCHAR(50) NOT NULL,
    Zip NVARCHAR(50) NOT NULL,
    Phone1 NVARCHAR(50) NOT NULL,
    Phone1Type NVARCHAR(50) NULL,
    Phone2 NVARCHAR(50) NOT NULL,
    Phone2Type NVARCHAR(50) NULL,
    Fax NVARCHAR(50) NOT NULL,
    Phone3Type NVARCHAR(50) NULL,
    Email NVARCHAR(255) NOT NULL,
    Website NVARCHAR(255) NOT NULL,
    PrimaryContact NVARCHAR(255) NOT NULL,
    PrimaryContactTitle NVARCHAR(255) NULL,
    PrimaryContactPhone1 NVARCHAR(50) NOT NULL,
    PrimaryContactPhone1Type NVARCHAR(50) NULL,
    PrimaryContactPhone2 NVARCHAR(50) NOT NULL,
    PrimaryContactPhone2Type NVARCHAR(50) NULL,
    PrimaryContactFax NVARCHAR(50) NOT NULL,
    PrimaryContactPhone3Type NVARCHAR(50) NULL,
    PrimaryContactEmail NVARCHAR(255) NOT NULL,
    PrimaryContactAddress NVARCHAR(255) NOT NULL,
    PrimaryContactCity NVARCHAR(255) NOT NULL,
    PrimaryContactState NVARCHAR(50) NOT NULL,
    PrimaryContactZip NVARCHAR(50) NOT NULL,
    SecondaryContact NVARCHAR(255) NOT NULL,
    SecondaryContactTitle NVARCHAR(255) NULL,
    SecondaryContactPhone1 NVARCHAR(50) NOT NULL,
    SecondaryContactPhone1Type NVARCHAR(50) NULL,
    SecondaryContactPhone2 NVARCHAR(50) NOT NULL,
    SecondaryContactPhone2Type NVARCHAR(50) NULL,
    SecondaryContactFax NVARCHAR(50) NOT NULL,
    SecondaryContactPhone3Type NVARCHAR(50) NULL,
    SecondaryContactEmail NVARCHAR(255) NOT NULL,
    SecondaryContactAddress NVARCHAR(255) NOT NULL,
    SecondaryContactCity NVARCHAR(255) NOT NULL,
    SecondaryContactState NVARCHAR(50) NOT NULL,
    SecondaryContactZip NVARCHAR(50) NOT NULL,
    DOTNumber NVARCHAR(50) NOT NULL,
    MCNumber NVARCHAR(50) NOT NULL,
    Notes NVARCHAR(MAX) NOT NULL,
    TypeID INT NULL,
    ClientTypeID INT NOT NULL,
    IFTAApplicable BIT NULL,
    HASMAT BIT NULL,
    PassengerCarrier BIT NULL,
    Tanker BIT NULL,
    LogsRequired BIT NULL,
    TimeSheetsRequired BIT NULL,
    Trucks FLOAT NULL,
    Trailers FLOAT NULL,
    Drivers FLOAT NULL,
    TrucksNonCDL FLOAT NULL,
    DriversNonCDL FLOAT NULL,
    Status NVARCHAR(50) NOT NULL,
    NextActionID INT NOT NULL,
    ActionDate DATETIME NOT NULL,
    AssignedToID INT NOT NULL,
    SourceID INT NOT NULL,
    Reference NVARCHAR(255) NOT NULL,
    SoldByID INT NULL,
    BMSFee FLOAT NULL,
    HourlyRate FLOAT NULL,
    PaidAmountAtSigning FLOAT NULL,
    BillingStartDate DATETIME NULL,
    CreditCardAuth NVARCHAR(255) NULL,
    MileageBillFrom NVARCHAR(255) NULL,
    SplitMileageWith NVARCHAR(255) NULL,
    ProjectedMilesPerVisit NVARCHAR(50) NULL,
    DERName NVARCHAR(255) NULL,
    DEREmail NVARCHAR(255) NULL,
    DERTitle NVARCHAR(255) NULL,
    DERPhone NVARCHAR(50) NULL,
    billingPOC NVARCHAR(255) NULL,
    NonDOTRequested NVARCHAR(255) NULL,
    OBDAVIOOnSiteTest NVARCHAR(255) NULL,
    QualityDA NVARCHAR(255) NULL,
    OBDAVIOHandle NVARCHAR(255) NULL,
    LabToUse NVARCHAR(255) NULL,
    SendCCFsTo NVARCHAR(255) NULL,
    AccessToOnlineFiles NVARCHAR(255) NULL,
    CollaboratorEmail1 NVARCHAR(255) NULL,
    AccessLevel1 NVARCHAR(255) NULL,
    CollaboratorEmail2 NVARCHAR(255) NULL,
    AccessLevel2 NVARCHAR(255) NULL,
    ClientAccessToCams NVARCHAR(255) NULL,
    CamsInstallBillable NVARCHAR(255) NULL,
    OvernightNeeded NVARCHAR(255) NULL,
    OvernightBillable NVARCHAR(255) NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ProspectAction (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ProspectCommoditiesHauled (
    ProspectID INT NOT NULL,
    CommodityHauledId INT NOT NULL,
    CommodityHauledText NVARCHAR(255) NOT NULL
);

CREATE TABLE ProspectContact (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ProspectID INT NOT NULL,
    EmployeeID INT NOT NULL,
    StartTime DATETIME NOT NULL,
    EndTime DATETIME NOT NULL,
    TravelTime FLOAT NOT NULL,
    ContactTypeID INT NOT NULL,
    ShortDescription NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    Location NVARCHAR(255) NOT NULL,
    Status NVARCHAR(50) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ProspectLoad (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ProspectID INT NOT NULL,
    ContractSpecialistID INT NOT NULL,
    ContractLoad FLOAT NOT NULL,
    ContractOverNight FLOAT NOT NULL,
    TravelLoad FLOAT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE ProspectPricing (
    ProspectID INT NOT NULL,
    TaskID INT NOT NULL,
    Price FLOAT NOT NULL
);

CREATE TABLE ProspectServiceMap (
    ProspectID INT NOT NULL,
    ServiceItemID INT NOT NULL,
    EditedBy NVARCHAR(100) NULL,
    EditedDate DATETIME NULL,
    Checked BIT NOT NULL DEFAULT (0)
);

CREATE TABLE ProspectSource (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE RegistrationDoc (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    TypeID INT NOT NULL,
    ExpDate DATETIME NOT NULL,
    Notes NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE RegistrationDocType (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE RoadsideInspection (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    InspectionDate DATETIME NOT NULL,
    DriverID INT NOT NULL,
    DriverName NVARCHAR(255) NOT NULL,
    Vehicle1ID INT NULL,
    Vehicle1Desc NVARCHAR(255) NOT NULL,
    Vehicle2ID INT NULL,
    Vehicle2Desc NVARCHAR(255) NOT NULL,
    Vehicle3ID INT NULL,
    Vehicle3Desc NVARCHAR(255) NOT NULL,
    HaveCopy BIT NOT NULL DEFAULT (0),
    InspectionDesc NVARCHAR(MAX) NOT NULL,
    LevelOfInspection NVARCHAR(50) NULL,
    Jurisdiction NVARCHAR(255) NULL,
    NoViolations BIT NULL,
    EvidenceOfRepair BIT NULL,
    ViolationDiscovered BIT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE SafetyScore (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    ScoreDate DATETIME NOT NULL,
    Score1 FLOAT NOT NULL,
    Score2 FLOAT NOT NULL,
    Score3 FLOAT NOT NULL,
    Score4 FLOAT NOT NULL,
    Score5 FLOAT NOT NULL,
    Score6 FLOAT NOT NULL,
    Score7 FLOAT NOT NULL,
    Score8 FLOAT NOT NULL,
    Score9 FLOAT NULL,
    Score10 FLOAT NULL,
    Notes NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE SafetyScoreSetup (
    Score1Name NVARCHAR(255) NOT NULL,
    Score1Passenger FLOAT NOT NULL,
    Score1Hazmat FLOAT NOT NULL,
    Score1 FLOAT NOT NULL,
    Score2Name NVARCHAR(255) NOT NULL,
    Score2Passenger FLOAT NOT NULL,
    Score2Hazmat FLOAT NOT NULL,
    Score2 FLOAT NOT NULL,
    Score3Name NVARCHAR(255) NOT NULL,
    Score3Passenger FLOAT NOT NULL,
    Score3Hazmat FLOAT NOT NULL,
    Score3 FLOAT NOT NULL,
    Score4Name NVARCHAR(255) NOT NULL,
    Score4Passenger FLOAT NOT NULL,
    Score4Hazmat FLOAT NOT NULL,
    Score4 FLOAT NOT NULL,
    Score5Name NVARCHAR(255) NOT NULL,
    Score5Passenger FLOAT NOT NULL,
    Score5Hazmat FLOAT NOT NULL,
    Score5 FLOAT NOT NULL,
    Score6Name NVARCHAR(255) NOT NULL,
    Score6Passenger FLOAT NOT NULL,
    Score6Hazmat FLOAT NOT NULL,
    Score6 FLOAT NOT NULL,
    Score7Name NVARCHAR(255) NOT NULL,
    Score7Passenger FLOAT NOT NULL,
    Score7Hazmat FLOAT NOT NULL,
    Score7 FLOAT NOT NULL,
    Score8Name NVARCHAR(255) NOT NULL,
    Score8Passenger FLOAT NOT NULL,
    Score8Hazmat FLOAT NOT NULL,
    Score8 FLOAT NOT NULL,
    Score9Name NVARCHAR(255) NOT NULL,
    Score9Passenger FLOAT NOT NULL,
    Score9Hazmat FLOAT NOT NULL,
    Score9 FLOAT NOT NULL,
    Score10Name NVARCHAR(255) NOT NULL,
    Score10Passenger FLOAT NOT NULL,
    Score10Hazmat FLOAT NOT NULL,
    Score10 FLOAT NOT NULL
);

CREATE TABLE ServiceContract (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    CustomerID INT NULL,
    ContractDate DATETIME NULL,
    BillPeriodID INT NULL,
    BillAmount FLOAT NULL,
    ContractManagerID INT NULL,
    BillTo NVARCHAR(255) NULL,
    Address1 NVARCHAR(255) NULL,
    Address2 NVARCHAR(255) NULL,
    City NVARCHAR(255) NULL,
    [State] NVARCHAR(50) NULL,
    Zip NVARCHAR(50) NULL,
    Phone1 NVARCHAR(50) NULL,
    Phone2 NVARCHAR(50) NULL,
    Fax NVARCHAR(50) NULL,
    Email NVARCHAR(255) NULL,
    PrimaryContact NVARCHAR(255) NOT NULL,
    PrimaryContactPhone1 NVARCHAR(50) NOT NULL,
    PrimaryContactPhone2 NVARCHAR(50) NOT NULL,
    PrimaryContactFax NVARCHAR(50) NOT NULL,
    PrimaryContactEmail NVARCHAR(255) NOT NULL,
    PrimaryContactAddress NVARCHAR(255) NOT NULL,
    PrimaryContactCity NVARCHAR(255) NOT NULL,
    PrimaryContactState NVARCHAR(50) NOT NULL,
    PrimaryContactZip NVARCHAR(50) NOT NULL,
    SecondaryContact NVARCHAR(255) NOT NULL,
    SecondaryContactPhone1 NVARCHAR(50) NOT NULL,
    SecondaryContactPhone2 NVARCHAR(50) NOT NULL,
    SecondaryContactFax NVARCHAR(50) NOT NULL,
    SecondaryContactEmail NVARCHAR(255) NOT NULL,
    SecondaryContactAddress NVARCHAR(255) NOT NULL,
    SecondaryContactCity NVARCHAR(255) NOT NULL,
    SecondaryContactState NVARCHAR(50) NOT NULL,
    SecondaryContactZip NVARCHAR(50) NOT NULL,
    Status NVARCHAR(50) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NULL,
    EditedDate DATETIME NOT NULL,
    BillToContractID INT NULL,
    HazmatExpirationDate DATETIME NULL,
    HazmatRegistrationNo NVARCHAR(255) NULL,
    RandomDrugPoolProfileID INT NULL,
    ContractLoad FLOAT NULL,
    ContractOverNight FLOAT NULL,
    EmailVehicle NVARCHAR(MAX) NULL,
    EmailDriver NVARCHAR(MAX) NULL,
    EmailAccident NVARCHAR(MAX) NULL,
    EmailRoadsideInspection NVARCHAR(MAX) NULL,
    EmailDrugAlcohol NVARCHAR(MAX) NULL,
    EmailRegistrationDoc NVARCHAR(MAX) NULL,
    EmailSafetyScore NVARCHAR(MAX) NULL,
    EmailContract NVARCHAR(MAX) NULL,
    EmailVehicle1 NVARCHAR(MAX) NULL,
    EmailDriver1 NVARCHAR(MAX) NULL,
    EmailAccident1 NVARCHAR(MAX) NULL,
    EmailRoadsideInspection1 NVARCHAR(MAX) NULL,
    EmailDrugAlcohol1 NVARCHAR(MAX) NULL,
    EmailRegistrationDoc1 NVARCHAR(MAX) NULL,
    EmailSafetyScore1 NVARCHAR(MAX) NULL,
    EmailContract1 NVARCHAR(MAX) NULL,
    DisableEmailNotifications BIT NULL,
    DERName NVARCHAR(255) NOT NULL,
    DERPhone NVARCHAR(50) NOT NULL,
    DERFax NVARCHAR(50) NULL,
    DEREmail NVARCHAR(255) NOT NULL,
    DERTitle NVARCHAR(255) NULL,
    Notes NVARCHAR(MAX) NULL,
    ContractEndDate DATETIME NULL,
    ContractEndReason NVARCHAR(255) NULL,
    ContractEndReasonID INT NULL,
    QBClass NVARCHAR(255) NULL,
    GrossRevenue FLOAT NULL,
    GrossRevenueDate DATETIME NULL,
    AnnualMileage FLOAT NULL,
    AnnualMileageDate DATETIME NULL,
    EIN NVARCHAR(255) NULL,
    CommodityHauledID INT NULL,
    MCS150UpdateDue DATETIME NULL,
    ProjectedMileage FLOAT NULL,
    SafetyRating NVARCHAR(255) NULL,
    AppIncludePSP BIT NULL,
    ApplicationSubmissionEmail NVARCHAR(MAX) NULL,
    UsesDPQ BIT NULL,
    UsesCBC BIT NULL,
    IsEmploymentAgency BIT NULL,
    TabNotification_Accidents NVARCHAR(MAX) NULL,
    TabNotification_Billing NVARCHAR(MAX) NULL,
    TabNotification_ClientContacts NVARCHAR(MAX) NULL,
    TabNotification_ClientInfo NVARCHAR(MAX) NULL,
    TabNotification_Drivers NVARCHAR(MAX) NULL,
    TabNotification_DrugAlcohol NVARCHAR(MAX) NULL,
    TabNotification_Issues NVARCHAR(MAX) NULL,
    TabNotification_Notes NVARCHAR(MAX) NULL,
    TabNotification_Notifications NVARCHAR(MAX) NULL,
    TabNotification_RegistrationDocs NVARCHAR(MAX) NULL,
    TabNotification_Reports NVARCHAR(MAX) NULL,
    TabNotification_RoadsideInspections NVARCHAR(MAX) NULL,
    TabNotification_SafetyScores NVARCHAR(MAX) NULL,
    TabNotification_ServiceItems NVARCHAR(MAX) NULL,
    TabNotification_Training NVARCHAR(MAX) NULL,
    TabNotification_Vehicles NVARCHAR(MAX) NULL,
    Contact NVARCHAR(255) NULL,
    emailTraining NVARCHAR(MAX) NULL,
    emailTrainingName NVARCHAR(255) NULL,
    DbaName NVARCHAR(255) NULL,
    ReferredBy NVARCHAR(255) NULL,
    EnableDirectDriverNotificationEmails BIT NULL,
    SourceID INT NULL,
    DisableEmailNotifications24Hour BIT NULL,
    DisableEmailNotifications24HourTimeStamp DATETIME NULL,
    SoldByID INT NULL,
    PercentDiscountEarlyPay FLOAT NULL,
    MileageBillFrom NVARCHAR(255) NULL,
    SplitMileageWith NVARCHAR(255) NULL,
    HourlyRate FLOAT NULL,
    CreditCardAuth NVARCHAR(255) NULL,
    PartnerAgreementID INT NULL,
    PaidAmountAtSigning FLOAT NULL,
    ClinicName NVARCHAR(255) NULL,
    ClinicAddress NVARCHAR(255) NULL,
    ClinicCity NVARCHAR(255) NULL,
    ClinicState NVARCHAR(50) NULL,
    ClinicPhone NVARCHAR(50) NULL,
    ClinicFax NVARCHAR(50) NULL,
    NonDOTRequested NVARCHAR(255) NULL,
    TCSOnSiteTest NVARCHAR(255) NULL,
    QualifyDA NVARCHAR(255) NULL,
    TCSHandle NVARCHAR(255) NULL,
    LabToUse NVARCHAR(255) NULL,
    LabAccountNumber NVARCHAR(255) NULL,
    NonDotLabAccountNumber NVARCHAR(255) NULL,
    SendCCFsTo NVARCHAR(255) NULL,
    AccessToOnlineFiles NVARCHAR(255) NULL,
    CollaboratorEmail1 NVARCHAR(255) NULL,
    AccessLevel1 NVARCHAR(255) NULL,
    CollaboratorEmail2 NVARCHAR(255) NULL,
    AccessLevel2 NVARCHAR(255) NULL,
    ClientAccessToCams NVARCHAR(255) NULL,
    CamsInstallBillable NVARCHAR(255) NULL,
    OvernightNeeded NVARCHAR(255) NULL,
    OvernightBillable NVARCHAR(255) NULL,
    USDOTPIN NVARCHAR(255) NULL,
    FMCSAUserName NVARCHAR(255) NULL,
    FMCSAPassword NVARCHAR(255) NULL,
    Phone1Type NVARCHAR(50) NULL,
    Phone2Type NVARCHAR(50) NULL,
    Phone3Type NVARCHAR(50) NULL,
    PrimaryContactPhone1Type NVARCHAR(50) NULL,
    PrimaryContactPhone2Type NVARCHAR(50) NULL,
    PrimaryContactPhone3Type NVARCHAR(50) NULL,
    SecondaryContactPhone1Type NVARCHAR(50) NULL,
    SecondaryContactPhone2Type NVARCHAR(50) NULL,
    SecondaryContactPhone3Type NVARCHAR(50) NULL,
    PrimaryContactTitle NVARCHAR(255) NULL,
    SecondaryContactTitle NVARCHAR(255) NULL,
    i3ScreenOrgId NVARCHAR(255) NULL,
    i3ScreenLocationCode NVARCHAR(255) NULL,
    SuperVisionClientId NVARCHAR(255) NULL,
    GoogleAnalyticsTag NVARCHAR(255) NULL,
    emailLiveMvrEmail NVARCHAR(MAX) NULL,
    emailLiveMvrName NVARCHAR(255) NULL,
    emailNewDriverEmail NVARCHAR(MAX) NULL,
    emailNewDriverName NVARCHAR(255) NULL,
    emailSPHResponsesEmail NVARCHAR(MAX) NULL,
    emailSPHResponsesName NVARCHAR(255) NULL,
    ReviewPortalDocs BIT NULL
);

CREATE TABLE ServiceContractBillPeriod (
    ID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL
);

CREATE TABLE ServiceContractCommoditiesHauled (
    ServiceContractID INT NOT NULL,
    CommodityHauledId INT NOT NULL,
    CommodityHauledText NVARCHAR(255) NOT NULL
);

CREATE TABLE ServiceContractSpecialist (
    ServiceContractID INT NOT NULL,
    EmployeeID INT NOT NULL
);

CREATE TABLE ServiceContractStatus (
    ID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL
);

CREATE TABLE [State] (
    [State] NVARCHAR(50) NOT NULL
);

CREATE TABLE SuperVision_MVRRequest (
    driverId INT NULL,
    dateSent DATETIME NULL,
    sentBy NVARCHAR(100) NULL,
    emailAfterReceipt NVARCHAR(255) NULL,
    sentById INT NULL
);

CREATE TABLE Training (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    DriverID INT NOT NULL,
    DriverName NVARCHAR(255) NOT NULL DEFAULT (''),
    TopicID INT NOT NULL,
    SpecificTopic NVARCHAR(255) NOT NULL DEFAULT (''),
    TrainingDate DATETIME NOT NULL,
    Notes NVARCHAR(MAX) NOT NULL,
    Expires BIT NOT NULL DEFAULT (0),
    ExpireDate DATETIME NULL,
    TrainingQuiz BIT NOT NULL DEFAULT (0),
    TrainingQuizDate DATETIME NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE TrainingTopic (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE Vehicle (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ContractID INT NOT NULL,
    Unit NVARCHAR(50) NOT NULL,
    UnitYear NVARCHAR(50) NOT NULL,
    Make NVARCHAR(255) NOT NULL,
    Model NVARCHAR(255) NOT NULL,
    VIN NVARCHAR(50) NOT NULL,
    GVWR FLOAT NOT NULL,
    PAIDue DATETIME NOT NULL,
    TagNumber NVARCHAR(50) NOT NULL,
    TagExpiration DATETIME NULL,
    TireSize NVARCHAR(50) NOT NULL,
    TypeID INT NOT NULL,
    Location NVARCHAR(255) NOT NULL,
    NotInService BIT NOT NULL DEFAULT (0),
    NotInServiceDate DATETIME NOT NULL,
    Notes NVARCHAR(MAX) NOT NULL,
    ImageBlob VARBINARY(MAX) NULL,
    DocPreventativeMaintSchedule BIT NULL,
    DocVehRegistration BIT NULL,
    DocPAI BIT NULL,
    TankerVExpire BIT NULL,
    TankerVExpireDate DATETIME NULL,
    TankerKExpire BIT NULL,
    TankerKExpireDate DATETIME NULL,
    TankerIExpire BIT NULL,
    TankerIExpireDate DATETIME NULL,
    TankerPExpire BIT NULL,
    TankerPExpireDate DATETIME NULL,
    TankerEExpire BIT NULL,
    TankerEExpireDate DATETIME NULL,
    DocCabCard BIT NULL,
    OwnedLeased NVARCHAR(50) NULL,
    Suspended BIT NULL,
    SuspendedDate DATETIME NULL,
    DedicatedDriverID INT NULL,
    MakeID INT NULL,
    TireSizeID INT NULL,
    DocLeaseAgreement BIT NULL,
    TireSize1 NVARCHAR(50) NULL,
    TireSize2 NVARCHAR(50) NULL,
    TireSize3 NVARCHAR(50) NULL,
    TireSizeMM BIT NULL,
    OtherDateEnabled BIT NULL,
    OtherDateDesc NVARCHAR(255) NULL,
    OtherDate DATETIME NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE VehicleMaintenanceSchedules (
    vehicleId INT NOT NULL,
    scheduleId INT NOT NULL
);

CREATE TABLE VehicleMake (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE VehicleServiceItems (
    id INT IDENTITY(1,1) PRIMARY KEY,
    vehicleId INT NULL,
    scheduleId INT NULL,
    label NVARCHAR(255) NOT NULL,
    description NVARCHAR(MAX) NOT NULL,
    serviceDate DATETIME NOT NULL,
    nextServiceDate DATETIME NULL,
    miles INT NULL,
    cost FLOAT NULL,
    mechanic NVARCHAR(255) NULL,
    contractId INT NULL,
    enteredDate DATETIME NOT NULL,
    enteredBy NVARCHAR(100) NOT NULL,
    editedDate DATETIME NOT NULL,
    editedBy NVARCHAR(100) NOT NULL
);

CREATE TABLE VehicleTireSize (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE VehicleType (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(MAX) NOT NULL,
    Tractor BIT NOT NULL DEFAULT (0),
    Trailer BIT NOT NULL DEFAULT (0),
    TankTruck BIT NOT NULL DEFAULT (0),
    TankTrailer BIT NOT NULL DEFAULT (0),
    Bobtail BIT NOT NULL DEFAULT (0),
    Active BIT NOT NULL DEFAULT (0),
    EnteredBy NVARCHAR(100) NOT NULL,
    EnteredDate DATETIME NOT NULL,
    EditedBy NVARCHAR(100) NOT NULL,
    EditedDate DATETIME NOT NULL
);

CREATE TABLE Vendor (
    ID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL,
    [Type] NVARCHAR(50) NULL,
    Type2 NVARCHAR(50) NULL,
    Fee FLOAT NULL,
    DrugCollectionFee FLOAT NULL,
    DrugOverageFee FLOAT NULL,
    AlcoholCollectionFee FLOAT NULL,
    AlcoholOverageFee FLOAT NULL
);

CREATE TABLE VendorClient (
    ContractID INT NULL,
    VendorID INT NULL,
    Notes NVARCHAR(255) NULL,
    OverageFee FLOAT NULL
);

CREATE TABLE web_ClientAccount (
    id INT IDENTITY(1,1) PRIMARY KEY,
    dateCreated DATETIME NOT NULL,
    dateLastLogin DATETIME NULL,
    username NVARCHAR(100) NOT NULL,
    nameFirst NVARCHAR(100) NOT NULL,
    nameMiddle NVARCHAR(100) NOT NULL,
    nameLast NVARCHAR(100) NOT NULL,
    nameSuffix NVARCHAR(50) NOT NULL,
    email NVARCHAR(255) NOT NULL,
    primaryContractId INT NULL,
    CamsLoginID BIGINT NULL,
    passwordHash VARBINARY(MAX) NULL,
    passwordSalt VARBINARY(MAX) NULL
);

CREATE TABLE web_ClientContractsMap (
    clientId INT NOT NULL,
    contractId INT NOT NULL
);

CREATE TABLE web_ClientPerms (
    id INT NOT NULL,
    [name] NVARCHAR(255) NOT NULL
);

CREATE TABLE web_ClientPermsMap (
    clientId INT NOT NULL,
    permId INT NOT NULL
);

CREATE TABLE web_DriverAccount (
    id INT IDENTITY(1,1) PRIMARY KEY,
    dateCreated DATETIME NOT NULL,
    dateLastLogin DATETIME NULL,
    nameFirst NVARCHAR(100) NOT NULL,
    nameMiddle NVARCHAR(100) NOT NULL,
    nameLast NVARCHAR(100) NOT NULL,
    nameSuffix NVARCHAR(50) NOT NULL,
    social NVARCHAR(50) NOT NULL,
    dateBirth DATETIME NOT NULL,
    email NVARCHAR(255) NOT NULL,
    phone NVARCHAR(50) NOT NULL,
    passwordHash VARBINARY(MAX) NULL,
    passwordSalt VARBINARY(MAX) NULL
);

CREATE TABLE web_DriverApplication (
    id INT IDENTITY(1,1) PRIMARY KEY,
    driverAccountId INT NOT NULL,
    clientId INT NOT NULL,
    dateStarted DATETIME NOT NULL,
    dateUpdated DATETIME NOT NULL,
    dateSubmitted DATETIME NULL,
    status NVARCHAR(50) NOT NULL,
    canDriverEdit BIT NOT NULL DEFAULT (0),
    currentFile NVARCHAR(255) NULL,
    applicantSocial NVARCHAR(50) NULL,
    applicantNameFirst NVARCHAR(100) NULL,
    applicantNameMiddle NVARCHAR(100) NULL,
    applicantNameLast NVARCHAR(100) NULL,
    applicantNameSuffix NVARCHAR(50) NULL
);

CREATE TABLE web_DriverApplicationLicenses (
    appId INT NULL,
    Endorsements NVARCHAR(255) NULL
);

CREATE TABLE web_DriverMoveApplication (
    id INT IDENTITY(1,1) PRIMARY KEY,
    appId INT NOT NULL,
    driverId INT NULL,
    previousStatus NVARCHAR(50) NULL,
    previousContractId INT NULL,
    transferStartDate DATETIME NULL,
    transferCompleteDate DATETIME NULL,
    currentPage NVARCHAR(255) NULL
);

CREATE TABLE web_Logins (
    [type] NVARCHAR(50) NULL,
    accountId INT NULL,
    dateLogged DATETIME NULL
);

CREATE TABLE web_PasswordReset (
    dateCreated DATETIME NOT NULL,
    accountType NVARCHAR(50) NOT NULL,
    accountId INT NOT NULL,
    code NVARCHAR(100) NOT NULL
);

CREATE TABLE web_SupportServicesRequest (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    clientAccountId INT NULL,
    applicationId INT NULL,
    requestorName NVARCHAR(255) NULL,
    requestorTitle NVARCHAR(255) NULL,
    requestorSignatureId INT NULL,
    optionBundle1 BIT NULL,
    optionAppReview BIT NULL,
    optionSPH BIT NULL,
    optionMVR BIT NULL,
    optionSubstanceTest BIT NULL,
    optionPSP BIT NULL,
    optionCriminalBackgroundDatabase BIT NULL,
    optionCriminalBackgroundInvestigation BIT NULL
);

INSERT INTO Company (
    ID, CompanyCode, Name, Phone, Fax, Website,
    Email, Address1, Address2, City, [State], Zip,
    WebAppBaseUrl, LogoFilename, LogoRatio, LogoBlob, KeyPressDelay, TaxRate,
    FilePreviewMaxSize, LimitClients, LimitDrivers, LimitVehicles, AutomationServerPoll, AutomationServerEmailFrom,
    AutomationServerEmailServer, AutomationServerEmailServerPort, AutomationServerEmailUser, AutomationServerEmailPassword, AutomationServerEmailFooter, AutomationServerEmailUseSSLTLS,
    AutomationServerEmailLicenseCode, DrugRandomizer, DrugTestChangedSendEmail, DrugTestChangedEmailFromId, DrugTestChangedEmailSubject, DrugTestChangedEmailBody,
    QBConnectionStringURL, QBConnectionStringUser, QBConnectionStringPW, DPQCompleteSendEmail, DPQCompleteEmailFromId, DPQCompleteEmailSubject,
    DPQCompleteEmailBody, emailDrugSelectionSummaryFromId, emailDrugSelectionSummarySubject, emailDrugSelectionSummaryBody, emailDrugSelectionDetailsFromId, emailDrugSelectionDetailsSubject,
    emailDrugSelectionDetailsBody, emailWebAppSubmittedFromId, emailWebAppSubmittedSubject, emailWebAppSubmittedBody, emailSPHRequestFromId, emailSPHRequestSubject,
    emailSPHRequestBody, emailSPHResponseReviewFromId, emailSPHResponseReviewSubject, emailSPHResponseReviewBody, emailContractServicesChangedFromId, emailContractServicesChangedSubject,
    emailContractServicesChangedBody, emailReassignDriverFromId, emailReassignDriverSubject, emailReassignDriverBody, emailReassignedDriverFromId, emailReassignedDriverSubject,
    emailReassignedDriverBody, emailDrugTestScheduledFromId, emailDrugTestScheduledSubject, emailDrugTestScheduledBody, emailDriverAppLinkFromId, emailDriverAppLinkSubject,
    emailDriverAppLinkBody, emailNewDriverFromId, emailNewDriverSubject, emailNewDriverBody
) VALUES (
    1, '', 'Example Company', '', '', '',
    '', '', '', '', '', '',
    '', 'logo.png', 1, 0x89504E470D0A1A0A0000000D4948445200000001000000010802000000907753DE0000000C49444154789C63F8FFFF3F0005FE02FE0DEF46B80000000049454E44AE426082, 500, 0,
    1048576, '', '', '', 60, '',
    '', '', '', '', '', 0,
    '', 0, 0, 0, '', '',
    '', '', '', 0, 0, '',
    '', 0, '', '', 0, '',
    '', 0, '', '', 0, '',
    '', 0, '', '', 0, '',
    '', 0, '', '', 0, '',
    '', 0, '', '', 0, '',
    '', 0, '', ''
);

INSERT INTO SafetyScoreSetup (
    Score1Name, Score1Passenger, Score1Hazmat, Score1,
    Score2Name, Score2Passenger, Score2Hazmat, Score2,
    Score3Name, Score3Passenger, Score3Hazmat, Score3,
    Score4Name, Score4Passenger, Score4Hazmat, Score4,
    Score5Name, Score5Passenger, Score5Hazmat, Score5,
    Score6Name, Score6Passenger, Score6Hazmat, Score6,
    Score7Name, Score7Passenger, Score7Hazmat, Score7,
    Score8Name, Score8Passenger, Score8Hazmat, Score8,
    Score9Name, Score9Passenger, Score9Hazmat, Score9,
    Score10Name, Score10Passenger, Score10Hazmat, Score10
) VALUES (
    'Score 1', 100, 100, 100,
    'Score 2', 100, 100, 100,
    'Score 3', 100, 100, 100,
    'Score 4', 100, 100, 100,
    'Score 5', 100, 100, 100,
    'Score 6', 100, 100, 100,
    'Score 7', 100, 100, 100,
    'Score 8', 100, 100, 100,
    'Score 9', 100, 100, 100,
    'Score 10', 100, 100, 100
);
