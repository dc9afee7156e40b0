' Bills treatment sessions read from the record-and-verify database (through GetRVDT) as charges
' in the oncology database. BillVarisFamilySession is the entry point. It either calculates one
' CPT code for the session, or reads the session's recorded procedure codes with the query from
' GetVarianChargePullTreatmentList_SQL. Each code goes to a check routine such as
' CheckPort_VarisFamily, or to the configured additional-CPT list. Billed codes are saved per
' session by SaveSessionCPT_VarisFamily, and the session is flagged in tblVaris_Capture_Session.
' GetSessionStartTime_VarisFamily supplies the session date, reading dctSessions instead of the
' database in testing mode.
Imports onco.business.Narratives
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.data.clsDataAccess
Imports onco.data.components
Imports onco.presentation
Imports onco.business

Partial Module modChargePull


    ''' <summary>
    ''' Maps a session serial to its start time; GetSessionStartTime_VarisFamily reads it only when
    ''' Settings.TestingVarisFamily is on, so in that mode each session billed must have an entry.
    ''' </summary>
    Private dctSessions As Generic.Dictionary(Of Int64, DateTime)

#Region "Varian Family"

    ''' <summary>
    ''' Bills one session unless CheckCancelation_VarisFamily reports it cancelled. With
    ''' Settings.CalculateCharges it bills a single calculated code; otherwise it bills each
    ''' recorded code row of the session. Exceptions are logged and rethrown, so the caller sees
    ''' every failure.
    ''' </summary>
    Private Sub BillVarisFamilySession(pSessionSer As Long, pActivityCaptureSer As Long, pPat As clsPatient, pPatSer As Long, pCourseSer As Long, pCourse As clsCourse)


        Try
            Dim IsVisionTrackCensus As Boolean = HasAttendingOncologistColumn()

            Dim CPTCode As String = ""
            Dim ParseCPTCode As String = ""
            Dim varCenter As Int64 = pCourse.CenterID

            ' New DateTime(0) is DateTime.MinValue; it is the fallback whenever a start time
            ' cannot be read, and it sorts before any real date.
            Dim BillDate As DateTime = New DateTime(0)
            Dim TreatmentSessionSer As DateTime = New DateTime(0)
            Dim varRadOnc As Int64 = Nothing


            Dim error_message As String = ""

            Dim DoctorSer As Long = Nothing
            Dim ParseLookupID As Long = Nothing
            Dim logFound As String = ""
            Dim blnSuccess As Boolean = False

            ' Sessions dated before this setting are skipped, so old history is never billed.
            BillDate = Settings.EarliestChargeCaptureDate

            If Not CheckCancelation_VarisFamily(pSessionSer) Then
                If Settings.CalculateCharges Then '---------------------CALCULATE CHARGES-----------------------
                    GarnolioLog(String.Format("Calculating charges {0}", pPatSer), "", "")

                    TreatmentSessionSer = GetSessionStartTime_VarisFamily(pSessionSer)

                    CPTCode = CalculateCPTCode_VarisFamily(pPat, pCourse, TreatmentSessionSer, pSessionSer)
                    ' The calculated branch always bills under the course's physician; only the
                    ' recorded-codes branch can take a physician from the session data.
                    DoctorSer = pCourse.PhysicianID

                    If TreatmentSessionSer >= BillDate Then
                        ' Nothing is billed when TreatmentMarked_V returns True for this session,
                        ' capture and code; blnSuccess then stays False and the session is not
                        ' flagged.
                        If Not TreatmentMarked_V(pSessionSer, pActivityCaptureSer, CPTCode) Then
                            Select Case CPTCode.Trim
                                Case "77417" 'PORT
                                    ' With AllowPort off the code is silently not billed, and
                                    ' blnSuccess stays False.
                                    If Settings.AllowPort Then blnSuccess = CheckPort_VarisFamily(TreatmentSessionSer, DoctorSer, pPat, pPatSer, pCourse)
                                Case "77280" 'BLOCK
                                    If Settings.AllowBlock Then blnSuccess = CheckBlock_VarisFamily(TreatmentSessionSer, DoctorSer, pPat, pPatSer, pSessionSer, pCourse)
                                Case "G0399" 'Stereotactic Guidance
                                    ' G0399 and G0340 have their own checks only in this branch;
                                    ' in the recorded-codes branch they fall to the additional-CPT
                                    ' list.
                                    blnSuccess = CheckStereotactic_VarisFamily(TreatmentSessionSer, DoctorSer, pPat, pPatSer, pCourse)
                                Case "G0340" 'SBRT
                                    blnSuccess = CheckSBRT_VarisFamily(TreatmentSessionSer, DoctorSer, pPat, pPatSer, pCourse)
                                Case "77401", "77402", "77403", "77404", "77406", "77407", "77408", "77409", "77411", "77412", "77413", "77414", "77416", "77418", "0073T" 'TDD-> HDR/BRT
                                    ' Treatment delivery codes go to CheckTx_VarisFamily, which
                                    ' also needs the center and the course serial.
                                    blnSuccess = CheckTx_VarisFamily(TreatmentSessionSer, CPTCode, pSessionSer, varCenter, DoctorSer, pPat, pPatSer, pCourseSer, pCourse)

                                Case Else
                                    ' CaptureAdditionalCPTs holds "CODE^LOOKUPID" pairs joined by
                                    ' "|". For example, "77300^5|77334^7" with CPT "77334" yields
                                    ' ParseCPTCode "77334" and ParseLookupID 7.
                                    Dim arrAdditionalCPTs() As String = Settings.CaptureAdditionalCPTs.Split("|"c)
                                    For idx As Integer = 0 To arrAdditionalCPTs.Length - 1
                                        Dim arrCPTParts() As String = arrAdditionalCPTs(idx).Split("^"c)
                                        ' Entries without exactly one "^" are ignored. The loop
                                        ' does not stop at a match, so if a code is listed twice
                                        ' the last entry's lookup ID wins.
                                        If arrCPTParts.Length = 2 Then
                                            ' Only the billed code is trimmed and upper-cased, so
                                            ' setting entries must already be upper-case and
                                            ' unpadded to match.
                                            If CPTCode.Trim.ToUpper = arrCPTParts(0) Then
                                                ParseCPTCode = arrCPTParts(0)
                                                ParseLookupID = CLngNull(Val(arrCPTParts(1)), 0)
                                            End If
                                        End If
                                    Next

                                    ' ParseCPTCode is non-empty only after a match. ParseLookupID
                                    ' starts at 0, so a matched code with lookup 0 still passes
                                    ' the >= 0 test.
                                    If ParseCPTCode <> "" And ParseLookupID >= 0 Then
                                        ' The lookup ID is narrowed to Integer and cast to
                                        ' eProcedureLookupID; success is judged only by the
                                        ' returned bill log ID being positive.
                                        Dim pEvent As clsProcedures.strctPatientEventStructure = pCourse.Procedures.AddPatientEvent(TreatmentSessionSer, CType(CIntNull(ParseLookupID, 0), clsProcedures.eProcedureLookupID), ParseCPTCode, 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, DoctorSer, True, "", "", "", -1, False, False, CIntNull(varCenter, 0), GarnoLio.MyGlobals.UserID, "", False, Nothing, "")
                                        If pEvent.lngBillLogID > 0 Then
                                            ' logFound feeds the tab-separated SUCCESS log line
                                            ' written after billing.
                                            logFound = CPTCode & " Additional CPT"
                                            blnSuccess = True
                                        Else
                                            logFound = CPTCode & " Additional CPT. An error occured submitting the charge."
                                            blnSuccess = False
                                        End If
                                    Else
                                        GarnolioLog(String.Format("{0} CPT not handled in GARNOLIO interface.", CPTCode), pPat.SSN, pPat.PrimaryID)
                                        blnSuccess = False
                                    End If
                            End Select
                        End If

                    Else
                        ' A session date that fails the earliest-date test is only logged, so it
                        ' stays unflagged.
                        GarnolioLog(String.Format("Session [{0}] Date [{1}] is less than the earliest charge date [{2}]", pSessionSer, TreatmentSessionSer, BillDate), "", "")
                    End If
                Else '---------------------PROCESS OLD CHARGES-----------------------




                    GarnolioLog(String.Format("Processing charges {0}", pPatSer), "", "")

                    ' The query depends on Settings.RVSystem; for a system outside the three
                    ' handled cases the SQL string is empty.
                    Dim pstrSQL As String = GetVarianChargePullTreatmentList_SQL(pSessionSer)
                    ShowSQL(pstrSQL)
                    Using rtSessions As DataTable = GetRVDT(pstrSQL, Settings, 0)
                        If Not rtSessions Is Nothing Then
                            For Each RVRecord As DataRow In rtSessions.Rows
                                ' A missing ActualStartDate becomes DateTime(0). The test below is
                                ' strictly greater, so a row dated exactly on the earliest date is
                                ' skipped here, although the calculated branch accepts it.
                                TreatmentSessionSer = CDateNull(RVRecord("ActualStartDate"), New DateTime(0))
                                If TreatmentSessionSer > BillDate Then

                                    ' The code is trimmed here, so the Select below compares it
                                    ' without Trim.
                                    CPTCode = CStrNull(RVRecord("strCPT"), "").Trim

                                    ' The activity capture serial is passed as 0, so the mark
                                    ' check here works by session and code only.
                                    If Not TreatmentMarked_V(pSessionSer, 0, CPTCode) Then


                                        ' Center and physician come from each recorded row,
                                        ' falling back to the course's values when the row gives
                                        ' none. Only the OPI query returns DoctorId and CourseSer.
                                        varCenter = get_VarisFamilyCenterID(CIntNull(RVRecord("DepartmentSer"), 0), pCourse.CenterID)
                                        ' Called with the resolved center before it is used for
                                        ' billing.
                                        PrintCenterWTMSettingsTestingMessage(varCenter)
                                        varRadOnc = CIntNull(RVRecord("Staff_ID"), 0)
                                        blnSuccess = False
                                        ' The DoctorId column exists only in the OPI query, so
                                        ' other systems pass "". The helper also gets the staff ID
                                        ' and falls back to the course physician.
                                        DoctorSer = get_VarisFamilyOncochartPhysicianID(CIntNull(RVRecord("Staff_ID"), 0), CStrNull(If(RVRecord.Table.Columns.Contains("DoctorId"), RVRecord("DoctorId"), ""), ""), pCourse.PhysicianID)

                                        Select Case CPTCode
                                            Case "77417" 'PORT
                                                If Settings.AllowPort Then blnSuccess = CheckPort_VarisFamily(TreatmentSessionSer, DoctorSer, pPat, pPatSer, pCourse)
                                            Case "77280" 'BLOCK
                                                If Settings.AllowBlock Then blnSuccess = CheckBlock_VarisFamily(TreatmentSessionSer, DoctorSer, pPat, pPatSer, pSessionSer, pCourse)
                                            Case "77401", "77402", "77403", "77404", "77406", "77407", "77408", "77409", "77411", "77412", "77413", "77414", "77416", "77418", "0073T" 'TDD-> HDR/BRT
                                                ' CourseSer is also OPI-only; other systems use the
                                                ' caller's course serial.
                                                blnSuccess = CheckTx_VarisFamily(TreatmentSessionSer, CPTCode, pSessionSer, varCenter, DoctorSer, pPat, pPatSer, CLngNull(If(RVRecord.Table.Columns.Contains("CourseSer"), RVRecord("CourseSer"), pCourseSer), 0), pCourse)

                                            Case Else
                                                ' Reset per row so a code matched on an earlier row
                                                ' cannot be billed again for a later, unmatched row.
                                                ParseCPTCode = ""
                                                Dim arrAdditionalCPTs() As String = Settings.CaptureAdditionalCPTs.Split("|"c)
                                                For idx As Integer = 0 To arrAdditionalCPTs.Length - 1
                                                    Dim arrCPTParts() As String = arrAdditionalCPTs(idx).Split("^"c)
                                                    If arrCPTParts.Length = 2 Then
                                                        If CPTCode.Trim.ToUpper = arrCPTParts(0) Then
                                                            ParseCPTCode = arrCPTParts(0)
                                                            ParseLookupID = CLngNull(Val(arrCPTParts(1)), 0)
                                                        End If
                                                    End If
                                                Next

                                                If ParseCPTCode <> "" And ParseLookupID >= 0 Then
                                                    Dim pEvent As clsProcedures.strctPatientEventStructure = pCourse.Procedures.AddPatientEvent(TreatmentSessionSer, CType(CIntNull(ParseLookupID, 0), clsProcedures.eProcedureLookupID), ParseCPTCode, 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, DoctorSer, True, "", "", "", -1, False, False, CIntNull(varCenter, 0), GarnoLio.MyGlobals.UserID, "", False, Nothing, "")
                                                    If pEvent.lngBillLogID > 0 Then
                                                        logFound = CPTCode & " Additional CPT"
                                                        blnSuccess = True
                                                    Else
                                                        logFound = CPTCode & " Additional CPT. An error occured submitting the charge."
                                                        blnSuccess = False
                                                    End If
                                                Else
                                                    GarnolioLog(String.Format("{0} CPT not handled in GARNOLIO interface.", CPTCode), pPat.SSN, pPat.PrimaryID)
                                                    blnSuccess = False
                                                End If

                                        End Select
                                        ' Each billed code is saved with its session, so it is not billed again.
                                        If blnSuccess Then SaveSessionCPT_VarisFamily(pSessionSer, CPTCode)

                                    End If

                                End If
                            Next
                        Else

                        End If
                    End Using

                End If

                ' logFound is empty unless the additional-CPT path ran; padding short values with
                ' a tab keeps the SUCCESS log columns aligned.
                If logFound.Length <= 7 Then logFound += vbTab
                ' In the recorded-codes branch, blnSuccess is the last checked row's result, and
                ' each billed row's code has already been saved above.
                If blnSuccess Then
                    GarnolioLog(String.Format("Saving to session {0} CPT Code : {1}", "", ""), "", "")
                    ' Delete-then-insert in SaveSessionCPT_VarisFamily makes this repeat save
                    ' harmless for a code already saved in the loop.
                    SaveSessionCPT_VarisFamily(pSessionSer, CPTCode)


                    ' The delete and insert run as one command list, leaving exactly one success
                    ' row for the session however often it is billed.
                    Dim pSQL As New Generic.List(Of String)
                    pSQL.Add(String.Format("DELETE FROM tblVaris_Capture_Session WHERE lngSession = {0}", pSessionSer))
                    pSQL.Add(String.Format("INSERT INTO tblVaris_Capture_Session (lngSession,blnSuccess) VALUES ({0},1)", pSessionSer))
                    SQLExecCmd(enumDatabaseRef.Oncology, pSQL, SQLExecutionType.ExecuteNonQuery, -1)

                    GarnolioLog(String.Format("SUCCESS: {0}{1}{2}{1}{3}", pPat.PrimaryID(), vbTab, TreatmentSessionSer, logFound), "", "")
                End If

            End If

        Catch ex As Exception
            ' The logged method name differs from this Sub's name, so search the log for
            ' "BillVarisSession".
            LogError(ex, "modChargePull", "BillVarisSession", "", "")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Builds the query listing a session's active procedure codes for the configured system.
    ''' Callers read the aliases strCPT, ActualStartDate, DepartmentSer and Staff_ID by name, so
    ''' they must not change. For a system not listed, the result stays "".
    ''' </summary>
    Private Function GetVarianChargePullTreatmentList_SQL(pSessionSer As Long) As String
        Try
            ' Assigning the function name sets the value returned when no Case matches.
            GetVarianChargePullTreatmentList_SQL = ""

            Select Case Settings.RVSystem
                Case eRVSystem.VarisFamily_Stx
                    ' The older form uses comma joins; DepartmentSer comes from ActivityCapture
                    ' here, but from ActivityInstance in the other two forms. DISTINCT collapses
                    ' rows repeated by the joins.
                    Dim pstrSQL As String = String.Format("SELECT DISTINCT " & _
                                                     "     pc.ProcedureCode as strCPT, " & _
                                                     "     aipc.FromDateOfService as dteDate, " & _
                                                     "    sa.ActualStartDate, " & _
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
                    ' The session serial is a Long, so formatting it into the SQL yields a plain
                    ' number.
                    Return pstrSQL

                Case eRVSystem.VarisFamily_News
                    ' The same columns as above, written with explicit JOINs, taking DepartmentSer
                    ' from the activity instance.
                    Dim pstrSQL As String = String.Format("SELECT DISTINCT " & _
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
                                                          "WHERE a.SessionSer={0} AND aipc.ObjectStatus= 'Active'", pSessionSer)
                    Return pstrSQL

                Case eRVSystem.VarisFamily_Stx_OPI

                    ' Adds DoctorId and CourseSer, which BillVarisFamilySession reads only when
                    ' present. The inner JOIN to Doctor drops rows whose attending oncologist has
                    ' no Doctor record.
                    Dim pstrSQL As String = String.Format("SELECT DISTINCT " & _
                                                     "     pc.ProcedureCode as strCPT, " & vbCrLf & _
                                                     "     aipc.FromDateOfService as dteDate, " & vbCrLf & _
                                                     "     sa.ActualStartDate, " & vbCrLf & _
                                                     "     ai.DepartmentSer, " & vbCrLf & _
                                                     "     ac.AttendingOncologistSer AS Staff_ID, " & vbCrLf & _
                                                     "     d.DoctorId, " & vbCrLf & _
                                                     "     ac.CourseSer " & vbCrLf & _
                                                     "FROM ActivitySession a " & vbCrLf & _
                                                     "JOIN ScheduledActivity sa ON a.ScheduledActivitySer = sa.ScheduledActivitySer " & vbCrLf & _
                                                     "JOIN ActInstProcCode aipc ON sa.ActivityInstanceSer=aipc.ActivityInstanceSer " & vbCrLf & _
                                                     "JOIN ActivityCapture ac ON aipc.ActivityInstanceSer=ac.ActivityInstanceSer " & vbCrLf & _
                                                     "JOIN ProcedureCode pc ON aipc.ProcedureCodeSer=pc.ProcedureCodeSer " & vbCrLf & _
                                                     "JOIN ActivityInstance ai ON ai.ActivityInstanceSer=sa.ActivityInstanceSer " & vbCrLf & _
                                                     "JOIN Doctor d ON d.ResourceSer=ac.AttendingOncologistSer " & vbCrLf & _
                                                     "WHERE a.SessionSer={0} " & vbCrLf & _
                                                     "AND aipc.ObjectStatus= 'Active'", pSessionSer)
                    Return pstrSQL

            End Select


        Catch ex As Exception
            ' Logged and rethrown, so a failure aborts the caller's session.
            LogError(ex, "modChargePull", "GetVarianChargePullTreatmentList_SQL", "", "")
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Records a billed code against the session and, separately, against the activity capture with
    ''' the current time. A serial of 0 or less skips its insert, and with neither positive nothing
    ''' runs. Errors are logged and swallowed, so callers carry on.
    ''' </summary>
    Private Sub SaveTreatment_V(pSessionSer As Long, pActivityCaptureSer As Long, pCPT As String)
        Try


            Dim pTreatSQL As New Generic.List(Of String)

            If CLngNull(pSessionSer, 0) > 0 Then
                ' Single quotes in the code are doubled for the SQL literal. The VALUES lists are
                ' positional, so they depend on each table's column order.
                pTreatSQL.Add(String.Format("INSERT INTO tblVaris_Capture_SessionCPT VALUES ({0},'{1}')", pSessionSer, Replace(pCPT, "'", "''")))
            End If

            If CLngNull(pActivityCaptureSer, 0) > 0 Then
                pTreatSQL.Add(String.Format("INSERT INTO tblVaris_CaptureActivityCPT VALUES ({0},'{1}','{2}')", pActivityCaptureSer, Replace(pCPT, "'", "''"), SysNow(eSysDateType.DateTime)))
            End If


            If pTreatSQL.Count > 0 Then SQLExecCmd(enumDatabaseRef.Oncology, pTreatSQL, SQLExecutionType.ExecuteNonQuery, -1)

        Catch ex As Exception
            LogError(ex, "modChargePull", "SaveTreatment_V", "", "")

        End Try
    End Sub

    ''' <summary>
    ''' Saves a billed code for a session. The delete first keeps at most one row per session and
    ''' code, so repeated calls do not duplicate it. Errors are logged and not rethrown, so a failed
    ''' save does not stop billing.
    ''' </summary>
    Private Sub SaveSessionCPT_VarisFamily(pSessionSer As Long, pCPT As String)
        Try

            Dim pSQL As New Generic.List(Of String)
            pSQL.Add(String.Format("DELETE FROM tblVaris_Capture_SessionCPT WHERE lngSessionSer={0} AND strCPT='{1}'", pSessionSer, Replace(pCPT, "'", "''")))
            pSQL.Add(String.Format("INSERT INTO tblVaris_Capture_SessionCPT VALUES ({0},'{1}')", pSessionSer, Replace(pCPT, "'", "''")))

            SQLExecCmd(enumDatabaseRef.Oncology, pSQL, SQLExecutionType.ExecuteNonQuery, -1)

        Catch ex As Exception
            LogError(ex, "modChargePull", "SaveSessionCPT_VarisFamily", "", "")

        End Try
    End Sub


    ''' <summary>
    ''' Returns the session's actual start time, or DateTime(0) if it is unknown or the read fails.
    ''' </summary>
    Private Function GetSessionStartTime_VarisFamily(pSessionSer As Long) As DateTime
        Try
            ' In testing mode a session missing from dctSessions throws; the catch below turns
            ' that into DateTime(0).
            If Settings.TestingVarisFamily Then Return dctSessions(pSessionSer)

            Dim strSql = String.Format("SELECT sa.ActualStartDate FROM ActivitySession asn JOIN ScheduledActivity sa ON sa.ScheduledActivitySer=asn.ScheduledActivitySer JOIN ActivityInstance ai ON ai.ActivityInstanceSer=sa.ActivityInstanceSer WHERE SessionSer={0}", pSessionSer)
            GetSessionStartTime_VarisFamily = New DateTime(0)

            Using dtSession = GetRVDT(strSql, Settings, 0)
                ' With several matching rows, the first one returned is used. The query has no
                ' ORDER BY, so the database decides which comes first; a null date also becomes
                ' DateTime(0).
                If dtSession.Rows.Count > 0 Then
                    GetSessionStartTime_VarisFamily = CDateNull(dtSession.Rows(0)("ActualStartDate"), New DateTime(0))
                End If
            End Using

        Catch ex As Exception
            ' The error is swallowed here, and the zero date makes the caller treat the session as
            ' too early.
            LogError(ex, "modChargePull", "ReadSessionStartTime_VarisFamily", "", "")
            Return New DateTime(0)
        End Try
    End Function

#Region "PORT"

    ''' <summary>
    ''' Bills the port code 77417 or opens a blank PORT narrative instead, depending on the
    ''' narrative billing method. It then runs the inpatient check. It returns True whichever path
    ''' ran, and False only when an exception is caught.
    ''' </summary>
    Private Function CheckPort_VarisFamily(pSessionStartDate As DateTime, pOCStaffKey As Long, pPat As clsPatient, pPatSer As Long, pCourse As clsCourse) As Boolean
        Try
            ' For a Long, Nothing equals 0, so a missing staff key falls back to the course
            ' physician.
            If pOCStaffKey = Nothing Then pOCStaffKey = pCourse.PhysicianID
            'CHECK NARR SETTINGS
            Select Case Narratives.NarrMethods.GetNarrBillMethod("PORT", "PORT", True)
                Case Narratives.eNarrBillMethod.Narr
                    Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, "PORT", "PORT", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.RadTx, pOCStaffKey, "")
                Case Narratives.eNarrBillMethod.OpenIfAvailable
                    ' OpenIfAvailable opens a narrative only for staff whose key text appears in
                    ' the PreferNarrativePORT setting; everyone else gets the charge directly.
                    If Settings("PreferNarrativePORT").Contains(pOCStaffKey.ToString) Then
                        Narratives.NarrMethods.CreateBlankNarr(pPat.SSN, "PORT", "PORT", pSessionStartDate, pCourse.CourseNumber, clsProcedures.eProcedureLookupID.RadTx, pOCStaffKey, "")
                    Else
                        ' The result of AddPatientEvent is not checked, so this path reports
                        ' success even if no bill log entry is created.
                        pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.RadTx, "77417", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, CIntNull(pOCStaffKey, 0), True, "", "", "", -1, False, False, pCourse.CenterID, GarnoLio.MyGlobals.UserID, "", False, Nothing, "")
                    End If
                Case Else
                    pCourse.Procedures.AddPatientEvent(pSessionStartDate, clsProcedures.eProcedureLookupID.RadTx, "77417", 1, 0, clsProcedures.eCPTValidationLevel.None, False, 0, 0, CIntNull(pOCStaffKey, 0), True, "", "", "", -1, False, False, pCourse.CenterID, GarnoLio.MyGlobals.UserID, "", False, Nothing, "")
            End Select
            ' Runs after either path, so the inpatient check applies whether a charge or a
            ' narrative was made.
            CheckAndMarkInpatient_VarisFamily(pPatSer, pPat, pSessionStartDate, pCourse)
            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckPort_VarisFamily", "", "")
            ' Returning False instead of rethrowing leaves the session unflagged, so it stays
            ' unbilled and the exception is only logged.
            Return False
        End Try
    End Function


#End Region

#End Region

End Module
