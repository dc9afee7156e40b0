' Copies external-field detail rows for radiation and radiation-history records into the local
' tblTx11 tables, and supplies the table lists and SQL used by the treatment-log sync.
' ProcessSubTable takes the parent table's primary keys and splits them into chunks of 100. Each
' chunk goes to one of the two ProcessSubTableRadiation helpers, which read the source rows and
' add one insert-or-update statement per row to a shared list. ProcessSubTable commits that list
' whenever it grows past the flush threshold and once more at the end. The other functions map
' table names to captured-date values, list the tables for the configured family, and pick the SQL
' builder for that family.
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports onco.data
Imports onco.business
Imports onco.presentation
Imports onco.data.components

Partial Friend Module modTXLog

#Region "Class Level"

   ''' <summary>
   ''' Builds the statements for one chunk of RadiationSer keys. Each row from ExternalField and
   ''' from ExternalFieldCommon fills one template, and the result is appended to plstSQLToRun;
   ''' nothing is executed here. The three RVID strings are formatted in after the data values, so
   ''' in the ExternalField template they are {2},{3},{4} and in the common template {4},{5},{6}.
   ''' </summary>
   Private Sub ProcessSubTableRadiation(ByVal pstrExternalFieldSQL As String, ByVal pstrExternalFieldCommonSQL As String,
                                        ByVal plstSQLToRun As List(Of String), ByVal plstSelectKeys As List(Of Integer),
                                        ByVal pstrRVIDCondition As String, ByVal pstrRVIDField As String, ByVal pstrRVIDValue As String)
      ' The keys are joined straight into the IN list, so each call must get a non-empty chunk.
      ' ProcessSubTable only calls with 1 to 100 keys.
      Dim strExternalFieldGETSQL As String = String.Format("SELECT GantryRtn as dblGantryRtn, RadiationSer FROM ExternalField WHERE RadiationSer IN ({0})",
                                                           onco.data.clsSharedMethod.JoinList(plstSelectKeys, ","))
      Using dt As DataTable = GarnoLio.GetRVDT(strExternalFieldGETSQL, GarnoLio.Settings, 0, 120, False)
         For Each row As DataRow In dt.Rows
            ' Placeholder order matches the radiation template: {0} serial, {1} gantry rotation,
            ' then condition, field list and value. For example, serial 12 with gantry 180 and no
            ' overlap gives INSERT ... VALUES (12,180).
            plstSQLToRun.Add(String.Format(pstrExternalFieldSQL, _
                                           clsSharedMethod.CIntNull(row("RadiationSer"), 0), _
                                           clsSharedMethod.CDblNull(row("dblGantryRtn"), 0.0), _
                                           pstrRVIDCondition, pstrRVIDField, pstrRVIDValue))
         Next
      End Using
      ' The meterset column is not fixed; the select expression comes from the
      ' AriaTXLogRadiation_Meterset setting and is aliased dblMetersetPerGy.
      Dim strExternalFieldCommonGETSQL As String = _
       String.Format("SELECT RadiationSer AS intRadiationSer,EnergyModeSer AS intEnergyModeSer," & vbCrLf & _
                     "       {0} AS dblMetersetPerGy,TreatmentTime AS dblTreatmentTime " & vbCrLf & _
                     "FROM ExternalFieldCommon WHERE RadiationSer IN ({1}) ", GarnoLio.Settings.AriaTXLogRadiation_Meterset, _
                            onco.data.clsSharedMethod.JoinList(plstSelectKeys, ","))
      Using dt As DataTable = GarnoLio.GetRVDT(strExternalFieldCommonGETSQL, GarnoLio.Settings, 0, 120, False)
         For Each row As DataRow In dt.Rows
            plstSQLToRun.Add(String.Format(pstrExternalFieldCommonSQL, clsSharedMethod.CIntNull(row("intRadiationSer"), 0), _
                                           clsSharedMethod.CIntNull(row("intEnergyModeSer"), 0), _
                                           clsSharedMethod.CDblNull(row("dblMetersetPerGy"), 0.0), _
                                           clsSharedMethod.CDblNull(row("dblTreatmentTime"), 0.0), _
                                           pstrRVIDCondition, pstrRVIDField, pstrRVIDValue))
         Next
      End Using
   End Sub

   ''' <summary>
   ''' History version of ProcessSubTableRadiation, keyed on RadiationHstrySer. The
   ''' ExternalFieldHstry template uses {0}-{7} for data and {8}-{10} for the RVID parts. The
   ''' ExternalFieldCommonHstry template uses {0}-{4} for data and {5}-{7} for the RVID parts.
   ''' </summary>
   Private Sub ProcessSubTableRadiationHistory(ByVal pstrExternalFieldSQL As String, ByVal pstrExternalFieldCommonSQL As String,
                                              ByVal plstSQLToRun As List(Of String), ByVal plstSelectKeys As List(Of Integer),
                                              ByVal pstrRVIDCondition As String, ByVal pstrRVIDField As String, ByVal pstrRVIDValue As String)
      Dim strExternalFieldGETSQL As String = String.Format("SELECT RadiationHstrySer AS intRadiationHstrySer,Technique AS strTechnique, " & vbCrLf &
              "	    DoseRate AS intDoseRate,StopAngle AS dblStopAngle, " & vbCrLf &
              "	    CollX1 AS dblCollX1,CollY1 AS dblCollY1, " & vbCrLf &
              "	    CollX2 AS dblCollX2,CollY2 AS dblCollY2 " & vbCrLf &
              "FROM   ExternalFieldHstry " & vbCrLf &
              "WHERE  RadiationHstrySer IN ({0}) ", onco.data.clsSharedMethod.JoinList(plstSelectKeys, ","))
      Using dt As DataTable = GarnoLio.GetRVDT(strExternalFieldGETSQL, GarnoLio.Settings, 0, 120, False)
         For Each row As DataRow In dt.Rows
            ' Technique is the only text value. It goes through Clean and is then placed inside
            ' single quotes by the template ('{1}').
            plstSQLToRun.Add(String.Format(pstrExternalFieldSQL,
                                           clsSharedMethod.CIntNull(row("intRadiationHstrySer"), 0),
                                           clsSharedMethod.Clean(clsSharedMethod.CStrNull(row("strTechnique"), "")),
                                           clsSharedMethod.CIntNull(row("intDoseRate"), 0),
                                           clsSharedMethod.CDblNull(row("dblStopAngle"), 0.0),
                                           clsSharedMethod.CDblNull(row("dblCollX1"), 0.0),
                                           clsSharedMethod.CDblNull(row("dblCollY1"), 0.0),
                                           clsSharedMethod.CDblNull(row("dblCollX2"), 0.0),
                                           clsSharedMethod.CDblNull(row("dblCollY2"), 0.0),
                                           pstrRVIDCondition, pstrRVIDField, pstrRVIDValue))
         Next
      End Using
      Dim strExternalFieldCommonGETSQL As String = _
                  String.Format("SELECT NominalEnergy AS intNominalEnergy,ActualMeterset AS intActualMeterset," & vbCrLf & _
                                "	   PFFlag AS blnPFFlag,PIFlag AS blnPIFlag," & vbCrLf & _
                                "	   RadiationHstrySer AS intRadiationHstrySer " & vbCrLf & _
                                "FROM  ExternalFieldCommonHstry " & vbCrLf & _
                                "WHERE RadiationHstrySer IN ({0}) ", onco.data.clsSharedMethod.JoinList(plstSelectKeys, ","))
      Using dt As DataTable = GarnoLio.GetRVDT(strExternalFieldCommonGETSQL, GarnoLio.Settings, 0, 120, False)
         For Each row As DataRow In dt.Rows
            ' The PF and PI flags are read with CIntNull, so they are written into the statement
            ' as integers, not as True/False literals.
            plstSQLToRun.Add(String.Format(pstrExternalFieldCommonSQL, clsSharedMethod.CIntNull(row("intRadiationHstrySer"), 0), _
                                           clsSharedMethod.CIntNull(row("intNominalEnergy"), 0), _
                                           clsSharedMethod.CIntNull(row("intActualMeterset"), 0), _
                                           clsSharedMethod.CIntNull(row("blnPFFlag"), 0), _
                                           clsSharedMethod.CIntNull(row("blnPIFlag"), 0),
                                           pstrRVIDCondition, pstrRVIDField, pstrRVIDValue))
         Next
      End Using
   End Sub


   ''' <summary>
   ''' Entry point for the sub-tables of one parent table; only "radiation" and "radiationhstry"
   ''' (any letter case) produce statements. With any other name, or an empty key list, no
   ''' statements are built and the method ends by logging that there were no rows.
   ''' </summary>
   Private Sub ProcessSubTable(ByVal pParentTable As String, ByVal lstPrimaryKeys As List(Of Integer))
      ' Running total of statements already flushed. It is used only to print the range numbers in
      ' the log.
      Dim intEndSectionRecord As Integer
      ' An empty key list is logged but does not stop the method. The loops then run zero times
      ' and the final Else branch logs again.
      If Not (lstPrimaryKeys.Count > 0) Then
         clsSharedMethod.GarnolioLog(String.Format("There are no primary key values to process the subtables of {0} ", pParentTable), "", "")
      End If
      Dim lstSQLToRun As New List(Of String)
      Dim strExtraConditions As String = ""
      Dim strExistsSQLFields As String = ""
      Dim strExistsSQLValue As String = ""
      Dim strExternalFieldSQL As String = ""
      Dim strExternalFieldCommonSQL As String = ""

      ' When RV overlap is on, every row is also keyed by lngRVID. With RVUID 7 the three strings
      ' become " AND lngRVID = 7", ", lngRVID" and ", 7". The EXISTS/UPDATE filters and the INSERT
      ' column and value lists then all include it. When overlap is off they stay empty and only
      ' the serial identifies a row.
      If GarnoLio.Settings.RVOverlap Then
         strExtraConditions = " AND lngRVID = " & GarnoLio.Settings.RVUID
         strExistsSQLFields = ", lngRVID"
         strExistsSQLValue = ", " & GarnoLio.Settings.RVUID
      End If

      Select Case pParentTable.ToLower()

         Case "radiation"
            ' The statement inserts the row if no row with that serial (and RVID) exists,
            ' otherwise it updates it. Running the sync again therefore updates rows instead of
            ' duplicating them.
            strExternalFieldSQL = "IF NOT EXISTS(SELECT intRadiationSer FROM tblTx11_ExternalField WHERE intRadiationSer={0}{2}) BEGIN " & vbCrLf &
                                "   INSERT INTO tblTx11_ExternalField (intRadiationSer,dblGantryRtn{3}) VALUES ({0},{1}{4}) END " & vbCrLf &
                                "ELSE BEGIN " & vbCrLf &
                                "   UPDATE tblTx11_ExternalField SET dblGantryRtn={1} WHERE intRadiationSer={0}{2} END "

            strExternalFieldCommonSQL = "IF NOT EXISTS(SELECT intEnergyModeSer,intRadiationSer FROM tblTx11_ExternalFieldCommon WHERE intRadiationSer={0}{4}) BEGIN " & vbCrLf &
             "   INSERT INTO tblTx11_ExternalFieldCommon (intRadiationSer,intEnergyModeSer,dblMetersetPerGy,dblTreatmentTime{5}) " & vbCrLf &
             "   VALUES ({0},{1},{2},{3}{6}) END " & vbCrLf &
             "ELSE BEGIN " & vbCrLf &
             "   UPDATE tblTx11_ExternalFieldCommon SET intEnergyModeSer={1}, dblMetersetPerGy={2},dblTreatmentTime={3} WHERE intRadiationSer={0}{4} END "
            ' Collects keys into chunks of 100 so each source query has a bounded IN list. For
            ' example, 250 keys are processed as 100, 100 and then the 50 left over after the
            ' loop.
            Dim Items As New List(Of Integer)
            For Each pk As Integer In lstPrimaryKeys
               Items.Add(pk)
               If Items.Count = 100 Then
                  ProcessSubTableRadiation(strExternalFieldSQL, strExternalFieldCommonSQL, lstSQLToRun, Items, strExtraConditions, strExistsSQLFields, strExistsSQLValue)
                  Items.Clear()
                  ' The flush check runs only after a full chunk, so the list can exceed
                  ' FLUSHCOUNT by up to one chunk's worth of statements. For example, after 400
                  ' statements the log shows (1-400); a later flush of 350 shows (401-750).
                  If lstSQLToRun.Count >= TableSyncState.FLUSHCOUNT Then
                     intEndSectionRecord += lstSQLToRun.Count
                     clsSharedMethod.GarnolioLog_Format("Total queries to be run for ExternalField tables for {0}: {1} ({2}-{3})", pParentTable, lstSQLToRun.Count, intEndSectionRecord - lstSQLToRun.Count + 1, intEndSectionRecord)
                     GarnoLio.SQLCommitInBatches(clsDataAccess.enumDatabaseRef.OncoData, lstSQLToRun, 100)
                     lstSQLToRun.Clear()
                  End If
               End If
            Next
            ' Handles the final partial chunk. Its statements are not flushed here; they stay in
            ' lstSQLToRun for the commit after the Select.
            If Items.Count > 0 Then
               ProcessSubTableRadiation(strExternalFieldSQL, strExternalFieldCommonSQL, lstSQLToRun, Items, strExtraConditions, strExistsSQLFields, strExistsSQLValue)
            End If

         Case "radiationhstry"
            strExternalFieldSQL = "IF NOT EXISTS(SELECT intRadiationHstrySer FROM tblTx11_ExternalFieldHstry WHERE intRadiationHstrySer={0}{8}) BEGIN " & vbCrLf &
                                  "   INSERT INTO tblTx11_ExternalFieldHstry (intRadiationHstrySer,strTechnique,intDoseRate,dblStopAngle,dblCollX1,dblCollY1,dblCollX2,dblCollY2{9}) " & vbCrLf &
                                  "   VALUES ({0},'{1}',{2},{3},{4},{5},{6},{7}{10}) END " & vbCrLf &
                                  "ELSE BEGIN " & vbCrLf &
                                  "   UPDATE tblTx11_ExternalFieldHstry SET strTechnique='{1}',intDoseRate={2},dblStopAngle={3},dblCollX1={4},dblCollY1={5},dblCollX2={6},dblCollY2={7} WHERE intRadiationHstrySer={0}{8} END "

            ' The INSERT lists the serial last, so the VALUES order is {1},{2},{3},{4},{0}. The
            ' RVID column and value follow it as {6} and {7}.
            strExternalFieldCommonSQL = "IF NOT EXISTS(SELECT intRadiationHstrySer FROM tblTx11_ExternalFieldCommonHstry WHERE intRadiationHstrySer={0}{5}) BEGIN " & vbCrLf &
             "   INSERT INTO tblTx11_ExternalFieldCommonHstry (intNominalEnergy,intActualMeterset,blnPFFlag,blnPIFlag,intRadiationHstrySer{6}) " & vbCrLf &
             "   VALUES ({1},{2},{3},{4},{0}{7}) END " & vbCrLf &
             "ELSE BEGIN " & vbCrLf &
             "   UPDATE tblTx11_ExternalFieldCommonHstry SET intNominalEnergy={1},intActualMeterset={2}, blnPFFlag={3}, blnPIFlag={4} " & vbCrLf &
             "   WHERE intRadiationHstrySer={0}{5} END "
            Dim Items As New List(Of Integer)
            For Each pk As Integer In lstPrimaryKeys
               Items.Add(pk)
               If Items.Count = 100 Then
                  ProcessSubTableRadiationHistory(strExternalFieldSQL, strExternalFieldCommonSQL, lstSQLToRun, Items, strExtraConditions, strExistsSQLFields, strExistsSQLValue)
                  Items.Clear()
                  If lstSQLToRun.Count >= TableSyncState.FLUSHCOUNT Then
                     intEndSectionRecord += lstSQLToRun.Count
                     clsSharedMethod.GarnolioLog_Format("Total queries to be run for ExternalField tables for {0}: {1} ({2}-{3})", pParentTable, lstSQLToRun.Count, intEndSectionRecord - lstSQLToRun.Count + 1, intEndSectionRecord)
                     GarnoLio.SQLCommitInBatches(clsDataAccess.enumDatabaseRef.OncoData, lstSQLToRun, 100)
                     lstSQLToRun.Clear()
                  End If
               End If
            Next
            If Items.Count > 0 Then
               ProcessSubTableRadiationHistory(strExternalFieldSQL, strExternalFieldCommonSQL, lstSQLToRun, Items, strExtraConditions, strExistsSQLFields, strExistsSQLValue)
            End If


      End Select
      ' Commits whatever is left after the loop flushes. If 100 or more statements remain, they go
      ' through SQLCommitInBatches and the log range continues from intEndSectionRecord. Between 1
      ' and 99 statements are run in one SQLExecCmd call, and an empty list only logs.
      If lstSQLToRun.Count >= 100 Then
         clsSharedMethod.GarnolioLog_Format("Total queries to be run for ExternalField tables for {0}: {1} ({2}-{3})", pParentTable, lstSQLToRun.Count, intEndSectionRecord + 1, intEndSectionRecord + lstSQLToRun.Count)
         GarnoLio.SQLCommitInBatches(clsDataAccess.enumDatabaseRef.OncoData, lstSQLToRun, 100)
      ElseIf (lstSQLToRun.Count < 100) AndAlso (lstSQLToRun.Count > 0) Then
         clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.OncoData, lstSQLToRun, clsDataAccess.SQLExecutionType.NonQuery, -1, False)
      Else
         clsSharedMethod.GarnolioLog(String.Format("No rows to pull for the sub tables of {0}.", pParentTable), "", "")
      End If
   End Sub

   ''' <summary>
   ''' Maps a source table name, compared in lower case, to its captured-date enum value; "FLD_HST"
   ''' and "fld_hst" both match. A name not in the list reaches the empty Case Else. The function
   ''' then ends without a Return and gives the enum's default value.
   ''' </summary>
   Private Function GetTxLogDateEnumFromTableName(ByVal pTable As String) As clsSettings.eCapturedDates
      Try
         Select Case pTable.ToLower()
            'Varis Family
            Case "activity"
               Return clsSettings.eCapturedDates.Activity
            Case "patient"
               Return clsSettings.eCapturedDates.Patient
            Case "fld_hst"
               Return clsSettings.eCapturedDates.Fld_Hst
            Case "machine"
               Return clsSettings.eCapturedDates.Machine
            Case "dose_hst"
               Return clsSettings.eCapturedDates.Dose_Hst
            Case "doseconfig"
               Return clsSettings.eCapturedDates.DoseConfig
            Case "dosecontribution"
               Return clsSettings.eCapturedDates.DoseContribution
            Case "energymode"
               Return clsSettings.eCapturedDates.EnergyMode
            Case "externalfield"
               Return clsSettings.eCapturedDates.ExternalField
            Case "site"
               Return clsSettings.eCapturedDates.Site
            Case "txfield"
               Return clsSettings.eCapturedDates.TxField

               'Aria Family
            Case "clinicalconcept"
               Return clsSettings.eCapturedDates.ClinicalConcept
            Case "course"
               Return clsSettings.eCapturedDates.Course
            Case "field"
               Return clsSettings.eCapturedDates.Field
            Case "fieldrefpoint"
               Return clsSettings.eCapturedDates.FieldRefPoint
            Case "plansetup"
               Return clsSettings.eCapturedDates.PlanSetup
            Case "prescription"
               Return clsSettings.eCapturedDates.Prescription
            Case "radiation"
               Return clsSettings.eCapturedDates.Radiation
            Case "radiationhstry"
               Return clsSettings.eCapturedDates.RadiationHstry
            Case "radiationrefpoint"
               Return clsSettings.eCapturedDates.RadiationRefPoint
            Case "refpoint"
               Return clsSettings.eCapturedDates.RefPoint
            Case "refpointhstry"
               Return clsSettings.eCapturedDates.RefPointHstry
            Case "session"
               Return clsSettings.eCapturedDates.Session
            Case "tfhfull"
               Return clsSettings.eCapturedDates.TFHFull
            Case "treatmentfieldhstry"
               Return clsSettings.eCapturedDates.TreatmentFieldHstry

            Case Else
         End Select
      Catch ex As Exception
         ' Rethrows the same exception with its stack trace; no mapping or logging is done here.
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Returns the source tables to sync, in a fixed order. The list depends on RVFamily and, for
   ''' the Varis family, on whether RVSystem is TxLogRV1. Any other family value gives an empty
   ''' list.
   ''' </summary>
   Friend Function GetTxLogTables() As List(Of String)
      Dim lstTables As New List(Of String)

      With lstTables

         Select Case GarnoLio.Settings.RVFamily

            Case clsSettings.eRVFamily.VarisFamily

               ' The TxLogRV1 list includes Radiation and RadiationHstry, the two parents that
               ' ProcessSubTable can expand into external-field sub-tables.
               If GarnoLio.Settings.RVSystem = clsDataAccess.enumDatabaseRef.TxLogRV1 Then
                  .Add("Course")
                  .Add("DoseContribution")
                  .Add("EnergyMode")
                  .Add("Machine")
                  .Add("Patient")
                  .Add("PlanSetup")
                  .Add("Prescription")
                  .Add("Radiation")
                  .Add("RadiationHstry")
                  .Add("RadiationRefPoint")
                  .Add("RefPoint")
                  .Add("RefPointHstry")
                  .Add("TFHFull")
               Else
                  .Add("ClinicalConcept")
                  .Add("Course")
                  .Add("Field")
                  .Add("FieldRefPoint")
                  .Add("Patient")
                  .Add("PlanSetup")
                  .Add("RefPoint")
                  .Add("RefPointHstry")
                  .Add("Session")
                  .Add("Machine")
                  .Add("TreatmentFieldHstry")
               End If

            Case clsSettings.eRVFamily.ImpacFamily

               .Add("Patient")
               .Add("FLD_HST")
               .Add("Machine")
               .Add("Dose_Hst")
               .Add("Site")
               .Add("TxField")
         End Select
      End With

      Return lstTables

   End Function
   ''' <summary>
   ''' Chooses the family-specific SQL builder for a table and logs the resulting SQL text before
   ''' returning it. If RVFamily is neither family, sql stays "" and that empty string is logged and
   ''' returned.
   ''' </summary>
   Public Function GetTxLogSQL(ByVal pTable As String) As String
      Try
         Dim sql As String = ""
         Select Case GarnoLio.Settings.RVFamily
            Case clsSettings.eRVFamily.VarisFamily
               sql = GetTxLogSQL_VarisFamily(pTable)
            Case clsSettings.eRVFamily.ImpacFamily
               sql = GetTxLogSQL_ImpacFamily(pTable)
         End Select
         clsSharedMethod.GarnolioLog(sql, "", "")
         Return sql
      Catch ex As Exception
         Throw
      End Try
   End Function

#End Region

End Module
