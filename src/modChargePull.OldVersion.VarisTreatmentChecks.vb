' Turns treatment sessions read from the record-and-verify database into course billing entries:
' planning and stereotactic procedures, daily treatments, electron use and inpatient stays. Each
' CheckX_VarisFamily function asks the narrative billing method which path to take. It then either
' creates a blank narrative or adds a patient event with a fixed code to pCourse.Procedures, and
' returns False on any caught exception. The block, stereotactic, SBRT and treatment checks then
' call CheckAndMarkInpatient_VarisFamily. For a treatment, CheckTx_VarisFamily runs
' CheckElectrons, which queries the session's energy modes and hands off to ProcessElectrons.
Imports onco.business
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.data.clsMaintTables
Imports onco.data.components
Imports onco.presentation

Partial Module modChargePull

#Region "Varis Family"

    ''' <summary>
    ''' Bills the planning session for a course and returns True unless an exception is caught and
    ''' logged; pSessionSer is accepted but not read here.
    ''' </summary>
    Private Function CheckBlock_VarisFamily(pSessionStartDate As Date, pOCStaffKey As Long, pPat As clsPatient, pPatSer As Long, pSessionSer As Long, pCourse As clsCourse) As Boolean
        Try
            ' A zero staff key falls back to the course physician, so the narrative and event
            ' below are always charged to someone when the course has a physician.
            If pOCStaffKey = 0 Then pOCStaffKey = pCourse.PhysicianID

            ' Three outcomes are handled; any other bill method value adds nothing but still runs
            ' the inpatient check and returns True.
            Select Case Narratives.NarrMethods.GetNarrBillMethod(CIntNull(eBridgeNarrTypes.SIM, 0), "", True)
                Case Narratives.eNarrBillMethod.CreateNarr
                    Call Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, "SIM", "BLK", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.NeedsEval, pOCStaffKey, "")
                Case Narratives.eNarrBillMethod.PreferNarr
                    ' The setting is tested as plain text with Contains, so staff key 45 matches a
                    ' setting holding "12,45", and so would any setting text containing the digits
                    ' 45.
                    If Settings("PreferNarrativeSIM").Contains(pOCStaffKey.ToString) Then
                        Call Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, "SIM", "BLK", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.NeedsEval, pOCStaffKey, "")
                    Else
                        Call pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.NeedsEval, "77280", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "")
                    End If
                Case Narratives.eNarrBillMethod.UseCPT
                    Call pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.NeedsEval, "77280", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "")
            End Select

            'Mark as inpatient if patient is inpatient. 
            Call CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)

            ' True reports only that no exception occurred, not that anything was added.
            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckBlock_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Differs from CheckSBRT_VarisFamily only in the narrative subtype "SCNS" and the code G0339;
    ''' both share the STEO narrative type and the PreferNarrativeSBRT setting.
    ''' </summary>
    Private Function CheckStereotactic_VarisFamily(pSessionStartDate As Date, pOCStaffKey As Long, pPat As clsPatient, pPatSer As Long, pCourse As clsCourse) As Boolean
        Try
            If pOCStaffKey = 0 Then pOCStaffKey = pCourse.PhysicianID

            ' Narrative type STEO drives the choice between a blank narrative and a direct event,
            ' exactly as in CheckBlock_VarisFamily.
            Select Case Narratives.NarrMethods.GetNarrBillMethod(CIntNull(eBridgeNarrTypes.STEO, 0), "", True)
                Case Narratives.eNarrBillMethod.CreateNarr
                    Call Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, "STEO", "SCNS", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.SBRT, pOCStaffKey, "")
                Case Narratives.eNarrBillMethod.PreferNarr
                    If Settings("PreferNarrativeSBRT").Contains(pOCStaffKey.ToString) Then
                        Call Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, "STEO", "SCNS", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.SBRT, pOCStaffKey, "")
                    Else
                        Call pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.SBRT, "G0339", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "")
                    End If
                Case Narratives.eNarrBillMethod.UseCPT
                    Call pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.SBRT, "G0339", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "")
            End Select

            'Mark as inpatient if patient is inpatient. 
            Call CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)

            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckStereotactic_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as CheckStereotactic_VarisFamily, but with narrative subtype "SBRT" and code
    ''' G0340.
    ''' </summary>
    Private Function CheckSBRT_VarisFamily(pSessionStartDate As Date, pOCStaffKey As Long, pPat As clsPatient, pPatSer As Long, pCourse As clsCourse) As Boolean
        Try
            If pOCStaffKey = 0 Then pOCStaffKey = pCourse.PhysicianID

            Select Case Narratives.NarrMethods.GetNarrBillMethod(CIntNull(eBridgeNarrTypes.STEO, 0), "", True)
                Case Narratives.eNarrBillMethod.CreateNarr
                    Call Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, "STEO", "SBRT", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.SBRT, pOCStaffKey, "")
                Case Narratives.eNarrBillMethod.PreferNarr
                    If Settings("PreferNarrativeSBRT").Contains(pOCStaffKey.ToString) Then
                        Call Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, "STEO", "SBRT", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.SBRT, pOCStaffKey, "")
                    Else
                        Call pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.SBRT, "G0340", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "")
                    End If
                Case Narratives.eNarrBillMethod.UseCPT
                    Call pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.SBRT, "G0340", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "")
            End Select

            'Mark as inpatient if patient is inpatient. 
            Call CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)

            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckSBRT_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records one treatment day for the session and returns whether TreatDay accepted it, or False
    ''' when the day is already at BID, already treated with BID disallowed, or an exception occurs.
    ''' </summary>
    Private Function CheckTx_VarisFamily(pSessionStartDate As Date, pCPT As String, pSessionSer As Long, pTreatingCenter As Long, pOCStaffKey As Long, pPat As clsPatient, pPatSer As Long, pCourseSer As Long, pCourse As clsCourse) As Boolean
        Try

            GarnolioLog("CheckTx", "", "")

            Dim blnElectetron As Boolean = (pCPT = "77418" Or pCPT = "0073T")
            Dim blnSRS As Boolean = (pCPT = "77520" Or pCPT = "77522" Or pCPT = "77523" Or pCPT = "77525")
            ' Both flags come from the INI settings with False as default, so BID marking and
            ' electron checks stay off unless enabled.
            Dim blnAllowBID As Boolean = GarnolioReadINI_RV_Setting("AllowBID", False, 0)
            Dim blnAllowElectron As Boolean = GarnolioReadINI_RV_Setting("AllowElectron", False, 0) 'Only mark electrons is this is enabled.
            Dim blnBID As Boolean = False
            Dim blnTreat As Boolean = True
            Dim TreatDate As Date = Nothing
            Dim lngUserID As Long = 0

            ' The modality is looked up for the current time (SysNow), not for the session date.
            Dim mModality As clsCourse.eModality = GetCurrentModality(pPat, SysNow, pCPT, pCourse)
            ' Unlike the other checks, a zero staff key falls back to the course staging physician
            ' rather than PhysicianID.
            If pOCStaffKey > 0 Then
                lngUserID = pOCStaffKey
            Else
                lngUserID = pCourse.StagingPhysician
            End If
            GarnolioLog(String.Format("lngUserID {0}", lngUserID), "", "")

            ' Each date passed to Procedures is the session date reduced to its day by
            ' ToShortDateString and parsed back, with 1900-01-01 if the parse fails, so time of
            ' day never affects matching.
            If pCourse.Procedures.IsTreatmentBID(CDateNull(pSessionStartDate.ToShortDateString, #1/1/1900#)) Then
                'Patient already reached BID
                GarnolioLog(String.Format("Patient has already reached BID: ID={0},RVIDKey={1},CPT={2},Date={3}", pPat.PrimaryID, pPatSer, pCPT, pSessionStartDate), "", "")
                ' Returning here skips the electron and inpatient checks for this session.
                Return False
            ElseIf pCourse.Procedures.IsTreatmentCompleted(CDateNull(pSessionStartDate.ToShortDateString, #1/1/1900#)) Then

                'TX already exists
                If blnAllowBID Then
                    ' The already-treated day becomes a second treatment: TreatDay is called with
                    ' its fifth argument True, whereas the first-treatment call below passes
                    ' False.
                    GarnolioLog("Allow BID = TRUE", "", "")
                    GarnolioLog(String.Format("Patient already has TX (BID marked): ID={0},RVIDKey={1},CPT={2},Date={3}", pPat.PrimaryID, pPatSer, pCPT, pSessionStartDate), "", "")

                    'BIDT IF POSSIBLE
                    blnTreat = pCourse.Procedures.TreatDay(CDateNull(pSessionStartDate.ToShortDateString, #1/1/1900#), mModality, False, False, True, lngUserID, pCPT, False)

                Else
                    GarnolioLog("Allow BID = FALSE", "", "")
                    GarnolioLog(String.Format("Patient already has TX (BID ignored): ID={0},RVIDKey={1},CPT={2},Date={3}", pPat.PrimaryID, pPatSer, pCPT, pSessionStartDate), "", "")
                    ' With BID disallowed a second session on a treated day is dropped, and no
                    ' inpatient check is made.
                    Return False

                End If

            Else
                'Not BID, Not Completed
                GarnolioLog("NOT BID NOT Completed", "", "")
                ' First treatment on this date: TreatDay decides the result returned to the
                ' caller.
                blnTreat = pCourse.Procedures.TreatDay(CDateNull(pSessionStartDate.ToShortDateString, #1/1/1900#), mModality, False, False, False, lngUserID, pCPT, False)

            End If

            ' Electrons are checked only when TreatDay succeeded and AllowElectron is on.
            If blnTreat Then
                If blnAllowElectron Then
                    CheckElectrons(pPat, CDateNull(pSessionStartDate.ToShortDateString, #1/1/1900#), pSessionSer, pCourse)
                Else
                    GarnolioLog("AllowElectron=FALSE", "", "")
                End If
            End If

            'Mark as inpatient if patient is inpatient. 
            Call CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)

            ' The inpatient check above runs whether or not TreatDay succeeded.
            Return blnTreat

        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckTx_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks for any electron energy in the session and, on the first match, hands off to
    ''' ProcessElectrons once; errors are logged and swallowed.
    ''' </summary>
    Private Sub CheckElectrons(pPat As clsPatient, pDate As Date, pIdentifyingSer As Long, pCourse As clsCourse)
        Try
            Dim CheckFor3DFieldType As Boolean = False
            GarnolioLog(String.Format("Checking For Electrons associated with the session [{0}].", pIdentifyingSer), "", "")

            Dim qRV As String = ""
            ' The query depends on the configured system; each query exposes its result column as
            ' EnergyMode so the loop below reads one name.
            Select Case Settings.RVSystem
                Case eRVSystem.Mosaiq
                    qRV = String.Format("SELECT (STR(Energy) + RadiationType) AS EnergyMode " & vbCrLf &
                                        "FROM   EnergyMode " & vbCrLf &
                                        "WHERE  EnergyModeSer IN (" & vbCrLf &
                                        "SELECT DISTINCT EnergyModeSer FROM TreatmentFieldHstry AS T, Field F WHERE SessionSer = {0} AND T.RadiationSer=F.RadiationSer)", pIdentifyingSer)
                    GarnolioLog(qRV, "", "")
                Case eRVSystem.Mosaiq46
                    qRV = String.Format("SELECT RadiationType as EnergyMode FROM TreatmentFieldHstry t JOIN Fractionation f ON f.FractionationSer=t.FractionationSer JOIN SessionFractionation sf ON sf.FractionationSer=f.FractionationSer WHERE sf.SessionSer={0} ", pIdentifyingSer)
                    GarnolioLog(qRV, "", "")
                Case eRVSystem.VarisVault
                    qRV = String.Format("SELECT DISTINCT EnergyMode FROM TreatmentFieldHstry WHERE SessionSer = {0}", pIdentifyingSer)
                    GarnolioLog(qRV, "", "")
                Case eRVSystem.VarianFamily
                    Dim StartTime As String = ""
                    Dim EndTime As String = ""
                    ' For this system pIdentifyingSer is compared to CourseSer, and the history
                    ' window runs from the day before pDate to the day after, inclusive. Both ends
                    ' are yyyy-MM-dd strings compared with the same text form of HstryDateTime,
                    ' which orders like the dates.
                    StartTime = Format(DateAdd(DateInterval.Day, -1, pDate), "yyyy-MM-dd")
                    EndTime = Format(DateAdd(DateInterval.Day, 1, pDate), "yyyy-MM-dd")

                    qRV = String.Format("SELECT DISTINCT rh.RadiationType AS EnergyMode " & vbCrLf &
                                        "FROM   vv_Radiation r " & vbCrLf &
                                        "JOIN   vv_RadiationHstry rh ON rh.RadiationSer=r.RadiationSer " & vbCrLf &
                                        "WHERE  r.CourseSer = {0} " & vbCrLf &
                                        "AND    CONVERT(varchar(10),rh.HstryDateTime,121) >= '{1}' AND CONVERT(varchar(10),rh.HstryDateTime,121) <= '{2}' " & vbCrLf,
                                        pIdentifyingSer, StartTime, EndTime)
                    ShowSQL(qRV)

            End Select

            ' Rows are scanned in returned order, and Exit For stops after the first electron row,
            ' so ProcessElectrons runs at most once per call.
            Using dt As DataTable = GetRVDT(qRV, Settings, 0)

                If dt IsNot Nothing Then
                    dt.TableName = dt.Rows.Count.ToString
                End If

                For Each dr As DataRow In dt.Rows

                    ' A row counts as electron when its EnergyMode text contains an upper-case E
                    ' anywhere; a null value becomes an empty string and never matches.
                    If CStrNull(dr("EnergyMode"), "").Contains("E") Then
                        ProcessElectrons(pPat, pDate, pCourse)
                        Exit For
                    End If

                Next

            End Using

        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckElectrons", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds electron charges for a date: a first-ever setup on the course, or otherwise one daily
    ''' line per date.
    ''' </summary>
    Private Sub ProcessElectrons(pPat As clsPatient, pEventDate As Date, pCourse As clsCourse)
        Try
            Dim mNarrSer As Integer = 0
            ' No Electron procedure on the course yet: a blank ELC narrative is created and its
            ' serial links the first ElectronLine event to it.
            If (pCourse.Procedures.GetProcCount(clsProcedures.eProcedureLookupID.Electron, Nothing, Nothing, Nothing, Nothing)) = 0 Then
                GarnolioLog(String.Format("Start electron use for patient: {0}", pPat.PrimaryID), "", "")
                mNarrSer = Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, "ELC", "ELC", pEventDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.Electron, pCourse.PhysicianID, "")

                Call pCourse.Procedures.AddPatientEvent(pEventDate, clsProcedures.eProcedureLookupID.Electron, "77321", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, pCourse.PhysicianID, True, "", "", "", 1, False, False, 0, MyGlobals.UserID, pPat.PatientView.AccountNum, False, Nothing, "")
                ' The line event carries mNarrSer from the narrative just created, while the code
                ' 77321 event is added with 0 in that position.
                Call pCourse.Procedures.AddPatientEvent(pEventDate, clsProcedures.eProcedureLookupID.ElectronLine, "", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, mNarrSer, pCourse.PhysicianID, True, "", "", "", 1, False, False, 0, MyGlobals.UserID, pPat.PatientView.AccountNum, False, Nothing, "")

            ElseIf (pCourse.Procedures.GetProcCountOnDay(clsProcedures.eProcedureLookupID.ElectronLine, pEventDate, 0, 0, False)) = 0 Then
                ' In this daily branch mNarrSer is still 0, so later lines are not linked to the
                ' narrative. A second call on the same date adds nothing, because an ElectronLine
                ' already exists that day.
                GarnolioLog(String.Format("Mark daily electron use for patient: {0}", pPat.PrimaryID), "", "")
                Call pCourse.Procedures.AddPatientEvent(pEventDate, clsProcedures.eProcedureLookupID.ElectronLine, "", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, mNarrSer, pCourse.PhysicianID, True, "", "", "", 1, False, False, 0, MyGlobals.UserID, pPat.PatientView.AccountNum, False, Nothing, "")
            End If

        Catch ex As Exception
            LogError(ex, "modChargePull", "ProcessElectrons", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the patient's InPatientFlag; an empty, unparseable or failed read gives False.
    ''' </summary>
    Private Function IsInPatient_VarisFamily(pPatSer As Long) As Boolean
        Try
            Dim qRv As String = ""
            Dim qResultRV As String = ""
            Dim blnInpatient As Boolean = False

            qRv = String.Format("SELECT InPatientFlag FROM PatientActuals WHERE PatientSer = {0}", pPatSer)
            qResultRV = CStrNull(GetFieldValue_RV("InPatientFlag", qRv, Settings), "")
            blnInpatient = CBoolNull(qResultRV, False)

            Return blnInpatient

        Catch ex As Exception
            LogError(ex, "modChargePull", "IsInPatient_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records an inpatient stay for the session date at most once per date, then may adjust that
    ''' day's billing.
    ''' </summary>
    Private Sub CheckAndMarkInpatient_VarisFamily(pPatSer As Long, pPat As clsPatient, pSessiondate As Date, pCourse As clsCourse)
        Try
            ' The checks run in this order: patient flag, suspension switch, existing inpatient
            ' mark for the date, at least one hospital on file. The first failing check exits with
            ' nothing written.
            If IsInPatient_VarisFamily(pPatSer) = False Then Exit Sub
            ' SuspendInpatient defaults to True, so inpatient marking happens only when the
            ' setting is explicitly false.
            If GarnolioReadINI_Setting("SuspendInpatient", True) Then
                GarnolioLog("Inpatient Processing temporarily suspended in GARNOLIO.", "", "")
                Exit Sub
            End If

            'Mark inpatient.
            Dim pLogRow As DataRow
            Dim pEventStructure As clsProcedures.strctPatientEventStructure
            Dim lngHospitalID As Integer = 0
            Dim mHospital As String = pPat.PatientView.InsCO
            Dim mLocationAgainstCenter As Boolean = False

            ' When the session date is already marked inpatient, nothing more is written.
            If pCourse.Procedures.GetTreatmentInpatient(pSessiondate) = False Then

                ' A non-empty tblInpatientHospital is needed here even when the patient ends up
                ' marked at the course center.
                If tblInpatientHospital.Rows.Count = 0 Then
                    'ERROR - No inpatient hospitals exist in Oncochart. You must add at least one inpatient hospital before the patient is marked inpatient.
                    GarnolioLog("You have no inpatient hospitals saved. You must add at least one inpatient hospital before patients can be marked as inpatient.", "", "")
                    Exit Sub
                End If

                ' The hospital is matched by exact name against the patient's InsCO value, with
                ' single quotes doubled so a name containing an apostrophe stays inside the SQL
                ' literal.
                lngHospitalID = CIntNull(clsDataAccess.GetFieldValue("lngHospitalID", clsDataAccess.enumDatabaseRef.OncoCHART, String.Format("SELECT lngHospitalID FROM tblInpatientHospital WHERE strName = '{0}'", Replace(mHospital, "'", "''"))), 0)

                ' No match: the course center ID stands in, and mLocationAgainstCenter records
                ' that the location row must take its ID from tblCenter instead.
                If lngHospitalID <= 0 Then

                    'No center found for the inpatient name provided: the patient is marked inpatient at the current center.
                    GarnolioLog(String.Format("No inpatient hospital found matching the name {0}. The patient will be marked inpatient at the current center for this course. This value can be changed manually in the ONCOCHART Billing Manager.", mHospital), "", "")
                    lngHospitalID = pCourse.CenterID
                    mLocationAgainstCenter = True
                End If


                ' Only reached with a center fallback of zero or less does this fail and leave the
                ' patient unmarked.
                If lngHospitalID > 0 Then

                    Dim pDays = pCourse.Procedures.DataTable_BillingLog.Select("dteService = '" & pSessiondate & "'")

                    If pDays.Length > 0 Then

                    End If
                Else
                    GarnolioLog(String.Format("A location to mark this patient ({0}) as in-patient could not be found. The patient will not be marked as in-patient.", pPat.PrimaryID), "", "")
                    Exit Sub
                End If
            Else
                GarnolioLog(String.Format("Inpatient already marked on {0}", pSessiondate.ToShortDateString), "", "")
                Exit Sub
            End If

            'Mark them as inpatient
            pEventStructure = pCourse.Procedures.AddPatientEvent(pSessiondate, clsProcedures.eProcedureLookupID.InpatientCaseStart, "", 1, clsProcedures.eCPTValidationLevel.None,,,,, pCourse.PhysicianID, True,,,,,,, pCourse.CenterID, MyGlobals.UserID)


            ' The new location row points at the InpatientCaseStart event just added through
            ' lngPatEventLogKey, tying the stay to that billing event.
            pLogRow = pCourse.Procedures.DataTable_InpatientLocation.NewRow
            With pLogRow
                .Item("lngPatientID") = pPat.AutKey
                .Item("dteInpatient") = pSessiondate
                ' With the center fallback the stored ID is the center's lngCenterID from
                ' tblCenter; otherwise it is read back from tblInpatientHospital. Either result
                ' goes through CLngNull with 0 as default.
                .Item("lngHospitalID") = CLngNull(IIf(mLocationAgainstCenter, CLngNull(tblCenter_GetValue(Of Long)(pCourse.CenterID, "lngCenterID"), 0), tblInpatientHospital_FieldValue(lngHospitalID, "lngHospitalID")), 0)
                'Find PatientEventLog row.
                .Item("lngPatientEventLogID") = pEventStructure.lngPatEventLogKey
            End With

            ' The row is added to the in-memory table first, and RecordChanges_InpatientLocation
            ' then writes the table's changes.
            With pCourse.Procedures
                .DataTable_InpatientLocation.Rows.Add(pLogRow)
                .RecordChanges_InpatientLocation()
            End With

            ' Billing is adjusted only when the billing center is not a hospital and its
            ' RemoveInpatientTechCharges option reads True. A hospital, or an option that is
            ' missing or False, leaves charges as they are.
            If Not (pCourse.Procedures.Center_ForBilling.FacilityType = (clsCenter.eFacilityType.Hospital) OrElse CBoolNull(clsCenter.ReadCenterOption(pCourse.Procedures.Center_ForBilling.CenterID, "RemoveInpatientTechCharges"), False) = False) Then
                pCourse.Procedures.AdjustInpatientBilling(pSessiondate, pCourse.Procedures.Center_ForBilling.CenterID)
            End If



        Catch ex As Exception
            LogError(ex, "modChargePull", "InPatient_CheckAndMark_VarisFamily", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' In testing mode the column is assumed present; otherwise any exception raised by the probe
    ''' query is logged and reported as False.
    ''' </summary>
    Private Function HasAttendingOncologistColumn() As Boolean
        Try
            If Settings.TestingVarisFamily Then Return True
            'Check to see if column exists.
            Using dt = GetRVDT("SELECT AttendingOncologistSer FROM ActivityCapture", Settings, 0)
                If dt Is Nothing Then Return False
                If dt.Rows.Count < 0 Then Return False
            End Using

            ' Reaching here means the query returned a table, which is taken as proof that
            ' AttendingOncologistSer exists.
            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "HasAttendingOncologistColumn", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the session's scheduled activity code is "cancelled", compared without
    ''' regard to case; in testing mode no session counts as cancelled.
    ''' </summary>
    Private Function CheckCancelation_VarisFamily(pSessionSer As Long) As Boolean
        Try
            If Settings.TestingVarisFamily Then Return False

            Dim qRv As String = ""
            Dim qResultRV As String = ""

            qRv = String.Format("SELECT ScheduledActivityCode " & vbCrLf &
                                "FROM   ActivitySession Act, ScheduledActivity Sch " & vbCrLf &
                                "WHERE  Act.ScheduledActivitySer=Sch.ScheduledActivitySer " & vbCrLf &
                                "AND    Act.SessionSer = {0}", pSessionSer)
            ShowSQL(qRv)
            qResultRV = CStrNull(GetFieldValue_RV("ScheduledActivityCode", qRv, Settings), "")

            ' Only the first value GetFieldValue_RV returns is compared; an empty result or any
            ' other code means not cancelled.
            If qResultRV.ToLower = "cancelled" Then Return True

            Return False

        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckCancelation_VarisFamily", "", "")
            ' A failed lookup is treated as cancelled, so the caller errs toward not billing the
            ' session.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Maps a department serial to the center whose intRVID matches it; no match yields 0 through
    ''' CIntNull.
    ''' </summary>
    Private Function GetCenterID_VarisFamily(pDepartmentSer As Integer) As Integer
        Try
            Dim qOnco As String = String.Format("SELECT lngCenterID FROM tblCenter WHERE intRVID = {0}", pDepartmentSer)
            Dim mID As Integer = CIntNull(clsDataAccess.GetFieldValue("lngCenterID", clsDataAccess.enumDatabaseRef.OncoCHART, qOnco), 0)
            Return mID

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetCenterAbbrFromVarisFamilyDeptID", "", "")
            ' Nothing converts to 0 for an Integer return, so an error and a missing center look
            ' the same to the caller.
            Return Nothing
        End Try
    End Function

#End Region

End Module
