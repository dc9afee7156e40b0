''' <summary>The patient pull through the cycle, one test per RV family, on the shipped sample RV databases.</summary>
Public Class PatientPullTests

    ''' <summary>
    ''' The INI has one database with the patient pull on and the chart's ID fields; pKeys lands
    ''' inside the rv1 section, so a key meant for another section must bring its own header, as the
    ''' alternate-query test does.
    ''' </summary>
    Private Shared Function Ini(pRV As String, pKeys As String) As String
        Return "[garnolio]" & vbLf & "rvdbs=1" & vbLf & "[garnolio-rv1]" & vbLf & "RVSoftware=" & pRV & vbLf & "GetPatientFromRV=TRUE" & vbLf &
               "ID_Fld_OC=strPrimaryID" & vbLf & "ID_Fld_OC_Backup=strSecondaryID" & vbLf & pKeys & vbLf & "[garnolio-rvdb1]" & vbLf & "string=Data Source=rv.db" & vbLf
    End Function

    ''' <summary>
    ''' Fails the test with the SQL in its message when the query returns no row, instead of an
    ''' index error.
    ''' </summary>
    Private Shared Function Row(pEnv As TestEnv, pSQL As String) As DataRow
        Dim dt As DataTable = pEnv.Chart(pSQL)
        Assert.True(dt.Rows.Count > 0, "no row: " & pSQL)
        Return dt.Rows(0)
    End Function

    ''' <summary>The patients of the chart by primary ID, and the capture date of the run, which must have moved.</summary>
    Private Shared Sub AssertPulled(pEnv As TestEnv, pIDs As String(), pBefore As Date)
        ' The comparison is exact and sorted by primary ID, so expected arrays are given in that
        ' order and any extra or missing patient fails.
        Dim dt As DataTable = pEnv.Chart("SELECT strPrimaryID FROM tblPatient ORDER BY strPrimaryID")
        Assert.Equal(pIDs, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray)
        Dim dteCapture As Date = CDate(Row(pEnv, "SELECT dtePatientPull FROM tblTX_CaptureDate WHERE lngRVID = 1")(0))
        ' The window runs from 16 minutes before the run's start up to now; a capture date left
        ' null makes CDate throw and fails the test too.
        Assert.InRange(dteCapture, pBefore.AddMinutes(-16), Now)
    End Sub

    <Fact>
    Public Sub VarisFamilyPullAddsTheActivePatientsAndUpdatesThemAfterAnRVEdit()
        Using env As New TestEnv(Ini("ARIA", "ID_Fld_RV=PatientId" & vbLf & "PrimaryID=PatientId" & vbLf & "SecondaryID=PatientId2"))
            ' ARIA001, new to the chart, has a second payor: it becomes level 2.
            env.MakeRV("rv.db", "SampleAria.sql", "INSERT INTO PatientPayor VALUES (1, 52, 'QZB-88120-4', 'GRP-9', 'Acme Corp', 'Anna Smith', 'Self', 0, NULL, NULL)")
            ' Taken once before the first cycle and reused after the second, so both checks accept
            ' any capture date set during this test.
            Dim dteStart As Date = Now
            env.RunCycle()

            ' ARIA003 has a blank SSN and stays out.
            AssertPulled(env, {"ARIA001", "ARIA002", "ARIA004"}, dteStart)
            Dim dr As DataRow = Row(env, "SELECT * FROM tblPatient WHERE strPrimaryID = 'ARIA001'")
            Assert.Equal({"123-45-6789", "Smith", "Anna", "L", "F", "MRN1001", "1", "M"},
                         {dr("strSSN"), dr("strLastName"), dr("strFirstName"), dr("strMiddleName"), dr("strGender"), dr("strSecondaryID"), dr("strRVID"), dr("strMaritalStatus")})
            Assert.Equal(#3/14/1955#, CDate(dr("dteDOB")))
            ' The chart ID follows the same patient through the second cycle, where the last name
            ' changes.
            Dim lngID As Long = CLng(dr("lngPatientID"))
            Dim drAddress As DataRow = Row(env, "SELECT * FROM tblAddress WHERE lngReferenceID = " & lngID)
            Assert.Equal({"12 Elm Street", "Apt 4", "Springfield", "IL", "62701"},
                         {drAddress("strAddress1"), drAddress("strAddress2"), drAddress("strCity"), drAddress("strState"), drAddress("strZip")})
            Assert.Equal("(555)201-1111", Row(env, "SELECT strPhoneNumber FROM tblContact WHERE strUserCode = 'PRN' AND intReferenceID = " & lngID)(0))
            ' The sample's own payor is level 1 and the inserted second payor level 2, joined in
            ' level order.
            Assert.Equal("1:Medicare Part B:1EG4-TE5-MK72,2:Blue Shield:QZB-88120-4",
                         env.ChartList("SELECT s.lngLevel || ':' || i.strExternalID || ':' || s.strPolicyNum FROM tblSubscriber s JOIN tblInsurance i ON i.lngInsuranceID = s.lngInsuranceID WHERE s.lngPatientID = " & lngID & " ORDER BY s.lngLevel"))
            Assert.Equal(1L, Row(env, "SELECT COUNT(*) FROM tblStage WHERE lngPatientID = " & lngID)(0))

            ' A chart address that lost its primary flag gets it back from the RV's.
            env.Chart("UPDATE tblAddress SET blnPrimaryAddress = 0 WHERE lngReferenceID = " & lngID)
            ' The patient and the patient-address link get a history stamp of now, so both edits
            ' are newer than the first run; the Address row itself only gets its new city.
            env.MakeRV("rv.db", "UPDATE Patient SET LastName = 'Smith-Hall', HstryDateTime = datetime('now', 'localtime') WHERE PatientSer = 1;" &
                               "UPDATE Address SET CityOrTownship = 'Chicago' WHERE AddressSer = 11;" &
                               "UPDATE PatientAddress SET HstryDateTime = datetime('now', 'localtime') WHERE AddressSer = 11;")
            env.RunCycle()

            AssertPulled(env, {"ARIA001", "ARIA002", "ARIA004"}, dteStart)
            Assert.Equal("Smith-Hall", Row(env, "SELECT strLastName FROM tblPatient WHERE lngPatientID = " & lngID)(0))
            ' A single row, now Chicago and flagged primary again: the existing address was
            ' rewritten, not duplicated.
            Assert.Equal({"Chicago 1"}, env.Chart("SELECT strCity || ' ' || blnPrimaryAddress FROM tblAddress WHERE lngReferenceID = " & lngID).Rows.Cast(Of DataRow).Select(Function(r) r(0)).ToArray)
            ' The second cycle adds no second course.
            Assert.Equal(1L, Row(env, "SELECT COUNT(*) FROM tblStage WHERE lngPatientID = " & lngID)(0))
        End Using
    End Sub

    <Fact>
    Public Sub VarisInitialPullTakesAllPatientsInBatchesAndFillsABlankSSN()
        ' Two patients per batch splits the four sample patients over two batches; FillBlankSSN
        ' admits ARIA003, whose RV SSN is blank.
        Using env As New TestEnv(Ini("ARIA", "ID_Fld_RV=PatientId" & vbLf & "PrimaryID=PatientId" & vbLf & "IsInitialPatientPull=TRUE" & vbLf &
                                     "InitialPullNumberPerBatch=2" & vbLf & "FillBlankSSN=TRUE"))
            env.MakeRV("rv.db", "SampleAria.sql")
            env.RunCycle()

            ' ARIA003 gets a placeholder SSN instead of being left out, unlike the regular pull.
            Assert.Equal({"ARIA001 123-45-6789", "ARIA002 234-56-7890", "ARIA003 000-00-0001", "ARIA004 345-67-8901"},
                         env.Chart("SELECT strPrimaryID || ' ' || strSSN FROM tblPatient ORDER BY strPrimaryID").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray)
            ' The initial pull leaves the capture date alone.
            Assert.True(IsDBNull(Row(env, "SELECT dtePatientPull FROM tblTX_CaptureDate WHERE lngRVID = 1")(0)))
        End Using
    End Sub

    <Fact>
    Public Sub VarisPullKeepsTheCaptureDateWhenFifteenPercentFail()
        ' Only the ID keys are set, so this is a regular, not an initial, pull.
        Using env As New TestEnv(Ini("ARIA", "ID_Fld_RV=PatientId" & vbLf & "PrimaryID=PatientId"))
            ' A fifth patient whose SSN cannot be formatted fails: 1 of 5 rows is 20 %.
            env.MakeRV("rv.db", "SampleAria.sql", "INSERT INTO Patient (PatientSer, PatientId, SSN, Sex, LastName, FirstName, PatientType, HstryDateTime) " &
                                                  "VALUES (5, 'ARIA005', '12345', 'Male', 'Evans', 'Eric', 'ActivePatient', datetime('now', 'localtime'))")
            env.RunCycle()

            ' Only the three sample patients with an SSN arrive; neither ARIA003 nor ARIA005 is
            ' added.
            Assert.Equal(3L, Row(env, "SELECT COUNT(*) FROM tblPatient")(0))
            ' The log gives the rate as one failure among five RV rows, 20 %.
            Assert.Contains("Failure rate: 20%", env.Log())
            ' With that rate the capture date is not written and stays null.
            Assert.True(IsDBNull(Row(env, "SELECT dtePatientPull FROM tblTX_CaptureDate WHERE lngRVID = 1")(0)))
        End Using
    End Sub

    <Fact>
    Public Sub VarisPullAddsOneHomePhoneForSeveralAddressesAndKeepsAPartTimeStudent()
        Using env As New TestEnv(Ini("ARIA", "ID_Fld_RV=PatientId" & vbLf & "PrimaryID=PatientId"))
            ' ARIA004, new to the chart, has a second address; its employer text is a part-time student.
            env.MakeRV("rv.db", "SampleAria.sql", "INSERT INTO Address (AddressSer, AddressLine1, CityOrTownship, HstryDateTime) VALUES (16, '3 Lake Drive', 'Salem', datetime('now', 'localtime'));" &
                                                  "INSERT INTO PatientAddress VALUES (4, 16, 0, datetime('now', 'localtime')); INSERT INTO Employer VALUES (4, 'Part-time student');")
            env.RunCycle()

            Dim dr As DataRow = Row(env, "SELECT * FROM tblPatient WHERE strPrimaryID = 'ARIA004'")
            ' The RV employer text Part-time student becomes the chart's status Student -
            ' Part-time.
            Assert.Equal("Student - Part-time", dr("strEmploymentStatus"))
            ' Both RV addresses are kept for the patient.
            Assert.Equal(2L, Row(env, "SELECT COUNT(*) FROM tblAddress WHERE lngReferenceID = " & CLng(dr("lngPatientID")))(0))
            ' ChartList joins every row, so a single number here proves one home phone, not one
            ' per address.
            Assert.Equal("(555)204-1111", env.ChartList("SELECT strPhoneNumber FROM tblContact WHERE strUserCode = 'PRN' AND intReferenceID = " & CLng(dr("lngPatientID"))))
        End Using
    End Sub

    <Fact>
    Public Sub ImpacFamilyPullTakesEachPatientsNewestAccountAndSeveralInstitutions()
        ' InstIDFilter lets patients of institutions 1 and 2 in, and the account number comes from
        ' the acc alias.
        Using env As New TestEnv(Ini("MOSAIQ", "ID_Fld_RV=IDENT|IDA" & vbLf & "PrimaryID=C.IDA" & vbLf & "AcctNum=acc.Account_Number" & vbLf & "InstIDFilter=1,2"))
            ' Ten thousand newer accounts of other patients, and an older second account of Miller's.
            env.MakeRV("rv.db", "SampleMosaiq.sql", "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 10000) " &
                                                    "INSERT INTO Accounts (Pat_ID1, Account_Number, Create_DtTm) SELECT 1000 + i, 'X' || i, datetime('now') FROM n;" &
                                                    "INSERT INTO Accounts (Pat_ID1, Account_Number, Create_DtTm) VALUES (1, 'A-09999', '2020-01-01 00:00:00');")
            env.RunCycle()

            ' The ten thousand inserted accounts belong to Pat_ID1 1001 through 11000, none of
            ' them pulled; each patient gets its own account, and Miller's 2020 account A-09999 is
            ' not the one taken.
            Assert.Equal("MOS001:A-10001,MOS002:A-10002,MOS004:A-10004", env.ChartList("SELECT strPrimaryID || ':' || strAccountNum FROM tblPatient ORDER BY strPrimaryID"))
        End Using
    End Sub

    <Fact>
    Public Sub ImpacAlternateQueryReadsAnAccountIDAndRequiresAPrimaryIDOnlyWhenOneIsSet()
        ' Keys shared by both runs below: the alternate Mosaiq query and the primary-ID
        ' requirement.
        Const KEYS As String = "ID_Fld_RV=IDENT|IDA" & vbLf & "AltMosaiqPPQuery=TRUE" & vbLf & "RequirePrimID=TRUE" & vbLf
        ' The account number kept in the Accounts table (named in the shared section); only the listed patients.
        Using env As New TestEnv(Ini("MOSAIQ", KEYS & "PrimaryID=IDA" & vbLf & "AcctNum=Account_Number" & vbLf & "Pat_ID1List=1,2" & vbLf & "[garnolio-rv]" & vbLf & "AcctNumTable=Accounts"))
            env.MakeRV("rv.db", "SampleMosaiq.sql")
            env.RunCycle()
            ' Pat_ID1List limits the pull to RV patients 1 and 2, so MOS004 does not appear.
            Assert.Equal("MOS001:A-10001,MOS002:A-10002", env.ChartList("SELECT strPrimaryID || ':' || strAccountNum FROM tblPatient ORDER BY strPrimaryID"))
        End Using
        ' The primary ID read from a table of the user's, with no primary ID field: the requirement holds back no one.
        Using env As New TestEnv(Ini("MOSAIQ", KEYS & "UseUserDefID=TRUE" & vbLf & "PrimaryIDTableAndCol=IDENT|IDA"))
            env.MakeRV("rv.db", "SampleMosaiq.sql")
            env.RunCycle()
            ' Here the primary ID comes from IDENT.IDA through the user-defined table key; all
            ' three patients that arrived elsewhere arrive here too.
            Assert.Equal("MOS001,MOS002,MOS004", env.ChartList("SELECT strPrimaryID FROM tblPatient ORDER BY strPrimaryID"))
        End Using
    End Sub

    <Fact>
    Public Sub ImpacInitialPullGoesPastABatchOfBlankSSNs()
        ' One patient per batch; after the delete only Wilson (3) and Moore (4) are left.
        Using env As New TestEnv(Ini("MOSAIQ", "ID_Fld_RV=IDENT|IDA" & vbLf & "PrimaryID=C.IDA" & vbLf & "IsInitialPatientPull=TRUE" & vbLf & "InitialPullNumberPerBatch=1"))
            ' Wilson (3), with a blank SSN, is a batch of his own; Moore (4), with an SSN, comes in the next.
            env.MakeRV("rv.db", "SampleMosaiq.sql", "DELETE FROM Patient WHERE Pat_ID1 < 3")
            ' The cycle runs on a task with a cancellable worker instead of env.RunCycle, so the
            ' test can stop after 60 seconds rather than hang if the pull never leaves the
            ' blank-SSN batch.
            Dim oWorker As New ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
            Dim oRun As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() MDIMain.RunCycle(oWorker))
            Dim blnEnded As Boolean = oRun.Wait(60000)
            ' Cancellation is requested in every case, and the second Wait lets the task end
            ' before the Using block disposes the environment.
            oWorker.CancelAsync()
            oRun.Wait()
            ' Checked only after the task has ended, so a timeout leaves no cycle running against
            ' the disposed environment.
            Assert.True(blnEnded, "the initial pull did not end")
            ' Only Moore: the pull moved past Wilson's batch, which added no one.
            Assert.Equal("MOS004", env.ChartList("SELECT strPrimaryID FROM tblPatient"))
        End Using
    End Sub

    <Fact>
    Public Sub ImpacFamilyPullAddsThePatientsWithContactsAndUpdatesThemAfterAnRVEdit()
        Using env As New TestEnv(Ini("MOSAIQ", "ID_Fld_RV=IDENT|IDA" & vbLf & "PrimaryID=C.IDA" & vbLf & "SecondaryID=C.IDB" & vbLf & "AcctNum=acc.Account_Number"))
            env.MakeRV("rv.db", "SampleMosaiq.sql")
            ' A chart patient who already has MOS004's SSN keeps MOS004 out.
            env.Chart("INSERT INTO tblPatient (strPrimaryID, strSSN, strLastName, strFirstName) VALUES ('OTHER', '678-90-1234', 'Moore', 'J')")
            Dim dteStart As Date = Now
            env.RunCycle()

            ' MOS003 has a blank SSN and stays out.
            AssertPulled(env, {"MOS001", "MOS002", "OTHER"}, dteStart)
            ' The conflicting SSN is logged instead of failing the cycle.
            Assert.Contains("The SSN provided for 4 is already in use.", env.Log())
            Dim dr As DataRow = Row(env, "SELECT * FROM tblPatient WHERE strPrimaryID = 'MOS001'")
            ' H-88001 comes through C.IDB as the secondary ID and A-10001 through the acc alias as
            ' the account number.
            Assert.Equal({"456-78-9012", "Miller", "Grace", "A", "F", "H-88001", "A-10001", "1", "M"},
                         {dr("strSSN"), dr("strLastName"), dr("strFirstName"), dr("strMiddleName"), dr("strGender"), dr("strSecondaryID"), dr("strAccountNum"), dr("strRVID"), dr("strMaritalStatus")})
            Dim lngID As Long = CLng(dr("lngPatientID"))
            ' In these queries reference type 1 selects patient addresses and type 3
            ' emergency-contact addresses.
            Dim drAddress As DataRow = Row(env, "SELECT * FROM tblAddress WHERE lngReferenceType = 1 AND lngReferenceID = " & lngID)
            Assert.Equal({"5 Maple Court", "Madison", "WI", "53703"}, {drAddress("strAddress1"), drAddress("strCity"), drAddress("strState"), drAddress("strZip")})
            ' Rows come in contact-ID order; the email row has an empty phone, so NULLIF and
            ' COALESCE show its address instead.
            Assert.Equal({"PRN (555)401-1111", "WPN (555)401-2222", "PRN (555)401-3333", "NET grace.miller@example.org"},
                         env.Chart("SELECT strUserCode || ' ' || COALESCE(NULLIF(strPhoneNumber, ''), strEmail) FROM tblContact WHERE intReferenceType = 0 AND intReferenceID = " & lngID & " ORDER BY lngContactID").
                             Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray)
            ' Next of kin and emergency contact are the same person: one contact, with its phone and address.
            Dim drEmergency As DataRow = Row(env, "SELECT * FROM tblEmergencyContact WHERE lngPatientID = " & lngID)
            Assert.Equal({"Miller", "Tom", "SPO"}, {drEmergency("strLastName"), drEmergency("strFirstName"), drEmergency("strRelationship")})
            ' The emergency contact's phone is Miller's first home number and its address her
            ' city, the values the next-of-kin row shares.
            Assert.Equal("(555)401-1111", Row(env, "SELECT strPhoneNumber FROM tblContact WHERE intReferenceType = 1 AND intReferenceID = " & CLng(drEmergency("lngEmergencyContactID")))(0))
            Assert.Equal("Madison", Row(env, "SELECT strCity FROM tblAddress WHERE lngReferenceType = 3 AND lngReferenceID = " & CLng(drEmergency("lngEmergencyContactID")))(0))
            ' The referring physician is reached through the patient's course in tblStage.
            Dim lngRefPhys As Long = CLng(Row(env, "SELECT lngRefPhysicianID FROM tblStage WHERE lngPatientID = " & lngID)(0))
            Assert.Equal("Baker", Row(env, "SELECT strLastName FROM tblPhysicianReferring WHERE lngRefPhysicianID = " & lngRefPhys)(0))
            ' The payers whose name is a chart company's become the levels, in priority order (Garcia's Harbor Mutual is none).
            Const INSURANCE As String = "SELECT p.strPrimaryID || ':' || s.lngLevel || ':' || i.strExternalID || ':' || s.strPolicyNum || ':' || s.strRelation || ':' || s.strFirstName " &
                                        "FROM tblSubscriber s JOIN tblPatient p ON p.lngPatientID = s.lngPatientID JOIN tblInsurance i ON i.lngInsuranceID = s.lngInsuranceID ORDER BY 1"
            Assert.Equal("MOS001:1:Medicare Part B:1EG4-MIL-0001:SEL:Grace,MOS002:1:Blue Shield:BSH-2207781:OTH:Rosa", env.ChartList(INSURANCE))
            ' The unmatched payer is logged and skipped; Garcia still gets her other payer at
            ' level 1.
            Assert.Contains("Could not find the insurance, Harbor Mutual, in oncochart.", env.Log())

            ' Edit_DtTm is set a minute ahead so the patient edit is newer than the first run; the
            ' Pat_Pay row gets no new date, yet its policy number still reaches the chart in the
            ' final check.
            env.MakeRV("rv.db", "UPDATE Patient SET Last_Name = 'Miller-Stone', Edit_DtTm = datetime('now', 'localtime', '+1 minutes') WHERE Pat_ID1 = 1;" &
                               "UPDATE Pat_Pay SET Policy_Num = '1EG4-MIL-0002' WHERE PPY_ID = 51;")
            env.RunCycle()

            AssertPulled(env, {"MOS001", "MOS002", "OTHER"}, dteStart)
            Assert.Equal("Miller-Stone", Row(env, "SELECT strLastName FROM tblPatient WHERE lngPatientID = " & lngID)(0))
            ' Address, emergency contact and the four contacts keep their counts: the second cycle
            ' rewrites them rather than adding copies.
            Assert.Equal(1L, Row(env, "SELECT COUNT(*) FROM tblAddress WHERE lngReferenceType = 1 AND lngReferenceID = " & lngID)(0))
            Assert.Equal(1L, Row(env, "SELECT COUNT(*) FROM tblEmergencyContact WHERE lngPatientID = " & lngID)(0))
            Assert.Equal(4L, Row(env, "SELECT COUNT(*) FROM tblContact WHERE intReferenceType = 0 AND intReferenceID = " & lngID)(0))
            ' Only Miller's policy number changed; Garcia's level and policy stay as before.
            Assert.Equal("MOS001:1:Medicare Part B:1EG4-MIL-0002:SEL:Grace,MOS002:1:Blue Shield:BSH-2207781:OTH:Rosa", env.ChartList(INSURANCE))
        End Using
    End Sub

End Class
