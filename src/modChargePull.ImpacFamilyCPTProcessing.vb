' Turns one CPT code pulled for a patient course into one of three things: a treatment entry, a
' port or block charge or narrative, or a generic billed procedure. ProcessCPTCode_ImpacFamily is
' the entry point. It normalizes quantities and resolves the treating staff key, then routes by
' code to CheckPort_ImpacFamily, CheckBlock_ImpacFamily, CheckTx_ImpacFamily or a
' GetAdditionalCPTProcedureID lookup. CheckTx_ImpacFamily settles inpatient status first, through
' IsInPatient_ImpacFamily and CheckAndMarkInpatient_ImpacFamily, and only then adds, skips or
' rejects the treatment day. DropCalendarItemOnly separately writes a completed procedure-log row
' for a calendar CPT without creating a bill. GarnoLio.Settings flags and Settings.RVSystem steer
' which path each call takes.
Imports onco.business
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.presentation

Partial Friend Module modChargePull
#Region "ProcessCPTCode Common"
    ''' <summary>
    ''' Processes a CPT code for the patient's course and either records the treatment or bills the procedure.
    ''' </summary>
    Private Sub ProcessCPTCode_ImpacFamily(ByVal pPat As clsPatient, _
                                           ByVal pCourse As clsCourse, _
                                           ByVal pCPT As String, _
                                           ByVal pChargeID As Integer, _
                                           ByVal pFractions As Integer, _
                                           ByVal pDate As Date, _
                                           ByVal pRVStaffKey As Integer, _
                                           ByVal pPatientRVKey As Integer, _
                                           ByVal pIsTx As Boolean, _
                                           Optional ByVal pQty As Integer = 1, _
                                           Optional ByVal pRVTXCount As Integer = 1, _
                                           Optional ByVal pblnInPatient As Boolean = False, _
                                           Optional ByRef pblnProcessDoses As Boolean = False)

        ' Exceptions here are logged and then rethrown, so the caller sees the failure. The Check
        ' helpers below behave differently: they catch their own errors and return False.
        Try
            Dim blnSuccess As Boolean = False
            Dim strErrorDups As String = ""
            Dim strErrorWarnings As String = ""
            Dim lngBillID As Long = 0
            Dim strMessage As String = ""
            Dim lngCenterID As Integer = 0
            Dim ocStaffKey As Integer = 0

            ' Any quantity below one is raised to one before routing. For example, 0 or -2 becomes
            ' 1, so every branch receives a positive quantity.
            If pQty < 1 Then
                pQty = 1 'Quick hack for passing 0 in a qty because we initialize the qty on the TX CPT. This will break it.
            End If

            ' The same floor is applied to fractions: 0 or a negative value becomes 1.
            If pFractions < 1 Then
                pFractions = 1 'Default to 1 if we do not have a quanitity as we cannot charge for 0 and consecutively our lines charge multipley by qty.
            End If

            GarnolioLog(String.Format("ProcessCPTCode_ImpacFamily: Provided the pRVStaffKey:" & pRVStaffKey), "", "")
            ' A nonzero RV staff key is mapped through GetOCStaffKey. If that lookup yields a
            ' null, CIntNull falls back to the course physician. A zero key skips the lookup and
            ' uses the course physician directly.
            If pRVStaffKey <> 0 Then
                ocStaffKey = CIntNull(GetOCStaffKey(pRVStaffKey, "", Settings), pCourse.PhysicianID)
            Else
                ocStaffKey = pCourse.PhysicianID
            End If

            ' Logs the quantity after the floor above, so a passed 0 appears here as 1.
            GarnolioLog(pCPT & " - Quantity: " & pQty.ToString)

            ' Read for the unused-looking locals only; the branches below pass pCourse.CenterID
            ' directly.
            lngCenterID = pCourse.CenterID

            ' Upper-casing lets lower-case input such as "g6003" or "0073t" match the case labels.
            ' A Nothing pCPT throws here and reaches the rethrowing Catch.
            Select Case pCPT.ToUpper
                Case "77417"
                    ' When AllowPort is off, blnSuccess stays False and the failure line at the
                    ' end is logged, even though nothing was attempted.
                    If GarnoLio.Settings.AllowPort Then
                        GarnolioLog("Processing Port-Film")
                        blnSuccess = CheckPort_ImpacFamily(pPat, pCourse, pPat.PrimaryID, pDate, pQty, ocStaffKey)
                    End If
                Case "77280"
                    ' Gated like the port case: with AllowBlock off, nothing is billed and the
                    ' end-of-method failure log fires.
                    If GarnoLio.Settings.AllowBlock Then
                        GarnolioLog("Processing Block")
                        blnSuccess = CheckBlock_ImpacFamily(pPat, pCourse, pPat.PrimaryID, pDate, pQty, ocStaffKey)
                    End If
                Case "77401", "77402", "77403", "77404", "77406", "77407", "77408", "77409", _
                    "77411", "77412", "77413", "77414", "77416", "77418", "0073T", _
                    "G6003", "G6004", "G6005", "G6006", "G6007", "G6008", "G6009", "G6010", "G6011", "G6012", "G6013", "G6014", _
                    "77385", "77386", _
                    "G6015", "G6016"
                    'Adding support for inserting a treatment to the calendar.
                    'Adding support for Linac and IMRT Delivery
                    'Adding WELL CHAIR codes to TX processing - TFS-71079
                    'ADDED expected TX Count, this is only for a TX count, it is really the # of FRaCTIONs ads
                    GarnolioLog("Processing Treatment")
                    ' Delivery codes always go to the treatment path with no settings gate.
                    ' pRVTXCount becomes the expected treatment count that CheckTx_ImpacFamily
                    ' compares against the day's existing treatments.
                    blnSuccess = CheckTx_ImpacFamily(pPat, pCourse, pPatientRVKey, pDate, pCPT, pQty, ocStaffKey, pRVTXCount, pblnInPatient)
                    ' The ByRef flag tells the caller whether doses should be processed. It is
                    ' assigned only in treatment branches; other branches leave the caller's value
                    ' untouched.
                    pblnProcessDoses = blnSuccess
                Case "77785", "77786", "77787"
                    ' Brachytherapy codes are treated as deliveries only when HDRBrachyTx is set.
                    ' Otherwise they fall back to the same additional-procedure billing used by
                    ' Case Else.
                    If GarnoLio.Settings.HDRBrachyTx Then
                        blnSuccess = CheckTx_ImpacFamily(pPat, pCourse, pPatientRVKey, pDate, pCPT, pQty, ocStaffKey, pRVTXCount, pblnInPatient)
                        pblnProcessDoses = blnSuccess
                    Else
                        ' A null result means the code has no additional-procedure mapping. In
                        ' that case blnSuccess stays False and nothing is logged until the general
                        ' failure line.
                        Dim result As structAdditionalCPTProcedure? = GetAdditionalCPTProcedureID(pCPT, Settings)
                        If result.HasValue Then
                            ' Success is judged by the returned event's bill log ID being
                            ' positive. The call itself passes bill ID 0, completed False,
                            ' transferred True, the resolved staff key, the course center and the
                            ' current user as entered-by.
                            blnSuccess = (pCourse.Procedures.AddPatientEvent(dteProcessDate:=pDate, _
                                                                             lngProcedureID:=result.Value.Procedure, _
                                                                             strCPT:=pCPT, _
                                                                             lngQty:=pQty, _
                                                                             lngUDPID:=result.Value.UserDefinedProcedureID, _
                                                                             eValidationLevel:=clsProcedures.eCPTValidationLevel.Default, _
                                                                             blnCompleted:=False, _
                                                                             lngTDLogID:=0, _
                                                                             lngBillLogID:=0, _
                                                                             lngPhysicianID:=ocStaffKey, _
                                                                             blnTransferred:=True, _
                                                                             strProcedureNotes:="", _
                                                                             strEnteredBy:="", _
                                                                             strRequestedByPhone:="", _
                                                                             lngActID:=-1, _
                                                                             blnIPLocation:=False, _
                                                                             blnReversed:=False, _
                                                                             intCenterNum:=pCourse.CenterID, _
                                                                             intEnteredBy:=MyGlobals.UserID).lngBillLogID > 0)
                            If blnSuccess Then
                                GarnolioLog(pCPT & " Additional CPT")
                            End If
                        End If
                    End If
                ' For these codes both settings must be on before the treatment path is taken. For
                ' example, AllowSBRT True with SBRTTxOnly False bills them as an additional
                ' procedure instead.
                Case "G0339", "G0340", "77373" 'SBRT Fractions
                    If GarnoLio.Settings.AllowSBRT AndAlso GarnoLio.Settings.SBRTTxOnly Then
                        blnSuccess = CheckTx_ImpacFamily(pPat, pCourse, pPatientRVKey, pDate, pCPT, pQty, ocStaffKey, pRVTXCount, pblnInPatient)
                        pblnProcessDoses = blnSuccess
                    Else
                        Dim result As structAdditionalCPTProcedure? = GetAdditionalCPTProcedureID(pCPT, Settings)
                        If result.HasValue Then
                            blnSuccess = (pCourse.Procedures.AddPatientEvent(dteProcessDate:=pDate, _
                                                                             lngProcedureID:=result.Value.Procedure, _
                                                                             strCPT:=pCPT, _
                                                                             lngQty:=pQty, _
                                                                             lngUDPID:=result.Value.UserDefinedProcedureID, _
                                                                             eValidationLevel:=clsProcedures.eCPTValidationLevel.Default, _
                                                                             blnCompleted:=False, _
                                                                             lngTDLogID:=0, _
                                                                             lngBillLogID:=0, _
                                                                             lngPhysicianID:=ocStaffKey, _
                                                                             blnTransferred:=True, _
                                                                             strProcedureNotes:="", _
                                                                             strEnteredBy:="", _
                                                                             strRequestedByPhone:="", _
                                                                             lngActID:=-1, _
                                                                             blnIPLocation:=False, _
                                                                             blnReversed:=False, _
                                                                             intCenterNum:=pCourse.CenterID, _
                                                                             intEnteredBy:=MyGlobals.UserID).lngBillLogID > 0)
                            If blnSuccess Then
                                GarnolioLog(pCPT & " Additional CPT")
                            End If
                        End If
                    End If
                ' Every code not listed above is billed only if GetAdditionalCPTProcedureID maps
                ' it to a procedure.
                Case Else
                    'Adding support for inserting treatment into the calendar
                    Dim result As structAdditionalCPTProcedure? = GetAdditionalCPTProcedureID(pCPT, Settings)
                    If result.HasValue Then
                        blnSuccess = (pCourse.Procedures.AddPatientEvent(dteProcessDate:=pDate, _
                                                                         lngProcedureID:=result.Value.Procedure, _
                                                                         strCPT:=pCPT, _
                                                                         lngQty:=pQty, _
                                                                         lngUDPID:=result.Value.UserDefinedProcedureID, _
                                                                         eValidationLevel:=clsProcedures.eCPTValidationLevel.Default, _
                                                                         blnCompleted:=False, _
                                                                         lngTDLogID:=0, _
                                                                         lngBillLogID:=0, _
                                                                         lngPhysicianID:=ocStaffKey, _
                                                                         blnTransferred:=True, _
                                                                         strProcedureNotes:="", _
                                                                         strEnteredBy:="", _
                                                                         strRequestedByPhone:="", _
                                                                         lngActID:=-1, _
                                                                         blnIPLocation:=False, _
                                                                         blnReversed:=False, _
                                                                         intCenterNum:=pCourse.CenterID, _
                                                                         intEnteredBy:=MyGlobals.UserID).lngBillLogID > 0)
                        If blnSuccess Then
                            GarnolioLog(pCPT & " Additional CPT")
                        End If

                    Else
                        ' An unmapped code is logged as unhandled and counts as a failure.
                        GarnolioLog(pCPT & " CPT not handled in GARNOLIO interface")
                        blnSuccess = False
                    End If
            End Select

            ' A single failure log covers every branch, including settings-gated branches that did
            ' nothing.
            If Not blnSuccess Then
                GarnolioLog(String.Format("[FAILURE]There was a problem processing this CPT. Values: PrimaryID-{0} TxDate-{1} CPT-{2}", pPat.PrimaryID, CDateNull(pDate.ToShortDateString), pCPT))
            End If
        Catch ex As Exception
            LogError(ex, "modChargePull", "ProcessCPTCode_ImpacFamily")
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' This function will take care of the issue when someone has a CPT code on the calendar but
    ''' has not charged for it, maybe it's getting charged elsewhere. In this case we just want to
    ''' drop it to the patient's "treated" list. The problem is that we are not dropping tech charges.
    ''' </summary>
    ''' <param name="pPatientRVID"></param>
    ''' <param name="pstrCPT"></param>
    ''' <param name="pDate"></param>
    ''' <remarks></remarks>
    Public Function DropCalendarItemOnly(ByVal pPatientRVID As Long, _
                                         ByVal pstrCPT As String, _
                                         ByVal pDate As Date, _
                                         ByVal pRVStaffID As Integer, _
                                         ByVal pRVFamily As clsSettings.eRVFamily) As Boolean
        ' Resolves the patient through three lookups: the RV ID, then a mapping ID, then the
        ' patient ID. It then finds the current course and inserts a completed procedure-log row
        ' for the CPT. It returns True only when that row is recorded.
        Try
            Dim lngUDPID As Integer = 0
            ' The mapping ID is read from the RV system using the configured RV ID field for the
            ' given family.
            Dim strMappingIDFromSer As String = GetMappingIDFromSer(pPatientRVID, pRVFamily, GarnoLio.Settings.RVIDField, False)
            ' The mapping ID is then matched against the configured chart ID field, with the
            ' backup field also passed in.
            Dim lngPatientIDFromMappingID As Integer = GetPatientIDFromMappingID(strMappingIDFromSer, GarnoLio.Settings.OncochartIDField, GarnoLio.Settings.OncochartIDFieldBU)
            Dim StageID As Integer = 0
            Dim oPat As clsPatient = clsPatient.GetPatient(lngPatientIDFromMappingID, False)
            Dim oCourse As clsCourse = Nothing
            Dim ocStaffKey As Integer = 0
            Dim FoundUDPRows() As DataRow = Nothing

            ' Only the patient's current course stage is used. A stage of zero or less ends the
            ' method with False before any course is touched.
            StageID = GetCurrentCourseStageID(oPat, False)
            If StageID <= 0 Then
                GarnolioLog("")
                Return False
            End If
            If Not oPat Is Nothing Then oCourse = oPat.CourseManager.Course(StageID)
            ' Here the course physician is passed as an extra argument to GetOCStaffKey, rather
            ' than wrapped in CIntNull as in ProcessCPTCode_ImpacFamily.
            ocStaffKey = GetOCStaffKey(pRVStaffID, "", Settings, oCourse.PhysicianID)

            ' Pull User defined field
            FoundUDPRows = clsOncomaint.clsOncomaint.tblCPTCode.Select(String.Format("strCPT='{0}'", If(pstrCPT, "").Replace("'", "''")))
            If Not FoundUDPRows Is Nothing Then
                If FoundUDPRows.Length > 0 Then
                    ' Only the first matching CPT row is used, so duplicate codes resolve to
                    ' whichever row comes first. A null ID becomes 0.
                    lngUDPID = CIntNull(FoundUDPRows(0).Item("lngCPTID"), 0)

                    With oCourse.Procedures
                        ' The row is built directly rather than through AddPatientEvent. It has
                        ' quantity 1, is marked completed, carries bill ID 0 and is not
                        ' transferred, so the item lands on the treated list without a charge.
                        Dim newRow As DataRow = .DataTable_ProcedureLog.NewRow
                        newRow("lngPatientID") = oPat.PatientID
                        newRow("lngStageID") = oCourse.StageID
                        newRow("lngProcedureID") = 72
                        newRow("lngQuantity") = 1
                        newRow("blnCompleted") = 1
                        newRow("dteService") = pDate
                        newRow("lngBillID") = 0
                        newRow("lngUDPID") = lngUDPID
                        newRow("lngTDLogID") = 0
                        newRow("blnTransferred") = 0
                        newRow("lngPhysicianID") = ocStaffKey
                        .DataTable_ProcedureLog.Rows.Add(newRow)
                        ' Persists the added row. Without this call the new row would exist only
                        ' in the in-memory table.
                        .RecordChanges_ProcedureLog()
                    End With
                    Return True
                Else
                    GarnolioLog(String.Format("Could not find the userdefined procedure associated with the CPT Code {0}", pstrCPT))
                End If
            Else
                GarnolioLog(String.Format("Could not find the userdefined procedure associated with the CPT Code {0}", pstrCPT))
            End If
            Return False
        Catch ex As Exception
            ' Any failure in the lookups or the save is logged and reported as False rather than
            ' rethrown.
            LogError(ex, "modChargePull", "DropCalendarItemOnly")
            Return False
        End Try
    End Function
#End Region

    Private Function CheckPort_ImpacFamily(ByVal pPat As clsPatient, _
                                           ByVal pCourse As clsCourse, _
                                           ByVal pPatID As String, _
                                           ByVal pDate As Date, _
                                           Optional ByVal pQty As Long = 1, _
                                           Optional ByVal pOCStaffKey As Long = 0) As Boolean
        Try
            'Check to see if user wants to bill PORT-FILM or create a blank narrative
            Select Case Narratives.NarrMethods.GetNarrBillMethod("PORT", "PORT")
                Case Narratives.eNarrBillMethod.ChargeAndNarrative, Narratives.eNarrBillMethod.ChargeOnly
                    ' The returned event is ignored, so a charge that produces no bill log still
                    ' lets this function return True.
                    pCourse.Procedures.AddPatientEvent(pDate, _
                                                       clsProcedures.eProcedureLookupID.Ports, _
                                                       "77417", _
                                                       pQty, _
                                                       0, _
                                                       clsProcedures.eCPTValidationLevel.Default, , , , _
                                                       pOCStaffKey, _
                                                       True, , , , -1, _
                                                       , , pCourse.CenterID, _
                                                       MyGlobals.UserID)
                Case Narratives.eNarrBillMethod.NarrativeOnly
                    ' Narrative-only sites get a blank port narrative for the course and date
                    ' instead of a charge.
                    Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, _
                                                           "PORT", _
                                                           "PORT", _
                                                           pDate, _
                                                           pCourse.CourseNumber, _
                                                           clsProcedures.eProcedureLookupID.PortFilm_77417, _
                                                           pOCStaffKey, , , _
                                                           Settings.BlankNarrReadyForPhys)
            End Select

            ' Returns True for every bill method, including ones matched by no case, where nothing
            ' is created. Only an exception yields False.
            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckPort_ImpacFamily")
            Return False
        End Try
    End Function

    Private Function CheckBlock_ImpacFamily(ByVal pPat As clsPatient, _
                                            ByVal pCourse As clsCourse, _
                                            ByVal pPatID As String, _
                                            ByVal pDate As Date, _
                                            Optional ByVal pQty As Long = 1, _
                                            Optional ByVal pOCStaffKey As Long = 0) As Boolean
        Try
            'Check to see if user wants to bill BLOCK or create a blank narrative
            Select Case Narratives.NarrMethods.GetNarrBillMethod("SIM", "BLK")
                Case Narratives.eNarrBillMethod.ChargeAndNarrative, Narratives.eNarrBillMethod.ChargeOnly
                    pCourse.Procedures.AddPatientEvent(pDate, _
                                                       clsProcedures.eProcedureLookupID.Blocks, _
                                                       "77280", _
                                                       pQty, _
                                                       0, _
                                                       clsProcedures.eCPTValidationLevel.Default, , , , _
                                                       pOCStaffKey, _
                                                       True, , , , -1, _
                                                       , , pCourse.CenterID, _
                                                       MyGlobals.UserID)
                Case Narratives.eNarrBillMethod.NarrativeOnly
                    Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, _
                                                           "SIM", _
                                                           "BLK", _
                                                           pDate, _
                                                           pCourse.CourseNumber, _
                                                           clsProcedures.eProcedureLookupID.PortFilm_77280, _
                                                           pOCStaffKey, , , _
                                                           Settings.BlankNarrReadyForPhys)
            End Select

            ' As with ports, True means only that no exception occurred.
            Return True
        Catch ex As Exception
            ' The error log carries the patient's primary ID so the failing block can be traced.
            LogError(ex, "modChargePull", "CheckBlock_ImpacFamily", , String.Format("Primary ID: {0}", pPat.PrimaryID))
            Return False
        End Try
    End Function

    Private Function IsInPatient_ImpacFamily(ByVal pPatientID As Integer, Optional ByVal pUseOCTables As Boolean = False) As Boolean
        'This function will check Impact to see if the PatientTAble:Admin database table has the in_out field equal to I (meaning the patient is In-Patient)
        'just to ensure that the inpatient hospital is filled in.
        If pPatientID <= 0 Then
            GarnolioLog("Invalid Pat ID (" & pPatientID & ") when determining if the patient is in patient")
            Return False
        End If

        Dim strSQL As String = ""

        ' The query shape depends on the RV system. BRC reads an IsInPatient column directly,
        ' while the other systems alias In_Out to IsInPatient so the read below is the same for
        ' all of them.
        Select Case GarnoLio.Settings.RVSystem
            Case clsDataAccess.enumDatabaseRef.impac_brc
                strSQL = "SELECT " & _
                         "IsInPatient " & _
                         "FROM Admin " & _
                         "WHERE Pat_ID1=" & pPatientID
            Case clsDataAccess.enumDatabaseRef.impac_icr
                'ICR uses a Negative Pat_ID1, don't put the "'" in the where clause.
                strSQL = "SELECT " & _
                            "In_Out AS IsInPatient " & _
                            "FROM Admin " & _
                            "WHERE Pat_ID1=" & pPatientID
            Case clsDataAccess.enumDatabaseRef.impac_lcs
                ' When LCS uses OC tables, the ID is compared as a quoted string literal.
                ' Otherwise it is compared as a bare number.
                If GarnoLio.Settings.ImpacUsesOCTables Then
                    strSQL = "SELECT " & _
                                "In_Out AS IsInPatient " & _
                                "FROM Admin " & _
                                "WHERE Pat_ID1='" & pPatientID & "'"
                Else
                    strSQL = "SELECT " & _
                            "In_Out AS IsInPatient " & _
                            "FROM Admin " & _
                            "WHERE Pat_ID1=" & pPatientID
                End If
            ' Any other RV system reports not inpatient without querying.
            Case Else
                Return False
        End Select

        ' Reads the aliased column as a Boolean from the RV database, passing False as the final
        ' argument.
        Return GetFieldValue_RV(Of Boolean)("IsInPatient", strSQL, Settings, False)
    End Function

    Private Sub CheckAndMarkInpatient_ImpacFamily(ByVal pCourse As clsCourse, ByVal pDate As Date)
        ' Only acts when the course has no inpatient treatment recorded for the date, so repeated
        ' pulls on the same day do not add a second inpatient start.
        If Not pCourse.Procedures.GetTreatmentInpatient(pDate) Then
            ' The hospital is looked up before the event is added, and the same value feeds both
            ' the location row and any billing adjustment.
            Dim intInpatientLocationHospitalID As Integer = pCourse.Procedures.GetInpatientLocationHospitalID(pDate)

            With pCourse.Procedures
                Dim NewPE As clsProcedures.strctPatientEventStructure

                ' The inpatient case-start event must be created first, because its event log key
                ' links the location row below to it.
                NewPE = .AddPatientEvent(pDate, _
                                         clsProcedures.eProcedureLookupID.InpatientCaseStart, _
                                         blnIPLocation:=True)

                ' The location row ties the patient, date and hospital to the new event's key.
                Dim newRow As DataRow = .DataTable_InpatientLocation.NewRow()

                With newRow
                    .Item("lngPatientID") = pCourse.PatientID
                    .Item("dteInpatient") = pDate
                    .Item("lngHospitalID") = intInpatientLocationHospitalID
                    .Item("lngPatientEventLogID") = NewPE.lngPatEventLogKey
                End With

                .DataTable_InpatientLocation.Rows.Add(newRow)
                ' Persists the inpatient location. Without this call the link exists only in
                ' memory.
                .RecordChanges_InpatientLocation()
                GarnolioLog("Patient has been marked as In-Patient.")
                ' Tech charges are adjusted only when the center option is on and the facility
                ' type is not Private. Otherwise the reason is logged and billing is left alone.
                Dim blnRemoveInpatientTechCharges As Boolean = pCourse.Center.ReadCenterOption(Of Boolean)("RemoveInpatientTechCharges")
                If pCourse.Center.FacilityType <> clsCenter.eFacilityType.Private AndAlso blnRemoveInpatientTechCharges Then
                    GarnolioLog_Format("Adjusting In-Patient billing for patient: {0}  Crs#: {1}  ProcDate: {2}", pCourse.PatientID, pCourse.CourseNumber, pDate)
                    .AdjustInpatientBilling(pDate, intInpatientLocationHospitalID)
                Else
                    GarnolioLog_Format("In-Patient billing has not be adjusted. Facility Type: {0}  Remove Tech Charges: {1}", pCourse.Center.FacilityType.ToString(), blnRemoveInpatientTechCharges)
                End If
            End With 'pCourse.Procedures
        Else
            'already in-patient
            GarnolioLog("Patient already marked In-Patient so no other In-Patient changes will be made.")
        End If
    End Sub 'CheckAndMarkInpatient_ImpacFamily


    ''' <summary>
    ''' This function will take the CPT code and add it to treatment if it is a delivery CPT code and it will take the
    ''' corresponding necessary dates to create validate doses
    ''' </summary>
    ''' <param name="pPat"></param>
    '''  <param name="pPatSer">This is the patient RV ID field for reference</param>
    ''' <param name="pDate"></param>
    ''' <param name="pCPT"></param>
    ''' <param name="pOCStaffKey">The staff key used as the treating user; the staging physician is used when it is not set</param>
    Private Function CheckTx_ImpacFamily(pPat As clsPatient, _
                            pCourse As clsCourse, _
                            ByVal pPatSer As Integer, _
                            ByVal pDate As Date, _
                            ByVal pCPT As String, _
                            Optional pQty As Long = 1, _
                            Optional pOCStaffKey As Integer = 0, _
                            Optional ByVal pExpectedTXCount As Integer = 1, _
                            Optional ByVal pblnInPatient As Boolean = False) As Boolean

        Try
            GarnolioLog("CheckTx")
            ' BID permission is read once from Settings. blnSuccess starts True but is overwritten
            ' on every path that reaches the final return.
            Dim blnAllowBID As Boolean = Settings.AllowBID, _
                blnSuccess As Boolean = True, _
                dteAdd As Date = Nothing, _
                intUserID As Integer = 0

            'Always set the modality with the current modality - TFS 24820
            Dim eMod As clsCourse.eModality = GetCurrentModality(pPat, SysNow(), pCPT, pCourse)

            ' A positive staff key becomes the treating user. Zero or a negative key falls back to
            ' the course's staging physician.
            If pOCStaffKey > 0 Then
                intUserID = pOCStaffKey
            Else
                intUserID = pCourse.StagingPhysician
            End If

            ' Next, inpatient status is settled before treatment counting. BRC trusts the caller's
            ' pblnInPatient flag, while other systems query the RV database. OrElse skips that
            ' query for BRC.
            GarnolioLog(String.Format("lngUserID {0}", intUserID))

            'IF Backload
            'OR
            'Patient is in patient.
            If (Settings.RVSystem = clsDataAccess.enumDatabaseRef.impac_brc AndAlso pblnInPatient) OrElse _
                (Settings.RVSystem <> clsDataAccess.enumDatabaseRef.impac_brc AndAlso IsInPatient_ImpacFamily(pPatSer)) Then
                'Check if there is already an inpatient tx entry or if the patient is marked as in patient on the same date as the inpatient procedure date
                CheckAndMarkInpatient_ImpacFamily(pCourse, pDate)
            End If

            'Check and bill BID
            Dim intTreatCount = pCourse.Procedures.GetTreatmentCountOnDay(pDate.Date)
            ' The day's existing treatment count is compared with the expected count passed from
            ' ProcessCPTCode_ImpacFamily.
            GarnolioLog(String.Format("The treatment count for this date of service ({0}) is {1} and the expected count is {2}",
                                        pDate.ToShortDateString,
                                        intTreatCount,
                                        pExpectedTXCount))

            'If the patient already has as many treatments on this date as expected, we can assume the user has manually dropped the patient's charge
            'and it does not need to be pulled again.
            'This is a nuance to our charge pull procedure that was recently committed in the middle of August 2014.
            If intTreatCount >= pExpectedTXCount And intTreatCount > 0 Then
                ' For example, with 2 expected and 2 already recorded, the charge is treated as
                ' dropped manually and reported as success without adding anything. With 1
                ' expected and 0 recorded, the count test fails because the count is not above
                ' zero, so processing continues.
                GarnolioLog("Based on the treatments for this date, this patient's charge appears to have been dropped manually. GARNOLIO will not pull the charge again.")
                Return True
            End If

            ' A day already marked BID stops processing and is reported as a failure, so the
            ' caller logs this CPT as failed.
            If pCourse.Procedures.IsTreatmentBID(CDateNull(pDate.ToShortDateString())) Then
                'This part was added because GARNOLIO processing gets stuck here when this BID exists but is not marked (for the case
                'of sites that do not really mark the BID and just bill twice for the same day)
                GarnolioLog(
                    String.Format("Patient has already reached BID: ID={0},RVIDKey={1},CPT={2},Date={3}",
                    pPat.PrimaryID, pPatSer, pCPT, pDate))
                Return False
            ElseIf pCourse.Procedures.IsTreatmentCompleted(pDate.Date) Then
                If blnAllowBID Then
                    GarnolioLog("Allow BID = TRUE")
                    GarnolioLog(
                    String.Format("Patient already has TX (BID marked): ID={0},RVIDKey={1},CPT={2},Date={3}",
                    pPat.PrimaryID, pPatSer, pCPT, pDate))
                    ' The positional arguments pass False for completion and BID and True in the
                    ' fifth position, along with the user, the CPT and the signer setting.
                    blnSuccess = pCourse.Procedures.TreatDay(pDate.Date, eMod, False, False, True, intUserID, pCPT, False, Settings.UseWPNSigner, False)
                Else
                    GarnolioLog("Allow BID = FALSE")
                    GarnolioLog(
                String.Format("Patient already has TX (BID ignored): ID={0},RVIDKey={1},CPT={2},Date={3}",
                pPat.PrimaryID, pPatSer, pCPT, pDate))
                    Return False
                End If
            Else
                'Quick fix for not entering in the multiple fractions on that day
                GarnolioLog("NOT BID NOT Completed")
                ' The ordinary path adds the day as not completed and not BID, using the modality
                ' computed above.
                blnSuccess = pCourse.Procedures.TreatDay(pDate.Date, eMod, blnComplete:=False,
                                                     blnBID:=False, intUserID:=intUserID, strCPT:=pCPT, blnUseWPNAsSigner:=Settings.UseWPNSigner)
            End If
            ' The TreatDay result becomes the success flag the caller copies into
            ' pblnProcessDoses.
            Return blnSuccess
        Catch ex As Exception
            ' The full exception text is logged, with the separator turned into line breaks, and
            ' False is returned instead of rethrowing.
            GarnolioLog(String.Format("Error in GARNOLIO: modChargePull.CheckTx. PatID={0}|{1}", pPatSer, ex.ToString).Replace("|", vbNewLine))
            Return False
        End Try
    End Function


End Module
