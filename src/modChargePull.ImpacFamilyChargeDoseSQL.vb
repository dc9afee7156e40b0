' Builds the SQL text for pulling charge rows and for pulling treatment dose rows within a
' start-to-end window, choosing the query by the source system in Settings.RVSystem. The charge
' query joins Charge to CPT, and in most branches to Dose_Hst, and keeps only rows whose CPT code
' is in the configured list. The dose query reads Dose_Hst rows with Fractions_Tx above zero, in
' most branches joined to TxField. Both functions only return a string: they read Settings,
' execute nothing, and log then rethrow any exception.
Imports onco.data
Imports onco.data.clsDataAccess

Partial Module modChargePull

    ''' <summary>
    ''' Returns the charge query for the configured system, or an empty string when RVSystem, or for
    ''' LANTIS the query number, matches no case. Each system bounds the window differently, so the
    ''' same start and end can select different rows.
    ''' </summary>
    Private Function GetChargePullSQL_ImpacFamily_PullCharges(pdteStart As Date, pdteEnd As Date) As String

        Try
            ' The returned list is placed verbatim inside IN (...) in every branch, so it must
            ' already be a comma-separated SQL value list.
            Dim strCPTList As String = GetFullCPTList()

            ' Used only by LANTIS query 2, whose lines are joined with CRLF before formatting.
            Dim lstSQL As New List(Of String)

            Dim strSQL As String = ""
            ' Filter fragments stay empty unless their setting is filled in, so an empty setting
            ' adds no condition.
            Dim strAdditionalMachIDFilter As String = ""
            Dim strADO_Sql_FilterPatID As String = ""
            Dim strADO_SQL_FilterInstID As String = ""
            Dim strSysDate_yyyyMMdd As String = ""

            Select Case Settings.RVSystem
                Case enumDatabaseRef.Impac_bridge_SQLServer
                    ' Date and time are formatted separately because the WHERE tests Proc_Date and
                    ' Proc_Time as separate columns. In both SELECTs, a row on the start date
                    ' must be at or after the start time, and a row on the end date at or before
                    ' the end time.
                    Dim strADO_PullStartDate_yyyyMMdd As String = Format(pdteStart, "yyyy-MM-dd")
                    Dim strADO_PullStartTime_HHmmss As String = Format(pdteStart, "HH:mm:ss")
                    Dim strADO_PullEndDate_yyyyMMdd As String = Format(pdteEnd, "yyyy-MM-dd")
                    Dim strADO_PullEndTime_HHmmss As String = Format(pdteEnd, "HH:mm:ss")
                    ' The UNION has two branches. The first takes charges that have matching
                    ' Dose_Hst rows, with the treatment date and time and Days_Units as Qty. The
                    ' second takes every charge in the window with Fractions_Tx -1, Qty 1 and the
                    ' procedure date and time. The branches differ in those columns, so a charge
                    ' with dose history comes back from both branches. Example: a start at
                    ' 08:00:00 on day D keeps a D row at 09:00:00 and drops one at 07:59:59.
                    strSQL = String.Format("SELECT DISTINCT cg.HSP_Code,cg.CHG_ID, cg.Pat_ID1 AS PatientId, c.CPT_Code, dh.Fractions_Tx," &
                                           "(Concat(Concat(Convert(dh.Tx_Date, SQL_CHAR), ' '), Convert(dh.Tx_Time, SQL_CHAR))) AS dteDate," &
                                           "cg.Staff_ID,Days_Units AS Qty  " &
                                           "FROM Charge cg, CPT c, Dose_Hst dh WHERE (cg.PRS_ID = c.PRS_ID) AND (cg.CHG_ID = dh.CHG_ID AND dh.Pat_ID1 = cg.Pat_ID1) " &
                                           "AND (((Proc_Date = '{0}'AND Proc_Time >= '{1}') OR Proc_Date > '{0}') AND ((Proc_Date = '{2}' AND Proc_Time <= '{3}') OR Proc_Date < '{2}')) " &
                                           "AND cg.CPT_Code IN ({4}) UNION SELECT DISTINCT cg.HSP_Code,cg.CHG_ID, cg.Pat_ID1 AS PatientId, c.CPT_Code, -1 AS Fractions_Tx," &
                                           "(Concat(Concat(Convert(cg.Proc_Date, SQL_CHAR), ' '), Convert(cg.Proc_Time, SQL_CHAR))) AS dteDate,cg.Staff_ID,1 as Qty " &
                                           "FROM Charge cg, CPT c WHERE cg.PRS_ID = c.PRS_ID AND (((Proc_Date = '{0}' AND Proc_Time >= '{1}') OR Proc_Date > '{0}') AND ((Proc_Date = '{2}' AND Proc_Time <= '{3}') " &
                                           "OR Proc_Date < '{2}')) AND CPT_Code IN ({4}) ORDER BY cg.Pat_ID1,dteDate ",
                                           strADO_PullStartDate_yyyyMMdd, strADO_PullStartTime_HHmmss, strADO_PullEndDate_yyyyMMdd, strADO_PullEndTime_HHmmss,
                                           strCPTList)
                Case enumDatabaseRef.LANTIS_Bridge
                    '09/24/2011
                    Dim strADO_PullStartDate_yyyyMMdd As String = ""
                    Dim strADO_PullEndDate_yyyyMMdd As String = ""

                    ' The setting is inserted as-is into IN (...), so it must hold a ready SQL
                    ' list of patient ids.
                    If Settings.Charge_ImportPatIDFilter <> "" Then
                        strADO_Sql_FilterPatID = String.Format(" AND cg.Pat_ID1 IN ({0})", Settings.Charge_ImportPatIDFilter)
                    Else
                        strADO_Sql_FilterPatID = ""
                    End If


                    ' Only query numbers 1, 2 and 3 build SQL. Any other value leaves strSQL
                    ' empty.
                    Select Case Settings.CPQueryNumber_LANTIS
                        'Lantis Charge Query.
                        Case "1"
                            'Lantis Charge Query. DO NOT DELETE.
                            strADO_PullStartDate_yyyyMMdd = Format(pdteStart, "yyyy-MM-dd HH:mm:ss")
                            ' Both bounds carry a time because this query compares whole date-time
                            ' text. That comparison orders correctly only if the converted
                            ' Proc_Date and Proc_Time text follows the same yyyy-MM-dd HH:mm:ss
                            ' layout.
                            strADO_PullEndDate_yyyyMMdd = Format(pdteEnd, "yyyy-MM-dd HH:mm:ss")
                            strSQL = String.Format("SELECT DISTINCT cg.CHG_ID,cg.Pat_ID1 AS PatientId, c.CPT_Code," &
                                                   "dh.Fractions_Tx,(Concat(Concat(Convert(cg.Proc_Date,SQL_CHAR), ' '),Convert(cg.Proc_Time,SQL_CHAR))) AS dteDate," &
                                                   "cg.Staff_ID,cg.Days_Units AS Qty,dh.Modality,cg.HSP_Code " &
                                                   "FROM Charge cg " &
                                                   "LEFT JOIN CPT c ON cg.HSP_Code=c.HSP_Code " &
                                                   "LEFT JOIN Dose_Hst dh ON cg.CHG_ID=dh.CHG_ID " &
                                                   "WHERE (Concat(Concat(Convert(cg.Proc_Date, SQL_VARCHAR),' '),Convert(cg.Proc_Time,SQL_VARCHAR))) >='{0}' AND   " &
                                                   "(Concat(Concat(Convert(cg.Proc_Date, SQL_VARCHAR),' '),Convert(cg.Proc_Time,SQL_VARCHAR))) <='{1}' AND   " &
                                                   "(c.CPT_Code IN ({2}) OR c.HSP_Code='IMRT Tx') {3}" &
                                                   "ORDER BY cg.Pat_ID1,dteDate ",
                                                   strADO_PullStartDate_yyyyMMdd,
                                                   strADO_PullEndDate_yyyyMMdd,
                                                   strCPTList,
                                                   strADO_Sql_FilterPatID)
                            '10/20/2004
                            'Lantis Charge Query Instance dev versions.
                        Case "2"

                            ' The start has no time part. Any date-time text on the start day is
                            ' longer than this prefix, so it compares greater and the whole start
                            ' day is included. The end keeps its time, so rows after that time on
                            ' the end day are excluded.
                            strADO_PullStartDate_yyyyMMdd = Format(pdteStart, "yyyy-MM-dd")
                            strADO_PullEndDate_yyyyMMdd = Format(pdteEnd, "yyyy-MM-dd HH:mm:ss")
                            strSysDate_yyyyMMdd = Format(clsSharedMethod.SysDate(clsSharedMethod.eSysDateType.Server), "yyyy-MM-dd")
                            ' Charges whose HSP_Code is IMRT TX are reported under CPT code 77418.
                            lstSQL.Add("SELECT IF(c.HSP_Code='IMRT TX','77418',c.CPT_Code) CPT_Code, 0 Fractions_Tx, '' Modality, ")
                            lstSQL.Add("       cg.Pat_ID1 AS PatientID, cg.HSP_Code,")
                            lstSQL.Add("       cg.Staff_ID,cg.Days_Units Qty,cg.CHG_ID,")
                            lstSQL.Add("       RTRIM(CONCAT(CONCAT(CONVERT(cg.Proc_Date,SQL_CHAR),' '),CONVERT(cg.Proc_Time,SQL_CHAR))) dteDate ")
                            lstSQL.Add("FROM   Charge cg ")
                            lstSQL.Add("LEFT   JOIN CPT c ON c.HSP_Code=cg.HSP_Code ")
                            lstSQL.Add("WHERE  CONCAT(CONCAT(CONVERT(cg.Proc_Date,SQL_CHAR),' '),CONVERT(cg.Proc_Time,SQL_CHAR)) >= '{0}' ")
                            lstSQL.Add("AND    CONCAT(CONCAT(CONVERT(cg.Proc_Date,SQL_CHAR),' '),CONVERT(cg.Proc_Time,SQL_CHAR)) <= '{1}' ")
                            ' A row qualifies by a listed CPT code or by an HSP_Code that equals
                            ' the IMRT identifier, compared in lower case on both sides so the
                            ' match ignores case.
                            lstSQL.Add("AND   (c.CPT_Code IN ({3}) ")
                            lstSQL.Add("       OR LOWER(c.HSP_Code)='{4}') ")
                            ' The patient filter is added as its own line just before ORDER BY, so
                            ' it stays inside the WHERE clause.
                            If strADO_Sql_FilterPatID <> "" Then lstSQL.Add(strADO_Sql_FilterPatID)
                            lstSQL.Add("ORDER  BY cg.Proc_Date,cg.Proc_Time")

                            ' The argument order matches the placeholders used: the start and end
                            ' bounds, then the CPT list as {3} and the lowered IMRT identifier as
                            ' {4}.
                            strSQL = String.Format(String.Join(vbCrLf, lstSQL.ToArray), strADO_PullStartDate_yyyyMMdd,
                                                   strADO_PullEndDate_yyyyMMdd, strSysDate_yyyyMMdd, strCPTList, Settings.IMRTIdentifier.ToLower)

                        Case "3"
                            'Lantis Charge Query Instance DEV version dated: 01-13-2016
                            strADO_PullStartDate_yyyyMMdd = Format(pdteStart, "yyyy-MM-dd")
                            ' Both bounds are dates only, and the end is pushed one day ahead and
                            ' made exclusive. Example: an end on day D at 17:30 becomes Proc_Date
                            ' < D+1, so all of day D is included. The start time is ignored.
                            strADO_PullEndDate_yyyyMMdd = Format(DateAdd(DateInterval.Day, 1, pdteEnd), "yyyy-MM-dd")


                            ' Charges whose HSP_Code is IMRT Tx are mapped to CPT 77418 and also
                            ' admitted by the OR test, even without a listed CPT code.
                            strSQL = String.Format("SELECT DISTINCT cg.CHG_ID,cg.Pat_ID1 AS PatientId,IF(cg.HSP_CODE='IMRT Tx','77418',c.CPT_Code) AS CPT_Code," &
                                                   "dh.Fractions_Tx,(Concat(Concat(Convert(cg.Proc_Date,SQL_CHAR), ' '),Convert(cg.Proc_Time,SQL_CHAR))) AS dteDate," &
                                                   "cg.Staff_ID,cg.Days_Units AS Qty,dh.Modality,cg.HSP_Code " &
                                                   "FROM Charge cg " &
                                                   "LEFT JOIN CPT c ON cg.HSP_Code=c.HSP_Code " &
                                                   "LEFT JOIN Dose_Hst dh ON cg.CHG_ID=dh.CHG_ID " &
                                                   "WHERE cg.Proc_Date >='{0}' AND   " &
                                                   "cg.Proc_Date <'{1}' AND   " &
                                                   "(c.CPT_Code IN ({2}) OR c.HSP_Code='IMRT Tx') {3}" &
                                                   "ORDER BY cg.Pat_ID1,cg.Proc_Date,cg.Proc_Time ",
                                                   strADO_PullStartDate_yyyyMMdd,
                                                   strADO_PullEndDate_yyyyMMdd,
                                                   strCPTList,
                                                   strADO_Sql_FilterPatID)
                    End Select
                    '10/23/2009 Added logic where CPT code 77418 is sent through because IMRT HSP_Code does not have an approved CPT code.
                Case enumDatabaseRef.MOSAIQ_Bridge
                    ' Each MOSAIQ filter fragment ends with a line break. A blank setting leaves
                    ' its placeholder (3, 4 or 5) empty.
                    If Settings.MOS_IgnoreMachIDs <> "" Then strAdditionalMachIDFilter = String.Format(" AND cg.Location_ID NOT IN ({0}) {1}", Settings.MOS_IgnoreMachIDs, vbCrLf)
                    If Settings.Charge_ImportPatIDFilter <> "" Then strADO_Sql_FilterPatID = String.Format(" AND cg.Pat_ID1 IN ({0}) {1} ", Settings.Charge_ImportPatIDFilter, vbCrLf)
                    ' The institution id is inserted unquoted, so the setting must be a valid SQL
                    ' value on its own.
                    If Settings.InstIDFilter <> "" Then strADO_SQL_FilterInstID = String.Format(" AND cg.Inst_ID={0} {1}", Settings.InstIDFilter, vbCrLf)
                    ' MOSAIQ selects on Edit_DtTm, when the charge was last edited, not on
                    ' Proc_DtTm. The window runs from midnight of the start date to midnight after
                    ' the end date, exclusive, so the times in both bounds are ignored. COALESCE
                    ' turns a missing dose row or staff id into -1 or 0.
                    strSQL = String.Format(BuildSQL("SELECT DISTINCT ",
                                                    "    cg.HSP_Code, cg.CHG_ID, cg.Pat_ID1 AS PatientId,",
                                                    "    c.CPT_Code,COALESCE(dh.Modality_Enum,-1) AS Modality_Enum,",
                                                    "    COALESCE(cg.Staff_ID,0) AS Staff_ID,COALESCE(dh.Fractions_Tx, -1) AS Fractions_Tx,",
                                                    "    cg.Proc_DtTm AS dteDate, Days_Units AS Qty, cg.Location_ID, cg.IsInPatient ",
                                                    "FROM Charge cg ",
                                                    "INNER JOIN CPT c ON cg.PRS_ID = c.PRS_ID ",
                                                    "LEFT JOIN Dose_Hst dh ON cg.CHG_ID = dh.CHG_ID AND dh.Pat_ID1 = cg.Pat_ID1 ",
                                                    "WHERE (cg.Edit_DtTm >= '{0}') ",
                                                    "AND   (cg.Edit_DtTm <  '{1}') ",
                                                    "AND   CPT_Code IN ({2}) ",
                                                    " {3} {4} {5} ",
                                                    " ORDER BY cg.Pat_ID1,cg.Proc_DtTm "),
                                           pdteStart.ToString("yyyy-MM-dd"),
                                           pdteEnd.Date.AddDays(1).ToString("yyyy-MM-dd"),
                                           strCPTList,
                                           strAdditionalMachIDFilter,
                                           strADO_Sql_FilterPatID,
                                           strADO_SQL_FilterInstID)
            End Select
            Return strSQL
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetChargePullSQL_ImpacFamily_PullCharges", "", "")
            ' Throw rethrows the same exception, so callers see the failure instead of an empty
            ' query.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the treatment dose query for the configured system, or an empty string when RVSystem
    ''' matches no case. Every branch keeps only dose rows with Fractions_Tx above zero.
    ''' </summary>
    Private Function GetChargePullSQL_ImpacFamily_CalculateCharges(pdteStart As Date, pdteEnd As Date) As String
        '---------------------------------------------------- 
        'PURPOSE: Retrieve SQL total machine minutes by radiation oncologist entered for this time period.
        'MODIFICATIONS: 12/10/2008
        '----------------------------------------------------
        Try
            Dim strSQL_PatIDFilter As String = ""
            Dim strSQL As String = ""
            Dim strADO_PullStartDate_yyyyMMdd As String = ""
            Dim strADO_PullStartTime_HHmmss As String = ""
            Dim strADO_PullEndDate_yyyyMMdd As String = ""

            ' Uses alias d and is inserted only by the OC-table Impac query below. The other
            ' branches ignore it.
            If Settings.Charge_ImportPatIDFilter <> "" Then strSQL_PatIDFilter = String.Format(" AND d.Pat_ID1 IN ({0})", Settings.Charge_ImportPatIDFilter)
            Select Case Settings.RVSystem
                Case enumDatabaseRef.Impac_bridge_SQLServer
                    ' ImpacUsesOCTables picks a query with SQL Server syntax (CONVERT with styles
                    ' 121 and 108, + for concatenation) instead of the bridge's SQL_CHAR
                    ' conversions.
                    If Settings.ImpacUsesOCTables Then

                        'PURPOSE: Pulls radiation therapy dose information between the range of pdteStart and pdteEnd.
                        'DATE: September 03, 2010
                        strADO_PullStartDate_yyyyMMdd = Format(pdteStart, "yyyy-MM-dd HH:mm:ss")
                        ' The start keeps its time and is compared with the joined Tx_Date and
                        ' Tx_Time. The end is a date only tested against Tx_Date with <=, so every
                        ' treatment on the end day is included whatever its time.
                        strADO_PullEndDate_yyyyMMdd = Format(pdteEnd, "yyyy-MM-dd")
                        strSQL = String.Format("SELECT d.CHG_ID,t.MLC_Points,d.Modality,d.Fractions_Tx," &
                                               "d.Pat_ID1 as PatientID,Convert(VARCHAR(10),d.Tx_Date, 121) + ' ' + Convert(VARCHAR(11),d.Tx_Time, 108) AS dteDate," &
                                               "1 as Qty,d.Staff_ID " &
                                               "FROM Dose_Hst d JOIN TxField t ON d.FLD_ID=t.FLD_ID WHERE d.Fractions_Tx > 0 AND  " &
                                               "(d.Tx_Date + ' ' + d.Tx_Time) >= '{0}' AND   " &
                                               "d.Tx_Date <= '{1}' {2} ORDER BY PatientID, Tx_Date,Tx_Time ",
                                               strADO_PullStartDate_yyyyMMdd,
                                               strADO_PullEndDate_yyyyMMdd,
                                               strSQL_PatIDFilter)
                        Return strSQL
                    Else
                        ' The dates bound Tx_Date inclusively. The separate start time applies
                        ' only on the start day through the test "Tx_Date > start OR Tx_Time >=
                        ' start time". Example: a start at 08:00:00 drops a 07:30:00 treatment on
                        ' the start day but keeps one at 07:30:00 the next day. The end time is
                        ' never used.
                        strADO_PullStartDate_yyyyMMdd = Format(pdteStart, "yyyy-MM-dd")
                        strADO_PullEndDate_yyyyMMdd = Format(pdteEnd, "yyyy-MM-dd")
                        strADO_PullStartTime_HHmmss = Format(pdteStart, "HH:mm:ss")

                        'PURPOSE: Pulls all doses that have Fractions_TX greater than 0. These represent Tx dose data.
                        'UPDATED: 09/13/2004
                        strSQL = String.Format("SELECT DISTINCT d.CHG_ID,t.MLC_Points,d.Modality,d.Fractions_Tx,d.Pat_ID1 as PatientID,(Concat(Concat(Convert(d.Tx_Date, SQL_CHAR), ' '), Convert(d.Tx_Time, SQL_CHAR))) AS dteDate,1 as Qty,d.Staff_ID " &
                                               "FROM Dose_Hst d,TxField t WHERE d.FLD_ID = t.FLD_ID " &
                                               "AND d.Pat_ID1 = t.Pat_ID1 AND d.Fractions_Tx > 0 AND " &
                                               "(d.Tx_Date >='{0}' AND " &
                                               "d.Tx_Date <='{1}') AND " &
                                               "(d.Tx_Date >'{0}' OR d.Tx_Time >='{2}') " &
                                               "ORDER BY PatientID, Tx_Date,Tx_Time ",
                                               strADO_PullStartDate_yyyyMMdd, strADO_PullEndDate_yyyyMMdd, strADO_PullStartTime_HHmmss)
                        Return strSQL
                    End If
                Case enumDatabaseRef.LANTIS_Bridge
                    '01/07/2013

                    strADO_PullStartDate_yyyyMMdd = Format(pdteStart, "yyyy-MM-dd")
                    ' The end is moved one day ahead and tested with <, which includes the whole
                    ' end day. This branch reads Dose_Hst alone, so it returns no MLC column.
                    strADO_PullEndDate_yyyyMMdd = Format(DateAdd(DateInterval.Day, 1, pdteEnd), "yyyy-MM-dd")
                    ' Only rows on the start day are checked against this time, through the OR
                    ' test in the query.
                    strADO_PullStartTime_HHmmss = Format(pdteStart, "HH:mm:ss")
                    'PURPOSE: Pulls all doses that have Fractions_TX greater than 0. These represent Tx dose data.
                    strSQL = String.Format("SELECT DISTINCT Modality,Fractions_Tx, Pat_ID1 as PatientId,CONVERT(Tx_Date,SQL_VARCHAR) + ' ' + " &
                                           "CONVERT(Tx_Time,SQL_VARCHAR) AS dteDate,1 AS Qty,CHG_ID,Staff_ID " &
                                           "FROM Dose_Hst d WHERE Fractions_Tx > 0 AND " &
                                           "(Tx_Date >= '{0}' AND " &
                                           "Tx_Date <   '{1}') AND " &
                                           "(Tx_Date > '{0}' OR CONVERT(Tx_Time,SQL_VARCHAR) >='{2}') ORDER BY PatientId, Tx_Date ",
                                           strADO_PullStartDate_yyyyMMdd, strADO_PullEndDate_yyyyMMdd, strADO_PullStartTime_HHmmss)
                    Return strSQL

                Case enumDatabaseRef.MOSAIQ_Bridge

                    ' The start is a date only, so treatments from midnight of the start day
                    ' onward are included whatever time pdteStart carries.
                    strADO_PullStartDate_yyyyMMdd = Format(pdteStart, "yyyy-MM-dd")
                    ' Tx_DtTm must be before midnight after the end date, so the end time is
                    ' ignored. Example: an end on day D at 17:30 still keeps a treatment at 22:00
                    ' on day D.
                    strADO_PullEndDate_yyyyMMdd = Format(DateAdd(DateInterval.Day, 1, pdteEnd), "yyyy-MM-dd")
                    strSQL = String.Format("SELECT DISTINCT d.DHS_ID,t.MLC,d.Modality_Enum,d.Fractions_Tx,d.Pat_ID1 as PatientId,d.Tx_DtTm as dteDate," &
                                           "1 AS Qty, d.Staff_Id, d.IsInPatient, d.CHG_ID " &
                                           "FROM Dose_Hst d, TxField t WHERE d.FLD_ID = t.FLD_ID AND d.Pat_ID1 = t.Pat_ID1 AND d.Fractions_Tx > 0 AND " &
                                           "(d.Tx_DtTm >= '{0}' AND " &
                                           "d.Tx_DtTm <   '{1}') ORDER BY PatientId, Tx_DtTm ",
                                           strADO_PullStartDate_yyyyMMdd, strADO_PullEndDate_yyyyMMdd)

                    Return strSQL
            End Select
            ' Reached only when RVSystem matches none of the three cases, and then returns the
            ' empty string.
            Return strSQL
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetChargePullSQL_ImpacFamily_CalculateCharges", "", "")
            Throw
        End Try
    End Function

End Module
