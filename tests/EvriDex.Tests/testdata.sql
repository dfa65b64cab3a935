-- Test data for EvriDex on the stand-in FenteVik database (made from stubs/NHibernate.JetDriver/schema.sql):
-- one PAYEVNT 0003 pay event (EmpPayEvnt 1) with two employees, the second with a tax file number
-- that fails the check digit; header 1 submits it, header 2 is an update of it. Both are Uploaded (0)
-- and carry the message id the SuperChoice calls send as X-Message-ID.
INSERT INTO SbrHeader (Id, DateCreated, StatusDate, Status, AttemptCount, ServiceType, ReceiptId, SbrDocumentId) VALUES
 (1, '2024-07-08 09:00:00', '2024-07-08 09:00:00', 0, 0, 'PAYEVNT0003', 'FV-MSG-1', 1),
 (2, '2024-07-09 09:00:00', '2024-07-09 09:00:00', 0, 0, 'PAYEVNT0003U', 'FV-MSG-2', 1);

INSERT INTO EmpPayEvnt (Id, IsUpdateEvent, BmsId, PayerAbn, PayerBranchCode, PayerOrganisationName, PayerContactName, PayerEmailAddress, PayerBusinessHoursPhoneNumber, PayerAddressLine1, PayerSuburbOrTown, PayerStateOrTerritory, PayerPostcode, PayerCountryCode, PayUpdateDate, PayeeRecordCount, RunDateTimeStamp, SubmissionId, FullFileReplacementIndicator, PayerTotalPaygwAmount, PayerTotalGrossPayments, PayerTotalATOGrossPayments, RpPayerDeclarerIdentifier, RpPayerDeclarationDate, RpPayerDeclarationAcceptanceIndicator, IntRegisteredAgentDeclarationDate, IntRegisteredAgentDeclarationAcceptanceIndicator, PPE, PayFrequency, NetPay)
 VALUES (1, 0, 'FV-BMS-1', '51824753556', '1', 'Harbour Joinery Pty Ltd', 'Ann Lee', 'pay@harbourjoinery.example', '0299990000', '1 Quay St', 'Sydney', 'NSW', '2000', 'au', '2024-07-05 00:00:00', 2, '2024-07-05 10:30:00', 'S0003-1', 0, 640.00, 3100.00, 3100.00, 'Ann Lee', '2024-07-05 00:00:00', 1, '2024-07-05 00:00:00', 0, '2024-07-05 00:00:00', 'W', 2460.00);

INSERT INTO EmpPayEvntEmp (Id, EmpPayEvntID, EmployeeID, PayeeTFN, PayeePayrollID, PayeeFamilyName, PayeeFirstName, PayeeDayofBirth, PayeeMonthofBirth, PayeeYearofBirth, PayeeAddressLine1, PayeeSuburbOrTown, PayeeStateOrTerritory, PayeePostcode, PayeeCountryCode, PayeeCommencementDate, PeriodStartDate, PeriodEndDate, FinalEventIndicator, InbPayeeGrossPayments, InbPayeeTotalInbPaygwAmount, SuperGuaranteeAmount, OteAmount)
 VALUES (11, 1, 101, '123456782', 'E101', 'Nguyen', 'Mai', 4, 3, 1990, '5 Elm Rd', 'Newtown', 'NSW', '2042', 'au', '2020-02-01 00:00:00', '2024-07-01 00:00:00', '2024-07-05 00:00:00', 0, 1800.00, 380.00, 198.00, 1800.00),
        (12, 1, 102, '123456789', 'E102', 'Smith', 'Joe', 21, 11, 1985, '9 Oak Ave', 'Glebe', 'NSW', '2037', 'au', '2019-06-15 00:00:00', '2024-07-01 00:00:00', '2024-07-05 00:00:00', 0, 1300.00, 260.00, 143.00, 1300.00);
INSERT INTO EmpPayEvntEmpAllowanceItem (EmpPayEvntEmpID, AllowanceType, PayeeAllowanceAmount) VALUES (11, 'CD', 45.50);
INSERT INTO EmpPayEvntEmpDeductionItem (EmpPayEvntEmpID, DeductionType, PayeeDeductionAmount) VALUES (12, 'F', 20.00);
