' Checks whether a CPT charge for a session or activity capture is already recorded in the
' charge-capture database. It also builds the SQL that finds patients and sessions with
' treatments, choosing the query by Settings.RVSystem, and derives a treatment CPT code from port,
' area and energy figures. The duplicate checks return True on any error, so an error produces the
' same result as a charge that is already recorded. TreatmentMarked_V first calls
' AddActivityCaptureCPTTable, which in turn relies on CheckForActivitySessionCPTTable, so that
' tblVaris_CaptureActivityCPT exists before it is queried. Both CPT calculators end by passing
' their code through CheckCurrentModality_VarisFamily. SQL is assembled from string lists joined
' with vbNewLine and filled with String.Format, and single quotes in CPT and patient values are
' doubled.
Imports System.Reflection
Imports onco = onco.data.clsSharedMethod
Imports onco.data
Imports onco.presentation
Imports onco.business


Partial Module modChargePull

#Region "Varis Family"

#Region "Duplicate Check"

    ''' <summary>
    ''' Loads every recorded row for pCPT from both the session and activity-capture tables in one
    ''' UNION ALL, tags each row with its source, then filters in memory for the caller's
    ''' identifier. Example: pSessionSer=0 and pActivityCaptureSer=812 give the filter
    ''' lngIdentifierSer=812 AND strIdentifierType='ActivityCaptureSer', and any matching row means
    ''' the charge is marked.
    ''' </summary>
    Private Function TreatmentMarked_V(ByVal pSessionSer As Long, ByVal pActivityCaptureSer As Long, ByVal pCPT As String) As Boolean
        Try
            ' The UNION below reads tblVaris_CaptureActivityCPT, so the table must exist first.
            ' AddActivityCaptureCPTTable rethrows its errors, which sends control to the Catch
            ' below and so to a True result.
            Call AddActivityCaptureCPTTable()
            Dim strSQL As String = ""
            Dim strIdentifierType As String = ""
            Dim lngIdentifyingSer As Long = 0
            Dim lstSQL As New List(Of String)
            Dim blnMarked As Boolean = False

            With lstSQL
                ' The literal strIdentifierType values in both legs must match the strings
                ' assigned further down, or the dt.Select filter never matches a row.
                .Add("SELECT lngSessionSer AS lngIdentifierSer,strCPT,'Session' AS strIdentifierType ")
                .Add("FROM   tblVaris_Capture_SessionCPT ")
                .Add("WHERE  strCPT='{0}' ")
                .Add("UNION  ALL ")
                .Add("SELECT lngActivityCaptureSer AS lngIdentifierSer,strCPT,'ActivityCaptureSer' AS strIdentifierType ")
                .Add("FROM   tblVaris_CaptureActivityCPT ")
                .Add("WHERE  strCPT='{0}' ")

                ' Both {0} placeholders take the same CPT value. Doubling any single quote keeps a
                ' quote inside the CPT from ending the SQL literal.
                strSQL = String.Format(Join(.ToArray, vbNewLine), Replace(pCPT, "'", "''"))
            End With

            ' A session serial of zero or less, including one that CLngNull turns into 0, switches
            ' the lookup to the activity-capture serial.
            If CLngNull(pSessionSer, 0) > 0 Then
                strIdentifierType = "Session"
                lngIdentifyingSer = pSessionSer
            Else
                strIdentifierType = "ActivityCaptureSer"
                lngIdentifyingSer = pActivityCaptureSer
            End If

            Using dt As DataTable = clsDataAccess.GetDT(enumDatabaseRef.ChargeCapture, strSQL)
                If Not dt Is Nothing Or dt.Rows.Count > 0 Then
                    ' The filter is built only from a Long and one of two fixed strings, so no
                    ' quoting is needed inside the DataTable expression.
                    Dim drX() As DataRow = dt.Select(String.Format("lngIdentifierSer={0} AND strIdentifierType='{1}'", lngIdentifyingSer, strIdentifierType))
                    ' A Nothing result and an empty array are both treated as not marked. Only one
                    ' or more matching rows set blnMarked.
                    If drX Is Nothing Then
                        blnMarked = False
                    ElseIf drX.Length < 1 Then
                        blnMarked = False
                    Else
                        blnMarked = True
                    End If
                Else
                    blnMarked = False
                End If
            End Using

            ' The log entry is written only for duplicates, so unmarked records leave no trace
            ' here.
            If blnMarked Then onco.GarnolioLog(String.Format("The treatment [{0}Ser:{1} CPT:{2}] has already been marked in ONCOCHART. Continuing to the next record.", strIdentifierType, lngIdentifyingSer, pCPT), "")

            TreatmentMarked_V = blnMarked

        Catch ex As Exception
            LogError(ex, "modChargePull", "TreatmentMarked_V")
            ' Any failure, including a table-creation error rethrown from
            ' AddActivityCaptureCPTTable, is reported as already marked. This gives the same
            ' outcome as a real duplicate.
            TreatmentMarked_V = True
        End Try
    End Function

    ''' <summary>
    ''' CheckForActivitySessionCPTTable already creates the table when it is missing and returns
    ''' True when its command succeeds. This routine builds its own explicit CREATE TABLE statement
    ''' only when that check returns False.
    ''' </summary>
    Private Sub AddActivityCaptureCPTTable()
        Try
            Dim lstSQL As New List(Of String)
            Dim strSQL As String = ""

            If Not CheckForActivitySessionCPTTable() Then
                With lstSQL
                    .Add("CREATE TABLE [dbo].[tblVaris_CaptureActivityCPT]( ")
                    .Add("	[lngActivityCaptureSer] [int] NULL,")
                    .Add("	[strCPT] [varchar](16) NULL,")
                    .Add("	[dteSysLog] [datetime] NULL")
                    .Add(")")
                    strSQL = Join(.ToArray, vbNewLine)
                    ShowSQL(strSQL)
                End With
            End If

            clsDataAccess.SQLExecCmd(enumDatabaseRef.ChargeCapture, strSQL)

        Catch ex As Exception
            ' The Throw that follows reaches TreatmentMarked_V's handler, which then returns True.
            onco.GarnolioLog("There was an error creating the table tblVaris_CaptureActivityCPT. The routine will throw the error so the pull doesn't continue and the charge isn't marked twice.")
            Throw 'this routine throws the error up to prevent a charge being captured twice.
        End Try
    End Sub

    ''' <summary>
    ''' Runs a T-SQL IF EXISTS that always returns a single row, with 1 or 0 in column blnIsSaved.
    ''' CBoolNull turns a null value into False. Example: session 5501 with CPT '77413' yields 1
    ''' only if that exact pair is stored. Errors return True, so the charge is treated as saved.
    ''' </summary>
    Private Function IsSessionSaved_VarisFamily(ByVal pSessionSer As Long, ByVal pCPT As String) As Boolean
        Try
            Dim strSQL As String = ""
            Dim blnExists As Boolean
            strSQL = String.Format("IF EXISTS(SELECT lngSessionSer {0}" & _
                                   "          FROM   tblVaris_Capture_SessionCPT {0}" & _
                                   "          WHERE  lngSessionSer={1} {0}" & _
                                   "          AND    strCPT='{2}') {0}" & _
                                   "BEGIN SELECT 1 AS blnIsSaved END {0}" & _
                                   "ELSE {0}" & _
                                   "BEGIN SELECT 0 AS blnIsSaved END ", vbNewLine, pSessionSer, Replace(pCPT, "'", "''"))
            blnExists = CBoolNull(clsDataAccess.GetFieldValue("blnIsSaved", enumDatabaseRef.ChargeCapture, strSQL), False)
            IsSessionSaved_VarisFamily = blnExists

        Catch ex As Exception
            LogError(ex, "modChargePull", "IsSessionSaved_VarisFamily")
            IsSessionSaved_VarisFamily = True
        End Try
    End Function

    ''' <summary>
    ''' Returns True without querying when the table check fails, so the result matches a record
    ''' that is already saved. Otherwise it asks whether this exact activity-capture serial and CPT
    ''' pair is stored.
    ''' </summary>
    Private Function IsTreatmentSaved_VarisFamily(ByVal pActivityCaptureSer As Long, ByVal pCPT As String, Optional ByVal pRVTxCount As Integer = 1) As Boolean
        Try
            If Not CheckForActivitySessionCPTTable() Then
                Return True
            Else
                Dim blnExists As Boolean = False
                Dim lstSQL As New List(Of String)

                With lstSQL

                    .Add("IF EXISTS(SELECT * FROM tblVaris_CaptureActivityCPT WHERE lngActivityCaptureSer={0} AND strCPT='{1}') ")
                    .Add("BEGIN ")
                    .Add("    SELECT 1 AS blnExists ")
                    .Add("END ")
                    .Add("ELSE BEGIN ")
                    .Add("    SELECT 0 AS blnExists ")
                    .Add("END ")

                    ' The serial is formatted as a number, and quotes in the CPT are doubled. The
                    ' IF/ELSE always yields one row in column blnExists, and a null value becomes
                    ' False.
                    blnExists = CBoolNull(clsDataAccess.GetFieldValue("blnExists", enumDatabaseRef.ChargeCapture, String.Format(Join(.ToArray, vbNewLine), pActivityCaptureSer, Replace(pCPT, "'", "''"))), False)

                End With

                Return blnExists

            End If

        Catch ex As Exception
            LogError(ex, "modChargePull", "IsTreatmentSaved_VarisFamily")
            Return True

        End Try
    End Function

    ''' <summary>
    ''' Creates the table only when sys.objects has no user table (type 'U') of that name, so it can
    ''' run on every call. True therefore means the command ran without error, whether it created
    ''' the table or found it. False means an exception was logged.
    ''' </summary>
    Private Function CheckForActivitySessionCPTTable() As Boolean
        Try
            Dim lstSQL As New List(Of String)

            With lstSQL
                .Add("IF NOT EXISTS (SELECT * FROM sys.objects WHERE name = 'tblVaris_CaptureActivityCPT' AND type='U') ")
                .Add("BEGIN")
                .Add("	CREATE TABLE tblVaris_CaptureActivityCPT")
                .Add("	( ")
                .Add("		lngActivityCaptureSer INT,")
                .Add("        strCPT VARCHAR(16),")
                .Add("		dteSysLog DATETIME")
                .Add("	)")
                .Add("END")

                clsDataAccess.SQLExecCmd(enumDatabaseRef.ChargeCapture, Join(.ToArray, vbNewLine))
                CheckForActivitySessionCPTTable = True
            End With

        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckForActivitySessionCPTTable")
            CheckForActivitySessionCPTTable = False
        End Try
    End Function

#End Region

#Region "GetSQL"
    ''' <summary>
    ''' Returns the query that lists treated patients or billable activities for the chosen
    ''' RVSystem. The Select Case has no Case Else, so any other system leaves strSQL as an empty
    ''' string. Errors are logged and also return an empty string.
    ''' </summary>
    Public Function GetSQL_VarisFamilyPatientsWithCharges(ByVal pdteStart As Date, ByVal pdteEnd As Date) As String
        Try
            Dim strSQL As String = ""
            ' The ExplicitPatientSers INI value is used only by the Aria_12 branch that does not
            ' calculate charges. When set, it restricts that query to one patient serial; when
            ' empty, every patient is allowed.
            Dim patientSers As String = CStrNull(GarnoLioReadINI_RV("ExplicitPatientSers", ""), "")

            Dim lstSQL As New List(Of String)

            With lstSQL
                'We should use the modality procedure code master setting here.
                'I think it needs to be more complex than just looking at the charges.
                'For now, we will allow to run and then disregard anything not in our treatment parameters
                Select Case Settings.RVSystem

                    ' Uses comma joins. The time window excludes the start and includes the end.
                    ' String.Format renders the dates with the current culture's default Date
                    ' format.
                    Case enumRVSystem.IMPAC
                        .Add("SELECT DISTINCT tf.PatientSer,p.PatientId,GetDate() as PullDate,s.CourseSer                       ")
                        .Add("FROM   TreatmentFieldHstry tf,Session s,Patient p                                                 ")
                        .Add("WHERE  tf.SessionSer=s.SessionSer                                                                 ")
                        .Add("AND    p.PatientSer=tf.PatientSer                                                                 ")
                        .Add("AND    CONVERT(DateTime,TreatmentDateTime) > '{0}'                                                ")
                        .Add("AND    CONVERT(DateTime,TreatmentDateTime) <= '{1}'                                               ")

                        strSQL = String.Format(Join(.ToArray, vbNewLine), pdteStart, pdteEnd)

                    ' Has the same window and columns as the IMPAC query, but uses explicit JOINs
                    ' on vv_TreatmentFieldHstry.
                    Case enumRVSystem.Aria
                        .Add("SELECT DISTINCT tf.PatientSer, p.PatientId,                                                       ")
                        .Add("       GetDate() as PullDate,s.CourseSer                                                          ")
                        .Add("FROM   vv_TreatmentFieldHstry tf                                                                  ")
                        .Add("JOIN   Session s ON tf.SessionSer=s.SessionSer                                                    ")
                        .Add("JOIN   Patient p ON p.PatientSer=tf.PatientSer                                                    ")
                        .Add("WHERE  CONVERT(DateTime,TreatmentDateTime) > '{0}'                                                ")
                        .Add("AND    CONVERT(DateTime,TreatmentDateTime) <= '{1}'                                               ")

                        strSQL = String.Format(Join(.ToArray, vbNewLine), pdteStart, pdteEnd)

                    ' Both bounds are exclusive here. Both the field treatment time and the
                    ' session history time must fall inside the window. Rows are joined by course,
                    ' so one course appears once per patient.
                    Case enumRVSystem.Aria_11
                        .Add("SELECT DISTINCT c.PatientSer,p.PatientId,GETDATE() as PullDate,c.CourseSer                        ")
                        .Add("FROM Course c                                                                                     ")
                        .Add("JOIN vv_TreatmentFieldHstry t ON t.CourseSer=c.CourseSer                                          ")
                        .Add("JOIN vv_Session s ON s.CourseSer=c.CourseSer                                                      ")
                        .Add("JOIN Patient p ON p.PatientSer=c.PatientSer                                                       ")
                        .Add("WHERE CONVERT(DateTime,TreatmentDateTime) > '{0}'                                                 ")
                        .Add("AND CONVERT(DateTime,TreatmentDateTime) < '{1}'                                                   ")
                        .Add("AND CONVERT(DateTime,s.HstryDateTime) > '{0}'                                                     ")
                        .Add("AND CONVERT(DateTime,s.HstryDateTime) < '{1}'                                                     ")


                        strSQL = String.Format(Join(.ToArray, vbNewLine), pdteStart, pdteEnd)

                    ' Settings.CalculateCharges selects between a session-based query, whose CPT
                    ' is computed later, and a query that reads stored procedure codes directly.
                    Case enumRVSystem.Aria_12


                        If Settings.CalculateCharges Then

                            'Here we will concatenate the new proton cpt codes to be billed with the old ones until Aria stops 
                            'pulling CPTs from the TRC and MED tables.
                            .Add("SELECT CourseSer,sa.PatientSer,ActualEndDate AS TreatmentDate,                                ")
                            .Add("     s.SessionSer,ai.ActivityInstanceSer,ai.DepartmentSer,                                    ")
                            .Add("    pd.ResourceSer AS AttendingOncologistSer,DoctorId,p.PatientId as PatientId                ")
                            .Add("FROM   Session s                                                                              ")
                            .Add("JOIN   ActivitySession asn ON asn.SessionSer=s.SessionSer                                     ")
                            .Add("JOIN   ScheduledActivity sa ON sa.ScheduledActivitySer=asn.ScheduledActivitySer               ")
                            .Add("JOIN   ActivityInstance ai ON ai.ActivityInstanceSer = sa.ActivityInstanceSer                 ")
                            .Add("JOIN   PatientDoctor     pd ON pd.PatientSer=sa.PatientSer                                    ")
                            .Add("JOIN   Doctor d			  ON pd.ResourceSer=d.ResourceSer                                   ")
                            .Add("JOIN   Patient p ON		     p.PatientSer=sa.PatientSer                                     ")
                            ' Only a lower bound applies. {0} is the start plus
                            ' ChargePullBufferMinutes, formatted yyyy-MM-dd, so the time of day is
                            ' dropped. For example, a start of 23:50 with a 15-minute buffer moves
                            ' to the next day, and only that date is kept.
                            .Add("WHERE  sa.HstryDateTime >= '{0}'                                                              ")
                            ' Only oncologist doctor links are joined. A patient with several
                            ' oncologist rows in PatientDoctor returns each session once per
                            ' oncologist.
                            .Add("AND    pd.OncologistFlag = 1                                                                  ")
                            .Add("ORDER  BY sa.PatientSer,TreatmentDate                                                         ")
                            'This method will consider treatments with ActualStartDates == TimeOfService, which can lead to treatments that are documented but which never actually occur
                            'Updated to instead consider all treatments ("ActualDoneFlag = 2, ActualEndDate != NULL)


                            strSQL = String.Format(Join(.ToArray, vbNewLine),
                                                   Format(pdteStart.AddMinutes(Settings.ChargePullBufferMinutes), "yyyy-MM-dd"))
                        Else
                            'The below method will attempt to follow billed-type logic used by the WAVe manual charge capture process


                            .Add("DECLARE @date DATETIME = '{0}'                                                                         ")
                            .Add("                                                                                                       ")
                            ' This first leg reads stored procedure codes for session-linked
                            ' activities. Its eleven columns must match the UNION leg below in
                            ' count and order.
                            .Add("SELECT ProcedureCode as strCPT,e.CourseSer,a.PatientSer,g.FromDateOfService AS TreatmentDate,          ")
                            .Add("       c.SessionSer,a.ActivityInstanceSer,b.DepartmentSer,AttendingOncologistSer,i.DoctorId,           ")
                            .Add("	     j.PatientId,e.ActivityCaptureSer                                                                ")
                            .Add("FROM   ScheduledActivity a                                                                             ")
                            .Add("JOIN   ActivityInstance  b ON a.ActivityInstanceSer=b.ActivityInstanceSer                              ")
                            .Add("JOIN   ActivitySession   c ON a.ScheduledActivitySer=c.ScheduledActivitySer                            ")
                            .Add("JOIN   Session		   d ON c.SessionSer=d.SessionSer                                                ")
                            .Add("JOIN   ActivityCapture   e ON b.ActivityInstanceSer=e.ActivityInstanceSer                              ")
                            .Add("JOIN   Activity          f ON b.ActivitySer=f.ActivitySer                                              ")
                            .Add("JOIN   ActInstProcCode   g ON b.ActivityInstanceSer=g.ActivityInstanceSer                              ")
                            .Add("JOIN   ProcedureCode     h ON g.ProcedureCodeSer=h.ProcedureCodeSer                                    ")
                            .Add("JOIN   Doctor            i ON e.AttendingOncologistSer=i.ResourceSer                                   ")
                            .Add("JOIN   Patient		   j ON a.PatientSer=j.PatientSer                                                ")
                            ' A change to any of the three history timestamps since @date selects
                            ' the row again. This is why the same charge can return on later pulls
                            ' and must be caught by the duplicate checks.
                            .Add("WHERE  (b.HstryDateTime  >= @date                                                                      ")
                            .Add("	   OR e.HstryDateTime  >= @date                                                                      ")
                            .Add("	   OR g.HstryDateTime  >= @date)                                                                     ")
                            ' {1} receives the text of GetFullCPTList() as it stands, inside the
                            ' IN list.
                            .Add("AND     h.ProcedureCode  IN ({1})                                                                      ")
                            .Add("AND    (LOWER(a.ObjectStatus) <> 'deleted'                                                             ")
                            .Add("	 AND  LOWER(b.ObjectStatus) <> 'deleted'                                                             ")
                            .Add("	 AND  LOWER(g.ObjectStatus) <> 'deleted'                                                             ")
                            .Add("	 AND  LOWER(h.ObjectStatus) <> 'deleted')                                                            ")
                            ' {2} becomes either = '<serials>' or IS NOT NULL, depending on
                            ' ExplicitPatientSers.
                            .Add("AND     a.PatientSer {2}                                                                               ")
                            .Add("AND     i.OncologistFlag  = 1                                                                          ")

                            ' When protons are allowed, a second leg adds activity captures that
                            ' are not linked to any session. It is limited to the five codes
                            ' listed in its IN clause.
                            If Settings.AllowProton Then

                                'These are the cpts displayed as billed in WAVe manual charge capture
                                .Add("UNION  ALL")
                                .Add("SELECT ProcedureCode as strCPT,a.CourseSer,e.PatientSer,c.FromDateOfService AS TreatmentDate,      ")
                                ' Rows from this leg carry a NULL SessionSer. TreatmentMarked_V,
                                ' when given a session serial that is not positive, checks by
                                ' ActivityCaptureSer instead.
                                .Add("       NULL AS SessionSer,a.ActivityInstanceSer,b.DepartmentSer,AttendingOncologistSer,g.DoctorId, ")
                                .Add("       f.PatientId,a.ActivityCaptureSer                                                            ")
                                .Add("FROM   ActivityCapture  a                                                                          ")
                                .Add("JOIN   ActivityInstance b ON a.ActivityInstanceSer=b.ActivityInstanceSer                           ")
                                .Add("JOIN   ActInstProcCode  c ON a.ActivityInstanceSer=c.ActivityInstanceSer                           ")
                                .Add("JOIN   ProcedureCode    d ON c.ProcedureCodeSer=d.ProcedureCodeSer                                 ")
                                .Add("JOIN   Course           e ON a.CourseSer=e.CourseSer                                               ")
                                .Add("JOIN   Patient		  f ON e.PatientSer=f.PatientSer                                             ")
                                .Add("JOIN   Doctor           g ON a.AttendingOncologistSer=g.ResourceSer                                ")
                                .Add("WHERE  (a.HstryDateTime >= @date                                                                   ")
                                .Add("	   OR b.HstryDateTime >= @date                                                                   ")
                                .Add("	   OR c.HstryDateTime >= @date)                                                                  ")
                                .Add("AND     d.ProcedureCode IN ('77315','77520','77522','77523','77525')                               ")
                                .Add("AND    (LOWER(b.ObjectStatus) <> 'deleted'                                                         ")
                                .Add("   AND  LOWER(c.ObjectStatus) <> 'deleted'                                                         ")
                                .Add("   AND  LOWER(d.ObjectStatus) <> 'deleted')                                                        ")
                                .Add("AND     e.PatientSer {2}                                                                           ")
                                .Add("AND     g.OncologistFlag  = 1                                                                      ")

                            End If

                            ' Added after the optional UNION leg, so this ORDER BY sorts the
                            ' combined result.
                            .Add("ORDER  BY a.PatientSer,TreatmentDate                                                                   ")

                            ' Unlike the CalculateCharges branch, the buffered start is passed as
                            ' a full DateTime, so the time of day is kept in @date. Example:
                            ' ExplicitPatientSers "1234" makes {2} read = '1234', and an empty
                            ' value makes it IS NOT NULL.
                            strSQL = String.Format(Join(.ToArray, vbNewLine),
                                                   pdteStart.AddMinutes(Settings.ChargePullBufferMinutes),
                                                   GetFullCPTList(),
                                                   CStrNull(IIf(patientSers <> "", String.Format("= '{0}'", Replace(patientSers, "'", "''")), "IS NOT NULL"), ""))

                        End If

                End Select

                ' This point is reached for every RVSystem value, including those without a case,
                ' which return an empty string.
                ShowSQL(strSQL)
                Return strSQL

            End With

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetSQL_VarisFamilyPatientsWithCharges")
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Builds the per-patient session query. The start is moved back five minutes, so a 10:00 start
    ''' searches from 09:55. The IMPAC and Aria_11 cases fill strSQL directly and leave lstSQL
    ''' empty. Only the Case Else fills lstSQL, which is formatted further down.
    ''' </summary>
    Public Function GetChargeCaptureSessionsString_VarisFamily(ByVal pPatSer As Long, ByVal pStartDate As DateTime, ByVal pEndDate As DateTime) As String
        Try
            Dim lstSQL As New List(Of String)
            Dim strSQL As String = ""

            With lstSQL
                'Determine Sessions to check for charge capture

                Select Case Settings.RVSystem
                    Case enumRVSystem.IMPAC
                        ' Skips any course whose CourseID contains QA. Each session is reduced to
                        ' its earliest field treatment time.
                        strSQL = String.Format("SELECT tfh.SessionSer, MIN(TreatmentDateTime) AS TreatDate FROM TreatmentFieldHstry tfh, Session s, Course c " & _
                                               "WHERE tfh.PatientSer={0} AND s.SessionSer = tfh.SessionSer AND c.CourseSer = s.CourseSer " & _
                                               "AND tfh.TreatmentDateTime > '{1}' AND tfh.TreatmentDateTime <= '{2}' " & _
                                               "AND c.CourseID NOT LIKE '%QA%' " & _
                                               "GROUP BY tfh.SessionSer " & vbNewLine & "ORDER BY TreatDate ", pPatSer, pStartDate.AddMinutes(-5), pEndDate)
                    ' A session is kept only when both its field treatment time and its history
                    ' time fall within the window.
                    Case enumRVSystem.Aria_11
                        'rather than display treatments which took place between start and end date, show treatments which were started between start and end date
                        strSQL = String.Format("SELECT s.SessionSer, MIN(t.TreatmentDateTime) AS TreatDate FROM Course c " & _
                                               "JOIN vv_TreatmentFieldHstry t ON t.CourseSer = c.CourseSer " & _
                                               "JOIN vv_Session s ON s.CourseSer = c.CourseSer " & _
                                               "WHERE c.PatientSer = {0} " & _
                                               "AND t.TreatmentDateTime > '{1}' AND t.TreatmentDateTime <= '{2}' " & _
                                               "AND s.HstryDateTime > '{1}' AND s.HstryDateTime <= '{2}' " & _
                                               "GROUP BY s.SessionSer " & vbNewLine & "ORDER BY TreatDate ", pPatSer, pStartDate.AddMinutes(-5), pEndDate)
                    ' Covers every RVSystem value except IMPAC and Aria_11. Both ends of the
                    ' window are inclusive. Rows are not grouped, so a session linked to several
                    ' scheduled activities appears once per activity.
                    Case Else
                        'based on supplementary stored procedure
                        .Add("SELECT   s.SessionSer,sa.ActualStartDate AS TreatDate,c.CourseSer ")
                        .Add("FROM     Course c ")
                        .Add("JOIN     Session s ON s.CourseSer=c.CourseSer ")
                        .Add("JOIN     ActivitySession asn ON asn.SessionSer=s.SessionSer ")
                        .Add("JOIN     ScheduledActivity sa ON sa.ScheduledActivitySer=asn.ScheduledActivitySer ")
                        .Add("WHERE    c.PatientSer={0} ")
                        .Add("AND      sa.ActualStartDate >= '{1}' ")
                        .Add("AND      sa.ActualStartDate <= '{2}' ")
                        .Add("ORDER BY TreatDate ")

                End Select


                ' The list is non-empty only after the Case Else branch, so the two direct queries
                ' above are not formatted twice.
                If .Count > 0 Then strSQL = String.Format(Join(.ToArray, vbNewLine), pPatSer, pStartDate.AddMinutes(-5), pEndDate)

                ShowSQL(strSQL)
                Return strSQL

            End With

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetChargeCaptureSessionString_VarisFamily")
            Return ""

        End Try
    End Function

#End Region

#Region "CheckForChargeFromSession"

    ''' <summary>
    ''' Counts delivered fields per fraction, energy and radiation type for the patient on
    ''' pTreatDate. It then picks one group to bill. With one distinct fraction, it takes the group
    ''' with the most fields and counts the groups as areas. Otherwise it takes the first row with
    ''' one area. Example: fraction 12 with 3 fields at 6 and 4 fields at 15 gives ports 4, energy
    ''' 15, areas 2, so the result is 77414.
    ''' </summary>
    Public Function CalculateAria11CPT(ByVal pPatSer As Long, ByVal pCourseSer As Long, ByVal pTreatDate As Date, ByVal pPat As clsPatient, ByVal pCourse As clsCourse) As String
        Try
            Dim strCPT As String = ""
            Dim lstSQL As New List(Of String)
            Dim strSQL As String = ""

            Dim intAreas As Integer = 0
            Dim intPorts As Integer = 0
            Dim intEnergy As Integer = 0
            Dim strRadType As String = ""


            lstSQL.Add("SELECT          COUNT(*) AS FldCount, e.Energy/1000 AS Energy, ")
            lstSQL.Add("                e.RadiationType, a.FractionNumber ")
            lstSQL.Add("FROM            vv_RadiationHstry a ")
            lstSQL.Add("LEFT OUTER JOIN ExternalFieldCommonHstry b ON a.RadiationHstrySer = b.RadiationHstrySer ")
            lstSQL.Add("LEFT OUTER JOIN ExternalFieldHstry       c ON a.RadiationHstrySer = c.RadiationHstrySer ")
            lstSQL.Add("LEFT OUTER JOIN ExternalFieldCommon      d ON a.RadiationSer=d.RadiationSer ")
            lstSQL.Add("LEFT OUTER JOIN EnergyMode               e ON d.EnergyModeSer=e.EnergyModeSer ")
            lstSQL.Add("WHERE      a.PatientSer = {0} ")
            lstSQL.Add("AND        a.TreatmentDeliveryType = 'TREATMENT' ")
            ' Grouping by the treatment end date lets the HAVING clause compare its year, month
            ' and day to the parts of pTreatDate. Those parts are passed as integers, so no date
            ' string is formatted.
            lstSQL.Add("GROUP BY   a.FractionNumber,e.Energy,e.RadiationType,CONVERT(Date,a.TreatmentEndTime) ")
            lstSQL.Add("HAVING    (YEAR(CONVERT(Date,TreatmentEndTime))  = {1}  ")
            lstSQL.Add("AND        MONTH(CONVERT(Date,TreatmentEndTime)) = {2}  ")
            lstSQL.Add("AND        DAY(CONVERT(Date,TreatmentEndTime))   = {3}) ")
            lstSQL.Add("ORDER BY   FractionNumber DESC ")

            strSQL = String.Format(Join(lstSQL.ToArray, vbNewLine), pPatSer, pTreatDate.Year, pTreatDate.Month, pTreatDate.Day)
            ShowSQL(strSQL)

            With lstSQL


                ' GetRVDT runs the query with the given Settings.
                Using dtPlanStats As DataTable = GetRVDT(strSQL, Settings)
                    If Not dtPlanStats Is Nothing Then
                        If dtPlanStats.Rows.Count > 0 Then
                            Dim dt As DataTable = Nothing
                            ' With exactly one row, dt stays Nothing and the Else branch further
                            ' down bills that row with one area.
                            If dtPlanStats.Rows.Count > 1 Then
                                'We need to find the largest fraction that is billable
                                dt = onco.GetDistinctValues(dtPlanStats, "FractionNumber")
                            End If

                            If Not dt Is Nothing Then

                                ' One distinct fraction number with several rows means several
                                ' energy or radiation type groups in the same fraction.
                                If dt.Rows.Count = 1 Then
                                    'THERE ONLY ISONE FX TODAY
                                    Dim intHighestCount As Integer = 0
                                    Dim drHighestFx As DataRow = Nothing

                                    For Each dr As DataRow In dtPlanStats.Rows

                                        ' The strict > keeps the first row on a tie. If every
                                        ' FldCount is 0, no row is picked and the "No row to
                                        ' evaluate" path is taken.
                                        If CIntNull(dr("FldCount")) > intHighestCount Then
                                            drHighestFx = dr
                                            intHighestCount = CIntNull(dr("FldCount"))
                                        End If

                                    Next

                                    If Not drHighestFx Is Nothing Then
                                        ' Areas here is the number of energy or radiation type
                                        ' groups delivered in this single fraction.
                                        intAreas = dtPlanStats.Rows.Count
                                        intPorts = CIntNull(drHighestFx("FldCount"))
                                        intEnergy = CIntNull(drHighestFx("Energy"))


                                        strRadType = CStrNull(drHighestFx("RadiationType"))

                                        strCPT = GetCalculatedCPTCode(intAreas, intPorts, intEnergy, strRadType)

                                    Else
                                        onco.GarnolioLog("No row to evaluate.")
                                    End If

                                ElseIf dt.Rows.Count > 1 Then
                                    'THERE ARE MULTIPLE FX TODAY. WE NEED TO SELECT THE BIGGEST FX TO BILL
                                    Dim drHighestFx As DataRow = dtPlanStats.Rows(0)
                                    ' The ORDER BY FractionNumber DESC makes row 0 belong to the
                                    ' highest fraction number. Which of that fraction's groups
                                    ' comes first is not fixed by the query.
                                    intAreas = 1
                                    intPorts = CIntNull(drHighestFx("FldCount"))
                                    intEnergy = CIntNull(drHighestFx("Energy"))
                                    strRadType = CStrNull(drHighestFx("RadiationType"))

                                    strCPT = GetCalculatedCPTCode(intAreas, intPorts, intEnergy, strRadType)

                                Else
                                    'dt.Rows.Count = 0.  We should have caught this above.
                                    onco.GarnolioLog("No fraction to evaluate.")

                                End If

                            Else
                                'No distinct FxNumber
                                Dim drHighestFx As DataRow = dtPlanStats.Rows(0)
                                ' This path is taken only when the query returned exactly one row.
                                intAreas = 1
                                intPorts = CIntNull(drHighestFx("FldCount"))
                                intEnergy = CIntNull(drHighestFx("Energy"))
                                strRadType = CStrNull(drHighestFx("RadiationType"))

                                strCPT = GetCalculatedCPTCode(intAreas, intPorts, intEnergy, strRadType)

                            End If

                        Else
                            onco.GarnolioLog("No treatment information found. [0]")

                        End If

                    Else
                        onco.GarnolioLog("No treatment information found. [Nothing]")

                    End If

                End Using

                ' The modality check runs even when no CPT was calculated, in which case it
                ' receives an empty code.
                strCPT = CheckCurrentModality_VarisFamily(pPat, strCPT, pCourse)

                Return strCPT

            End With


        Catch ex As Exception
            ' Errors are rethrown without logging, so the caller must handle them.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Five or more ports in a single area give 77418 whatever the energy. Otherwise the energy
    ''' bands cover every integer, so a code is always returned. Example: 6 ports and 2 areas at
    ''' energy 12 give 77414.
    ''' </summary>
    Private Function GetCalculatedCPTCode(ByVal pAreas As Integer, ByVal pPorts As Integer, ByVal pEnergy As Integer, ByVal pRadType As String) As String
        Try
            Dim strCPT As String = ""
            Dim blnSpecialCase As Boolean = False

            If pPorts >= 5 Then
                If pAreas = 1 Then
                    blnSpecialCase = True
                End If
            End If

            If blnSpecialCase Then
                strCPT = "77418"
            Else
                ' Below 6 gives 77401, 6 to 10 gives 77413, 11 to 19 gives 77414, and 20 or more
                ' gives 77416.
                If pEnergy < 6 Then
                    strCPT = "77401"
                ElseIf pEnergy >= 6 And pEnergy <= 10 Then
                    strCPT = "77413"
                ElseIf pEnergy > 10 And pEnergy <= 19 Then
                    strCPT = "77414"
                ElseIf pEnergy >= 20 Then
                    strCPT = "77416"
                End If
            End If

            Return strCPT

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the session-based CPT from port, energy and area counts and a technique string, each
    ''' read for pSessionSer. Compared with GetCalculatedCPTCode, it also returns 77418 when a
    ''' multi-area plan's technique contains "IMRT"; this match is case-sensitive. Example: 7 ports,
    ''' 2 areas, technique "IMRT" give 77418, while 4 ports at energy 18 give 77414.
    ''' </summary>
    Private Function CalculateCPTCode_VarisFamily(ByVal pPat As clsPatient, ByVal pCourse As clsCourse, ByVal pdteDate As Date, ByVal pSessionSer As Long) As String
        Try
            Dim intAreas As Integer = 0
            Dim intPorts As Integer = 0
            Dim intEnergy As Integer = 0
            Dim strTechnique As String = ""
            Dim strCPT As String = ""


            'STEP 1: DETERMINE technique
            Dim blnUseRadiationOncologyTables As Boolean = GarnolioReadINI_RV_Setting("ImpacUsesOCTables", False)
            Dim blnIsIMRTTx As Boolean = False

            intPorts = GetFieldCount(pSessionSer)
            intEnergy = GetEnergy(pSessionSer)
            intAreas = GetAreaCount(pSessionSer)
            strTechnique = CheckFldNormMethod(pSessionSer)

            'STEP 2: CALCULATE THE CPT CODE

            Call PrintCalculationParameters(intPorts, intAreas, intEnergy, strTechnique)

            ' The 77418 case needs at least five ports. Below that, neither the area count nor the
            ' technique matters.
            If intPorts >= 5 Then
                If intAreas = 1 Then
                    blnIsIMRTTx = True
                ElseIf strTechnique.Contains("IMRT") Then
                    blnIsIMRTTx = True
                End If
            End If

            If blnIsIMRTTx Then
                strCPT = "77418"
            Else

                ' The final Else also catches any energy of 20 or more. The bands match
                ' GetCalculatedCPTCode's.
                If intEnergy < 6 Then
                    strCPT = "77401"
                ElseIf intEnergy >= 6 AndAlso intEnergy < 11 Then
                    strCPT = "77413"
                ElseIf intEnergy >= 11 AndAlso intEnergy < 20 Then
                    strCPT = "77414"
                Else
                    strCPT = "77416"
                End If
            End If
            ' The calculated code always passes through the same modality check as
            ' CalculateAria11CPT.
            strCPT = CheckCurrentModality_VarisFamily(pPat, strCPT, pCourse)

            Return strCPT

        Catch ex As Exception
            ' The error is logged under the name CalculateCPTCode and then rethrown to the caller.
            LogError(ex, "modChargePull", "CalculateCPTCode")
            Throw

        End Try
    End Function

#End Region

#End Region

End Module
