''' <summary>The schedule pull of both families, through the cycle on the sample RV databases: appointments made once, moved, cancelled.</summary>
Public Class SchedulePullTests

    Private Const INI As String = "[garnolio]
rvdbs=1
{garnolio}
[garnolio-rv1]
RVSoftware={rv}
ID_Fld_RV={idfield}
ID_Fld_OC=strPrimaryID
ID_Fld_OC_Backup=strSecondaryID
GetScheduleFromRV=TRUE
CancelSuppressedSchedules=TRUE
{rv1}
[garnolio-rvdb1]
string=Data Source={dir}/rv.db
"

    ''' <summary>The chart as the patient pull leaves it: patients 1 and 2 of the sample with an active course (3 is not in the chart).</summary>
    Private Const CHART As String = "
INSERT INTO tblPatient (lngPatientID, strPrimaryID, strLastName, strFirstName) VALUES (1, '{id}1', 'One', 'Ann'), (2, '{id}2', 'Two', 'Bob');
INSERT INTO tblStage (lngStageID, lngPatientID, intCourseNumber, strStatus, lngCenterID) VALUES (1, 1, 1, 'A', 1), (2, 2, 1, 'A', 1);"

    Private Function Start(pRV As String, pIDField As String, pIDPrefix As String, pSample As String, pExtraRV As String,
                           Optional pGarnolioKeys As String = "", Optional pRVKeys As String = "") As TestEnv
        Dim env As New TestEnv(INI.Replace("{rv}", pRV).Replace("{idfield}", pIDField).Replace("{garnolio}", pGarnolioKeys).Replace("{rv1}", pRVKeys))
        env.MakeRV("rv.db", {pSample, pExtraRV}.Where(Function(x) x <> "").ToArray)
        clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, CHART.Replace("{id}", pIDPrefix))
        Return env
    End Function

    ''' <summary>"key:start offset in minutes from today 00:00:canceled" of each appointment, by key.</summary>
    Private Shared Function Appointments(env As TestEnv, pKey As String) As String
        Return env.ChartList(String.Format("SELECT {0} || ':' || CAST(round((julianday(dteStart) - julianday(date('now', 'localtime'))) * 1440) AS INT) || ':' || blnCanceled " &
                                           "FROM tblSchedule ORDER BY {0}", pKey))
    End Function

    Private Shared Function CaptureDate(env As TestEnv) As Date
        Return CDate(env.Chart("SELECT dteCaptureSchedule FROM tblTX_CaptureDate WHERE lngRVID = 1").Rows(0)(0))
    End Function

    <Fact>
    Public Sub VarisFamilyAppointmentsAreMadeOnceMovedAndCancelled()
        ' 1105: an appointment of patient 3, who is not in the chart.
        Using env As TestEnv = Start("ARIA", "PatientId", "ARIA00", "SampleAria.sql", "
INSERT INTO ActivityInstance VALUES (1105, 911, 1, 'Active', datetime('now', 'localtime', '-1 hours'));
INSERT INTO ScheduledActivity VALUES (1105, 1105, 3, 'Open', 'Active', datetime('now', 'localtime', '+1 days', 'start of day', '+12 hours'),
 datetime('now', 'localtime', '+1 days', 'start of day', '+12 hours', '+15 minutes'), NULL, NULL, 'UID-1105', datetime('now', 'localtime', '-1 hours'));
INSERT INTO PatientLocation VALUES (1105, 201, datetime('now', 'localtime', '-1 hours'));")
            Dim dteStart As Date = Now.AddSeconds(-1)
            Dim lstMessages As New List(Of DataTable)
            Dim oHandler = Sub(pSender As Object, e As MessageEventArgs.GlobalTableMessageEventArgs) lstMessages.Add(e.Table)
            AddHandler clsGlobalEvents.GetGlobalEvents.GlobalMessage, oHandler
            Try
                env.RunCycle()
            Finally
                RemoveHandler clsGlobalEvents.GetGlobalEvents.GlobalMessage, oHandler
            End Try

            ' Coming 1101 (Linac 1) and 1102 (Linac 2) once each, 1104 (deleted in the RV) already cancelled; past ones not.
            Assert.Equal("1101:1980:0,1102:3720:0,1104:4920:1", Appointments(env, "lngScheduledActivitySer"))
            Assert.Equal("1101:1:1,1102:2:2,1104:1:1", env.ChartList("SELECT s.lngScheduledActivitySer || ':' || s.lngPatientID || ':' || r.lngResourceID FROM tblSchedule s JOIN tblSchedule_Resource r ON r.lngScheduleID = s.lngScheduleID ORDER BY 1"))
            Assert.Contains("Could not retrieve the patient mapping id value (strPrimaryID) [Patient Ser 3]", env.Log)
            Assert.Contains("is less than the capture end date", env.Log)
            Dim dteFirst As Date = CaptureDate(env)
            Assert.True(dteFirst >= dteStart)
            ' The calendar is told of the three saved appointments.
            Assert.Equal(3, lstMessages.Single.Rows.Count)

            ' The RV moves 1101 to day +4 08:00 and cancels 1102.
            Threading.Thread.Sleep(1100)
            env.MakeRV("rv.db", "
UPDATE ScheduledActivity SET ScheduledStartTime = datetime('now', 'localtime', '+4 days', 'start of day', '+8 hours'),
 ScheduledEndTime = datetime('now', 'localtime', '+4 days', 'start of day', '+8 hours', '+15 minutes') WHERE ScheduledActivitySer = 1101;
UPDATE ScheduledActivity SET ScheduledActivityCode = 'Cancelled', ObjectStatus = 'Deleted' WHERE ScheduledActivitySer = 1102;
UPDATE PatientLocation SET HstryDateTime = datetime('now', 'localtime') WHERE ScheduledActivitySer IN (1101, 1102);")
            env.RunCycle()

            Assert.Equal("1101:6240:0,1102:3720:1,1104:4920:1", Appointments(env, "lngScheduledActivitySer"))
            Assert.Equal("Deleted in RV", CStr(env.Chart("SELECT strCancelReason FROM tblSchedule WHERE lngScheduledActivitySer = 1102").Rows(0)(0)))
            Assert.True(CaptureDate(env) > dteFirst)

            ' The RV cancels 1101 by its code alone (its status stays Active).
            Threading.Thread.Sleep(1100)
            env.MakeRV("rv.db", "UPDATE ScheduledActivity SET ScheduledActivityCode = 'Cancelled' WHERE ScheduledActivitySer = 1101;
UPDATE PatientLocation SET HstryDateTime = datetime('now', 'localtime') WHERE ScheduledActivitySer = 1101;")
            env.RunCycle()
            Assert.Equal("1101:6240:1,1102:3720:1,1104:4920:1", Appointments(env, "lngScheduledActivitySer"))
        End Using
    End Sub

    <Fact>
    Public Sub VarisFamilyTakesTheINIResourceWhenNoneIsFlaggedAndPastAppointmentsWhenAllowed()
        Using env As TestEnv = Start("ARIA", "PatientId", "ARIA00", "SampleAria.sql", "", "ResourceNameInRV0=LA2" & vbCrLf & "ResourceNameInOC0=Linac 2",
                                     "AllowHistoricSchedule=TRUE")
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, "UPDATE tblResource SET blnPullVarisRes = 0")
            env.RunCycle()

            ' Jones's treatments of days -2 and -1 and her coming appointment, all on Linac 2 (LA2).
            Assert.Equal("1003:-2:2,1005:-1:2,1102:2:2", env.ChartList(
                "SELECT lngScheduledActivitySer || ':' || CAST(julianday(date(dteStart)) - julianday(date('now', 'localtime')) AS INT) || ':' || lngResourceID " &
                "FROM tblSchedule ORDER BY lngScheduledActivitySer"))
        End Using
    End Sub

    ''' <summary>An ID field given as "Table|Column" is read from that table by the patient's ser.</summary>
    <Fact>
    Public Sub VarisFamilyReadsAnIDFieldInTableColumnForm()
        Using env As TestEnv = Start("ARIA", "Patient|PatientId", "ARIA00", "SampleAria.sql", "")
            env.RunCycle()

            Assert.Equal("1101,1102,1104", env.ChartList("SELECT lngScheduledActivitySer FROM tblSchedule ORDER BY 1"))
        End Using
    End Sub

    ''' <summary>Under a day-first culture the capture date is stored as a date that reads back the same.</summary>
    <Fact>
    Public Sub CaptureDateIsStoredAsADateUnderADayFirstCulture()
        Using env As TestEnv = Start("ARIA", "PatientId", "ARIA00", "SampleAria.sql", "")
            Dim dteStart As Date = Now.AddSeconds(-1)
            env.RunCycle("fi-FI")

            Assert.True(CaptureDate(env) >= dteStart)
        End Using
    End Sub

    <Fact>
    Public Sub ImpacFamilyAppointmentsAreMadeOnceMovedAndCancelled()
        ' 706: an appointment of patient 3, who is not in the chart; 709, between Miller's 708 and 710: of a Pat_ID1 the RV does not hold.
        Using env As TestEnv = Start("MOSAIQ", "IDENT|IDA", "MOS00", "SampleMosaiq.sql", "
INSERT INTO Schedule VALUES (706, 706, 0, 3, 502, 502, 'IMRT TX', date('now', 'localtime', '+1 days'), '12:00:00', datetime('now', 'localtime', '+1 days', 'start of day', '+12 hours'),
 '00:15:00', 90000, NULL, 'Scheduled', NULL, 0, date('now', 'localtime'), '07:00:00', datetime('now', 'localtime', '-1 hours')),
 (708, 708, 0, 1, 502, 502, 'IMRT TX', date('now', 'localtime', '+1 days'), '13:00:00', datetime('now', 'localtime', '+1 days', 'start of day', '+13 hours'),
 '00:15:00', 90000, NULL, 'Scheduled', NULL, 0, date('now', 'localtime'), '07:00:00', datetime('now', 'localtime', '-1 hours')),
 (709, 709, 0, 9, 502, 502, 'IMRT TX', date('now', 'localtime', '+1 days'), '14:00:00', datetime('now', 'localtime', '+1 days', 'start of day', '+14 hours'),
 '00:15:00', 90000, NULL, 'Scheduled', NULL, 0, date('now', 'localtime'), '07:00:00', datetime('now', 'localtime', '-1 hours')),
 (710, 710, 0, 1, 502, 502, 'IMRT TX', date('now', 'localtime', '+2 days'), '09:00:00', datetime('now', 'localtime', '+2 days', 'start of day', '+9 hours'),
 '00:15:00', 90000, NULL, 'Scheduled', NULL, 0, date('now', 'localtime'), '07:00:00', datetime('now', 'localtime', '-1 hours'));")
            Dim dteStart As Date = Now.AddSeconds(-1)
            env.RunCycle()

            ' 701, 703, 708, 710 and the new slot of 702 once each; 707 (suppressed in the RV) cancelled; 704 (cancelled, never in the chart) not.
            Assert.Equal("701:1980:0,702:3720:0,703:2040:0,707:4980:1,708:2220:0,710:3420:0", Appointments(env, "lngSch_ID"))
            Assert.Contains("Failed to add Scheduled Activity Item #706", env.Log)
            Assert.Contains("Failed to add Scheduled Activity Item #709. No ID provided for ID: 9", env.Log)
            Dim dteFirst As Date = CaptureDate(env)
            Assert.True(dteFirst >= dteStart)

            ' The RV moves 701 to day +4 08:00 and cancels 703.
            Threading.Thread.Sleep(1100)
            env.MakeRV("rv.db", "
UPDATE Schedule SET App_DtTm = datetime('now', 'localtime', '+4 days', 'start of day', '+8 hours'), App_Date = date('now', 'localtime', '+4 days'),
 App_Time = '08:00:00' WHERE Sch_Id = 701;
UPDATE Schedule SET Status = 'CANCELLED', SchStatus_Hist_SD = 'X' WHERE Sch_Id = 703;
UPDATE Schedule SET Edit_DtTm = datetime('now', 'localtime'), Edit_Date = date('now', 'localtime'), Edit_Time = time('now', 'localtime') WHERE Sch_Id IN (701, 703);")
            env.RunCycle()

            Assert.Equal("701:6240:0,702:3720:0,703:2040:1,707:4980:1,708:2220:0,710:3420:0", Appointments(env, "lngSch_ID"))
            Assert.Equal("Canceled In RV", CStr(env.Chart("SELECT strCancelReason FROM tblSchedule WHERE lngSch_ID = 703").Rows(0)(0)))
            Assert.True(CaptureDate(env) > dteFirst)
        End Using
    End Sub

End Class
