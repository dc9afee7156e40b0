-- Sample Impac RV database (the Pervasive "classic" flavour), for the Impac table import (GarnoLio.StartImpacTableImport)
-- of the sample INI's RV database 3 (RVSoftware=IMPAC, ImportOnly=TRUE). Each table has the columns that the clone
-- import's select lists name (GarnoLio.ASEAndINI.vb GetCloneImportSQL_ForTable): dates and times in split *_Date/*_Time columns,
-- '0000-00-00' for an empty date. A few rows: two patients, one of them treated, one staff member, one machine.

CREATE TABLE AdmDept (ADE_ID INTEGER, ADE_Set_Id, Version, Create_Date, Create_Time, Create_Id, Edit_Date, Edit_Time, Edit_Id, Note_Id, Status, Pat_Id1 INTEGER, Inst_Id, Reserved);
INSERT INTO AdmDept (ADE_ID, ADE_Set_Id, Version, Create_Date, Create_Time, Edit_Date, Edit_Time, Status, Pat_Id1, Inst_Id, Reserved) VALUES
  (1, 1, 0, '2023-12-01', '09:00:00', '2024-01-10', '10:00:00', 1, 1001, 1, ''),
  (2, 2, 0, '2023-12-05', '14:30:00', '2024-01-12', '11:15:00', 1, 1002, 1, '');

CREATE TABLE Admin (ADM_ID INTEGER, ADM_Set_ID, Pat_ID1 INTEGER, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Status, Note_ID, In_Out, Birth_Place, Race, Gender, Marital, Pat_Adr1, Pat_Adr2, Pat_City, Pat_State, Pat_Postal, Pat_Country, Pat_Home_Phone, Pat_Home_Phone_Ex, Pat_Fax, Pat_Pager, Pat_CellPhone, Pat_EMail, Pat_Work_Phone, Pat_Work_Phone_Ex, Pat_County, Pat_Cens_Trc, Pat_Cens_ID, Pat_Emp_Stat, Pat_Occupat, Accnt_Sts, Adm_MD_ID, Attending_Md_Id, Pri_Md_ID, Ref_Md_ID, Consult_Date);
INSERT INTO Admin (ADM_ID, ADM_Set_ID, Pat_ID1, Create_Date, Create_Time, Edit_Date, Edit_Time, Status, Gender, Marital, Pat_Adr1, Pat_City, Pat_State, Pat_Postal, Pat_Home_Phone, Attending_Md_Id, Consult_Date) VALUES
  (1, 1, 1001, '2023-12-01', '09:00:00', '2024-01-10', '10:00:00', 1, 'F', 'M', '12 Elm St', 'Springfield', 'IL', '62701', '2175550101', 11, '2023-12-04'),
  (2, 2, 1002, '2023-12-05', '14:30:00', '2024-01-12', '11:15:00', 1, 'M', 'S', '3 Oak Ave', 'Springfield', 'IL', '62702', '2175550102', 11, '0000-00-00');

CREATE TABLE Dose_Hst (CRC, DHS_ID INTEGER, Pat_ID1 INTEGER, Course_ID, Site_ID, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Status, Inst_ID, Note_ID, SIT_ID, FLD_SET_ID, FLD_ID, Field_ID, Tx_Date, Tx_Time, Fractions_Tx, Mu, Mu_Cgray, Verified, Modality, Energy, Type, PIAcqDevice, Fx_Number_InEffect, Dose_Ttl_Cum_Act, Dose_Ttl_Act, Dose_Tx_Act, Dose_Addtl_Projected, Cum_Addtl_Projected, Staff_ID, Staff_ID2, Machine_ID, Notes, PCI_ID, PTC_ID, CHG_ID, PrevDelivered, MAC_ID, SIS_ID);
INSERT INTO Dose_Hst (CRC, DHS_ID, Pat_ID1, Course_ID, Site_ID, Create_Date, Create_Time, Edit_Date, Edit_Time, Status, SIT_ID, FLD_ID, Field_ID, Tx_Date, Tx_Time, Fractions_Tx, Mu, Modality, Energy, Dose_Tx_Act, Dose_Ttl_Act, Staff_ID, Machine_ID, MAC_ID) VALUES
  (0, 51, 1001, 1, 1, '2024-01-10', '08:15:00', '2024-01-10', '08:16:00', 1, 31, 41, 1, '2024-01-10', '08:15:00', 3, 120.4, 'X', 18, 200, 600, 11, 21, 21);

CREATE TABLE Fld_Hst (CRC, FHS_ID INTEGER, Pat_ID1 INTEGER, Field_ID, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Status, Inst_ID, Note_ID, Tx_Date, Tx_Time, DHS_ID, Type, Modality, Energy, Mu, Mu_Wedge, Time_Tx, Doserate, Block, BlockSlot, SID);
INSERT INTO Fld_Hst (CRC, FHS_ID, Pat_ID1, Field_ID, Create_Date, Create_Time, Edit_Date, Edit_Time, Status, Tx_Date, Tx_Time, DHS_ID, Modality, Energy, Mu, Mu_Wedge, Time_Tx, Doserate) VALUES
  (0, 61, 1001, 1, '2024-01-10', '08:15:00', '2024-01-10', '08:16:00', 1, '2024-01-10', '08:15:00', 51, 'X', 18, 120.4, 0, 0.25, 600);

CREATE TABLE Patient (Pat_ID1 INTEGER, PAT_Set_ID, Version, Create_Date, Create_Time, Create_ID, Birth_Date, Edit_Date, Edit_Time, Edit_ID, Note_ID, Salutation, SS_Number, Last_Name, First_Name, MIddle_Name, Suffix, Alias_Name, Stmt_Cycle, Use_Alternate_Stmt, Clin_Status, Status, Inactive, Restricted, Reserved);
INSERT INTO Patient (Pat_ID1, PAT_Set_ID, Version, Create_Date, Create_Time, Birth_Date, Edit_Date, Edit_Time, SS_Number, Last_Name, First_Name, MIddle_Name, Clin_Status, Status, Inactive) VALUES
  (1001, 1001, 0, '2023-12-01', '09:00:00', '1950-03-04', '2024-01-10', '10:00:00', '111-22-3333', 'Brennan', 'Ada', 'M', 1, 1, 0),
  (1002, 1002, 0, '2023-12-05', '14:30:00', '0000-00-00', '2024-01-12', '11:15:00', '222-33-4444', 'O''Neill', 'Brian', NULL, 1, 1, 0);

CREATE TABLE IDENT (IDENT_ID INTEGER, IDENT_Set_ID, Version, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Start_Date, End_Date, Status, Pat_Id1 INTEGER, Inst_ID, IDA, IDB, IDB_Inst_ID, IDC, IDC_Inst_Id, IDD, IDD_Inst_Id, IDE, IDE_Inst_Id, IDF, IDF_Inst_Id, Reserved);
INSERT INTO IDENT (IDENT_ID, IDENT_Set_ID, Version, Create_Date, Create_Time, Edit_Date, Edit_Time, Start_Date, End_Date, Status, Pat_Id1, Inst_ID, IDA) VALUES
  (1, 1, 0, '2023-12-01', '09:00:00', '2024-01-10', '10:00:00', '2023-12-01', '0000-00-00', 1, 1001, 1, 'IMP1001'),
  (2, 2, 0, '2023-12-05', '14:30:00', '2024-01-12', '11:15:00', '2023-12-05', '0000-00-00', 1, 1002, 1, 'IMP1002');

CREATE TABLE Machine (CRC, MAC_ID INTEGER, MAC_Set_ID, Version, Record_Type, Source_Name, Source_Model, Source_Version, Target_ID, Description, Reference_Set_ID, Edit_Date, Edit_Time, Edit_ID, Status, Reserved, Characterization);
INSERT INTO Machine (CRC, MAC_ID, MAC_Set_ID, Version, Description, Edit_Date, Edit_Time, Status) VALUES
  (0, 21, 21, 0, 'Linac 1', '2024-01-02', '08:00:00', 1);

CREATE TABLE Staff (STF_Set_ID, Version, Staff_ID INTEGER, PNP_ID, Initials, User_Name, Code, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Status, Note_ID, Sch_Duration, Clinic_ID, Overrides, SS_Number, License, Upin, Bill_Credentials, Other_Credentials, NonPhysician, Acc_Assign, Last_Name, First_Name, Mdl_Initial, Suffix, Adr1, Adr2, City, State, Postal, Country, Work_Phone, Work_Phone_Ex, Fax, Pager, Pager_Ex, CellPhone, EMail, Home_Phone, Home_Phone_Ex, Schedule, Sch_ID1, Sch_ID2, Sch_ID3, Sch_ID4, Sch_ID5, Reserved);
INSERT INTO Staff (STF_Set_ID, Version, Staff_ID, Initials, User_Name, Create_Date, Create_Time, Edit_Date, Edit_Time, Status, NonPhysician, Last_Name, First_Name) VALUES
  (11, 0, 11, 'JD', 'jdoe', '2020-01-01', '08:00:00', '2024-01-02', '08:00:00', 1, 0, 'Doe', 'Jane');

CREATE TABLE Site (CRC, SIT_ID INTEGER, SIT_SET_ID, Version, Pat_ID1 INTEGER, Course_ID, Site_ID, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Cosigner_PNP_ID, Status, Note_ID, PCP_Set_ID, Eff_Date, Eff_Time, Site_Name, Setup_Note_ID, Technique, Modality, Energy, Target, Rx_Depth, Target_Units, Dose_Tx, Dose_Ttl, Dose_Ttl_Cum, Fractions, Frac_Pattern, Notes, Tentative_Fx, Arc_Date, Start_Date, Last_Date, Dose_Act, Frac_Act, Chg_ID, Sequence, Reference_SIT_Set_ID, Reference_Fraction, Reference_Fx_Offset, PCI_ID1, Dose1, AmendedDose1, FxThresholdFxDose1);
INSERT INTO Site (CRC, SIT_ID, SIT_SET_ID, Version, Pat_ID1, Course_ID, Site_ID, Create_Date, Create_Time, Edit_Date, Edit_Time, Status, Eff_Date, Eff_Time, Site_Name, Modality, Energy, Dose_Tx, Dose_Ttl, Fractions, Start_Date, Last_Date, Arc_Date, Dose_Act, Frac_Act) VALUES
  (0, 31, 31, 0, 1001, 1, 1, '2024-01-03', '09:00:00', '2024-01-10', '08:20:00', 1, '2024-01-03', '0000-00-00', 'Prostate', 'X', 18, 200, 7800, 39, '2024-01-08', '2024-01-10', '0000-00-00', 600, 3);

CREATE TABLE TxField (FLD_ID INTEGER, FLD_SET_ID, Version, Pat_ID1 INTEGER, Course_ID, Site_ID, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Cosigner_PNP_ID, TxFromDHS_ID, Status, Note_ID, SIT_Set_ID, Field_ID, Field_Name, Sim_Fld_ID, SIM_SET_ID, Machine_ID, MachineCharID, Resequence, Start_Date, Last_Tx_Date, Last_Tx_Time, Fractions_Tx, TentativeFx, Cgray, Mu_Cgray, SID, Tol_Tbl_ID, Type, Modality, Energy, Mu, Mu_Wedge, Time_Tx, Doserate, Arc_Mu, Block, BlockSlot, Blk_Desc, Sad, Ssd, SDD, Mlc, MLC_Points, Alert, MU_Round, Sequence, Notes);
INSERT INTO TxField (FLD_ID, FLD_SET_ID, Version, Pat_ID1, Course_ID, Site_ID, Create_Date, Create_Time, Edit_Date, Edit_Time, Status, SIT_Set_ID, Field_ID, Field_Name, Machine_ID, Start_Date, Last_Tx_Date, Last_Tx_Time, Fractions_Tx, Type, Modality, Energy, Mu, Notes) VALUES
  (41, 41, 0, 1001, 1, 1, '2024-01-03', '09:10:00', '2024-01-10', '08:20:00', 1, 31, 1, 'AP', 21, '2024-01-08', '2024-01-10', '08:15:00', 3, 0, 'X', 18, 120.5, 'Open field');
