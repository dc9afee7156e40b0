''' <summary>The charge pull of the Varis family (ARIA) and the non-delivered procedures, through the cycle on the sample RV database.</summary>
Public Class ChargePullVarisTests

    Private Const INI As String = "[garnolio]
rvdbs=1
EarliestCaptureDate=1/1/2020
NonDeliveredProceduresStartTime=00:00:00
[garnolio-rv1]
RVSoftware=ARIA
ID_Fld_RV=PatientId
ID_Fld_OC=strPrimaryID
ID_Fld_OC_Backup=strSecondaryID
ProcessTXChargesFromRV={charges}
NonDeliveredProcedures={nondelivered}
[garnolio-rvdb1]
string=Data Source={dir}/aria.db
"

    ''' <summary>The chart as the patient pull leaves it: Smith, Jones and Davis with an active course (Dr Gray, DRGRAY, is user 1).</summary>
    Private Const CHART As String = "
INSERT INTO tblPatient (lngPatientID, strPrimaryID, strSSN, strLastName, strFirstName) VALUES
 (1, 'ARIA001', '123-45-6789', 'Smith', 'Anna'), (2, 'ARIA002', '234-56-7890', 'Jones', 'Bernard'), (4, 'ARIA004', '345-67-8901', 'Davis', 'Daniel');
INSERT INTO tblStage (lngStageID, lngPatientID, intCourseNumber, strStatus, lngCenterID) VALUES (1, 1, 1, 'A', 1), (2, 2, 1, 'A', 1), (4, 4, 1, 'A', 1);"

    Private Shared Function Start(pCharges As Boolean, pNonDelivered As String, Optional pIniExtra As String = "") As TestEnv
        Dim env As New TestEnv(INI.Replace("{charges}", pCharges.ToString).Replace("{nondelivered}", pNonDelivered).Replace("[garnolio-rv1]", pIniExtra & "[garnolio-rv1]"))
        env.MakeRV("aria.db", "SampleAria.sql")
        clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, CHART)
        Return env
    End Function

    Private Shared Function Count(env As TestEnv, pSQL As String) As Integer
        Return CInt(env.Chart(pSQL).Rows(0)(0))
    End Function

    <Fact>
    Public Sub SessionsBecomeTreatmentsAndEventsOnce()
        Using env As TestEnv = Start(True, "")
            env.RunCycle()

            ' Smith: 77385 on days -3 and -1 and a port film on day -3; Jones: 77385 on days -2 and -1; all under Dr Gray.
            Assert.Equal("1:-3,1:-1,2:-2,2:-1", env.ChartList(
                "SELECT lngPatientID || ':' || CAST(julianday(date(dteTreatment)) - julianday(date('now', 'localtime')) AS INT) AS d FROM tblTreatmentDay " &
                "WHERE strCPT = '77385' AND lngPhysicianID = 1 ORDER BY lngPatientID, dteTreatment"))
            Assert.Equal("1:4,39:1", env.ChartList("SELECT lngProcedureID || ':' || COUNT(*) FROM tblProcedureLog WHERE lngPhysicianID = 1 GROUP BY lngProcedureID ORDER BY lngProcedureID"))
            Assert.Equal(5, Count(env, "SELECT COUNT(*) FROM tblProcedureLog"))
            ' Marked once each; the cancelled session (UID-1004) and the unknown patient's (UID-1007) are not.
            Assert.Equal("UID-1001,UID-1002,UID-1003,UID-1005,UID-1006", env.ChartList("SELECT strUID FROM tblVaris_Capture_CPT ORDER BY strUID"))
            Assert.False(IsDBNull(env.Chart("SELECT dteChargeCapture FROM tblTX_CaptureDate WHERE lngRVID = 1").Rows(0)(0)))

            ' Again over the same window: the marked sessions add nothing.
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, "UPDATE tblTX_CaptureDate SET dteChargeCapture = NULL")
            env.RunCycle()
            Assert.Equal(4, Count(env, "SELECT COUNT(*) FROM tblTreatmentDay"))
            Assert.Equal(5, Count(env, "SELECT COUNT(*) FROM tblProcedureLog"))
            Assert.Equal(5, Count(env, "SELECT COUNT(*) FROM tblVaris_Capture_CPT"))
        End Using
    End Sub

    <Fact>
    Public Sub WithRVOverlapTheCourseIsTiedToItsStageInThisRVsMirrorRowOnly()
        Using env As TestEnv = Start(True, "", "RVOverlap=TRUE" & vbLf)
            ' Smith's course 11 was mirrored with a stale stage; RV database 2 has a course 11 of its own.
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, "INSERT INTO tblTx11_Course (intCourseSer, lngRVID, lngStageID) VALUES (11, 1, 5), (11, 2, 99)")
            env.RunCycle()
            Assert.Equal("11:1:1,11:2:99,12:1:2", env.ChartList("SELECT intCourseSer || ':' || lngRVID || ':' || lngStageID FROM tblTx11_Course ORDER BY 1"))
        End Using
    End Sub

    <Theory>
    <InlineData("strStatus = 'D'")>
    <InlineData("dteEOT = date('now', 'localtime', '-9 days')")>
    Public Sub TheTestingPatientsDiscontinuedOrEndedCourseRunsThePullAgainOnce(pStage As String)
        Using env As TestEnv = Start(True, "", "[garnolio-rv]" & vbLf & "TestingPatID=1" & vbLf & "PullMissedForEOTAndI=TRUE" & vbLf)
            ' Smith (the testing patient) has a discontinued or ended course: the pull runs once more with non-active courses allowed.
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, "UPDATE tblStage SET " & pStage & " WHERE lngPatientID = 1")
            env.RunCycle()
            Assert.Equal("2:2", env.ChartList("SELECT lngPatientID || ':' || COUNT(*) FROM tblTreatmentDay GROUP BY lngPatientID"))
        End Using
    End Sub

    <Fact>
    Public Sub TodaysNonDeliveredActivityBecomesOneEvent()
        Using env As TestEnv = Start(False, "99205^70")
            env.RunCycle()
            Const EVENTS As String = "SELECT COUNT(*) FROM tblProcedureLog WHERE lngPatientID = 4 AND lngStageID = 4 AND lngProcedureID = 70 AND strCPT = '99205' AND lngPhysicianID = 1 AND lngQuantity = 1 AND date(dteService) = date('now', 'localtime')"
            Assert.Equal(1, Count(env, EVENTS))
            Assert.Equal(1, Count(env, "SELECT COUNT(*) FROM tblTX_CaptureDate WHERE date(dteNonDeliveredProcedures) = date('now', 'localtime')"))

            ' The next cycle of the day does not run it; run anyway, the event is not added twice.
            env.RunCycle()
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, "UPDATE tblTX_CaptureDate SET dteNonDeliveredProcedures = NULL")
            env.RunCycle()
            Assert.Equal(1, Count(env, EVENTS))
            Assert.Equal(1, Count(env, "SELECT COUNT(*) FROM tblProcedureLog"))
        End Using
    End Sub

    <Fact>
    Public Sub InpatientTreatmentDaysGetAnInpatientEventAndLocation()
        Using env As TestEnv = Start(True, "", "SuspendInpatient=FALSE" & vbLf)
            ' Jones is an inpatient in the RV; no hospital matches, so each of his treatment days is marked at the course's centre.
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, "INSERT INTO tblInpatientHospital (lngHospitalID, strName, strID) VALUES (5, 'General Hospital', 'GH')")
            env.RunCycle()
            Assert.Equal("-2,-1", env.ChartList("SELECT CAST(julianday(date(dteInpatient)) - julianday(date('now', 'localtime')) AS INT) FROM tblInpatientLocation l " &
                "JOIN tblProcedureLog p ON p.lngProcLogID = l.lngPatientEventLogID AND p.lngProcedureID = 29 WHERE l.lngPatientID = 2 ORDER BY dteInpatient"))
        End Using
    End Sub

End Class
