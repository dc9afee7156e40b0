Imports onco.data
Imports onco.business
Imports onco.presentation

''' <summary>
''' Dosimetry: reads the delivered dose of a patient's course from the RV database and records it in the chart.
''' The RV gives one row per delivery and site (Varis: each reference point's RefPointHstry.ActualDose; Impac: each
''' treated day of a Dose_Hst site, at the site's Dose_Tx). The chart keeps the course's dose to date per site in
''' tblDose and, with TrackingDailyDose, each day's dose per site in tblDoseDaily. The callers run these when
''' [Settings] WriteDosage is on.
''' </summary>
Public Module modDosage

    ''' <summary>
    ''' Records the dose of pSite ("" for every site) delivered up to pDate for the course, and with TrackingDailyDose the
    ''' dose of that day.
    ''' </summary>
    Public Sub GetCurrentDosage(pPatientID As Integer, pCourse As clsCourse, pRVPatientID As Long, pSite As String, pDate As Date)
        Try
            If pCourse Is Nothing Then Exit Sub
            Dim lstDeliveries As List(Of DataRow) = ReadDeliveries(pRVPatientID).Where(Function(r) CDate(r("TxDate")).Date <= pDate.Date AndAlso (pSite = "" OrElse CStr(r("Site")) = pSite)).ToList
            SaveTotals(pPatientID, pCourse, lstDeliveries)
            If GarnoLio.Settings.TrackingDailyDose Then SaveDay(pPatientID, pCourse, lstDeliveries.Where(Function(r) CDate(r("TxDate")).Date = pDate.Date).ToList, pDate.Date)
        Catch ex As Exception
            GarnoLio.LogError(ex, "modDosage", "GetCurrentDosage")
        End Try
    End Sub

    ''' <summary>Records the course's dose to date for each of the patient's sites.</summary>
    Public Sub ProcessDoses(pRVPatientID As Long, pPat As clsPatient, pCourse As clsCourse)
        Try
            If pPat Is Nothing OrElse pCourse Is Nothing Then Exit Sub
            SaveTotals(pPat.PatientID, pCourse, ReadDeliveries(pRVPatientID))
        Catch ex As Exception
            GarnoLio.LogError(ex, "modDosage", "ProcessDoses")
        End Try
    End Sub

    ''' <summary>The patient's deliveries in the RV database: Site, TxDate, Dose (one row per delivery and site).</summary>
    Private Function ReadDeliveries(pRVPatientID As Long) As List(Of DataRow)
        Dim oSet As clsSettings = GarnoLio.Settings
        Dim strSQL As String
        If oSet.RVFamily = clsSettings.eRVFamily.ImpacFamily Then
            ' Each field of a day has its own Dose_Hst row: one row per site and treated day, at its last treatment time.
            strSQL = String.Format(GarnoLio.BuildSQL("SELECT s.Site_Name AS Site, MAX(h.Tx_DtTm) AS TxDate, s.Dose_Tx AS Dose",
                                                     "FROM   Dose_Hst h JOIN Site s ON s.SIT_ID = h.SIT_ID",
                                                     "WHERE  h.Pat_ID1 = {0}",
                                                     "GROUP BY s.SIT_ID, s.Site_Name, s.Dose_Tx, CAST(h.Tx_DtTm AS DATE)"), pRVPatientID)
        Else
            strSQL = String.Format(GarnoLio.BuildSQL("SELECT rp.RefPointId AS Site, rph.HstryDateTime AS TxDate, rph.ActualDose AS Dose",
                                                     "FROM   RefPoint rp JOIN RefPointHstry rph ON rph.RefPointSer = rp.RefPointSer",
                                                     "WHERE  rp.PatientSer = {0}"), pRVPatientID)
        End If
        GarnoLio.ShowSQL(strSQL)
        Dim lstRows As New List(Of DataRow)
        Using dt As DataTable = GarnoLio.GetRVDT(strSQL, oSet)
            If dt Is Nothing Then Return lstRows
            For Each dr As DataRow In dt.Rows
                If clsSharedMethod.CDateNull(dr("TxDate"), clsSharedMethod.NULLDATE) <= clsSharedMethod.NULLDATE Then Continue For
                ' RefPointIDFilter keeps only the reference points whose ID contains it.
                If oSet.RefPointIDFilter <> "" AndAlso Not clsSharedMethod.CStrNull(dr("Site"), "").ToUpper.Contains(oSet.RefPointIDFilter) Then Continue For
                ' Dose_FilterEmptyFractions drops deliveries that gave no dose.
                If oSet.Dose_FilterEmptyFractions AndAlso clsSharedMethod.CDblNull(dr("Dose"), 0) = 0 Then Continue For
                lstRows.Add(dr)
            Next
        End Using
        Return lstRows
    End Function

    ''' <summary>Writes each site's total, fractions (treated days) and last treatment into the course's tblDose rows.</summary>
    Private Sub SaveTotals(pPatientID As Integer, pCourse As clsCourse, pDeliveries As List(Of DataRow))
        Using dtDose As DataTable = clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.Oncochart, String.Format("SELECT * FROM tblDose WHERE lngStageID = {0}", pCourse.StageID))
            For Each grp In pDeliveries.GroupBy(Function(r) clsSharedMethod.CStrNull(r("Site"), ""))
                Dim dblTotal As Double = grp.Sum(Function(r) clsSharedMethod.CDblNull(r("Dose"), 0))
                If dblTotal = 0 AndAlso Not GarnoLio.Settings.DosePull_AddSitesWithZeroDose Then Continue For
                Dim drDose As DataRow = dtDose.Select(String.Format("strSite = '{0}'", grp.Key.Replace("'", "''"))).FirstOrDefault
                If drDose Is Nothing Then
                    drDose = dtDose.NewRow
                    drDose("lngPatientID") = pPatientID
                    drDose("lngStageID") = pCourse.StageID
                    drDose("strSite") = grp.Key
                    dtDose.Rows.Add(drDose)
                End If
                SetIfChanged(drDose, "dblDoseTotal", dblTotal)
                SetIfChanged(drDose, "intFractions", grp.Select(Function(r) CDate(r("TxDate")).Date).Distinct.Count)
                SetIfChanged(drDose, "dteLastTx", grp.Max(Function(r) CDate(r("TxDate"))))
                If drDose.RowState <> DataRowState.Unchanged Then drDose("dteSysLog") = clsSharedMethod.SysNow
            Next
            clsDataAccess.DataTable_RecordChanges(clsDataAccess.enumDatabaseRef.Oncochart, dtDose, "tblDose", "lngDoseID")
        End Using
    End Sub

    ''' <summary>Writes each site's dose of the day into tblDoseDaily, once per course, site and day.</summary>
    Private Sub SaveDay(pPatientID As Integer, pCourse As clsCourse, pDeliveries As List(Of DataRow), pDay As Date)
        Using dtDay As DataTable = clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.Oncochart, String.Format("SELECT * FROM tblDoseDaily WHERE lngStageID = {0}", pCourse.StageID))
            For Each grp In pDeliveries.GroupBy(Function(r) clsSharedMethod.CStrNull(r("Site"), ""))
                Dim dblDose As Double = grp.Sum(Function(r) clsSharedMethod.CDblNull(r("Dose"), 0))
                Dim drDay As DataRow = dtDay.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) CStr(r("strSite")) = grp.Key AndAlso CDate(r("dteTx")).Date = pDay)
                If drDay Is Nothing Then
                    drDay = dtDay.NewRow
                    drDay("lngPatientID") = pPatientID
                    drDay("lngStageID") = pCourse.StageID
                    drDay("strSite") = grp.Key
                    drDay("dteTx") = pDay
                    dtDay.Rows.Add(drDay)
                End If
                SetIfChanged(drDay, "dblDose", dblDose)
                If drDay.RowState <> DataRowState.Unchanged Then drDay("dteSysLog") = clsSharedMethod.SysNow
            Next
            clsDataAccess.DataTable_RecordChanges(clsDataAccess.enumDatabaseRef.Oncochart, dtDay, "tblDoseDaily", "lngDoseDailyID")
        End Using
    End Sub

    Private Sub SetIfChanged(pRow As DataRow, pColumn As String, pValue As Object)
        If IsDBNull(pRow(pColumn)) OrElse pRow(pColumn).ToString <> pValue.ToString Then pRow(pColumn) = pValue
    End Sub

End Module
