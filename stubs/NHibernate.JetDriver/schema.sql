-- Schema of the stand-in FenteVik database (an SQLite file standing in for the Jet .mdb; see
-- NHibernate.JetDriver). Only the tables and columns EvlaVo's job paths read and write.
-- Make a database:  sqlite3 FenteVik.mdb < schema.sql

CREATE TABLE SbrHeader (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    DateCreated DATETIME,
    StatusDate DATETIME,
    Status INTEGER,
    AttemptCount INTEGER,
    Response TEXT,
    DetailedResponse TEXT,
    ServiceType TEXT,
    ServiceParameters TEXT,
    ReceiptId TEXT,
    ReceiptPayload TEXT,
    SbrDocumentId INTEGER
);

CREATE TABLE SbrConnection (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    SbrHeaderId INTEGER,
    ConnectionTime DATETIME,
    ConnectionStatus INTEGER,
    Attempt INTEGER,
    Response TEXT,
    DetailedResponse TEXT,
    XbrlRequest TEXT,
    XbrlResponse TEXT,
    ReceiptId TEXT,
    ReceiptPayload TEXT
);

CREATE TABLE SbrDocumentLink (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    SbrHeaderId INTEGER,
    SbrDocumentId INTEGER
);

CREATE TABLE BranelorLog (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    BranelorLogDateTime DATETIME,
    BranelorParams TEXT,
    ErrorMessage TEXT,
    CallType TEXT
);

CREATE TABLE EmpPayEvnt (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    IsUpdateEvent BIT,
    BmsId TEXT,
    PayerAbn TEXT,
    PayerWpn TEXT,
    PayerBranchCode TEXT,
    PayerOrganisationName TEXT,
    PayerContactName TEXT,
    PayerEmailAddress TEXT,
    PayerBusinessHoursPhoneNumber TEXT,
    PayerAddressLine1 TEXT,
    PayerAddressLine2 TEXT,
    PayerSuburbOrTown TEXT,
    PayerStateOrTerritory TEXT,
    PayerPostcode TEXT,
    PayerCountryCode TEXT,
    PayUpdateDate DATETIME,
    PayeeRecordCount INTEGER,
    RunDateTimeStamp DATETIME,
    SubmissionId TEXT,
    FullFileReplacementIndicator BIT,
    PayerTotalPaygwAmount DECIMAL,
    PayerTotalGrossPayments DECIMAL,
    PayerTotalATOGrossPayments DECIMAL,
    RpPayerDeclarerIdentifier TEXT,
    RpPayerDeclarationDate DATETIME,
    RpPayerDeclarationAcceptanceIndicator BIT,
    IntRegisteredAgentAbn TEXT,
    IntRegisteredAgentNumber TEXT,
    IntRegisteredAgentContactName TEXT,
    IntRegisteredAgentEmailAddress TEXT,
    IntRegisteredAgentBusinessHoursPhoneNumber TEXT,
    IntRegisteredAgentDeclarerIdentifier TEXT,
    IntRegisteredAgentDeclarationDate DATETIME,
    IntRegisteredAgentDeclarationAcceptanceIndicator BIT,
    ErrorMessage TEXT,
    PPE DATETIME,
    PayFrequency TEXT,
    NetPay DECIMAL,
    ReceiptId TEXT
);

CREATE TABLE EmpPayEvntEmp (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    EmpPayEvntID INTEGER,
    EmployeeID INTEGER,
    PayeeTFN TEXT,
    ContractorABN TEXT,
    PayeePayrollID TEXT,
    PayeeFamilyName TEXT,
    PayeeFirstName TEXT,
    PayeeOtherName TEXT,
    PayeeDayofBirth INTEGER,
    PayeeMonthofBirth INTEGER,
    PayeeYearofBirth INTEGER,
    PayeeAddressLine1 TEXT,
    PayeeAddressLine2 TEXT,
    PayeeSuburbOrTown TEXT,
    PayeeStateOrTerritory TEXT,
    PayeePostcode TEXT,
    PayeeCountryCode TEXT,
    PayeeEmailAddress TEXT,
    PayeePhoneNumber TEXT,
    PayeeCommencementDate DATETIME,
    PayeeCessationDate DATETIME,
    PeriodStartDate DATETIME,
    PeriodEndDate DATETIME,
    FinalEventIndicator BIT,
    InbPayeeGrossPayments DECIMAL,
    InbPayeeCdepPaymentAmount DECIMAL,
    InbPayeeTotalInbPaygwAmount DECIMAL,
    InbPayeeExemptForeignIncomeAmount DECIMAL,
    PayeeVoluntaryAgreementGrossPayment DECIMAL,
    PayeeTotalVoluntaryAgreementPaygwAmount DECIMAL,
    PsiPayeeLabourHireGrossPayment DECIMAL,
    PsiPayeeTotalLabourHirePaygwAmount DECIMAL,
    PayeeOtherSpecifiedGrossPayments DECIMAL,
    PayeeTotalOtherSpecifiedPaymentsPaygwAmount DECIMAL,
    PayeeJpdaForeignEmploymentIncomeGrossAmount DECIMAL,
    PayeeJpdaForeignEmploymentIncomeForeignTaxPaid DECIMAL,
    PayeeTotalFeiJpdaPaygwAmount DECIMAL,
    PayeeWorkingHolidayMakerGrossPayment DECIMAL,
    PayeeWorkingHolidayMakerPaygwAmount DECIMAL,
    PayeeGrossPaymentsForeignEmployment DECIMAL,
    PayeeForeignEmploymentIncomeForeignTaxPaid DECIMAL,
    PayeeTotalFeiPaygwAmount DECIMAL,
    PayeeLumpSumPaymentAType TEXT,
    PayeeLumpSumPaymentA DECIMAL,
    PayeeLumpSumPaymentB DECIMAL,
    PayeeLumpSumPaymentD DECIMAL,
    PayeeLumpSumPaymentE DECIMAL,
    SuperGuaranteeAmount DECIMAL,
    OteAmount DECIMAL,
    ReportableEmployerSuperContribution DECIMAL,
    PayeeRfbTaxableAmount DECIMAL,
    PayeeRfbExemptAmount DECIMAL,
    TfndPayeeEmploymentTypeCode TEXT,
    TfndPayeeResidencyStatus TEXT,
    TfndPayeeTaxFreeThresholdClaimed BIT,
    PayeeHelpIndicator BIT,
    PayeeTradeSupportLoanIndicator BIT,
    PayeeStudentLoanIndicator BIT,
    PayeeSeniorAustralianTaxOffsetClaimed BIT,
    PayeeTaxOffsetVariationAmount DECIMAL,
    PayeeDeclarerIdentifier TEXT,
    PayeeDeclarationDate DATETIME,
    PayeeDeclarationAcceptanceIndicator BIT,
    ErrorMessage TEXT
);

CREATE TABLE EmpPayEvntEmpEtp (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    EmpPayEvntEmpID INTEGER,
    EtpCode TEXT,
    PayeeEtpPaymentDate DATETIME,
    PayeeTerminationPaymentTaxFreeComponent DECIMAL,
    PayeeTerminationPaymentTaxableComponent DECIMAL,
    PayeeTotalEtpPaygwAmount DECIMAL
);

CREATE TABLE EmpPayEvntEmpAllowanceItem (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    EmpPayEvntEmpID INTEGER,
    AllowanceType TEXT,
    OtherAllowanceType TEXT,
    PayeeAllowanceAmount DECIMAL
);

CREATE TABLE EmpPayEvntEmpDeductionItem (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    EmpPayEvntEmpID INTEGER,
    DeductionType TEXT,
    PayeeDeductionAmount DECIMAL
);

CREATE TABLE Stp2PayEvnt (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    IsUpdateEvent BIT,
    BmsId TEXT,
    PayerAbn TEXT,
    PayerWpn TEXT,
    PayerBranchCode INTEGER,
    PayerOrganisationName TEXT,
    PayerContactName TEXT,
    PayerEmailAddress TEXT,
    PayerBusinessHoursPhoneNumber TEXT,
    PayerPostcode TEXT,
    PayerCountryCode TEXT,
    PayUpdateDate DATETIME,
    PayeeRecordCount INTEGER,
    RunDateTimeStamp DATETIME,
    SubmissionId TEXT,
    FullFileReplacementIndicator BIT,
    PayerTotalPaygwAmount DECIMAL,
    PayerTotalGrossPaymentsAmount DECIMAL,
    PayerTotalATOGrossPayments DECIMAL,
    RpPayerDeclarerIdentifier TEXT,
    RpPayerDeclarationDate DATETIME,
    RpPayerDeclarationAcceptanceIndicator BIT,
    IntRegisteredAgentAbn TEXT,
    IntRegisteredAgentNumber TEXT,
    IntRegisteredAgentContactName TEXT,
    IntRegisteredAgentEmailAddress TEXT,
    IntRegisteredAgentBusinessHoursPhoneNumber TEXT,
    IntRegisteredAgentDeclarerIdentifier TEXT,
    IntRegisteredAgentDeclarationDate DATETIME,
    IntRegisteredAgentDeclarationAcceptanceIndicator BIT,
    ErrorMessage TEXT,
    PPE DATETIME,
    PayFrequency TEXT,
    NetPay DECIMAL,
    ReceiptId TEXT
);

CREATE TABLE Stp2PayEvntEmp (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntID INTEGER,
    EmployeeID INTEGER,
    PayeeTFN TEXT,
    ContractorABN TEXT,
    PayeePayrollID TEXT,
    PayeeFamilyName TEXT,
    PayeeFirstName TEXT,
    PayeeOtherName TEXT,
    PayeeDayofBirth INTEGER,
    PayeeMonthofBirth INTEGER,
    PayeeYearofBirth INTEGER,
    PayeeAddressLine1 TEXT,
    PayeeAddressLine2 TEXT,
    PayeeSuburbOrTown TEXT,
    PayeeStateOrTerritory TEXT,
    PayeePostcode TEXT,
    PayeeCountryCode TEXT,
    PayeeEmailAddress TEXT,
    PayeePhoneNumber TEXT,
    PayeeCommencementDate DATETIME,
    PayeeCessationDate DATETIME,
    EmploymentBasisCode TEXT,
    CessationTypeCode TEXT,
    TaxTreatmentCode TEXT,
    TaxOffsetAmount DECIMAL,
    PeriodStartDate DATETIME,
    PeriodEndDate DATETIME,
    FinalEventIndicator BIT,
    ErrorMessage TEXT
);

CREATE TABLE Stp2PayEvntEmpDeductionItem (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntEmpID INTEGER,
    DeductionType TEXT,
    PayeeDeductionAmount DECIMAL
);

CREATE TABLE Stp2PayEvntEmpRFB (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntEmpID INTEGER,
    RfbExemptionStatusCode TEXT,
    PayeeRfbAmount DECIMAL
);

CREATE TABLE Stp2PayEvntEmpSuperEntitlementYTD (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntEmpID INTEGER,
    SuperEntitlementTypeCode TEXT,
    SuperEntitlementAmount DECIMAL
);

CREATE TABLE Stp2PayEvntEmpIncomeStream (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntEmpID INTEGER,
    IncomeStreamTypeCode TEXT,
    CountryCode TEXT,
    PaygwAmount DECIMAL,
    GrossAmount DECIMAL,
    OvertimeAmount DECIMAL,
    BonusesAndCommissionsAmount DECIMAL,
    DirectorsFeesAmount DECIMAL,
    CdepAmount DECIMAL
);

CREATE TABLE Stp2PayEvntEmpAllowanceItem (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntEmpIncomeStreamID INTEGER,
    AllowanceTypeCode TEXT,
    OtherAllowanceTypeDescription TEXT,
    PayeeAllowanceAmount DECIMAL
);

CREATE TABLE Stp2PayEvntEmpEtp (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntEmpIncomeStreamID INTEGER,
    EtpCode TEXT,
    PayeeEtpPaymentDate DATETIME,
    PayeeTerminationPaymentTaxFreeComponent DECIMAL,
    PayeeTerminationPaymentTaxableComponent DECIMAL,
    PayeeTotalEtpPaygwAmount DECIMAL
);

CREATE TABLE Stp2PayEvntEmpLumpSumPayment (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntEmpIncomeStreamID INTEGER,
    LumpSumTypeCode TEXT,
    LumpSumFY INTEGER,
    LumpSumPaymentAmount DECIMAL
);

CREATE TABLE Stp2PayEvntEmpPaidLeave (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntEmpIncomeStreamID INTEGER,
    PaidLeaveTypeCode TEXT,
    PaidLeavePaymentAmount DECIMAL
);

CREATE TABLE Stp2PayEvntEmpSalarySacrifice (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Stp2PayEvntEmpIncomeStreamID INTEGER,
    SalarySacrificeTypeCode TEXT,
    SalarySacrificeAmount DECIMAL
);

