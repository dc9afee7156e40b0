' Bills one treatment session from a Varis-family database by finding its CPT codes and submitting
' each one through a matching check routine or as an additional CPT procedure. When
' Settings.CalculateCharges is on, a single code is computed from the session and course.
' Otherwise the query built by GetVarianChargePullTreatmentList_SQL returns the session's
' procedure rows, and each row is billed on its own. TreatmentMarked_Varis and SaveTreatment_Varis
' share per-session, per-code marking, so a code is checked before it is billed and saved only
' after a successful charge, which keeps reruns from billing it twice.
#Region " Imports "

Imports ADODB
Imports onco.data
Imports onco.business
Imports onco.presentation
Imports onco.data.clsDataAccess
Imports onco.data.components
Imports onco.data.clsSharedMethod
Imports System.Net.Mail
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports onco.data.clsDatabaseUtilities
Imports DB = onco.business.clsProcedures.DatabaseType
Imports Sybase.Data.AseClient
#End Region

Partial Module modChargePull

#Region " Charge Pull Varis Family "

    ''' <summary>
    ''' Takes the session serial plus the patient and course it belongs to. Any exception is logged
    ''' and then rethrown, so the caller still sees the failure and no partial success is reported.
    ''' </summary>
    Private Sub BillVarisFamilySession(ByVal pSessionSer As Integer, ByVal pActivityCaptureSer As Long, ByVal pPat As clsPatient, ByVal pPatSer As Integer, ByVal pCourse As clsCourse)
        Try
            'Garnolio Charge Pull needs to handle the different Varis Databases differently because of Ariamulti
            Dim blnOncologist As Boolean = HasAttendingOncologistColumn()
            Dim strCPTCode As String = ""
            Dim strProcedure As String = ""

            ' Starts as the course's center. The database path replaces it on each row from that
            ' row's department before any use.
            Dim lngCenterID As Long = pCourse.CenterID

            ' The sentinel literal marks "no date". In the database path a NULL ActualStartDate
            ' also becomes this value, so it fails the cutoff comparison.
            Dim dteAdminDate As DateTime = #1/1/1900#
            Dim dteDOS As DateTime = #1/1/1900#

            Dim intStaffID As Integer = 0
            Dim strProgressNote As String = ""
            Dim lngClinicianID As Integer = 0
            Dim lngChargeAttributeID As Long = 0
            Dim strAdditionCPT As String = ""
            Dim blnSuccess As Boolean = False
            ' Sessions before this cutoff are not billed. The two paths differ at the boundary:
            ' the calculated path skips only dates strictly earlier (Compare < 0), while the
            ' database path bills only dates strictly later (>). So a start time exactly equal to
            ' the cutoff is billed in the first path and skipped in the second.
            dteDOS = Settings.EarliestChargeCaptureDate

            '08/14/13   Bug#4585
            If (CheckCancelation_VarisFamily(pSessionSer)) Then Exit Sub

            If (GarnoLio.Settings.CalculateCharges) Then
                GarnolioLog(String.Format("Calculating charges {0}", pPatSer), "", "")
                ' The start time feeds both the CPT calculation and the cutoff test below. In this
                ' path the clinician is always the course physician, whatever code is chosen.
                dteAdminDate = GetSessionStartTime_VarisFamily(pSessionSer)
                strCPTCode = CalculateCPTCode_VarisFamily(pPat, pCourse, dteAdminDate, pSessionSer, pPatSer)
                lngClinicianID = pCourse.PhysicianID

                If (DateTime.Compare(dteAdminDate, dteDOS) < 0) Then
                    GarnolioLog(String.Format("Session [{0}] Date [{1}] is less than the earliest charge date [{2}]", pSessionSer, dteAdminDate, dteDOS), "", "")
                Else
                    ' A code already marked for this session is left alone, which makes reruns
                    ' over the same sessions harmless. The mark is written at the end only when
                    ' blnSuccess is True.
                    If (TreatmentMarked_Varis(pSessionSer, strCPTCode)) Then
                        ' Do nothing.
                    Else
                        ' The code is trimmed before matching, so a value such as "77417 " with a
                        ' trailing space still reaches the port case.
                        Select Case strCPTCode.Trim
                            Case "77417"
                                ' With AllowPort off, blnSuccess stays False, nothing is marked,
                                ' and the session will be looked at again on the next run.
                                If (GarnoLio.Settings.AllowPort) Then
                                    blnSuccess = CheckPort_VarisFamily(dteAdminDate, lngClinicianID, pPat, pPatSer, pCourse)
                                End If
                            Case "77280"
                                If (GarnoLio.Settings.AllowBlock) Then
                                    blnSuccess = CheckBlock_VarisFamily(dteAdminDate, lngClinicianID, pPat, pPatSer, pCourse)
                                End If
                            ' Unlike port and block, this case has no settings switch; it always
                            ' goes to the stereotactic check.
                            Case "G0399" ' SBRT
                                blnSuccess = CheckStereotactic_VarisFamily(dteAdminDate, lngClinicianID, pPat, pPatSer, pCourse)
                            Case "G0339", "G0340"
                                GarnolioLog(String.Format("Radiosurgery - Tx {0}", IIf(strCPTCode.Trim = "G0339", "1", "2-5").ToString), "", "")
                                ' Both radiosurgery codes share one check and pass the code
                                ' through. The log labels G0339 as fraction "1" and G0340 as
                                ' "2-5".
                                blnSuccess = CheckSBRT_VarisFamily(dteAdminDate, strCPTCode, lngClinicianID, pPat, pPatSer, pCourse)

                            ' Treatment delivery codes. The database path below repeats this same
                            ' list, so a code added here must also be added there or it will be
                            ' routed differently in the two modes.
                            Case "77401", "77402", _
                                 "77403", "77404", _
                                 "77406", "77407", _
                                 "77408", "77409", _
                                 "77411", "77412", _
                                 "77413", "77414", _
                                 "77416", "77418", _
                                 "0073T", "G6003", _
                                 "G6004", "G6005", _
                                 "G6006", "G6007", _
                                 "G6008", "G6009", _
                                 "G6010", "G6011", _
                                 "G6012", "G6013", _
                                 "G6014", "77385", _
                                 "77386", "G6015", _
                                 "G6016"
                                GarnolioLog("Session Start Date: " & dteAdminDate, "", "")
                                ' Only a start time later than NULLDATE is sent to the treatment
                                ' check. Anything else is logged as a failed validation and left
                                ' unbilled and unmarked.
                                If DateTime.Compare(dteAdminDate, NULLDATE) > 0 Then
                                    blnSuccess = CheckTx_VarisFamily(dteAdminDate, strCPTCode, pSessionSer, lngCenterID, lngClinicianID, pPat, pPatSer, pCourse, 0)
                                Else
                                    blnSuccess = False
                                    GarnolioLog("Failed validating the session start date, " & dteAdminDate, "", "")
                                End If
                            Case Else
                                ' Any other code is looked up, trimmed and upper-cased, among the
                                ' additional CPT procedures in the settings. No value means the
                                ' code is not configured, and it is only logged.
                                Dim Procedure As structAdditionalCPTProcedure? = GetAdditionalCPTProcedureID(strCPTCode.Trim.ToUpper, GarnoLio.Settings)
                                '06/21/17    added charge code to send
                                If Procedure.HasValue Then
                                    ' The charge counts as posted only when the returned bill log
                                    ' ID is above zero. The center is passed through CIntNull with
                                    ' 0 as the fallback.
                                    If pCourse.Procedures.AddPatientEvent(dteAdminDate,
                                                             Procedure.Value.Procedure,
                                                             strProcedure,
                                                             1,
                                                             Procedure.Value.UserDefinedProcedureID,
                                                             clsProcedures.eCPTValidationLevel.VALIDATION_NONE,
                                                             False, 0, 0,
                                                             lngClinicianID,
                                                             True, "", "", "", -1, False, False, CIntNull(lngCenterID, 0),
                                                             MyGlobals.UserID, "", False, Nothing, "", -1, -1, False, False, "", "", 0).lngBillLogID > 0 Then
                                        ' strAdditionCPT is filled only on these additional-CPT
                                        ' branches; the success log below prints it in place of a
                                        ' description.
                                        strAdditionCPT = String.Format("{0} Additional CPT", strCPTCode)
                                        blnSuccess = True
                                    Else
                                        strAdditionCPT = String.Format("{0} Additional CPT. An error occurred submitting the charge.", strCPTCode)
                                        blnSuccess = False
                                    End If
                                Else
                                    GarnolioLog(String.Format("{0} CPT not handled in GARNOLIO interface.", strCPTCode), pPat.SSN, pPat.PrimaryID)
                                    blnSuccess = False
                                End If
                        End Select
                    End If
                End If

            Else
                GarnolioLog(String.Format("Processing charges {0}", pPatSer), "", "")
                ' The SQL text depends on Settings.RVSystem. If no variant matches, the text is
                ' empty.
                Dim strSQLSelect As String = GetVarianChargePullTreatmentList_SQL(pSessionSer)
                ShowSQL(strSQLSelect)
                ' When no table comes back, the loop is skipped, blnSuccess stays False and
                ' nothing is logged as a success.
                Using dt As DataTable = GetRVDT(strSQLSelect, GarnoLio.Settings, 0, 120, False)
                    If dt IsNot Nothing Then
                        For Each dr As DataRow In dt.Rows
                            dteAdminDate = CDateNull(dr("ActualStartDate"), #1/1/1900#)
                            ' Rows dated on or before the cutoff, including NULL dates turned into
                            ' the sentinel, are skipped without changing blnSuccess or strCPTCode.
                            If dteAdminDate > dteDOS Then
                                strCPTCode = CStrNull(dr("strCPT"), "").Trim
                                ' Marking is checked per row. If two rows in the same session
                                ' carry the same code, the first one is billed and saved, and the
                                ' second is then seen as marked and skipped.
                                If TreatmentMarked_Varis(pSessionSer, strCPTCode) Then
                                    ' Do nothing.
                                Else
                                    ' The row's department decides the center, and the course
                                    ' center is the fallback, for example when DepartmentSer is
                                    ' NULL and becomes 0.
                                    lngCenterID = VarisFamilyCenterID(CIntNull(dr("DepartmentSer"), 0), pCourse.CenterID)
                                    PrintCenterWTMSettingsTestingMessage(lngCenterID)
                                    intStaffID = CIntNull(dr("Staff_ID"), 0)
                                    ' The attending oncologist serial from the row is mapped to a
                                    ' clinician key; a NULL Staff_ID is passed as 0.
                                    lngClinicianID = GetOCStaffKey(intStaffID, intStaffID.ToString, GarnoLio.Settings, 0)

                                    ' This path handles fewer cases than the calculated path.
                                    ' Codes such as G0399, G0339 and G0340 have no case here and
                                    ' fall through to the additional-CPT lookup. Delivery codes
                                    ' here also skip the NULLDATE test that the calculated path
                                    ' makes.
                                    Select Case strCPTCode
                                        Case "77417"
                                            If (GarnoLio.Settings.AllowPort) Then
                                                blnSuccess = CheckPort_VarisFamily(dteAdminDate, lngClinicianID, pPat, pPatSer, pCourse)
                                                If blnSuccess Then SaveTreatment_Varis(pSessionSer, strCPTCode)
                                            End If
                                            ' Each handled case ends with Continue For so it never
                                            ' reaches the additional-CPT lookup. That lookup runs
                                            ' only for codes this Select does not match.
                                            Continue For
                                        Case "77280"
                                            If (GarnoLio.Settings.AllowBlock) Then
                                                blnSuccess = CheckBlock_VarisFamily(dteAdminDate, lngClinicianID, pPat, pPatSer, pCourse)
                                                If blnSuccess Then SaveTreatment_Varis(pSessionSer, strCPTCode)
                                            End If
                                            Continue For
                                        Case "77401", "77402", _
                                                "77403", "77404", _
                                                "77406", "77407", _
                                                "77408", "77409", _
                                                "77411", "77412", _
                                                "77413", "77414", _
                                                "77416", "77418", _
                                                "0073T", "G6003", _
                                                "G6004", "G6005", _
                                                "G6006", "G6007", _
                                                "G6008", "G6009", _
                                                "G6010", "G6011", _
                                                "G6012", "G6013", _
                                                "G6014", "77385", _
                                                "77386", "G6015", _
                                                "G6016"
                                            ' Each row is marked right after its own successful
                                            ' charge. If a later row throws, the rows already
                                            ' billed stay marked and are not billed again on a
                                            ' rerun.
                                            blnSuccess = CheckTx_VarisFamily(dteAdminDate, strCPTCode, pSessionSer, lngCenterID, lngClinicianID, pPat, pPatSer, pCourse, 0)
                                            If blnSuccess Then SaveTreatment_Varis(pSessionSer, strCPTCode)
                                            Continue For

                                    End Select
                                    Dim Procedure As structAdditionalCPTProcedure? = GetAdditionalCPTProcedureID(strCPTCode, GarnoLio.Settings)
                                    '06/21/17    added charge code to send
                                    If Procedure.HasValue Then
                                        If pCourse.Procedures.AddPatientEvent(dteAdminDate,
                                                                 Procedure.Value.Procedure,
                                                                 strProcedure,
                                                                 1,
                                                                 Procedure.Value.UserDefinedProcedureID,
                                                                 clsProcedures.eCPTValidationLevel.VALIDATION_NONE,
                                                                 False, 0, 0,
                                                                 lngClinicianID,
                                                                 True, "", "", "", -1, False, False, CIntNull(lngCenterID, 0),
                                                                 MyGlobals.UserID, "", False, Nothing, "", -1, -1, False, False, "", "", 0).lngBillLogID > 0 Then
                                            strAdditionCPT = String.Format("{0} Additional CPT", strCPTCode)
                                            blnSuccess = True
                                            ' The additional-CPT charge is marked at once, like
                                            ' the cases above. Marking is not left to the end of
                                            ' the method.
                                            SaveTreatment_Varis(pSessionSer, strCPTCode)
                                        Else
                                            strAdditionCPT = String.Format("{0} Additional CPT. An error occurred submitting the charge.", strCPTCode)
                                            blnSuccess = False
                                        End If
                                    Else
                                        GarnolioLog(String.Format("{0} CPT not handled in GARNOLIO interface.", strCPTCode), pPat.SSN, pPat.PrimaryID)
                                        blnSuccess = False
                                    End If
                                End If
                            End If
                        Next
                    End If
                End Using ' dt

            End If

            ' Short texts get a tab appended so the log columns line up. For example, the empty
            ' string becomes a single tab, while "77417 Additional CPT" is longer than 7
            ' characters and stays as it is.
            If (strAdditionCPT.Length <= 7) Then
                strAdditionCPT &= vbTab
            End If
            ' In the database path each billed row has already been saved with its own code, so
            ' here blnSuccess and strCPTCode hold only the last row that reached a check, for the
            ' log. Rows skipped for date or marking leave both unchanged. If no rows come back,
            ' nothing is saved.
            If (blnSuccess) Then
                ' Placeholder {1} is a tab. dteAdminDate and strCPTCode are whatever the last
                ' assignment left in them.
                GarnolioLog(String.Format("SUCCESS: Primary ID: {0} {1}Session Start Date: {2}{1}{3}" & vbCrLf & "Saving to session {4} CPT Code : {5}", pPat.PrimaryID, vbTab, dteAdminDate, strAdditionCPT, pSessionSer, strCPTCode), "", "")
                ' Only the calculated path marks here; the database path has already saved every
                ' successful row inside the loop.
                If GarnoLio.Settings.CalculateCharges Then SaveTreatment_Varis(pSessionSer, strCPTCode)
            End If

        Catch ex As Exception
            ' The name logged is "BillVarisSession", so searches of the error log must use that
            ' name and not this method's name.
            LogError(ex, "modChargePull", _
                "BillVarisSession", "", "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns a session query for the configured database type. Every variant yields the columns
    ''' strCPT, ActualStartDate, DepartmentSer and Staff_ID, which BillVarisFamilySession reads by
    ''' name. The session serial is formatted into the text as a number.
    ''' </summary>
    Private Function GetVarianChargePullTreatmentList_SQL(ByVal pSessionSer As Long) As String
        Try
            Dim sSQL As String = ""
            Select Case Settings.RVSystem
                ' This variant uses comma joins and takes DepartmentSer from ActivityCapture,
                ' while the other two take it from ActivityInstance. DISTINCT removes duplicate
                ' rows that the joins can produce.
                Case enumDatabaseRef.VIEWPOINT 'ARIA
                    sSQL = String.Format("SELECT DISTINCT " & _
                                                            "     pc.ProcedureCode as strCPT, " & _
                                                            "     aipc.FromDateOfService as dteDate," & _
                                                            "     sa.ActualStartDate, " & _
                                                            "     ac.DepartmentSer, " & _
                                                            "     ac.AttendingOncologistSer as Staff_ID " & _
                                                            "FROM ActivitySession acs, " & _
                                                            "     ScheduledActivity sa, " & _
                                                            "     ActInstProcCode aipc, " & _
                                                            "     ProcedureCode pc, " & _
                                                            "     ActivityCapture ac " & _
                                                            "WHERE acs.ScheduledActivitySer = sa.ScheduledActivitySer " & _
                                                            "AND sa.ActivityInstanceSer = aipc.ActivityInstanceSer " & _
                                                            "AND aipc.ProcedureCodeSer = pc.ProcedureCodeSer " & _
                                                            "AND acs.SessionSer = {0} " & _
                                                            "AND aipc.ObjectStatus = 'Active' " & _
                                                            "AND ac.ActivityInstanceSer=aipc.ActivityInstanceSer ", pSessionSer)

                ' The line breaks only make the text easier to read when ShowSQL prints it. The
                ' query itself matches the ARIANCI variant.
                Case enumDatabaseRef.ARIAMULTI ' Multi Site
                    sSQL = String.Format("SELECT DISTINCT " & _
                                                            "     pc.ProcedureCode as strCPT, " & vbCrLf & _
                                                            "     aipc.FromDateOfService as dteDate, " & vbCrLf & _
                                                            "     sa.ActualStartDate, " & vbCrLf & _
                                                            "     ai.DepartmentSer, " & vbCrLf & _
                                                            "     ac.AttendingOncologistSer AS Staff_ID " & vbCrLf & _
                                                            "FROM ActivitySession a " & vbCrLf & _
                                                            "JOIN ScheduledActivity sa ON a.ScheduledActivitySer = sa.ScheduledActivitySer " & vbCrLf & _
                                                            "JOIN ActInstProcCode aipc ON sa.ActivityInstanceSer=aipc.ActivityInstanceSer " & vbCrLf & _
                                                            "JOIN ActivityCapture ac ON aipc.ActivityInstanceSer=ac.ActivityInstanceSer " & vbCrLf & _
                                                            "JOIN ProcedureCode pc ON aipc.ProcedureCodeSer=pc.ProcedureCodeSer " & vbCrLf & _
                                                            "JOIN ActivityInstance ai ON ai.ActivityInstanceSer=sa.ActivityInstanceSer " & vbCrLf & _
                                                            "WHERE a.SessionSer={0} " & vbCrLf & _
                                                            "AND aipc.ObjectStatus= 'Active'", _
                                                pSessionSer)
                ' Same joins and filter as the multi-site query, without the line breaks.
                Case enumDatabaseRef.ARIANCI
                    sSQL = String.Format("SELECT DISTINCT " & _
                                                            "     pc.ProcedureCode as strCPT, " & _
                                                            "     aipc.FromDateOfService as dteDate, " & _
                                                            "     sa.ActualStartDate, " & _
                                                            "     ai.DepartmentSer, " & _
                                                            "     ac.AttendingOncologistSer as Staff_ID " & _
                                                            "FROM ActivitySession a " & _
                                                            "JOIN ScheduledActivity sa ON a.ScheduledActivitySer = sa.ScheduledActivitySer " & _
                                                            "JOIN ActInstProcCode aipc ON sa.ActivityInstanceSer=aipc.ActivityInstanceSer " & _
                                                            "JOIN ActivityCapture ac ON ac.ActivityInstanceSer=aipc.ActivityInstanceSer " & _
                                                            "JOIN ProcedureCode pc ON aipc.ProcedureCodeSer=pc.ProcedureCodeSer " & _
                                                            "JOIN ActivityInstance ai ON ai.ActivityInstanceSer=sa.ActivityInstanceSer " & _
                                                            "WHERE a.SessionSer={0} " & _
                                                            "AND aipc.ObjectStatus= 'Active'", _
                                                pSessionSer)
            End Select

            ' An RVSystem value not handled above returns an empty string, which is then passed on
            ' to GetRVDT unchanged.
            Return sSQL
        Catch ex As Exception
            LogError(ex, "modChargePull", _
                "GetVarianChargePullTreatmentList_SQL", "", "")
            Throw
        End Try
    End Function

    '    Additional overload added to be uniform with other code
    Private Sub SaveTreatment_Varis(ByVal pSessionSer As Long, ByVal pCPT As String)
        ' The overload forwards the call with an empty string as the middle argument, so callers
        ' can mark a code with only the session serial and the CPT.
        SaveTreatment_Varis(pSessionSer, "", pCPT)
    End Sub
#End Region

End Module
