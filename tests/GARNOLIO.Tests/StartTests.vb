''' <summary>
''' Checks that loading the bridge settings from an INI that declares two RV databases gives one
''' settings object per database, in INI order, numbered 1 and 2, with ARIA mapped to the Varis
''' family and MOSAIQ to the Impac family.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub LoadBridgeSettingsGivesOneSettingsPerRVDatabase()
        Using env As New TestEnv("[garnolio]
rvdbs=2
[garnolio-rv1]
RVSoftware=ARIA
[garnolio-rv2]
RVSoftware=MOSAIQ
")
            Assert.Equal(2, GarnoLio.AllSettings.Count)
            Dim oAria As clsSettings = GarnoLio.AllSettings(0), oMosaiq As clsSettings = GarnoLio.AllSettings(1)
            Assert.Equal({1, 2}, {oAria.RVID, oMosaiq.RVID})
            Assert.Equal("ARIA", oAria.RV)
            Assert.Equal(clsDataAccess.enumDatabaseRef.VARIAN_SQL_ARIA, oAria.RVSystem)
            Assert.Equal(clsSettings.eRVFamily.VarisFamily, oAria.RVFamily)
            Assert.Equal(clsDataAccess.enumDatabaseRef.MOSAIQ, oMosaiq.RVSystem)
            Assert.Equal(clsSettings.eRVFamily.ImpacFamily, oMosaiq.RVFamily)
        End Using
    End Sub

End Class
