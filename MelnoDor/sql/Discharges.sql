-- The Discharges database as the SQL Server stand-in (stubs/SqlServer) makes it, in SQLite's
-- dialect. A stored procedure is a row of StoredProcedures; a result column named "@X" gives the
-- value of the output parameter @X. Columns named as paths ("Soldier/Name/Full") are where the
-- DischargesBO components put the value in the record's XML; flags are 1 or 0.
CREATE TABLE StoredProcedures (Name TEXT PRIMARY KEY, Body TEXT NOT NULL);

CREATE TABLE DD214 (
  ID INTEGER PRIMARY KEY, Name TEXT, Rank TEXT, PayGrade TEXT, Department TEXT, SSN TEXT,
  DateOfBirth DATETIME, DateEnteredActiveDuty DATETIME, DateOfSeparation DATETIME,
  EffectiveDateOfPayGrade DATETIME, ServiceObligationTermDate DATETIME,
  NetActiveServiceYears INTEGER, NetActiveServiceMonths INTEGER, NetActiveServiceDays INTEGER,
  TotalPriorActiveYears INTEGER, TotalPriorActiveMonths INTEGER, TotalPriorActiveDays INTEGER,
  TotalPriorInactiveYears INTEGER, TotalPriorInactiveMonths INTEGER, TotalPriorInactiveDays INTEGER,
  ForeignServiceYears INTEGER, ForeignServiceMonths INTEGER, ForeignServiceDays INTEGER,
  SeaServiceYears INTEGER, SeaServiceMonths INTEGER, SeaServiceDays INTEGER,
  IETYears INTEGER, IETMonths INTEGER, IETDays INTEGER,
  LoanRepaymentCommitment TEXT, DaysAccruedLeavePay TEXT,
  EntryStreetAddress TEXT, EntryCity TEXT, EntryState TEXT, EntryZip TEXT,
  EntryHomeStreetAddress TEXT, EntryHomeCity TEXT, EntryHomeState TEXT, EntryHomeZip TEXT,
  TransferredToCommand TEXT, LastDutyAssignment TEXT, StationEffected TEXT,
  SGLICoverage TEXT, SGLIAmount TEXT, PrimarySpecialties TEXT, Awards TEXT, MilitaryEducation TEXT,
  CommissionedServiceAcademy INTEGER, CommissionedROTCScholarship INTEGER,
  EnlistedUnderLoanRepayment INTEGER, DentalExam INTEGER, Remarks TEXT,
  AddressStreetAfterSep TEXT, AddressCityAfterSep TEXT, AddressStateAfterSep TEXT, AddressZipAfterSep TEXT,
  DirOfVetAffairs TEXT, SendCopyToVetAffairs INTEGER, SendCopyToVetAffairsDC INTEGER,
  AuthOfficerName TEXT, AuthOfficerGrade TEXT, AuthOfficerTitle TEXT,
  SeparationAuthority TEXT, TypeOfSeparationDescription TEXT, CharacterOfService TEXT,
  SeparationCode TEXT, RECode TEXT, ReasonForSeparation TEXT, DatesOfTimeLost TEXT,
  RelativeName TEXT, RelativeAddressStreet TEXT, RelativeAddressCity TEXT,
  RelativeAddressState TEXT, RelativeAddressZip TEXT,
  NotAvailableForSignature INTEGER, Continuation TEXT);

CREATE TABLE DD215 (
  ID INTEGER PRIMARY KEY, "Soldier/Name/Full" TEXT, "Soldier/SSN" TEXT, "Soldier/Address" TEXT,
  Department TEXT, CorrectedSeparationDate DATETIME, SendCopy6To TEXT, SendCopy6 INTEGER,
  SendCopy3 INTEGER, Date DATETIME, "AuthorizingOfficer/Name/Full" TEXT,
  "AuthorizingOfficer/PayGrade/@Code" TEXT, "AuthorizingOfficer/Title" TEXT);

CREATE TABLE DD215Corrections (
  DD215ID INTEGER NOT NULL REFERENCES DD215 (ID), Number INTEGER NOT NULL,
  ItemNumberChanged TEXT, Correction TEXT);

CREATE TABLE NGB22 (
  ID INTEGER PRIMARY KEY, "Soldier/Name/Full" TEXT, "Soldier/SSN" TEXT,
  "Soldier/Rank/@Code" TEXT, "Soldier/PayGrade/@Code" TEXT, "Soldier/DateOfBirth" DATETIME,
  "Soldier/DateOfEnlistment" DATETIME, "Soldier/DateOfRank" DATETIME,
  "Soldier/ServiceObligationTerminationDate" DATETIME, "Soldier/Organization/Name" TEXT,
  "Soldier/Address/Line1" TEXT, "Soldier/Address/City" TEXT, "Soldier/Address/State" TEXT,
  "Soldier/Address/Zip" TEXT, "Soldier/SGLICoverage" INTEGER, "Soldier/SGLIAmount" TEXT,
  "Soldier/HighSchoolYearsCompleted" INTEGER, "Soldier/CollegeYearsCompleted" INTEGER,
  Department TEXT, NationalGuardOf TEXT, ServiceInThe TEXT, ReserveOfThe TEXT,
  EffectiveDate DATETIME, TransferredToCommand TEXT,
  "Service/Net/Years" INTEGER, "Service/Net/Months" INTEGER, "Service/Net/Days" INTEGER,
  "Service/PriorReserveComponent/Years" INTEGER, "Service/PriorReserveComponent/Months" INTEGER,
  "Service/PriorReserveComponent/Days" INTEGER,
  "Service/PriorFederal/Years" INTEGER, "Service/PriorFederal/Months" INTEGER, "Service/PriorFederal/Days" INTEGER,
  "Service/TotalPay/Years" INTEGER, "Service/TotalPay/Months" INTEGER, "Service/TotalPay/Days" INTEGER,
  "Service/TotalRetiredPay/Years" INTEGER, "Service/TotalRetiredPay/Months" INTEGER,
  "Service/TotalRetiredPay/Days" INTEGER,
  MilitaryEducation TEXT, PrimarySpecialties TEXT, Awards TEXT,
  SecurityInvestigationTypes TEXT, SecurityInvestigationDates TEXT, Remarks TEXT,
  "AuthorizingOfficer/Name/Full" TEXT, "AuthorizingOfficer/PayGrade/@Code" TEXT,
  "AuthorizingOfficer/Title" TEXT, DischargeReasons TEXT, CharacterOfService TEXT,
  TypeOfDischargeCertificate TEXT, "ReenlistmentEligibility/@Code" TEXT, RequestCopy INTEGER);

CREATE TABLE DA4836 (
  ID INTEGER PRIMARY KEY, Name TEXT, SSN TEXT, Grade TEXT, ExtensionMonths INTEGER,
  Date DATETIME, DDForm4Date DATETIME, DDForm4BasicPayEntryDate DATETIME, DDForm4ETS DATETIME,
  SignatureDate DATETIME, OathMonth INTEGER, OathCurrentAgreementMonth INTEGER,
  CertifyingOfficerMonth INTEGER, MemberOfID INTEGER, ExtensionRegulationID INTEGER,
  CertifyingOfficerName TEXT, CertifyingOfficerRank TEXT, CertifyingOfficerBranch TEXT);

CREATE TABLE Documents (
  DocumentID INTEGER PRIMARY KEY, AttachedToDocumentID INTEGER, AttachedToDocumentType TEXT,
  Name TEXT, DocumentType TEXT, Notes TEXT, DocumentData BLOB NOT NULL, CreatedBy TEXT,
  CreatedDate DATETIME DEFAULT CURRENT_TIMESTAMP);

INSERT INTO StoredProcedures VALUES ('usp_DD214_SEL', 'SELECT * FROM DD214 WHERE ID = @DD214ID');
INSERT INTO StoredProcedures VALUES ('usp_NGB22_SEL', 'SELECT * FROM NGB22 WHERE ID = @NGB22ID');
INSERT INTO StoredProcedures VALUES ('usp_Documents_Data_SEL',
  'SELECT DocumentID, Name, DocumentType, DocumentData FROM Documents WHERE DocumentID = @DocumentID');
INSERT INTO StoredProcedures VALUES ('usp_Documents_INS',
  'INSERT INTO Documents (AttachedToDocumentID, AttachedToDocumentType, Name, DocumentType, Notes, DocumentData, CreatedBy)
   VALUES (@AttachedToDocumentID, @AttachedToDocumentType, @Name, @DocumentType, @Notes, @DocumentData, @Login);
   SELECT last_insert_rowid() AS "@DocumentID"');
INSERT INTO StoredProcedures VALUES ('usp_Documents_DEL', 'DELETE FROM Documents WHERE DocumentID = @DocumentID');
