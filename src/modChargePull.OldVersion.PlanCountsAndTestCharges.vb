' Provides helpers for the charge pull that query the treatment database for per-session and
' per-day figures, plus routines that feed fixed sample charge rows into ProcessAria11Charges.
' Each of the three session helpers formats a session serial into one SQL statement, reads a
' single column back through GetFieldValue_RV and rethrows any error.
' CalcCharges_ImpacFamily_MaxFields picks its table and date filter from Settings.RVSystem and
' counts one day's treated fields. Each test routine builds one SELECT per sample row, joins them
' with UNION and passes the resulting table to ProcessAria11Charges. The IMRT routine first sets
' the module-level Settings, which InsertMissingPatient reads when the sample patient is missing.
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.data.clsDataAccess

Partial Module modChargePull

    ''' <summary>
    ''' Members carry explicit numbers, so adding or reordering members does not change the values
    ''' already in use.
    ''' </summary>
    Public Enum eBridgeNarrTypes As Integer
        SIM = 3
        Port = 10
        STEO = 14
        ElectronUse = 46
    End Enum
    ''' <summary>
    ''' Explicit numbers here too, fixed regardless of member order.
    ''' </summary>
    Public Enum eElectronUse As Integer
        Start = 0
        Use = 1
        Halt = 2
    End Enum


    ''' <summary>
    ''' Returns the highest energy among the fields delivered in the given session, divided by 1000;
    ''' for example, a largest stored Energy of 18000 yields 18. When no row matches, the 0 passed
    ''' to CIntNull is the fallback.
    ''' </summary>
    Private Function GetEnergy(pSessionSer As Long) As Integer
        Try

            Dim lstSQL As New List(Of String)
            Dim strSQL As String = ""
            Dim intReturn As Integer = 0
            With lstSQL
                .Add("SELECT MAX(Energy)/1000 AS Energy ")
                .Add("FROM   EnergyMode e ")
                .Add("JOIN   Field f ON f.EnergyModeSer=e.EnergyModeSer ")
                .Add("JOIN   SessionField sf ON sf.RadiationSer=f.RadiationSer ")
                .Add("JOIN   TreatmentFieldHstry t ON t.RadiationSer=sf.RadiationSer ")
                .Add("WHERE  t.SessionSer={0} ")
                ' Ties each session-field row to the same session as the history row, so the
                ' field's appearances in other sessions are not joined.
                .Add("AND    sf.SessionSer=t.SessionSer ")
                ' The WHERE already fixes a single session, so grouping leaves at most one row.
                .Add("GROUP  BY t.SessionSer")
                ' The serial is a Long, so {0} formats as plain digits and needs no quotes.
                strSQL = String.Format(Join(.ToArray, vbCrLf), pSessionSer)
                ShowSQL(strSQL)
                intReturn = CIntNull(GetFieldValue_RV("Energy", strSQL, Settings), 0)
            End With
            Return intReturn
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' For example, if one history row matches 3 session fields and another matches 2, the result
    ''' is 3.
    ''' </summary>
    Private Function GetAreaCount(pSessionSer As Long) As Integer
        Try

            Dim lstSQL As New List(Of String)
            Dim strSQL As String = ""
            Dim intReturn As Integer = 0
            With lstSQL
                ' Counts joined session-field rows per history row and keeps the largest count. No
                ' rows returns 0. The counts are taken in a subquery, as an aggregate cannot hold
                ' another.
                .Add("SELECT MAX(AreaCount) AS AreaCount FROM (SELECT COUNT(*) AS AreaCount ")
                .Add("FROM   TreatmentFieldHstry t ")
                .Add("JOIN   SessionField f ON f.RadiationSer=t.RadiationSer ")
                .Add("WHERE  t.SessionSer={0} ")
                ' Same-session filter as in GetEnergy, so field rows from other sessions that
                ' share a RadiationSer are not counted.
                .Add("AND    t.SessionSer=f.SessionSer ")
                .Add("GROUP  BY t.TreatmentFieldHstrySer) c ")
                strSQL = String.Format(Join(.ToArray, vbCrLf), pSessionSer)
                ShowSQL(strSQL)
                intReturn = CIntNull(GetFieldValue_RV("AreaCount", strSQL, Settings), 0)
            End With
            Return intReturn
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the normalization method of the session's fields whose MUpGy is above 0, or an empty
    ''' string when none match. DISTINCT collapses repeats, but fields with differing methods still
    ''' give several rows, and the result is taken as a single value of the FldNormMethod column.
    ''' </summary>
    Private Function CheckFldNormMethod(pSessionSer As Long) As String
        Try

            Dim lstSQL As New List(Of String)
            Dim strSQL As String = ""
            Dim strReturn As String = ""
            With lstSQL
                .Add("SELECT DISTINCT FldNormMethod ")
                .Add("FROM   SessionField s ")
                .Add("JOIN   Field f ON f.RadiationSer=s.RadiationSer ")
                .Add("WHERE  SessionSer={0} ")
                .Add("AND    MUpGy>0")
                strSQL = String.Format(Join(.ToArray, vbCrLf), pSessionSer)
                ShowSQL(strSQL)
                strReturn = CStrNull(GetFieldValue_RV("FldNormMethod", strSQL, Settings), "")
            End With
            Return strReturn
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Counts the patient's treated fields for the day of pdteTxDate, with the table and columns
    ''' chosen by Settings.RVSystem. The count comes from the Ports column of the first row, or 0
    ''' when no table or no row comes back. Errors are logged and then rethrown.
    ''' </summary>
    Private Function CalcCharges_ImpacFamily_MaxFields(pintPat_ID1 As Integer, pdteTxDate As Date) As Integer
        Try
            ' Read with a default of False; only the RVSystem 6 branch uses it.
            Dim blnUseOCTables = GarnolioReadINI_RV_Setting("ImpacUsesOCTables", False, 0)

            Dim intFields As Integer = 0
            ' In the system 8 branch strLT holds the exclusive upper bound and strGT the lower
            ' bound. In branches 7 and 6 the roles swap: strLT holds the treatment day and strGT
            ' the next day.
            Dim strLT As String = "" ' Less than
            Dim strGT As String = "" ' Greater than
            Dim strDateComp As String = ""
            Dim strTimeComp As String = ""
            Dim strSQL As String = ""

            Select Case Settings.RVSystem

                Case 8
                    'This uses the Tx Field table
                    'Note, this doesn't check for names, such as there is in "things to not bill"
                    ' From midnight of the day up to midnight of the next.
                    strLT = Format(DateAdd(DateInterval.Day, 1, pdteTxDate), "yyyy-MM-dd")
                    ' Both bounds use yyyy-MM-dd, so the time part is dropped. A treatment at
                    ' 07:00 gives that day's midnight as the lower bound and the next midnight as
                    ' the exclusive upper bound.
                    strGT = Format(pdteTxDate, "yyyy-MM-dd")

                    strSQL = String.Format("SELECT COUNT(*) as [Ports]" &
                               "FROM TxField " &
                               "WHERE   Pat_ID1 = {0} " &
                               "AND Start_DtTm < '{1}' AND Start_DtTm >= '{2}' ", pintPat_ID1, strLT, strGT)

                Case 7
                    'This uses the DoseHst table and its date/times are slightly different
                    strLT = Format(pdteTxDate, "yyyy-MM-dd")
                    strGT = Format(DateAdd(DateInterval.Day, 1, pdteTxDate), "yyyy-MM-dd")

                    ' The time of pdteTxDate in 24-hour, zero-padded form, such as 07:00:00. It is
                    ' compared as text against the converted Tx_Time.
                    strTimeComp = Format(pdteTxDate, "HH:mm:ss")

                    'Note, this doesn't check for names, such as there is in "things to not bill"
                    ' Not lt next day, in same day test for time >= hour
                    strSQL = String.Format("SELECT COUNT(*) AS Ports " &
                                    "FROM Dose_Hst " &
                                    "WHERE  Pat_ID1 = {0} " &
                                    "AND (Tx_Date >= '{1}' AND CONVERT(Tx_Time,SQL_VARCHAR) >='{2}')" &
                               "AND  Tx_Date <  '{3}' ", pintPat_ID1, strLT, strTimeComp, strGT)
                Case 6
                    strLT = Format(pdteTxDate, "yyyy-MM-dd")
                    strGT = Format(DateAdd(DateInterval.Day, 1, pdteTxDate), "yyyy-MM-dd")

                    strTimeComp = Format(pdteTxDate, "HH:mm:ss")
                    'Note, this doesn't check for names, such as there is in "things to not bill"
                    ' Not lt next day, in same day test for time >= hour
                    If blnUseOCTables Then
                        strSQL = String.Format("SELECT COUNT(*) AS [Ports] " &
                                   "FROM TxField " &
                                   "WHERE    Pat_ID1 = {0} " &
                                   "AND Start_Date >= '{1}'AND Start_Date  < '{2}' ", pintPat_ID1, strLT, strGT)
                    Else
                        ' Otherwise the same date-and-time test as branch 7 is applied, using
                        ' TxField's Start_Date and Start_Time.
                        strSQL = String.Format("SELECT COUNT(*) AS [Ports] " &
                                   "FROM TxField " &
                                   "WHERE    Pat_ID1 =  {0} " &
                                        "AND (Start_Date >= '{1}' " &
                                        "AND CONVERT(Start_Time,SQL_VARCHAR) >='{2}') " &
                                        "AND Start_Date <   '{3}' ", pintPat_ID1, strLT, strTimeComp, strGT)
                    End If
            End Select

            Using dt As DataTable = GetRVDT(strSQL, Settings, 0)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        intFields = CIntNull(dt.Rows(0)("Ports"), 0)
                    End If
                End If
            End Using

            Return intFields

        Catch ex As Exception
            LogError(ex, "modChargePull", "CalcCharges_ImpacFamily_MaxFields", "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds five sample charge rows for one fixed course and patient on consecutive days, unions
    ''' them into a table and runs ProcessAria11Charges on it. Errors are logged and not rethrown,
    ''' so a caller never sees an exception. The query runs with cSet, and the module-level Settings
    ''' is not assigned here.
    ''' </summary>
    Public Sub InsertTestingCharges_SBRT(cSet As clsSettings)
        Try
            Dim strCPT As String = "G0340"
            Dim lngCourseSer As Long = 100555
            Dim lngPatSer As Long = 16461
            Dim dteRadOnc As Date = CDateNull("2013-08-19", #1/1/1900#)
            Dim lngSessionSer As Long = 0
            Dim lngActivityInstanceSer As Long = 0
            Dim lngDepartmentSer As Long = 1
            Dim lngAttOncSer As Long = 1133
            Dim strDrID As String = "DRTST"
            Dim strPtID As String = "E000000101"

            Dim intDatesToInsert As Integer = 5
            Dim lstSQL As New List(Of String)

            For intD As Integer = 0 To intDatesToInsert - 1
                ' The five rows land on five days in a row from 2013-08-19: 08-19 to 08-23.
                If intD > 0 Then dteRadOnc = dteRadOnc.AddDays(1)
                ' One millisecond reading times 100, 10 and 1 sums to 111 times that reading. For
                ' example, 250 ms gives 100000 + 25000 + 2500 + 250 = 127750, so values fall
                ' between 100000 and 210889 when all three reads agree.
                lngSessionSer = 100000 + CIntNull((Math.Round(CDec(Now.Millisecond), 0) * 100), 0) + CIntNull((Math.Round(CDec(Now.Millisecond), 0) * 10), 0) + CIntNull(Math.Round(CDec(Now.Millisecond), 0), 0)

                ' Same 111-times-millisecond scheme, based at 200000.
                lngActivityInstanceSer = 200000 + CIntNull((Math.Round(CDec(Now.Millisecond), 0) * 100), 0) + CIntNull((Math.Round(CDec(Now.Millisecond), 0) * 10), 0) + CIntNull(Math.Round(CDec(Now.Millisecond), 0), 0)

                ' TreatmentDate goes in quoted, as the date's default string form.
                lstSQL.Add(String.Format("SELECT '{0}' AS strCPT,{1} as CourseSer,{2} AS PatientSer,'{3}' AS TreatmentDate,
        {4} AS SessionSer, {5} AS ActivityInstanceSer,{6} AS DepartmentSer,
        {7} AS AttendingOncologistSer, '{8}' AS DoctorId,'{9}' AS PatientId ", strCPT, lngCourseSer, lngPatSer, dteRadOnc, lngSessionSer, lngActivityInstanceSer, lngDepartmentSer, lngAttOncSer, strDrID, strPtID))
            Next

            ' UNION drops duplicate rows, but each row has a different TreatmentDate, so all five
            ' remain.
            Using dt As DataTable = GetRVDT(Join(lstSQL.ToArray, " UNION "), cSet, 0)
                ProcessAria11Charges(dt, CDateNull("2013-08-19", #1/1/1900#), CDateNull("2013-08-25", #1/1/1900#), CDateNull("2012-01-01", #1/1/1900#), False)
            End Using
        Catch ex As Exception
            LogError(ex, "modChargePull", "InsertTestingCharges", "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds one sample charge row per date from LoadTestingTreatmentDates, adds the sample
    ''' patient first when tblPatient lacks it, and runs ProcessAria11Charges on the rows ordered by
    ''' treatment date. Errors are logged, not rethrown.
    ''' </summary>
    Public Sub InsertTestingCharges_IMRT(cSet As clsSettings)
        Try
            ' InsertMissingPatient reads the module-level Settings, so it is assigned before the
            ' patient check.
            Settings = cSet
            Dim strCPT As String = "77418"
            Dim lngCourseSer As Long = 103351
            Dim lngPatSer As Long = 16372
            Dim dteRadOnc As Date = CDateNull("2013-08-27", #1/1/1900#)
            Dim dteTxDate As Date
            Dim lngSessionSer As Long = 0
            Dim lngActivityCaptureSer As Long = 0
            Dim lngActivityInstanceSer As Long = 0
            Dim lngDepartmentSer As Long = 1
            Dim lngAttOncSer As Long = 1133
            Dim strDrID As String = "DRTST"
            Dim strPtID As String = "E000000102"

            Dim intDatesToInsert As Integer = 0
            Dim lstSQL As New List(Of String)

            Dim dteSessions As List(Of Date) = LoadTestingTreatmentDates()
            ' One row per date; the fifteen dates listed give 15 rows.
            intDatesToInsert = dteSessions.Count

            Dim lstLatSessions As New List(Of Long)
            Dim L As Long = 3002760
            For intS As Integer = 0 To intDatesToInsert - 1
                ' Only even indexes above 0 get a session number, equal to the base plus the
                ' index: index 2 gives 3002762 and index 4 gives 3002764, while index 0 and odd
                ' indexes get 0. The list holds one entry per date, so the later loop can index it
                ' by intD.
                If intS > 0 And intS Mod 2 = 0 Then
                    lstLatSessions.Add(L + intS)
                Else
                    lstLatSessions.Add(0)
                End If
            Next

            Dim CourseActivityCaptureID As Long = 4030922
            Dim lstCourseActivityCaptureSers As New List(Of Long)
            ' One capture number per date, counting up from the base: index 0 gives 4030922 and
            ' index 14 gives 4030936.
            For i As Integer = 0 To lstLatSessions.Count - 1
                lstCourseActivityCaptureSers.Add(CourseActivityCaptureID + i)
            Next

            ' The patient is added only when this lookup by strPrimaryID reports no row, so
            ' repeated runs reuse the existing patient.
            If GetEOF(enumDatabaseRef.RVDatabase, String.Format("SELECT * FROM tblPatient WHERE strPrimaryID='{0}'", strPtID)) Then
                'Insert a patient row
                InsertMissingPatient(strPtID)
            End If

            For intD As Integer = 0 To intDatesToInsert - 1
                lngSessionSer = lstLatSessions(intD)

                lngActivityCaptureSer = lstCourseActivityCaptureSers(intD)
                dteTxDate = dteSessions(intD)


                ' Same 111-times-millisecond scheme as the SBRT routine, based at 200000.
                lngActivityInstanceSer = 200000 + CIntNull((Math.Round(CDec(Now.Millisecond), 0) * 100), 0) + CIntNull((Math.Round(CDec(Now.Millisecond), 0) * 10), 0) + CIntNull(Math.Round(CDec(Now.Millisecond), 0), 0)


                ' TreatmentDate is cast to DATETIME here, so the ORDER BY below sorts by date and
                ' time rather than as text.
                lstSQL.Add(String.Format("SELECT '{0}' AS strCPT,{1} as CourseSer,{2} AS PatientSer,CAST('{3}' AS DATETIME) AS TreatmentDate,
        {4} AS SessionSer, {5} AS ActivityInstanceSer,{6} AS DepartmentSer,
        {7} AS AttendingOncologistSer, '{8}' AS DoctorId,'{9}' AS PatientId,{10} AS ActivityCaptureSer ", strCPT, lngCourseSer, lngPatSer, dteTxDate, lngSessionSer, lngActivityInstanceSer, lngDepartmentSer, lngAttOncSer, strDrID, strPtID, lngActivityCaptureSer))
            Next


            ' Rows are joined by UNION plus a line break, and one ORDER BY applies to the whole
            ' union.
            Dim strSQL = $"{Join(lstSQL.ToArray, " UNION " & vbCrLf)}{vbCrLf}{"ORDER BY TreatmentDate"}"
            ShowSQL(strSQL)

            Using dt As DataTable = GetRVDT(strSQL, cSet, 0)
                ProcessAria11Charges(dt, CDateNull("2013-08-19", #1/1/1900#), CDateNull("2013-08-25", #1/1/1900#), CDateNull("2012-01-01", #1/1/1900#), False)
            End Using
        Catch ex As Exception
            LogError(ex, "modChargePull", "InsertTestingCharges", "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns fifteen fixed treatment timestamps in ascending order, each at 07:00:00. Their count
    ''' sets how many rows the IMRT routine builds.
    ''' </summary>
    Private Function LoadTestingTreatmentDates() As List(Of Date)
        Dim L As New List(Of Date)
        L.Add(CDateNull("2013-08-27 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-08-28 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-08-29 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-08-30 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-03 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-04 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-05 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-06 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-09 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-10 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-11 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-12 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-13 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-16 07:00:00", #1/1/1900#))
        L.Add(CDateNull("2013-09-17 07:00:00", #1/1/1900#))
        Return L
    End Function
    ''' <summary>
    ''' Looks up the patient whose configured ID column equals pPatientID and hands each row to
    ''' ProcessPatient_PublicAccessTest with the module-level Settings. With no ID column configured
    ''' it logs and returns False, and errors are logged and also give False.
    ''' </summary>
    Private Function InsertMissingPatient(pPatientID As String) As Boolean
        Try
            Dim strSQL As String = ""
            If Settings.RVIDField = "" Then
                GarnolioLog("There is no RV ID field", "", "")
                Return False
            End If

            ' Single quotes in the ID are doubled so it stays one SQL literal, so ab'c becomes
            ' ab''c. The LEFT JOINs can repeat a patient once per address or payor, but only
            ' patient columns and constants are selected, so DISTINCT folds those repeats into one
            ' row.
            strSQL = String.Format("SELECT DISTINCT A.PatientSer AS Ser,COALESCE(A.SSN,'') AS SSN,COALESCE(PatientId,'') AS PatID,COALESCE(PatientId2,'') AS PatID2, COALESCE(NULL,'') AS AcctNum, 
                A.Sex,A.DateOfBirth,A.CreationDate,A.LastName,A.FirstName,A.MiddleName 
FROM Patient A 
LEFT JOIN PatientAddress AB ON AB.PatientSer = A.PatientSer 
LEFT JOIN Address B ON B.AddressSer=AB.AddressSer 
LEFT JOIN PatientPayor C ON C.PatientSer = A.PatientSer 
WHERE {0} = '{1}'
ORDER BY Ser ", Settings.RVIDField, Replace(pPatientID, "'", "''"))
            Using dt As DataTable = GetRVDT(strSQL, Settings, 0)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        ' Rows are handled in ascending Ser order, as set by the ORDER BY.
                        For Each dr As DataRow In dt.Rows
                            ProcessPatient_PublicAccessTest(dr, Settings)
                        Next
                    End If
                End If
            End Using


        Catch ex As Exception
            LogError(ex, "modChargePull", "InsertMissingPatient", "", "")
            Return False
        End Try
    End Function
End Module
