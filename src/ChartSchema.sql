-- The chart database (ONCOchart): the tables and columns GARNOLIO's jobs use, in plain SQLite.
-- The data access stand-in makes a missing chart database from this script (oncochart.db beside the INI, or the file of
-- the INI's [oncochart] string), and gives each BIT column a trigger that keeps it 0 or 1. Dates are stored as
-- 'yyyy-MM-dd HH:mm:ss' text, booleans as 0/1.
-- Text columns compare without case, as the chart's SQL Server collation does.

-- Interface bookkeeping ------------------------------------------------------------------------------------------
-- One row per RV database (lngRVID = its number in the INI); a column per capture date (clsSettings.eCapturedDates,
-- "dte" & name) and per cloned Impac table ("dte" & table & "_OCTable").
CREATE TABLE IF NOT EXISTS tblTX_CaptureDate (lngRVID INTEGER PRIMARY KEY,
    dteClinicalConcept DATETIME, dteCourse DATETIME, dteField DATETIME, dteFieldRefPoint DATETIME, dtePatient DATETIME, dtePlanSetup DATETIME,
    dteRefPoint DATETIME, dteRefPointHstry DATETIME, dteTreatmentFieldHstry DATETIME, dteChargeCapture DATETIME, dteSession DATETIME,
    dtePatientPull DATETIME, dtePatientPush DATETIME, dteTxField DATETIME, dteFld_Hst DATETIME, dteDose_Hst DATETIME, dteSite DATETIME,
    dteCaptureSchedule DATETIME, dteMachine DATETIME, dteActivity DATETIME, dteFilePull DATETIME, dteAccountArchived DATETIME,
    dteRadiation DATETIME, dteRadiationRefPoint DATETIME, dtePrescription DATETIME, dteTFHFull DATETIME, dteRadiationHstry DATETIME,
    dteExternalField DATETIME, dteExternalFieldCommonHstry DATETIME, dteExternalFieldHstry DATETIME, dteDoseContribution DATETIME,
    dteDoseConfig DATETIME, dteEnergyMode DATETIME, dteNonDeliveredProcedures DATETIME,
    dteAdmDept_OCTable DATETIME DEFAULT '1900-01-01 00:00:00', dteAdmin_OCTable DATETIME DEFAULT '1900-01-01 00:00:00',
    dteDose_Hst_OCTable DATETIME DEFAULT '1900-01-01 00:00:00', dteFld_Hst_OCTable DATETIME DEFAULT '1900-01-01 00:00:00',
    dtePatient_OCTable DATETIME DEFAULT '1900-01-01 00:00:00', dteIDENT_OCTable DATETIME DEFAULT '1900-01-01 00:00:00',
    dteMachine_OCTable DATETIME DEFAULT '1900-01-01 00:00:00', dteStaff_OCTable DATETIME DEFAULT '1900-01-01 00:00:00',
    dteSite_OCTable DATETIME DEFAULT '1900-01-01 00:00:00', dteTxField_OCTable DATETIME DEFAULT '1900-01-01 00:00:00');
CREATE TABLE IF NOT EXISTS tblImpac_ImportStatus (lngImportStatusID INTEGER PRIMARY KEY,
    dteAdmDept_Attempt DATETIME, blnAdmDept_Success BIT, dteAdmin_Attempt DATETIME, blnAdmin_Success BIT, dteDose_Hst_Attempt DATETIME,
    blnDose_Hst_Success BIT, dteFld_Hst_Attempt DATETIME, blnFld_Hst_Success BIT, dtePatient_Attempt DATETIME, blnPatient_Success BIT,
    dteIdent_Attempt DATETIME, blnIdent_Success BIT, dteMachine_Attempt DATETIME, blnMachine_Success BIT, dteStaff_Attempt DATETIME,
    blnStaff_Success BIT, dteSite_Attempt DATETIME, blnSite_Success BIT, dteTxField_Attempt DATETIME, blnTxField_Success BIT);
CREATE TABLE IF NOT EXISTS tblIMPAC_ChargeCapture_TX (lngChargeCaptureID INTEGER PRIMARY KEY, strPatID VARCHAR(20) COLLATE NOCASE,
    lngFractions_TX INT, dteDate DATETIME, blnSuccess BIT, lngCHG_ID INT, dteCaptured DATETIME);
CREATE TABLE IF NOT EXISTS tblVaris_Capture_CPT (lngCaptureID INTEGER PRIMARY KEY, lngSessionSer INT, strUID VARCHAR(64) COLLATE NOCASE,
    strCPT VARCHAR(10) COLLATE NOCASE, dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblVaris_Capture_SessionCPT (lngCaptureID INTEGER PRIMARY KEY, lngSessionSer INT, strCPT VARCHAR(10) COLLATE NOCASE,
    dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblGarnoLio_ProcedureMapping (lngMappingID INTEGER PRIMARY KEY, lngOncoChartID INT, lngOriginalID INT, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblInterfacelog (lngInterfaceLogID INTEGER PRIMARY KEY, strCenterAbbr VARCHAR(10) COLLATE NOCASE, lngBillingID INT,
    strSSN VARCHAR(11), strType VARCHAR(20) COLLATE NOCASE, strEvent VARCHAR(255), lngBillingCo INT, dteSysLog DATETIME);

-- Patients, users, physicians ----------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tblPatient (lngPatientID INTEGER PRIMARY KEY, strPrimaryID VARCHAR(20) COLLATE NOCASE,
    strSecondaryID VARCHAR(20) COLLATE NOCASE, strAccountNum VARCHAR(20) COLLATE NOCASE, strRVID VARCHAR(20) COLLATE NOCASE,
    strSSN VARCHAR(11) COLLATE NOCASE, strLastName VARCHAR(50) COLLATE NOCASE, strFirstName VARCHAR(50) COLLATE NOCASE,
    strMiddleName VARCHAR(50) COLLATE NOCASE, dteDOB DATETIME, strGender VARCHAR(1) COLLATE NOCASE,
    strMaritalStatus VARCHAR(20) COLLATE NOCASE, strEmploymentStatus VARCHAR(20) COLLATE NOCASE, strDisability VARCHAR(20) COLLATE NOCASE,
    dteRegistered DATETIME, lngCenterID INT, lngRefPhysicianID INT, lngPhysicianID INT, dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblUser (lngUserID INTEGER PRIMARY KEY, strFirst VARCHAR(50) COLLATE NOCASE, strLast VARCHAR(50) COLLATE NOCASE,
    strMnemonic VARCHAR(20) COLLATE NOCASE, blnPhysician BIT DEFAULT 0);
CREATE TABLE IF NOT EXISTS tblUser_RVLink (lngUserRVLinkID INTEGER PRIMARY KEY, lngUserId INT, lngRVId INT, lngRVFamily INT);
-- A chart message (subject and text) to a user: one row per recipient.
CREATE TABLE IF NOT EXISTS tblMessage (lngMessageID INTEGER PRIMARY KEY, lngUserID INT, strSubject VARCHAR(255), strMessage TEXT);
CREATE TABLE IF NOT EXISTS tblPhysicianReferring (lngRefPhysicianID INTEGER PRIMARY KEY, strLastName VARCHAR(50) COLLATE NOCASE,
    strFirstName VARCHAR(50) COLLATE NOCASE, strMiddleName VARCHAR(50) COLLATE NOCASE, strDegree VARCHAR(20) COLLATE NOCASE,
    strPhoneFax VARCHAR(20), strID VARCHAR(20) COLLATE NOCASE, strGroupFacility VARCHAR(100) COLLATE NOCASE, strNPI VARCHAR(20) COLLATE NOCASE,
    strMnemonic VARCHAR(20) COLLATE NOCASE, lngSpecialtyCodeID INT);
CREATE TABLE IF NOT EXISTS tblPhysicianSpecialtyCode (lngSpecialtyCodeID INTEGER PRIMARY KEY, strDescription VARCHAR(100) COLLATE NOCASE);
CREATE TABLE IF NOT EXISTS tblAddress (lngAddressID INTEGER PRIMARY KEY, lngReferenceType INT, lngReferenceID INT,
    strAddress1 VARCHAR(100) COLLATE NOCASE, strAddress2 VARCHAR(100) COLLATE NOCASE, strCity VARCHAR(50) COLLATE NOCASE,
    strState VARCHAR(20) COLLATE NOCASE, strZip VARCHAR(10) COLLATE NOCASE, strCountry VARCHAR(50) COLLATE NOCASE,
    strTypeCode VARCHAR(10) COLLATE NOCASE, strPhone VARCHAR(30), strWorkOther VARCHAR(30), strEmail VARCHAR(100) COLLATE NOCASE,
    blnPrimaryAddress BIT DEFAULT 0);
CREATE TABLE IF NOT EXISTS tblContact (lngContactID INTEGER PRIMARY KEY, intContactType INT, intReferenceType INT, intReferenceID INT,
    strTypeCode VARCHAR(10) COLLATE NOCASE, strUserCode VARCHAR(20) COLLATE NOCASE, strPhoneNumber VARCHAR(30), strExtension VARCHAR(10),
    strEmail VARCHAR(100) COLLATE NOCASE);
CREATE TABLE IF NOT EXISTS tblEmergencyContact (lngEmergencyContactID INTEGER PRIMARY KEY, lngPatientID INT, intReferenceType INT,
    strLastName VARCHAR(50) COLLATE NOCASE, strFirstName VARCHAR(50) COLLATE NOCASE, strRelationship VARCHAR(30) COLLATE NOCASE,
    blnPrimaryContact BIT DEFAULT 0);
CREATE TABLE IF NOT EXISTS tblInsurance (lngInsuranceID INTEGER PRIMARY KEY, strName VARCHAR(100) COLLATE NOCASE, strNumber VARCHAR(30) COLLATE NOCASE,
    strExternalID VARCHAR(30) COLLATE NOCASE, blnGovernment BIT DEFAULT 0, strAddress1 VARCHAR(100), strCity VARCHAR(50), strState VARCHAR(20),
    strZip VARCHAR(10), strPhone VARCHAR(30), strWorkOther VARCHAR(30), lngCPTCodeSet INT DEFAULT 0);
CREATE TABLE IF NOT EXISTS tblSubscriber (lngSubscriberID INTEGER PRIMARY KEY, lngPatientID INT, lngLevel INT, lngInsuranceID INT,
    strSSN VARCHAR(11), strPolicyNum VARCHAR(30) COLLATE NOCASE, strGroupNum VARCHAR(30) COLLATE NOCASE,
    dteDOB DATETIME, strLastName VARCHAR(50), strFirstName VARCHAR(50), strMiddleName VARCHAR(50), strCity VARCHAR(50),
    strStateAbbr VARCHAR(20), strZip VARCHAR(10), strPhone VARCHAR(30), strGender VARCHAR(1), strRelation VARCHAR(30),
    strEmploymentStatus VARCHAR(30), strEmployerName VARCHAR(100), dteEffective DATETIME, dteExpiration DATETIME,
    strInsAltPhone VARCHAR(30), strVerificationNotes VARCHAR(255), strSignature VARCHAR(50), strMaritalStatus VARCHAR(20), lngUserID INT,
    dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblStates (strState VARCHAR(50) COLLATE NOCASE, strStateAbbr VARCHAR(2) COLLATE NOCASE);

-- Courses, treatments and billing ------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tblCenter (lngCenterID INTEGER PRIMARY KEY, strCenterAbbr VARCHAR(10) COLLATE NOCASE,
    intRVID INT, lngBillingMode INT DEFAULT 0, lngFacilityType INT DEFAULT 0, blnTomoOnly BIT DEFAULT 0, blnWeeklyManagement BIT DEFAULT 0);
CREATE TABLE IF NOT EXISTS tblCenterOption (lngCenterOptionID INTEGER PRIMARY KEY, lngCenterID INT, strKey VARCHAR(50) COLLATE NOCASE,
    strValue VARCHAR(255) COLLATE NOCASE);
CREATE TABLE IF NOT EXISTS tblStage (lngStageID INTEGER PRIMARY KEY, lngPatientID INT, intCourseNumber INT, strStatus VARCHAR(10) COLLATE NOCASE,
    blnActive BIT DEFAULT 1, lngSpecialty INT, lngCenterID INT, lngPhysicianID INT, lngRefPhysicianID INT, lngModality INT, dteStage DATETIME,
    dteStart DATETIME, dteEOT DATETIME, dteSysLog DATETIME, lngStagingPhysicianID INT, lngDiagnosisID INT, strFollowUpCode VARCHAR(16));
CREATE TABLE IF NOT EXISTS tblProcedureLog (lngProcLogID INTEGER PRIMARY KEY, lngPatientID INT, lngStageID INT, lngProcedureID INT,
    strCPT VARCHAR(10) COLLATE NOCASE, lngQuantity INT, lngUDPID INT, blnCompleted BIT DEFAULT 0, dteService DATETIME, lngBillID INT,
    lngTDLogID INT, blnTransferred BIT DEFAULT 0, lngPhysicianID INT, lngCenterID INT, blnIPLocation BIT DEFAULT 0, blnReversed BIT DEFAULT 0,
    strNotes VARCHAR(255), strEnteredBy VARCHAR(50), lngEnteredBy INT, dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblBillingLog (lngBillingLogID INTEGER PRIMARY KEY, lngPatientID INT, lngStageID INT, lngProcLogID INT,
    dteService DATETIME, strCPT VARCHAR(10) COLLATE NOCASE, lngQuantity INT, lngPhysicianID INT, lngCenterID INT, lngHospitalID INT,
    dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblTreatmentDay (lngTDLogID INTEGER PRIMARY KEY, lngPatientID INT, lngStageID INT, lngProcLogID INT,
    dteTreatment DATETIME, lngModality INT, strCPT VARCHAR(10) COLLATE NOCASE, blnBID BIT DEFAULT 0, lngPhysicianID INT, dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblInpatientLocation (lngInpatientLocationID INTEGER PRIMARY KEY, lngPatientID INT, lngStageID INT,
    lngPatientEventLogID INT, lngHospitalID INT, dteInpatient DATETIME, dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblInpatientHospital (lngHospitalID INTEGER PRIMARY KEY, strName VARCHAR(100) COLLATE NOCASE, strID VARCHAR(20) COLLATE NOCASE);
CREATE TABLE IF NOT EXISTS tblTreatmentDelivery (lngTreatmentDeliveryID INTEGER PRIMARY KEY, lngPatientID INT, lngStageID INT,
    dteEffective DATETIME, strCPT VARCHAR(10) COLLATE NOCASE, lngComplexity INT, lngEnergy INT, dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblCPTCode (lngCPTID INTEGER PRIMARY KEY, strCPT VARCHAR(10) COLLATE NOCASE, strDescription VARCHAR(255) COLLATE NOCASE);
-- lngBillMethod: Narratives.eNarrBillMethod (none set: charge only).
CREATE TABLE IF NOT EXISTS tblNarr_Type (lngNarrTypeID INTEGER PRIMARY KEY, strNarrType VARCHAR(50) COLLATE NOCASE, strDescription VARCHAR(255),
    lngBillMethod INT, lngDefaultProcedureID INT, blnFormDxMapping BIT DEFAULT 0);
CREATE TABLE IF NOT EXISTS tblNarrForm (lngNarrFormID INTEGER PRIMARY KEY, lngNarrTypeID INT, strNarrForm VARCHAR(50) COLLATE NOCASE,
    strDescription VARCHAR(255), lngProcedureID INT);
CREATE TABLE IF NOT EXISTS tblNarr_FormDiagMapping (strNarrType VARCHAR(50) COLLATE NOCASE, strDiagnosis VARCHAR(16) COLLATE NOCASE,
    strNarrForm VARCHAR(50) COLLATE NOCASE, blnActive BIT DEFAULT 1);
CREATE TABLE IF NOT EXISTS tblNarr_Plan (lngFormID INTEGER PRIMARY KEY, lngPatientID INT, lngStageID INT, lngNarrTypeID INT, lngNarrFormID INT,
    dteService DATETIME, blnReadyForPhys BIT DEFAULT 0, lngSignerID INT, dteSysLog DATETIME, lngProcedureID INT, lngSpecialty INT);
-- A course's delivered dose per site (modDosage): to date, and per day with TrackingDailyDose.
CREATE TABLE IF NOT EXISTS tblDose (lngDoseID INTEGER PRIMARY KEY, lngPatientID INT, lngStageID INT, strSite VARCHAR(64) COLLATE NOCASE,
    dblDoseTotal FLOAT, intFractions INT, dteLastTx DATETIME, dteSysLog DATETIME);
CREATE TABLE IF NOT EXISTS tblDoseDaily (lngDoseDailyID INTEGER PRIMARY KEY, lngPatientID INT, lngStageID INT, strSite VARCHAR(64) COLLATE NOCASE,
    dteTx DATETIME, dblDose FLOAT, dteSysLog DATETIME);

-- Scheduling ---------------------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tblResource (lngResourceID INTEGER PRIMARY KEY, lngCenterID INT, strResource VARCHAR(50) COLLATE NOCASE,
    strVARISResName VARCHAR(50) COLLATE NOCASE, strIMPACResName VARCHAR(50) COLLATE NOCASE, blnPullVarisRes BIT DEFAULT 0,
    blnPullIMPACRes BIT DEFAULT 0, blnGarnoLioUseStaffID BIT DEFAULT 0);
CREATE TABLE IF NOT EXISTS tblResource_Procedure (lngProcedureID INTEGER PRIMARY KEY, strDescription VARCHAR(255) COLLATE NOCASE,
    lngDefaultForeColor INT, lngDefaultBackColor INT, lngActivityID_VARIS INT);
CREATE TABLE IF NOT EXISTS tblSchedule (lngScheduleID INTEGER PRIMARY KEY, lngPatientID INT, lngStageID INT, lngResourceID INT, lngCenterID INT,
    lngPhysicianID INT, lngProcedureID INT, dteStart DATETIME, dteEnd DATETIME, strNote VARCHAR(255), lngScheduledActivitySer INT,
    lngActivityInstanceSer INT, lngSch_ID INT, lngSch_Set_ID INT, lngOutageID INT, lngSubCategoryID INT, lngSpecialty INT,
    blnIsWaiting BIT DEFAULT 0, blnPickedUp BIT DEFAULT 0, blnComplete BIT DEFAULT 0, blnCanceled BIT DEFAULT 0, dteCanceled DATETIME,
    lngCanceledUserID INT, strCancelReason VARCHAR(255), lngCreatedUserID INT, dteCreated DATETIME, lngEditedUserID INT, dteEdited DATETIME);
CREATE TABLE IF NOT EXISTS tblSchedule_Resource (lngScheduleResourceID INTEGER PRIMARY KEY, lngScheduleID INT, lngResourceID INT, lngProcedureID INT);

-- Files --------------------------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tblEMR_Node (lngNodeID INTEGER PRIMARY KEY, strText VARCHAR(100) COLLATE NOCASE, blnIsParent BIT DEFAULT 0,
    blnHasImages BIT DEFAULT 0, blnHasImageReports BIT DEFAULT 0, lngParentID INT DEFAULT 0, strReport VARCHAR(255), blnMale BIT DEFAULT 1,
    blnFemale BIT DEFAULT 1, blnDeleted BIT DEFAULT 0, lngParentNodeIDType INT, lngSpecialty INT, blnHideNode BIT DEFAULT 0);
CREATE TABLE IF NOT EXISTS tblEMR_Document (lngDocumentID INTEGER PRIMARY KEY, lngPatientID INT, lngNodeID INT, strTitle VARCHAR(255),
    dteDocument DATETIME, strSourcePath VARCHAR(255), strFilePath VARCHAR(255), lngPhysicianID INT, dteSysLog DATETIME);

-- Treatment-log mirror (lngRVID tells the RV databases apart when RVOverlap is set) --------------------------------------
CREATE TABLE IF NOT EXISTS tblTx11_DoseConfig (intConfigurationSetSer INT, strConfigurationSetId VARCHAR(32) COLLATE NOCASE,
    strConfigurationItemId VARCHAR(32) COLLATE NOCASE, strConfigValue VARCHAR(32) COLLATE NOCASE, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_Patient (intPatientSer INT, lngPatientID INT, dteHstryDateTime DATETIME, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_Course (intCourseSer INT, intPatientSer INT, strCourseId VARCHAR(16) COLLATE NOCASE,
    strClinicalStatus VARCHAR(16) COLLATE NOCASE, dteCompletedDateTime DATETIME, dteHstryDateTime DATETIME, lngRVID INT, lngStageID INT);
CREATE TABLE IF NOT EXISTS tblTx11_PlanSetup (intPlanSetupSer INT, intCourseSer INT, intPrescriptionSer INT, intRTPlanSer INT,
    strPlanSetupId VARCHAR(16) COLLATE NOCASE, strStatus VARCHAR(32) COLLATE NOCASE, strHstryTaskName VARCHAR(64), dteHstryDateTime DATETIME,
    lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_Prescription (intPrescriptionSer INT, strPrescriptionName VARCHAR(64) COLLATE NOCASE, strSite VARCHAR(64),
    strTechnique VARCHAR(64), strNotes VARCHAR(255), intNumberOfFractions INT, strCreationUserName VARCHAR(64), dteCreationDate DATETIME,
    dteHstryDateTime DATETIME, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_Radiation (intRadiationSer INT, intPlanSetupSer INT, intResourceSer INT, strRadiationId VARCHAR(16) COLLATE NOCASE,
    intRadiationNumber INT, intRadiationOrder INT, dteHstryDateTime DATETIME, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_RadiationHstry (intRadiationHstrySer INT, intRadiationSer INT, intFractionNumber INT,
    chrRadiationType VARCHAR(16), strTreatmentDeliveryType VARCHAR(32), dteTreatmentStartTime DATETIME, dblTreatmentTime FLOAT,
    dteHstryDateTime DATETIME, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_RadiationRefPoint (intRadiationSer INT, intRefPointSer INT, intRTPlanSer INT, dteHstryDateTime DATETIME, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_RefPoint (intRefPointSer INT, intPatientSer INT, strRefPointId VARCHAR(32) COLLATE NOCASE,
    dteHstryDateTime DATETIME, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_RefPointHstry (intRefPointHstrySer INT, intRefPointSer INT, intRadiationHstrySer INT, dblActualDose FLOAT,
    dteHstryDateTime DATETIME, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_DoseContribution (intRefPointSer INT, intRTPlanSer INT, blnPrimaryFlag BIT, dteHstryDateTime DATETIME, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_EnergyMode (intEnergyModeSer INT, intResourceSer INT, strEnergy VARCHAR(16), chrRadiationType VARCHAR(16), lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_Machine (intResourceSer INT, strMachineId VARCHAR(32) COLLATE NOCASE, strMachineScale VARCHAR(32), lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_TFHFull (intTreatmentRecordSer INT, intPatientSer INT, intRadiationSer INT, intRadiationHstrySer INT,
    intResourceSer INT, strEnergyMode VARCHAR(16), strUserName VARCHAR(64), dteTreatmentRecordDateTime DATETIME, dteHstryDateTime DATETIME,
    lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_ExternalField (intRadiationSer INT, dblGantryRtn FLOAT, lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_ExternalFieldCommon (intRadiationSer INT, intEnergyModeSer INT, dblMetersetPerGy FLOAT, dblTreatmentTime FLOAT,
    lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_ExternalFieldHstry (intRadiationHstrySer INT, dblCollX1 FLOAT, dblCollX2 FLOAT, dblCollY1 FLOAT, dblCollY2 FLOAT,
    dblStopAngle FLOAT, intDoseRate INT, strTechnique VARCHAR(32), lngRVID INT);
CREATE TABLE IF NOT EXISTS tblTx11_ExternalFieldCommonHstry (intRadiationHstrySer INT, intActualMeterset INT, intNominalEnergy INT, blnPFFlag BIT,
    blnPIFlag BIT, lngRVID INT);

-- Clones of Impac tables (GarnoLio.StartImpacTableImport writes them; ImpacUsesOCTables reads them): the columns of the
-- import's select lists (GarnoLio.ASEAndINI.vb GetCloneImportSQL_ForTable), untyped as the rows arrive.
CREATE TABLE IF NOT EXISTS AdmDept (ADE_ID INTEGER, ADE_Set_Id, Version, Create_Date, Create_Time, Create_Id, Edit_Date, Edit_Time, Edit_Id, Note_Id, Status, Pat_Id1 INTEGER, Inst_Id, Reserved);
CREATE TABLE IF NOT EXISTS Admin (ADM_ID INTEGER, ADM_Set_ID, Pat_ID1 INTEGER, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Status, Note_ID, In_Out, Birth_Place, Race, Gender, Marital, Pat_Adr1, Pat_Adr2, Pat_City, Pat_State, Pat_Postal, Pat_Country, Pat_Home_Phone, Pat_Home_Phone_Ex, Pat_Fax, Pat_Pager, Pat_CellPhone, Pat_EMail, Pat_Work_Phone, Pat_Work_Phone_Ex, Pat_County, Pat_Cens_Trc, Pat_Cens_ID, Pat_Emp_Stat, Pat_Occupat, Accnt_Sts, Adm_MD_ID, Attending_Md_Id, Pri_Md_ID, Ref_Md_ID, Consult_Date);
CREATE TABLE IF NOT EXISTS Dose_Hst (CRC, DHS_ID INTEGER, Pat_ID1 INTEGER, Course_ID, Site_ID, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Status, Inst_ID, Note_ID, SIT_ID, FLD_SET_ID, FLD_ID, Field_ID, Tx_Date, Tx_Time, Fractions_Tx, Mu, Mu_Cgray, Verified, Modality, Energy, Type, PIAcqDevice, Fx_Number_InEffect, Dose_Ttl_Cum_Act, Dose_Ttl_Act, Dose_Tx_Act, Dose_Addtl_Projected, Cum_Addtl_Projected, Staff_ID, Staff_ID2, Machine_ID, Notes, PCI_ID, PTC_ID, CHG_ID, PrevDelivered, MAC_ID, SIS_ID);
CREATE TABLE IF NOT EXISTS Fld_Hst (CRC, FHS_ID INTEGER, Pat_ID1 INTEGER, Field_ID, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Status, Inst_ID, Note_ID, Tx_Date, Tx_Time, DHS_ID, Type, Modality, Energy, Mu, Mu_Wedge, Time_Tx, Doserate, Block, BlockSlot, SID);
CREATE TABLE IF NOT EXISTS Patient (Pat_ID1 INTEGER, PAT_Set_ID, Version, Create_Date, Create_Time, Create_ID, Birth_Date, Edit_Date, Edit_Time, Edit_ID, Note_ID, Salutation, SS_Number, Last_Name, First_Name, MIddle_Name, Suffix, Alias_Name, Stmt_Cycle, Use_Alternate_Stmt, Clin_Status, Status, Inactive, Restricted, Reserved);
CREATE TABLE IF NOT EXISTS IDENT (IDENT_ID INTEGER, IDENT_Set_ID, Version, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Start_Date, End_Date, Status, Pat_Id1 INTEGER, Inst_ID, IDA, IDB, IDB_Inst_ID, IDC, IDC_Inst_Id, IDD, IDD_Inst_Id, IDE, IDE_Inst_Id, IDF, IDF_Inst_Id, Reserved);
CREATE TABLE IF NOT EXISTS Machine (CRC, MAC_ID INTEGER, MAC_Set_ID, Version, Record_Type, Source_Name, Source_Model, Source_Version, Target_ID, Description, Reference_Set_ID, Edit_Date, Edit_Time, Edit_ID, Status, Reserved, Characterization);
CREATE TABLE IF NOT EXISTS Staff (STF_Set_ID, Version, Staff_ID INTEGER, PNP_ID, Initials, User_Name, Code, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Status, Note_ID, Sch_Duration, Clinic_ID, Overrides, SS_Number, License, Upin, Bill_Credentials, Other_Credentials, NonPhysician, Acc_Assign, Last_Name, First_Name, Mdl_Initial, Suffix, Adr1, Adr2, City, State, Postal, Country, Work_Phone, Work_Phone_Ex, Fax, Pager, Pager_Ex, CellPhone, EMail, Home_Phone, Home_Phone_Ex, Schedule, Sch_ID1, Sch_ID2, Sch_ID3, Sch_ID4, Sch_ID5, Reserved);
CREATE TABLE IF NOT EXISTS Site (CRC, SIT_ID INTEGER, SIT_SET_ID, Version, Pat_ID1 INTEGER, Course_ID, Site_ID, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Cosigner_PNP_ID, Status, Note_ID, PCP_Set_ID, Eff_Date, Eff_Time, Site_Name, Setup_Note_ID, Technique, Modality, Energy, Target, Rx_Depth, Target_Units, Dose_Tx, Dose_Ttl, Dose_Ttl_Cum, Fractions, Frac_Pattern, Notes, Tentative_Fx, Arc_Date, Start_Date, Last_Date, Dose_Act, Frac_Act, Chg_ID, Sequence, Reference_SIT_Set_ID, Reference_Fraction, Reference_Fx_Offset, PCI_ID1, Dose1, AmendedDose1, FxThresholdFxDose1);
CREATE TABLE IF NOT EXISTS TxField (FLD_ID INTEGER, FLD_SET_ID, Version, Pat_ID1 INTEGER, Course_ID, Site_ID, Create_Date, Create_Time, Create_ID, Edit_Date, Edit_Time, Edit_ID, Cosigner_PNP_ID, TxFromDHS_ID, Status, Note_ID, SIT_Set_ID, Field_ID, Field_Name, Sim_Fld_ID, SIM_SET_ID, Machine_ID, MachineCharID, Resequence, Start_Date, Last_Tx_Date, Last_Tx_Time, Fractions_Tx, TentativeFx, Cgray, Mu_Cgray, SID, Tol_Tbl_ID, Type, Modality, Energy, Mu, Mu_Wedge, Time_Tx, Doserate, Arc_Mu, Block, BlockSlot, Blk_Desc, Sad, Ssd, SDD, Mlc, MLC_Points, Alert, MU_Round, Sequence, Notes);

-- Starting configuration -----------------------------------------------------------------------------------------------
-- Capture-date rows for RV databases 1 to 9 (the UPDATE that stores a date needs its row), one centre, the two treatment
-- machines of the sample RV databases (RV name LA1/LA2) flagged for the schedule pull, and the CPT codes the sample
-- charges use.
INSERT OR IGNORE INTO tblTX_CaptureDate (lngRVID) VALUES (1), (2), (3), (4), (5), (6), (7), (8), (9);
INSERT OR IGNORE INTO tblCenter (lngCenterID, strCenterAbbr, intRVID) VALUES (1, 'MAIN', 1);
INSERT OR IGNORE INTO tblResource (lngResourceID, lngCenterID, strResource, strVARISResName, strIMPACResName, blnPullVarisRes, blnPullIMPACRes,
    blnGarnoLioUseStaffID) VALUES (1, 1, 'Linac 1', 'LA1', 'LA1', 1, 1, 1), (2, 1, 'Linac 2', 'LA2', 'LA2', 1, 1, 1);
INSERT OR IGNORE INTO tblCPTCode (lngCPTID, strCPT, strDescription) VALUES (1, '77412', 'Radiation treatment delivery'),
    (2, '77385', 'IMRT delivery, simple'), (3, '77386', 'IMRT delivery, complex'), (4, '77417', 'Port film'), (5, '77280', 'Simulation, simple'),
    (6, '99205', 'New patient visit'), (7, '99213', 'Established patient visit');
-- The sample RV databases' radiation oncologist as a chart physician (the charge pull finds physicians by mnemonic = DoctorId).
INSERT OR IGNORE INTO tblUser (lngUserID, strFirst, strLast, strMnemonic, blnPhysician) VALUES (1, 'Helen', 'Gray', 'DRGRAY', 1);
-- The file pull's parent EMR node, "<RVSystem's name> Documents" (modFilePull.GetRVFilePullParentNode); the Impac family
-- (MOSAIQ, IMPAC, LANTIS) shares the value IMPAC. The document-type nodes go below it.
INSERT OR IGNORE INTO tblEMR_Node (lngNodeID, strText, blnIsParent, lngParentID, lngParentNodeIDType, lngSpecialty)
    VALUES (1, 'IMPAC Documents', 1, 0, 1, 3);
-- The states (name and abbreviation) the patient pull translates RV state names with, and the insurance companies of the
-- sample RV databases (strExternalID = the RV's payor name).
INSERT INTO tblStates (strState, strStateAbbr) SELECT column1, column2 FROM (VALUES ('Alabama', 'AL'), ('Alaska', 'AK'), ('Arizona', 'AZ'),
    ('Arkansas', 'AR'), ('California', 'CA'), ('Colorado', 'CO'), ('Connecticut', 'CT'), ('Delaware', 'DE'), ('District of Columbia', 'DC'),
    ('Florida', 'FL'), ('Georgia', 'GA'), ('Hawaii', 'HI'), ('Idaho', 'ID'), ('Illinois', 'IL'), ('Indiana', 'IN'), ('Iowa', 'IA'), ('Kansas', 'KS'),
    ('Kentucky', 'KY'), ('Louisiana', 'LA'), ('Maine', 'ME'), ('Maryland', 'MD'), ('Massachusetts', 'MA'), ('Michigan', 'MI'), ('Minnesota', 'MN'),
    ('Mississippi', 'MS'), ('Missouri', 'MO'), ('Montana', 'MT'), ('Nebraska', 'NE'), ('Nevada', 'NV'), ('New Hampshire', 'NH'),
    ('New Jersey', 'NJ'), ('New Mexico', 'NM'), ('New York', 'NY'), ('North Carolina', 'NC'), ('North Dakota', 'ND'), ('Ohio', 'OH'),
    ('Oklahoma', 'OK'), ('Oregon', 'OR'), ('Pennsylvania', 'PA'), ('Rhode Island', 'RI'), ('South Carolina', 'SC'), ('South Dakota', 'SD'),
    ('Tennessee', 'TN'), ('Texas', 'TX'), ('Utah', 'UT'), ('Vermont', 'VT'), ('Virginia', 'VA'), ('Washington', 'WA'), ('West Virginia', 'WV'),
    ('Wisconsin', 'WI'), ('Wyoming', 'WY')) WHERE NOT EXISTS (SELECT 1 FROM tblStates);
INSERT OR IGNORE INTO tblInsurance (lngInsuranceID, strName, strNumber, strExternalID, blnGovernment) VALUES
    (1, 'Medicare', 'MCR-B', 'Medicare Part B', 1), (2, 'Blue Shield', 'BSH-1', 'Blue Shield', 0);
