' Builds the text of one SELECT statement for a named treatment-log table and returns it without
' running it. Two settings narrow the rows: a per-table cutoff time, which is compared with
' HstryDateTime, and an optional patient serial, which limits rows to one patient's courses. The
' RVSystem setting picks the dialect and the column set, so the same table name can yield
' different columns on MOSAIQ, ARIAORACLE, IMPAC or other systems. A name that matches no case
' returns an empty string. The caller must run the SQL and read the columns by the aliases chosen
' here.
Option Strict Off
Imports ADODB
Partial Module modTXLog

#Region "Varian Pre 2017 TxLog"

    ''' <summary>
    ''' The returned SQL has the parameter values inlined, with no parameters. The caller is
    ''' expected to execute it and map columns by name, and some aliases (FieldSer, blnIsDose,
    ''' strPatSSN) rename source columns to match that mapping.
    ''' </summary>
    Public Function GetTxLogSQL_VarisFamily(ByVal pTable As String) As String

        ' Stays empty for unmatched table names and for TREATMENTFIELDHSTRY on systems other than
        ' IMPAC and ARIAORACLE, and that empty string is what gets returned.
        Dim strSql As String = ""
        ' Computed from the table name, so each table can have its own cutoff. It is always placed
        ' inside single quotes in the WHERE clauses below.
        Dim strTargetDateTime As String = GetFormatteddateAndTimeString_ByTable(pTable)
        Dim lngPatSer As Long
        ' Only a value that parses as a Long reaches the SQL. For example, "1234" gives "1234" and
        ' "abc" gives "0". The branch tests below check the raw setting against "", so "abc" still
        ' takes the patient branch and filters on PatientSer=0.
        Dim strPatSer As String = If(Long.TryParse(GarnoLio.Settings.TxLog_PatSer, lngPatSer), lngPatSer.ToString(), "0")

        Try

            ' Upper-casing makes the match case-insensitive, so "Course" and "COURSE" build the
            ' same query.
            Select Case pTable.ToUpper
                Case "ACTIVITY"
                    ' Lookup tables have no cutoff or patient filter, so every row is read each
                    ' time.
                    strSql = "SELECT ActivitySer,ActivityCode FROM Activity "
                Case "CLINICALCONCEPT"
                    ' When the setting is on, the real ClinicalConcept table is read. Otherwise a
                    ' row set with the same column names is built from plan data, and the
                    ' clinical-concept-only columns are filled with constant blanks or zero.
                    If GarnoLio.Settings.UseClinicalConceptsTable Then
                        strSql = String.Format("SELECT * FROM ClinicalConcept WHERE HstryDateTime >= '{0}' ", strTargetDateTime)
                    Else
                        ' The two branches take dose values differently. The Oracle branch rounds
                        ' and scales the dose, while the other branch returns raw PrescribedDose,
                        ' DosePerFraction from DoseContribution and an empty Energy.
                        Select Case GarnoLio.Settings.RVSystem
                            Case onco.data.clsDataAccess.enumDatabaseRef.ARIAORACLE
                                ' The Rounding setting fills {1} as the ROUND precision before the
                                ' result is scaled by 100. For example, with Rounding 2 a
                                ' TotalDoseLimit of 1.8 gives 180. DISTINCT collapses the repeats
                                ' that the FieldRefPoint, DoseContribution and TreatmentFieldHstry
                                ' joins create, and it can only order by a selected column: the
                                ' StatusDate text. The constant empty columns give the result the
                                ' clinical-concept column set.
                                strSql = String.Format("SELECT DISTINCT c.CourseSer,c.Intent,p.TreatmentType,p.HstryDateTime,
                f.FractionPerDay AS FractionsPerDay,f.FractionPerWeek AS FractionsPerWeek,
                ROUND(COALESCE(rp.TotalDoseLimit,0.0), {1}) * 100 AS PrescribedDose,f.NoFractions,
                COALESCE(frp.Depth,0) AS Depth,ROUND(COALESCE(f.PrescribedDose,0.0), {1})*100 AS DosePerFraction,
                pv.PatientVolumeId AS Volume,p.Status,CONVERT(VARCHAR(10),p.StatusDate,101) AS StatusDate,
                p.CreationDate,p.CreationUserName, 
                '' AS OtherModalities,'' AS PreTreatment,'' AS NumberOfWeeks, 
                '' AS Phases,'' AS Comment,0 AS ClinicalConceptSer,'' AS ClinicalConceptId, 
                CASE 
                    WHEN (tfh.NominalEnergy/1000) > 0 THEN 
                        CAST(tfh.NominalEnergy/1000 AS VARCHAR(3)) 
                ELSE 
                    CAST(tfh.NominalEnergy AS VARCHAR(3) ) 
                END  + tfh.RadiationType AS Energy 
FROM  PlanSetup p 
JOIN  Fractionation f ON p.PlanSetupSer=f.PlanSetupSer 
JOIN  Course c ON c.CourseSer=p.CourseSer 
JOIN  FieldRefPoint frp ON frp.FractionationSer=f.FractionationSer 
JOIN  DoseContribution dc on dc.FractionationSer=f.FractionationSer 
JOIN  RefPoint rp ON rp.RefPointSer=frp.RefPointSer 
JOIN  PatientVolume pv ON pv.PatientVolumeSer=rp.PatientVolumeSer 
JOIN  TreatmentFieldHstry tfh ON tfh.RadiationSer=frp.RadiationSer 
WHERE p.HstryDateTime>='{0}' 
ORDER BY StatusDate ", strTargetDateTime, GarnoLio.Settings.Rounding)

                            ' There is no DISTINCT here, so one plan row can repeat for every
                            ' FieldRefPoint and DoseContribution match. No ORDER BY is applied
                            ' either.
                            Case Else
                                strSql = String.Format("SELECT   c.CourseSer,c.Intent,p.StatusDate,p.TreatmentType,p.HstryDateTime,
         f.FractionPerDay AS FractionsPerDay,f.FractionPerWeek AS FractionsPerWeek,f.PrescribedDose,f.NoFractions,
         COALESCE(frp.Depth,0) AS Depth,COALESCE(dc.DosePerFraction,0.0) AS DosePerFraction,
         pv.VolumeId AS Volume,p.Status,p.StatusDate,p.CreationDate,p.CreationUserName, 
         '' AS OtherModalities,'' AS PreTreatment,'' AS NumberOfWeeks,'' AS Energy, 
         '' AS Phases,'' AS Comment,0 AS ClinicalConceptSer,'' AS ClinicalConceptId 
FROM     PlanSetup p 
JOIN     Fractionation f ON p.PlanSetupSer=f.PlanSetupSer 
JOIN     Course c ON c.CourseSer=p.CourseSer 
JOIN     FieldRefPoint frp ON frp.FractionationSer=f.FractionationSer 
JOIN     DoseContribution dc on dc.FractionationSer=f.FractionationSer 
JOIN     RefPoint rp ON rp.RefPointSer=frp.RefPointSer 
JOIN     PatientVolume pv ON pv.PatientVolumeSer=rp.PatientVolumeSer 
WHERE    p.HstryDateTime>='{0}' ", strTargetDateTime)
                        End Select
                    End If

                ' On MOSAIQ, Intent is a blank constant and ClinicalProtocolDir is added. Courses
                ' whose id contains QA or TEST, in any position, are dropped. Other systems keep
                ' every course and take Intent from the table.
                Case "COURSE"

                    If GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ Then
                        If GarnoLio.Settings.TxLog_PatSer = "" Then
                            ' With no patient serial set, only courses changed at or after the
                            ' cutoff are read.
                            strSql = String.Format("SELECT  CourseSer,PatientSer,CourseId,'' AS Intent,StartDateTime,ClinicalStatus,
        CompletedByUserName,CompletedDateTime,Comment,ClinicalProtocolDir,
        HstryUserName,HstryDateTime,HstryTaskName 
FROM    Course 
WHERE   HstryDateTime>='{0}' 
AND    (CourseId NOT LIKE '%QA%' AND CourseId NOT LIKE '%TEST%') ", strTargetDateTime)
                        Else
                            ' With a patient serial, the date cutoff is ignored and every course
                            ' of that patient is returned, minus the QA/TEST ones.
                            strSql = String.Format("SELECT  CourseSer,PatientSer,CourseId,'' AS Intent,StartDateTime,ClinicalStatus,
        CompletedByUserName,CompletedDateTime,Comment,ClinicalProtocolDir,
        HstryUserName,HstryDateTime,HstryTaskName 
FROM    Course 
WHERE   PatientSer={0} 
AND    (CourseId NOT LIKE '%QA%' AND CourseId NOT LIKE '%TEST%') ", strPatSer)
                        End If
                    Else
                        strSql = String.Format("SELECT  CourseSer,PatientSer,CourseId,Intent,StartDateTime,ClinicalStatus,
        CompletedByUserName,CompletedDateTime,Comment,
        HstryUserName,HstryDateTime,HstryTaskName 
FROM    Course WHERE HstryDateTime >= '{0}'", strTargetDateTime)
                    End If

                ' The inner join keeps only radiations with at least one TreatmentFieldHstry row
                ' after the cutoff. A radiation is repeated once per such history row, each with
                ' its FieldGroupNumber.
                Case "FIELD"

                    ' The cutoff test is a strict >, so a history row stamped exactly at the
                    ' cutoff is left out, unlike the >= used by most other cases.
                    strSql = String.Format("SELECT      R.RadiationType AS FieldType,R.RadiationName AS FieldName,R.RadiationSer AS FieldSer, 
            R.RadiationId AS FieldId,R.PlanSetupSer,R.HstryDateTime, T.FieldGroupNumber 
FROM        Radiation AS R 
INNER JOIN (SELECT FieldGroupNumber,RadiationSer FROM TreatmentFieldHstry WHERE HstryDateTime > '{0}') AS T 
ON          T.RadiationSer=R.RadiationSer ", strTargetDateTime)

                Case "FIELDREFPOINT"
                    ' DISTINCT removes duplicate rows. RadiationSer and DoseSpecificationFlag are
                    ' renamed to FieldSer and blnIsDose for the reader.
                    strSql = String.Format("SELECT DISTINCT RadiationSer AS FieldSer,RefPointSer,DoseSpecificationFlag AS blnIsDose, 
                FieldDose,HstryDateTime,CacheKeySer 
FROM FieldRefPoint WHERE HstryDateTime > '{0}' ", strTargetDateTime)

                Case "MACHINE"

                    ' The serial number is coalesced to an empty string, so a machine with no
                    ' serial reads as "" and not NULL.
                    strSql = "SELECT ResourceSer,MachineName,COALESCE(MachineSerialNo,'') AS MachineSerialNo 
FROM Machine "

                Case "PATIENT"
                    ' Only the MOSAIQ queries coalesce MiddleName and SSN to empty strings. On
                    ' other systems these columns can come back NULL.
                    If GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ Then
                        If GarnoLio.Settings.TxLog_PatSer = "" Then
                            strSql = String.Format("SELECT  LastName,FirstName,COALESCE(MiddleName,'') AS MiddleName,PatientId,
        PatientSer,HstryDateTime,Coalesce(SSN,'') AS strPatSSN 
FROM    Patient 
WHERE   HstryDateTime >= '{0}' ", strTargetDateTime)
                        Else
                            strSql = String.Format("SELECT  LastName,FirstName,COALESCE(MiddleName,'') AS MiddleName,PatientId,
        PatientSer,HstryDateTime,Coalesce(SSN,'') AS strPatSSN 
FROM    Patient 
WHERE   PatientSer ={0} ", strPatSer)
                        End If
                    Else
                        ' Non-MOSAIQ systems always filter by date here, even when a patient
                        ' serial is set.
                        strSql = String.Format("SELECT  LastName,FirstName,MiddleName,PatientId,
        PatientSer,HstryDateTime,SSN AS strPatSSN 
FROM    Patient 
WHERE   HstryDateTime >= '{0}' ", strTargetDateTime)
                    End If

                Case "PLANSETUP"
                    ' On MOSAIQ, PrescriptionSer is returned with 0 in place of NULL. On other
                    ' systems ClinicalConceptSer takes its place, so the column set depends on the
                    ' system.
                    If GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ Then
                        If GarnoLio.Settings.TxLog_PatSer = "" Then
                            strSql = String.Format("SELECT  PlanSetupSer,COALESCE(PrescriptionSer,0) AS PrescriptionSer,CourseSer,
        PlanSetupId,PlanSetupName,Status,HstryDateTime,HstryTaskName 
FROM    PlanSetup 
WHERE   HstryDateTime >='{0}' ", strTargetDateTime)
                        Else
                            ' Plans are reached through the patient's courses, because PlanSetup
                            ' has no patient column used here.
                            strSql = String.Format("SELECT  PlanSetupSer,COALESCE(PrescriptionSer,0) AS PrescriptionSer,CourseSer,
        PlanSetupId,PlanSetupName,Status,HstryDateTime,HstryTaskName 
FROM    PlanSetup 
WHERE   CourseSer IN (SELECT CourseSer FROM Course WHERE PatientSer={0}) ", strPatSer)
                        End If
                    Else
                        strSql = String.Format("SELECT  PlanSetupSer,ClinicalConceptSer,CourseSer,
        PlanSetupId,PlanSetupName,Status,HstryDateTime,HstryTaskName 
FROM    PlanSetup 
WHERE   HstryDateTime >= '{0}' ", strTargetDateTime)
                    End If

                Case "PRESCRIPTION"

                    ' All columns are read and no patient filter applies, whatever the system.
                    strSql = String.Format("SELECT * FROM Prescription WHERE HstryDateTime >='{0}'", strTargetDateTime)

                Case "RADIATION"

                    ' This case does not check the system. The choice between date and patient
                    ' filtering rests only on whether a patient serial is set.
                    If GarnoLio.Settings.TxLog_PatSer = "" Then
                        strSql = String.Format("SELECT  RadiationType,RadiationName,RadiationSer,
        RadiationNumber,RadiationId,PlanSetupSer,
        HstryDateTime 
FROM    Radiation 
WHERE   HstryDateTime >= '{0}' ", strTargetDateTime)
                    Else
                        ' PlanSetupSer and HstryDateTime are qualified with r because both joined
                        ' tables have them. The values therefore come from Radiation, not from the
                        ' plan.
                        strSql = String.Format("SELECT  RadiationType,RadiationName,RadiationSer,
        RadiationNumber,RadiationId,r.PlanSetupSer,
        r.HstryDateTime 
FROM    Radiation r 
JOIN    PlanSetup p ON p.PlanSetupSer=r.PlanSetupSer 
WHERE   p.CourseSer IN (SELECT CourseSer FROM Course WHERE PatientSer = {0}) ", strPatSer)
                    End If

                Case "RADIATIONREFPOINT"

                    ' Returns the same columns as FIELDREFPOINT, but read from RadiationRefPoint,
                    ' with RadiationSer left under its own name.
                    If GarnoLio.Settings.TxLog_PatSer = "" Then
                        strSql = String.Format("SELECT DISTINCT RadiationSer,RefPointSer,DoseSpecificationFlag AS blnIsDose, 
                FieldDose,HstryDateTime,CacheKeySer 
FROM            RadiationRefPoint 
WHERE           HstryDateTime >= '{0}' ", strTargetDateTime)
                    Else
                        ' The nested subqueries follow patient to course to plan to radiation,
                        ' keeping only reference points on that patient's radiations.
                        strSql = String.Format("SELECT DISTINCT RadiationSer,RefPointSer,DoseSpecificationFlag AS blnIsDose, 
                FieldDose,HstryDateTime,CacheKeySer 
FROM RadiationRefPoint 
WHERE           RadiationSer in (SELECT  RadiationSer 
                                 FROM    Radiation r 
                                 JOIN    PlanSetup p ON p.PlanSetupSer=r.PlanSetupSer 
                                 WHERE   p.CourseSer IN (SELECT CourseSer FROM Course WHERE PatientSer= {0}))", strPatSer)
                    End If

                Case "REFPOINT"

                    ' The patient filter is used only on MOSAIQ with a serial set. Every other
                    ' combination, including a non-MOSAIQ system with a serial, falls back to the
                    ' date cutoff.
                    If GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ AndAlso GarnoLio.Settings.TxLog_PatSer <> "" Then
                        strSql = String.Format("SELECT  RefPointSer,PatientVolumeSer,PatientSer,RefPointId,
        RefPointName,RefPointType,DailyDoseLimit,TotalDoseLimit,
        SessionDoseLimit,HstryUserName,HstryTaskName,HstryDateTime 
FROM    RefPoint 
WHERE   PatientSer = {0} ", strPatSer)
                    Else
                        strSql = String.Format("SELECT  RefPointSer,PatientVolumeSer,PatientSer,RefPointId,
        RefPointName,RefPointType,DailyDoseLimit,TotalDoseLimit,
        SessionDoseLimit,HstryUserName,HstryTaskName,HstryDateTime 
FROM    RefPoint 
WHERE   HstryDateTime >= '{0}' ", strTargetDateTime)
                    End If

                Case "REFPOINTHSTRY"
                    ' On MOSAIQ, history rows are joined to vv_syTFHFull to return
                    ' TreatmentRecordSer. Other systems return TreatmentFieldHstrySer straight
                    ' from RefPointHstry.
                    If GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ Then
                        If GarnoLio.Settings.TxLog_PatSer = "" Then
                            strSql = String.Format("SELECT  r.RefPointHstrySer,r.RefPointSer,r.ActualDose,t.TreatmentRecordSer,
        COALESCE(r.Comment,'') Comment,r.HstryUserName,r.HstryTaskName,r.HstryDateTime 
FROM    RefPointHstry r 
JOIN    vv_syTFHFull t ON t.RadiationHstrySer=r.RadiationHstrySer 
WHERE   r.HstryDateTime >= '{0}' ", strTargetDateTime)
                        Else
                            ' Unlike the other patient filters, the serial is quoted here, so
                            ' PatientSer is compared with a string literal.
                            strSql = String.Format("SELECT  r.RefPointHstrySer,r.RefPointSer,r.ActualDose,t.TreatmentRecordSer,
        COALESCE(r.Comment,'') Comment,r.HstryUserName,r.HstryTaskName,r.HstryDateTime 
FROM    RefPointHstry r 
JOIN    vv_syTFHFull t ON t.RadiationHstrySer=r.RadiationHstrySer 
WHERE   t.PatientSer = '{0}' ", strPatSer)
                        End If
                    Else
                        strSql = String.Format("SELECT  RefPointHstrySer,TreatmentFieldHstrySer,RefPointSer,
        ActualDose,Comment,HstryUserName,HstryTaskName,HstryDateTime 
FROM    RefPointHstry 
WHERE   HstryDateTime >= '{0}' ", strTargetDateTime)
                    End If

                Case "SESSION"

                    ' MOSAIQ sessions get a blank Status constant, so the column still exists for
                    ' the reader. Other systems read Status from the table and always filter by
                    ' date.
                    If (GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ AndAlso GarnoLio.Settings.TxLog_PatSer = "") Then
                        strSql = String.Format("SELECT  SessionSer,CourseSer,SessionNum,'' AS Status,Comment,HstryUserName,
        HstryTaskName,HstryDateTime 
FROM    Session 
WHERE   HstryDateTime >= '{0}' ", strTargetDateTime)
                    ElseIf (GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ AndAlso GarnoLio.Settings.TxLog_PatSer <> "") Then
                        strSql = String.Format("SELECT  SessionSer,CourseSer,SessionNum,'' AS Status,Comment,HstryUserName,
        HstryTaskName,HstryDateTime 
FROM    Session 
WHERE   CourseSer IN (SELECT CourseSer FROM Course WHERE PatientSer={0}) ", strPatSer)
                    Else
                        strSql = String.Format("SELECT  SessionSer,CourseSer,SessionNum,Status,Comment,HstryUserName,
        HstryTaskName,HstryDateTime 
FROM    Session 
WHERE   HstryDateTime >= '{0}' ", strTargetDateTime)
                    End If

                Case "TFHFULL"

                    ' This case does not check the system. The energy label joins the energy value
                    ' cast to text with the radiation type, and the external-field view links each
                    ' history row to its energy mode.
                    If GarnoLio.Settings.TxLog_PatSer = "" Then
                        ' Uses a strict > on the cutoff, so a row stamped exactly at the cutoff is
                        ' not returned.
                        strSql = String.Format("SELECT  t.ActualMeterset,CAST(em.Energy AS VARCHAR(5)) + em.RadiationType AS EnergyMode,
        t.RadiationId, t.RadiationSer, t.FractionNumber, t.PatientSer,
        t.PIFlag, t.ResourceSer, t.TreatmentRecordSer, t.UserName1,
        t.TreatmentRecordDateTime, t.HstryDateTime, CourseSer 
FROM    vv_syTFHFull t 
INNER   JOIN Radiation r ON r.RadiationSer=t.RadiationSer 
JOIN    vv_ExternalFieldCommon efc ON efc.RadiationSer=t.RadiationSer 
JOIN    EnergyMode em ON em.EnergyModeSer=efc.EnergyModeSer 
WHERE   t.HstryDateTime >'{0}'", strTargetDateTime)
                    Else
                        strSql = String.Format("SELECT  t.ActualMeterset,CAST(em.Energy AS VARCHAR(5)) + em.RadiationType AS EnergyMode,
        t.RadiationId, t.RadiationSer, t.FractionNumber, t.PatientSer,
        t.PIFlag, t.ResourceSer, t.TreatmentRecordSer, t.UserName1,
        t.TreatmentRecordDateTime, t.HstryDateTime, CourseSer 
FROM    vv_syTFHFull t 
INNER   JOIN Radiation r ON r.RadiationSer=t.RadiationSer 
JOIN    vv_ExternalFieldCommon efc ON efc.RadiationSer=t.RadiationSer 
JOIN    EnergyMode em ON em.EnergyModeSer=efc.EnergyModeSer 
WHERE   t.PatientSer ={0}", strPatSer)
                    End If

                Case "TREATMENTFIELDHSTRY"

                    ' The nested queries first cut TreatmentFieldHstry to rows after the cutoff,
                    ' then add EnergyModeSer from Field, then attach an EnergyMode label. A row
                    ' with no Field or EnergyMode match is dropped by the inner joins.
                    If (GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.IMPAC) Then

                        ' STR right-justifies the energy in a ten-character field, so the
                        ' EnergyMode label carries leading spaces before the radiation type.
                        strSql = String.Format("SELECT  Q.*, E.EnergyMode 
FROM (SELECT    T.ActualMU, T.FieldId, T.RadiationSer AS FieldSer, T.FractionNumber, T.PatientSer, 
                T.PIFlag, T.ResourceSer, T.SessionSer, T.TreatmentFieldHstrySer, T.UserName1, 
                T.TreatmentDateTime, T.HstryDateTime, F.EnergyModeSer 
      FROM (SELECT ActualMU, FieldId, RadiationSer,FractionNumber,PatientSer, 
                   PIFlag, ResourceSer, SessionSer, TreatmentFieldHstrySer, UserName1, TreatmentDateTime, HstryDateTime 
            FROM   TreatmentFieldHstry WHERE HstryDateTime>'{0}') AS T 
      INNER JOIN (SELECT RadiationSer, EnergyModeSer FROM Field) AS F ON F.RadiationSer=T.RadiationSer) AS Q 
INNER JOIN (SELECT EnergyModeSer, (STR(Energy) + RadiationType) AS EnergyMode FROM EnergyMode) AS E ON E.EnergyModeSer=Q.EnergyModeSer ", strTargetDateTime)

                    ElseIf (GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.ARIAORACLE) Then

                        ' Both Oracle variants join treatment history to Session by course. Each
                        ' keeps only sessions changed after the cutoff, so a treatment with no
                        ' such session is dropped.
                        If (GarnoLio.Settings.TXLogHistorical = True) Then
                            ' Only sessions stamped at or after the treatment time qualify.
                            ' Grouping on every treatment column with MIN(SessionSer) leaves one
                            ' row per history record, tied to the lowest qualifying session
                            ' serial.
                            strSql = String.Format("SELECT Q.*, E.EnergyMode 
FROM (SELECT    T.ActualMU, T.FieldId, T.RadiationSer AS FieldSer, T.FractionNumber, T.PatientSer, 
                T.PIFlag, T.ResourceSer, T.SessionSer, T.TreatmentFieldHstrySer, T.UserName1, 
                T.TreatmentDateTime, T.HstryDateTime, F.EnergyModeSer 
      FROM (SELECT  tt.ActualMU, tt.FieldId, tt.RadiationSer, tt.FractionNumber, tt.PatientSer, 
                    tt.PIFlag, tt.ResourceSer, MIN(ss.SessionSer) AS SessionSer, tt.TreatmentFieldHstrySer, tt.UserName1, 
                    tt.TreatmentDateTime, tt.HstryDateTime 
            FROM vv_TreatmentFieldHstry tt JOIN Session ss ON ss.CourseSer=tt.CourseSer 
            WHERE tt.HstryDateTime >'{0}' AND ss.HstryDateTime >'{0}' AND ss.HstryDateTime >= tt.TreatmentDateTime 
            GROUP BY tt.ActualMU, tt.FieldId, tt.RadiationSer, tt.FractionNumber, tt.PatientSer, tt.PIFlag, tt.ResourceSer, tt.TreatmentFieldHstrySer, tt.UserName1, tt.TreatmentDateTime, tt.HstryDateTime) AS T 
            INNER JOIN (SELECT RadiationSer, EnergyModeSer FROM Field) AS F ON F.RadiationSer = T.RadiationSer) AS Q 
INNER JOIN (SELECT EnergyModeSer, (STR(Energy) + RadiationType) AS EnergyMode FROM EnergyMode) AS E ON E.EnergyModeSer = Q.EnergyModeSer", strTargetDateTime)

                        Else
                            ' There is no grouping or time-order test, so each treatment row
                            ' repeats once for every session of its course changed after the
                            ' cutoff.
                            strSql = String.Format("SELECT Q.*, E.EnergyMode 
FROM (SELECT    T.ActualMU, T.FieldId, T.RadiationSer AS FieldSer, T.FractionNumber, T.PatientSer, 
                T.PIFlag, T.ResourceSer, T.SessionSer, T.TreatmentFieldHstrySer, T.UserName1, 
                T.TreatmentDateTime, T.HstryDateTime, F.EnergyModeSer 
      FROM (SELECT  tt.ActualMU, tt.FieldId, tt.RadiationSer, tt.FractionNumber, tt.PatientSer, 
                    tt.PIFlag, tt.ResourceSer, ss.SessionSer, tt.TreatmentFieldHstrySer, tt.UserName1, 
                    tt.TreatmentDateTime, tt.HstryDateTime 
            FROM vv_TreatmentFieldHstry tt JOIN Session ss ON ss.CourseSer=tt.CourseSer 
            WHERE tt.HstryDateTime >'{0}' AND ss.HstryDateTime >'{0}') AS T 
            INNER JOIN (SELECT RadiationSer, EnergyModeSer FROM Field) AS F ON F.RadiationSer = T.RadiationSer) AS Q 
INNER JOIN (SELECT EnergyModeSer, (STR(Energy) + RadiationType) AS EnergyMode FROM EnergyMode) AS E ON E.EnergyModeSer = Q.EnergyModeSer", strTargetDateTime)
                        End If
                    End If

            End Select

            ' Returns the built text, or "" when no case or branch assigned it.
            Return strSql

        Catch ex As System.Exception
            ' A bare Throw rethrows the same exception with its original stack trace, so the
            ' caller sees the failure as if it had not been caught.
            Throw
        End Try

    End Function

#End Region

End Module
