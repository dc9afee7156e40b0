Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports onco.presentation
Imports ADODB
Imports onco.data
Imports onco.business
Imports onco.data.components

Partial Module modTXLog
    ''' <summary>
    ''' Copies treatment-log rows from the RV source database into the local tblTx11_* tables: it
    ''' first syncs the dose unit setting, then walks pTables in order, building one upsert
    ''' statement per source row for each name and committing them against the treatmentDose
    ''' database. The table name is matched without regard to case, and names that match no Case
    ''' build no statements. Each table's saved pull date moves forward only when its commit block
    ''' finishes without an exception; an exception outside that block ends the whole run, and
    ''' tables not yet reached keep their old dates.
    ''' </summary>
    Friend Sub SynchAria11TreatmentLog(ByVal pTables As List(Of String))
        ' The same loShared instance is attached to every table's state below, so its overlap
        ' strings and LastUpdate counter are seen by every case and by the reader callbacks
        ' through TableState.SharedData.
        Dim loShared As RvOverlapContext = Nothing
        Dim loTable As TxLogTableState = Nothing
        Dim loSpecData As TableSyncState = Nothing
        Try
            ' Passing the still-Nothing variable is the pattern used for all three state objects;
            ' the three overlap strings are then set explicitly just below, whatever the
            ' constructor does with them.
            loShared = New RvOverlapContext(loShared)
            Dim vImported As Boolean = False

            ' Empty strings make the {where}/{column}/{value} placeholders in every template
            ' collapse to nothing, so without overlap the statements key on the serial number
            ' alone.
            loShared.SharedWhere = ""
            loShared.SharedColumn = ""
            loShared.SharedValue = ""

            ' With overlap on, every statement is scoped to this RV. For example, RVUID 3 turns
            ' "WHERE intCourseSer=12{6}" into "WHERE intCourseSer=12 AND lngRVID = 3", and it adds
            ' ", lngRVID" to the column list and ", 3" to the VALUES list.
            If Settings.RVOverlap = True Then
                loShared.SharedWhere = " AND lngRVID = " & Settings.RVUID
                loShared.SharedColumn = ", lngRVID"
                loShared.SharedValue = ", " & Settings.RVUID
            End If

            ' Reads the global dose unit (set 'GblUnit', item 'Dose') from the source
            ' configuration tables; the derived table only flattens the join so the outer filter
            ' can use plain column names.
            Dim vSQL2 As String = BuildSQL("SELECT ConfigValue,ConfigurationSetSer,ConfigurationSetId,ConfigurationItemId ", _
                                            "FROM  (SELECT ConfigurationItem.ConfigValue,ConfigurationSet.ConfigurationSetSer,ConfigurationSet.ConfigurationSetId,ConfigurationItem.ConfigurationItemId", _
                                            vbTab & "   FROM ConfigurationSet JOIN ConfigurationItem ON ConfigurationSet.ConfigurationSetSer=ConfigurationItem.ConfigurationSetSer) DoseConfig", _
                                            "WHERE  ConfigurationSetId  = 'GblUnit'", _
                                            "AND    ConfigurationItemId = 'Dose'")
            Dim vTXT2 As String
            Dim loRowNo As Integer
            ' Every source read in this method uses GetRVDT with the same trailing arguments, and
            ' each Using releases the DataTable before the next step.
            Using vDT As DataTable = GetRVDT(vSQL2, Settings, 0, 120, False)
                For Each vRow As DataRow In vDT.Rows
                    ' Inserts the unit row if none exists for this RV; otherwise it updates only
                    ' when the stored value, with NULL read as '', differs from the source. The
                    ' existence test uses the literal 'GblUnit'/'Dose', while the comparison uses
                    ' {2}/{3}; these are the same values, because the source query filters on
                    ' them.
                    vTXT2 = String.Format("IF NOT EXISTS(SELECT * FROM tblTx11_DoseConfig WHERE strConfigurationSetId='GblUnit' AND strConfigurationItemId='Dose'{4}) BEGIN " & vbCrLf & _
                                             "     INSERT INTO tblTx11_DoseConfig (strConfigValue,intConfigurationSetSer,strConfigurationSetId,strConfigurationItemId{5}) VALUES ('{0}',{1},'{2}','{3}'{6}) END " & vbCrLf & _
                                             "ELSE BEGIN " & vbCrLf & _
                                             "     IF NOT (SELECT COALESCE(strConfigValue,'') AS strConfigValue FROM tblTx11_DoseConfig WHERE strConfigurationSetId='{2}' AND strConfigurationItemId='{3}'{4}) = '{0}' BEGIN " & vbCrLf & _
                                             "     UPDATE tblTx11_DoseConfig SET strConfigValue='{0}' WHERE strConfigurationSetId='{2}' AND strConfigurationItemId='{3}'{4} END " & vbCrLf & _
                                             "END", _
                                             Clean(CStrNull(vRow("ConfigValue"), "")), CIntNull(vRow("ConfigurationSetSer"), 0), Clean(CStrNull(vRow("ConfigurationSetId"), "")), Clean(CStrNull(vRow("ConfigurationItemId"), "")), _
                                             loShared.SharedWhere, loShared.SharedColumn, loShared.SharedValue)
                    ' Each configuration row is executed at once, one command per row, rather than
                    ' being collected like the table statements below.
                    ShowSQL(vTXT2) : SQLExecCmd(clsDataAccess.enumDatabaseRef.treatmentDose, vTXT2, clsDataAccess.SQLExecutionType.NonQuery, -1, True, False)
                Next
            End Using

            ' loRowNo is used only to name the table in the "No rows" log message.
            loRowNo = 0
            'now, lets start processing the tables we've got
            For Each pTable As String In pTables
                ' A fresh state object is created for each table, but SharedData points back to
                ' the single loShared, so per-table settings such as LastUpdate must be reset by
                ' hand.
                loTable = New TxLogTableState(loTable)
                loTable.SharedData = loShared
                loTable.TableName = pTable

                ' loSpecData carries the template, the collected statements, the newest history
                ' date and the radiation-history list. The ProcessXxx callbacks passed to
                ' ExecuteDataReader below are its own methods, so they work on this same state.
                loSpecData = New TableSyncState(loSpecData)
                loSpecData.TableState = loTable
                loSpecData.Query = ""

                Dim loSQL As String = ""

                ' Statements and RadHistories start empty for each table. loRads is filled only by
                ' the "radiation" case and read after the commit.
                loSpecData.Statements = New List(Of String)
                Dim loRads As New List(Of Integer)
                loSpecData.RadHistories = New List(Of Integer)

                ' The incremental cases select source rows whose HstryDateTime is at or after this
                ' date. Because the test is >=, rows stamped exactly at the last saved date are
                ' read again, and the upsert templates absorb the repeat.
                Dim loLastDate As Date = LastPullDate(GetTxLogDateEnumFromTableName(loSpecData.TableState.TableName))

                ' LastUpdate counts statements already flushed early for this table. It is zeroed
                ' here because loShared survives from the previous table.
                loSpecData.TableState.SharedData.LastUpdate = 0

                ' IndexOf returns the first match. If a name appears twice in pTables, the message
                ' still shows the same name.
                loRowNo = pTables.IndexOf(loSpecData.TableState.TableName)
                GarnolioLog("Processing TX Log Table: " & loSpecData.TableState.TableName, "", "")
                ' Nothing for a Date is Date.MinValue, so the first row compared below always
                ' replaces it. A table that adds no rows keeps MinValue, and the energymode and
                ' machine cases never change it, so MinValue is what UpdateDate receives for them.
                loSpecData.NewDate = Nothing
                ' ToLower makes the match case-insensitive. Each case sets loSQL (source query)
                ' and Query (upsert template); most then loop a DataTable, while some hand rows to
                ' a reader callback.
                Select Case loSpecData.TableState.TableName.ToLower
                    Case "course"
                        ' The loLastDate value is placed into the query as the text of the Date's
                        ' default string conversion, inside quotes.
                        loSQL = BuildSQL("SELECT  CourseSer AS intCourseSer,PatientSer as intPatientSer,CourseId as strCourseId, ", _
                                         vbTab & "       HstryDateTime as dteHstryDateTime,ClinicalStatus as strClinicalStatus, ", _
                                         vbTab & "       CompletedDateTime as dteCompletedDateTime ", _
                                         "FROM Course ", _
                                         String.Format("WHERE HstryDateTime >= '{0}' ", loLastDate))

                        ' Placeholders: {0} course serial (the key), {1}-{5} data columns, then
                        ' {6} overlap WHERE, {7} overlap column and {8} overlap value. Every
                        ' template below follows this pattern, with the three overlap slots after
                        ' its data slots.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intCourseSer FROM tblTx11_Course WHERE intCourseSer={0}{6}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_Course (intCourseSer, intPatientSer, strCourseId, dteHstryDateTime, strClinicalStatus, dteCompletedDateTime{7}) ", _
                                                    "   VALUES ({0}, {1}, '{2}', '{3}', '{4}', '{5}'{8}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_Course SET intPatientSer = {1}, strCourseId = '{2}', dteHstryDateTime = '{3}', strClinicalStatus = '{4}', dteCompletedDateTime = '{5}' ", _
                                                    "   WHERE intCourseSer = {0}{6} END ")

                        ' Each row both advances NewDate to the newest HstryDateTime seen and adds
                        ' one formatted upsert. No statement runs until the commit block after the
                        ' Select.
                        Using vDT As DataTable = GetRVDT(loSQL, Settings, 0, 120, False)
                            If vDT.Rows.Count > 0 Then
                                For Each vDR As DataRow In vDT.Rows
                                    ' A NULL history date is read as 1/1/1900. It then loses to
                                    ' any real date and beats only the initial MinValue.
                                    If CDateNull(vDR("dteHstryDateTime"), #1/1/1900#) > loSpecData.NewDate Then
                                        loSpecData.NewDate = CDateNull(vDR("dteHstryDateTime"), #1/1/1900#)
                                    End If
                                    ' Text columns pass through Clean before being placed inside
                                    ' quotes. A NULL CompletedDateTime is written as the 1/1/1900
                                    ' date, not as NULL.
                                    loSpecData.Statements.Add(String.Format(loSpecData.Query, _
                                                                         CIntNull(vDR("intCourseSer"), 0), CIntNull(vDR("intPatientSer"), 0), Clean(CStrNull(vDR("strCourseId"), "")), CDateNull(vDR("dteHstryDateTime"), #1/1/1900#), _
                                                                         Clean(CStrNull(vDR("strClinicalStatus"), "")), CDateNull(vDR("dteCompletedDateTime"), #1/1/1900#), loSpecData.TableState.SharedData.SharedWhere, loSpecData.TableState.SharedData.SharedColumn, loSpecData.TableState.SharedData.SharedValue))
                                Next
                            End If
                        End Using
                    Case "dosecontribution"
                        ' DoseContribution has a composite key, so both RefPointSer and RTPlanSer
                        ' identify a row in the template below.
                        loSQL = BuildSQL("SELECT RefPointSer as intRefPointSer,RTPlanSer AS intRTPlanSer,", _
                                         "       PrimaryFlag AS blnPrimaryFlag,HstryDateTime aS dteHstryDateTime", _
                                         "FROM DoseContribution", _
                                         String.Format("WHERE HstryDateTime >= '{0}' ", loLastDate))

                        ' {2} is written without quotes, so the primary flag is stored as the
                        ' number produced by CIntNull (0 when NULL).
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intRefPointSer,intRTPlanSer FROM tblTx11_DoseContribution WHERE intRefPointSer = {0} AND intRTPlanSer={1}{4}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_DoseContribution (intRefPointSer, intRTPlanSer, blnPrimaryFlag, dteHstryDateTime{5}) ", _
                                                    "   VALUES ({0}, {1}, {2}, '{3}'{6}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_DoseContribution SET blnPrimaryFlag = {2}, dteHstryDateTime = '{3}' ", _
                                                    "   WHERE  intRefPointSer = {0} AND intRTPlanSer = {1}{4} END ")
                        Using vDT As DataTable = GetRVDT(loSQL, Settings, 0, 120, False)
                            If vDT.Rows.Count > 0 Then
                                For Each vDR As DataRow In vDT.Rows
                                    If CDateNull(vDR("dteHstryDateTime"), #1/1/1900#) > loSpecData.NewDate Then
                                        loSpecData.NewDate = CDateNull(vDR("dteHstryDateTime"), #1/1/1900#)
                                    End If
                                    loSpecData.Statements.Add(String.Format(loSpecData.Query, _
                                                                         CIntNull(vDR("intRefPointSer"), 0), CIntNull(vDR("intRTPlanSer"), 0), CIntNull(vDR("blnPrimaryFlag"), 0), _
                                                                         CDateNull(vDR("dteHstryDateTime"), #1/1/1900#), loSpecData.TableState.SharedData.SharedWhere, loSpecData.TableState.SharedData.SharedColumn, loSpecData.TableState.SharedData.SharedValue))
                                Next
                            End If
                        End Using
                    Case "energymode"
                        ' No history filter here: the whole EnergyMode table is read on every run
                        ' and upserted, so the pull date plays no part in this case.
                        loSQL = BuildSQL("SELECT EnergyModeSer AS intEnergyModeSer,", _
                                         "    ResourceSer AS intResourceSer,", _
                                         "    RadiationType AS chrRadiationType,", _
                                         "    Energy AS strEnergy ", _
                                         "FROM EnergyMode ")
                        ' chrRadiationType and strEnergy are quoted text; the key is
                        ' intEnergyModeSer ({0}).
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intEnergyModeSer FROM tblTx11_EnergyMode WHERE intEnergyModeSer = {0}{4}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_EnergyMode (intEnergyModeSer, intResourceSer, chrRadiationType, strEnergy{5}) ", _
                                                    "   VALUES ({0}, {1}, '{2}', '{3}'{6}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_EnergyMode SET intResourceSer = {1}, chrRadiationType = '{2}', strEnergy = '{3}' ", _
                                                    "   WHERE  intEnergyModeSer = {0}{4} END ")

                        Using vDT As DataTable = GetRVDT(loSQL, Settings, 0, 120, False)
                            If vDT.Rows.Count > 0 Then
                                For Each vDR As DataRow In vDT.Rows
                                    ' This loop never touches NewDate, unlike the date-driven
                                    ' cases.
                                    loSpecData.Statements.Add(String.Format(loSpecData.Query, _
                                                                         CIntNull(vDR("intEnergyModeSer"), 0), CIntNull(vDR("intResourceSer"), 0), _
                                                                         Clean(CStrNull(vDR("chrRadiationType"), "")), Clean(CStrNull(vDR("strEnergy"), "")), loSpecData.TableState.SharedData.SharedWhere, loSpecData.TableState.SharedData.SharedColumn, loSpecData.TableState.SharedData.SharedValue))
                                Next
                            End If
                        End Using
                    Case "machine"
                        ' Machine is also read in full on every run, keyed by ResourceSer. The
                        ' query has no date filter.
                        loSQL = BuildSQL("SELECT ResourceSer AS intResourceSer, ", _
                                         "    MachineId AS strMachineId, ", _
                                         "    MachineScale AS strMachineScale ", _
                                         "FROM Machine ")
                        ' Only three data placeholders are used here, so the overlap slots are
                        ' {3}-{5}.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intResourceSer FROM tblTx11_Machine WHERE intResourceSer={0}{3}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_Machine (intResourceSer, strMachineId, strMachineScale{4}) VALUES ({0}, '{1}', '{2}'{5})  END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_Machine SET strMachineId = '{1}', strMachineScale = '{2}' WHERE intResourceSer = {0}{3} END ")

                        Using vDT As DataTable = GetRVDT(loSQL, Settings, 0, 120, False)
                            If vDT.Rows.Count > 0 Then
                                For Each vDR As DataRow In vDT.Rows
                                    loSpecData.Statements.Add(String.Format(loSpecData.Query, _
                                                                         CIntNull(vDR("intResourceSer"), 0), Clean(CStrNull(vDR("strMachineId"), "")), Clean(CStrNull(vDR("strMachineScale"), "")), _
                                                                         loSpecData.TableState.SharedData.SharedWhere, loSpecData.TableState.SharedData.SharedColumn, loSpecData.TableState.SharedData.SharedValue))
                                Next
                            End If
                        End Using
                    Case "patient"
                        ' Settings.RVIDField is inserted as a column expression and aliased
                        ' strPatientID; the identifier it supplies is mapped to a local patient ID
                        ' per row below.
                        loSQL = String.Format("SELECT PatientSer AS intPatientSer,HstryDateTime AS dteHstryDateTime,{1} AS strPatientID " & vbCrLf & _
                                "FROM   Patient " & vbCrLf & _
                                "WHERE  HstryDateTime>='{0}' ", loLastDate, Settings.RVIDField)

                        ' The local patient ID ({2}) is stored unquoted in lngPatientID, so it
                        ' must be numeric, which the CIntNull conversion ensures.
                        loSpecData.Query = "IF NOT EXISTS(SELECT intPatientSer FROM tblTx11_Patient WHERE intPatientSer = {0}{3}) BEGIN " & vbCrLf & _
                                           "   INSERT INTO tblTx11_Patient (intPatientSer, dteHstryDateTime, lngPatientID{4}) VALUES ({0}, '{1}', {2}{5}) END " & vbCrLf & _
                                           "ELSE BEGIN " & vbCrLf & _
                                           "   UPDATE tblTx11_Patient SET dteHstryDateTime = '{1}', lngPatientID = {2} WHERE intPatientSer = {0}{3} END "
                        ShowSQL(loSQL)
                        Using vDT As DataTable = GetRVDT(loSQL, Settings, 0, 120, False)
                            If vDT.Rows.Count > 0 Then
                                For Each vDR As DataRow In vDT.Rows
                                    ' The source identifier is cleaned, looked up through the two
                                    ' configured local ID fields, and converted with CIntNull, so
                                    ' a failed lookup gives 0.
                                    Dim pMRNCSID As Integer = CIntNull(GetPatientIDFromMappingID(Clean(CStrNull(vDR("strPatientID"), "")), Settings.OncochartIDField, Settings.OncochartIDFieldBU), 0)
                                    ' Only rows that map to a positive local ID are written, and
                                    ' only those rows can advance NewDate. An unmapped patient is
                                    ' skipped silently and stays skipped until its history date
                                    ' changes again.
                                    If pMRNCSID > 0 Then
                                        If CDateNull(vDR("dteHstryDateTime"), #1/1/1900#) > loSpecData.NewDate Then
                                            loSpecData.NewDate = CDateNull(vDR("dteHstryDateTime"), #1/1/1900#)
                                        End If
                                        loSpecData.Statements.Add(String.Format(loSpecData.Query, _
                                                CIntNull(vDR("intPatientSer"), 0), CDateNull(vDR("dteHstryDateTime"), #1/1/1900#), pMRNCSID, loSpecData.TableState.SharedData.SharedWhere, loSpecData.TableState.SharedData.SharedColumn, loSpecData.TableState.SharedData.SharedValue))
                                    End If
                                Next
                            End If
                        End Using
                    Case "plansetup"
                        ' A plan is selected when either the PlanSetup row or its joined RTPlan
                        ' row changed since the last pull. If a plan setup joins to several RTPlan
                        ' rows, it yields several statements for the same key, and the last one
                        ' executed wins.
                        loSQL = BuildSQL("SELECT  CourseSer AS intCourseSer,b.HstryTaskName AS strHstryTaskName, ", _
                                         "      a.PlanSetupSer AS intPlanSetupSer,Status AS strStatus,RTPlanSer AS intRTPlanSer, ", _
                                         "      a.PlanSetupId AS strPlanSetupId,a.HstryDateTime AS dteHstryDateTime,PrescriptionSer AS intPrescriptionSer ", _
                                         "FROM    PlanSetup a ", _
                                         "JOIN    RTPlan    b ON a.PlanSetupSer=b.PlanSetupSer ", _
                                         String.Format("WHERE (a.HstryDateTime >='{0}' OR b.HstryDateTime>='{0}') ", loLastDate))

                        ' {0} is the key PlanSetupSer even though it appears third in the INSERT
                        ' column list; {1} CourseSer comes first. The VALUES list follows the
                        ' column order, not the placeholder numbers.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intPlanSetupSer FROM tblTx11_PlanSetup WHERE intPlanSetupSer = {0}{8}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_PlanSetup (intCourseSer, strHstryTaskName, intPlanSetupSer, strStatus, intRTPlanSer, dteHstryDateTime, strPlanSetupId, intPrescriptionSer{9}) ", _
                                                    "   VALUES ({1}, '{2}', {0}, '{3}', {4}, '{5}', '{6}', {7}{10}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_PlanSetup SET intCourseSer = {1}, strHstryTaskName = '{2}', strStatus = '{3}', intRTPlanSer = {4}, dteHstryDateTime = '{5}', strPlanSetupId = '{6}', intPrescriptionSer = {7} ", _
                                                    "   WHERE  intPlanSetupSer = {0}{8} END ")

                        Using vDT As DataTable = GetRVDT(loSQL, Settings, 0, 120, False)
                            If vDT.Rows.Count > 0 Then
                                For Each vDR As DataRow In vDT.Rows
                                    If CDateNull(vDR("dteHstryDateTime"), #1/1/1900#) > loSpecData.NewDate Then
                                        loSpecData.NewDate = CDateNull(vDR("dteHstryDateTime"), #1/1/1900#)
                                    End If
                                    ' The history date is passed as a string via CStrNull rather
                                    ' than CDateNull, so its quoted form is the value's default
                                    ' text, not the 1/1/1900 substitute; NewDate still uses the
                                    ' CDateNull value.
                                    loSpecData.Statements.Add(String.Format(loSpecData.Query, _
                                                                         CIntNull(vDR("intPlanSetupSer"), 0), CIntNull(vDR("intCourseSer"), 0), _
                                                                         Clean(CStrNull(vDR("strHstryTaskName"), "")), Clean(CStrNull(vDR("strStatus"), "")), _
                                                                         CIntNull(vDR("intRTPlanSer"), 0), CStrNull(vDR("dteHstryDateTime"), ""), _
                                                                         Clean(CStrNull(vDR("strPlanSetupId"), "")), CIntNull(vDR("intPrescriptionSer"), 0), loSpecData.TableState.SharedData.SharedWhere, loSpecData.TableState.SharedData.SharedColumn, loSpecData.TableState.SharedData.SharedValue))
                                Next
                            End If
                        End Using
                    Case "prescription"
                        ' Columns are aliased without AS, and loLastDate is concatenated rather
                        ' than formatted; both give the same kind of query text as the other
                        ' cases.
                        loSQL = BuildSQL("SELECT PrescriptionSer intPrescriptionSer, PrescriptionName strPrescriptionName, Notes strNotes, ", _
                                         "    NumberOfFractions intNumberOfFractions, Technique strTechnique, Site strSite, CreationDate dteCreationDate, ", _
                                         "    CreationUserName strCreationUserName, HstryDateTime dteHstryDateTime ", _
                                         "FROM Prescription WHERE HstryDateTime >= '" & loLastDate & "'")

                        ' The template is stored for the ProcessPrescription callback to fill;
                        ' {9}-{11} are the overlap slots after nine data slots.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intPrescriptionSer FROM tblTx11_Prescription WHERE intPrescriptionSer={0}{9}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_Prescription (intPrescriptionSer, strPrescriptionName, strNotes, intNumberOfFractions, strTechnique, strSite, dteCreationDate, strCreationUserName, dteHstryDateTime{10}) ", _
                                                    "   VALUES ({0}, '{1}', '{2}', {3}, '{4}', '{5}', '{6}', '{7}', '{8}'{11}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_Prescription SET strPrescriptionName = '{1}', strNotes = '{2}', intNumberOfFractions = {3}, strTechnique = '{4}', strSite = '{5}', dteCreationDate = '{6}', strCreationUserName = '{7}', dteHstryDatetime = '{8}' ", _
                                                    "   WHERE intPrescriptionSer = {0}{9} END")
                        ' Rows are streamed through ExecuteDataReader to
                        ' loSpecData.ProcessPrescription instead of being loaded into a DataTable.
                        ' Anything the callback adds to Statements or NewDate is picked up by the
                        ' commit block below.
                        ExecuteDataReader(Settings.RVSystem, loSQL, New clsSharedMethod.DelegateInvoker(Of clsDataAccess.OCDataReader)(AddressOf loSpecData.ProcessPrescription), -1)
                    Case "radiation"
                        loSQL = BuildSQL("SELECT RadiationSer as intRadiationSer, ", _
                                         "       RadiationId AS strRadiationId, ", _
                                         "       HstryDateTime as dteHstryDateTime, ", _
                                         "       ResourceSer as intResourceSer,", _
                                         "       RadiationNumber AS intRadiationNumber,", _
                                         "       RadiationOrder AS intRadiationOrder, ", _
                                         "       PlanSetupSer AS intPlanSetupSer", _
                                         "FROM Radiation ", _
                                         String.Format("WHERE HstryDateTime>='{0}'", loLastDate))

                        ' Key is intRadiationSer ({0}); overlap slots are {7}-{9}.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intRadiationSer FROM tblTx11_Radiation WHERE intRadiationSer={0}{7}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_Radiation (intRadiationSer, strRadiationId, dteHstryDateTime, intResourceSer, intRadiationNumber, intRadiationOrder, intPlanSetupSer{8}) ", _
                                                    "   VALUES ({0}, '{1}', '{2}', {3}, {4}, {5}, {6}{9}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_Radiation SET strRadiationId = '{1}', dteHstryDateTime = '{2}', intResourceSer = {3}, intRadiationNumber = {4}, intRadiationOrder = {5}, intPlanSetupSer = {6} ", _
                                                    "   WHERE  intRadiationSer = {0}{7} END ")

                        Using vDT As DataTable = GetRVDT(loSQL, Settings, 0, 120, False)
                            If vDT.Rows.Count > 0 Then
                                For Each vDR As DataRow In vDT.Rows
                                    If CDateNull(vDR("dteHstryDateTime"), #1/1/1900#) > loSpecData.NewDate Then
                                        loSpecData.NewDate = CDateNull(vDR("dteHstryDateTime"), #1/1/1900#)
                                    End If
                                    ' Radiation is the one case here that flushes during the loop,
                                    ' so a large pull does not hold every statement in memory.
                                    loSpecData.Statements.Add(String.Format(loSpecData.Query, _
                                                                         CIntNull(vDR("intRadiationSer"), 0), Clean(CStrNull(vDR("strRadiationId"), "")), CDateNull(vDR("dteHstryDateTime"), #1/1/1900#), _
                                                                         CIntNull(vDR("intResourceSer"), 0), CIntNull(vDR("intRadiationNumber"), 0), CIntNull(vDR("intRadiationOrder"), 0), CIntNull(vDR("intPlanSetupSer"), 0), _
                                                                         loSpecData.TableState.SharedData.SharedWhere, loSpecData.TableState.SharedData.SharedColumn, loSpecData.TableState.SharedData.SharedValue))
                                    ' Every radiation serial read is kept, flushed or not, for the
                                    ' ProcessSubTable call after the commit.
                                    Dim lngRID As Integer = CIntNull(vDR("intRadiationSer"), 0)
                                    loRads.Add(lngRID)

                                    ' Flushes once the pending list reaches the FLUSHCOUNT
                                    ' threshold defined on TableSyncState. The remaining rows are
                                    ' committed by the block after the Select.
                                    If loSpecData.Statements.Count >= TableSyncState.FLUSHCOUNT Then
                                        ' LastUpdate becomes the running total flushed so far. For
                                        ' example, if each flush held 500 statements, it would
                                        ' read 500, then 1000.
                                        loSpecData.TableState.SharedData.LastUpdate += loSpecData.Statements.Count
                                        ' The logged range is (LastUpdate - Count + 1) to
                                        ' LastUpdate, so the second 500-statement flush logs
                                        ' "501-1000".
                                        GarnolioLog_Format("Total queries to be run for {0}: {1} ({2}-{3})", {loSpecData.TableState.TableName, loSpecData.Statements.Count, (loSpecData.TableState.SharedData.LastUpdate - loSpecData.Statements.Count + 1), loSpecData.TableState.SharedData.LastUpdate})
                                        ' Statements are committed in batches of 100, the same
                                        ' size as the final commit below.
                                        SQLCommitInBatches(clsDataAccess.enumDatabaseRef.treatmentDose, loSpecData.Statements, 100)
                                        ' Clearing after the commit keeps the rows just sent out
                                        ' of the final commit, so no statement runs twice.
                                        loSpecData.Statements.Clear()
                                    End If
                                Next
                            End If
                        End Using
                    Case "radiationhstry"
                        ' Source columns are aliased to the local names expected by the template
                        ' and by the ProcessRadiationHstry callback.
                        loSQL = BuildSQL("SELECT TreatmentStartTime AS dteTreatmentStartTime,TreatmentTime AS dblTreatmentTime, ", _
                                         vbTab & "      RadiationSer AS intRadiationSer,RadiationHstrySer AS intRadiationHstrySer, ", _
                                         vbTab & "      FractionNumber AS intFractionNumber,RadiationType AS chrRadiationType, ", _
                                         vbTab & "      TreatmentDeliveryType AS strTreatmentDeliveryType,HstryDateTime AS dteHstryDateTime ", _
                                         "FROM   RadiationHstry ", _
                                         String.Format("WHERE  HstryDateTime>='{0}' ", loLastDate))

                        ' The key {0} RadiationHstrySer is the fourth value in VALUES; {1}-{3}
                        ' come before it in column order.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intRadiationHstrySer FROM tblTx11_RadiationHstry WHERE intRadiationHstrySer = {0}{8}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_RadiationHstry (dteTreatmentStartTime, dblTreatmentTime, intRadiationSer, intRadiationHstrySer,", _
                                                    "                                     intFractionNumber, chrRadiationType, strTreatmentDeliveryType, dteHstryDateTime{9}) ", _
                                                    "   VALUES ('{1}', {2}, {3}, {0}, {4}, '{5}', '{6}', '{7}'{10}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_RadiationHstry SET dteTreatmentStartTime = '{1}', dblTreatmentTime = {2}, intRadiationSer = {3}, ", _
                                                    "                                   intFractionNumber = {4}, chrRadiationType = '{5}', strTreatmentDeliveryType = '{6}', dteHstryDateTime = '{7}' ", _
                                                    "   WHERE intRadiationHstrySer = {0}{8} END ")

                        ShowSQL(loSQL)
                        ' The callback handles the rows. RadHistories is not filled anywhere in
                        ' this method, so whatever the callback adds there is what the
                        ' radiationhstry step after the commit receives.
                        ExecuteDataReader(Settings.RVSystem, loSQL, New clsSharedMethod.DelegateInvoker(Of clsDataAccess.OCDataReader)(AddressOf loSpecData.ProcessRadiationHstry), -1)

                    Case "radiationrefpoint"
                        loSQL = BuildSQL("SELECT RadiationSer AS intRadiationSer,RefPointSer AS intRefPointSer,", _
                                         vbTab & "      HstryDateTime AS dteHstryDateTime,RTPlanSer AS intRTPlanSer ", _
                                         "FROM   RadiationRefPoint ", _
                                         String.Format("WHERE  HstryDateTime>='{0}' ", loLastDate))

                        ' The composite key (RadiationSer, RefPointSer) is matched in both the
                        ' existence test and the UPDATE.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intRadiationSer, intRefPointSer FROM tblTx11_RadiationRefPoint WHERE intRadiationSer = {0} AND intRefPointSer={1}{4}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_RadiationRefPoint (intRadiationSer, intRefPointSer, dteHstryDateTime, intRTPlanSer{5}) ", _
                                                    "   VALUES ({0}, {1}, '{2}', {3}{6}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_RadiationRefPoint SET dteHstryDateTime = '{2}', intRTPlanSer = {3} ", _
                                                    "   WHERE  intRadiationSer = {0} AND intRefPointSer = {1}{4} END ")

                        ' Rows go to ProcessRadiationRefPoint, which works on the same loSpecData
                        ' state.
                        ExecuteDataReader(Settings.RVSystem, loSQL, New clsSharedMethod.DelegateInvoker(Of clsDataAccess.OCDataReader)(AddressOf loSpecData.ProcessRadiationRefPoint), -1)
                    Case "refpoint"
                        loSQL = BuildSQL("SELECT RefPointId AS strRefPointId,RefPointSer AS intRefPointSer,", _
                                         vbTab & "      HstryDateTime AS dteHstryDateTime,PatientSer AS intPatientSer", _
                                         "FROM   RefPoint", _
                                         String.Format("WHERE  HstryDateTime>='{0}'", loLastDate))

                        ' strRefPointId is {1} but is inserted first, and the key {0} is second in
                        ' VALUES.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intRefPointSer FROM tblTx11_RefPoint WHERE intRefPointSer = {0}{4}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_RefPoint (strRefPointId, intRefPointSer, dteHstryDateTime, intPatientSer{5}) ", _
                                                    "   VALUES ('{1}', {0}, '{2}', {3}{6}) END ", _
                                                    "BEGIN ", _
                                                    "   UPDATE tblTx11_RefPoint SET strRefPointId = '{1}', dteHstryDateTime = '{2}', intPatientSer = {3} ", _
                                                    "   WHERE  intRefPointSer = {0}{4} END ")
                        ' Streams RefPoint rows to ProcessRefPoint, which fills the statements
                        ' from the template above.
                        ExecuteDataReader(Settings.RVSystem, loSQL, New clsSharedMethod.DelegateInvoker(Of clsDataAccess.OCDataReader)(AddressOf loSpecData.ProcessRefPoint), -1)

                    Case "refpointhstry"
                        ' Selects delivered-dose history rows changed since the last pull,
                        ' including the link to the radiation history record.
                        loSQL = BuildSQL("SELECT ActualDose AS dblActualDose,RefPointSer AS intRefPointSer, ", _
                                         vbTab & "      RefPointHstrySer AS intRefPointHstrySer,HstryDateTime AS dteHstryDateTime, ", _
                                         vbTab & "      RadiationHstrySer AS intRadiationHstrySer ", _
                                         "FROM   RefPointHstry ", _
                                         String.Format("WHERE  HstryDateTime >= '{0}' ", loLastDate))

                        ' Key is intRefPointHstrySer ({0}); dblActualDose ({1}) is unquoted and
                        ' numeric.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intRefPointHstrySer FROM tblTx11_RefPointHstry WHERE intRefPointHstrySer = {0}{5}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_RefPointHstry (dblActualDose, intRefPointSer, intRefPointHstrySer, dteHstryDateTime, intRadiationHstrySer{6}) ", _
                                                    "   VALUES ({1}, {2}, {0}, '{3}', {4}{7}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_RefPointHstry SET dblActualDose={1},intRefPointSer={2},dteHstryDateTime='{3}',intRadiationHstrySer={4} ", _
                                                    "   WHERE  intRefPointHstrySer={0}{5} END ")

                        ' Rows go to ProcessRefPointHstry; the commit block then handles whatever
                        ' statements it produced.
                        ExecuteDataReader(Settings.RVSystem, loSQL, New clsSharedMethod.DelegateInvoker(Of clsDataAccess.OCDataReader)(AddressOf loSpecData.ProcessRefPointHstry), -1)

                    Case "tfhfull"
                        ' Each treatment record is joined through its external field to an energy
                        ' mode, and the mode label is built as the energy text plus the radiation
                        ' type. For example, Energy 6 and type 'X' give "6X". A record with no
                        ' matching external field or energy mode row is not selected.
                        loSQL = BuildSQL("SELECT t.RadiationSer AS intRadiationSer, t.PatientSer AS intPatientSer,", _
                                         "       t.ResourceSer AS intResourceSer, t.TreatmentRecordSer AS intTreatmentRecordSer,", _
                                         vbTab & "     t.TreatmentRecordDateTime AS dteTreatmentRecordDateTime, t.HstryDateTime AS dteHstryDateTime," & vbTab, _
                                         vbTab & "     t.RadiationHstrySer AS intRadiationHstrySer, t.UserName1, ", _
                                         "       CAST(em.Energy AS VARCHAR(5)) + em.RadiationType AS EnergyMode ", _
                                         "FROM   vv_syTFHFull t", _
                                         "JOIN   vv_ExternalFieldCommon efc ON efc.RadiationSer = t.RadiationSer", _
                                         "JOIN   EnergyMode em ON em.EnergyModeSer=efc.EnergyModeSer", _
                                         String.Format("WHERE t.HstryDateTime>='{0}'", loLastDate))

                        ' The key is intTreatmentRecordSer ({4}), not the first placeholder. {0}
                        ' is RadiationHstrySer, which is inserted seventh.
                        loSpecData.Query = BuildSQL("IF NOT EXISTS(SELECT intTreatmentRecordSer FROM tblTx11_TFHFull WHERE intTreatmentRecordSer = {4}{9}) BEGIN ", _
                                                    "   INSERT INTO tblTx11_TFHFull (intRadiationSer, intPatientSer, intResourceSer, intTreatmentRecordSer,", _
                                                    "       dteTreatmentRecordDateTime, dteHstryDateTime, intRadiationHstrySer, ", _
                                                    "       strUserName, strEnergyMode{10})", _
                                                    "   VALUES ({1}, {2}, {3}, {4}, '{5}', '{6}', {0}, '{7}', '{8}'{11}) END ", _
                                                    "ELSE BEGIN ", _
                                                    "   UPDATE tblTx11_TFHFull SET intRadiationSer = {1}, intPatientSer = {2}, intResourceSer = {3}, ", _
                                                    "       intRadiationHstrySer = {0}, dteTreatmentRecordDateTime = '{5}', dteHstryDateTime = '{6}', ", _
                                                    "       strUserName = '{7}', strEnergyMode = '{8}'", _
                                                    "   WHERE  intTreatmentRecordSer = {4}{9} END ")
                        Using vDT As DataTable = GetRVDT(loSQL, Settings, 0, 120, False)
                            If vDT.Rows.Count > 0 Then
                                For Each vDR As DataRow In vDT.Rows
                                    If CDateNull(vDR("dteHstryDateTime"), #1/1/1900#) > loSpecData.NewDate Then
                                        loSpecData.NewDate = CDateNull(vDR("dteHstryDateTime"), #1/1/1900#)
                                    End If
                                    ' Argument order matches the placeholders: RadiationHstrySer
                                    ' first, then radiation, patient, resource and
                                    ' treatment-record serials, the two dates, user name and
                                    ' energy mode.
                                    loSpecData.Statements.Add(String.Format(loSpecData.Query, _
                                                                    CIntNull(vDR("intRadiationHstrySer"), 0), CIntNull(vDR("intRadiationSer"), 0), CIntNull(vDR("intPatientSer"), 0), CIntNull(vDR("intResourceSer"), 0), CIntNull(vDR("intTreatmentRecordSer"), 0), _
                                                                    CDateNull(vDR("dteTreatmentRecordDateTime"), #1/1/1900#), CDateNull(vDR("dteHstryDateTime"), #1/1/1900#), Clean(CStrNull(vDR("UserName1"), "")), Clean(CStrNull(vDR("EnergyMode"), "")), _
                                                                    loSpecData.TableState.SharedData.SharedWhere, loSpecData.TableState.SharedData.SharedColumn, loSpecData.TableState.SharedData.SharedValue))
                                Next
                            End If
                        End Using
                End Select
                ' Errors while committing are caught per table, so one failing table is logged and
                ' the loop moves on to the next.
                Try
                    ' 100 or more pending statements go through the batched commit. For radiation,
                    ' a non-zero LastUpdate means earlier flushes ran, and the note continues
                    ' their numbering.
                    If loSpecData.Statements.Count >= 100 Then
                        ' For example, after 1000 flushed statements with 250 left, the note reads
                        ' " (1001 - 1250)"; with no earlier flush it is empty.
                        Dim lstrOverlapNote As String = If(loSpecData.TableState.SharedData.LastUpdate > 0, String.Format(" ({0} - {1})", loSpecData.TableState.SharedData.LastUpdate + 1, loSpecData.TableState.SharedData.LastUpdate + loSpecData.Statements.Count), "")
                        GarnolioLog_Format("Total queries to be run for {0}: {1}{2}", {loSpecData.TableState.TableName, loSpecData.Statements.Count, lstrOverlapNote})
                        SQLCommitInBatches(clsDataAccess.enumDatabaseRef.treatmentDose, loSpecData.Statements, 100)
                    ElseIf loSpecData.Statements.Count < 100 AndAlso loSpecData.Statements.Count > 0 Then
                        ' From 1 to 99 statements are sent as a single SQLExecCmd call on the
                        ' list.
                        SQLExecCmd(clsDataAccess.enumDatabaseRef.treatmentDose, loSpecData.Statements, clsDataAccess.SQLExecutionType.NonQuery, -1, False)
                    Else
                        ' Zero statements can also mean every row was filtered out (for example
                        ' unmapped patients), or that all rows were already flushed in the
                        ' radiation loop.
                        GarnolioLog(String.Format("No {0} rows to add", pTables.Item(loRowNo)), "", "")
                    End If
                    ' Set even when nothing was written, so the date below is still saved for that
                    ' table with whatever NewDate holds.
                    vImported = True
                Catch ex As Exception
                    ' On failure the table is marked not imported; the sub-table step still runs.
                    LogError(ex, "modTxLog", "SynchAria11TreatmentLog", "", String.Format("Committing SQL: {0}", loSpecData.TableState.TableName))
                    vImported = False
                End Try
                ' The sub-table steps run after the commit, whether it succeeded or not, and only
                ' for these two tables.
                If loSpecData.TableState.TableName.ToLower = "radiation" Then
                    If loRads.Count > 0 Then
                        ' process unsigned records
                        ProcessSubTable("radiation", loRads)
                    End If
                ElseIf loSpecData.TableState.TableName.ToLower = "radiationhstry" Then
                    ' Uses the serials gathered into RadHistories while the radiationhstry rows
                    ' were read.
                    If loSpecData.RadHistories.Count > 0 Then
                        ' process unsigned records
                        ProcessSubTable("radiationhstry", loSpecData.RadHistories)
                    End If
                End If

                ' A table whose statements failed keeps its date, so its rows are read again next time.
                If vImported Then UpdateDate(GetTxLogDateEnumFromTableName(loSpecData.TableState.TableName), Settings.RVID, loSpecData.NewDate)
            Next
        Catch ex As Exception
            ' An error outside the per-table commit ends the loop. Tables finished earlier keep
            ' their updated dates, and later ones are not processed.
            LogError(ex, "modTxLog", "SynchAria11TreatmentLog", "", "")
        End Try
    End Sub

End Module
