Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.business
Imports onco.presentation

Partial Module modChargePull

#Region "Module Variables"

    ' COMPLETE TIER 0 Migration - BEGIN - 023008
    ' COMPLETE TIER 0 Migration - END 

    Private m_testing As Boolean = False

#End Region

#Region "PULL CHARGES"

    ''' <summary>
    ''' Only the Impac and Varis families are handled; any other family does nothing. Patients are
    ''' reloaded in Finally even when the pull fails.
    ''' </summary>
    Public Sub PullCharges()

        Try

            clsSharedMethod.GarnolioLog("Begin Pulling Charges")

            ' SILENT TIER 0 Migration - BEGIN - 102106
            Select Case GarnoLio.Settings.RVFamily
                Case clsSettings.eRVFamily.ImpacFamily
                    PullChargesFromImpacFamily()
                Case clsSettings.eRVFamily.VarisFamily
                    PullChargesFromVarisFamily()
            End Select
            ' SILENT TIER 0 Migration - END 

        Catch ex As Exception

            ' Throw rethrows with the original stack trace, after the Finally block has refreshed
            ' all patients.
            Throw

        Finally

            ' Reload all patients
            clsPatient.RefreshAll(True)

        End Try

    End Sub
#End Region

#Region "PULL CHARGES - Impac Family"


    ' SILENT TIER 0 Migration - BEGIN - 102316
    Private Sub PullChargesFromImpacFamily()

        Dim objStopWatch As Stopwatch
        Dim dblAdjustmentMinutes As Double
        Dim blnChargesProcessed As Boolean
        Dim strSQL As String
        Dim datStart, datEnd, datChargePullLastRun, datEarliestChargeCaptureDate, datRVChargeCapturedDate As Date
        Dim objPat As clsPatient
        Dim objCourse As clsCourse
        Dim dctProcessedRVID_OCID As Dictionary(Of Integer, Integer) ' Dim rather than As New to avoid threading error
        Dim colCharges_Missing_Course_SINGLE_PAT As List(Of strctChargeData)
        Dim colCharges_Missing_Course As Dictionary(Of Integer, List(Of strctChargeData))

        Try
            objStopWatch = New Stopwatch
            objStopWatch.Start()
            dblAdjustmentMinutes = 0.0
            blnChargesProcessed = False
            strSQL = ""
            ' The start time is taken before the query. The saved capture date is later derived
            ' from it, not from the time the run ends.
            datStart = SysNow()

            datChargePullLastRun = GarnoLio.GetPreviousCaptureDate(clsSettings.eCapturedDates.ChargeCapture, False)
            datEnd = GetChargePullEndDate_ImpacFamily(1)
            datEarliestChargeCaptureDate = GarnoLio.Settings.EarliestChargeCaptureDate
            dctProcessedRVID_OCID = New Dictionary(Of Integer, Integer)
            colCharges_Missing_Course = New Dictionary(Of Integer, List(Of strctChargeData))

            ' Validate that the Earliest Chart Capture Date (converted from the INI to settings) is set. 
            If datChargePullLastRun < datEarliestChargeCaptureDate Then
                datChargePullLastRun = datEarliestChargeCaptureDate
            End If

            ' A null last-run date reads as 1/1/1900, so both a null date and any date on or
            ' before 1/1/1990 stop the pull before querying.
            If CDateNull(datChargePullLastRun, #1/1/1900#) <= #1/1/1990# Then
                clsSharedMethod.GarnolioLog("Application cannot continue. Administrator must enter the Earliest Charge Capture Date [EarliestCaptureDate] into the ONCOchart.ini file.")
                Exit Sub
            End If

            ' Query and Pull Charges
            strSQL = GetImpacFamilyChargePullSQL(datChargePullLastRun, datEnd, GarnoLio.Settings.CalculateCharges)

            ' Get all of chargecapture_tx from HIE that is after PullStartDate
            Using dt As DataTable = GarnoLio.GetRVDT(strSQL, GarnoLio.Settings, 0, 120, False)

                ' Both a null table and an empty result exit without touching the capture date.
                If dt Is Nothing Then

                    Exit Sub

                ElseIf dt.Rows.Count <= 0 Then

                    If objStopWatch IsNot Nothing Then

                        If objStopWatch.IsRunning Then
                            objStopWatch.Stop()
                        End If

                    End If

                    clsSharedMethod.GarnolioLog("No new treatment records to process.")

                    Exit Sub

                End If

                ' Loop through all charges
                Dim intCounter As Integer = 1
                Dim datChargeDate As Date

                For Each drwTX As DataRow In dt.Rows

                    ' SILENT TIER 0 Migration - BEGIN - 031211: Handle request to cancel a long-running charge pull process.
                    If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                        clsSharedMethod.GarnolioLog("Charge pull cancelled")
                        Return
                    End If
                    ' SILENT TIER 0 Migration - END 

                    PrintChargePullStatusMessage(intCounter, dt.Rows.Count)

                    Dim intRVID As Integer = 0
                    Dim strRVID As String = ""
                    Dim intOCID As Integer = 0
                    Dim intOCChargeID As Integer = 0
                    Dim strHSPCode As String = ""
                    Dim strCPTCode As String = ""
                    Dim intStageID As Integer = 0
                    Dim intDailyTxCounter As Integer
                    Dim intRxID As Integer
                    ' SILENT TIER 0 Migration - BEGIN - 121006: Determine if patient is inpatient
                    Dim blnPatientInpatient As Boolean
                    ' SILENT TIER 0 Migration - END 121006

                    datChargeDate = CDateNull(drwTX("dteDate"), #1/1/1900#)

                    ' Rows dated before the earliest capture date are skipped without being
                    ' queued.
                    If datChargeDate < datEarliestChargeCaptureDate Then
                        clsSharedMethod.GarnolioLog(String.Format("The earliest capture date exceeds the date for the charge being pulled. [CHG_ID {0}]", CIntNull(drwTX("CHG_ID"))))
                        Continue For
                    End If

                    ' Rows that never reach the daily count lookup keep a count of 1.
                    intDailyTxCounter = 1 ' SILENT TIER 0 Migration - 101706: Assign default value to intDailyTxCounter

                    ' Only the VariSeed_RaySearch branch assigns blnIMRT. On other systems it
                    ' stays False, so calculated codes always come from field, energy and area
                    ' counts.
                    Dim blnIMRT As Boolean

                    ' SILENT TIER 0 Migration - BEGIN - 121006
                    If (GarnoLio.Settings.RVSystem = clsDataAccess.enumDatabaseRef.VariSeed_RaySearch) Then
                        ' Only VariSeed_RaySearch reads the IsInPatient column; every other system
                        ' treats the charge as outpatient.
                        blnPatientInpatient = CBoolNull(drwTX("IsInPatient"))
                        clsSharedMethod.GarnolioLog("Charge marked as InPatient: " & blnPatientInpatient.ToString)
                    Else
                        blnPatientInpatient = False
                    End If
                    ' SILENT TIER 0 Migration - END - 121006

                    ' Get RVID and Map it to OCID
                    intRVID = CIntNull(drwTX("PatientID"))

                    ' Results of zero or less are cached too, so a patient that failed to map is
                    ' looked up only once per run.
                    If dctProcessedRVID_OCID.ContainsKey(intRVID) Then

                        intOCID = dctProcessedRVID_OCID(intRVID)

                        clsSharedMethod.GarnolioLog("Found mapped RVID from previous charge during this session, OC ID: " & intOCID)

                    Else

                        strRVID = GarnoLio.GetMappingIDFromSer(intRVID, GarnoLio.Settings.RVFamily, GarnoLio.Settings.RVIDField, False)

                        ' An empty mapping ID is not cached, so each later row for the same RV
                        ' patient repeats the lookup.
                        If strRVID = "" Then
                            clsSharedMethod.GarnolioLog(String.Format("No ID provided for ID: {0}", intRVID))
                            intCounter += 1 ' SILENT TIER 0 Migration - 120806
                            Continue For ' SILENT TIER 0 Migration - 101706
                        End If

                        intOCID = GarnoLio.GetPatientIDFromMappingID(strRVID, GarnoLio.Settings.OncochartIDField, GarnoLio.Settings.OncochartIDFieldBU)

                        ' Store this mapping in the collection so that lookup to ONCOHART is minimized to one for a patient
                        ' Under multite-charge patient scenarios.
                        dctProcessedRVID_OCID.Add(intRVID, intOCID)

                    End If

                    ' Get the OC Patient, then get the stageID
                    If intOCID <= 0 Then

                        clsSharedMethod.GarnolioLog(String.Format("No ID provided for ID: {0}", intRVID))
                        intCounter += 1 ' SILENT TIER 0 Migration - 012607

                    Else
                        clsSharedMethod.GarnolioLog(String.Format("Get the ONCOCHART Patient Object for the patient with the RV ID {0}", strRVID))

                        objPat = clsPatient.GetPatient(intOCID, True)

                        If objPat Is Nothing Then

                            clsSharedMethod.GarnolioLog(String.Format("No Patient Object created for RV Key {0}", intRVID))

                        Else
                            ' Get the COURSE ID that governs the dates surrounding the Charge Date
                            intStageID = GetCurrentCourseStageID(objPat, False)

                            ' CHG_ID becomes the charge ID used for the duplicate check and the
                            ' later processing.
                            intOCChargeID = CIntNull(drwTX("CHG_ID"))

                            ' Calculate Charges uses the Oncology Rules engine to determine what the TX code should be (if TX code is not in RV)
                            If GarnoLio.Settings.CalculateCharges Then

                                If GarnoLio.Settings.RVSystem = clsDataAccess.enumDatabaseRef.VariSeed_RaySearch Then

                                    ' A nonzero Rx ID marks the treatment as IMRT, and MapIMRTCPT
                                    ' then picks the code instead of the field and energy
                                    ' calculation.
                                    intRxID = CheckIMRTDosimetry(intOCID, intStageID, datChargeDate)
                                    blnIMRT = (intRxID <> 0)

                                    If (blnIMRT) Then
                                        strCPTCode = MapIMRTCPT(objPat.PatientView, datChargeDate, intRxID)
                                    End If

                                End If

                                If Not blnIMRT Then

                                    Dim intMaxFields, intMaxEnergy, intAreas As Integer

                                    ' Find the maximum number of beams / fields at the beginning of a session for a given day
                                    intMaxFields = CalcCharges_ImpacFamily_MaxFields(intRVID, datChargeDate)

                                    ' Find the maximum energy used during the fields on a given day
                                    intMaxEnergy = CalcCharges_ImpacFamily_MaxEnergy(intRVID, datChargeDate)

                                    ' Get the numbeer of areas known from  the unique number of groups for that capture
                                    intAreas = CalcCharges_ImpacFamily_Areas(intRVID, datChargeDate)

                                    ' Now calculate a TX code based on the presence of the EMR data and controls over that code
                                    strCPTCode = GetCalculatedCPTCode(intAreas, intMaxFields, intMaxEnergy, "")

                                End If

                            Else

                                ' The codes are trimmed so that the empty-code test below and the
                                ' duplicate comparison ignore padding.
                                strCPTCode = CStrNull(drwTX("CPT_Code")).Trim
                                strHSPCode = CStrNull(drwTX("HSP_Code")).Trim

                                ' An IMRT TX code may not be provided, but the note will mark the service. If there is no CPT provided and this is an IMRT service, use the generic CPT code: 77418.
                                ' This approach is valid for all versions of Varian and for Elekta Extended SE.
                                ' Policy dictates that if Elekta SE, then IMRT will list the CPT in the RV (and only extended SE stores IMRT delivery information).
                                ' For all release, regardless of version, if IMRT is noted under HSP, then you know that CPT was not picked by the user despite the requirement do so.
                                If strCPTCode = "" AndAlso strHSPCode.ToLower = "imrt tx" Then
                                    clsSharedMethod.GarnolioLog_Format("Provided CPT: {0}  Provided HSP: {1}  Using CPT: 77418", strCPTCode, strHSPCode)
                                    strCPTCode = "77418"
                                Else
                                    clsSharedMethod.GarnolioLog_Format("Provided CPT: {0}", strCPTCode)
                                End If

                            End If

                            ' The CPT code has already been worked out at this point even when the
                            ' row is skipped for lack of a stage.
                            If (intStageID <= 0) Then

                                ' SILENT TIER 0 Migration - BEGIN - 013110
                                clsSharedMethod.GarnolioLog("No Stage ID found. Continuing to next record.")
                                intCounter += 1 ' SILENT TIER 0 Migration - 120806
                                Continue For
                                ' SILENT TIER 0 Migration - END - 013110

                            Else

                                objCourse = objPat.CourseManager.Course(intStageID)

                                ' SILENT TIER 0 Migration - BEGIN - 013110
                                If objCourse Is Nothing Then

                                    clsSharedMethod.GarnolioLog(String.Format("No Course record found with the stage id {0}. Continuing to next record.", intStageID))
                                    intCounter += 1
                                    Continue For

                                Else

                                    ' SILENT TIER 0 Migration - END - 013110
                                    PrintCourseHeaderMessage(intStageID, objCourse)

                                    ' Determine if this is the start of the data filtering that must be done
                                    ' when using the charges reported by IMPAC to determine the proper finished TX charge.
                                    If GarnoLio.Settings.CalculateCharges Then

                                        ' Check to see what ONCOCHART's modality tells us about the charges best TX code
                                        strCPTCode = GetCPTFromONCOCHARTModality(objPat, strCPTCode, objCourse)

                                    End If

                                    ' SILENT TIER 0 Migration - BEGIN - 021010
                                    If ChargeExists_ImpacFamily(objPat, objCourse, intOCChargeID, datChargeDate, strCPTCode, intRVID) Then

                                        ' It's already imported so no further processing, just get out.

                                    ElseIf objCourse.EOTDaily Then

                                        PrintCourseStatusMessage(eCourseStatusType.EOT, objPat.PrimaryID, objCourse)

                                    ' The list's codes are matched whole, so neither an empty code nor a part of a listed code matches.
                                    ElseIf GarnoLio.Settings.CalendarOnlyList <> "" AndAlso GarnoLio.Settings.CalendarOnlyList.Split(" ,;|".ToCharArray, StringSplitOptions.RemoveEmptyEntries).Contains(strCPTCode) Then
                                        clsSharedMethod.GarnolioLog(String.Format("{0} Scheduled Only - NOT Billable", strCPTCode.Trim))
                                        If DropCalendarItemOnly(CLngNull(drwTX("PatientId"), 0), strCPTCode, datChargeDate, CIntNull(drwTX("Staff_ID"), 0), clsSettings.eRVFamily.ImpacFamily) Then ProcessTx_ImpacFamily(intRVID.ToString, objPat.PrimaryID, intOCChargeID, CIntNull(drwTX("Fractions_Tx")), datChargeDate)

                                    ElseIf (objCourse.Status <> clsCourse.eStageStatus.Active) AndAlso (Not GarnoLio.Settings.AllowTxForNonActive) Then
                                        PrintCourseStatusMessage(eCourseStatusType.InvalidStatus, objPat.PrimaryID, objCourse)

                                    Else
                                        ' The charge doesn't exist yet.

                                        intDailyTxCounter = GetRVTreatmentCountOnDay(intRVID, datChargeDate, strCPTCode, CStrNull(IIf(strHSPCode.ToLower <> "imrt tx", "", strHSPCode)))

                                        Dim treatmentdata As New strctChargeData
                                        treatmentdata.PatientRVID = CIntNull(drwTX("PatientId"))
                                        treatmentdata.ChargeID = intOCChargeID
                                        treatmentdata.ChargeDate = datChargeDate
                                        treatmentdata.StaffRVID = CIntNull(drwTX("Staff_ID"))
                                        treatmentdata.Fractions = CIntNull(drwTX("Fractions_Tx"))
                                        treatmentdata.Quantity = CIntNull(drwTX("Qty"))
                                        treatmentdata.RVDailyTxCount = intDailyTxCounter
                                        treatmentdata.CPT = strCPTCode
                                        treatmentdata.InPatient = blnPatientInpatient 'SILENT TIER 0 Migration - 121106
                                        treatmentdata.StageID = objCourse.StageID

                                        ' Add to the collection of charges to process
                                        If Not colCharges_Missing_Course.ContainsKey(objPat.PatientID) Then
                                            colCharges_Missing_Course_SINGLE_PAT = New List(Of strctChargeData)
                                            colCharges_Missing_Course.Add(objPat.PatientID, colCharges_Missing_Course_SINGLE_PAT)
                                        Else
                                            colCharges_Missing_Course_SINGLE_PAT = colCharges_Missing_Course(objPat.PatientID)
                                        End If
                                        colCharges_Missing_Course_SINGLE_PAT.Add(treatmentdata)

                                        clsSharedMethod.GarnolioLog_Format("Added charge (ID:{0} {1}) to the list of charges that will be processed for OC patient {2}...", treatmentdata.ChargeID, treatmentdata.ChargeDate.ToShortDateString, objPat.PatientID)

                                    End If

                                    intCounter += 1

                                End If

                            End If

                        End If

                    End If

                Next

                ' SILENT TIER 0 Migration - BEGIN - 031211: Handle request to cancel a long-running charge pull process.
                If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                    clsSharedMethod.GarnolioLog("Charge pull cancelled")
                    Return
                End If
                ' SILENT TIER 0 Migration - END 031211

                Dim lngPatientID As Integer

                ' Process charges that could not be processed due to date realted issues as new cases.
                If colCharges_Missing_Course.Count > 0 Then
                    clsSharedMethod.GarnolioLog("Processing charges that were found earlier...")
                End If

                ' Loop through all patients whose charge IDs couldn't be processed earlier
                intCounter = 0
                For Each OCPatDictItem As KeyValuePair(Of Integer, List(Of strctChargeData)) In colCharges_Missing_Course

                    ' SILENT TIER 0 Migration - BEGIN - 031211: Handle request to cancel a long-running charge pull process.
                    If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                        clsSharedMethod.GarnolioLog("Charge pull cancelled")
                        Return
                    End If
                    ' SILENT TIER 0 Migration - END 

                    ' Get the patient
                    objPat = clsPatient.GetPatient(OCPatDictItem.Key, True)

                    intCounter += 1

                    clsSharedMethod.GarnolioLog(String.Format("|#########Patient {0} of {1} Total - OC Patient: {2}#########|", intCounter, colCharges_Missing_Course.Count, objPat.PatientID))

                    Dim intChargesProcessed As Integer = 0
                    objCourse = Nothing
                    Dim blnIsSet As Boolean = False
                    Dim blnTXProcessed As Boolean

                    ' Loop through all charges for the selected patient (one by one)
                    For Each charge As strctChargeData In OCPatDictItem.Value

                        ' SILENT TIER 0 Migration - BEGIN - 031211: Handle request to cancel a long-running charge pull process.
                        If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                            clsSharedMethod.GarnolioLog("Charge pull cancelled")
                            ' Cancelling here leaves earlier patients' charges written but the
                            ' capture date unchanged, so the next run reads the same rows again
                            ' and relies on ChargeExists_ImpacFamily to skip the ones already
                            ' imported.
                            Return
                        End If
                        ' SILENT TIER 0 Migration - END 

                        intChargesProcessed += 1

                        clsSharedMethod.GarnolioLog(String.Format("|#########Charge {0} of {1} Total - Date: {2}#########|", intChargesProcessed, OCPatDictItem.Value.Count, charge.ChargeDate.ToShortDateString))

                        lngPatientID = charge.PatientRVID
                        ' The course is reloaded only when the stage changes between consecutive
                        ' charges of the same patient.
                        If objCourse Is Nothing OrElse objCourse.StageID <> charge.StageID Then
                            objCourse = objPat.CourseManager.Course(charge.StageID)
                        End If

                        ProcessCPTCode_ImpacFamily(objPat, objCourse, charge.CPT, charge.ChargeID, charge.Fractions, charge.ChargeDate, charge.StaffRVID, charge.PatientRVID, True, charge.Quantity, charge.RVDailyTxCount, charge.InPatient, blnTXProcessed)

                        ' Once any charge for this patient sets the flag, it stays set for the
                        ' rest of the patient's charges.
                        blnIsSet = (blnIsSet OrElse blnTXProcessed)

                        ' TREATMENT NOTE
                        ProcessTx_ImpacFamily(lngPatientID.ToString, objPat.PrimaryID, charge.ChargeID, charge.Fractions, charge.ChargeDate)

                        'If dosage processing is called then store dosage information
                        If GarnoLio.Settings.WriteDosage Then

                            ' Interpret dosimetry data and calculate or get dosimetry information into ONCOCHART.
                            modDosage.GetCurrentDosage(objPat.PatientID, objCourse, lngPatientID, "", charge.ChargeDate)

                        Else
                            clsSharedMethod.GarnolioLog("Dose pulling has been disabled in the INI (WriteDosage).")
                        End If

                        ' Indicate that there was at least one charge processed
                        blnChargesProcessed = True

                    Next

                    ' Only process doses if and only if dosage information is being processed.
                    If blnIsSet Then

                        clsSharedMethod.GarnolioLog(String.Format("Processing Dosages for patient with RV ID {0}...", lngPatientID))

                        modDosage.ProcessDoses(lngPatientID, objPat, objCourse)

                    Else

                        clsSharedMethod.GarnolioLog("TX charge not processed so dosages are not being processed.")

                    End If

                Next

                If objStopWatch IsNot Nothing AndAlso objStopWatch.IsRunning Then objStopWatch.Stop()

                datRVChargeCapturedDate = GarnoLio.LastPullDate(clsSettings.eCapturedDates.ChargeCapture)

                ' Rows were returned but every one was skipped, so nothing advanced the capture
                ' date. If the newest HIE capture is more than 60 days ahead, the date is forced
                ' forward. For example, a stored date of Jan 1 and an HIE maximum of Mar 15 (73
                ' days) becomes Mar 14 at midnight.
                If dt.Rows.Count > 0 AndAlso colCharges_Missing_Course.Count = 0 Then

                    clsSharedMethod.GarnolioLog("*** Charges were queried but no charges needed to be processed. ***")

                    ' Using the current date, check the difference adjust by the RVChargeCapturedDate;
                    Dim datHIECaptured As Date = clsDataAccess.GetFieldValue(Of Date)("dteLastCapture", clsDataAccess.enumDatabaseRef.HIE, "SELECT MAX(dteCaptured) dteLastCapture FROM tblIMPAC_ChargeCapture_TX")
                    If datHIECaptured > datRVChargeCapturedDate Then

                        ' The gap is measured in whole ticks, so any part of a day past 60 also
                        ' forces the update.
                        If TimeSpan.FromTicks(datHIECaptured.Ticks - datRVChargeCapturedDate.Ticks).TotalDays > 60 Then

                            clsSharedMethod.GarnolioLog("The charge capture date from tblTx_CaptureDate was found to be over 60 days old. Forcing an update.")

                            ' Move the capture date to the day before the last HIE capture.
                            datStart = datHIECaptured.AddDays(-1).Date
                            clsSharedMethod.GarnolioLog(String.Format("The current capture date for charge pull is {0} and will be set now to {1}.", datRVChargeCapturedDate, datStart))
                            GarnoLio.UpdateDate(clsSettings.eCapturedDates.ChargeCapture, GarnoLio.Settings.RVID, datStart)

                            ' exit the routine so that the old capture date in datRVChargeCapturedDate is not used
                            Exit Sub

                        End If

                    End If

                End If

                ' The capture date advances only when at least one charge was queued. The new
                ' value is the run's start time minus its elapsed time. For example, a start of
                ' 10:00 and a run of 12.5 minutes saves 9:47:30, so the next window overlaps this
                ' run by its own length.
                If blnChargesProcessed Then

                    ' Get the pull time adjustment. 
                    dblAdjustmentMinutes = objStopWatch.Elapsed.TotalMinutes
                    clsSharedMethod.GarnolioLog(String.Format("Get the pull time adjustment. {0} minutes", dblAdjustmentMinutes))

                    ' Apply the pull time adjustment to the Pull Start Time
                    clsSharedMethod.GarnolioLog(String.Format("Apply the pull time adjustment to the Pull Start Time ({0} - {1} minutes", datStart, dblAdjustmentMinutes))
                    ' Math.Abs guarantees the adjustment is always subtracted.
                    datStart = DateAdd(DateInterval.Minute, Math.Abs(dblAdjustmentMinutes) * -1, datStart)

                    clsSharedMethod.GarnolioLog(String.Format("The current capture date for charge pull is {0} and will be set now to {1}.", datRVChargeCapturedDate, datStart))
                    GarnoLio.UpdateDate(clsSettings.eCapturedDates.ChargeCapture, GarnoLio.Settings.RVID, datStart)

                End If

            End Using

        Catch ex As Exception
            ' Errors are logged and not rethrown, so PullCharges never sees them. The capture date
            ' keeps whatever value it had before the failure.
            GarnoLio.LogError(ex, "modChargePull", "PullChargesFromImpacFamily")
        End Try

    End Sub
    ' SILENT TIER 0 Migration - END - 081008


    Private Function MapIMRTCPT(ByVal poPat As clsPatientView, ByVal pdteTX As Date, ByVal pintFormID As Integer) As String

        Dim strDefaultIMRTCode As String = "77418"
        Dim intInsID As Integer
        Dim enmCodeSet As clsInsurance.eCPTCodeSetType
        Dim colInsurance As clsInsurance

        ' Insurance is looked up as of the treatment date. When none is found, the code set falls
        ' back to the DefaultCPTCodeSet environment setting.
        intInsID = poPat.InsID(pdteTX) ' SILENT TIER 0 Migration - 011909: Changed to Insurance @ Date because some Pats have no ins for some dates of service.
        colInsurance = clsInsuranceManager.Instance.Find("InsuranceID", intInsID)

        If colInsurance IsNot Nothing Then
            enmCodeSet = colInsurance.CPTCodeSet
        Else
            enmCodeSet = clsSharedMethod.CastToEnum(Of clsInsurance.eCPTCodeSetType)(clsUserSettings.ReadEnvSetting(Of Integer)(clsUserSettings.eUserSettings.DefaultCPTCodeSet))
        End If

        ' SILENT TIER 0 Migration - BEGIN - 011909
        If (enmCodeSet = clsInsurance.eCPTCodeSetType.AMA) AndAlso ((pintFormID = 78) Or (pintFormID = 83)) Then
            If poPat.CurrentCourse.Procedures.Center_ForBilling.FacilityType = clsCenter.eFacilityType.HOSPITAL Then
                strDefaultIMRTCode = "77385"
            End If
        End If

        Return strDefaultIMRTCode

    End Function

    Private Function ReadDose_Hst(ByVal pChargeID As Long, ByVal pColumn As String) As Object

        Try

            Dim retVal As Object = Nothing

            ' Only a plain column name may be placed into the query
            If String.IsNullOrEmpty(pColumn) OrElse Not System.Text.RegularExpressions.Regex.IsMatch(pColumn, "^[A-Za-z0-9_\.\[\]]+$") Then
                clsSharedMethod.GarnolioLog(String.Format("Invalid column requested from Dose_Hst for the CHG_ID value {0}", pChargeID))
                Return Nothing
            End If

            Dim strSQL As String = String.Format("SELECT DISTINCT {0} rtn FROM Dose_Hst WHERE CHG_ID={1}", pColumn, pChargeID)

            GarnoLio.ShowSQL(strSQL)

            Using dt As DataTable = GarnoLio.GetRVDT(strSQL, GarnoLio.Settings, 0, 120, False)

                ' changed for ONCOB-97, check for dt is nothing
                If dt Is Nothing Then
                    clsSharedMethod.GarnolioLog(String.Format("There is no match in Dose_Hst for the CHG_ID value {0}", pChargeID))
                    Return Nothing
                ElseIf dt.Rows.Count = 0 Then
                    clsSharedMethod.GarnolioLog(String.Format("There is no match in Dose_Hst for the CHG_ID value {0}", pChargeID))
                    Return Nothing
                Else
                    ' DISTINCT can return several rows; only the first is used, and no ORDER BY
                    ' fixes which one that is.
                    retVal = dt.Rows(0)("rtn")
                End If

            End Using

            Return retVal

        Catch ex As Exception
            GarnoLio.LogError(ex, "modChargePull", "ReadDose_Hst")
            ' No match, a rejected column and a failure all return Nothing, so callers cannot tell
            ' them apart.
            Return Nothing
        End Try

    End Function

    Private Function GetImpacFamilyChargePullSQL(ByVal pStartDate As DateTime, ByVal pEndDate As DateTime, ByVal pblnCalc As Boolean) As String

        Try

            Dim strSQL As String = ""

            ' With CalculateCharges on, the CPT code is derived later. With it off, the query must
            ' supply CPT_Code and HSP_Code, which the caller reads directly.
            If pblnCalc Then
                ' Get strlQuery
                strSQL = GetChargePullSQL_ImpacFamily_CalculateCharges(pStartDate, pEndDate)
            Else
                strSQL = GetChargePullSQL_ImpacFamily_PullCharges(pStartDate, pEndDate)
            End If

            GarnoLio.ShowSQL(strSQL)

            Return strSQL

        Catch ex As Exception
            GarnoLio.LogError(ex, "modChargePull", "GetImpacFamilyChargePullSQL")
            ' The error is logged here and rethrown, so the caller's handler logs it a second
            ' time.
            Throw
        End Try

    End Function

#End Region


End Module
