Imports Mono.Data.Sqlite

''' <summary>The treatment-log synch (TransTXLogFromRV): the Aria history mirrored into the chart's tblTx11_ tables.</summary>
Public Class TxLogTests

    ''' <summary>
    ''' {n} sets rvdbs to 1 or 2 and {overlap} sets RVOverlap. The second RV section, which points
    ''' at aria2.db and has no ID field keys, only matters in the overlap test, where rvdbs is 2.
    ''' </summary>
    Private Const INI As String = "[garnolio]
rvdbs={n}
RVOverlap={overlap}
[garnolio-rv1]
RVSoftware=ARIA
ID_Fld_RV=PatientId
ID_Fld_OC=strPrimaryID
ID_Fld_OC_Backup=strSecondaryID
TransTXLogFromRV=TRUE
[garnolio-rvdb1]
string=Data Source={dir}/aria.db
[garnolio-rv2]
RVSoftware=ARIA
TransTXLogFromRV=TRUE
[garnolio-rvdb2]
string=Data Source={dir}/aria2.db
"

    ''' <summary>
    ''' Counts the chart rows of pTable that match pWhere. The default "1=1" counts every row. The
    ''' table name and the clause are pasted into the SQL as they are given.
    ''' </summary>
    Private Shared Function Count(pEnv As TestEnv, pTable As String, Optional pWhere As String = "1=1") As Integer
        Return CInt(pEnv.Chart("SELECT COUNT(*) AS n FROM " & pTable & " WHERE " & pWhere).Rows(0)("n"))
    End Function

    ''' <summary>
    ''' Runs a scalar query straight against the first RV database (aria.db), not through the
    ''' program, so the mirrors can be compared with their source.
    ''' </summary>
    Private Shared Function RV(pEnv As TestEnv, pSQL As String) As Integer
        Using oConn As New SqliteConnection("Data Source=" & Path.Combine(pEnv.Folder, "aria.db"))
            oConn.Open()
            Using oCmd As New SqliteCommand(pSQL, oConn)
                Return CInt(oCmd.ExecuteScalar)
            End Using
        End Using
    End Function

    <Fact>
    Public Sub SynchMirrorsTheAriaHistoryAndUpdatesAChangedRow()
        Using env As New TestEnv(INI.Replace("{n}", "1").Replace("{overlap}", "FALSE"))
            ' Flags history row 605 as a PI field so that the flag's mirrored value can be checked
            ' further down.
            env.MakeRV("aria.db", "SampleAria.sql", "UPDATE ExternalFieldCommonHstry SET PIFlag = 1 WHERE RadiationHstrySer = 605")
            ' Only RV patient ser 2 (ID ARIA002) is in the chart, as chart patient 7.
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, "INSERT INTO tblPatient (lngPatientID, strPrimaryID) VALUES (7, 'ARIA002')")
            env.RunCycle()

            ' Each mirror holds one row per RV row (the sample's rows all lie after the empty capture date).
            For Each strTable As String In {"Course", "DoseContribution", "EnergyMode", "Machine", "PlanSetup", "Prescription", "Radiation",
                                            "RadiationHstry", "RadiationRefPoint", "RefPoint", "RefPointHstry", "ExternalField",
                                            "ExternalFieldCommon", "ExternalFieldHstry", "ExternalFieldCommonHstry"}
                Dim intRV As Integer = RV(env, "SELECT COUNT(*) FROM " & strTable)
                ' The count must be above zero as well as equal. Without that, an empty RV table
                ' and an empty mirror would pass the check.
                Assert.True(intRV > 0 AndAlso intRV = Count(env, "tblTx11_" & strTable), "tblTx11_" & strTable)
            Next
            ' TFHFull holds one row per row of the view joined to vv_ExternalFieldCommon on
            ' RadiationSer.
            Assert.Equal(RV(env, "SELECT COUNT(*) FROM vv_syTFHFull t JOIN vv_ExternalFieldCommon e ON e.RadiationSer = t.RadiationSer"), Count(env, "tblTx11_TFHFull"))
            ' Only the RV patient that the chart holds is mapped.
            Assert.Equal(1, Count(env, "tblTx11_Patient", "intPatientSer = 2 AND lngPatientID = 7"))
            ' The total of one row shows that no other RV patient gets a mapping row.
            Assert.Equal(1, Count(env, "tblTx11_Patient"))
            Assert.Equal(1, Count(env, "tblTx11_RadiationHstry", "intRadiationHstrySer = 601 AND dblTreatmentTime = 0.6 AND intRadiationSer = 81"))
            Assert.Equal(1, Count(env, "tblTx11_TFHFull", "intTreatmentRecordSer = 705 AND strEnergyMode = '6X' AND intRadiationHstrySer = 605"))
            Assert.Equal(1, Count(env, "tblTx11_DoseConfig", "strConfigValue = 'cGy'"))
            ' A PI field's flag is stored as the chart's BIT keeps it: 1.
            Assert.Equal(1, Count(env, "tblTx11_ExternalFieldCommonHstry", "intRadiationHstrySer = 605 AND blnPIFlag = 1"))
            ' Each table stores the newest HstryDateTime it read.
            Dim dteNewest As Date = env.Chart("SELECT dteHstryDateTime FROM tblTx11_RadiationHstry").Rows.Cast(Of DataRow).Max(Function(r) CDate(r(0)))
            ' The capture date stored for RV 1 must equal the largest dteHstryDateTime among the
            ' mirrored history rows.
            Assert.Equal(dteNewest, CDate(env.Chart("SELECT dteRadiationHstry FROM tblTX_CaptureDate WHERE lngRVID = 1").Rows(0)(0)))

            ' A changed RV row updates its mirror row.
            env.MakeRV("aria.db", "UPDATE RadiationHstry SET TreatmentTime = 0.9, HstryDateTime = datetime('now', 'localtime') WHERE RadiationHstrySer = 601;
                                   UPDATE ExternalFieldHstry SET StopAngle = 310 WHERE RadiationHstrySer = 601;")
            env.RunCycle()
            ' The count stays at 6, so row 601 was updated in place rather than added again. Its
            ' HstryDateTime was moved to now, after the stored capture date.
            Assert.Equal(6, Count(env, "tblTx11_RadiationHstry"))
            Assert.Equal(1, Count(env, "tblTx11_RadiationHstry", "intRadiationHstrySer = 601 AND dblTreatmentTime = 0.9"))
            Assert.Equal(6, Count(env, "tblTx11_ExternalFieldHstry"))
            ' The ExternalFieldHstry change set no timestamp of its own, yet the mirror row for
            ' 601 carries the new stop angle.
            Assert.Equal(1, Count(env, "tblTx11_ExternalFieldHstry", "intRadiationHstrySer = 601 AND dblStopAngle = 310"))
        End Using
    End Sub

    ''' <summary>A table whose statements the chart refuses (here a check of the chart, for one cycle) keeps its capture date,
    ''' so its rows are synched next time.</summary>
    <Fact>
    Public Sub ATableThatFailsToCommitIsSynchedNextTime()
        Using env As New TestEnv(INI.Replace("{n}", "1").Replace("{overlap}", "FALSE"))
            env.MakeRV("aria.db", "SampleAria.sql")
            ' Queries the chart through the program first, so that tblTx11_RadiationHstry exists
            ' in oncochart.db when the trigger that names it is created.
            env.Chart("SELECT 1")
            Using oConn As New SqliteConnection("Data Source=" & Path.Combine(env.Folder, "oncochart.db"))
                oConn.Open()
                ' The trigger aborts every insert into this mirror for as long as it exists.
                Using oCmd As New SqliteCommand("CREATE TRIGGER trgRefused BEFORE INSERT ON tblTx11_RadiationHstry BEGIN SELECT RAISE(ABORT, 'refused'); END", oConn)
                    oCmd.ExecuteNonQuery()
                End Using
            End Using
            env.RunCycle()
            Assert.Equal(0, Count(env, "tblTx11_RadiationHstry"))

            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, "DROP TRIGGER trgRefused")
            env.RunCycle()
            ' All six rows arrive once the trigger is gone, because the failed cycle did not
            ' advance this table's capture date.
            Assert.Equal(6, Count(env, "tblTx11_RadiationHstry"))
        End Using
    End Sub

    <Fact>
    Public Sub WithRVOverlapTheSameSerialsOfTwoRVDatabasesStayApart()
        Using env As New TestEnv(INI.Replace("{n}", "2").Replace("{overlap}", "TRUE"))
            env.MakeRV("aria.db", "SampleAria.sql")
            ' The second database differs from the first only in the gantry rotation of radiation
            ' 81.
            env.MakeRV("aria2.db", "SampleAria.sql", "UPDATE ExternalField SET GantryRtn = 90 WHERE RadiationSer = 81;")
            env.RunCycle()
            ' Each database's three radiations are stored under their own lngRVID, even though the
            ' serials are the same in both.
            Assert.Equal(3, Count(env, "tblTx11_Radiation", "lngRVID = 1"))
            Assert.Equal(3, Count(env, "tblTx11_Radiation", "lngRVID = 2"))
            ' One dose config row is kept per RV database.
            Assert.Equal(2, Count(env, "tblTx11_DoseConfig"))
            ' Radiation 81 keeps 300 from the sample for RV 1 and 90 for RV 2.
            Assert.Equal(1, Count(env, "tblTx11_ExternalField", "intRadiationSer = 81 AND dblGantryRtn = 300 AND lngRVID = 1"))
            Assert.Equal(1, Count(env, "tblTx11_ExternalField", "intRadiationSer = 81 AND dblGantryRtn = 90 AND lngRVID = 2"))
            Assert.Equal(6, Count(env, "tblTx11_RadiationHstry", "lngRVID = 2"))
        End Using
    End Sub

End Class
