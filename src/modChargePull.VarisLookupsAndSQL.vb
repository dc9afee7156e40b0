' Reads inpatient, cancellation and charge-capture data from the external system through GetRVDT
' and GetFieldValue_RV, and checks and writes local records through clsDataAccess.
' CheckAndMarkInpatient_VarisFamily uses IsInPatient_VarisFamily as its first gate, then resolves
' a hospital, updates the course's billing rows and adds an inpatient event with a location row.
' The two GetSQL functions build the queries that find patients with charges and then each
' patient's sessions in a window; Settings.RVSystem chooses the query form. CalculateAriaCPT
' derives a CPT from a day's field, energy and radiation-type rows. Most lookups log and return a
' fixed fallback when an exception occurs.
Option Explicit On

Imports System.Windows.Forms
Imports ADODB
Imports onco.business
Imports onco.presentation
Imports onco.data

Partial Module modChargePull

#Region " Varian Oncology Systems/Aria "

#Region " Miscellaneous "

    ''' <summary>
    ''' Returns False for a null or empty InPatientFlag, for any value CBoolNull cannot read as
    ''' true, and for any exception, so an unreadable flag counts as outpatient.
    ''' </summary>
    Private Function IsInPatient_VarisFamily(pPatSer As Long) As Boolean
        Try
            Dim lstrSQL As String = ""
            Dim lstrInPatientFlag As String = ""
            Dim lblnInpatient As Boolean = False

            ' pPatSer is a Long, so it is formatted straight into the SQL with no quoting.
            lstrSQL = String.Format("SELECT InPatientFlag FROM PatientActuals WHERE PatientSer = {0}", pPatSer)

            ' The flag comes back as a string first, so a null field becomes "" before CBoolNull
            ' turns it into a Boolean with False as the default.
            lstrInPatientFlag = clsSharedMethod.CStrNull(GetFieldValue_RV("InPatientFlag", lstrSQL, Settings, False), "")
            lblnInpatient = clsSharedMethod.CBoolNull(lstrInPatientFlag, False)

            Return lblnInpatient
        Catch ex As Exception
            LogError(ex, "modChargePull", "IsInPatient_VarisFamily", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The guards run in a fixed order, each ending with a log line or silently: not inpatient,
    ''' inpatient processing suspended, already marked on pSessiondate, or no hospitals configured.
    ''' Only then is a hospital ID resolved, billing rows possibly relabelled, an inpatient event
    ''' added, a location row linked to that event, and the inpatient charges possibly adjusted.
    ''' </summary>
    Private Sub CheckAndMarkInpatient_VarisFamily(pPatSer As Long, pPat As clsPatient, pSessiondate As Date, pCourse As clsCourse)
        Try
            ' Check if the patient is inpatient
            If Not IsInPatient_VarisFamily(pPatSer) Then
                Exit Sub
            Else
                ' The suspend setting is checked only after the patient is known to be inpatient,
                ' so outpatients never produce the suspension log line.
                If Settings.SuspendInpatient Then
                    clsSharedMethod.GarnolioLog("Inpatient Processing temporarily suspended in GARNOLIO.", "", "")
                    Exit Sub
                End If
            End If

            'Declare variables for inpatient location
            Dim llngInpatientHospitalID As Integer = 0
            ' The patient's InsCO value is used as the hospital name, and it is matched exactly
            ' against tblInpatientHospital.strName.
            Dim lstrInpatientLocation As String = pPat.PatientView.InsCO
            Dim lblnInpatientAtCenter As Boolean = False

            'Check if the inpatient flag has already been charged in ONCOCHART and is set for the same date as we are pulling for
            If pCourse.Procedures.GetTreatmentInpatient(pSessiondate) Then
                ' This check stops a second inpatient event and location row from being added when
                ' the pull runs more than once for the same date.
                clsSharedMethod.GarnolioLog("Inpatient already marked on " & pSessiondate.ToShortDateString, "", "")
                Exit Sub
            End If

            'If we haven't setup our inpatient locations in the oncodata table tblInpatienthospital, we should bail at this point.
            If clsMaintTables.tblInpatientHospital.Rows.Count = 0 Then
                ' With no rows in tblInpatientHospital the name and default lookups could never
                ' match, so processing stops here instead of falling through to the center
                ' fallback.
                clsSharedMethod.GarnolioLog("You have no inpatient hospitals saved. You must add at least one inpatient hospital before patients can be marked as inpatient.", "", "")
                Exit Sub
            End If

            'Look up the ONCOCHART hospital matching the patient's inpatient location
            llngInpatientHospitalID = clsSharedMethod.CIntNull(clsDataAccess.GetFieldValue("lngHospitalID", clsDataAccess.enumDatabaseRef.Main,
                                                             String.Format("SELECT lngHospitalID FROM tblInpatientHospital WHERE strName = '{0}'", Replace(lstrInpatientLocation, "'", "''"))), 0)
            'Check see if the hospital is a ONCOCHART hospital
            If llngInpatientHospitalID <= 0 Then 'Not a Oncochart hospital
                ' Fallback chain: match by name, then match the DefaultInpatientLocation setting
                ' against strID, then pCourse.CenterID. For example, with no name match and a
                ' default that matches no row, the ID becomes the course's center.
                clsSharedMethod.GarnolioLog(String.Format("No inpatient hospital found matching the name {0}. The patient will be marked inpatient at the current center for this course. This value can be changed manually in the ONCOCHART Billing Manager.", lstrInpatientLocation), "", "")
                'Check if we have a default inpatient location setup
                If Not Settings.DefaultInpatientLocation = "" Then
                    ' The default setting is matched against strID, not strName, so it must hold a
                    ' hospital's ID string.
                    llngInpatientHospitalID = clsSharedMethod.CIntNull(clsDataAccess.GetFieldValue("lngHospitalID", clsDataAccess.enumDatabaseRef.Main, String.Format("SELECT lngHospitalID FROM tblInpatientHospital WHERE strID = '{0}'", Replace(Settings.DefaultInpatientLocation, "'", "''"))), 0)
                    'If we have no default... or our default is invalid
                    If llngInpatientHospitalID <= 0 Then
                        'Try to insert the inpatient location at this center
                        llngInpatientHospitalID = pCourse.CenterID
                    End If
                Else
                    'No default inpatient location... 
                    'Try to insert the inpatient location at this center
                    llngInpatientHospitalID = pCourse.CenterID
                End If
            End If

            'All OK to add this inpatient event for this day.
            'We will call AddPatientEvent with event 29 which = Inpatient
            If llngInpatientHospitalID > 0 Then 'ONCOCHART Hospital
                ' When AssignInpatientLocation is off, the billing rows keep their existing
                ' hospital, but the event and location row are still added below.
                If Settings.AssignInpatientLocation Then
                    'Update the Billing Charges for the day, the ONCOCHART Inpatient location
                    Dim larrCharges() As DataRow = pCourse.Procedures.DataTable_BillingLog.Select("dteService = '" & pSessiondate & "'")
                    ' The filter compares dteService with pSessiondate converted to a string, so
                    ' only rows whose stored value matches that exact date and time are picked up.
                    If larrCharges.Length > 0 Then
                        clsSharedMethod.GarnolioLog("Assigning the inpatient location to billing charges on " & pSessiondate.ToShortDateString, "", "")
                        For Each drowCharges As DataRow In larrCharges
                            ' Every charge row for the day gets the same hospital ID, which is the
                            ' resolved hospital or the center fallback.
                            drowCharges.Item("lngHospitalID") = llngInpatientHospitalID
                        Next drowCharges
                        ' The changed rows stay in memory only until RecordChanges_BillingLog
                        ' persists them.
                        pCourse.Procedures.RecordChanges_BillingLog()
                    End If
                Else
                    clsSharedMethod.GarnolioLog("AssignInpatientLocation setting for this RV has not been set. Locations for billing charges will not be changed.", "", "")
                End If

                'Add the patient event
                Dim lstuPatientEventStructure As clsProcedures.strctPatientEventStructure = pCourse.Procedures.AddPatientEvent(pSessiondate,
                                                                       clsProcedures.eProcedureLookupID.InpatientCaseStart,
                                                                       "",
                                                                       1,
                                                                       0,
                                                                       clsProcedures.eCPTValidationLevel.NotValidated,
                                                                       False,
                                                                       0,
                                                                       0,
                                                                       pCourse.PhysicianID, True,
                                                                       "", "", "", -1, False, True,
                                                                       pCourse.CenterID, MyGlobals.UserID, "", False, Nothing, "",
                                                                       -1, -1, False, False, "", "", 0)
                'Add the inpatient location
                Dim ldrowInpatientLocation As DataRow = pCourse.Procedures.DataTable_InpatientLocation.NewRow
                ' The event must be added first because the location row stores its
                ' lngPatEventLogKey, which links the location to that event.
                With ldrowInpatientLocation
                    .Item("lngPatientID") = pPat.AutKey
                    .Item("dteInpatient") = pSessiondate
                    ' lblnInpatientAtCenter is never set to True in this method, so the resolved
                    ' hospital ID is what gets stored.
                    .Item("lngHospitalID") = If(lblnInpatientAtCenter, pCourse.CenterID, llngInpatientHospitalID)
                    .Item("lngPatientEventLogID") = lstuPatientEventStructure.lngPatEventLogKey
                End With
                ' The row is added to the in-memory table and then saved through
                ' RecordChanges_InpatientLocation; skipping the second call would leave it
                ' unsaved.
                With pCourse.Procedures
                    .DataTable_InpatientLocation.Rows.Add(ldrowInpatientLocation)
                    .RecordChanges_InpatientLocation()
                End With
                'Check if we need to remove inpatient charges for all disciplines except radiation oncology
                If pCourse.Procedures.Center_ForBilling.FacilityType <> clsCenter.eFacilityType.Inpatient _
                    AndAlso clsSharedMethod.CBoolNull(clsCenter.ReadCenterOption(pCourse.Procedures.Center_ForBilling.CenterID, "RemoveInpatientTechCharges"), False) Then
                    ' The adjustment runs only when the billing center is not itself an inpatient
                    ' facility and that center's RemoveInpatientTechCharges option reads as true,
                    ' with a null option counting as false.
                    pCourse.Procedures.AdjustInpatientBilling(pSessiondate, pCourse.Procedures.Center_ForBilling.CenterID)
                End If
            Else
                ' This is reached only when every step of the fallback chain gave 0 or less,
                ' including the course's CenterID.
                clsSharedMethod.GarnolioLog(String.Format("A location to mark this patient ({0}) as in-patient could not be found. The patient will not be marked as in-patient.", pPat.PrimaryID), "", "")
            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so a failure partway through can leave the
            ' billing changes saved without the event or location row.
            LogError(ex, "modChargePull", "InPatient_CheckAndMark_VarisFamily", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Probes for the AttendingOncologistSer column by selecting it. The TestingVarisFamily setting
    ''' forces True.
    ''' </summary>
    Private Function HasAttendingOncologistColumn() As Boolean
        Try
            ' Override on because the RV was changed without notice. 
            If Settings.TestingVarisFamily Then Return True

            ' Returns False when GetRVDT yields Nothing, and the Catch returns False when the
            ' query throws.
            Using lTable As DataTable = GetRVDT("SELECT AttendingOncologistSer FROM ActivityCapture", Settings, 0, 120, False)
                If lTable Is Nothing Then Return False
                If lTable.Rows.Count < 0 Then Return False
            End Using

            ' Reaching here means the select returned a table, which is taken to mean the column
            ' exists.
            Return True
        Catch ex As Exception
            LogError(ex, "modChargePull", "HasAttendingOncologistColumn", "", "")
            Return False
        End Try
    End Function

#End Region

#Region " Check for Cancelled Treatment "

    ''' <summary>
    ''' Returns True when the session's scheduled activity code is "cancelled", compared without
    ''' regard to case. Returns False when there is no row, and also whenever TestingVarisFamily is
    ''' set.
    ''' </summary>
    Private Function CheckCancelation_VarisFamily(ByVal pSessionSer As Long) As Boolean
        Try
            ' patch until they fix this in Training. 
            If Settings.TestingVarisFamily Then Return False

            ' The join links the session to its scheduled activity through ActivitySession. If
            ' several rows match, which code gets read depends on GetFieldValue_RV.
            Dim lstrSQL As String = String.Format("SELECT ScheduledActivityCode " & vbCrLf &
                                                  "FROM   ActivitySession Act, ScheduledActivity Sch " & vbCrLf &
                                                  "WHERE  Act.ScheduledActivitySer=Sch.ScheduledActivitySer " & vbCrLf &
                                                  "AND    Act.SessionSer = {0}", pSessionSer)
            ShowSQL(lstrSQL)

            Dim lstrScheduledActivityCode As String = clsSharedMethod.CStrNull(GetFieldValue_RV("ScheduledActivityCode", lstrSQL, Settings, False), "")

            If lstrScheduledActivityCode.ToLower = "cancelled" Then Return True

            Return False
        Catch ex As Exception
            LogError(ex, "modChargePull", "CheckCancelation_VarisFamily", "", "")
            ' An exception counts as cancelled, so a session that cannot be checked is treated as
            ' cancelled and not charged.
            Return True
        End Try
    End Function

#End Region

#Region " Get Center from RVID "

    ''' <summary>
    ''' Maps an external DepartmentSer to a local center by finding the tblCenterOption row whose
    ''' RVID key has that value. Returns 0 when no row matches or an exception occurs.
    ''' </summary>
    Private Function GetCenterID_VarisFamily(ByVal pDepartmentSer As Integer) As Integer
        Try
            ' Check to see if the RVID has been put in the table for this center. 
            Dim lstrSQL As String = String.Format("SELECT lngCenterID FROM tblCenterOption WHERE strKey = 'RVID' AND strValue = '{0}'", pDepartmentSer)
            ' The value is compared as text, so for example a DepartmentSer of 12 matches only a
            ' stored strValue of exactly "12".
            Dim lintCenterID As Integer = clsSharedMethod.CIntNull(clsDataAccess.GetFieldValue("lngCenterID", clsDataAccess.enumDatabaseRef.Main, lstrSQL), 0)

            Return lintCenterID
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetCenterAbbrFromVarisFamilyDeptID", "", "")
            Return 0
        End Try
    End Function

#End Region

#Region " Treatment Marked "

    ''' <summary>
    ''' Overload that matches on session and CPT alone by passing an empty UID, which leaves the UID
    ''' filter out.
    ''' </summary>
    Private Function TreatmentMarked_Varis(pSessionSer As Long, pCPT As String) As Boolean
        Return TreatmentMarked_Varis(pSessionSer, "", pCPT)
    End Function

    ''' <summary>
    ''' Builds the WHERE clause from whichever keys are present. CPT is always included, the session
    ''' only when it is above 0, and the UID only when it is not empty. For example, (0, "",
    ''' "77412") checks only strCPT = '77412'.
    ''' </summary>
    Private Function TreatmentMarked_Varis(pSessionSer As Long, pUID As String, pCPT As String) As Boolean
        Try
            Dim lobjFilters As New List(Of String)
            lobjFilters.Add("strCPT = '" & Replace(pCPT, "'", "''") & "'")
            If pSessionSer > 0 Then
                lobjFilters.Add("lngSessionSer = " & pSessionSer)
            End If
            If Not pUID = "" Then
                lobjFilters.Add("strUID = '" & Replace(pUID, "'", "''") & "'")
            End If
            Dim lstrSQL As String = String.Format(BuildSQL("SELECT lngSessionSer, strUID, strCPT ",
                                                           "FROM   tblVaris_Capture_CPT ",
                                                           "WHERE  {0}"), Join(lobjFilters.ToArray, " AND "))
            ' A non-empty result, meaning GetEOF is False, counts as already marked, and the
            ' method logs that so the caller can move on.
            Dim lblnTreatmentMarked As Boolean = clsDataAccess.GetEOF(clsDataAccess.enumDatabaseRef.Main, lstrSQL) = False
            If lblnTreatmentMarked Then
                clsSharedMethod.GarnolioLog(String.Format("The treatment [SessionSer:{0} UID:{1} CPT:{2}] has already been marked in ONCOCHART. Continuing to the next record.", pSessionSer, pUID, pCPT), "", "")
            End If
            Return lblnTreatmentMarked
        Catch ex As Exception
            LogError(ex, "modChargePull", "TreatmentMarked_V", "", "")
            ' Errors are reported as already marked, so a failed check skips the record and never
            ' duplicates it.
            Return True
        End Try
    End Function

#End Region

#Region " Sessions and CPTs (Varian ProcCodes) "

    ''' <summary>
    ''' Checks tblVaris_Capture_SessionCPT for the session and CPT pair. The T-SQL IF EXISTS always
    ''' returns exactly one row, 1 or 0, so GetFieldValue always has a value to read.
    ''' </summary>
    Private Function IsSessionSaved_VarisFamily(pSessionSer As Long, pCPT As String) As Boolean
        Try
            Dim lstrsql As String = ""
            lstrsql = String.Format("IF EXISTS(SELECT lngSessionSer " & vbCrLf &
                                    "          FROM   tblVaris_Capture_SessionCPT " & vbCrLf &
                                    "          WHERE  lngSessionSer={0} " & vbCrLf &
                                    "          AND    strCPT='{1}') " & vbCrLf &
                                    "BEGIN SELECT 1 AS blnIsSaved END " & vbCrLf &
                                    "ELSE " & vbCrLf &
                                    "BEGIN SELECT 0 AS blnIsSaved END ", pSessionSer, Replace(pCPT, "'", "''"))
            ' CBoolNull turns 1 into True and 0 into False, with False as the default for a null.
            Dim lblnIsSaved As Boolean = clsSharedMethod.CBoolNull(clsDataAccess.GetFieldValue("blnIsSaved", clsDataAccess.enumDatabaseRef.Main, lstrsql), False)
            Return lblnIsSaved
        Catch ex As Exception
            LogError(ex, "modChargePull", "IsSessionSaved_VarisFamily", "", "")
            ' As with TreatmentMarked_Varis, an error reports the pair as already saved, so it is
            ' skipped and not inserted twice.
            Return True
        End Try
    End Function

#End Region


#Region " SQL Statements "
    ''' <summary>
    ''' Returns the query that lists completed charge activities since pdteStart. Only the first
    ''' Case uses pdteEnd, and any RVSystem not listed here returns "".
    ''' </summary>
    Public Function GetSQL_VarisFamilyPatientsWithCharges(pdteStart As Date, pdteEnd As Date) As String
        Try
            Dim lstrSQL As String = ""

            Select Case Settings.RVSystem
                Case clsDataAccess.enumDatabaseRef.Varian_TempTest
                    lstrSQL = BuildSQL("SELECT DISTINCT tf.PatientSer,p.PatientId,GetDate() as PullDate,s.CourseSer",
                                                "FROM   TreatmentFieldHstry tf, Session s, Patient p",
                                                "WHERE  tf.SessionSer=s.SessionSer",
                                                "AND    p.PatientSer=tf.PatientSer",
                                                "AND    CONVERT(DateTime,TreatmentDateTime) > '{0}'",
                                                "AND    CONVERT(DateTime,TreatmentDateTime) <= '{1}'"
                                               )
                    ' The dates are formatted into the SQL by String.Format, so their text follows
                    ' the current culture's default DateTime format.
                    lstrSQL = String.Format(lstrSQL, pdteStart, pdteEnd)
                Case clsDataAccess.enumDatabaseRef.Varian_DRAVODEX_AZ, clsDataAccess.enumDatabaseRef.Varian_DRAVODEX,
                     clsDataAccess.enumDatabaseRef.Varian_DRAVODEX_E
                    ' CalculateCharges chooses the query form. The first form returns activities
                    ' with no procedure code, and the second returns one row for each procedure
                    ' code attached to an activity instance.
                    If Settings.CalculateCharges Then
                        Dim lsbSQL As New System.Text.StringBuilder
                        With lsbSQL
                            ' strCPT is selected as NULL, so the column exists in the result but
                            ' is empty, and a CPT has to be derived elsewhere.
                            .AppendLine("SELECT a.ActivityCode, NULL strCPT, s.SessionSer, ac.CourseSer, sa.ActivityInstanceSer, ac.ActivityCaptureSer,") 'NULL AS strCPT in this case
                            .AppendLine("    sa.PatientSer, sa.ActualStartDate TreatmentDate, ai.DepartmentSer, ac.AttendingOncologistSer, p.PatientId,")
                            .AppendLine("    d.DoctorId, sa.UID")
                            .AppendLine("FROM ScheduledActivity sa")
                            .AppendLine("JOIN ActivityInstance ai ON sa.ActivityInstanceSer = ai.ActivityInstanceSer")
                            .AppendLine("JOIN Activity a ON a.ActivitySer = ai.ActivitySer")
                            .AppendLine("JOIN Patient p ON sa.PatientSer = p.PatientSer ")
                            .AppendLine("LEFT JOIN ActivitySession asn ON sa.ScheduledActivitySer = asn.ScheduledActivitySer")
                            .AppendLine("LEFT JOIN [Session] s ON asn.SessionSer = s.SessionSer")
                            .AppendLine("LEFT JOIN ActivityCapture ac ON ai.ActivityInstanceSer = ac.ActivityInstanceSer")
                            .AppendLine("LEFT JOIN Doctor d ON ac.AttendingOncologistSer = d.ResourceSer ")
                            ' The buffer minutes are added to pdteStart, so a negative setting
                            ' moves the window's start earlier. For example, -30 turns a 08:00
                            ' start into 07:30. A row also qualifies when only its history time is
                            ' past this point.
                            .AppendFormat("WHERE  (sa.ActualStartDate >= '{0}' OR ai.HstryDateTime >= '{0}')", pdteStart.AddMinutes(Settings.ChargePullBufferMinutes))
                            .AppendLine()
                            If Settings.ChargesAriaUseOncologistFlag Then
                                .AppendLine("AND    d.OncologistFlag = 1")
                            End If
                            .AppendLine("AND sa.ObjectStatus = 'Active'")
                            If Settings.ChargesAriaActivityCodeFilter.Count > 0 Then
                                ' The filter values are joined with commas as they are, so each
                                ' entry must already be a valid SQL literal, such as a quoted
                                ' code.
                                .AppendLine("AND a.ActivityCode IN (" & Join(Settings.ChargesAriaActivityCodeFilter.ToArray, ",") & ")")
                            End If
                            ' Only these three completion codes count as chargeable. Any other
                            ' status is left out before the cancellation check ever runs.
                            .AppendLine("AND (sa.ScheduledActivityCode = 'Completed' OR sa.ScheduledActivityCode = 'Manually Completed' OR sa.ScheduledActivityCode = 'Pt. CompltFinish')")
                            If Not Settings.AllowNULLStartDate Then
                                .AppendLine("AND sa.ActualStartDate IS NOT NULL")
                            End If
                            If Not Settings.VarianDeptID = "" Then
                                ' The filter is added only when VarianDeptID is set, but the value
                                ' inserted is read from the INI through GarnolioReadINI_RV.
                                .AppendLine("AND ai.DepartmentSer = " & GarnolioReadINI_RV("VarianDeptID", "", 0))
                            End If
                            .AppendLine("ORDER  BY sa.PatientSer, sa.ActualStartDate")
                            lstrSQL = .ToString
                        End With
                    Else
                        ' Varian ProcCodes
                        Dim lsbSQL As New System.Text.StringBuilder
                        With lsbSQL
                            ' ChargeCapture_UseLeft5 trims the procedure code to its first five
                            ' characters. The same choice is repeated in the IN filter below so
                            ' that the selected code and the filtered code match.
                            .AppendLine("Select a.ActivityCode, " & If(Settings.ChargeCapture_UseLeft5, "LEFT(pc.ProcedureCode, 5)", "pc.ProcedureCode") & " strCPT, s.SessionSer, ac.CourseSer, sa.ActivityInstanceSer, ac.ActivityCaptureSer,")
                            .AppendLine("    sa.PatientSer, aipc.FromDateOfService TreatmentDate, ai.DepartmentSer, ac.AttendingOncologistSer, p.PatientId,")
                            .AppendLine("    d.DoctorId, sa.UID, ag.ActivityCategoryCode")
                            .AppendLine("FROM ScheduledActivity sa")
                            .AppendLine("JOIN ActivityInstance ai On sa.ActivityInstanceSer = ai.ActivityInstanceSer")
                            .AppendLine("JOIN Activity a On a.ActivitySer = ai.ActivitySer")
                            .AppendLine("JOIN ActInstProcCode aipc On sa.ActivityInstanceSer = aipc.ActivityInstanceSer")
                            .AppendLine("JOIN Patient p On sa.PatientSer = p.PatientSer ")
                            .AppendLine("LEFT JOIN ActivityCategory ag On a.ActivityCategorySer = ag.ActivityCategorySer")
                            .AppendLine("LEFT JOIN ProcedureCode pc On aipc.ProcedureCodeSer = pc.ProcedureCodeSer")
                            .AppendLine("LEFT JOIN ActivitySession asn On sa.ScheduledActivitySer = asn.ScheduledActivitySer")
                            .AppendLine("LEFT JOIN [Session] s On asn.SessionSer = s.SessionSer")
                            .AppendLine("LEFT JOIN ActivityCapture ac On ai.ActivityInstanceSer = ac.ActivityInstanceSer")
                            .AppendLine("LEFT JOIN Doctor d On ac.AttendingOncologistSer = d.ResourceSer ")
                            'check our start date, filter out anything further than 30 days from the start date
                            .AppendFormat("WHERE (sa.ActualStartDate >= '{0}' OR ai.HstryDateTime >= '{0}' OR aipc.HstryDateTime >= '{0}')", pdteStart.AddMinutes(Settings.ChargePullBufferMinutes))
                            .AppendLine()
                            ' The date of service must fall no earlier than midnight 30 days
                            ' before pdteStart. For example, a start on day 40 at 14:00 gives a
                            ' floor of day 10 at 00:00.
                            .AppendFormat("AND aipc.FromDateOfService >='{0}'", pdteStart.AddDays(-30).Date)
                            .AppendLine()
                            If Not Settings.ExplicitPatientSers = "" Then ' Used when exclupat = 0 in the ini 
                                ' ExplicitPatientSers is placed in quotes as a single value, so it
                                ' matches one PatientSer only and not a list.
                                .AppendFormat("AND sa.PatientSer = '{0}'", Replace(Settings.ExplicitPatientSers, "'", "''"))
                                .AppendLine()
                            End If
                            .AppendLine("AND (sa.ScheduledActivityCode = 'Completed' OR sa.ScheduledActivityCode = 'Manually Completed' OR sa.ScheduledActivityCode = 'Pt. CompltFinish')")
                            .AppendLine("AND sa.ObjectStatus = 'Active'")
                            .AppendLine("AND aipc.ObjectStatus = 'Active'")
                            ' GetFullCPTList must return a non-empty, comma-separated list of SQL
                            ' literals, because an empty list would leave IN () invalid.
                            .AppendFormat("AND " & If(Settings.ChargeCapture_UseLeft5, "LEFT(pc.ProcedureCode, 5)", "pc.ProcedureCode") & " IN ({0})", GetFullCPTList)
                            .AppendLine()
                            clsSharedMethod.GarnolioLog("ChargesAriaUseOncologistFlag = " & Settings.ChargesAriaUseOncologistFlag.ToString, "", "")
                            ' Changing to use Oncologist flag instead of last treatment 7/16/12
                            If Settings.ChargesAriaUseOncologistFlag Then
                                .AppendLine("AND d.OncologistFlag = 1")
                            End If
                            If Not Settings.AllowNULLStartDate Then
                                .AppendLine("AND sa.ActualStartDate IS NOT NULL")
                            End If
                            If Not Settings.VarianDeptID = "" Then
                                .AppendLine("AND ai.DepartmentSer = " & GarnolioReadINI_RV("VarianDeptID", "", 0))
                            End If
                            .AppendLine("ORDER BY sa.PatientSer, sa.ActualStartDate")
                            lstrSQL = .ToString
                        End With
                    End If
            End Select
            ' The SQL is shown before it is returned, including "" when no Case matched.
            ShowSQL(lstrSQL)
            Return lstrSQL
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetSQL_VarisFamilyPatientsWithCharges", "", "")
            ' An error returns "", the same value the caller gets when RVSystem matches no Case.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the query that lists one patient's sessions between pStartDate minus five minutes
    ''' and pEndDate. For example, a start of 08:00 searches from 07:55. The first two Cases build
    ''' the finished string directly, and the Case Else adds placeholder lines that are filled in
    ''' afterwards.
    ''' </summary>
    Public Function GetChargeCaptureSessionsString_VarisFamily(pPatSer As Long, pStartDate As Date, pEndDate As Date) As String
        Try
            Dim lobjSQL As New List(Of String)
            Dim lstrSQL As String = ""
            With lobjSQL
                Select Case Settings.RVSystem ' added 8/11/2017 because when they changed over to Citrix they changed the server table
                    Case clsDataAccess.enumDatabaseRef.Varian_TempTest
                        ' Sessions whose course ID contains QA are left out, and each session
                        ' takes its earliest field treatment time as its date.
                        lstrSQL = String.Format("SELECT tfh.SessionSer, MIN(TreatmentDateTime) AS TreatDate FROM TreatmentFieldHstry tfh, Session s, Course c WHERE tfh.PatientSer={0} AND s.SessionSer = tfh.SessionSer AND c.CourseSer = s.CourseSer AND tfh.TreatmentDateTime > '{1}' AND tfh.TreatmentDateTime <= '{2}' AND c.CourseID NOT LIKE '%QA%' GROUP BY tfh.SessionSer " & vbCrLf &
                                                "ORDER BY TreatDate ", pPatSer, pStartDate.AddMinutes(-5), pEndDate)
                    Case clsDataAccess.enumDatabaseRef.Varian_DRAVODEX
                        ' A session qualifies only when both its treatment time and its own
                        ' history time fall inside the window; its date is its own earliest
                        ' treatment time.
                        lstrSQL = String.Format("SELECT s.SessionSer, MIN(t.TreatmentDateTime) AS TreatDate FROM Course c JOIN vv_TreatmentFieldHstry t ON t.CourseSer = c.CourseSer JOIN vv_Session s ON s.CourseSer = c.CourseSer AND s.SessionSer = t.SessionSer WHERE c.PatientSer = {0} AND t.TreatmentDateTime > '{1}' AND t.TreatmentDateTime <= '{2}' AND s.HstryDateTime > '{1}' AND s.HstryDateTime <= '{2}' GROUP BY s.SessionSer " & vbCrLf &
                                                "ORDER BY TreatDate ", pPatSer, pStartDate.AddMinutes(-5), pEndDate)
                    ' Varian_DRAVODEX_AZ and Varian_DRAVODEX_E land here, unlike in
                    ' GetSQL_VarisFamilyPatientsWithCharges where they share a query with
                    ' Varian_DRAVODEX. This branch keeps the start inclusive (>=), while the two
                    ' above exclude it (>).
                    Case Else
                        ' These lines keep {0} to {2} placeholders until the Join and
                        ' String.Format below. This branch returns each scheduled activity's
                        ' start, so one session can appear more than once.
                        .Add("SELECT   s.SessionSer,sa.ActualStartDate AS TreatDate ")
                        .Add("FROM     Course c ")
                        .Add("JOIN     Session s ON s.CourseSer=c.CourseSer ")
                        .Add("JOIN     ActivitySession asn ON asn.SessionSer=s.SessionSer ")
                        .Add("JOIN     ScheduledActivity sa ON sa.ScheduledActivitySer=asn.ScheduledActivitySer ")
                        .Add("WHERE    c.PatientSer={0} ")
                        .Add("AND      sa.ActualStartDate >= '{1}' ")
                        .Add("AND      sa.ActualStartDate <= '{2}' ")
                        .Add("ORDER BY TreatDate ")
                End Select
                If .Count > 0 Then
                    ' Only the Case Else fills the list, so for the other two Cases this block is
                    ' skipped and their finished SQL is kept.
                    lstrSQL = String.Format(Join(lobjSQL.ToArray, ControlChars.NewLine), pPatSer, pStartDate.AddMinutes(-5), pEndDate)
                End If
            End With
            ShowSQL(lstrSQL)
            Return lstrSQL
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetChargeCaptureSessionString_VarisFamily", "", "")
            Return ""
        End Try
    End Function

    'Contains the logic for creating a digit for the CPT code based on the Modality (either electrons, photons, protons or something else), the number of field and the energy
    Private Function CalculateAriaCPT(pPatSer As Integer, pTreatDate As Date, pPat As clsPatient, pCourse As clsCourse) As String
        ' The CPT from the day's treatment rows starts empty and stays empty when no rows are
        ' found; it then always goes through GetCPTFromONCOCHARTModality before it is returned.
        Dim lstrCPT As String = "" 'The final Aria CPT to return

        'Declare our datatable and row obejcts so we can destroy them when done
        Dim ldtFieldEnergy As DataTable = Nothing
        Dim ldrowFieldEnergy As DataRow = Nothing
        Dim lintCurrentFieldCount As Integer
        Try
            'Gets the treatment information
            Dim lstrsql As String = String.Format(BuildSQL("SELECT COUNT(t.PatientSer) FieldCount, e.Energy / 1000 AS Energy,",
                                                          "    t.RadiationType, t.FractionNumber",
                                                          "FROM vv_syTFHFull t",
                                                          "JOIN Field f ON f.RadiationSer = t.RadiationSer",
                                                          "JOIN EnergyMode e ON f.EnergyModeSer = e.EnergyModeSer",
                                                          "WHERE PatientSer = {0}",
                                                          "AND TreatmentDeliveryType = 'TREATMENT'",
                                                          "GROUP BY t.RadiationType, t.FractionNumber, e.Energy, CONVERT(VARCHAR(10), t.TreatmentDateTime, 101)",
                                                          "HAVING CONVERT(VARCHAR(10), t.TreatmentDateTime, 101) = '{1}'",
                                                          "ORDER BY   FractionNumber DESC"),
                                                   pPatSer,
                                                   pTreatDate.ToString("MM/dd/yyyy"))
            ' The query groups the patient's treatment rows for pTreatDate by radiation type,
            ' fraction number and energy. Each row carries the field count for its group, and the
            ' highest fractions come first.
            ShowSQL(lstrsql)
            ldtFieldEnergy = GetRVDT(lstrsql, Settings, 0, 120, False)

            If ldtFieldEnergy Is Nothing OrElse ldtFieldEnergy.Rows.Count = 0 Then
                clsSharedMethod.GarnolioLog("No treatment information found.", "", "")
            Else
                ' With one row there is nothing to choose, so that row and its field count are
                ' used directly.
                If ldtFieldEnergy.Rows.Count = 1 Then
                    ldrowFieldEnergy = ldtFieldEnergy.Rows(0)
                    lintCurrentFieldCount = clsSharedMethod.CIntNull(ldrowFieldEnergy.Item("FieldCount"), 0)
                Else
                    'Get the fractions
                    Using ldtFractions As DataTable = clsSharedMethod.GetDistinctValues(ldtFieldEnergy, "FractionNumber")
                        'If we only have one fraction
                        If ldtFractions.Rows.Count = 1 Then
                            ' With a single fraction the first row is taken as it stands, with its field count.
                            ldrowFieldEnergy = ldtFieldEnergy.Rows(0) 'We only have one row so might as well take it
                            lintCurrentFieldCount = clsSharedMethod.CIntNull(ldrowFieldEnergy.Item("FieldCount"), 0)
                        Else
                            'There was more than one fraction on the same day so find one with the most fields
                            For Each ldrowEnergy As DataRow In ldtFieldEnergy.Rows
                                ' With several fractions, the row with the most fields wins. The
                                ' test is strictly greater, so on a tie the first row, which has
                                ' the highest fraction number, is kept. For example, counts 3, 5,
                                ' 5 pick the first 5.
                                If clsSharedMethod.CIntNull(ldrowEnergy.Item("FieldCount"), 0) > lintCurrentFieldCount Then
                                    ldrowFieldEnergy = ldrowEnergy
                                    lintCurrentFieldCount = clsSharedMethod.CIntNull(ldrowFieldEnergy.Item("FieldCount"), 0)
                                End If
                            Next
                        End If
                    End Using
                End If

                'Calculate or logic for the CPT
                If Not ldrowFieldEnergy Is Nothing Then
                    ' The first argument is the number of grouped rows for the day, not the chosen
                    ' fraction's field count, which goes in as the second argument.
                    lstrCPT = GetCalculatedCPTCode(ldtFieldEnergy.Rows.Count,
                                       lintCurrentFieldCount,
                                       clsSharedMethod.CIntNull(ldrowFieldEnergy.Item("Energy"), 0),
                                       clsSharedMethod.CStrNull(ldrowFieldEnergy.Item("RadiationType"), "")
                                         )
                Else
                    clsSharedMethod.GarnolioLog("No treatment information found. [Nothing]", "", "")
                End If
            End If

            ' This call runs even when no rows were found, so it receives an empty CPT in that
            ' case.
            lstrCPT = GetCPTFromONCOCHARTModality(pPat, lstrCPT, pCourse)
        Catch ex As Exception
            ' Unlike the other functions here, exceptions go back to the caller, after the Finally
            ' block has disposed the table.
            Throw
        Finally
            'Destroy the object as we are now coming to the end of the loop
            If Not ldtFieldEnergy Is Nothing Then
                ' The table is disposed on every path, including when the Catch rethrows.
                ldtFieldEnergy.Dispose()
                ldtFieldEnergy = Nothing
            End If
        End Try

        Return lstrCPT
    End Function

    ''' <summary>
    ''' Returns the lngFormID of a tblNarr_Plan row for the patient and stage, with narrative type
    ''' 2, whose service date is on or before pdteDate. Exceptions are not caught here.
    ''' </summary>
    Public Function CheckIMRTDosimetry(pintPatientID As Integer, pintStageID As Integer, pdteDate As Date) As Integer
        Dim lstrsql As String = String.Format("SELECT lngFormID FROM tblNarr_Plan WHERE lngPatientID = {0} AND lngStageID = {1} AND lngNarrTypeID = {2} AND dteService <= '{3}'", _
                                           pintPatientID, _
                                           pintStageID, _
                                           2, _
                                           pdteDate.ToShortDateString)

        ' The value is read as an Integer, and what comes back when no row matches depends on
        ' GetFieldValue(Of Integer).
        Dim lintFormID As Integer = clsDataAccess.GetFieldValue(Of Integer)("lngFormID", clsDataAccess.enumDatabaseRef.Main, lstrsql)

        Return lintFormID
    End Function

#End Region

#End Region

End Module
