''' <summary>The file pull and the Impac table import through the cycle, on the shipped sample RV databases.</summary>
Public Class FilePullAndImportTests

    Private Shared Function Count(pEnv As TestEnv, pSQL As String) As Long
        Return CLng(pEnv.Chart(pSQL).Rows(0)(0))
    End Function

    ''' <summary>The INI of one Impac database that runs the table import alone, of the tables (and keys) in pTables.</summary>
    Private Shared Function ImportIni(pTables As String) As String
        Return "[garnolio]
rvdbs=1
[garnolio-rv1]
RVSoftware=IMPAC
ImportOnly=TRUE
ImportTableNames=" & pTables & "
[garnolio-rvdb1]
string=Data Source=impac.db
[garnolio_rvimport]
FirstImportTimeStart=00:00:00
LastImportTimeStart=23:59:59
ImportTimeBuffer=0
"
    End Function

    ''' <summary>
    ''' The file pull of the Mosaiq sample with the range key pRange (and pRVKeys); the patients in the chart with a course,
    ''' and the scanned pages where BuildPatientPath looks for them (root\0 or 1 and the last digit of Pat_ID1\Pat_ID1 as
    ''' hex.Filenum): Miller's three, Garcia's generic scan (in the second choice, \1 and the digit).
    ''' </summary>
    Private Shared Function StartFilePull(pRange As String, Optional pRVKeys As String = "", Optional pExtraRV As String = "") As TestEnv
        Dim env As New TestEnv("[garnolio]
rvdbs=1
GenericFileName=scan.pdf
" & pRange & "
[garnolio-rv1]
RVSoftware=MOSAIQ
ID_Fld_RV=IDENT|IDA
ID_Fld_OC=strPrimaryID
ID_Fld_OC_Backup=strSecondaryID
PullPatientFiles=TRUE
FilePullEncounter=TRUE
FilePullRootPath={dir}/docs
" & pRVKeys & "
[garnolio-rvdb1]
string=Data Source=rv.db
")
        env.MakeRV("rv.db", {"SampleMosaiq.sql", pExtraRV}.Where(Function(x) x <> "").ToArray)
        env.Chart("INSERT INTO tblPatient (lngPatientID, strPrimaryID, strLastName, strFirstName) VALUES (7, 'MOS001', 'Miller', 'Grace'), (8, 'MOS002', 'Garcia', 'Hector');" &
                  "INSERT INTO tblStage (lngPatientID, strStatus, blnActive, lngPhysicianID) VALUES (7, 'A', 1, 1), (8, 'A', 1, 1)")
        Dim strRoot As String = Path.Combine(env.Folder, "docs")
        For Each strFile As String In {"\01\00000001.007\consult_p1.pdf", "\01\00000001.007\consult_p2.pdf", "\01\00000001.007\summary_w1.pdf", "\12\00000002.003\scan.pdf"}
            Directory.CreateDirectory(strRoot & strFile.Substring(0, 16))
            File.WriteAllText(strRoot & strFile, strFile)
        Next
        Return env
    End Function

    <Fact>
    Public Sub FilePullAssignsTheSampleDocumentsToTheirPatientsNodeOnce()
        Using env As TestEnv = StartFilePull("EncounterDateRange=2000-01-01|2099-12-31")
            env.RunCycle()
            env.RunCycle()

            ' Each page once (the second cycle assigns none again), under a node named after its document type, below the
            ' RV's "... Documents" node; the copy in the chart's folder holds the page.
            Dim dt As DataTable = env.Chart("SELECT d.lngPatientID, n.strText, p.strText AS strParent, d.strTitle, d.strFilePath FROM tblEMR_Document d " &
                                            "JOIN tblEMR_Node n ON n.lngNodeID = d.lngNodeID JOIN tblEMR_Node p ON p.lngNodeID = n.lngParentID")
            Assert.Equal({"7 Consult Note", "7 Consult Note", "7 Treatment Summary", "8 Lab Report"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & " " & r(1).ToString).OrderBy(Function(x) x).ToArray)
            For Each dr As DataRow In dt.Rows
                Assert.EndsWith(" Documents", CStr(dr("strParent")))
                Assert.StartsWith(CStr(dr("strText")) & " - ", CStr(dr("strTitle")))
                Assert.EndsWith(Path.GetFileName(CStr(dr("strFilePath"))), File.ReadAllText(CStr(dr("strFilePath"))))
            Next
            Assert.Equal(3L, Count(env, "SELECT COUNT(*) FROM tblEMR_Node WHERE lngParentID > 0"))
        End Using
    End Sub

    ''' <summary>
    ''' A range of one date has no end: by encounter, and by follow-up appointment (Miller and Garcia have coming ones).
    ''' A document type with an apostrophe names its node.
    ''' </summary>
    <Theory>
    <InlineData("EncounterDateRange=2000-01-01", "")>
    <InlineData("FUDaterange=2000-01-01", "FilePullFollowUp=TRUE")>
    Public Sub FilePullTakesASingleDateAsTheStartOfTheRange(pRange As String, pRVKeys As String)
        Using env As TestEnv = StartFilePull(pRange, pRVKeys, "UPDATE Prompt SET Text = 'Doctor''s Lab Report' WHERE Enum = 46")
            env.RunCycle()
            Assert.Equal("7 Consult Note,7 Consult Note,7 Treatment Summary,8 Doctor's Lab Report",
                         env.ChartList("SELECT d.lngPatientID || ' ' || n.strText FROM tblEMR_Document d JOIN tblEMR_Node n ON n.lngNodeID = d.lngNodeID ORDER BY 1"))
        End Using
    End Sub

    <Fact>
    Public Sub ImpacImportClonesTheTablesUpdatesAChangedRowAndLogsTheStatus()
        Dim arrTables As String() = {"AdmDept", "Admin", "Dose_Hst", "Fld_Hst", "Patient", "Ident", "Machine", "Staff", "Site", "TxField"}
        Using env As New TestEnv(ImportIni(String.Join(",", arrTables)))
            ' A treatment of today, so that the treated patient's demographics are imported again.
            env.MakeRV("impac.db", "SampleImpac.sql", "INSERT INTO Dose_Hst (CRC, DHS_ID, Pat_ID1, Tx_Date, Edit_Date) VALUES (0, 52, 1002, date('now', 'localtime'), '2024-01-12')")
            env.RunCycle()
            ' The treated patient's tables are each committed with their own rows only.
            Dim strLog As String = env.Log()
            Assert.DoesNotContain("Committing Current Batch: 2", strLog.Substring(strLog.IndexOf("IMPAC IMPORT TREATED PATIENTS")))

            For Each strTable As String In arrTables
                Assert.Equal(If(strTable = "Dose_Hst" OrElse strTable = "Patient" OrElse strTable.StartsWith("Ad") OrElse strTable = "Ident", 2L, 1L), Count(env, "SELECT COUNT(*) FROM " & strTable))
            Next
            Assert.Equal("O'Neill", env.Chart("SELECT Last_Name FROM Patient WHERE Pat_ID1 = 1002").Rows(0)(0))
            Assert.Equal("1900-01-01", env.Chart("SELECT Consult_Date FROM Admin WHERE ADM_ID = 2").Rows(0)(0).ToString.Substring(0, 10))

            env.MakeRV("impac.db", "UPDATE Patient SET Last_Name = 'Brennan-Hart', Edit_Date = date('now', 'localtime') WHERE Pat_ID1 = 1001")
            env.RunCycle()

            Assert.Equal("Brennan-Hart", env.Chart("SELECT Last_Name FROM Patient WHERE Pat_ID1 = 1001").Rows(0)(0))
            Assert.Equal(2L, Count(env, "SELECT COUNT(*) FROM Patient"))
            Dim dtStatus As DataTable = env.Chart("SELECT * FROM tblImpac_ImportStatus ORDER BY lngImportStatusID")
            Assert.Equal(2, dtStatus.Rows.Count)
            For Each strTable As String In arrTables
                Assert.Equal(1L, Convert.ToInt64(dtStatus.Rows(1)("bln" & strTable & "_Success")))
            Next
        End Using
    End Sub

    ''' <summary>With ImportPatIDFilter only the listed patients are cloned, also from the Patient table, which a row enters by its edit or create date.</summary>
    <Fact>
    Public Sub ImportPatIDFilterKeepsOtherPatientsOut()
        Using env As New TestEnv(ImportIni("Patient" & vbLf & "ImportPatIDFilter=1002"))
            env.MakeRV("impac.db", "SampleImpac.sql")
            env.RunCycle()

            Assert.Equal("1002", env.ChartList("SELECT Pat_ID1 FROM Patient"))
        End Using
    End Sub

    ''' <summary>Under a day-first culture a table's last import time is stored as a date that reads back the same.</summary>
    <Fact>
    Public Sub ImportTimeIsStoredAsADateUnderADayFirstCulture()
        Using env As New TestEnv(ImportIni("Staff"))
            env.MakeRV("impac.db", "SampleImpac.sql")
            Dim dteStart As Date = Now.AddSeconds(-1)
            env.RunCycle("fi-FI")

            Assert.True(CDate(env.Chart("SELECT dteStaff_OCTable FROM tblTX_CaptureDate WHERE lngRVID = 1").Rows(0)(0)) >= dteStart)
        End Using
    End Sub

    ''' <summary>Each Impac database is imported in the same cycle (each keeps its own last import time); one without import tables is not.</summary>
    <Fact>
    Public Sub ImportRunsForEveryImpacDatabaseOfTheCycle()
        Using env As New TestEnv("[garnolio]
rvdbs=3
[garnolio-rv1]
RVSoftware=ARIA
[garnolio-rvdb1]
string=Data Source=aria.db
[garnolio-rv2]
RVSoftware=IMPAC
ImportTableNames=Staff
[garnolio-rvdb2]
string=Data Source=impac.db
[garnolio-rv3]
RVSoftware=IMPAC
ImportTableNames=Machine
[garnolio-rvdb3]
string=Data Source=impac.db
[garnolio_rvimport]
FirstImportTimeStart=00:00:00
LastImportTimeStart=23:59:59
ImportTimeBuffer=15
")
            env.MakeRV("aria.db", "SampleAria.sql")
            env.MakeRV("impac.db", "SampleImpac.sql")
            env.RunCycle()

            Dim dt As DataTable = env.Chart("SELECT COALESCE(blnStaff_Success, '-') || COALESCE(blnMachine_Success, '-') FROM tblImpac_ImportStatus ORDER BY lngImportStatusID")
            Assert.Equal({"1-", "-1"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray)
            Assert.Equal({1L, 1L}, {Count(env, "SELECT COUNT(*) FROM Staff"), Count(env, "SELECT COUNT(*) FROM Machine")})
        End Using
    End Sub

End Class
