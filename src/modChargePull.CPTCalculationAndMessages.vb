' Works out the delivery CPT code for a treatment day, handles configured non-delivered procedure
' codes, builds the CPT filter list and decides the course modality, logging each step. The two
' calculators derive a code from field count, area count and energy, and always pass the result
' through the stored-code lookup, which replaces it with the latest CPT recorded for the patient
' and stage when one exists. The non-delivered pass reads completed procedure codes from the
' treatment system, turns each into a patient event unless one already exists for that day, and
' then stores the run date. The CPT list combines defaults, settings and component expiry into one
' comma-joined string of quoted codes. The remaining routines only format log text or send a
' notice.
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.data.clsDataAccess
Imports onco.business
Imports onco.data.components
Imports onco.presentation

Partial Module modChargePull
    ''' <summary>
    ''' Returns the code for one patient and treat date. An IMRT form short-cuts everything else.
    ''' Otherwise the fraction history for that day picks one row, GetCalculatedCPTCode maps it to a
    ''' code, and the stored-code lookup may replace the result. If no row is usable, the result
    ''' stays empty, and that empty value still reaches the lookup at the end. Exceptions are
    ''' rethrown to the caller.
    ''' </summary>
    Public Function CalculateAria11CPT(pPatSer As Integer, pTreatDate As Date, pPat As onco.presentation.clsPatient, pCourse As clsCourse) As String
        Try
            CalculateAria11CPT = ""
            Dim intIMRTFormID As Integer = CheckIMRTDosimetry(pPat.PatientID, pCourse.StageID, pTreatDate)

            ' A non-zero IMRT plan form ID takes the IMRT mapping and skips the field and
            ' energy query entirely. The charting-system override is still applied before
            ' returning.
            If intIMRTFormID <> 0 Then
                CalculateAria11CPT = MapIMRTCPT(pPat.PatientView, pTreatDate, intIMRTFormID)
                CalculateAria11CPT = GetCPTFromONCOCHARTModality(pPat, CalculateAria11CPT, pCourse)
                Exit Function
            End If

            ' The query counts history rows per fraction, energy and radiation type for the
            ' patient's TREATMENT deliveries. It keeps only groups whose end time, floored to
            ' midnight by the float cast, equals the treat date's short-date string. Energy is
            ' divided by 1000 in SQL, so a stored 6000 arrives as 6. Rows come back highest
            ' fraction first.
            Dim SQLstr As String = ""
            Dim intAreas As Integer = 0
            Dim intFldCt As Integer = 0
            Dim intEnergy As Integer = 0
            Dim strRadType As String = ""
            '08262021 Used CAST(FLOOR(CAST(a.TreatmentEndTime as FLOAT)) AS DateTime)
            SQLstr = String.Format(BuildSQL("SELECT COUNT(PatientId) AS FldCount, e.Energy/1000 AS Energy, ",
                                            "       e.RadiationType, a.FractionNumber ",
                                            "FROM   vv_RadiationHstry a ",
                                            "LEFT OUTER JOIN ExternalFieldCommonHstry b ON a.RadiationHstrySer = b.RadiationHstrySer ",
                                            "LEFT OUTER JOIN ExternalFieldHstry       c ON a.RadiationHstrySer = c.RadiationHstrySer ",
                                            "LEFT OUTER JOIN ExternalFieldCommon      d ON a.RadiationSer=d.RadiationSer ",
                                            "LEFT OUTER JOIN EnergyMode               e ON d.EnergyModeSer=e.EnergyModeSer ",
                                            "WHERE      a.PatientSer = {0} ",
                                            "AND        a.TreatmentDeliveryType = 'TREATMENT' ",
                                            "GROUP BY   a.FractionNumber, e.Energy, e.RadiationType, CAST(FLOOR(CAST(a.TreatmentEndTime as FLOAT)) AS DateTime) ",
                                            "HAVING     CAST(FLOOR(CAST(TreatmentEndTime as FLOAT)) AS DateTime) = '{1}' ",
                                            "ORDER BY   FractionNumber DESC "),
                                  pPatSer, pTreatDate.ToShortDateString)
            ShowSQL(SQLstr)

            ' Using disposes the table when the block ends, including when an exception is
            ' rethrown.
            Using lDT As DataTable = GetRVDT(SQLstr, Settings)
                If lDT IsNot Nothing Then
                    If lDT.Rows.Count > 0 Then
                        ' The distinct-fraction table is built only when there are two or more
                        ' rows. With a single row it stays Nothing, and the final Else branch uses
                        ' that row as one area.
                        Dim lDstDT As DataTable = Nothing
                        If lDT.Rows.Count > 1 Then
                            lDstDT = clsSharedMethod.GetDistinctValues(lDT, "FractionNumber")
                        End If
                        If lDstDT IsNot Nothing Then
                            ' One fraction with several energy or type groups counts each group as
                            ' an area and takes the group with the most fields. Example: groups
                            ' with FldCount 3 and 5 give intAreas 2 and intFldCt 5, with the
                            ' energy of the 5-field row. The strict comparison keeps the first of
                            ' tied rows.
                            If lDstDT.Rows.Count = 1 Then 'Get highest field count for the day
                                Dim lngHighestFieldCount As Integer = 0
                                Dim lDR As DataRow = Nothing
                                For Each dr As DataRow In lDT.Rows
                                    If CIntNull(dr("FldCount"), 0) > lngHighestFieldCount Then
                                        lDR = dr
                                        lngHighestFieldCount = CIntNull(dr("FldCount"), 0)
                                    End If
                                Next
                                ' lDR stays Nothing only when every row's FldCount is zero or
                                ' null, so nothing beat the starting value of 0.
                                If lDR IsNot Nothing Then
                                    intAreas = lDT.Rows.Count
                                    intFldCt = CIntNull(lDR("FldCount"))
                                    intEnergy = CIntNull(lDR("Energy"))
                                    strRadType = CStrNull(lDR("RadiationType"), "")
                                    CalculateAria11CPT = GetCalculatedCPTCode(intAreas, intFldCt, intEnergy, strRadType)
                                Else
                                    GarnolioLog("No row to evaluate.")
                                End If
                            ElseIf lDstDT.Rows.Count > 1 Then
                                Dim lDR As DataRow = lDT.Rows(0)
                                intAreas = 1
                                intFldCt = CIntNull(lDR("FldCount"))
                                intEnergy = CIntNull(lDR("Energy"))
                                strRadType = CStrNull(lDR("RadiationType"), "")
                                CalculateAria11CPT = GetCalculatedCPTCode(intAreas, intFldCt, intEnergy, strRadType)
                                lDR = Nothing
                            Else
                                GarnolioLog("No fraction to evaluate.")
                            End If
                        Else
                            Dim lDR As DataRow = lDT.Rows(0)
                            intAreas = 1
                            intFldCt = CIntNull(lDR("FldCount"))
                            intEnergy = CIntNull(lDR("Energy"))
                            strRadType = CStrNull(lDR("RadiationType"), "")
                            CalculateAria11CPT = GetCalculatedCPTCode(intAreas, intFldCt, intEnergy, strRadType)
                            lDR = Nothing
                        End If
                    Else
                        GarnolioLog("No treatment information found. [0]")
                    End If
                Else
                    GarnolioLog("No treatment information found. [Nothing]")
                End If
            End Using
            ' Every non-IMRT path ends here, so a stored code for the course wins even when the
            ' calculation produced nothing.
            CalculateAria11CPT = GetCPTFromONCOCHARTModality(pPat, CalculateAria11CPT, pCourse)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Five or more ports on exactly one area gives 77418 whatever the energy. Otherwise the
    ''' integer energy falls into one band: below 6, 6 to 10, 11 to 19, or 20 and up. Only the
    ''' lowest band depends on the RV family setting. Example: 5 ports on 2 areas at 15 gives 77414,
    ''' and 6 ports on 1 area at 15 gives 77418.
    ''' </summary>
    Private Function GetCalculatedCPTCode(pAreas As Integer, pPorts As Integer, pEnergy As Integer, Optional pRadType As String = "") As String
        Try
            GetCalculatedCPTCode = ""
            Dim SBRT As Boolean = False

            ' Calculate CPT Code based out of Fields, Areas Energy
            If pPorts >= 5 Then
                If pAreas = 1 Then
                    SBRT = True
                End If
            End If

            If SBRT Then
                GetCalculatedCPTCode = "77418"
            Else
                If pEnergy < 6 Then
                    If Settings.RVFamily = clsSettings.eRVFamily.ImpacFamily Then
                        GetCalculatedCPTCode = "77412"
                    Else
                        GetCalculatedCPTCode = "77401"
                    End If
                ElseIf pEnergy >= 6 And pEnergy <= 10 Then
                    GetCalculatedCPTCode = "77413"
                ElseIf pEnergy > 10 And pEnergy <= 19 Then
                    GetCalculatedCPTCode = "77414"
                ElseIf pEnergy >= 20 Then
                    GetCalculatedCPTCode = "77416"
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Gathers fields, energy and normalization method for the session. The area count uses the
    ''' series found for the date and patient. Unlike GetCalculatedCPTCode, an IMRT normalization
    ''' method with five or more fields also yields 77418 whatever the area count, and the lowest
    ''' energy band is always 77401. Example: 7 fields, 3 areas, method "ISO" and energy 18 give
    ''' 77414, but the same with an IMRT method gives 77418.
    ''' </summary>
    Private Function CalculateCPTCode_VarisFamily(ByVal pPat As onco.presentation.clsPatient, ByVal pCourse As clsCourse, ByVal pdteDate As Date, ByVal pSessionSer As Integer, ByVal pPatientSer As Integer) As String
        ' Purpose:          Calculates the CPT Code
        ' Detailed Note:    This function only calculates the CPT code for Varis System
        Dim lngFields As Integer = 0
        Dim lngEnergy As Integer = 0
        Dim lngAreas As Integer = 0
        Dim strMethod As String = ""
        Dim strCPT As String = ""
        Dim blnProbeTreatment As Boolean = False

        Try
            ' Get Field Count
            lngFields = GetFieldCount(pSessionSer)

            lngEnergy = GetEnergy(pSessionSer)
            lngAreas = GetAreaCount(pSessionSer, GetSeriesSer(pdteDate, pPatientSer))
            strMethod = CheckFldNormMethod(pSessionSer)

            PrintCalculationParameters(lngFields, lngAreas, lngEnergy, strMethod)

            ' The single Case covers five or more fields; with fewer fields the probe flag stays
            ' False and the code always comes from the energy bands.
            Select Case lngFields
                Case Is >= 5
                    If lngAreas = 1 Then
                        blnProbeTreatment = True
                    ElseIf strMethod.Contains("IMRT") Then
                        blnProbeTreatment = True
                    End If
            End Select

            ' IMRT SBRT
            If blnProbeTreatment Then
                strCPT = "77418"
            Else
                If lngEnergy < 6 Then
                    strCPT = "77401"
                ElseIf lngEnergy >= 6 AndAlso lngEnergy < 11 Then
                    strCPT = "77413"
                ElseIf lngEnergy >= 11 AndAlso lngEnergy < 20 Then
                    strCPT = "77414"
                Else
                    strCPT = "77416"
                End If
            End If

            GarnolioLog("Calculated CPT code prior to checking ONCOCHART modality: " & strCPT)

            ' The stored-code lookup runs after the calculated value is logged, so the log shows
            ' what was computed before any replacement.
            strCPT = GetCPTFromONCOCHARTModality(pPat, strCPT, pCourse)
            CalculateCPTCode_VarisFamily = strCPT
        Catch ex As Exception
            ' The error is logged here and then rethrown, so callers see the same exception.
            LogError(ex, "modChargePull", "CalculateCPTCode")
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the strCPT of the latest tblTreatmentDelivery row by dteEffective for the course's
    ''' patient and stage. A non-empty stored value replaces the calculated one, and an empty or
    ''' missing value keeps it. Example: calculated 77413 with stored 77414 returns 77414. A failed
    ''' lookup is logged and falls back to the passed code instead of propagating.
    ''' </summary>
    Private Function GetCPTFromONCOCHARTModality(pPat As onco.presentation.clsPatient, pstrCPT As String, pCourse As clsCourse) As String
        Try
            Dim strStoredCPT As String = ""
            Dim strSQL As String = String.Format("SELECT TOP 1 strCPT FROM tblTreatmentDelivery " &
                                                 "WHERE lngPatientID={0} AND lngStageID={1} " &
                                                 "ORDER BY dteEffective DESC ",
                                                 pCourse.PatientID, pCourse.StageID)
            ShowSQL(strSQL)

            strStoredCPT = GetFieldValue(Of String)("strCPT", enumDatabaseRef.ONCOCHART, strSQL)

            If strStoredCPT <> "" Then
                ' The comparison is an exact string match, so any difference in spacing or case
                ' counts as a mismatch and the stored value is returned.
                If strStoredCPT <> pstrCPT Then
                    GarnolioLog(String.Format("CheckModality: The calculated value of {0} does not match with {1}. Returning {1}", pstrCPT, strStoredCPT))
                    GetCPTFromONCOCHARTModality = strStoredCPT
                Else
                    GarnolioLog(String.Format("CheckModality: Match ({0})", pstrCPT))
                    GetCPTFromONCOCHARTModality = pstrCPT
                End If
            Else
                GarnolioLog(String.Format("CheckModality: Modality not found, using the calculated value ({0})", pstrCPT))
                'Modality Not Found, use the CPT generated from the diff Charge Pull
                GetCPTFromONCOCHARTModality = pstrCPT
            End If
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetCPTFromONCOCHARTModality", , String.Format("Returning the CPT passed in as the parameter {0}", pstrCPT))
            Return pstrCPT
        End Try
    End Function
    ''' <summary>
    ''' Each NonDeliveredProcedures entry is read as "code^lookupID". One query fetches completed
    ''' rows for all configured codes with service dates from the start of today up to now. Each row
    ''' becomes a patient event under the lookup ID paired with its code. The run date is stored
    ''' only after all entries are processed, because an exception jumps straight to the Catch,
    ''' which logs without rethrowing.
    ''' </summary>
    Public Sub ProcessNonDeliveredProcedures()
        Try
            ' The run time is captured once, so the query's upper bound and the stored run date
            ' are the same moment.
            Dim dteEffective As Date = SysNow(eSysDateType.DateTimeNow)

            GarnolioLog("Begin processing Non Delivered CPT codes and Procedures specified by the NonDeliveredProcedures INI setting")

            Dim CPTList As New System.Collections.Generic.List(Of String)

            'build array of procedures
            For Each Row As String In Settings.NonDeliveredProcedures
                ' Only the text before the caret goes into the IN list; an entry without a caret
                ' contributes the whole string.
                CPTList.Add(Row.Split("^"c)(0)) 'strip out procedurelookupID in 2nd element
            Next

            ' The IN clause is formed by joining the codes with "','" inside the outer quotes, so
            ' codes X1 and X2 become IN ('X1','X2'). The lower bound is a date-only string, so it
            ' starts at midnight of the run day.
            Dim SQLstr As String = String.Format(BuildSQL("SELECT ProcedureCode AS CPT,PatientSer,d.FromDateOfService,d.ToDateOfService,d.CompletedBy,d.CompletedDateTime,b.AttendingOncologistSer as StaffSer,f.DoctorId ResourceDoctorId,f2.DoctorId StaffDoctorId",
                                                          "FROM Course a",
                                                          "JOIN ActivityCapture b ON a.CourseSer=b.CourseSer",
                                                          "JOIN ActivityInstance c ON b.ActivityInstanceSer=c.ActivityInstanceSer",
                                                          "JOIN ActInstProcCode d ON c.ActivityInstanceSer=d.ActivityInstanceSer",
                                                          "JOIN ProcedureCode e ON d.ProcedureCodeSer=e.ProcedureCodeSer",
                                                          "JOIN Doctor f ON f.ResourceSer = b.ResourceSer",
                                                          "JOIN Doctor f2 ON f2.ResourceSer = b.AttendingOncologistSer",
                                                          "WHERE d.FromDateOfService >= '{0}'",
                                                          "AND   d.FromDateOfService <= '{1}'",
                                                          "AND   d.ObjectStatus <> 'Deleted'",
                                                          "AND   e.ProcedureCode IN ('{2}')",
                                                          "AND   (d.CompletedDateTime IS NOT NULL OR d.CompletedDateTime <> '')",
                                                          "ORDER BY d.CompletedDateTime").Replace("|", vbNewLine),
                                          dteEffective.ToString("yyyy-MM-dd"),
                                          dteEffective.ToString("yyyy-MM-dd HH:mm:ss"),
                                          Join(CPTList.ToArray, "','"))
            ShowSQL(SQLstr)

            Dim lDT As DataTable = GetRVDT(SQLstr, Settings)
            ' No completed rows means an early return, which also skips the run-date update at the
            ' end.
            If lDT.Rows.Count = 0 Then Return
            Dim lngPhysID As Long = 0
            Dim lngProcLogID As Long = 0
            Dim lCompleteDate As Date = #1/1/1900#
            Dim lPat As onco.presentation.clsPatient = Nothing

            ' Looping over the setting entries rather than the rows is what pairs each row with
            ' the lookup ID written next to its code.
            For Each pair As String In Settings.NonDeliveredProcedures

                Dim CPT As String = pair.Split("^"c)(0)
                ' The second caret field becomes the lookup ID, or 0 when it is not numeric. An
                ' entry with no caret throws here, which ends the whole run through the outer
                ' Catch.
                Dim ProcLookupID As onco.business.clsProcedures.eProcedureLookupID = CTNull(Of onco.business.clsProcedures.eProcedureLookupID)(CIntNull(pair.Split("^"c)(1), 0), Nothing)

                'look up CPT in datatable
                Dim rows() As DataRow = lDT.Select("CPT = '" & CPT & "'")

                For Each row As DataRow In rows
                    ' Only the calendar date is kept, so the duplicate check and the new event
                    ' both work per day. A null completion time becomes 1/1/1900.
                    lCompleteDate = CDateNull(row("CompletedDateTime"), #1/1/1900#).Date

                    'verify patient is current/active on the Started Course screen and process their non-delivered codes.
                    lPat = GetPatientFromPatientRow(GetPatientRecord_VarisFamily(CLngNull(row("PatientSer"))))
                    If lPat Is Nothing Then
                        GarnolioLog_Format("Could not find patient (PatientSer: {0}), skipping this CPT ({1} on {2})", CLngNull(row("PatientSer")), CPT, lCompleteDate.ToShortDateString)
                        Continue For
                    End If
                    lngPhysID = VarisFamilyOncochartPhysicianID(CIntNull(row("StaffSer")), CStrNull(row("StaffDoctorId")), _
                                                                    lPat.CurrentCourse.PhysicianID)

                    ' At most one event per lookup ID per completion date: an existing one cancels
                    ' this row.
                    If lPat.CurrentCourse.Procedures.DoesProcExist(ProcLookupID, lCompleteDate) Then
                        GarnolioLog_Format("Processing {0}...CANCELED. Procedure {0} already exists for {1}", CPT, lCompleteDate.ToShortDateString)
                        Continue For
                    End If

                    ' Success is judged only by a positive lngProcLogID on the returned event;
                    ' either outcome is just logged and the loop continues.
                    lngProcLogID = lPat.CurrentCourse.Procedures.AddPatientEvent(lCompleteDate, ProcLookupID, CPT, clsSharedMethod.eYesNo.Yes, 0, 0, , 0, 0, lngPhysID, True).lngProcLogID
                    If lngProcLogID > 0 Then
                        GarnolioLog_Format("Processing {0}...SUCCEEDED", CPT)
                    Else
                        GarnolioLog_Format("Processing {0}...FAILED", CPT)
                    End If
                Next
            Next
            'update the date
            UpdateDate(clsSettings.eCapturedDates.NonDeliveredProcedures, Settings.RVID, dteEffective)
        Catch ex As Exception
            LogError(ex, "modChargePull", "ProcessNonDeliveredProcedures")
        End Try
    End Sub
    ''' <summary>
    ''' In the template, {0} is a line break and {1} a tab, so each field sits on its own indented
    ''' line. A missing course logs a skip notice instead.
    ''' </summary>
    Private Sub PrintCourseHeaderMessage(pFoundStageID As Integer, pCourse As clsCourse)
        Try
            If pCourse IsNot Nothing Then
                Const strMsg As String = "{0}{1}{1}{1}{1}{1}Using Course:  {0}{1}" &
                                         "{1}{1}{1}{1}Stage ID:   {2}{0}{1}" &
                                         "{1}{1}{1}{1}Status:     {3}{0}{1}" &
                                         "{1}{1}{1}{1}Staged Date:{4}{0}{1}" &
                                         "{1}{1}{1}{1}EOT Marked  {5}{0}"

                GarnolioLog(String.Format(strMsg, vbNewLine, vbTab,
                                            pFoundStageID, pCourse.Status.ToString, pCourse.StageDate, pCourse.EOTDaily))
            Else
                GarnolioLog(String.Format("Could not find a stage table entry for the stage id {0}. Moving to the next record.", pFoundStageID))
            End If
        Catch ex As Exception
            ' Formatting failures are only logged, so a bad course value never stops the caller.
            GarnolioLog(String.Format("PrintCourseHeaderMessage: {0}", ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' InvalidStatus always logs the status. The notice is sent only when the status is Inactive
    ''' and at least one recipient exists. The recipient list is a new copy of the settings list, so
    ''' adding the attending physician leaves the settings unchanged. EOT only logs the
    ''' end-of-treatment date.
    ''' </summary>
    Private Sub PrintCourseStatusMessage(pMessageType As eCourseStatusType, pPrimaryID As String, pCurrentCourse As clsCourse)
        Try
            Select Case pMessageType
                Case eCourseStatusType.InvalidStatus
                    Dim lstatus = pCurrentCourse.Status
                    GarnolioLog(String.Format("This patient's current status is {0} and the center does not allow processing of treatments for patients that are not active. Please contact ONCOCHART support in order to change this setting.", AddSpacing(lstatus.ToString, False)))

                    Dim lUsers As New List(Of Integer)(Settings.SendInvalidPatientStatusMessageTo)

                    ' The attending physician is added to this message's copy of the recipients read from settings.
                    If Settings.SendInvalidPatientStatusMessageToAttending Then
                        lUsers.Add(pCurrentCourse.PhysicianID)
                    End If

                    If lstatus = clsCourse.eStageStatus.Inactive AndAlso lUsers.Count > 0 Then
                        'send message
                        ucMessageCompose.SendONCOCHARTMessage("GARNOLIO - Treatment Not Processed", _
                                                              "GARNOLIO did not process a treatment for " & _
                                                              pCurrentCourse.Patient.LastName_FirstName & " (" & pPrimaryID & _
                                                              ") because the patient's status is inactive. You will need to manually mark the procedure(s) for this patient until the status is changed.", _
                                                              lUsers)
                    End If
                Case eCourseStatusType.EOT
                    GarnolioLog(String.Format("This patient was marked EOT as of {0} and will not be processed.", pCurrentCourse.EOTDate))
            End Select
        Catch ex As Exception
            GarnolioLog(String.Format("PrintCourseStatusMessage: {0} : {1}{2}", ex.Message, vbNewLine, pMessageType))
        End Try
    End Sub
    Private Sub PrintVarisFamilyChargePullHeader(pSessionSer As Long, pUID As String, pCPT As String, pTreatmentDate As Date)
        Const strMsgFormat As String = "{0}{1}|**********Processing Session: {2}  UID: {3}   **********|" &
                                       "{0}{1}**********CPT Code: {4} ON Date: {5}**********{0}"

        ' The pipes and asterisk runs frame the session header so it stands out in the log; {0}
        ' and {1} are a line break and a tab.
        GarnolioLog(String.Format(strMsgFormat,
                                    vbNewLine, vbTab, pSessionSer, pUID, pCPT, pTreatmentDate))
    End Sub

    Private Sub PrintChargePullStatusMessage(ByVal pCurrentOfTotal As Integer, ByVal pTotalOfRecords As Integer)
        GarnolioLog(String.Format("|#########Record {0} of {1} Total#########|", pCurrentOfTotal, pTotalOfRecords))
    End Sub

    ''' <summary>
    ''' The template lines are joined with line breaks and formatted once, with {0} as a tab.
    ''' Example: 7 fields gives a line of three tabs followed by "Fields : 7".
    ''' </summary>
    Private Sub PrintCalculationParameters(pFields As Integer, pAreas As Integer, pEnergy As Integer, pMethod As String)
        Dim strParams As New List(Of String)
        Dim strMsg As String = ""

        With strParams
            .Add("{0}{0}{0}Calculation Parameters")
            .Add("{0}{0}{0}Fields : {1}")
            .Add("{0}{0}{0}Areas  : {2}")
            .Add("{0}{0}{0}Energy : {3}")
            .Add("{0}{0}{0}Method : {4}")
            .Add(" ")
        End With

        strMsg = String.Format(Join(strParams.ToArray, vbNewLine), vbTab, pFields, pAreas, pEnergy, pMethod)
        GarnolioLog(strMsg)
    End Sub

    Private Sub PrintCenterWTMSettingsTestingMessage(pTreatingCenterID As Long)

        Try
            ' Using disposes the center after logging. Any failure, including the lookup itself,
            ' logs a single NO RUN line instead.
            Using lCenter As onco.data.clsCenter = onco.data.clsCenter.GetCenter(CIntNull(pTreatingCenterID))
                GarnolioLog(New String("*"c, 30))
                With lCenter
                    GarnolioLog(String.Format("WeeklyManagement      :{0}", .WeeklyManagement))
                    GarnolioLog(String.Format("WTMComments           :{0}", .ReadCenterOption("WTMComments")))
                    GarnolioLog(String.Format("WTMUseFirstFXDate     :{0}", .ReadCenterOption("WTMUseFirstFXDate")))
                End With
                GarnolioLog(New String("*"c, 30))
            End Using
        Catch ex As Exception
            GarnolioLog("ShowCenterWTMSettingsTestingMessage:NO RUN")
        End Try


    End Sub
    ''' <summary>
    ''' Starts from the default list and appends user codes as written, without adding quotes or
    ''' removing duplicates. Additional codes are quoted and deduplicated. Code groups for expired
    ''' components are then removed. Removal matches only the quoted form, and List.Remove drops
    ''' only the first occurrence of a code. The result is one comma-joined string of codes.
    ''' </summary>
    Private Function GetFullCPTList() As String
        Dim lList As List(Of String)
        Dim strList As String
        Try

            lList = GetDefaultCPTSelectList()

            If Settings.UserReqCPTs <> "" Then
                GarnolioLog("UserReqCPTs: " & Settings.UserReqCPTs)

                For Each strCPT As String In Settings.UserReqCPTs.Split(","c)
                    If strCPT <> "" Then
                        lList.Add(strCPT)
                    End If
                Next
            End If

            If Settings.CaptureAdditionalCPTs <> "" Then
                GarnolioLog("CaptureAdditionalCPTs: " & Settings.CaptureAdditionalCPTs)
                Dim CPT As String
                For Each pair As String In Settings.CaptureAdditionalCPTs.Split("|"c)
                    ' Each additional entry keeps the text before its first caret. An entry
                    ' without a caret makes Substring throw, and the error is logged and rethrown.
                    CPT = pair.Substring(0, pair.IndexOf("^"c))
                    ' Quoting first lets the Contains check and the later removals compare against
                    ' the same quoted form the defaults use.
                    If Not CPT.StartsWith("'") Then CPT = "'" & CPT & "'"
                    If Not lList.Contains(CPT) Then
                        lList.Add(CPT)
                    End If
                Next
            End If

            If clsModular.Expired(clsModular.eComponentType.HybridCodeSetsEnabled) Then
                Dim CPTArray() As String = {"'77520'", "'77522'", "'77523'", "'77525'"}
                For Each CPT As String In CPTArray
                    lList.Remove(CPT)
                Next
            End If
            If clsModular.Expired(clsModular.eComponentType.ChargePullForSBRTCodes) Then
                Dim CPTArray() As String = {"'G0339'", "'G0340'", "'77372'", "'77373'", "'61793'", "'77371'", "'77432'"}
                For Each CPT As String In CPTArray
                    lList.Remove(CPT)
                Next
            End If
            If clsModular.Expired(clsModular.eComponentType.Brachy) Then
                ' Every code whose description contains "brachy" is removed from the list when the
                ' brachy component has expired.
                For Each r As DataRow In GetDT(enumDatabaseRef.ONCOCHARTReadOnly, "SELECT strCPT FROM tblCPTCode WHERE strDescription LIKE '%brachy%' GROUP BY strCPT").Rows
                    lList.Remove("'" & CStrNull(r("strCPT")) & "'")
                Next
            End If

            strList = String.Join(",", lList.ToArray)
            GarnolioLog("CPT List: " & strList)
            Return strList
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetCPTInStringList")
            ' The error is logged and then rethrown, so the caller never gets a partial list.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Every entry is a quoted code ready for a SQL IN list. The optional groups are appended
    ''' without deduplication, so '77315' and '77307' appear twice when both ISO dose and proton are
    ''' enabled.
    ''' </summary>
    Private Function GetDefaultCPTSelectList() As List(Of String)
        Try
            Dim lList As New List(Of String)

            With lList
                .AddRange({"'77401'", "'77402'", "'77403'", "'77404'", "'77406'",
                                  "'77407'", "'77408'", "'77409'", "'77411'", "'77412'",
                                  "'77413'", "'77414'", "'77416'", "'77418'", "'0073T'",
                                  "'G6003'", "'G6004'", "'G6005'", "'G6006'", "'G6007'",
                                  "'G6008'", "'G6009'", "'G6010'", "'G6011'", "'G6012'",
                                  "'G6013'", "'G6014'", "'77385'", "'77386'", "'G6015'", "'G6016'"})
            End With

            If Settings.AllowPort Then
                lList.Add("'77417'") '12/14/10, Missed Adding Port to Default CPT Selection List
            End If

            If Settings.AllowBlock Then
                lList.Add("'77280'")
            End If

            If Settings.AllowISODose Then
                lList.AddRange({"'77315'", "'77307'"}) 'add ISO Dose codes
            End If

            If Settings.AllowSBRT Then
                lList.AddRange({"'G0339'", "'G0340'", "'77373'"})
            End If

            If Settings.HDRBrachyTx Then
                lList.AddRange({"'77785'", "'77786'", "'77787'"})
            End If

            If Settings.AllowProton Then
                lList.AddRange({"'77315'", "'77307'", "'77520'", "'77522'", "'77523'", "'77525'"})
            End If
            Return lList
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Starts with the modality parsed from the code. When delivery rows exist on or before the
    ''' date and the parsed value differs from the course modality, the update is suppressed, and
    ''' with CalculateCharges on the course value is returned instead. Example: parsed A with course
    ''' B returns B when CalculateCharges is on, A when it is off, and neither case calls
    ''' SetModality. On any error the course modality is returned.
    ''' </summary>
    Public Function GetCurrentModality(pPat As onco.presentation.clsPatient, pdteDate As Date, pCPT As String, pCourse As clsCourse) As onco.business.clsCourse.eModality
        Try
            Dim runUpdate As Boolean = True

            ' The date is inserted with Date's default string form, and the newest row comes first
            ' because of the descending order.
            Dim lSQL As String = String.Format("SELECT * FROM tblTreatmentDelivery WHERE lngPatientID = {0} AND lngStageID = {1} AND dteEffective <= '{2}' ORDER BY dteEffective DESC", pPat.PatientID, pCourse.StageID, pdteDate)
            Using lDT As DataTable = GetDT(enumDatabaseRef.ONCOCHART, lSQL)

                Dim lModality As clsCourse.eModality = ParseModalityForGarnolio(pCPT, pPat, pCourse)

                If lDT Is Nothing Then
                    GarnolioLog(String.Format("There is no modality set for this patient and course with an effective date range less than {0}. GarnoLio will return the modality {1}", pdteDate, lModality))
                Else
                    If lDT.Rows.Count < 1 Then
                        GarnolioLog(String.Format("There is no modality set for this patient and course with an effective date range less than {0}. GarnoLio will return the modality {1}", pdteDate, lModality))
                    Else
                        If lModality <> pCourse.Modality Then
                            If Settings.CalculateCharges Then
                                lModality = pCourse.Modality
                            End If

                            GarnolioLog(String.Format("The patient's modality has already been set to {0}. GarnoLio will use {1} and will not update this value.", pCourse.Modality, lModality))
                            runUpdate = False
                        End If
                    End If
                End If

                ' SetModality runs only when the center pulls modality and no mismatch with an
                ' existing delivery row was found.
                If Settings.PullModality Then
                    If runUpdate Then
                        GarnolioLog("This center has opted to have GarnoLio set the modality for patient their patients.")
                        SetModality(lModality, pCPT, pPat, pCourse)
                    End If
                End If

                Return lModality
            End Using

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetCurrentModality")
            Return pCourse.Modality
        End Try
    End Function

End Module
