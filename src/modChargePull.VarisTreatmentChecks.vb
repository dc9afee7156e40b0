' Decides, for treatment sessions read from the RV system, whether to post a charge or create a
' blank narrative on a patient's course, and then records inpatient status. Each
' Check…_VarisFamily function takes a session start date, staff key, patient and course. It picks
' its path from the configured narrative billing method and posts either through AddPatientEvent
' or TreatDay, then calls CheckAndMarkInpatient_VarisFamily. It returns True on success, or logs
' the exception and returns False. GetBlankNarrative supplies the narrative type, form and
' procedure for a CPT, and CheckTx_VarisFamily hands successful daily or BID treatments to
' CheckElectrons, which queries the RV database and calls ProcessElectrons. SaveTreatment_Varis
' and GetSessionStartTime_VarisFamily write capture rows and read session start times, the latter
' from dctSessions in test mode.
Imports onco.data
Imports onco.business
Imports onco.presentation
Imports onco.data.components
Imports onco.business.Narratives

Partial Module modChargePull
    ''' <summary>
    ''' Test-mode source of session start times, keyed by session serial;
    ''' GetSessionStartTime_VarisFamily reads only this when Settings.TestingVarisFamily is set, and
    ''' a missing key throws inside that function's Try, so the caller receives the 1/1/1900
    ''' fallback.
    ''' </summary>
    Private dctSessions As Generic.Dictionary(Of Int64, DateTime)

#Region "DECLARATIONS"

    ' Sessions

#End Region

#Region "Varis Family"

    ''' <summary>
    ''' Writes one row per call into tblVaris_Capture_CPT on the LPConnect database; failures are
    ''' logged and swallowed, so callers cannot tell whether the row was stored.
    ''' </summary>
    Private Sub SaveTreatment_Varis(pSessionSer As Long, pUID As String, pCPT As String)
        Try
            ' A session serial of 0 or below and an empty UID are written as SQL NULL; embedded
            ' single quotes in the UID and CPT are doubled so each stays inside its literal, e.g.
            ' UID a'b becomes 'a''b'. The CPT is always quoted, and dteSysLog takes the database
            ' server's clock through GetDate().
            Dim sSQL As String = String.Format("INSERT INTO tblVaris_Capture_CPT (lngSessionSer, strUID, strCPT, dteSysLog) VALUES ({0}, {1}, '{2}', GetDate())",
                IIf(pSessionSer > 0, pSessionSer, "NULL").ToString,
                IIf(pUID <> "", "'" & Replace(pUID, "'", "''") & "'", "NULL").ToString,
                Replace(pCPT, "'", "''"))

            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.LPConnect, sSQL, clsDataAccess.SQLExecutionType.NonQuery, -1, True, False)
        Catch ex As Exception
            LogError(ex, "modChargePull", "SaveTreatment_V", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the actual start date of the scheduled activity behind a session; 1/1/1900 stands
    ''' for "unknown" when no row comes back, the value is null, or any exception occurs, so callers
    ''' see that date rather than Date.MinValue.
    ''' </summary>
    Private Function GetSessionStartTime_VarisFamily(pSessionSer As Long) As Date
        Try
            ' In test mode the database is never queried.
            If Settings.TestingVarisFamily Then Return dctSessions(pSessionSer)

            ' Joins ActivitySession to ScheduledActivity and ActivityInstance by their serials; if
            ' several rows match, only the first is used.
            Dim sSQL As String = String.Format("SELECT sa.ActualStartDate FROM ActivitySession asn JOIN ScheduledActivity sa ON sa.ScheduledActivitySer=asn.ScheduledActivitySer JOIN ActivityInstance ai ON ai.ActivityInstanceSer=sa.ActivityInstanceSer WHERE SessionSer={0}", pSessionSer)
            Dim dte As Date = #1/1/1900#
            Using dt As DataTable = GetRVDT(sSQL, Settings, 0, 120, False)
                ' A null ActualStartDate maps to the same 1/1/1900 fallback through CDateNull's
                ' default.
                If dt.Rows.Count > 0 Then dte = clsSharedMethod.CDateNull(dt.Rows(0)("ActualStartDate"), #1/1/1900#)
            End Using
            Return dte
        Catch ex As Exception
            LogError(ex, "modChargePull", "ReadSessionStartTime_VarisFamily", "", "")
            Return #1/1/1900#
        End Try
    End Function

    ''' <summary>
    ''' Posts the port charge (CPT 77417, procedure Ports) or a blank PORT narrative for a session,
    ''' depending on the billing method configured for the PORT/PORT narrative.
    ''' </summary>
    Private Function CheckPort_VarisFamily(pSessionStartDate As Date, pOCStaffKey As Long, pPat As clsPatient, pPatSer As Long, pCourse As clsCourse) As Boolean
        Try
            ' A zero staff key falls back to the course's physician, so both the narrative and the
            ' charge are attributed to that physician.
            If pOCStaffKey = 0 Then pOCStaffKey = pCourse.PhysicianID
            ' Three outcomes: UseInsteadOfCharge creates only the narrative; UsedAndDidNotCharged
            ' creates only the narrative for staff in the PreferNarrativePORT override and charges
            ' everyone else; every other method charges.
            Select Case Narratives.NarrMethods.GetNarrBillMethod("PORT", "PORT")
                Case eNarrBillMethod.UseInsteadOfCharge
                    NarrMethods.CreateBlankNarr(pPat.SSN, "PORT", "PORT", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.Ports, pOCStaffKey, 0, clsSpecialty.eSpecialtyFlag.Oncology, Settings.BlankNarrReadyForPhys)
                Case eNarrBillMethod.UsedAndDidNotCharged
                    ' The override is tested against the staff key's text form; Exit Select skips
                    ' the charge below, so a listed physician gets the narrative without a 77417
                    ' charge.
                    If Settings.NarrativeOverride("PreferNarrativePORT").Contains(pOCStaffKey.ToString) Then
                        NarrMethods.CreateBlankNarr(pPat.SSN, "PORT", "PORT", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.Ports, pOCStaffKey, 0, clsSpecialty.eSpecialtyFlag.Oncology, Settings.BlankNarrReadyForPhys)
                        Exit Select
                    End If
                    ' Unlike the block and stereotactic checks, this call passes MyGlobals.UserID
                    ' in the argument where those pass -1, and converts the staff key with
                    ' CIntNull, defaulting to 0.
                    pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.Ports, "77417", 1, 0, clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, 0, clsSharedMethod.CIntNull(pOCStaffKey, 0), True, "", "", "", -1, False, False, pCourse.CenterID, MyGlobals.UserID, "", False, Nothing, "", -1, -1, False, False, "", "", 0)
                Case Else ' Charge
                    pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.Ports, "77417", 1, 0, clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, 0, clsSharedMethod.CIntNull(pOCStaffKey, 0), True, "", "", "", -1, False, False, pCourse.CenterID, MyGlobals.UserID, "", False, Nothing, "", -1, -1, False, False, "", "", 0)
            End Select
            ' Runs after every outcome of the Select, narrative-only ones included; only an
            ' earlier exception skips it.
            CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)
            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckPort_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves which blank narrative type, form and procedure belong to a CPT: a
    ''' Settings.BlankNarrativeMapping entry wins outright, otherwise the caller's defaults are
    ''' used. Example: "77280" with defaults SIM, BLK, Blocks and no 77280 mapping returns
    ''' SIM/BLK/Blocks; with a mapping, the mapped values are returned even where they are empty.
    ''' </summary>
    Private Function GetBlankNarrative(pstrCPT As String,
                                       Optional pstrDefaultNarrative As String = "",
                                       Optional pstrDefaultForm As String = "",
                                       Optional peDefaultProcedure As clsProcedures.eProcedureLookupID = 0,
                                       Optional poCourse As clsCourse = Nothing) As clsSettings.strctBlankNarrativeForm
        Dim strctBlankNarrative As clsSettings.strctBlankNarrativeForm
        Dim oNarrOpts As clsNarrOptions.clsNarrOptionsView
        Dim strFilter As String
        Dim drows() As DataRow
        Dim lngNarrTypeId As Integer
        If Settings.BlankNarrativeMapping.ContainsKey(pstrCPT) Then
            strctBlankNarrative = Settings.BlankNarrativeMapping.Item(pstrCPT)
        Else
            strctBlankNarrative.NarrativeType = pstrDefaultNarrative
            strctBlankNarrative.NarrativeForm = pstrDefaultForm
            strctBlankNarrative.Procedure = peDefaultProcedure
        End If

        'PT2044 added FormDiagMapping for mapping of blank narr form to followup dxcodes
        If strctBlankNarrative.NarrativeType <> "" AndAlso strctBlankNarrative.NarrativeForm = "" AndAlso poCourse IsNot Nothing Then
            ' An unknown narrative type yields id 0 through CIntNull's default.
            lngNarrTypeId = clsSharedMethod.CIntNull(clsOncomaint.clsOncomaint.tblNarr_Type_GetValue(strctBlankNarrative.NarrativeType, "lngNarrTypeID"), 0)
            oNarrOpts = clsNarrOptions.GetOptions(lngNarrTypeId)
            'VP-619/VP-615 Verify that Include form in fu codes picks up values from the table tblNarr_FormDiagMapping
            If oNarrOpts.FormDxMapping Then
                strFilter = String.Format("strNarrType = '{0}' AND strDiagnosis = '{1}' AND blnActive = 1",
                 strctBlankNarrative.NarrativeType, poCourse.FollowUpCode)
                ' Filters the cached form-diagnosis table for active rows matching the narrative
                ' type and the course's follow-up code.
                drows = clsOncomaint.clsOncomaint.tblNarr_FormDiagnosis.Select(strFilter)
                ' Only an unambiguous match is applied; zero or several matching rows leave the
                ' form empty.
                If drows.Length = 1 Then
                    strctBlankNarrative.NarrativeForm = clsSharedMethod.CStrNull(drows(0).Item("strNarrForm"), "")
                End If
            End If
        End If

        Return strctBlankNarrative
    End Function

    ''' <summary>
    ''' Posts the block charge (CPT 77280) or a blank block narrative for a session; type, form and
    ''' procedure come from GetBlankNarrative with SIM/BLK/Blocks as defaults, and the same
    ''' procedure is used on the charge.
    ''' </summary>
    Private Function CheckBlock_VarisFamily(pSessionStartDate As Date, pOCStaffKey As Long, pPat As clsPatient, pPatSer As Long, pCourse As clsCourse) As Boolean
        Try
            If pOCStaffKey = 0 Then pOCStaffKey = pCourse.PhysicianID
            Dim tstrctNarrativeInfo As clsSettings.strctBlankNarrativeForm = GetBlankNarrative("77280", "SIM", "BLK", clsProcedures.eProcedureLookupID.Blocks, Nothing)
            ' The billing method comes from the Blocks mapping rather than from a narrative
            ' type/form pair as in the port check.
            Select Case Narratives.NarrMethods.GetNarrBillMethod(eNarrBillMapping.Blocks, "", "Cancel")
                Case eNarrBillMethod.UseInsteadOfCharge ' Use INSTEAD of Charge
                    NarrMethods.CreateBlankNarr(pPat.SSN, tstrctNarrativeInfo.NarrativeType, tstrctNarrativeInfo.NarrativeForm, pSessionStartDate, pCourse.CourseNumber, tstrctNarrativeInfo.Procedure, pOCStaffKey, 0, clsSpecialty.eSpecialtyFlag.Oncology, Settings.BlankNarrReadyForPhys)
                Case eNarrBillMethod.UsedAndDidNotCharged ' Use and DIDN'T Charge
                    ' Besides the PreferNarrativeSIM staff override, any BlankNarrativeMapping
                    ' entry for 77280 also turns this path into narrative-only.
                    If Settings.NarrativeOverride("PreferNarrativeSIM").Contains(pOCStaffKey.ToString) OrElse Settings.BlankNarrativeMapping.ContainsKey("77280") Then
                        NarrMethods.CreateBlankNarr(pPat.SSN, tstrctNarrativeInfo.NarrativeType, tstrctNarrativeInfo.NarrativeForm, pSessionStartDate, pCourse.CourseNumber, tstrctNarrativeInfo.Procedure, pOCStaffKey, 0, clsSpecialty.eSpecialtyFlag.Oncology, Settings.BlankNarrReadyForPhys)
                        Exit Select
                    End If
                    ' Charged with the raw staff key and -1 in the argument where the port check
                    ' passes MyGlobals.UserID.
                    pCourse.Procedures.AddPatientEvent(pSessionStartDate, tstrctNarrativeInfo.Procedure, "77280", 1, 0, clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "", -1, -1, False, False, "", "", 0)
                Case Else ' Charge
                    pCourse.Procedures.AddPatientEvent(pSessionStartDate, tstrctNarrativeInfo.Procedure, "77280", 1, 0, clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "", -1, -1, False, False, "", "", 0)
            End Select
            CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)
            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckBlock_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the block check for CPT G0339, with STEO/SCNS/Radiosurgery defaults, the
    ''' Stereotactic billing mapping and the PreferNarrativeSBRT override.
    ''' </summary>
    Private Function CheckStereotactic_VarisFamily(pSessionStartDate As Date, pOCStaffKey As Long, pPat As clsPatient, pPatSer As Long, pCourse As clsCourse) As Boolean
        Try
            If pOCStaffKey = 0 Then pOCStaffKey = pCourse.PhysicianID
            Dim tstrctNarrativeInfo As clsSettings.strctBlankNarrativeForm = GetBlankNarrative("G0339", "STEO", "SCNS", clsProcedures.eProcedureLookupID.Radiosurgery, Nothing)
            Select Case Narratives.NarrMethods.GetNarrBillMethod(eNarrBillMapping.Stereotactic, "", "Cancel")
                Case eNarrBillMethod.UseInsteadOfCharge
                    NarrMethods.CreateBlankNarr(pPat.SSN, tstrctNarrativeInfo.NarrativeType, tstrctNarrativeInfo.NarrativeForm, pSessionStartDate, pCourse.CourseNumber, tstrctNarrativeInfo.Procedure, pOCStaffKey, 0, clsSpecialty.eSpecialtyFlag.Oncology, Settings.BlankNarrReadyForPhys)
                Case eNarrBillMethod.UsedAndDidNotCharged
                    ' A BlankNarrativeMapping entry for G0339 forces the narrative here just as a
                    ' listed staff key does.
                    If Settings.NarrativeOverride("PreferNarrativeSBRT").Contains(pOCStaffKey.ToString) OrElse Settings.BlankNarrativeMapping.ContainsKey("G0339") Then
                        NarrMethods.CreateBlankNarr(pPat.SSN, tstrctNarrativeInfo.NarrativeType, tstrctNarrativeInfo.NarrativeForm, pSessionStartDate, pCourse.CourseNumber, tstrctNarrativeInfo.Procedure, pOCStaffKey, 0, clsSpecialty.eSpecialtyFlag.Oncology, Settings.BlankNarrReadyForPhys)
                        Exit Select
                    End If
                    pCourse.Procedures.AddPatientEvent(pSessionStartDate, tstrctNarrativeInfo.Procedure, "G0339", 1, 0, clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "", -1, -1, False, False, "", "", 0)
                Case Else ' Charge
                    pCourse.Procedures.AddPatientEvent(pSessionStartDate, tstrctNarrativeInfo.Procedure, "G0339", 1, 0, clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, 0, pOCStaffKey, True, "", "", "", -1, False, False, pCourse.CenterID, -1, "", False, Nothing, "", -1, -1, False, False, "", "", 0)
            End Select
            CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)
            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckStereotactic_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles an SBRT session: the charge goes through TreatDay with the session's modality
    ''' instead of AddPatientEvent, and the Stereotactic billing mapping decides between narrative
    ''' and charge.
    ''' </summary>
    Private Function CheckSBRT_VarisFamily(pSessionStartDate As Date, pstrCPT As String, pOCStaffKey As Long, pPat As clsPatient, pPatSer As Long, pCourse As clsCourse) As Boolean
        Try
            If pOCStaffKey = 0 Then pOCStaffKey = pCourse.PhysicianID
            ' The setting replaces whatever CPT the caller passed, and the substituted code is
            ' what the modality lookup, narrative mapping and TreatDay all receive.
            If Settings.SBRTUseG0340 Then pstrCPT = "G0340"
            ' Modality is looked up against the current system time, not the session date.
            Dim eMod As clsCourse.eModality = GetCurrentModality(pPat, clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.DateAndTime), pstrCPT, pCourse)
            Dim nStaffKey As Integer
            ' Because a zero key was already replaced with the course physician, the staging
            ' physician is used only when that physician id is also 0 or the key is negative; a
            ' key above Integer.MaxValue makes CType throw, which is logged and returns False.
            If pOCStaffKey > 0 Then
                nStaffKey = CType(pOCStaffKey, Integer)
            Else
                nStaffKey = pCourse.StagingPhysician
            End If
            ' Defaults are STEO/SBRT/SBRT, and the lookup uses the possibly substituted CPT, so a
            ' G0340 mapping applies when SBRTUseG0340 is on.
            Dim tstrctNarrativeInfo As clsSettings.strctBlankNarrativeForm = GetBlankNarrative(pstrCPT, "STEO", "SBRT", clsProcedures.eProcedureLookupID.SBRT, Nothing)
            Select Case Narratives.NarrMethods.GetNarrBillMethod(eNarrBillMapping.Stereotactic, "", "Cancel")
                Case eNarrBillMethod.UseInsteadOfCharge
                    NarrMethods.CreateBlankNarr(pPat.SSN, tstrctNarrativeInfo.NarrativeType, tstrctNarrativeInfo.NarrativeForm, pSessionStartDate, pCourse.CourseNumber, tstrctNarrativeInfo.Procedure, pOCStaffKey, 0, clsSpecialty.eSpecialtyFlag.Oncology, Settings.BlankNarrReadyForPhys)
                Case eNarrBillMethod.UsedAndDidNotCharged
                    ' Unlike the stereotactic check, a BlankNarrativeMapping entry alone does not
                    ' force the narrative here; only the PreferNarrativeSBRT override does.
                    If Settings.NarrativeOverride("PreferNarrativeSBRT").Contains(pOCStaffKey.ToString) Then
                        NarrMethods.CreateBlankNarr(pPat.SSN, tstrctNarrativeInfo.NarrativeType, tstrctNarrativeInfo.NarrativeForm, pSessionStartDate, pCourse.CourseNumber, tstrctNarrativeInfo.Procedure, pOCStaffKey, 0, clsSpecialty.eSpecialtyFlag.Oncology, Settings.BlankNarrReadyForPhys)
                        Exit Select
                    End If
                    ' Only the date part of the session start is passed, so the time of day does
                    ' not change which treatment day is charged.
                    pCourse.Procedures.TreatDay(pSessionStartDate.Date, eMod, False, False, False, nStaffKey, pstrCPT, False, Settings.UseWPNSigner, False)
                Case Else ' Charge
                    pCourse.Procedures.TreatDay(pSessionStartDate.Date, eMod, False, False, False, nStaffKey, pstrCPT, False, Settings.UseWPNSigner, False)
            End Select
            CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)
            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckSBRT_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Charges a daily treatment for a session, or a second (BID) treatment when one is already
    ''' completed that day, then checks for electron use. It returns False without charging when the
    ''' day already has a BID, or when a treatment exists and ExportEcart is off; otherwise it
    ''' returns TreatDay's result.
    ''' </summary>
    Private Function CheckTx_VarisFamily(ByVal pSessionStartDate As Date,
                                          ByVal pCPT As String,
                                          ByVal pSessionSer As Long,
                                          ByVal pTreatingCenter As Long,
                                          ByVal pOCStaffKey As Integer,
                                          ByVal pPat As clsPatient,
                                          ByVal pPatSer As Long,
                                          ByVal pCourse As clsCourse,
                                          Optional pCourseSer As Long = 0) As Boolean

        Dim blnMet As Boolean
        Try
            clsSharedMethod.GarnolioLog("CheckTx", "", "")

            Dim IsModulatedTxTechnique As Boolean = IsIMRT(pCPT)

            Dim blnForceTxBID As Boolean
            Select Case pCPT
                Case "77520", "77522", "77523", "77525" 'doseway
                    blnForceTxBID = True
            End Select


            Dim blnAllowEcart As Boolean = Settings.ExportEcart(False)
            Dim blnAllowElectrons As Boolean = Settings.AllowElectron(False)
            Dim blnTx As Boolean = False
            Dim blnIsOk As Boolean = True 'VP-100: if bid validation fails we need to return false on the daily tx offset.
            Dim dteSessionDate As Date = Date.MinValue
            ' Nothing for an Integer is 0; the branch below always overwrites it.
            Dim nStaffKey As Integer = Nothing
            Dim eMod As clsCourse.eModality = GetCurrentModality(pPat, clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.DateAndTime), pCPT, pCourse)
            ' There is no course-physician fallback here, unlike the other checks: a zero or
            ' negative key goes straight to the course's staging physician.
            If pOCStaffKey > 0 Then
                nStaffKey = pOCStaffKey
            Else
                nStaffKey = pCourse.StagingPhysician
            End If

            clsSharedMethod.GarnolioLog("lngUserID " + nStaffKey.ToString, "", "")

            'Verify if bid has happened already.
            If pCourse.Procedures.IsTreatmentBID(pSessionStartDate.Date) Then
                clsSharedMethod.GarnolioLog(String.Format("Patient has already reached BID: ID={0},RVIDKey={1},CPT={2},Date={3}", pPat.PrimaryID, pPatSer, pCPT, pSessionStartDate), "", "")
                ' Returning here skips the electron check and CheckAndMarkInpatient_VarisFamily.
                Return False
            End If

            ' A completed treatment on the same date makes this a second session; it is processed
            ' only when ExportEcart allows it.
            If pCourse.Procedures.IsTreatmentCompleted(pSessionStartDate.Date) Then
                If blnAllowEcart Then
                    ' With ValidateBID off, the second session is flagged as BID without comparing
                    ' modalities.
                    If Not Settings.ValidateBID Then
                        blnMet = True
                    Else
                        clsSharedMethod.GarnolioLog("Validating BID...", "", "")
                        ' Finds completed treatment rows for the session's date by matching
                        ' dteService against the short-date text, limited to procedure ids in the
                        ' treatment list.
                        Dim drTreatments() As DataRow = pCourse.Procedures.DataTable_ProcedureLog.Select("dteService = '" & pSessionStartDate.ToShortDateString & "' AND blnCompleted = 1 AND lngProcedureID IN (" & clsOncomaint.clsOncomaint.tblProcedureLookup_TreatmentProcIDsString & ")")
                        If drTreatments.Length > 0 Then
                            ' Only the first completed treatment and its first billing row take
                            ' part in the comparison.
                            Dim lngBillID As Integer = clsSharedMethod.CIntNull(drTreatments(0)("lngBillID"), 0)
                            Dim drBillCodes() As DataRow = pCourse.Procedures.DataTable_BillingLog.Select("lngBillingLogID = " & lngBillID)
                            If drBillCodes.Length > 0 Then
                                Dim strCpt As String = Left(clsSharedMethod.CStrNull(drBillCodes(0)("strCPT"), ""), 5)
                                ' Compares modalities of the first five characters of the billed
                                ' CPT and the incoming CPT, e.g. a billed "77385TC" is compared as
                                ' "77385". If they differ, blnMet stays False and the session is
                                ' still charged through TreatDay, just without the BID flag.
                                If ParseModalityForGarnolio(strCpt, pPat, pCourse) = ParseModalityForGarnolio(pCPT, pPat, pCourse) Then
                                    ' Yes, we have a BID patient.
                                    blnMet = True
                                    clsSharedMethod.GarnolioLog("Validating BID...TRUE", "", "")
                                End If
                            End If
                        End If
                        If Not blnMet Then clsSharedMethod.GarnolioLog("Validating BID...FALSE", "", "")
                    End If
                    clsSharedMethod.GarnolioLog("Process BID treatment for " + pSessionStartDate.ToShortDateString, "", "")
                    clsSharedMethod.GarnolioLog(String.Format("Patient already has TX (BID marked): ID={0},RVIDKey={1},CPT={2},Date={3}", pPat.PrimaryID, pPatSer, pCPT, pSessionStartDate), "", "")
                    ' blnMet is the fifth TreatDay argument, and TreatDay's result becomes this
                    ' function's return value.
                    blnIsOk = pCourse.Procedures.TreatDay(pSessionStartDate.Date, eMod, False, False, blnMet, nStaffKey, pCPT, False, Settings.UseWPNSigner, False)
                Else
                    clsSharedMethod.GarnolioLog(String.Format("Patient already has TX (BID ignored): ID={0},RVIDKey={1},CPT={2},Date={3}", pPat.PrimaryID, pPatSer, pCPT, pSessionStartDate), "", "")
                    ' Returns before the electron check and the inpatient check.
                    Return False
                End If
            Else
                clsSharedMethod.GarnolioLog("Process daily treatment for " + pSessionStartDate.ToShortDateString, "", "")
                ' The first session of the day is charged with the BID flag off.
                blnIsOk = pCourse.Procedures.TreatDay(pSessionStartDate.Date, eMod, False, False, False, nStaffKey, pCPT, False, Settings.UseWPNSigner, False)
            End If

            ' Electrons are checked only when the treatment charge succeeded.
            If blnIsOk Then
                If blnAllowElectrons Then
                    ' The ToShortDateString round trip strips the time part. For VarisVV9 the
                    ' course serial identifies the records to search; for other systems the
                    ' session serial does.
                    CheckElectrons(pPat,
                                   clsSharedMethod.CDateNull(pSessionStartDate.ToShortDateString, #1/1/1900#),
                                   IIf(Settings.RVSystem = clsDataAccess.enumDatabaseRef.VarisVV9, pCourseSer, pSessionSer),
                                   pCourse
                                   )
                Else
                    clsSharedMethod.GarnolioLog("The client does not allow processing electrons from the RV system.", "", "")
                End If
            End If

            ' Runs whether or not TreatDay succeeded.
            CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)

            Return blnIsOk
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckTx_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queries the RV database for the energy modes used and calls ProcessElectrons once if any
    ''' mode text contains an uppercase "E"; errors are logged and not rethrown.
    ''' </summary>
    Private Sub CheckElectrons(pPat As clsPatient, ByVal pDate As Date, pIdentifyingSer As Long, pCourse As clsCourse)
        Try
            Dim blnElectrons As Boolean = False
            clsSharedMethod.GarnolioLog(String.Format("Checking For Electrons associated with the session [{0}].", pIdentifyingSer), "", "")

            ' Find electron use in the session
            Dim sSQL As String = ""

            ' Each listed system gets its own query returning an EnergyMode column; for any other
            ' system sSQL stays empty.
            Select Case Settings.RVSystem
                Case clsDataAccess.enumDatabaseRef.VARIAN
                    ' Builds each mode's text from its energy and radiation type, over the
                    ' distinct energy modes used by the session's treatment fields.
                    sSQL = String.Format("SELECT (STR(Energy) + RadiationType) AS EnergyMode " & vbCrLf &
                    "FROM   EnergyMode " & vbCrLf &
                    "WHERE  EnergyModeSer IN (" & vbCrLf &
                    "SELECT DISTINCT EnergyModeSer FROM TreatmentFieldHstry AS T, Field F WHERE SessionSer = {0} AND T.RadiationSer=F.RadiationSer)", pIdentifyingSer)
                    clsSharedMethod.GarnolioLog(sSQL, "", "")

                ' The join table is SessionFractionation or SessionField depending on
                ' Settings.ElectronsUseSessionFractionation.
                Case clsDataAccess.enumDatabaseRef.MIM
                    'PT-999: MIM electron gets provided correctly now from electronmode table instead of ebeammode
                    sSQL = String.Format("SELECT RadiationType as EnergyMode FROM TreatmentFieldHstry t " &
                                   "JOIN Fractionation f ON f.FractionationSer=t.FractionationSer " &
                                   "JOIN {1} sf ON sf.FractionationSer=f.FractionationSer " &
                                   "WHERE sf.SessionSer={0} ", pIdentifyingSer, If(Settings.ElectronsUseSessionFractionation, "SessionFractionation", "SessionField"))
                    clsSharedMethod.GarnolioLog(sSQL, "", "")

                Case clsDataAccess.enumDatabaseRef.VarisVitalV11
                    sSQL = String.Format("SELECT DISTINCT EnergyMode FROM TreatmentFieldHstry WHERE SessionSer = {0}", pIdentifyingSer)
                    clsSharedMethod.GarnolioLog(sSQL, "", "")

                ' Here the query is by course rather than by session, so it searches the course's
                ' radiation history over a three-day window: the day before through the day after
                ' pDate, inclusive.
                Case clsDataAccess.enumDatabaseRef.VarisVV9
                    Dim strFrom As String = ""
                    Dim strTo As String = ""
                    strFrom = Format(DateAdd(DateInterval.Day, -1, pDate), "yyyy-MM-dd")
                    strTo = Format(DateAdd(DateInterval.Day, 1, pDate), "yyyy-MM-dd")

                    ' CONVERT style 121 cut to 10 characters leaves yyyy-MM-dd text, which
                    ' compares in date order against strFrom and strTo.
                    sSQL = String.Format("SELECT DISTINCT rh.RadiationType AS EnergyMode " & vbCrLf &
                           "FROM   vv_Radiation r " & vbCrLf &
                           "JOIN   vv_RadiationHstry rh ON rh.RadiationSer=r.RadiationSer " & vbCrLf &
                           "WHERE  r.CourseSer = {0} " & vbCrLf &
                           "AND    CONVERT(varchar(10),rh.HstryDateTime,121) >= '{1}' AND CONVERT(varchar(10),rh.HstryDateTime,121) <= '{2}' " & vbCrLf &
                           "", pIdentifyingSer, strFrom, strTo)
                    ShowSQL(sSQL)
            End Select

            'pt-90: RV-> LP 
            Using dt As DataTable = GetRVDT(sSQL, Settings, 0, 120, False)
                If Not IsNothing(dt) Then
                    ' The table is renamed to its row count as text, e.g. "3" for three rows.
                    dt.TableName = dt.Rows.Count.ToString
                End If

                For Each drRow As DataRow In dt.Rows
                    ' Contains is case-sensitive, so a lowercase "e" does not count; the first
                    ' match triggers processing and ends the loop, so electrons are charged at
                    ' most once per call.
                    If clsSharedMethod.CStrNull(drRow("EnergyMode"), "").Contains("E") Then
                        'phys (staging or treating) is irrelevant we mark the charge for the account.

                        ' Add the charges for electrons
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
    ''' Posts electron charges for a date on the course. With ElectronUseOnly only a daily use-only
    ''' event is added; otherwise, while the course has no Electrons_Start counted, a start is
    ''' posted, and after that a daily use-only event is added when the day has none.
    ''' </summary>
    Private Sub ProcessElectrons(pPat As clsPatient,
                                 ByVal pEventDate As Date,
                                 pCourse As clsCourse)
        Try
            Dim nDotphysStaff As Integer = 0

            ' Use-only events are added at most once per day by checking the day's count first.
            If Settings.ElectronUseOnly Then
                ' Charge the Use Only procedure daily. Validate against any other bill and validate date range
                If pCourse.Procedures.GetProcCountOnDay(clsProcedures.eProcedureLookupID.Electrons_Use_Only, pEventDate, 0, 0, False) = 0 Then
                    ' Add missing treatment date
                    clsSharedMethod.GarnolioLog("ElectronUseOnly: Mark daily electron use for patient: " + pPat.PrimaryID, "", "")
                    pCourse.Procedures.AddPatientEvent(pEventDate,
                                                            clsProcedures.eProcedureLookupID.Electrons_Use_Only, "", 1, 0,
                                                            clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, nDotphysStaff, pCourse.PhysicianID, True,
                                                            "", "", "", 1, False, False, 0, MyGlobals.UserID, pPat.PatientView.AccountNum,
                                                            False, Nothing, "", -1, -1, False, False, "", "", 0)
                End If
            ElseIf pCourse.Procedures.GetProcCount(clsProcedures.eProcedureLookupID.Electrons_Start, Date.MinValue, 0, 0, False) = 0 Then
                ' Electron Start for the episode (every time the charge disappears from the RV system/billing.
                clsSharedMethod.GarnolioLog("Start electron use for patient: " + pPat.PrimaryID, "", "")
                ' With ElectronStartNoNarrative the start is charged as CPT 77321 and no use-only
                ' event is added that day; otherwise a blank narrative is created and a use-only
                ' event is added without the per-day count check.
                If Settings.ElectronStartNoNarrative Then
                    pCourse.Procedures.AddPatientEvent(pEventDate,
                                                            clsProcedures.eProcedureLookupID.Electrons_Start, "77321", 1, 0,
                                                            clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, nDotphysStaff, pCourse.PhysicianID, True,
                                                            "", "", "", 1, False, False, 0, MyGlobals.UserID, pPat.PatientView.AccountNum,
                                                            False, Nothing, "", -1, -1, False, False, "", "", 0)
                Else
                    ' Type and form default to ELC/ELC unless a 77321 mapping exists.
                    Dim tstrctNarrativeInfo As clsSettings.strctBlankNarrativeForm = GetBlankNarrative("77321", "ELC", "ELC", clsProcedures.eProcedureLookupID.Electrons_Start, Nothing)
                    ' The narrative is attributed to the course physician rather than to a session
                    ' staff key.
                    nDotphysStaff = NarrMethods.CreateBlankNarr(pPat.SSN, tstrctNarrativeInfo.NarrativeType, tstrctNarrativeInfo.NarrativeForm, pEventDate, pCourse.CourseNumber, tstrctNarrativeInfo.Procedure, pCourse.PhysicianID, 0, clsSpecialty.eSpecialtyFlag.Oncology, Settings.BlankNarrReadyForPhys)
                    pCourse.Procedures.AddPatientEvent(pEventDate,
                                                            clsProcedures.eProcedureLookupID.Electrons_Use_Only, "", 1, 0,
                                                            clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, 0, pCourse.PhysicianID, True,
                                                            "", "", "", 1, False, False, 0, MyGlobals.UserID, pPat.PatientView.AccountNum,
                                                            False, Nothing, "", -1, -1, False, False, "", "", 0)
                End If
            Else
                ' Charge the Use Only procedure daily. Validate against any other bill and validate date range
                If pCourse.Procedures.GetProcCountOnDay(clsProcedures.eProcedureLookupID.Electrons_Use_Only, pEventDate, 0, 0, False) = 0 Then
                    ' Add missing treatment date
                    clsSharedMethod.GarnolioLog("Mark daily electron use for patient: " + pPat.PrimaryID, "", "")
                    ' Reached once a start exists, and follows the same once-per-day rule as the
                    ' ElectronUseOnly branch.
                    pCourse.Procedures.AddPatientEvent(pEventDate,
                                                            clsProcedures.eProcedureLookupID.Electrons_Use_Only, "", 1, 0,
                                                            clsProcedures.eCPTValidationLevel.ValidateOnClaimsUpload, False, 0, nDotphysStaff, pCourse.PhysicianID, True,
                                                            "", "", "", 1, False, False, 0, MyGlobals.UserID, pPat.PatientView.AccountNum,
                                                            False, Nothing, "", -1, -1, False, False, "", "", 0)
                End If
            End If

        Catch ex As Exception
            LogError(ex, "modChargePull", "ProcessElectrons")
        End Try
    End Sub

#End Region

End Module
