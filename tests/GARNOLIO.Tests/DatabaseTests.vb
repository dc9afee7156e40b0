''' <summary>The database stand-in, through the program's own code: capture dates, the patient-ID batch, the patient check.</summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Two RV databases are configured, one ARIA and one MOSAIQ; only the first names the chart's
    ''' primary and backup ID fields, so the patient-ID tests select AllSettings(0).
    ''' </summary>
    Private Const INI As String = "[garnolio]
rvdbs=2
[garnolio-rv1]
RVSoftware=ARIA
ID_Fld_OC=strPrimaryID
ID_Fld_OC_Backup=strSecondaryID
[garnolio-rvdb1]
string=Data Source=aria.db
[garnolio-rv2]
RVSoftware=MOSAIQ
[garnolio-rvdb2]
string=Data Source=mosaiq.db
"

    ''' <summary>
    ''' The IDs are formatted straight into the SQL and lngPatientID is left to the database, so
    ''' callers read the new ID back by primary ID.
    ''' </summary>
    Private Shared Sub AddPatient(pPrimaryID As String, pSecondaryID As String)
        clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, String.Format(
            "INSERT INTO tblPatient (strPrimaryID, strSecondaryID, strLastName, strFirstName) VALUES ('{0}', '{1}', 'Test', 'Patient')", pPrimaryID, pSecondaryID))
    End Sub

    <Fact>
    Public Sub UpdateDateThenGetPreviousCaptureDateGivesTheDateOfEachRVDatabase()
        Using env As New TestEnv(INI)
            ' Each date carries seconds and one has an afternoon hour, so a lost time part or a
            ' 12-hour reading would break the equality checks.
            Dim dteAria As Date = #3/5/2024 2:07:09 PM#, dteMosaiq As Date = #11/30/2023 8:15:00 AM#
            ' GarnoLio.Settings picks the RV database that later calls work on; UpdateDate also
            ' takes the RV number, but GetPreviousCaptureDate reads the row of whichever Settings
            ' is current.
            GarnoLio.Settings = GarnoLio.AllSettings(0)
            GarnoLio.UpdateDate(clsSettings.eCapturedDates.PatientPull, 1, dteAria)
            GarnoLio.Settings = GarnoLio.AllSettings(1)
            GarnoLio.UpdateDate(clsSettings.eCapturedDates.PatientPull, 2, dteMosaiq)

            ' Settings still point at the second database here, so the Mosaiq date returns;
            ' switching back must give the ARIA date, showing each RV keeps its own row.
            Assert.Equal(dteMosaiq, GarnoLio.GetPreviousCaptureDate(clsSettings.eCapturedDates.PatientPull))
            GarnoLio.Settings = GarnoLio.AllSettings(0)
            Assert.Equal(dteAria, GarnoLio.GetPreviousCaptureDate(clsSettings.eCapturedDates.PatientPull))
            ' Stored as the stand-in stores dates, whatever the culture wrote into the UPDATE.
            Assert.Equal(1L, env.Chart("SELECT dtePatientPull = '2024-03-05 14:07:09' FROM tblTX_CaptureDate WHERE lngRVID = 1").Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub GetPatientIDFromMappingIDFindsByPrimaryThenSecondaryID()
        Using env As New TestEnv(INI)
            GarnoLio.Settings = GarnoLio.AllSettings(0)
            AddPatient("P100", "S100")
            AddPatient("P200", "S200")
            Dim intFirst As Integer = CInt(env.Chart("SELECT lngPatientID FROM tblPatient WHERE strPrimaryID = 'P100'").Rows(0)(0))
            Dim intSecond As Integer = CInt(env.Chart("SELECT lngPatientID FROM tblPatient WHERE strPrimaryID = 'P200'").Rows(0)(0))

            ' The backup field makes the program send its DECLARE ... IF @PatientID IS NULL batch.
            Assert.Equal(intFirst, GarnoLio.GetPatientIDFromMappingID("P100", "strPrimaryID", "strSecondaryID"))
            ' S200 matches no primary ID, so this result can only come from the backup field.
            Assert.Equal(intSecond, GarnoLio.GetPatientIDFromMappingID("S200", "strPrimaryID", "strSecondaryID"))
            ' An ID found in neither field gives 0 rather than an error.
            Assert.Equal(0, GarnoLio.GetPatientIDFromMappingID("NOBODY", "strPrimaryID", "strSecondaryID"))
        End Using
    End Sub

    <Fact>
    Public Sub IsPatientInOCIsTrueOnceThePatientExists()
        Using env As New TestEnv(INI)
            GarnoLio.Settings = GarnoLio.AllSettings(0)
            Assert.False(GarnoLio.IsPatientInOC("P300"))
            AddPatient("P300", "")
            ' The padded ID still finds the patient, so surrounding spaces do not break the check.
            Assert.True(GarnoLio.IsPatientInOC(" P300 "))
        End Using
    End Sub

End Class
