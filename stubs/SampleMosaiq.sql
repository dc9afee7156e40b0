-- Sample RV database, Mosaiq/Impac-shaped (Impac family: MOSAIQ, IMPAC, LANTIS), for the SQLite database stand-in.
-- Plain SQLite; make it with:  sqlite3 mosaiq.db < SampleMosaiq.sql
-- The key is Pat_ID1. Dates are 'yyyy-MM-dd HH:mm:ss' text in the *_DtTm columns (MOSAIQ SQL); the Pervasive-flavoured
-- split columns (*_Date 'yyyy-MM-dd', *_Time 'HH:mm:ss') are filled alongside. Treatments and appointments are placed
-- relative to the day the database is made, so that each job finds work.
-- Patients: 1 Miller (treated), 2 Garcia (treated, inpatient), 3 Wilson (blank SSN), 4 Moore (follow-up only).
-- One cancelled appointment (Sch_Id 704) and one moved appointment (Sch_Id 702, a second version row).

CREATE TABLE Patient (Pat_ID1 INTEGER PRIMARY KEY, PAT_Set_ID INT, Version INT, Last_Name VARCHAR(40) COLLATE NOCASE,
    First_Name VARCHAR(40) COLLATE NOCASE, Middle_Name VARCHAR(40) COLLATE NOCASE, Suffix VARCHAR(10),
    Salutation VARCHAR(10), Alias_Name VARCHAR(40), Birth_Date DATE, Birth_DtTm DATETIME, SS_Number VARCHAR(11), Pat_IDA VARCHAR(20) COLLATE NOCASE,
    IDA VARCHAR(20) COLLATE NOCASE, Create_Date DATE, Create_Time TIME, Create_DtTm DATETIME, Create_ID INT, Edit_Date DATE, Edit_Time TIME,
    Edit_DtTm DATETIME, Edit_ID INT, Note_ID INT, Stmt_Cycle INT, Use_Alternate_Stmt INT, Clin_Status INT, Status INT, Inactive BIT,
    Restricted BIT, Reserved VARCHAR(10));
CREATE TABLE Admin (ADM_ID INTEGER PRIMARY KEY, ADM_Set_ID INT, Pat_ID1 INT, Gender VARCHAR(10) COLLATE NOCASE, Marital VARCHAR(20),
    SS_Number VARCHAR(11), Race VARCHAR(20), Birth_Place VARCHAR(40), In_Out VARCHAR(2), IsInPatient BIT,
    Pat_Adr1 VARCHAR(40), Pat_Adr2 VARCHAR(40), Pat_City VARCHAR(40), Pat_State VARCHAR(20), Pat_Postal VARCHAR(10), Pat_Country VARCHAR(20),
    Pat_County VARCHAR(20), Pat_Home_Phone VARCHAR(20), Pat_Home_Phone_Ex VARCHAR(6), Pat_Work_Phone VARCHAR(20), Pat_Work_Phone_Ex VARCHAR(6),
    Pat_CellPhone VARCHAR(20), Pat_Pager VARCHAR(20), Pat_Fax VARCHAR(20), Pat_EMail VARCHAR(60), Pat_Emp_Stat VARCHAR(20), Pat_Occupat VARCHAR(40),
    Pat_Cens_Trc VARCHAR(10), Pat_Cens_ID VARCHAR(10), Accnt_Sts INT, Ref_Md_ID INT, Attending_Md_Id INT, Pri_Md_ID INT, Adm_MD_ID INT,
    Student VARCHAR(10), Disabled VARCHAR(10), Employed VARCHAR(10), Consult_Date DATE,
    Emg_FName VARCHAR(40), Emg_LName VARCHAR(40), Emg_Relate VARCHAR(20), Emg_Adr1 VARCHAR(40), Emg_Adr2 VARCHAR(40), Emg_City VARCHAR(40),
    Emg_State VARCHAR(20), Emg_Postal VARCHAR(10), Emg_Country VARCHAR(20), Emg_Home_Phone VARCHAR(20), Emg_Home_Phone_Ex VARCHAR(6),
    Emg_Work_Phone VARCHAR(20), Emg_Work_Phone_Ex VARCHAR(6), Emg_CellPhone VARCHAR(20), Emg_Fax VARCHAR(20), Emg_Pager VARCHAR(20),
    Emg_EMail VARCHAR(60),
    Kin_FName VARCHAR(40), Kin_LName VARCHAR(40), Kin_Relate VARCHAR(20), Kin_Adr1 VARCHAR(40), Kin_Adr2 VARCHAR(40), Kin_City VARCHAR(40),
    Kin_State VARCHAR(20), Kin_Postal VARCHAR(10), Kin_Country VARCHAR(20), Kin_Home_Phone VARCHAR(20), Kin_Home_Phone_Ex VARCHAR(6),
    Kin_Work_Phone VARCHAR(20), Kin_Work_Phone_Ex VARCHAR(6), Kin_CellPhone VARCHAR(20), Kin_Fax VARCHAR(20), Kin_Pager VARCHAR(20),
    Kin_EMail VARCHAR(60), Kin_Occupat VARCHAR(40), Kin_Employer VARCHAR(40), Kin_Emp_Adr1 VARCHAR(40), Kin_Emp_Adr2 VARCHAR(40),
    Kin_Emp_City VARCHAR(40), Kin_Emp_State VARCHAR(20), Kin_Emp_Postal VARCHAR(10), Kin_Emp_Country VARCHAR(20), Kin_Emp_Phone VARCHAR(20),
    Kin_Emp_Phone_Ex VARCHAR(6), Kin_Emp_Fax VARCHAR(20), Kin_Emp_Pager VARCHAR(20), Kin_Emp_CellPhone VARCHAR(20), Kin_Emp_EMail VARCHAR(60),
    Create_Date DATE, Create_Time TIME, Create_DtTm DATETIME, Create_ID INT, Edit_Date DATE, Edit_Time TIME, Edit_DtTm DATETIME, Edit_ID INT,
    Status INT, Note_ID INT);
CREATE TABLE IDENT (IDENT_ID INTEGER PRIMARY KEY, IDENT_Set_ID INT, Version INT, Pat_ID1 INT, Inst_ID INT, IDA VARCHAR(20) COLLATE NOCASE,
    IDB VARCHAR(20) COLLATE NOCASE, IDB_Inst_ID INT, IDC VARCHAR(20), IDC_Inst_Id INT, IDD VARCHAR(20), IDD_Inst_Id INT, IDE VARCHAR(20),
    IDE_Inst_Id INT, IDF VARCHAR(20), IDF_Inst_Id INT, Start_Date DATE, End_Date DATE, Status INT, Create_Date DATE, Create_Time TIME,
    Create_ID INT, Edit_Date DATE, Edit_Time TIME, Edit_DtTm DATETIME, Edit_ID INT, Reserved VARCHAR(10));
CREATE TABLE AdmDept (ADE_ID INTEGER PRIMARY KEY, ADE_Set_Id INT, Version INT, Pat_ID1 INT, Inst_ID INT, Status INT, Note_Id INT,
    Create_Date DATE, Create_Time TIME, Create_Id INT, Edit_Date DATE, Edit_Time TIME, Edit_Id INT, Reserved VARCHAR(10));
CREATE TABLE Accounts (ACC_ID INTEGER PRIMARY KEY, Pat_ID1 INT, Account_Number VARCHAR(20), Create_DtTm DATETIME);
CREATE TABLE Pat_Pay (PPY_ID INTEGER PRIMARY KEY, Pat_ID1 INT, Payer_ID INT, Priority INT, Policy_Num VARCHAR(30), Group_Num VARCHAR(30),
    Relationship VARCHAR(20), Ins_LName VARCHAR(40), Ins_FName VARCHAR(40));
CREATE TABLE Payer (Payer_ID INTEGER PRIMARY KEY, Payer_Name VARCHAR(64));
CREATE TABLE External (External_ID INTEGER PRIMARY KEY, PNP_ID INT, Last_Name VARCHAR(40), First_Name VARCHAR(40), Mdl_Initial VARCHAR(1),
    Suffix VARCHAR(10), Adr1 VARCHAR(40), Adr2 VARCHAR(40), City VARCHAR(40), State_Province VARCHAR(20), Postal VARCHAR(10), Country VARCHAR(20),
    Work_Phone VARCHAR(20), Fax VARCHAR(20), CellPhone VARCHAR(20), Email VARCHAR(60), Specialty VARCHAR(40), Degree VARCHAR(10));
CREATE TABLE Ext_ID (External_ID INT, Ext_Type VARCHAR(10), ID_Code VARCHAR(20));
CREATE TABLE Staff (Staff_ID INTEGER PRIMARY KEY, STF_Set_ID INT, Version INT, PNP_ID INT, Initials VARCHAR(10) COLLATE NOCASE,
    User_Name VARCHAR(20), Code VARCHAR(10), Last_Name VARCHAR(40) COLLATE NOCASE, First_Name VARCHAR(40), Mdl_Initial VARCHAR(1), Suffix VARCHAR(10),
    Type VARCHAR(20), Deleted BIT, Status_inactive BIT, Create_Date DATE, Create_Time TIME, Create_ID INT, Edit_Date DATE, Edit_Time TIME,
    Edit_ID INT, Status INT, Note_ID INT);
CREATE TABLE Machine (MAC_ID INTEGER PRIMARY KEY, MAC_Set_ID INT, Version INT, Machine_ID VARCHAR(20), Description VARCHAR(40),
    Edit_Date DATE, Edit_Time TIME, Edit_ID INT, Status INT);
CREATE TABLE Site (SIT_ID INTEGER PRIMARY KEY, SIT_SET_ID INT, Version INT, Pat_ID1 INT, Course_ID INT, Site_ID INT, Site_Name VARCHAR(40),
    Technique VARCHAR(20), Modality VARCHAR(10), Energy INT, Dose_Tx FLOAT, Dose_Ttl FLOAT, Fractions INT, Dose_Act FLOAT, Frac_Act INT,
    Start_Date DATE, Last_Date DATE, Create_Date DATE, Create_Time TIME, Edit_Date DATE, Edit_Time TIME, Edit_DtTm DATETIME, Status INT);
CREATE TABLE TxField (FLD_ID INTEGER PRIMARY KEY, FLD_SET_ID INT, Version INT, Pat_ID1 INT, Course_ID INT, Site_ID INT, SIT_Set_ID INT,
    Field_ID INT, Field_Name VARCHAR(40), Machine_ID INT, Type VARCHAR(10), Modality VARCHAR(10), Energy INT, Mu FLOAT, Mlc INT, MLC_Points INT,
    Fractions_Tx INT, Start_Date DATE, Start_DtTm DATETIME, Last_Tx_Date DATE, Last_Tx_Time TIME, Last_Tx_DtTm DATETIME,
    Create_Date DATE, Create_Time TIME, Edit_Date DATE, Edit_Time TIME, Edit_DtTm DATETIME, Status INT);
CREATE TABLE CPT (PRS_ID INTEGER PRIMARY KEY, CPT_Code VARCHAR(10), HSP_Code VARCHAR(20) COLLATE NOCASE, Description VARCHAR(60));
CREATE TABLE Charge (CHG_ID INTEGER PRIMARY KEY, Pat_ID1 INT, PRS_ID INT, HSP_Code VARCHAR(20) COLLATE NOCASE,
    Proc_Date DATE, Proc_Time TIME, Proc_DtTm DATETIME, Edit_DtTm DATETIME, Staff_ID INT, Days_Units INT, Location_ID INT, IsInPatient BIT,
    Inst_ID INT);
CREATE TABLE Dose_Hst (DHS_ID INTEGER PRIMARY KEY, CRC INT, Pat_ID1 INT, CHG_ID INT, SIT_ID INT, Site_ID INT, Course_ID INT, FLD_ID INT,
    FLD_SET_ID INT, Field_ID INT, Tx_Date DATE, Tx_Time TIME, Tx_DtTm DATETIME, Fractions_Tx INT, Modality VARCHAR(10), Modality_Enum INT,
    Energy INT, Type VARCHAR(10), Mu FLOAT, Staff_ID INT, Machine_ID INT, MAC_ID INT, Dose_Ttl_Act FLOAT, Dose_Tx_Act FLOAT, Dose_Ttl_Cum_Act FLOAT,
    Dose_Addtl_Projected FLOAT, IsInPatient BIT, Inst_ID INT, Create_Date DATE, Create_Time TIME, Edit_Date DATE, Edit_Time TIME,
    Edit_DtTm DATETIME, Status INT);
CREATE TABLE Schedule (Sch_Id INTEGER PRIMARY KEY, Sch_Set_Id INT, Version INT, Pat_ID1 INT, Staff_ID INT, Location INT,
    Activity VARCHAR(20), App_Date DATE, App_Time TIME, App_DtTm DATETIME, Duration TIME, Duration_Time INT, Notes VARCHAR(254),
    Status VARCHAR(20) COLLATE NOCASE, SchStatus_Hist_SD VARCHAR(2), Suppressed BIT, Edit_Date DATE, Edit_Time TIME, Edit_DtTm DATETIME);
CREATE TABLE Prompt (Enum INT, Text VARCHAR(40), PGroup VARCHAR(10) COLLATE NOCASE);
CREATE TABLE [Object] (OBJ_ID INTEGER PRIMARY KEY, Pat_ID1 INT, Version INT, Filenum INT, Plan_Name VARCHAR(40), Plan_Description VARCHAR(254),
    DocType INT, TotalLines INT, Encounter_DtTm DATETIME);
CREATE TABLE ObjFilenames (OFN_ID INTEGER PRIMARY KEY, OBJ_ID INT, PageNumber INT, eSCANFilename VARCHAR(254));
CREATE VIEW vw_Patient AS SELECT p.Pat_ID1, p.Last_Name, p.First_Name, i.IDA, i.IDB FROM Patient p LEFT JOIN IDENT i ON i.Pat_ID1 = p.Pat_ID1 AND i.Version = 0;

-- Data --------------------------------------------------------------------------------------------------------------
INSERT INTO Patient (Pat_ID1, PAT_Set_ID, Version, Last_Name, First_Name, Middle_Name, Suffix, Birth_Date, Birth_DtTm, SS_Number, Pat_IDA, IDA,
    Create_Date, Create_Time, Create_DtTm, Edit_Date, Edit_Time, Edit_DtTm, Clin_Status, Status, Inactive, Restricted) VALUES
 (1, 1, 0, 'Miller', 'Grace', 'A', NULL, '1951-06-09', '1951-06-09 00:00:00', '456-78-9012', 'MOS001', 'MOS001', '2024-01-10', '08:00:00', '2024-01-10 08:00:00', date('now', 'localtime', '-20 days'), '09:00:00', datetime('now', 'localtime', '-20 days', 'start of day', '+9 hours'), 1, 1, 0, 0),
 (2, 2, 0, 'Garcia', 'Hector', NULL, 'Sr', '1944-02-17', '1944-02-17 00:00:00', '567-89-0123', 'MOS002', 'MOS002', '2024-02-02', '10:30:00', '2024-02-02 10:30:00', date('now', 'localtime', '-15 days'), '10:00:00', datetime('now', 'localtime', '-15 days', 'start of day', '+10 hours'), 1, 1, 0, 0),
 (3, 3, 0, 'Wilson', 'Irene', NULL, NULL, '1967-12-01', '1967-12-01 00:00:00', '', 'MOS003', 'MOS003', '2024-03-05', '11:15:00', '2024-03-05 11:15:00', date('now', 'localtime', '-10 days'), '11:00:00', datetime('now', 'localtime', '-10 days', 'start of day', '+11 hours'), 1, 1, 0, 0),
 (4, 4, 0, 'Moore', 'Jack', 'T', NULL, '1958-09-23', '1958-09-23 00:00:00', '678-90-1234', 'MOS004', 'MOS004', '2024-04-12', '09:45:00', '2024-04-12 09:45:00', date('now', 'localtime', '-5 days'), '08:30:00', datetime('now', 'localtime', '-5 days', 'start of day', '+8 hours', '+30 minutes'), 1, 1, 0, 0);
INSERT INTO Admin (ADM_ID, ADM_Set_ID, Pat_ID1, Gender, Marital, SS_Number, Race, In_Out, IsInPatient, Pat_Adr1, Pat_Adr2, Pat_City, Pat_State,
    Pat_Postal, Pat_Country, Pat_Home_Phone, Pat_Work_Phone, Pat_CellPhone, Pat_EMail, Pat_Emp_Stat, Ref_Md_ID, Attending_Md_Id,
    Student, Disabled, Employed, Emg_FName, Emg_LName, Emg_Relate, Emg_Adr1, Emg_City, Emg_State, Emg_Postal, Emg_Country, Emg_Home_Phone,
    Kin_FName, Kin_LName, Kin_Relate, Kin_Adr1, Kin_City, Kin_State, Kin_Postal, Kin_Country, Kin_Home_Phone,
    Create_Date, Create_Time, Create_DtTm, Edit_Date, Edit_Time, Edit_DtTm, Status) VALUES
 (11, 11, 1, 'Female', 'Married', '456-78-9012', 'White', 'O', 0, '5 Maple Court', NULL, 'Madison', 'WI', '53703', 'USA', '555-401-1111', '555-401-2222', '555-401-3333', 'grace.miller@example.org', 'Retired', 601, 501,
  'N', 'N', 'N', 'Tom', 'Miller', 'Spouse', '5 Maple Court', 'Madison', 'WI', '53703', 'USA', '555-401-1111',
  'Tom', 'Miller', 'Spouse', '5 Maple Court', 'Madison', 'WI', '53703', 'USA', '555-401-1111',
  '2024-01-10', '08:00:00', '2024-01-10 08:00:00', date('now', 'localtime', '-20 days'), '09:00:00', datetime('now', 'localtime', '-20 days', 'start of day', '+9 hours'), 1),
 (12, 12, 2, 'Male', 'Widowed', '567-89-0123', 'Hispanic', 'I', 1, '88 Harbor View', 'Apt 12', 'Portland', 'ME', '04101', 'USA', '555-402-1111', NULL, '555-402-3333', NULL, 'Retired', 601, 501,
  'N', 'N', 'N', 'Rosa', 'Garcia', 'Daughter', '14 Bay Road', 'Portland', 'ME', '04102', 'USA', '555-402-4444',
  NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL,
  '2024-02-02', '10:30:00', '2024-02-02 10:30:00', date('now', 'localtime', '-15 days'), '10:00:00', datetime('now', 'localtime', '-15 days', 'start of day', '+10 hours'), 1),
 (13, 13, 3, 'Female', 'Single', '', 'White', 'O', 0, '31 Cedar Street', NULL, 'Boulder', 'CO', '80302', 'USA', '555-403-1111', NULL, NULL, NULL, 'Employed', 0, 501,
  'N', 'N', 'Y', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL,
  NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL,
  '2024-03-05', '11:15:00', '2024-03-05 11:15:00', date('now', 'localtime', '-10 days'), '11:00:00', datetime('now', 'localtime', '-10 days', 'start of day', '+11 hours'), 1),
 (14, 14, 4, 'Male', 'Married', '678-90-1234', 'Black', 'O', 0, '260 River Road', NULL, 'Albany', 'NY', '12207', 'USA', '555-404-1111', '555-404-2222', NULL, 'jack.moore@example.org', 'Employed', 601, 501,
  'N', 'N', 'Y', 'Ann', 'Moore', 'Spouse', '260 River Road', 'Albany', 'NY', '12207', 'USA', '555-404-1111',
  NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL,
  '2024-04-12', '09:45:00', '2024-04-12 09:45:00', date('now', 'localtime', '-5 days'), '08:30:00', datetime('now', 'localtime', '-5 days', 'start of day', '+8 hours', '+30 minutes'), 1);
INSERT INTO IDENT (IDENT_ID, IDENT_Set_ID, Version, Pat_ID1, Inst_ID, IDA, IDB, Status, Create_Date, Create_Time, Edit_Date, Edit_Time, Edit_DtTm) VALUES
 (21, 21, 0, 1, 1, 'MOS001', 'H-88001', 1, '2024-01-10', '08:00:00', '2024-01-10', '08:00:00', '2024-01-10 08:00:00'),
 (22, 22, 0, 2, 1, 'MOS002', 'H-88002', 1, '2024-02-02', '10:30:00', '2024-02-02', '10:30:00', '2024-02-02 10:30:00'),
 (23, 23, 0, 3, 1, 'MOS003', 'H-88003', 1, '2024-03-05', '11:15:00', '2024-03-05', '11:15:00', '2024-03-05 11:15:00'),
 (24, 24, 0, 4, 1, 'MOS004', 'H-88004', 1, '2024-04-12', '09:45:00', '2024-04-12', '09:45:00', '2024-04-12 09:45:00');
INSERT INTO AdmDept (ADE_ID, ADE_Set_Id, Version, Pat_ID1, Inst_ID, Status, Create_Date, Edit_Date) VALUES
 (31, 31, 0, 1, 1, 1, '2024-01-10', '2024-01-10'), (32, 32, 0, 2, 1, 1, '2024-02-02', '2024-02-02'),
 (33, 33, 0, 3, 1, 1, '2024-03-05', '2024-03-05'), (34, 34, 0, 4, 1, 1, '2024-04-12', '2024-04-12');
INSERT INTO Accounts VALUES (41, 1, 'A-10001', '2024-01-10 08:05:00'), (42, 2, 'A-10002', '2024-02-02 10:35:00'), (44, 4, 'A-10004', '2024-04-12 09:50:00');
-- Payers: Miller's own Medicare; Garcia's Blue Shield through his daughter, and a second payer the chart has no company for.
INSERT INTO Payer VALUES (61, 'Medicare Part B'), (62, 'Blue Shield'), (63, 'Harbor Mutual');
INSERT INTO Pat_Pay VALUES (51, 1, 61, 1, '1EG4-MIL-0001', 'GRP-M1', 'Self', NULL, NULL), (52, 2, 62, 1, 'BSH-2207781', 'GRP-200', 'Other', 'Garcia', 'Rosa'),
 (53, 2, 63, 2, 'HM-55120', NULL, 'Self', NULL, NULL);
INSERT INTO External VALUES (601, 601, 'Baker', 'Laura', 'M', NULL, '9 Clinic Way', NULL, 'Madison', 'WI', '53705', 'USA', '555-600-1000', '555-600-1001', NULL, 'lbaker@example.org', 'Family Medicine', 'MD');
INSERT INTO Ext_ID VALUES (601, 'NPI', '1234567893');
INSERT INTO Staff (Staff_ID, STF_Set_ID, Version, PNP_ID, Initials, User_Name, Code, Last_Name, First_Name, Type, Deleted, Status_inactive, Edit_Date, Status) VALUES
 (501, 501, 0, 5001, 'RK', 'rkim', 'RK', 'Kim', 'Robert', 'Physician', 0, 0, '2024-01-01', 1),
 (502, 502, 0, 5002, 'LA1', 'linac1', 'LA1', 'Linac1', 'Machine', 'Location', 0, 0, '2024-01-01', 1),
 (503, 503, 0, 5003, 'LA2', 'linac2', 'LA2', 'Linac2', 'Machine', 'Location', 0, 0, '2024-01-01', 1);
INSERT INTO Machine VALUES (801, 801, 0, 'LA1', 'Linac 1', '2024-01-01', '00:00:00', 1, 1), (802, 802, 0, 'LA2', 'Linac 2', '2024-01-01', '00:00:00', 1, 1);
INSERT INTO Site (SIT_ID, SIT_SET_ID, Version, Pat_ID1, Course_ID, Site_ID, Site_Name, Technique, Modality, Energy, Dose_Tx, Dose_Ttl, Fractions,
    Dose_Act, Frac_Act, Start_Date, Edit_Date, Edit_DtTm, Status) VALUES
 (91, 91, 0, 1, 1, 1, 'Right breast', 'IMRT', 'X', 6, 200, 5000, 25, 400, 2, date('now', 'localtime', '-3 days'), date('now', 'localtime', '-1 days'), datetime('now', 'localtime', '-1 days'), 1),
 (92, 92, 0, 2, 1, 1, 'Prostate', 'IMRT', 'X', 10, 200, 7800, 39, 400, 2, date('now', 'localtime', '-2 days'), date('now', 'localtime', '-1 days'), datetime('now', 'localtime', '-1 days'), 1);
INSERT INTO TxField (FLD_ID, FLD_SET_ID, Version, Pat_ID1, Course_ID, Site_ID, SIT_Set_ID, Field_ID, Field_Name, Machine_ID, Type, Modality, Energy,
    Mu, Mlc, MLC_Points, Fractions_Tx, Start_Date, Start_DtTm, Last_Tx_Date, Last_Tx_Time, Last_Tx_DtTm, Edit_Date, Edit_DtTm, Status) VALUES
 (101, 101, 0, 1, 1, 1, 91, 1, 'RB Med', 801, 'Static', 'X', 6, 110, 1, 40, 2, date('now', 'localtime', '-3 days'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours'), date('now', 'localtime', '-1 days'), '09:10:00', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+10 minutes'), date('now', 'localtime', '-1 days'), datetime('now', 'localtime', '-1 days'), 1),
 (102, 102, 0, 1, 1, 1, 91, 2, 'RB Lat', 801, 'Static', 'X', 6, 108, 1, 40, 2, date('now', 'localtime', '-3 days'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours'), date('now', 'localtime', '-1 days'), '09:12:00', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+12 minutes'), date('now', 'localtime', '-1 days'), datetime('now', 'localtime', '-1 days'), 1),
 (103, 103, 0, 2, 1, 1, 92, 1, 'Arc 1', 802, 'Arc', 'X', 10, 450, 1, 120, 2, date('now', 'localtime', '-2 days'), datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours'), date('now', 'localtime', '-1 days'), '10:15:00', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+15 minutes'), date('now', 'localtime', '-1 days'), datetime('now', 'localtime', '-1 days'), 1);
INSERT INTO CPT VALUES (201, '77412', 'IMRT TX', 'IMRT treatment delivery'), (202, '77417', 'PORT FILM', 'Port film'), (203, '99213', 'FOLLOW UP', 'Follow-up visit'),
 (204, '77386', 'IMRT COMPLEX', 'IMRT delivery complex');
-- Charges: Miller's treatments of days -3 and -1 and a port film of day -3, Garcia's treatments of days -2 and -1.
INSERT INTO Charge VALUES
 (301, 1, 201, 'IMRT TX', date('now', 'localtime', '-3 days'), '09:10:00', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+10 minutes'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes'), 501, 1, 801, 0, 1),
 (302, 1, 202, 'PORT FILM', date('now', 'localtime', '-3 days'), '09:15:00', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+15 minutes'), datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes'), 501, 1, 801, 0, 1),
 (303, 1, 201, 'IMRT TX', date('now', 'localtime', '-1 days'), '09:10:00', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+10 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+20 minutes'), 501, 1, 801, 0, 1),
 (304, 2, 201, 'IMRT TX', date('now', 'localtime', '-2 days'), '10:15:00', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+15 minutes'), datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+25 minutes'), 501, 1, 802, 1, 1),
 (305, 2, 201, 'IMRT TX', date('now', 'localtime', '-1 days'), '10:15:00', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+15 minutes'), datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+25 minutes'), 501, 1, 802, 1, 1);
-- Charge pull: Miller's complex IMRT of day -2, a code of the sample INI's CalendarOnlyList: only a calendar item is dropped.
INSERT INTO Charge VALUES
 (306, 1, 204, 'IMRT COMPLEX', date('now', 'localtime', '-2 days'), '09:10:00', datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours', '+10 minutes'), datetime('now', 'localtime', '-2 days', 'start of day', '+9 hours', '+20 minutes'), 501, 1, 801, 0, 1);
INSERT INTO Dose_Hst (DHS_ID, CRC, Pat_ID1, CHG_ID, SIT_ID, Site_ID, Course_ID, FLD_ID, FLD_SET_ID, Field_ID, Tx_Date, Tx_Time, Tx_DtTm, Fractions_Tx,
    Modality, Modality_Enum, Energy, Type, Mu, Staff_ID, Machine_ID, MAC_ID, Dose_Ttl_Act, Dose_Tx_Act, Dose_Addtl_Projected, IsInPatient, Inst_ID,
    Edit_Date, Edit_Time, Edit_DtTm, Status) VALUES
 (401, 0, 1, 301, 91, 1, 1, 101, 101, 1, date('now', 'localtime', '-3 days'), '09:08:00', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+8 minutes'), 1, 'X', 1, 6, 'Static', 110, 501, 801, 801, 100, 100, 0, 0, 1, date('now', 'localtime', '-3 days'), '09:20:00', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes'), 1),
 (402, 0, 1, 301, 91, 1, 1, 102, 102, 2, date('now', 'localtime', '-3 days'), '09:10:00', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+10 minutes'), 1, 'X', 1, 6, 'Static', 108, 501, 801, 801, 200, 100, 0, 0, 1, date('now', 'localtime', '-3 days'), '09:20:00', datetime('now', 'localtime', '-3 days', 'start of day', '+9 hours', '+20 minutes'), 1),
 (403, 0, 1, 303, 91, 1, 1, 101, 101, 1, date('now', 'localtime', '-1 days'), '09:08:00', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+8 minutes'), 2, 'X', 1, 6, 'Static', 110, 501, 801, 801, 300, 100, 0, 0, 1, date('now', 'localtime', '-1 days'), '09:20:00', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+20 minutes'), 1),
 (404, 0, 1, 303, 91, 1, 1, 102, 102, 2, date('now', 'localtime', '-1 days'), '09:10:00', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+10 minutes'), 2, 'X', 1, 6, 'Static', 108, 501, 801, 801, 400, 100, 0, 0, 1, date('now', 'localtime', '-1 days'), '09:20:00', datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+20 minutes'), 1),
 (405, 0, 2, 304, 92, 1, 1, 103, 103, 1, date('now', 'localtime', '-2 days'), '10:15:00', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+15 minutes'), 1, 'X', 1, 10, 'Arc', 450, 501, 802, 802, 200, 200, 0, 1, 1, date('now', 'localtime', '-2 days'), '10:25:00', datetime('now', 'localtime', '-2 days', 'start of day', '+10 hours', '+25 minutes'), 1),
 (406, 0, 2, 305, 92, 1, 1, 103, 103, 1, date('now', 'localtime', '-1 days'), '10:15:00', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+15 minutes'), 2, 'X', 1, 10, 'Arc', 450, 501, 802, 802, 400, 200, 0, 1, 1, date('now', 'localtime', '-1 days'), '10:25:00', datetime('now', 'localtime', '-1 days', 'start of day', '+10 hours', '+25 minutes'), 1);
-- Appointments (Duration_Time in hundredths of a second). 701/703: coming treatments; 702: moved (version 1 is the old slot,
-- version 0 the new one); 704: cancelled; 705: Moore's follow-up.
INSERT INTO Schedule VALUES
 (701, 701, 0, 1, 502, 502, 'IMRT TX', date('now', 'localtime', '+1 days'), '09:00:00', datetime('now', 'localtime', '+1 days', 'start of day', '+9 hours'), '00:15:00', 90000, 'Fraction 3', 'Scheduled', NULL, 0, date('now', 'localtime', '-1 days'), '12:00:00', datetime('now', 'localtime', '-1 days', 'start of day', '+12 hours')),
 (702, 702, 0, 2, 503, 503, 'IMRT TX', date('now', 'localtime', '+2 days'), '14:00:00', datetime('now', 'localtime', '+2 days', 'start of day', '+14 hours'), '00:15:00', 90000, 'Moved from 10:00', 'Scheduled', NULL, 0, date('now', 'localtime'), '07:00:00', datetime('now', 'localtime', '-1 hours')),
 (712, 702, 1, 2, 503, 503, 'IMRT TX', date('now', 'localtime', '+2 days'), '10:00:00', datetime('now', 'localtime', '+2 days', 'start of day', '+10 hours'), '00:15:00', 90000, NULL, 'Scheduled', NULL, 0, date('now', 'localtime'), '07:00:00', datetime('now', 'localtime', '-1 hours')),
 (703, 703, 0, 2, 503, 503, 'IMRT TX', date('now', 'localtime', '+1 days'), '10:00:00', datetime('now', 'localtime', '+1 days', 'start of day', '+10 hours'), '00:15:00', 90000, 'Fraction 3', 'Scheduled', NULL, 0, date('now', 'localtime', '-1 days'), '12:00:00', datetime('now', 'localtime', '-1 days', 'start of day', '+12 hours')),
 (704, 704, 0, 1, 502, 502, 'IMRT TX', date('now', 'localtime', '+3 days'), '09:00:00', datetime('now', 'localtime', '+3 days', 'start of day', '+9 hours'), '00:15:00', 90000, 'Patient request', 'CANCELLED', 'X', 0, date('now', 'localtime'), '07:30:00', datetime('now', 'localtime', '-1 hours')),
 (705, 705, 0, 4, 501, 501, 'FOLLOW UP', date('now', 'localtime', '+1 days'), '15:00:00', datetime('now', 'localtime', '+1 days', 'start of day', '+15 hours'), '00:30:00', 180000, 'Follow-up', 'Scheduled', NULL, 0, date('now', 'localtime', '-1 days'), '12:00:00', datetime('now', 'localtime', '-1 days', 'start of day', '+12 hours'));
-- Documents: scanned pages of two patients (the file pull looks them up under its FilePullRootPath).
INSERT INTO Prompt VALUES (44, 'Consult Note', 'esc7'), (45, 'Treatment Summary', 'esc7'), (46, 'Lab Report', 'esc7');
INSERT INTO [Object] VALUES
 (1001, 1, 0, 7, 'Consult', 'Initial consultation', 44, 2, datetime('now', 'localtime', '-4 days', 'start of day', '+11 hours')),
 (1002, 1, 0, 7, 'Summary', 'Weekly treatment summary', 45, 1, datetime('now', 'localtime', '-1 days', 'start of day', '+16 hours')),
 (1003, 2, 0, 3, 'Labs', 'PSA result', 46, 1, datetime('now', 'localtime', '-2 days', 'start of day', '+8 hours'));
INSERT INTO ObjFilenames VALUES (1101, 1001, 1, 'consult_p1.pdf'), (1102, 1001, 2, 'consult_p2.pdf'), (1103, 1002, 1, 'summary_w1.pdf'), (1104, 1003, 1, NULL);

-- Schedule pull: Garcia's appointment 707 on LA2 is suppressed in the RV (edited today); the pull makes it, then cancels it.
INSERT INTO Schedule VALUES
 (707, 707, 0, 2, 503, 503, 'IMRT TX', date('now', 'localtime', '+3 days'), '11:00:00', datetime('now', 'localtime', '+3 days', 'start of day', '+11 hours'), '00:15:00', 90000, 'Suppressed on request', 'Scheduled', NULL, 1, date('now', 'localtime', '-1 minutes'), time('now', 'localtime', '-1 minutes'), datetime('now', 'localtime', '-1 minutes'));
