''' <summary>The charge pull of the Impac family (MOSAIQ), through the cycle on the sample Mosaiq RV database.</summary>
Public Class ChargePullImpacTests

    Private Const INI As String = "[garnolio]
rvdbs=1
EarliestCaptureDate=1/1/2020
SendInvalidPatientStatusMessageTo=7
SendInvalidPatientStatusMessageToAttending=TRUE
[garnolio-rv1]
RVSoftware=MOSAIQ
ID_Fld_RV=IDENT|IDA
ID_Fld_OC=strPrimaryID
ID_Fld_OC_Backup=strSecondaryID
ProcessTXChargesFromRV=TRUE
CalendarOnlyList=77386
[garnolio-rvdb1]
string=Data Source={dir}/mosaiq.db
"

    ''' <summary>Miller (MOS001) and Garcia (MOS002) with an active course, Wilson (MOS003) with an inactive one, attending 3.</summary>
    Private Const CHART As String = "
INSERT INTO tblPatient (lngPatientID, strPrimaryID, strSSN, strLastName, strFirstName) VALUES
 (1, 'MOS001', '456-78-9012', 'Miller', 'Grace'), (2, 'MOS002', '567-89-0123', 'Garcia', 'Hector'), (3, 'MOS003', '', 'Wilson', 'Irene');
INSERT INTO tblStage (lngStageID, lngPatientID, intCourseNumber, strStatus, lngCenterID, lngPhysicianID) VALUES (1, 1, 1, 'A', 1, 0), (2, 2, 1, 'A', 1, 0), (3, 3, 1, 'I', 1, 3);"

    ''' <summary>
    ''' Charges of the test's own, edited a minute ago: Miller's treatment of today, two fields on a site of 180 a fraction, and
    ''' two of Wilson's.
    ''' </summary>
    Private Const RV As String = "
INSERT INTO Charge VALUES
 (310, 1, 201, 'IMRT TX', date('now', 'localtime'), '00:01:00', datetime('now', 'localtime', 'start of day', '+1 minutes'), datetime('now', 'localtime', '-1 minutes'), 501, 1, 801, 0, 1),
 (311, 3, 201, 'IMRT TX', date('now', 'localtime'), '00:01:00', datetime('now', 'localtime', 'start of day', '+1 minutes'), datetime('now', 'localtime', '-1 minutes'), 501, 1, 801, 0, 1),
 (312, 3, 201, 'IMRT TX', date('now', 'localtime'), '00:02:00', datetime('now', 'localtime', 'start of day', '+2 minutes'), datetime('now', 'localtime', '-1 minutes'), 501, 1, 801, 0, 1);
INSERT INTO Site (SIT_ID, Pat_ID1, Site_Name, Dose_Tx) VALUES (93, 1, 'Boost', 180);
INSERT INTO Dose_Hst (DHS_ID, Pat_ID1, CHG_ID, SIT_ID, Tx_DtTm) VALUES (407, 1, 310, 93, datetime('now', 'localtime', 'start of day', '+1 minutes')),
 (408, 1, 310, 93, datetime('now', 'localtime', 'start of day', '+2 minutes'));"

    <Fact>
    Public Sub MosaiqChargesBecomeTreatmentsAndEventsOnce()
        Using env As New TestEnv(INI)
            env.MakeRV("mosaiq.db", "SampleMosaiq.sql", RV)
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, CHART)
            Const DAY As String = "CAST(julianday(date({0})) - julianday(date('now', 'localtime')) AS INT)"
            Const TREATED As String = "SELECT lngPatientID || ':' || " & DAY & " FROM tblTreatmentDay WHERE strCPT = '77412' ORDER BY lngPatientID, dteTreatment"
            Const EVENTS As String = "SELECT lngPatientID || ':' || lngProcedureID || ':' || " & DAY & " FROM tblProcedureLog ORDER BY lngPatientID, lngProcedureID, dteService"
            env.RunCycle()

            ' Miller: treatments of days -3, -1 and today, a port film (39) of day -3 and, for the calendar-only 77386 of day -2,
            ' a calendar item (72) without a charge. Garcia's charges are inpatient: each treatment day is marked (29).
            Assert.Equal("1:-3,1:-1,1:0,2:-2,2:-1", env.ChartList(String.Format(TREATED, "dteTreatment")))
            Dim strEvents As String = "1:1:-3,1:1:-1,1:1:0,1:39:-3,1:72:-2,2:1:-2,2:1:-1,2:29:-2,2:29:-1"
            Assert.Equal(strEvents, env.ChartList(String.Format(EVENTS, "dteService")))
            Assert.Equal("0", env.ChartList("SELECT COUNT(*) FROM tblBillingLog WHERE strCPT = '77386'"))
            Assert.Equal("-2,-1", env.ChartList("SELECT " & String.Format(DAY, "l.dteInpatient") & " FROM tblInpatientLocation l JOIN tblProcedureLog p " &
                                       "ON p.lngProcLogID = l.lngPatientEventLogID AND p.lngProcedureID = 29 WHERE l.lngPatientID = 2 ORDER BY l.dteInpatient"))
            ' Every charge of an active course is recorded once; Wilson's (inactive course) is not.
            Const RECORDED As String = "SELECT lngCHG_ID FROM tblIMPAC_ChargeCapture_TX ORDER BY lngCHG_ID"
            Assert.Equal("301,302,303,304,305,306,310", env.ChartList(RECORDED))
            ' The recipient of the settings and the attending are each told once of each of Wilson's treatments, not processed.
            Assert.Equal("3:GARNOLIO - Treatment Not Processed:1:2,7:GARNOLIO - Treatment Not Processed:1:2",
                         env.ChartList("SELECT lngUserID || ':' || strSubject || ':' || (strMessage LIKE '%Wilson, Irene (MOS003)%') || ':' || COUNT(*) FROM tblMessage GROUP BY lngUserID, strSubject, strMessage ORDER BY lngUserID"))
            Assert.Equal("0", env.ChartList("SELECT " & String.Format(DAY, "dteChargeCapture") & " FROM tblTX_CaptureDate WHERE lngRVID = 1"))
            ' The course dose counts each site's treated day once, at the site's dose a fraction, however many fields it had.
            Assert.Equal("Boost:180.0:1,Right breast:400.0:2", env.ChartList("SELECT strSite || ':' || dblDoseTotal || ':' || intFractions FROM tblDose WHERE lngPatientID = 1 ORDER BY strSite"))

            ' The next cycle reads today's charges again (the window starts at the capture date's midnight): none is added.
            env.RunCycle()
            Assert.Contains("The charge 310 for RV PatientID 1 was captured by GARNOLIO", env.Log())
            Assert.Equal(strEvents, env.ChartList(String.Format(EVENTS, "dteService")))
            Assert.Equal("301,302,303,304,305,306,310", env.ChartList(RECORDED))
        End Using
    End Sub

    <Fact>
    Public Sub CalculatedCodesTakeTheDaysHighestEnergy()
        Using env As New TestEnv(INI.Replace("CalendarOnlyList=77386", "CalculateCharges=TRUE"))
            ' Miller's field of 18 MV after the two of 6 MV on day -1.
            env.MakeRV("mosaiq.db", "SampleMosaiq.sql", "INSERT INTO Dose_Hst (DHS_ID, Pat_ID1, CHG_ID, FLD_ID, Tx_DtTm, Fractions_Tx, Energy) " &
                       "VALUES (409, 1, 303, 102, datetime('now', 'localtime', '-1 days', 'start of day', '+9 hours', '+12 minutes'), 2, 18);")
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, CHART)
            env.RunCycle()
            Assert.Equal("-3:77413,-1:77414", env.ChartList("SELECT CAST(julianday(date(dteTreatment)) - julianday(date('now', 'localtime')) AS INT) || ':' || strCPT " &
                                                             "FROM tblTreatmentDay WHERE lngPatientID = 1 ORDER BY dteTreatment"))
        End Using
    End Sub

End Class
