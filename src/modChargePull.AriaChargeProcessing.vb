' Turns a table of treatment rows into charges, events and narratives on each patient's current
' course. Each row is resolved to a patient, then a current course stage, then a course. The row
' is then filtered by course status, the earliest charge date and whether its session, UID and CPT
' have already been marked. The CPT, either calculated or read from the row, decides which capture
' routine runs. A found charge is marked with SaveTreatment_Varis so later pulls skip the row, and
' doses follow for treatment-type codes. The background worker's cancellation flag is checked
' before each row and again after each saved charge.
Imports onco.business
Imports onco.business.Narratives.NarrMethods
Imports onco.data
Imports onco.data.clsSharedMethod

Partial Module modChargePull

#Region "Main (load)"

#Region "Process methods"

#Region "Aria"

    ''' <summary>
    ''' Returns True when at least one row produced a charge in this call. pStartDate and pEndDate
    ''' are only handed on to the testing-patient rerun. Rows must carry PatientSer, CourseSer,
    ''' SessionSer, TreatmentDate, UID, DepartmentSer, AttendingOncologistSer, DoctorId and
    ''' PatientId, plus strCPT when charges are not calculated.
    ''' </summary>
    Private Function ProcessAriaCharges(pDt As DataTable, pStartDate As Date, pEndDate As Date, pEarliestCharge As Date, pAllowTxForNonActive As Boolean) As Boolean
        Try
            ' Starts False and is never reset inside the loop, so a single found charge on any row
            ' makes the whole call return True.
            Dim mChargesFoundForDateRange As Boolean

            Dim mIntUserID As Integer
            Dim mIntCenterID As Integer
            Dim mIntStageID As Integer
            Dim mPatient As onco.presentation.clsPatient = Nothing
            Dim mCurrentCourse As onco.business.clsCourse = Nothing
            Dim mLngCourseSerID As Integer
            Dim mLngSessionSerID As Integer

            Dim mStrCPT As String = ""
            Dim mDteTreatment As Date = Nothing
            Dim mBlnHasKV As Boolean
            Dim mStrUID As String = ""

            ' One-based position used only for status messages; every path that leaves a row with
            ' Continue For increments it first, so the count stays in step with pDt.Rows.
            Dim mRowCount As Integer = 1
            For Each mDrPatientTreatment As DataRow In pDt.Rows
                ' Checked before any work on the row, so a cancel stops between rows and the marks
                ' already saved for earlier rows remain.
                If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                    GarnolioLog("Charge pull cancelled.", "", "")
                    Exit For
                End If

                ' Reset per row so nothing from the previous patient leaks in, for example
                ' mBlnHasKV staying True for a row whose CPT matches no treatment case; assigning
                ' Nothing to the Integer serials gives 0.
                mIntUserID = 0
                mIntCenterID = 0
                mIntStageID = 0
                mPatient = Nothing
                mCurrentCourse = Nothing
                mLngCourseSerID = Nothing
                mLngSessionSerID = Nothing

                mStrCPT = ""
                mDteTreatment = Nothing
                mBlnHasKV = False
                mStrUID = ""

                Dim mChargesFoundForDepartment As Boolean = False

                PrintChargePullStatusMessage(mRowCount, pDt.Rows.Count)

                'Get the patient from the data row
                mPatient = GetPatientFromPatientRow(GetPatientRecord_VarisFamily(CIntNull(mDrPatientTreatment("PatientSer"), 0)), True)
                ' A row whose patient cannot be built is skipped without marking, so it will be
                ' looked at again on the next pull.
                If mPatient Is Nothing Then
                    GarnolioLog("No Patient found. Continuing to next record.", "", "")
                    mRowCount += 1
                    Continue For
                End If

                'Find the current course
                mIntStageID = GetCurrentCourseStageID(mPatient, pAllowTxForNonActive)
                ' Stage IDs below 1 are treated as "no current course" and the row is skipped.
                If mIntStageID < 1 Then
                    GarnolioLog("No Stage ID found. Continuing to next record.", "", "")
                    mRowCount += 1
                    Continue For
                End If


                mCurrentCourse = mPatient.CourseByStageID(mIntStageID)
                'Sometimes underlying data isn't complete and the CourseManager needs to refresh
                If mCurrentCourse Is Nothing Then
                    ' Only one refresh and one retry are made; if the stage is still not found,
                    ' the next check skips the row.
                    GarnolioLog_Format("Stage ID {0} not found in patient's course manager. Courses: {1}. Refreshing and trying again...", mIntStageID, mPatient.CourseManager.Courses.Count)
                    mPatient.CourseManager.Refresh(False)
                    'Need to find it again
                    mCurrentCourse = mPatient.CourseByStageID(mIntStageID)
                End If

                If mCurrentCourse Is Nothing Then
                    GarnolioLog(String.Format("No Course record found with the stage id {0}. Continuing to next record.", mIntStageID), "", "")
                    mRowCount += 1
                    Continue For
                End If
                PrintCourseHeaderMessage(mIntStageID, mCurrentCourse)

                'Sentinal Tx
                If mCurrentCourse.Status = clsCourse.eStageStatus.Discontinued Or (mCurrentCourse.Status <> clsCourse.eStageStatus.Active And (Not pAllowTxForNonActive)) Then
                    ' For the testing patient with PullMissedForEOTAndI set, the whole table is
                    ' run again from the first row with non-active courses allowed. The result of
                    ' that run is discarded and this call returns False. The run again does not
                    ' start another one.
                    If Not pAllowTxForNonActive AndAlso GarnoLio.Settings.TestingPatID = CIntNull(mDrPatientTreatment("PatientSer"), 0) And GarnoLio.Settings.PullMissedForEOTAndI Then
                        ProcessAriaCharges(pDt, pStartDate, pEndDate, pEarliestCharge, True)
                        Return False
                    End If
                    ' Reached when the course is discontinued, or when it is not active and
                    ' non-active courses are not allowed; a discontinued course is rejected even
                    ' when pAllowTxForNonActive is True.
                    PrintCourseStatusMessage(eCourseStatusType.InvalidStatus, mPatient.PrimaryID, mCurrentCourse)
                    mRowCount += 1
                    Continue For
                ElseIf mCurrentCourse.EOTDaily Then
                    ' Same testing-patient rerun as above, applied to courses flagged EOTDaily;
                    ' such a course is otherwise logged as EOT and skipped, whether or not
                    ' non-active courses are allowed.
                    If Not pAllowTxForNonActive AndAlso GarnoLio.Settings.TestingPatID = CIntNull(mDrPatientTreatment("PatientSer"), 0) And GarnoLio.Settings.PullMissedForEOTAndI Then
                        ProcessAriaCharges(pDt, pStartDate, pEndDate, pEarliestCharge, True)
                        Return False
                    End If
                    PrintCourseStatusMessage(eCourseStatusType.EOT, mPatient.PrimaryID, mCurrentCourse)
                    mRowCount += 1
                    Continue For
                End If
                'If it's Active or this is the Sentinal Tx

                mLngCourseSerID = CIntNull(mDrPatientTreatment("CourseSer"), 0)
                mLngSessionSerID = CIntNull(mDrPatientTreatment("SessionSer"), 0)
                ' A null TreatmentDate becomes 1/1/1900, and the earliest-date check below skips
                ' that row whenever pEarliestCharge is later than that date.
                mDteTreatment = CDateNull(mDrPatientTreatment("TreatmentDate"), #1/1/1900#)
                mStrUID = CStrNull(mDrPatientTreatment("UID"), "")
                ' With CalculateCharges on, the CPT is derived from the patient and course, using
                ' the Aria11 routine when RVSystem is Aria11 and the general routine otherwise.
                ' With it off, the row's strCPT column is used exactly as stored.
                If GarnoLio.Settings.CalculateCharges Then
                    If GarnoLio.Settings.RVSystem = clsDataAccess.enumDatabaseRef.Aria11 Then
                        mStrCPT = CalculateAria11CPT(CIntNull(mDrPatientTreatment("PatientSer"), 0), mDteTreatment, mPatient, mCurrentCourse)
                    Else
                        mStrCPT = CalculateAriaCPT(CIntNull(mDrPatientTreatment("PatientSer"), 0), mDteTreatment, mPatient, mCurrentCourse)
                    End If

                Else
                    mStrCPT = CStrNull(mDrPatientTreatment("strCPT"), "")
                End If
                GarnolioLog_Format("CourseSer: {0}  SessionSer: {1}  CPT: {2}  UID: {3}", mLngCourseSerID, mLngSessionSerID, mStrCPT, mStrUID)

                'Don't add treatments past the earliest charge date entered.
                If mDteTreatment < pEarliestCharge Then
                    GarnolioLog(String.Format("The treatment date [{0}] is earlier than the earliest capture date [{1}] and will not be processed.", mDteTreatment, pEarliestCharge), "", "")
                    mRowCount += 1
                    Continue For
                End If

                'Do we already have this charge?
                If TreatmentMarked_Varis(mLngSessionSerID, mStrUID, mStrCPT) Then
                    'We've already marked this record. We're done here.
                    mRowCount += 1
                    Continue For
                End If
                ' Only unmarked rows reach here, identified by the session serial, UID and CPT,
                ' which are the same three values later passed to SaveTreatment_Varis. From here
                ' on, the center and physician are derived from the row with the course's values
                ' as fallback. Upd_Tx_CourseWithStageId also runs before the CPT is inspected, so
                ' it happens even when that code's capture is disabled or unmapped.
                PrintVarisFamilyChargePullHeader(mLngSessionSerID, mStrUID, mStrCPT, mDteTreatment)

                'Get the center ID.
                mIntCenterID = VarisFamilyCenterID(CIntNull(mDrPatientTreatment("DepartmentSer"), 0), mCurrentCourse.CenterID)
                ' CheckTx_VarisFamily and AddPatientEvent receive it as the center.
                mIntUserID = VarisFamilyOncochartPhysicianID(CIntNull(mDrPatientTreatment("AttendingOncologistSer"), 0), CStrNull(mDrPatientTreatment("DoctorId"), ""), mCurrentCourse.PhysicianID)

                'OK. We want to capture this charge. The rest of the process is adding it.
                Upd_Tx_CourseWithStageId(mIntStageID, mLngCourseSerID)

                'Normalized CPT to remove confounding whitespace
                Select Case mStrCPT.Trim

                    ' The CPT is trimmed only for matching; the untrimmed mStrCPT is what gets
                    ' passed to the capture routines and saved in the mark.
                    Case "77417"
                        'Port film - these aria records only disambiguate port films, not set fields or blocks or anything.
                        If GarnoLio.Settings.AllowPort Then
                            GarnolioLog(String.Format("Port Film - {0} - PhysId {1}", mStrCPT, mIntUserID.ToString), "", "")
                            ' Port films are captured only when AllowPort is set; otherwise
                            ' mChargesFoundForDepartment stays False and the row is left unmarked
                            ' for the next pull.
                            mChargesFoundForDepartment = CheckPort_VarisFamily(mDteTreatment, mIntUserID, mPatient, CLngNull(mDrPatientTreatment("PatientSer"), 0), mCurrentCourse)
                        Else
                            GarnolioLog(String.Format("This center does not allow Port Films from {0}. Contact TELTEBEX support to change this setting.", GarnoLio.Settings.RV), "", "")
                        End If

                    Case "77280"
                        'Block Set Simulation
                        If GarnoLio.Settings.AllowBlock Then
                            GarnolioLog_Format("Block - {0} - PhysId {1} ", mStrCPT, mIntUserID.ToString)

                            Dim mStrActivityCategoryCode = ""
                            Dim mBlnSkipBlockSet As Boolean = False
                            ' The skip test runs only when the setting is non-empty and the table
                            ' has an ActivityCategoryCode column. The match ignores case, so a
                            ' setting of "Sim" skips a row coded "SIM".
                            If GarnoLio.Settings.AllowBlock_SkipActivityCategory <> "" AndAlso mDrPatientTreatment.Table.Columns.Contains("ActivityCategoryCode") Then
                                mStrActivityCategoryCode = CStrNull(mDrPatientTreatment("ActivityCategoryCode"), "")
                                If mStrActivityCategoryCode.ToLower = GarnoLio.Settings.AllowBlock_SkipActivityCategory.ToLower Then
                                    mBlnSkipBlockSet = True
                                End If
                            End If

                            If mBlnSkipBlockSet Then
                                GarnolioLog_Format("Skipping 77280, ActivityCategoryCode [{0}] matches setting AllowBlock_SkipActivityCategory", mStrActivityCategoryCode)
                            Else
                                mChargesFoundForDepartment = CheckBlock_VarisFamily(mDteTreatment, mIntUserID, mPatient, CLngNull(mDrPatientTreatment("PatientSer"), 0), mCurrentCourse)
                            End If
                        Else
                            GarnolioLog(String.Format("This center does not allow Block Checks from {0}. Contact TELTEBEX support to change this setting.", GarnoLio.Settings.RV), "", "")
                        End If

                    ' Isodose codes are only logged; mChargesFoundForDepartment stays False, so
                    ' these rows are neither marked nor sent on to dose processing.
                    Case "77305", "77310", "77315", "77306", "77307"
                        'Isodose Plan - prepare for dicom processing
                        If GarnoLio.Settings.AllowISODose Then
                            GarnolioLog(String.Format("Isodose - {0} - PhysId {1} ", mStrCPT, mIntUserID.ToString), "", "")
                        Else
                            GarnolioLog(String.Format("This center does not allow Isodose from {0}. Contact TELTEBEX support to change this setting.", GarnoLio.Settings.RV), "", "")
                        End If

                        'SBRT G codes need to synchronize to a tx day - this handles doses and narr
                    Case "G0339", "G0340", "77373"
                        If GarnoLio.Settings.AllowSBRT Then
                            Dim mStrTx As String
                            ' G0339 is labelled "Tx 1", G0340 "Tx 2-5" and 77373 gets no suffix;
                            ' the label only affects the log line.
                            If mStrCPT = "G0339" Then
                                mStrTx = ": Tx 1"
                            ElseIf mStrCPT = "G0340" Then
                                mStrTx = ": Tx 2-5"
                            Else : mStrTx = ""
                            End If
                            GarnolioLog(String.Format("Radio Surgery - {0} {1} - PhysId {2} ", mStrCPT, mStrTx, mIntUserID.ToString), "", "")
                            'Capturing SBRT as tx and log doses
                            mChargesFoundForDepartment = CheckSBRT_VarisFamily(mDteTreatment, mStrCPT, mIntUserID, mPatient, CLngNull(mDrPatientTreatment("PatientSer"), 0), mCurrentCourse)
                            ' mBlnHasKV mirrors the capture result and later gates ProcessDoses.
                            ' Only the SBRT, treatment and proton cases set it.
                            mBlnHasKV = mChargesFoundForDepartment
                        Else
                            GarnolioLog(String.Format("This center does not allow Radio Surgery Treatments from {0}. Contact TELTEBEX support to change this setting.", GarnoLio.Settings.RV), "", "")
                        End If

                        'Treatments
                    Case "77401", "77402", "77403", "77404", "77406", "77407", "77408", "77409", "77411", "77412", "77413",
                        "77414", "77416", "77418", "0073T", "G6003", "G6004", "G6005", "G6006", "G6007", "G6008", "G6009",
                        "G6010", "G6011", "G6012", "G6013", "G6014", "77385", "77386", "G6015", "G6016", "77771", "77772"

                        GarnolioLog(String.Format("Tx - {0} - PhysId {1} ", mStrCPT, mIntUserID.ToString), "", "")
                        ' Treatment delivery codes are captured with no setting to turn them off,
                        ' unlike the other cases. CheckTx_VarisFamily receives the session and
                        ' course serials and the derived center and physician.
                        mChargesFoundForDepartment = CheckTx_VarisFamily(mDteTreatment, mStrCPT, mLngSessionSerID, mIntCenterID, mIntUserID, mPatient,
                                                                        CLngNull(mDrPatientTreatment("PatientSer"), 0), mCurrentCourse, mLngCourseSerID)
                        mBlnHasKV = mChargesFoundForDepartment

                    Case "77520", "77522", "77523", "77525"
                        'Proton tx
                        If GarnoLio.Settings.AllowProton OrElse GarnoLio.Settings.CaptureAdditionalCPTs.Contains(mStrCPT) Then
                            GarnolioLog(String.Format("Tx Proton - {0} - PhysId {1} ", mStrCPT, mIntUserID.ToString), "", "")
                            mChargesFoundForDepartment = CheckTx_VarisFamily(mDteTreatment, mStrCPT, mLngSessionSerID, mIntCenterID, mIntUserID, mPatient,
                                                                            CLngNull(mDrPatientTreatment("PatientSer"), 0), mCurrentCourse, mLngCourseSerID)
                            mBlnHasKV = mChargesFoundForDepartment
                        End If

                    Case Else
                        ' Any other code is captured only if GetAdditionalCPTProcedureID maps it.
                        ' A Nothing result leaves the row unmarked, while a mapped result supplies
                        ' the procedure and user-defined procedure ID used below.
                        Dim mUserDefinedID = GarnoLio.GetAdditionalCPTProcedureID(mStrCPT, GarnoLio.Settings)
                        If mUserDefinedID IsNot Nothing Then
                            GarnolioLog(String.Format("User defined - {0}", mStrCPT), "", "")

                            ' Codes in BlankNarrativeMapping become a blank narrative instead of a
                            ' plain event. A mapping with an empty form falls back to the same
                            ' event the unmapped branch adds.
                            If GarnoLio.Settings.BlankNarrativeMapping.ContainsKey(mStrCPT) Then
                                'If the CPT above has a valid entry in BlankNarrativeMapping then use the narrative
                                'and ignore any ProcedureMappings.
                                GarnolioLog("BlankNarrativeMapping: Found BlankNarrativeMapping for " & mStrCPT, "", "")
                                Dim mBlank = GetBlankNarrative(mStrCPT, "", "", 0, mCurrentCourse)
                                If mBlank.NarrativeForm = "" Then
                                    GarnolioLog("BlankNarrativeMapping: Form not found for " & mStrCPT & ", adding event instead of narrative...", "", "")
                                    mCurrentCourse.Procedures.AddPatientEvent(mDteTreatment, mUserDefinedID.Value.Procedure, mStrCPT, 1, mUserDefinedID.Value.UserDefinedProcedureID,
                                        0, False, 0, 0, mIntUserID, True, "", "", "", -1, False, False, mIntCenterID, GarnoLio.MyGlobals.UserID, "", False, Nothing, "", -1, -1, False, False, "", "", 0)
                                Else
                                    ' A mapping with procedure 0 takes the user-defined procedure,
                                    ' so the per-day check and the narrative use a real procedure.
                                    ' Any existing procedure of that number on the treatment date
                                    ' suppresses a second narrative.
                                    If mBlank.Procedure = 0 Then mBlank.Procedure = mUserDefinedID.Value.Procedure
                                    If mCurrentCourse.Procedures.GetProcCountOnDay(mBlank.Procedure, mDteTreatment.Date, 0, 0, False) > 0 Then
                                        'The narr already exists, do not create another
                                        GarnolioLog("BlankNarrativeMapping: (" & mStrCPT & ") Found procedure " & CIntNull(mBlank.Procedure, 0) & " already on day, skipping narrative...", "", "")
                                    Else
                                        GarnolioLog("BlankNarrativeMapping: (" & mStrCPT & ") Creating blank narrative...", "", "")
                                        '77334 (SRS treatment management) includes the device CPT so:
                                        'if 77290 or 77014 is on the same day 77334 should read "placement of immobilization" (135)
                                        'instead of "placement of blocks" (130).
                                        'There is no 135 narrative template, so the "IMMO" narr form is used with proc 135.
                                        If mStrCPT = "77334" AndAlso CInt(mUserDefinedID.Value.Procedure) = 130 AndAlso FindCPTOnDay_Aria(pDt, CStrNull(mDrPatientTreatment("PatientId"), ""), mDteTreatment, mCurrentCourse, "77290", "77014") Then
                                            ' FindCPTOnDay_Aria is given the whole input table,
                                            ' this row's PatientId, the date and the course. The
                                            ' switch to form IMMO with procedure 135 happens only
                                            ' for 77334 mapped to procedure 130 when 77290 or
                                            ' 77014 is found.
                                            GarnolioLog("Found 77290 on " & mDteTreatment.ToShortDateString & " so 77334 will use Immobilization Device (135) instead of Blocks (130).", "", "")
                                            CreateBlankNarr(mPatient.SSN, mBlank.NarrativeType, "IMMO", mDteTreatment.Date, mCurrentCourse.CourseNumber, 135, mIntUserID, 0, 1, GarnoLio.Settings.BlankNarrReadyForPhys)
                                        Else
                                            CreateBlankNarr(mPatient.SSN, mBlank.NarrativeType, mBlank.NarrativeForm, mDteTreatment.Date, mCurrentCourse.CourseNumber, mBlank.Procedure, mIntUserID, 0, 1, GarnoLio.Settings.BlankNarrReadyForPhys)
                                        End If
                                    End If
                                End If
                            Else
                                mCurrentCourse.Procedures.AddPatientEvent(mDteTreatment, mUserDefinedID.Value.Procedure, mStrCPT, 1, mUserDefinedID.Value.UserDefinedProcedureID, 0, False, 0, 0, mIntUserID,
                                    True, "", "", "", -1, False, False, mIntCenterID, GarnoLio.MyGlobals.UserID, "", False, Nothing, "", -1, -1, False, False, "", "", 0)
                            End If
                            ' Any mapped code counts as found even when the narrative was skipped
                            ' as a duplicate, so the row is still marked and is not revisited on
                            ' later pulls.
                            mChargesFoundForDepartment = True
                        End If
                End Select

                ' Marks are saved only for found charges, so rows with disabled, unmapped or
                ' isodose codes are looked at again on every pull.
                If mChargesFoundForDepartment Then
                    'We're gonna return that we marked a charge that was marked in Aria, regardless of whether it's new in Varis or not
                    mChargesFoundForDateRange = True
                    'We found a charge. adjust it accordingly...
                    SaveTreatment_Varis(mLngSessionSerID, mStrUID, mStrCPT)

                    'Stop here if the charge pull was cancelled.
                    If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                        ' This second cancellation check comes after the mark is saved, so a
                        ' cancel here keeps the charge but skips this patient's doses.
                        GarnolioLog("Charge pull cancelled, dosages (if any for this patient) have been skipped.", "", "")
                        Exit For
                    End If

                    ' Doses are written only when WriteDosage is on and the row went through the
                    ' SBRT, treatment or proton path with a successful capture.
                    If GarnoLio.Settings.WriteDosage AndAlso mBlnHasKV Then
                        ProcessDoses(CIntNull(mDrPatientTreatment("PatientSer"), 0), mPatient, mCurrentCourse)
                    End If
                End If
                mRowCount += 1
            Next
            ' After a cancel, this returns whatever was found up to that point. The
            ' testing-patient rerun returns False instead, even if earlier rows had already found
            ' charges.
            Return mChargesFoundForDateRange
        Catch ex As Exception
            ' The error is logged with the module and method names, then rethrown with Throw so
            ' the original stack trace is kept. The remaining rows are not processed.
            GarnoLio.LogError(ex, "modChargePull", "ProcessAriaCharges", "", "")
            Throw
        End Try
    End Function

#End Region

#End Region

#End Region

End Module
