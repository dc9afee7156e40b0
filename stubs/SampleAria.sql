-- Sample RV database, Aria-shaped (Varis family: ARIA, ARIA10, ARIA11, ARIA15, VARIS), for the SQLite database stand-in.
-- Plain SQLite; make it with:  sqlite3 aria.db < SampleAria.sql
-- Dates are 'yyyy-MM-dd HH:mm:ss' text. Treatments and appointments are placed relative to the day the database is made,
-- so that each job finds work: sessions of the last days, appointments of the coming days.
-- Patients: 1 Smith (treated, insured), 2 Jones (treated), 3 Brown (blank SSN), 4 Davis (consult only).
-- One cancelled session/appointment (ScheduledActivitySer 1004) and one moved appointment (1102).

CREATE TABLE Patient (PatientSer INTEGER PRIMARY KEY, PatientId VARCHAR(25) COLLATE NOCASE, PatientId2 VARCHAR(25) COLLATE NOCASE,
    SSN VARCHAR(11), Sex VARCHAR(16) COLLATE NOCASE, DateOfBirth DATETIME, CreationDate DATETIME, LastName VARCHAR(64) COLLATE NOCASE,
    FirstName VARCHAR(64) COLLATE NOCASE, MiddleName VARCHAR(64) COLLATE NOCASE, NameSuffix VARCHAR(16), PatientType VARCHAR(32) COLLATE NOCASE,
    HomePhone VARCHAR(32), WorkPhone VARCHAR(32), HstryDateTime DATETIME, HstryTaskName VARCHAR(64), HstryUserName VARCHAR(64));
CREATE TABLE Address (AddressSer INTEGER PRIMARY KEY, AddressLine1 VARCHAR(64), AddressLine2 VARCHAR(64),
    AddressLine3 VARCHAR(64), CityOrTownship VARCHAR(64), StateOrProvince VARCHAR(64), PostalCode VARCHAR(16), Country VARCHAR(64),
    PhoneNumber1 VARCHAR(32), PhoneNumber2 VARCHAR(32), EMailAddress VARCHAR(64), HstryDateTime DATETIME);
CREATE TABLE PatientAddress (PatientSer INT, AddressSer INT, PrimaryFlag BIT, HstryDateTime DATETIME);
CREATE TABLE Payor (PayorSer INTEGER PRIMARY KEY, CompanyName VARCHAR(64), PlanNumber VARCHAR(32), StreetAddress1 VARCHAR(64),
    StreetAddress2 VARCHAR(64), City VARCHAR(64), State VARCHAR(32), PostalCode VARCHAR(16), Phone VARCHAR(32), EffectiveDate DATETIME,
    EndDate DATETIME, ObjectStatus VARCHAR(16));
CREATE TABLE PatientPayor (PatientSer INT, PayorSer INT, PolicyNumber VARCHAR(32), InsrdGroupNumber VARCHAR(32), InsrdGroupName VARCHAR(64),
    InsrdName VARCHAR(64), Relationship VARCHAR(32), PrimaryFlag BIT, VerificationDate DATETIME, HstryDateTime DATETIME);
CREATE TABLE Employer (PatientSer INT, EmployerName VARCHAR(64));
CREATE TABLE PatientParticular (PatientSer INT, MaritalStatus VARCHAR(32));
CREATE TABLE PatientDepartment (PatientSer INT, DepartmentSer INT);
CREATE TABLE PointOfContact (PatientSer INT, AddressSer INT);
CREATE TABLE PatientActuals (PatientSer INT, InPatientFlag BIT);
CREATE TABLE Resource (ResourceSer INTEGER PRIMARY KEY, HstryDateTime DATETIME);
CREATE TABLE ResourceAddress (ResourceSer INT, AddressSer INT);
CREATE TABLE Doctor (ResourceSer INTEGER PRIMARY KEY, DoctorId VARCHAR(25) COLLATE NOCASE, LastName VARCHAR(64), FirstName VARCHAR(64),
    MiddleName VARCHAR(64), NameSuffix VARCHAR(16), AliasName VARCHAR(64), Specialty VARCHAR(64), OncologistFlag BIT);
CREATE TABLE PatientDoctor (PatientSer INT, ResourceSer INT, PrimaryFlag BIT, OncologistFlag BIT);
CREATE TABLE Machine (ResourceSer INTEGER PRIMARY KEY, MachineId VARCHAR(25) COLLATE NOCASE, MachineName VARCHAR(64),
    MachineSerialNo VARCHAR(32), MachineScale VARCHAR(32), AliasName VARCHAR(64));
CREATE TABLE Staff (ResourceSer INTEGER PRIMARY KEY, StaffId VARCHAR(25) COLLATE NOCASE, AliasName VARCHAR(64), LastName VARCHAR(64), FirstName VARCHAR(64));
CREATE TABLE Auxiliary (ResourceSer INTEGER PRIMARY KEY, AuxiliaryId VARCHAR(25) COLLATE NOCASE, AuxiliaryName VARCHAR(64));
CREATE TABLE Venue (ResourceSer INTEGER PRIMARY KEY, VenueName VARCHAR(64));

-- Courses, plans, sessions and treatment history
CREATE TABLE Course (CourseSer INTEGER PRIMARY KEY, PatientSer INT, CourseId VARCHAR(16) COLLATE NOCASE, ClinicalStatus VARCHAR(16),
    ClinicalProtocolDir VARCHAR(64), Comment VARCHAR(254), CompletedByUserName VARCHAR(64), CompletedDateTime DATETIME, StartDateTime DATETIME,
    Intent VARCHAR(32), HstryDateTime DATETIME, HstryTaskName VARCHAR(64), HstryUserName VARCHAR(64));
CREATE TABLE ClinicalConcept (ClinicalConceptSer INTEGER PRIMARY KEY, CourseSer INT, ClinicalConceptId VARCHAR(64), HstryDateTime DATETIME);
CREATE TABLE Prescription (PrescriptionSer INTEGER PRIMARY KEY, PrescriptionName VARCHAR(64), Site VARCHAR(64), Technique VARCHAR(64),
    Notes VARCHAR(254), NumberOfFractions INT, CreationDate DATETIME, CreationUserName VARCHAR(64), HstryDateTime DATETIME);
CREATE TABLE PlanSetup (PlanSetupSer INTEGER PRIMARY KEY, CourseSer INT, PrescriptionSer INT, ClinicalConceptSer INT, PlanSetupId VARCHAR(16),
    PlanSetupName VARCHAR(64), Status VARCHAR(32), StatusDate DATETIME, TreatmentType VARCHAR(32), CreationDate DATETIME,
    CreationUserName VARCHAR(64), HstryDateTime DATETIME, HstryTaskName VARCHAR(64));
CREATE TABLE RTPlan (RTPlanSer INTEGER PRIMARY KEY, PlanSetupSer INT, HstryDateTime DATETIME, HstryTaskName VARCHAR(64));
CREATE TABLE Fractionation (FractionationSer INTEGER PRIMARY KEY, PlanSetupSer INT, NoFractions INT, FractionPerDay INT, FractionPerWeek INT,
    PrescribedDose FLOAT);
CREATE TABLE EnergyMode (EnergyModeSer INTEGER PRIMARY KEY, ResourceSer INT, Energy INT, RadiationType VARCHAR(8), EnergyMode VARCHAR(16));
CREATE TABLE Radiation (RadiationSer INTEGER PRIMARY KEY, PlanSetupSer INT, CourseSer INT, ResourceSer INT, RadiationId VARCHAR(16),
    RadiationName VARCHAR(64), RadiationNumber INT, RadiationOrder INT, RadiationType VARCHAR(16), HstryDateTime DATETIME);
CREATE TABLE Field (RadiationSer INTEGER PRIMARY KEY, EnergyModeSer INT, MUpGy FLOAT);
CREATE TABLE ExternalField (RadiationSer INTEGER PRIMARY KEY, GantryRtn FLOAT);
CREATE TABLE ExternalFieldCommon (RadiationSer INTEGER PRIMARY KEY, EnergyModeSer INT, MetersetPerGy FLOAT, Meterset FLOAT, TreatmentTime FLOAT);
CREATE TABLE RadiationHstry (RadiationHstrySer INTEGER PRIMARY KEY, RadiationSer INT, PatientSer INT, FractionNumber INT, RadiationType VARCHAR(16),
    TreatmentDeliveryType VARCHAR(32), TreatmentStartTime DATETIME, TreatmentEndTime DATETIME, TreatmentTime FLOAT, HstryDateTime DATETIME);
CREATE TABLE ExternalFieldHstry (RadiationHstrySer INTEGER PRIMARY KEY, CollX1 FLOAT, CollX2 FLOAT, CollY1 FLOAT, CollY2 FLOAT, StopAngle FLOAT,
    DoseRate INT, Technique VARCHAR(32));
CREATE TABLE ExternalFieldCommonHstry (RadiationHstrySer INTEGER PRIMARY KEY, ActualMeterset FLOAT, NominalEnergy INT, PFFlag BIT, PIFlag BIT);
CREATE TABLE PatientVolume (PatientVolumeSer INTEGER PRIMARY KEY, PatientVolumeId VARCHAR(32), VolumeId VARCHAR(32));
CREATE TABLE RefPoint (RefPointSer INTEGER PRIMARY KEY, PatientSer INT, PatientVolumeSer INT, RefPointId VARCHAR(32), RefPointName VARCHAR(64),
    RefPointType VARCHAR(32), DailyDoseLimit FLOAT, SessionDoseLimit FLOAT, TotalDoseLimit FLOAT, HstryDateTime DATETIME,
    HstryTaskName VARCHAR(64), HstryUserName VARCHAR(64));
CREATE TABLE RadiationRefPoint (RadiationSer INT, RefPointSer INT, RTPlanSer INT, FieldDose FLOAT, DoseSpecificationFlag BIT, CacheKeySer INT,
    HstryDateTime DATETIME);
CREATE TABLE FieldRefPoint (RadiationSer INT, RefPointSer INT, FractionationSer INT, FieldDose FLOAT, Depth FLOAT, DoseSpecificationFlag BIT,
    CacheKeySer INT, HstryDateTime DATETIME);
CREATE TABLE DoseContribution (RefPointSer INT, RTPlanSer INT, FractionationSer INT, DosePerFraction FLOAT, PrimaryFlag BIT, HstryDateTime DATETIME);
CREATE TABLE Session (SessionSer INTEGER PRIMARY KEY, CourseSer INT, SessionNum INT, Status VARCHAR(32), Comment VARCHAR(254), HstryDateTime DATETIME,
    HstryTaskName VARCHAR(64), HstryUserName VARCHAR(64));
CREATE TABLE SessionField (SessionSer INT, RadiationSer INT);
CREATE TABLE SessionFractionation (SessionSer INT, FractionationSer INT);
CREATE TABLE TreatmentFieldHstry (TreatmentFieldHstrySer INTEGER PRIMARY KEY, PatientSer INT, CourseSer INT, SessionSer INT, RadiationSer INT,
    RadiationHstrySer INT, FractionationSer INT, FieldId VARCHAR(16), FieldName VARCHAR(64), FractionNumber INT, TreatmentDateTime DATETIME,
    TreatmentRecordDateTime DATETIME, ActualMU FLOAT, EnergyMode VARCHAR(16), NominalEnergy INT, RadiationType VARCHAR(16), PIFlag BIT,
    ResourceSer INT, UserName1 VARCHAR(64), HstryDateTime DATETIME);
CREATE TABLE RefPointHstry (RefPointHstrySer INTEGER PRIMARY KEY, RefPointSer INT, RadiationHstrySer INT, TreatmentFieldHstrySer INT,
    ActualDose FLOAT, Comment VARCHAR(254), HstryDateTime DATETIME, HstryTaskName VARCHAR(64), HstryUserName VARCHAR(64));
CREATE TABLE ConfigurationSet (ConfigurationSetSer INTEGER PRIMARY KEY, ConfigurationSetId VARCHAR(32));
CREATE TABLE ConfigurationItem (ConfigurationSetSer INT, ConfigurationItemId VARCHAR(32), ConfigValue VARCHAR(32));

-- Activities, appointments and charges
CREATE TABLE ActivityCategory (ActivityCategorySer INTEGER PRIMARY KEY, ActivityCategoryCode VARCHAR(64) COLLATE NOCASE);
CREATE TABLE Activity (ActivitySer INTEGER PRIMARY KEY, ActivityCode VARCHAR(64) COLLATE NOCASE, ActivityCategorySer INT, ActivityType VARCHAR(32),
    ActivityRevCount INT, ObjectStatus VARCHAR(16));
CREATE TABLE ActivityInstance (ActivityInstanceSer INTEGER PRIMARY KEY, ActivitySer INT, DepartmentSer INT, ObjectStatus VARCHAR(16),
    HstryDateTime DATETIME);
CREATE TABLE ScheduledActivity (ScheduledActivitySer INTEGER PRIMARY KEY, ActivityInstanceSer INT, PatientSer INT,
    ScheduledActivityCode VARCHAR(32) COLLATE NOCASE, ObjectStatus VARCHAR(16) COLLATE NOCASE, ScheduledStartTime DATETIME,
    ScheduledEndTime DATETIME, ActualStartDate DATETIME, ActivityNote VARCHAR(254), UID VARCHAR(64), HstryDateTime DATETIME);
CREATE TABLE ActivitySession (ScheduledActivitySer INT, SessionSer INT);
CREATE TABLE ActivityCapture (ActivityCaptureSer INTEGER PRIMARY KEY, ActivityInstanceSer INT, CourseSer INT,
    AttendingOncologistSer INT, ResourceSer INT, DepartmentSer INT, ObjectStatus VARCHAR(16), HstryDateTime DATETIME);
CREATE TABLE ProcedureCode (ProcedureCodeSer INTEGER PRIMARY KEY, ProcedureCode VARCHAR(16), ObjectStatus VARCHAR(16));
CREATE TABLE ActInstProcCode (ActInstProcCodeSer INTEGER PRIMARY KEY, ActivityInstanceSer INT, ProcedureCodeSer INT, FromDateOfService DATETIME,
    ToDateOfService DATETIME, CompletedBy VARCHAR(64), CompletedDateTime DATETIME, ObjectStatus VARCHAR(16), HstryDateTime DATETIME);
CREATE TABLE Attendee (ActivityInstanceSer INT, ResourceSer INT, HstryDateTime DATETIME);
CREATE TABLE PatientLocation (ScheduledActivitySer INT, ResourceSer INT, HstryDateTime DATETIME);

-- The views the program reads under their vv_ names
CREATE VIEW vv_Session AS SELECT * FROM Session;
CREATE VIEW vv_TreatmentFieldHstry AS SELECT * FROM TreatmentFieldHstry;
CREATE VIEW vv_RadiationHstry AS SELECT r.*, p.PatientId FROM RadiationHstry r LEFT JOIN Patient p ON p.PatientSer = r.PatientSer;
CREATE VIEW vv_Radiation AS SELECT * FROM Radiation;
CREATE VIEW vv_ExternalFieldCommon AS SELECT * FROM ExternalFieldCommon;
CREATE VIEW vv_syTFHFull AS SELECT t.TreatmentFieldHstrySer AS TreatmentRecordSer, t.PatientSer, t.RadiationSer, t.RadiationHstrySer,
    r.RadiationId, t.RadiationType, t.ResourceSer, t.FractionNumber, t.ActualMU AS ActualMeterset, t.PIFlag, t.UserName1,
    t.TreatmentDateTime, t.TreatmentRecordDateTime, t.HstryDateTime, rh.TreatmentDeliveryType
    FROM TreatmentFieldHstry t LEFT JOIN Radiation r ON r.RadiationSer = t.RadiationSer
    LEFT JOIN RadiationHstry rh ON rh.RadiationHstrySer = t.RadiationHstrySer;

-- Data --------------------------------------------------------------------------------------------------------------
INSERT INTO Patient VALUES
 (1, 'ARIA001', 'MRN1001', '123-45-6789', 'Female', '1955-03-14 00:00:00', '2023-11-02 09:12:00', 'Smith', 'Anna', 'L', NULL, 'ActivePatient', '555-201-1111', '555-201-2222', datetime('now', 'localtime', '-20 days'), 'Registration', 'jdoe'),
 (2, 'ARIA002', 'MRN1002', '234-56-7890', 'Male', '1948-11-02 00:00:00', '2023-12-11 14:40:00', 'Jones', 'Bernard', NULL, 'Jr', 'ActivePatient', '555-202-1111', NULL, datetime('now', 'localtime', '-15 days'), 'Registration', 'jdoe'),
 (3, 'ARIA003', 'MRN1003', '', 'Female', '1970-07-21 00:00:00', '2024-01-08 10:05:00', 'Brown', 'Clara', NULL, NULL, 'ActivePatient', '555-203-1111', NULL, datetime('now', 'localtime', '-10 days'), 'Registration', 'jdoe'),
 (4, 'ARIA004', 'MRN1004', '345-67-8901', 'Male', '1962-01-30 00:00:00', '2024-02-19 08:30:00', 'Davis', 'Daniel', 'K', NULL, 'ActivePatient', '555-204-1111', '555-204-2222', datetime('now', 'localtime', '-5 days'), 'Registration', 'jdoe');
INSERT INTO Address VALUES
 (11, '12 Elm Street', 'Apt 4', NULL, 'Springfield', 'Illinois', '62701', 'USA', '555-201-1111', NULL, 'anna.smith@example.org', datetime('now', 'localtime', '-20 days')),
 (12, '400 Oak Avenue', NULL, NULL, 'Riverton', 'Wyoming', '82501', 'USA', '555-202-1111', NULL, NULL, datetime('now', 'localtime', '-15 days')),
 (13, '9 Birch Road', NULL, NULL, 'Lakeside', 'California', '92040', 'USA', '555-203-1111', NULL, NULL, datetime('now', 'localtime', '-10 days')),
 (14, '77 Pine Lane', 'Unit B', NULL, 'Hillsboro', 'Oregon', '97123', 'USA', '555-204-1111', NULL, 'dan.davis@example.org', datetime('now', 'localtime', '-5 days')),
 (15, '1 Cancer Center Drive', 'Suite 100', NULL, 'Springfield', 'IL', '62702', 'USA', '555-300-1000', NULL, NULL, '2023-01-01 00:00:00');
INSERT INTO PatientAddress VALUES (1, 11, 1, datetime('now', 'localtime', '-20 days')), (2, 12, 1, datetime('now', 'localtime', '-15 days')),
 (3, 13, 1, datetime('now', 'localtime', '-10 days')), (4, 14, 1, datetime('now', 'localtime', '-5 days'));
INSERT INTO Payor VALUES (51, 'Medicare Part B', 'MCB-01', 'PO Box 100', NULL, 'Baltimore', 'MD', '21235', '800-633-4227', '2020-01-01 00:00:00', NULL, 'Active'),
 (52, 'Blue Shield', 'BS-220', '50 Beale Street', NULL, 'San Francisco', 'CA', '94105', '800-555-0100', '2022-01-01 00:00:00', NULL, 'Active');
INSERT INTO PatientPayor VALUES (1, 51, '1EG4-TE5-MK72', 'GRP-1', 'Medicare', 'Anna Smith', 'Self', 1, '2024-01-05 00:00:00', datetime('now', 'localtime', '-20 days')),
 (2, 52, 'XBS0042', 'GRP-77', 'Acme Corp', 'Bernard Jones', 'Self', 1, '2024-01-06 00:00:00', datetime('now', 'localtime', '-15 days'));
INSERT INTO Employer VALUES (1, 'Retired'), (2, 'Acme Corp');
INSERT INTO PatientParticular VALUES (1, 'Married'), (2, 'Widowed'), (3, 'Single'), (4, 'Married');
INSERT INTO PatientDepartment VALUES (1, 1), (2, 1), (3, 1), (4, 1);
INSERT INTO PatientActuals VALUES (1, 0), (2, 1), (3, 0), (4, 0);
INSERT INTO Resource VALUES (101, '2023-01-01 00:00:00'), (102, '2023-01-01 00:00:00'), (201, '2023-01-01 00:00:00'),
 (202, '2023-01-01 00:00:00'), (301, '2023-01-01 00:00:00'), (401, '2023-01-01 00:00:00');
INSERT INTO ResourceAddress VALUES (101, 15), (102, 15);
INSERT INTO Doctor VALUES (101, 'DRGRAY', 'Gray', 'Helen', NULL, NULL, 'Dr. Gray MD', 'Radiation Oncology', 1),
 (102, 'DRWHITE', 'White', 'Peter', 'J', NULL, 'Dr. White DO', 'Internal Medicine', 0);
INSERT INTO PatientDoctor VALUES (1, 101, 1, 1), (1, 102, 0, 0), (2, 101, 1, 1), (3, 101, 1, 1), (4, 101, 1, 1), (4, 102, 0, 0);
INSERT INTO Machine VALUES (201, 'LA1', 'Linac 1', 'SN-4411', 'IEC61217', 'Linac 1'), (202, 'LA2', 'Linac 2', 'SN-4412', 'IEC61217', 'Linac 2');
INSERT INTO Staff VALUES (301, 'RTT1', 'Therapist One', 'One', 'Terry');
INSERT INTO Auxiliary VALUES (401, 'CT1', 'CT Simulator');

INSERT INTO Course VALUES
 (11, 1, 'C1', 'ACTIVE', NULL, 'Left breast', NULL, NULL, datetime('now', 'localtime', '-12 days'), 'CURATIVE', datetime('now', 'localtime', '-12 days'), 'Course', 'drgray'),
 (12, 2, 'C1', 'ACTIVE', NULL, 'Prostate', NULL, NULL, datetime('now', 'localtime', '-9 days'), 'CURATIVE', datetime('now', 'localtime', '-9 days'), 'Course', 'drgray'),
 (13, 4, 'C1', 'ACTIVE', NULL, 'Lung consult', NULL, NULL, datetime('now', 'localtime', '-5 days'), 'PALLIATIVE', datetime('now', 'localtime', '-5 days'), 'Course', 'drgray'),
 (14, 1, 'QA1', 'COMPLETED', NULL, 'QA course', 'drgray', datetime('now', 'localtime', '-30 days'), datetime('now', 'localtime', '-31 days'), NULL, datetime('now', 'localtime', '-30 days'), 'Course', 'drgray');
INSERT INTO ClinicalConcept VALUES (21, 11, 'Breast', datetime('now', 'localtime', '-12 days')), (22, 12, 'Prostate', datetime('now', 'localtime', '-9 days'));
INSERT INTO Prescription VALUES (31, 'Breast 50/25', 'Left breast', 'IMRT', 'Daily', 25, datetime('now', 'localtime', '-12 days'), 'drgray', datetime('now', 'localtime', '-12 days')),
 (32, 'Prostate 78/39', 'Prostate', 'IMRT', NULL, 39, datetime('now', 'localtime', '-9 days'), 'drgray', datetime('now', 'localtime', '-9 days'));
INSERT INTO PlanSetup VALUES (41, 11, 31, 21, 'LBR1', 'Left breast IMRT', 'TreatApproval', datetime('now', 'localtime', '-11 days'), 'IMRT', datetime('now', 'localtime', '-12 days'), 'drgray', datetime('now', 'localtime', '-11 days'), 'Approve'),
 (42, 12, 32, 22, 'PRO1', 'Prostate IMRT', 'TreatApproval', datetime('now', 'localtime', '-8 days'), 'IMRT', datetime('now', 'localtime', '-9 days'), 'drgray', datetime('now', 'localtime', '-8 days'), 'Approve');
INSERT INTO RTPlan VALUES (51, 41, datetime('now', 'localtime', '-11 days'), 'Approve'), (52, 42, datetime('now', 'localtime', '-8 days'), 'Approve');
INSERT INTO Fractionation VALUES (61, 41, 25, 1, 5, 200.0), (62, 42, 39, 1, 5, 200.0);
INSERT INTO EnergyMode VALUES (71, 201, 6, 'X', '6X'), (72, 201, 15, 'X', '15X'), (73, 202, 6, 'X', '6X');
INSERT INTO Radiation VALUES (81, 41, 11, 201, 'LBR1-1', 'Tangent med', 1, 1, 'Photon', datetime('now', 'localtime', '-11 days')),
 (82, 41, 11, 201, 'LBR1-2', 'Tangent lat', 2, 2, 'Photon', datetime('now', 'localtime', '-11 days')),
 (83, 42, 12, 202, 'PRO1-1', 'Arc 1', 1, 1, 'Photon', datetime('now', 'localtime', '-8 days'));
INSERT INTO Field VALUES (81, 71, 120.0), (82, 71, 118.0), (83, 73, 240.0);
INSERT INTO ExternalField VALUES (81, 300.0), (82, 120.0), (83, 181.0);
INSERT INTO ExternalFieldCommon VALUES (81, 71, 120.0, 120.0, 0.6), (82, 71, 118.0, 118.0, 0.6), (83, 73, 240.0, 240.0, 1.5);
INSERT INTO PatientVolume VALUES (91, 'PTV', 'PTV_Breast'), (92, 'PTV', 'PTV_Prostate');
INSERT INTO RefPoint VALUES (95, 1, 91, 'BreastRP', 'Breast ref', 'Target', 200, 200, 5000, datetime('now', 'localtime', '-11 days'), 'Plan', 'drgray'),
 (96, 2, 92, 'ProstRP', 'Prostate ref', 'Target', 200, 200, 7800, datetime('now', 'localtime', '-8 days'), 'Plan', 'drgray');
INSERT INTO RadiationRefPoint VALUES (81, 95, 51, 100.0, 1, NULL, datetime('now', 'localtime', '-11 days')), (82, 95, 51, 100.0, 1, NULL, datetime('now', 'localtime', '-11 days')),
 (83, 96, 52, 200.0, 1, NULL, datetime('now', 'localtime', '-8 days'));
INSERT INTO FieldRefPoint VALUES (81, 95, 61, 100.0, 5.0, 1, NULL, datetime('now', 'localtime', '-11 days')), (83, 96, 62, 200.0, 8.0, 1, NULL, datetime('now', 'localtime', '-8 days'));
INSERT INTO DoseContribution VALUES (95, 51, 61, 200.0, 1, datetime('now', 'localtime', '-11 days')), (96, 52, 62, 200.0, 1, datetime('now', 'localtime', '-8 days'));
INSERT INTO ConfigurationSet VALUES (1, 'GblUnit');
INSERT INTO ConfigurationItem VALUES (1, 'Dose', 'cGy');

-- Treatment sessions: Smith days -3, -2, -1 (the one of day -2 cancelled), Jones days -2, -1.
INSERT INTO Session VALUES
 (501, 11, 1, 'Completed', NULL, datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes'), 'Treat', 'rtt1'),
 (502, 11, 2, 'Cancelled', 'Machine down', datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours'), 'Treat', 'rtt1'),
 (503, 11, 3, 'Completed', NULL, datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+20 minutes'), 'Treat', 'rtt1'),
 (504, 12, 1, 'Completed', NULL, datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+25 minutes'), 'Treat', 'rtt1'),
 (505, 12, 2, 'Completed', NULL, datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+25 minutes'), 'Treat', 'rtt1');
INSERT INTO SessionField VALUES (501, 81), (501, 82), (503, 81), (503, 82), (504, 83), (505, 83);
INSERT INTO SessionFractionation VALUES (501, 61), (503, 61), (504, 62), (505, 62);
INSERT INTO RadiationHstry VALUES
 (601, 81, 1, 1, 'Photon', 'TREATMENT', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+10 minutes'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+11 minutes'), 0.6, datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+11 minutes')),
 (602, 82, 1, 1, 'Photon', 'TREATMENT', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+12 minutes'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+13 minutes'), 0.6, datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+13 minutes')),
 (603, 81, 1, 2, 'Photon', 'TREATMENT', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+10 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+11 minutes'), 0.6, datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+11 minutes')),
 (604, 82, 1, 2, 'Photon', 'TREATMENT', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+12 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+13 minutes'), 0.6, datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+13 minutes')),
 (605, 83, 2, 1, 'Photon', 'TREATMENT', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+15 minutes'), datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+17 minutes'), 1.5, datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+17 minutes')),
 (606, 83, 2, 2, 'Photon', 'TREATMENT', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+15 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+17 minutes'), 1.5, datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+17 minutes'));
INSERT INTO ExternalFieldHstry VALUES (601, -7.5, 7.5, -10.0, 10.0, 300.0, 600, 'STATIC'), (602, -7.5, 7.5, -10.0, 10.0, 120.0, 600, 'STATIC'),
 (603, -7.5, 7.5, -10.0, 10.0, 300.0, 600, 'STATIC'), (604, -7.5, 7.5, -10.0, 10.0, 120.0, 600, 'STATIC'),
 (605, -5.0, 5.0, -6.0, 6.0, 179.0, 600, 'ARC'), (606, -5.0, 5.0, -6.0, 6.0, 179.0, 600, 'ARC');
INSERT INTO ExternalFieldCommonHstry VALUES (601, 120, 6, 0, 0), (602, 118, 6, 0, 0), (603, 120, 6, 0, 0), (604, 118, 6, 0, 0), (605, 480, 6, 0, 0), (606, 480, 6, 0, 0);
INSERT INTO TreatmentFieldHstry VALUES
 (701, 1, 11, 501, 81, 601, 61, 'LBR1-1', 'Tangent med', 1, datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+10 minutes'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+11 minutes'), 120, '6X', 6, 'X', 0, 201, 'rtt1', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+11 minutes')),
 (702, 1, 11, 501, 82, 602, 61, 'LBR1-2', 'Tangent lat', 1, datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+12 minutes'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+13 minutes'), 118, '6X', 6, 'X', 0, 201, 'rtt1', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+13 minutes')),
 (703, 1, 11, 503, 81, 603, 61, 'LBR1-1', 'Tangent med', 2, datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+10 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+11 minutes'), 120, '6X', 6, 'X', 0, 201, 'rtt1', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+11 minutes')),
 (704, 1, 11, 503, 82, 604, 61, 'LBR1-2', 'Tangent lat', 2, datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+12 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+13 minutes'), 118, '6X', 6, 'X', 0, 201, 'rtt1', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+13 minutes')),
 (705, 2, 12, 504, 83, 605, 62, 'PRO1-1', 'Arc 1', 1, datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+15 minutes'), datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+17 minutes'), 480, '6X', 6, 'X', 0, 202, 'rtt1', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+17 minutes')),
 (706, 2, 12, 505, 83, 606, 62, 'PRO1-1', 'Arc 1', 2, datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+15 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+17 minutes'), 480, '6X', 6, 'X', 0, 202, 'rtt1', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+17 minutes'));
INSERT INTO RefPointHstry VALUES
 (801, 95, 601, 701, 100.0, NULL, datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+11 minutes'), 'Treat', 'rtt1'),
 (802, 95, 602, 702, 100.0, NULL, datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+13 minutes'), 'Treat', 'rtt1'),
 (803, 95, 603, 703, 100.0, NULL, datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+11 minutes'), 'Treat', 'rtt1'),
 (804, 95, 604, 704, 100.0, NULL, datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+13 minutes'), 'Treat', 'rtt1'),
 (805, 96, 605, 705, 200.0, NULL, datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+17 minutes'), 'Treat', 'rtt1'),
 (806, 96, 606, 706, 200.0, NULL, datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+17 minutes'), 'Treat', 'rtt1');

INSERT INTO ActivityCategory VALUES (901, 'Treatment'), (902, 'Imaging'), (903, 'Consult');
INSERT INTO Activity VALUES (911, 'IMRT Treatment', 901, 'Machine', 1, 'Active'), (912, 'Port Film', 902, 'Machine', 1, 'Active'),
 (913, 'New Patient Consult', 903, 'Doctor', 1, 'Active'), (914, 'CT Simulation', 902, 'Auxiliary', 1, 'Active');
INSERT INTO ProcedureCode VALUES (921, '77385', 'Active'), (922, '77417', 'Active'), (923, '99205', 'Active'), (924, '77412', 'Active');
-- 1001-1005: treatments of the sessions above (1004 cancelled); 1006: a port film; 1101-1103: coming appointments (1102 moved).
INSERT INTO ActivityInstance VALUES
 (1001, 911, 1, 'Active', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes')),
 (1002, 911, 1, 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+20 minutes')),
 (1003, 911, 1, 'Active', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+25 minutes')),
 (1004, 911, 1, 'Active', datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours')),
 (1005, 911, 1, 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+25 minutes')),
 (1006, 912, 1, 'Active', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+25 minutes')),
 (1101, 911, 1, 'Active', datetime('now', 'localtime', '-1 days')),
 (1102, 911, 1, 'Active', datetime('now', 'localtime', '-1 hours')),
 (1103, 913, 1, 'Active', datetime('now', 'localtime', '-1 days'));
INSERT INTO ScheduledActivity VALUES
 (1001, 1001, 1, 'Completed', 'Active', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+15 minutes'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+5 minutes'), NULL, 'UID-1001', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes')),
 (1002, 1002, 1, 'Completed', 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours'), datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+15 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+5 minutes'), NULL, 'UID-1002', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+20 minutes')),
 (1003, 1003, 2, 'Completed', 'Active', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours'), datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+15 minutes'), datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+10 minutes'), NULL, 'UID-1003', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+25 minutes')),
 (1004, 1004, 1, 'Cancelled', 'Active', datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours'), datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours', '+15 minutes'), NULL, 'Machine down', 'UID-1004', datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours')),
 (1005, 1005, 2, 'Completed', 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours'), datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+15 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+10 minutes'), NULL, 'UID-1005', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+25 minutes')),
 (1006, 1006, 1, 'Completed', 'Active', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+15 minutes'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+25 minutes'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+15 minutes'), NULL, 'UID-1006', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+25 minutes')),
 (1101, 1101, 1, 'Open', 'Active', datetime('now', 'localtime', '+1 days', 'start of day', '+9 hours'), datetime('now', 'localtime', '+1 days', 'start of day', '+9 hours', '+15 minutes'), NULL, NULL, 'UID-1101', datetime('now', 'localtime', '-1 days')),
 (1102, 1102, 2, 'Open', 'Active', datetime('now', 'localtime', '+2 days', 'start of day', '+14 hours'), datetime('now', 'localtime', '+2 days', 'start of day', '+14 hours', '+15 minutes'), NULL, 'Moved from 10:00 on request', 'UID-1102', datetime('now', 'localtime', '-1 hours')),
 (1103, 1103, 4, 'Open', 'Active', datetime('now', 'localtime', '+1 days', 'start of day', '+11 hours'), datetime('now', 'localtime', '+1 days', 'start of day', '+12 hours'), NULL, 'New patient', 'UID-1103', datetime('now', 'localtime', '-1 days'));
INSERT INTO ActivitySession VALUES (1001, 501), (1004, 502), (1002, 503), (1003, 504), (1005, 505), (1006, 501);
INSERT INTO ActivityCapture VALUES
 (1201, 1001, 11, 101, 201, 1, 'Active', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes')),
 (1202, 1002, 11, 101, 201, 1, 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+20 minutes')),
 (1203, 1003, 12, 101, 202, 1, 'Active', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+25 minutes')),
 (1204, 1004, 11, 101, 201, 1, 'Active', datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours')),
 (1205, 1005, 12, 101, 202, 1, 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+25 minutes')),
 (1206, 1006, 11, 101, 201, 1, 'Active', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+25 minutes'));
INSERT INTO ActInstProcCode VALUES
 (1301, 1001, 921, datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+5 minutes'), NULL, 'rtt1', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes'), 'Active', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes')),
 (1302, 1002, 921, datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+5 minutes'), NULL, 'rtt1', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+20 minutes'), 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+20 minutes')),
 (1303, 1003, 921, datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+10 minutes'), NULL, 'rtt1', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+25 minutes'), 'Active', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+25 minutes')),
 (1304, 1004, 921, datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours'), NULL, NULL, NULL, 'Deleted', datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours')),
 (1305, 1005, 921, datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+10 minutes'), NULL, 'rtt1', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+25 minutes'), 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+25 minutes')),
 (1306, 1006, 922, datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+15 minutes'), NULL, 'rtt1', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+25 minutes'), 'Active', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+25 minutes'));
INSERT INTO Attendee VALUES (1001, 201, datetime('now', 'localtime', '-4 days')), (1002, 201, datetime('now', 'localtime', '-4 days')),
 (1003, 202, datetime('now', 'localtime', '-4 days')), (1004, 201, datetime('now', 'localtime', '-2 days')), (1005, 202, datetime('now', 'localtime', '-4 days')),
 (1006, 201, datetime('now', 'localtime', '-4 days')), (1101, 201, datetime('now', 'localtime', '-1 days')), (1102, 202, datetime('now', 'localtime', '-1 hours')),
 (1103, 101, datetime('now', 'localtime', '-1 days'));
INSERT INTO PatientLocation VALUES (1101, 201, datetime('now', 'localtime', '-1 days')), (1102, 202, datetime('now', 'localtime', '-1 hours')),
 (1103, 101, datetime('now', 'localtime', '-1 days'));

-- Charge pull and non-delivered procedures: a treatment of Brown (not in the chart: the patient pull skips her blank SSN),
-- and a consult of Davis completed today (the day this database is made), a non-delivered procedure (99205).
INSERT INTO Course VALUES (15, 3, 'C1', 'ACTIVE', NULL, 'Brain', NULL, NULL, datetime('now', 'localtime', '-4 days'), 'CURATIVE', datetime('now', 'localtime', '-4 days'), 'Course', 'drgray');
INSERT INTO Session VALUES (506, 15, 1, 'Completed', NULL, datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours', '+20 minutes'), 'Treat', 'rtt1');
INSERT INTO ActivityInstance VALUES (1007, 911, 1, 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours', '+20 minutes')),
 (1008, 913, 1, 'Active', datetime('now', 'localtime'));
INSERT INTO ScheduledActivity VALUES
 (1007, 1007, 3, 'Completed', 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours'), datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours', '+15 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours', '+5 minutes'), NULL, 'UID-1007', datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours', '+20 minutes'));
INSERT INTO ActivitySession VALUES (1007, 506);
INSERT INTO ActivityCapture VALUES (1207, 1007, 15, 101, 201, 1, 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours', '+20 minutes')),
 (1208, 1008, 13, 101, 101, 1, 'Active', datetime('now', 'localtime'));
INSERT INTO ActInstProcCode VALUES
 (1307, 1007, 921, datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours', '+5 minutes'), NULL, 'rtt1', datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours', '+20 minutes'), 'Active', datetime('now', 'localtime', '-1 days', 'start of day', '+11 hours', '+20 minutes')),
 (1308, 1008, 923, datetime('now', 'localtime', 'start of day'), NULL, 'drgray', datetime('now', 'localtime'), 'Active', datetime('now', 'localtime'));

-- Schedule pull: Smith's appointment 1104 on Linac 1 was deleted in the RV; the pull makes it already cancelled.
INSERT INTO ActivityInstance VALUES (1104, 911, 1, 'Active', datetime('now', 'localtime', '-2 hours'));
INSERT INTO ScheduledActivity VALUES
 (1104, 1104, 1, 'Open', 'Deleted', datetime('now', 'localtime', '+3 days', 'start of day', '+10 hours'), datetime('now', 'localtime', '+3 days', 'start of day', '+10 hours', '+15 minutes'), NULL, 'Deleted on request', 'UID-1104', datetime('now', 'localtime', '-2 hours'));
INSERT INTO Attendee VALUES (1104, 201, datetime('now', 'localtime', '-2 hours'));
INSERT INTO PatientLocation VALUES (1104, 201, datetime('now', 'localtime', '-2 hours'));
