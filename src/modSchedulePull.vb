' Copies appointments from the external RV scheduling database into the local OC schedule.
' PullSchedule chooses the VarisFamily or ImpacFamily branch from Settings.RVFamily, and refreshes
' cached patients afterwards whatever the outcome. Each branch reads the resources flagged for
' pulling in tblResource, or one INI-mapped resource when none are flagged, and builds a SQL query
' per resource that starts at the last capture date. It maps each RV patient key to a local
' patient ID, then updates, creates or cancels appointments through clsScheduleManager. Loops over
' RV rows check the background worker for a cancellation request, and the capture date is only
' written back at the end of a run that is not cancelled. The helper functions further down build
' the SQL text and translate keys between the two databases, and their callers treat a 0 key as no
' match.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Imports System.Data.SqlClient.SqlDataAdapter
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.data.clsDataAccess
Imports onco.presentation
Imports System.Data.Common
Imports GARNOLIO.GarnoLio

Module modSchedulePull

    Private dctResourceRV As Dictionary(Of Long, String)
    ''' <summary>
    ''' Compared with the Status column in the ImpacFamily row loop. A row whose Status equals this
    ''' text is handled in the same way as a row whose Status is 'CANCELLED'.
    ''' </summary>
    Private Const CANCELEDAPPTIDENTIFIER As String = "8192"
    Private m_testing As Boolean = False
    ''' <summary>
    ''' Names the two RV tables that tie a resource to a scheduled activity. The VarisFamily cancel
    ''' pass runs one cancel query per table for each resource. GetVarisFamily_ScheduleCancelPullSQL
    ''' recognises exactly these two names, compared in lower case, so a renamed entry would produce
    ''' no table-specific query. A new list is built on every read.
    ''' </summary>
    Private ReadOnly Property VarisFamilyScheduleTables As List(Of String)
        Get
            Dim lstTables As New List(Of String)
            'Assume check of patient location table
            lstTables.AddRange(New String() {"PatientLocation", "Attendee"})
            Return lstTables
        End Get
    End Property
    ''' <summary>
    ''' Entry point for one schedule pull. The branch methods do the work, and this method only
    ''' dispatches and guarantees the patient refresh.
    ''' </summary>
    Public Sub PullSchedule()
        Try
            GarnolioLog(String.Format("Begin Pulling Schedules", ""), "", "")
            ' Only the two known families are handled. Any other Settings.RVFamily value pulls
            ' nothing, but the Finally block below still runs.
            Select Case Settings.RVFamily
                Case clsSettings.eRVFamily.ImpacFamily
                    PullScheduleFromImpacFamily()
                Case clsSettings.eRVFamily.VarisFamily
                    PullScheduleFromVarisFamily()
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Runs whether the branch finished, stopped on a cancellation request or threw, so
            ' cached patient objects are reloaded even after a partial pull.
            ' PullScheduleFromVarisFamily logs its own exceptions without rethrowing them, so in
            ' practice only ImpacFamily errors reach the rethrow above and the caller.
            clsPatient.RefreshAll(True)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the RV schedulable activities to resource procedures.
    ''' </summary>
    ''' <remarks>This routine will insert procesures that have not been previously mapped.</remarks>
    Private Sub MapScheduleResources_Varis()

        ' Adds missing rows to tblGarnoLio_ProcedureMapping for one RV activity and one
        ' procedure. Each row is keyed on the triple (procedure ID, ActivitySer, RVUID), so
        ' running this again inserts nothing new.
        Dim updateSQL As String
        Dim selectSQL As String
        Dim dt As DataTable

        ' PullScheduleFromVarisFamily checks the same flag before calling. Outside overlap mode no
        ' activity is mapped and no procedure is created.
        If Not Settings.RVOverlap Then Return

        'Map the resources
        Try
            GarnolioLog("Mapping resource procedures...", "", "")

            ' Template for one mapping row: {0} is the local procedure ID, {1} the RV ActivitySer
            ' and {2} Settings.RVUID. It is filled both for procedures matched by description and
            ' for procedures created further down.
            updateSQL = "INSERT INTO tblGarnoLio_ProcedureMapping (lngOncoChartID, lngOriginalID, lngRVID) VALUES ({0}, {1}, {2})"
            ' Reads active schedulable activities from the RV Activity table, ordered by code. The
            ' ActivityCode text is what gets matched against tblResource_Procedure.strDescription.
            selectSQL = "SELECT ActivitySer,ActivityCode,ActivityRevCount FROM Activity WHERE ActivityType = 'SchedulableActivity' AND ActivitySer >= 220 AND ObjectStatus = 'Active' ORDER BY ActivityCode"

            Select Case Settings.RVFamily
                Case clsSettings.eRVFamily.VarisFamily

                    'Pull the resources. They should give us the disciplines and modalities
                    'along with other important record information
                    ShowSQL(selectSQL)
                    ' Runs against the RV database through GetRVDT, not against the local
                    ' database.
                    dt = GetRVDT(selectSQL, Settings, 0, 120, False)
                    For Each dr As DataRow In dt.Rows
                        Dim lngActivitySer As Integer = CIntNull(dr("ActivitySer"), 0)
                        ' Searches the in-memory procedure table for an exact description match.
                        ' The code passes through Clean because it is embedded inside a
                        ' single-quoted DataTable.Select filter. When several procedures share a
                        ' description, FirstOrDefault uses the first one.
                        Dim dr_Procedure As DataRow = clsMaintTables.tblResource_Procedure.Select("strDescription = '" & Clean(CStrNull(dr("ActivityCode"), "")) & "'").FirstOrDefault
                        Dim lngProcedureID As Integer
                        Dim dr_Mapping As DataRow
                        Dim strSQL_Map As String

                        'If dr_Procedure is nothing, add the data
                        If dr_Procedure IsNot Nothing Then
                            lngProcedureID = CIntNull(dr_Procedure("lngProcedureID"), 0)
                            ' Checks for the exact triple before inserting, so running the pull
                            ' again does not add duplicate mapping rows.
                            dr_Mapping = GetDR(enumDatabaseRef.OncoChart, String.Format("SELECT * FROM tblGarnoLio_ProcedureMapping WHERE lngOncoChartID = {0} AND lngOriginalID = {1} AND lngRVID = {2}", lngProcedureID, lngActivitySer, Settings.RVUID), True)

                            If dr_Mapping Is Nothing Then
                                strSQL_Map = String.Format(updateSQL, lngProcedureID, lngActivitySer, Settings.RVUID)
                                ShowSQL(strSQL_Map)
                                'Insert the record into the mapping table
                                SQLExecCmd(enumDatabaseRef.OncoChart, strSQL_Map, SQLExecutionType.NonQuery, -1, True, False)
                            End If

                            ' Sets lngActivityID_VARIS on the cached procedure row to the row's
                            ' own procedure ID. The change stays in memory until
                            ' tblResource_Procedure_RecordChanges runs after the loop.
                            ' GetProcedureCodeFromActivitySer depends on this: in overlap mode it
                            ' turns an ActivitySer into this procedure ID and then searches
                            ' lngActivityID_VARIS for that same value.
                            If CIntNull(dr_Procedure("lngActivityID_VARIS"), 0) <> lngProcedureID Then
                                'fix the value for the activity id
                                dr_Procedure("lngActivityID_VARIS") = lngProcedureID
                            End If
                        ElseIf Settings.CreateOncochartResourceProcedures Then

                            'Add the record to the procedure table
                            Dim insertSQL As String = "INSERT INTO tblResource_Procedure (strDescription, lngDefaultForeColor, lngDefaultBackColor) VALUES ('{0}', 0, 16777215) SELECT SCOPE_IDENTITY() lngProcedureID"
                            ' The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so the new
                            ' identity comes back as column lngProcedureID. The code is cut to 255
                            ' characters before it is embedded.
                            Dim strSQL_Insert As String = String.Format(insertSQL, Clean(LimitString(CStrNull(dr("ActivityCode"), ""), 255, False)))
                            Dim procedureID As Integer

                            ShowSQL(strSQL_Insert)
                            procedureID = GetFieldValue(Of Integer)("lngProcedureID", enumDatabaseRef.OncoChart, strSQL_Insert)
                            ' A value of 0 or less means no identity came back, so no mapping row
                            ' and no flag update are written.
                            If procedureID > 0 Then
                                strSQL_Map = String.Format(updateSQL, procedureID, lngActivitySer, Settings.RVUID)
                                ShowSQL(strSQL_Map)
                                'Insert the record into the mapping table
                                SQLExecCmd(enumDatabaseRef.OncoChart, strSQL_Map, SQLExecutionType.NonQuery, -1, True, False)

                                'Make sure the resource is flagged as a resource procedure
                                SQLExecCmd(enumDatabaseRef.OncoChart, String.Format("UPDATE tblResource_Procedure SET lngActivityID_VARIS = {0} WHERE lngProcedureID = {0}", procedureID), SQLExecutionType.NonQuery, -1, True, False)

                                'Get the most recent data
                                clsMaintTables.tblResource_Procedure_RecordChanges()
                                ' The cached table is saved and reloaded inside the loop so that
                                ' the next activity's DataTable.Select can see the new procedure.
                                ' Because the activities are ordered by code, a later activity
                                ' with the same code then maps to this procedure instead of
                                ' inserting another one.
                                clsMaintTables.tblResource_Procedure_Refresh()

                            End If
                        End If

                    Next

                ' Any family other than VarisFamily leaves before the final save and refresh.
                Case Else
                    Return

            End Select


            'Update the procedures
            GarnolioLog("Saving resource procedure changes...", "", "")
            ' Writes the lngActivityID_VARIS edits made on matched cached rows, then reloads the
            ' table so later procedure lookups see them.
            clsMaintTables.tblResource_Procedure_RecordChanges()
            clsMaintTables.tblResource_Procedure_Refresh()

        Catch ex As Exception
            Throw
        End Try
    End Sub

#Region "VARIS FAMILY"
    ''' <summary>
    ''' Runs the VarisFamily pull in three passes. First it queries each resource and merges the
    ''' rows into dctSchedule, keyed by ScheduledActivitySer. Then it saves each merged schedule
    ''' through ProcessScheduleVarisFamily. Last it runs the cancel queries recorded in lstCancels.
    ''' Calendar messages gathered by RecordChanges are sent from the outer Finally block, so they
    ''' go out even after a cancellation request or an error.
    ''' </summary>
    Private Sub PullScheduleFromVarisFamily()

        ' Receives an appointment and data row pair from each RecordChanges call in this run. The
        ' Finally block sends them all as a single table message.
        Dim lstSchedule_Messages As New List(Of KeyValuePair(Of clsScheduleManager.clsAppointment, DataRow))
        Dim blnAllowHistoric As Boolean
        Dim dteLastRunDate As Date
        Dim dteNewRuleDate As Date
        Dim blnPullSuccessful As Boolean
        Dim strIDField As String
        Dim strCaptureDate As String
        Dim strCaptureEnd As String
        Dim intRowCount As Integer
        Dim dtResource As DataTable
        Dim drResource As DataRow
        Dim strScheduleSQL As String
        Dim strINIResourceName As String
        Dim strINIResourceKey_OC As String
        Dim lngResourceKeyRV As Long
        Dim intResourceKeyOC As Integer
        Dim intResourceKeyCenter As Integer
        Dim pat As clsPatient
        Dim strSQL_Resource As String
        ' Holds one entry per RV ScheduledActivitySer. An activity booked on several pulled
        ' resources appears once, with several entries in its Resources list.
        Dim dctSchedule As New Dictionary(Of Long, structProcessSchedule)
        ' Holds one entry per resource visited while CancelSuppressedSchedules is on. The entries
        ' are kept until every schedule has been saved.
        Dim lstCancels As New List(Of structCancelSchedule)
        Dim lngScheduleID As Long


        Try
            'check value from INI file
            blnAllowHistoric = Settings.SchedulePullAllowHistorical

            'Set the new date
            dteNewRuleDate = SysNow(eSysDateType.Server)
            blnPullSuccessful = False

            strIDField = Settings.RVIDField
            dteLastRunDate = LastPullDate(clsSettings.eCapturedDates.CaptureSchedule)
            ' The window starts at the stored last pull time and ends at the RV server's current
            ' time. Both ends are text in yyyy-MM-dd HH:mm:ss form, ready to embed in SQL.
            strCaptureDate = Format(dteLastRunDate, "yyyy-MM-dd HH:mm:ss")
            strCaptureEnd = GetFormattedCurrentRVDate
            intRowCount = 0
            dtResource = Nothing
            drResource = Nothing
            strINIResourceName = ""
            strINIResourceKey_OC = ""
            lngResourceKeyRV = 0
            intResourceKeyOC = 0
            intResourceKeyCenter = 0

            'Get the resources to pull
            strSQL_Resource = "SELECT lngResourceID, lngCenterID, strVARISResName FROM tblResource WHERE blnPullVarisRes = 1"
            ' In overlap mode with a positive Settings.RVCenterID, only resources of that center
            ' are pulled.
            If Settings.RVOverlap AndAlso Settings.RVCenterID > 0 Then
                strSQL_Resource &= " AND lngCenterID = " & Settings.RVCenterID
            End If

            dtResource = GetDT(enumDatabaseRef.OncoChart, strSQL_Resource, -1)

            If dtResource IsNot Nothing Then
                'ignore the first column
                If dtResource.Rows.Count > 0 Then
                    ' Upper bound for the resource loop. With three flagged resources it is 2, so
                    ' the loop visits rows 0, 1 and 2. With none it stays 0, and the loop runs
                    ' once for the INI fallback.
                    intRowCount = dtResource.Rows.Count - 1
                    GarnolioLog(String.Format("Pull schedules from {0} resources.", dtResource.Rows.Count), "", "")
                End If
            End If

            'This is a hack since we have been told to only include a portion of the resource loop
            If Settings.RVOverlap Then
                ' Mapping runs before any schedule is processed, so procedure lookups during the
                ' save pass can find the mappings created here.
                MapScheduleResources_Varis()
            End If

            '**********************************************************************************
            'This get the schedule from Varis and saves them as OC Schedules
            '**********************************************************************************

            If DebugMode() Then blnAllowHistoric = True

            'reset the dirty records - there should be none
            clsMaintTables.tblSchedule_Clean()

            'RESOURCE LOOP
            For i = 0 To intRowCount

                'Check to see if we are using the older method - which is getting this data from the INI file
                'If this is false - then we are using the datatable!

                If intRowCount = 0 AndAlso dtResource.Rows.Count <= 0 Then

                    ' This branch runs only when no resource is flagged in tblResource. The single
                    ' pass (i = 0) then reads ResourceNameInRV0 and ResourceNameInOC0. Any lookup
                    ' that returns an empty name or a 0 key skips to Next, and that resource gets
                    ' no schedule query and no cancel entry.
                    GarnolioLog("Checking the INI file for resource mapping.", "", "")

                    'Need to look in the INI file
                    'Get the resource based on the counter value
                    strINIResourceName = GetINIResourceName(ePullIdentifier.RV, i)
                    If strINIResourceName = "" Then Continue For

                    ' For this family, GetStaffKeyRV looks the name up in the RV Machine table and
                    ' returns its ResourceSer.
                    lngResourceKeyRV = GetStaffKeyRV(strINIResourceName)
                    If lngResourceKeyRV = 0 Then Continue For

                    strINIResourceKey_OC = GetINIResourceName(ePullIdentifier.OC, i)
                    If strINIResourceKey_OC = "" Then Continue For

                    intResourceKeyOC = GetResourceKeyOC(strINIResourceKey_OC)
                    If intResourceKeyOC = 0 Then Continue For

                    intResourceKeyCenter = GetResourceCenterOC(strINIResourceKey_OC)
                    If intResourceKeyCenter = 0 Then Continue For

                Else

                    'Pull the resources. They should give us the disciplines and modalities
                    'along with other important record information
                    GarnolioLog("Using the database", "", "")
                    ' Database branch. The RV ResourceSer is resolved by name through
                    ' GetResourceSer_FromOCResourceName. The OC resource and center come directly
                    ' from the tblResource row.
                    drResource = dtResource.Rows(i)
                    lngResourceKeyRV = GetResourceSer_FromOCResourceName(CStrNull(drResource("strVARISResName"), ""))
                    intResourceKeyOC = CIntNull(drResource("lngResourceID"), 0)
                    intResourceKeyCenter = CIntNull(drResource("lngCenterID"), 0)
                    GarnolioLog("/db", "", "")

                End If

                'Check to see if they want us to end the process
                If Settings.MyBackgroundWorker.CancellationPending Then
                    ' Exit Sub still runs the outer Finally block, so messages for appointments
                    ' saved so far are sent. The capture date is not advanced, so the next run
                    ' covers the same window again.
                    GarnolioLog("Cancelled Schedule Pull", "", "")

                    'Simply exit the routine
                    Exit Sub

                End If

                'Get the patients
                strScheduleSQL = GetVarisFamily_SchedulePullSQL(strCaptureDate, strCaptureEnd, lngResourceKeyRV)

                'Note we look at the patient via the activity data
                'Once we have the patient ID, then we map it to the oncochart id
                'Once inside the oncochart screens, we lookup the schedule status
                Using dt As DataTable = GetRVDT(strScheduleSQL, Settings, 0, 120, False)

                    ' A Nothing result is only logged. The resource is still added to the cancel
                    ' list below.
                    If dt Is Nothing Then

                        GarnolioLog(String.Format("No schedules found. [RV Resource {0}]/[OC Resource {1}]", lngResourceKeyRV, intResourceKeyOC), "", "")

                    Else
                        ' A non-empty result from any resource marks the run successful. The
                        ' capture date moves forward at the end only in that case.
                        If dt.Rows.Count > 0 Then
                            blnPullSuccessful = True
                        End If

                        ' 1-based position, used only in the progress log line.
                        Dim index As Integer = 1

                        For Each dr As DataRow In dt.Rows

                            If Settings.MyBackgroundWorker.CancellationPending Then
                                GarnolioLog("Cancelled Schedule Pull", "", "")

                                'Simply exit the routine
                                Exit Sub

                            End If

                            GarnolioLog(String.Format("***Resource [OC] {0} #####{1} of {2}##### [RV]***", intResourceKeyOC, index, dt.Rows.Count), "", "")

                            'Translate the Aria id to the Oncochart id
                            Dim strDataID As String = GetMappingIDFromSer(CLngNull(dr("PatientSer"), 0),
                                                                          clsSettings.eRVFamily.VarisFamily,
                                                                          Settings.RVIDField,
                                                                          False)

                            'Get the patient id from the data id
                            Dim intPatientID As Integer = GetPatientIDFromMappingID(strDataID,
                                                                                    Settings.OncochartIDField,
                                                                                    Settings.OncochartIDFieldBU)

                            ' The RV PatientSer is converted in two steps: first to the value of
                            ' Settings.RVIDField, then, by way of OncochartIDField and
                            ' OncochartIDFieldBU, to a local patient ID. A result of 0 or less
                            ' means the patient is unknown locally, and the row is only logged.
                            If intPatientID > 0 Then

                                'NOTE: Sch+Act+Instance is in the Activity Instance table. Ser=ScheduledActivitySer!!!!

                                '6) Schedule them
                                '###########################################################################################################
                                '1. SCHEDULE
                                '-PatientLocation
                                '##########################################################################################################
                                'Get the activities - we take them from the patientlocation table since those appointments should be exact
                                'Schedule
                                lngScheduleID = CLngNull(dr("ScheduledActivitySer"), 0)

                                ' The first row seen for a ScheduledActivitySer fixes the dates,
                                ' status, note and patient. Later rows for the same activity, from
                                ' another resource, only add resources. Example: activity 501
                                ' returned under OC resource 3 and then under OC resource 7 gives
                                ' one entry whose Resources list holds 3 and then 7, and 3 becomes
                                ' the primary resource.
                                If Not dctSchedule.ContainsKey(lngScheduleID) Then
                                    dctSchedule.Add(lngScheduleID, New structProcessSchedule(dr, intPatientID))
                                End If

                                'Add the resource to the list
                                dctSchedule(lngScheduleID).Resources.Add(New structScheduleResource() With {.ResourceCenterID = intResourceKeyCenter,
                                                                                                            .ResourceKeyOC = intResourceKeyOC,
                                                                                            .ActivitySer = CLngNull(dr("ActivitySer"), 0)})
                            Else
                                GarnolioLog(String.Format("Could not retrieve the patient mapping id value ({1}) [Patient Ser {0}]", CLngNull(dr("PatientSer"), 0), Settings.OncochartIDField), "", "")
                            End If

                            'increment the loop counter
                            index += 1
                        Next

                    End If
                End Using

                'CANCELLED SCHEDULE CHECK
                'Need to see if any schedules were cancelled and return to the schedule
                If Settings.CancelSuppressedSchedules Then
                    ' Records the keys needed to run the cancel queries for this resource after
                    ' every schedule has been saved.
                    lstCancels.Add(New structCancelSchedule() With {.ResourceCenterID = intResourceKeyCenter,
                                                                    .ResourceKeyOC = intResourceKeyOC,
                                                                    .ResourceKeyRV = lngResourceKeyRV})
                End If

            Next

            'SCHEDULE LIST LOOP
            'Save the schedules
            For Each kvp As KeyValuePair(Of Long, structProcessSchedule) In dctSchedule
                ' Save pass. Each merged schedule is checked for usable dates and then passed with
                ' its patient to ProcessScheduleVarisFamily.
                Dim myStruct As structProcessSchedule = kvp.Value

                'Check the schedule dates
                If myStruct.StartDate = #1/1/0001# Then
                    GarnolioLog(String.Format("There is no start date specified for the patient [{0}] with ScheduledActivitySer {1}", myStruct.PatientSer, myStruct.ScheduledActivitySer), "", "")
                    Continue For
                ElseIf myStruct.EndDate = #1/1/0001# Then
                    GarnolioLog(String.Format("There is no end date specified for the patient [{0}] with ScheduledActivitySer {1}", myStruct.PatientSer, myStruct.ScheduledActivitySer), "", "")
                    Continue For
                ElseIf myStruct.StartDate < CDateNull(strCaptureEnd, #1/1/0001#) And Not blnAllowHistoric Then
                    GarnolioLog(String.Format("The scheduled start time [{0}] is less than the capture end date [{1}]. PatientSer:{2} ScheduledActivitySer {3}", myStruct.StartDate, CDateNull(strCaptureEnd, #1/1/0001#), myStruct.PatientSer, myStruct.ScheduledActivitySer), "", "")
                    Continue For
                End If

                'Get patient object
                Try
                    ' The patient object is released in the Finally block below however the
                    ' iteration ends, including through Continue For.
                    pat = clsPatient.GetPatient(myStruct.OCPatientID, True)
                    If pat Is Nothing Then
                        GarnolioLog(String.Format("Could not create the patient object [Patient Ser {0}]", myStruct.PatientSer), "", "")
                        Continue For
                    Else
                        ProcessScheduleVarisFamily(myStruct, pat, lstSchedule_Messages)
                    End If
                Catch
                    Throw
                Finally
                    If pat IsNot Nothing Then
                        pat.Release(False)
                        ' Reset so that if the next GetPatient call throws, this Finally block
                        ' does not release the same object a second time.
                        pat = Nothing
                    End If
                End Try

            Next

            'Check for any cancels
            For Each myCancel In lstCancels

                ' Cancels run after every save, once per recorded resource and once per table.
                ' Each resource gets a PatientLocation query and an Attendee query, so an
                ' appointment created earlier in this run can already be cancelled here.
                For Each strTable As String In VarisFamilyScheduleTables
                    CancelSchedulesVarisFamily(strCaptureDate,
                                               strCaptureEnd,
                                               myCancel.ResourceKeyRV,
                                               myCancel.ResourceKeyOC,
                                               myCancel.ResourceCenterID,
                                               strTable,
                                               blnAllowHistoric,
                                               lstSchedule_Messages)
                Next

            Next

            '*********************************************************************************************
            'The successful record and schedule were added to the database
            If blnPullSuccessful Then
                ' Stores dteNewRuleDate, taken at the start of the run, as the next capture start.
                GarnoLio.UpdateDate(clsSettings.eCapturedDates.CaptureSchedule, GarnoLio.Settings.RVID, dteNewRuleDate)
            End If

        Catch ex As Exception
            ' Logged and not rethrown. The capture date stays unchanged, and PullSchedule goes on
            ' to its refresh without seeing the error.
            LogError(ex, "modSchedulePull", "PullScheduleFromVarisFamily", "", "")
        Finally

            Try

                'We need to send an update to the calendar for those appointments
                'that were updated properly. We only care about the top value.
                If Settings.SchedulePullSendUpdates AndAlso lstSchedule_Messages.Count > 0 Then
                    'create the table
                    Dim dt As DataTable = Nothing

                    ' Builds one table holding every row returned alongside a recorded
                    ' appointment. Nothing is sent when SchedulePullSendUpdates is off or nothing
                    ' was recorded.
                    For Each kvp In lstSchedule_Messages
                        ' Clone copies only the schema of the first row's table, and ImportRow
                        ' then copies each row's values into it. All recorded rows are therefore
                        ' expected to share that schema.
                        If dt Is Nothing Then dt = kvp.Value.Table.Clone
                        dt.ImportRow(kvp.Value)
                    Next

                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        GarnolioLog_Format("Sending schedule updated message for {0} schedules...",
                                             dt.Rows.Count)

                        'send the message
                        MyGlobals.GlobalEvents.SendMessage(lstSchedule_Messages(0).Key,
                                                           New MessageEventArgs.GlobalTableMessageEventArgs(clsGlobalEvents.eMessageType.GlobalScheduleUpdated,
                                                                                                            dt))

                    End If
                End If

            Catch ex As Exception
                ' Logged under a separate method name, so a failure while sending is not mistaken
                ' for a failure of the pull itself.
                LogError(ex, "modSchedulePull", "PullScheduleFromVarisFamily_AppointmentModified", "", "")
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Writes one merged RV schedule into the local schedule. If a local appointment already
    ''' carries this ScheduledActivitySer (limited to the first resource's center in overlap mode),
    ''' it is cancelled or updated. Otherwise a new appointment is created. Every save goes through
    ''' RecordChanges with plstScheduleMessages, which collects the calendar messages the caller
    ''' sends later.
    ''' </summary>
    Private Sub ProcessScheduleVarisFamily(pstrctSchedule As structProcessSchedule, poPat As clsPatient, plstScheduleMessages As List(Of KeyValuePair(Of clsScheduleManager.clsAppointment, DataRow)))
        'Grab the schedule start and end values
        'These values are critical for GARNOLIO to function
        Dim dteStart As DateTime = pstrctSchedule.StartDate
        Dim dteEnd As DateTime = pstrctSchedule.EndDate
        ' Stays Nothing only when the add branch exits early for a status it does not handle.
        Dim mySchedule As clsScheduleManager.clsAppointment = Nothing

        'Since there is potential that we are pulling both ONCOCHART and RV Data
        'we need to see if the global schedule has already been added to the schedule
        'file before we pull it. This may be an issue because of the ID collision
        'issue expressed in Varis. This should be handled by checking to see if
        'the ScheduledActivitySer is used in the lngSch_ID field in the mapping table
        'for the first record
        Dim lngScheduleID As Long = GetOCScheduleID_FromAriaScheduleID(pstrctSchedule.ScheduledActivitySer,
                                                                       pstrctSchedule.Resources(0).ResourceCenterID)

        '##########################################################################################################
        'Get the activities - we take them from the patientlocation table since those appointments should be exact
        If lngScheduleID > 0 Then

            '##########################################################################################################
            'FIND and UPDATE EXISTING APPOINTMENT
            mySchedule = clsScheduleManager.FindAppointmentByID(CIntNull(lngScheduleID, 0))

            ' Existing appointment. A status of 'deleted' in any letter case cancels it, 'active'
            ' refreshes it, and any other status (including 'canceled') changes nothing before
            ' RecordChanges.
            With mySchedule

                ' Cancellation keeps the local record and stamps the current user and local time
                ' on it.
                If pstrctSchedule.ObjectStatus.ToLower = "deleted" Then
                    .Canceled = True
                    .CanceledUserID = MyGlobals.UserID
                    .CanceledDate = SysNow(eSysDateType.Local)
                    .CancelReason = "Deleted in RV"
                    GarnolioLog(String.Format("The appointment [ScheduledActivitySer {0} Patient {1}] was deleted in the RV system.", pstrctSchedule.ScheduledActivitySer, pstrctSchedule.PatientSer), "", "")

                ElseIf pstrctSchedule.ObjectStatus.ToLower = "active" Then

                    ' Start, end and note are assigned only when they differ from the RV values.
                    ' The edit stamp is set on every active update.
                    If .StartDate <> dteStart Then .StartDate = dteStart
                    If .EndDate <> dteEnd Then .EndDate = dteEnd
                    If .Note <> pstrctSchedule.ActivityNote Then .Note = pstrctSchedule.ActivityNote
                    .EditedDate = SysNow(eSysDateType.Local)
                    .EditedUserID = MyGlobals.UserID

                    'Get a list of patients and patient resources to clear out
                    .ScheduledProcedures.Clear()

                    'Update the primary resource
                    .ResourceID = pstrctSchedule.Resources(0).ResourceKeyOC

                    'UPDATE/ADD PROCEDURE DATA
                    Dim intProcedureID As Integer

                    ' ScheduledProcedures is cleared first, so the procedures are rebuilt from the
                    ' whole merged resource list and a resource no longer attached in RV drops
                    ' out. Each resource's ActivitySer becomes a local procedure ID, and
                    ' GetProcedureCodeFromActivitySer returns 0 when it finds none.
                    For Each res In pstrctSchedule.Resources
                        intProcedureID = GetProcedureCodeFromActivitySer(res.ActivitySer)
                        .AddAdditionalResource(res.ResourceKeyOC, intProcedureID)
                    Next

                    GarnolioLog(String.Format("Appointment [ScheduledActivitySer {0} Patient {1}] has been edited.", pstrctSchedule.ScheduledActivitySer, pstrctSchedule.PatientSer), "", "")
                End If

                ' Saves the appointment and appends its calendar message pair to the caller's
                ' list.
                .RecordChanges(False, False, False, Nothing, plstScheduleMessages, False)

            End With

        Else
            '##########################################################################################################
            'ADD APPOINTMENT
            Dim blnAdded As Boolean = False
            Dim intProcedureID As Integer

            ' New appointments are created for the statuses 'active', 'deleted' and 'canceled',
            ' compared in lower case. Any other status returns without adding anything.
            Select Case pstrctSchedule.ObjectStatus.ToLower
                Case "active", "deleted", "canceled"
                    mySchedule = clsScheduleManager.AddNew
                Case Else
                    Exit Sub
            End Select

            With mySchedule

                ' The first resource in the merged list supplies the primary resource and the
                ' center of the new appointment.
                Dim res As structScheduleResource = pstrctSchedule.Resources(0)

                ' Patient name, stage and physician come from the local patient object and its
                ' current course, not from RV data.
                .PatientID = poPat.PatientID
                .PatientName = poPat.PatientName(eNameType.FirstMiddleLastAbbr)
                .StageID = poPat.CurrentCourse.StageID
                .PhysicianID = poPat.CurrentCourse.PhysicianID
                .PhysicianName = clsMaintTables.tblUser_GetName(.PhysicianID, eNameType.FirstLast)
                .StartDate = dteStart
                .EndDate = dteEnd

                'The code assumes that we are pulling one resource per patient
                'Future functionality will have to add additional records
                .ResourceID = res.ResourceKeyOC
                .CenterID = res.ResourceCenterID
                .IsWaiting = False
                .PickedUp = False

                'add the data
                .Note = pstrctSchedule.ActivityNote
                .Complete = False
                .CreatedUserID = MyGlobals.UserID

                'added for recordsets 24-AUG-2015
                .Specialty = 1
                .ScheduledActivitySer = pstrctSchedule.ScheduledActivitySer
                .ActivityInstanceSer = pstrctSchedule.ActivityInstanceSer

                .Canceled = False
                .OutageID = 0

                ' Every merged resource is attached with its mapped procedure, including the
                ' primary one set above.
                For Each res1 In pstrctSchedule.Resources
                    intProcedureID = GetProcedureCodeFromActivitySer(res1.ActivitySer)
                    .AddAdditionalResource(res1.ResourceKeyOC, intProcedureID)
                Next

                ' A non-active status saves the new appointment as already cancelled. Example:
                ' ObjectStatus 'Deleted' gives the CancelReason 'Deleted in RV.', using the status
                ' text as received.
                If Not pstrctSchedule.ObjectStatus.ToLower = "active" Then
                    .Canceled = True
                    .CanceledUserID = MyGlobals.UserID
                    .CanceledDate = SysNow(eSysDateType.Local)
                    .CancelReason = String.Format("{0} in RV.", pstrctSchedule.ObjectStatus)
                End If

                ' The 'added' log line appears only when RecordChanges reports success.
                If .RecordChanges(False, False, False, Nothing, plstScheduleMessages, False) Then
                    blnAdded = True
                End If

            End With

            If blnAdded Then
                GarnolioLog(String.Format("Appointment [ScheduledActivitySer {0} Patient {1}] has been added to ONCOCHART.", pstrctSchedule.ScheduledActivitySer, pstrctSchedule.PatientSer), "", "")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Applies RV deletions and cancellations for one resource and one join table. Rows come from
    ''' GetVarisFamily_ScheduleCancelPullSQL. Each row is mapped to a local patient and
    ''' date-checked, and only appointments that already exist locally are cancelled; nothing is
    ''' created here.
    ''' </summary>
    Private Sub CancelSchedulesVarisFamily(pstrCaptureStart As String,
                                           pstrCaptureEnd As String,
                                           plngResourceKeyRV As Long,
                                           pintResourceKeyOC As Integer,
                                           pintResourceCenterID As Integer,
                                           pstrTable As String,
                                           pblnAllowHistoric As Boolean,
                                           plstScheduleMessages As List(Of KeyValuePair(Of clsScheduleManager.clsAppointment, DataRow)))

        GarnolioLog("Checking for cancelled schedules...", "", "")

        'Get the cancels
        Dim strScheduleCancelSQL As String = GetVarisFamily_ScheduleCancelPullSQL(pstrCaptureStart,
                                                                                  pstrCaptureEnd,
                                                                                  plngResourceKeyRV,
                                                                                  pstrTable)

        ' Runs the cancel query against the RV database and walks the rows in the query's ORDER BY
        ' order.
        Using dt As DataTable = GetRVDT(strScheduleCancelSQL, Settings, 0, 120, False)

            Dim index As Integer = 1

            For Each drRV As DataRow In dt.Rows

                If Settings.MyBackgroundWorker.CancellationPending Then
                    GarnolioLog("Cancelled Schedule Pull", "", "")

                    'Simply exit the routine
                    Exit Sub

                End If

                GarnolioLog(String.Format("***Resource [OC] {0} #####{1} of {2}##### [RV] Table {3}***", pintResourceKeyOC,
                                            index,
                                            dt.Rows.Count,
                                            pstrTable), "", "")

                'Even though we are ONLY saving this as a schedule, we still need to check to make sure that we
                'have a schedule for the patient
                Dim strPatientID_RV As String = GetMappingIDFromSer(CLngNull(drRV("PatientSer"), 0),
                                                                     clsSettings.eRVFamily.VarisFamily,
                                                                     Settings.RVIDField,
                                                                     False)

                Dim intPatientID_OC As Integer = GetPatientIDFromMappingID(strPatientID_RV,
                                                                           Settings.OncochartIDField,
                                                                           Settings.OncochartIDFieldBU)

                ' Rows whose patient has no local mapping are skipped without a log entry.
                If intPatientID_OC <= 0 Then Continue For

                'Get patient and resource
                Dim pat As clsPatient = clsPatient.GetPatient(intPatientID_OC, False)

                If pat Is Nothing Then
                    Continue For
                End If

                '6) Schedule them
                '###########################################################################################################
                '1. SCHEDULE
                '-PatientLocation
                '##########################################################################################################
                'PatientLocation indicates the schedules that have been canceld

                'Get the activities - we take them from the patientlocation table since those appointments should be exact
                'Schedule
                Dim lngScheduleID As Long = CLngNull(drRV("ScheduledActivitySer"), 0)
                ' Dates follow the same rules as the save pass in PullScheduleFromVarisFamily. A
                ' missing start or end skips the row, and so does a start before the capture end
                ' unless historical pulls are allowed.
                Dim dteStart As Date = CDateNull(drRV("ScheduledStartTime"), #1/1/0001#)
                Dim dteEnd As Date = CDateNull(drRV("ScheduledEndTime"), #1/1/0001#)

                'Check the schedule dates
                If dteStart = #1/1/0001# Then
                    GarnolioLog(String.Format("There is no start date specified for the patient [{0}] with ScheduledActivitySer {1}", CLngNull(drRV("PatientSer"), 0), lngScheduleID), "", "")
                    Continue For
                ElseIf dteEnd = #1/1/0001# Then
                    GarnolioLog(String.Format("There is no end date specified for the patient [{0}] with ScheduledActivitySer {1}", CLngNull(drRV("PatientSer"), 0), lngScheduleID), "", "")
                    Continue For
                ElseIf dteStart < CDateNull(pstrCaptureEnd, #1/1/0001#) And Not pblnAllowHistoric Then
                    GarnolioLog(String.Format("The scheduled start time [{0}] is less than the capture end date [{1}]. PatientSer:{2} ScheduledActivitySer {3}", CDateNull(drRV("ScheduledStartTime"), #1/1/0001#), CDateNull(pstrCaptureEnd, #1/1/0001#), CLngNull(drRV("PatientSer"), 0), lngScheduleID), "", "")
                    Continue For
                End If

                'Set needed variables
                Dim intProcedureID As Integer = GetProcedureCodeFromActivitySer(CIntNull(drRV("ActivitySer"), 0))
                Dim mySchedule As clsScheduleManager.clsAppointment = Nothing
                Dim myScheduleManager As clsScheduleManager = Nothing

                '####################################################################################################################
                '2. GET THE OC SCHEDULE ID AND CANCEL IT
                '   ONLY IF STATUS <> ACTIVE AND EXISTS
                'Find the OncoChart id for the scheduled item
                Dim lngOCScheduleID As Long = GetOCScheduleID_FromAriaScheduleID(CIntNull(drRV("ScheduledActivitySer"), 0),
                                                                                 pintResourceCenterID)

                'Get the schedule manager
                'We need that to access the existing schedule record
                myScheduleManager = clsScheduleManager.GetScheduleManager(pintResourceKeyOC.ToString)

                ' The local appointment is looked up by ScheduledActivitySer, limited to the
                ' caller's center in overlap mode. A result of 0 means the activity was never
                ' pulled, so there is nothing to cancel.
                If lngOCScheduleID > 0 Then

                    '####################################################################################################################
                    '3. IF SCHEDULE EXISTS - UPDATE IT
                    'Find the schedule object
                    mySchedule = clsScheduleManager.FindAppointmentByID(CIntNull(lngOCScheduleID, 0))

                    With mySchedule

                        ' A code starting with "Cancelled", or the status "deleted" or "canceled",
                        ' cancels the appointment; other statuses are ignored.
                        Select Case If(CStrNull(drRV("ScheduledActivityCode"), "").StartsWith("Cancelled", StringComparison.OrdinalIgnoreCase), "canceled", CStrNull(drRV("ObjectStatus"), "").ToLower)

                            ' Saves through RecordChanges with the shared message list, so these
                            ' cancellations are included in the calendar message sent at the end
                            ' of the run.
                            Case "deleted", "canceled"
                                'Appointment is deleted in RV
                                GarnolioLog(String.Format("The appointment [ScheduledActivitySer {0} Patient {1}] was deleted in the RV system.", lngScheduleID, CLngNull(drRV("PatientSer"), 0)), "", "")
                                .Canceled = True
                                .CanceledUserID = MyGlobals.UserID
                                .CanceledDate = SysNow(eSysDateType.Local)
                                .CancelReason = "Deleted in RV"

                                'Save the data
                                .RecordChanges(False, False, False, Nothing, plstScheduleMessages, False)

                        End Select
                    End With
                    '####################################################################################################################
                End If

            Next

        End Using

    End Sub
#End Region

#Region "IMPAC FAMILY"
    ''' <summary>
    ''' Runs the ImpacFamily pull. For each flagged resource, or one INI-mapped resource, it queries
    ''' RV rows changed since the last pull. Rows with a cancelled status cancel their local
    ''' appointment, and the other rows update or create one. With CancelSuppressedSchedules, a
    ''' second query cancels appointments edited today. Unlike the VarisFamily branch, errors are
    ''' logged and rethrown, and the capture date moves forward whenever the run completes, even
    ''' with no rows.
    ''' </summary>
    Private Sub PullScheduleFromImpacFamily()
        Dim dteCaptureEnd As Date
        Dim dteCaptureStart As Date
        Dim intRowCount As Integer
        Dim dtResource As DataTable
        Dim drResource As DataRow
        Dim blnUseResInitials As Boolean
        Dim blnUseStaffID As Boolean
        Dim strINIVersion As String
        Dim strResourceSER As String
        Dim strReason As String
        Dim blnSkipNotes As Boolean
        Dim strINIResourceName As String
        Dim strINIResourceKey_OC As String
        Dim lngResourceKeyRV As Integer
        Dim intResourceKeyOC As Integer
        Dim lngResourceKeyCenter As Long
        Dim strScheduleSQL As String
        Dim intPatientID As Integer
        Dim blnAddedSchedule As Boolean
        Dim strDataID As String
        Dim dictRVID_OCPatientID As New Dictionary(Of String, Integer)
        Dim blnValidPatient As Boolean
        Dim strMessage As String
        Dim dteApp As DateTime
        Dim dteEnd As DateTime
        Dim lngScheduleID As Long
        Dim lngScheduleSetID As Long
        Dim lngScheduleNumber As Long
        Dim strScheduleNotes As String
        Dim lngOCScheduleID As Long
        Dim mySchedule As clsScheduleManager.clsAppointment


        Try

            ' Taken before any query. At the end it is stored as the next run's capture start.
            dteCaptureEnd = SysNow(eSysDateType.Server)
            dteCaptureStart = LastPullDate(clsSettings.eCapturedDates.CaptureSchedule)
            intRowCount = 0
            dtResource = Nothing
            drResource = Nothing
            blnUseResInitials = CBoolNull(GarnolioReadINI("UseResInitials", "FALSE"), False)
            blnUseStaffID = False
            ' Only version '2.0' is processed in the row loop below, and rows under any other
            ' value are read but ignored. '2.0' is the value passed as the INI read's second
            ' argument.
            strINIVersion = CStrNull(GarnolioReadINI("SchedulerVersion", "2.0"), "")
            strResourceSER = ""
            strReason = ""
            blnSkipNotes = False
            strINIResourceName = ""
            strINIResourceKey_OC = ""
            lngResourceKeyRV = 0
            intResourceKeyOC = 0
            lngResourceKeyCenter = 0
            strScheduleSQL = ""
            intPatientID = 0
            blnAddedSchedule = False
            strDataID = ""
            blnValidPatient = False
            strMessage = ""

            'Get the resources to pull
            dtResource = GetDT(enumDatabaseRef.OncoChart,
                               "SELECT lngResourceID, lngCenterID, strIMPACResName, blnGarnoLioUseStaffID FROM tblResource WHERE blnPullIMPACRes = 1",
                               -1)

            If dtResource IsNot Nothing Then
                'ignore the first column
                If dtResource.Rows.Count > 0 Then
                    ' Upper bound for the resource loop, as in the VarisFamily branch. With no
                    ' flagged rows it stays 0, and the single pass uses the INI fallback.
                    intRowCount = dtResource.Rows.Count - 1
                    GarnolioLog(String.Format("Pull schedules from {0} resources.", dtResource.Rows.Count), "", "")
                End If
            End If

            '**********************************************************************************
            'This get the schedule from Impacfamily and saves them as 
            '**********************************************************************************
            'RESOURCE LOOP
            For i = 0 To intRowCount
                'Get the resources
                'Get the machine numbers, centers, modalities, disciplines
                '-------------------------------------------------------------------------------------------------------------------
                GarnolioLog(String.Format("Scheduler Version {0}", strINIVersion), "", "")

                If intRowCount = 0 AndAlso dtResource.Rows.Count <= 0 Then
                    ' Same INI fallback as the VarisFamily branch, reading ResourceNameInRV0 and
                    ' ResourceNameInOC0. In addition, ResourceUsesStaffID reads the staff-ID flag
                    ' of the resolved OC resource.
                    GarnolioLog("Checking the INI file for resource mapping.", "", "")

                    'Need to look in the INI file
                    'Get the resource based on the counter value
                    strINIResourceName = GetINIResourceName(ePullIdentifier.RV, i)
                    If strINIResourceName = "" Then Continue For

                    lngResourceKeyRV = GetStaffKeyRV(strINIResourceName)
                    If lngResourceKeyRV = 0 Then Continue For

                    strINIResourceKey_OC = GetINIResourceName(ePullIdentifier.OC, i)
                    If strINIResourceKey_OC = "" Then Continue For

                    intResourceKeyOC = GetResourceKeyOC(strINIResourceKey_OC)
                    If intResourceKeyOC = 0 Then Continue For

                    lngResourceKeyCenter = GetResourceCenterOC(strINIResourceKey_OC)
                    If lngResourceKeyCenter = 0 Then Continue For

                    blnUseStaffID = ResourceUsesStaffID(intResourceKeyOC)

                Else
                    ' Database branch. The RV staff key is found from strImpacResName, and a
                    ' resource with no RV match is skipped instead of being queried with key 0.
                    drResource = dtResource.Rows(i)
                    strINIResourceName = CStrNull(drResource("strImpacResName"), "")
                    lngResourceKeyRV = GetStaffKeyRV(strINIResourceName)
                    If lngResourceKeyRV = 0 Then
                        'Resource not mapped so don't pick it up
                        GarnolioLog("Resource not found in DB. Moving to next", "", "")
                        Continue For
                    End If
                    intResourceKeyOC = CIntNull(drResource("lngResourceID"), 0)
                    lngResourceKeyCenter = CLngNull(drResource("lngCenterID"), 0)
                    ' Chooses whether the schedule query compares the resource key with Staff_ID
                    ' or with Location.
                    blnUseStaffID = CBoolNull(drResource("blnGarnoLioUseStaffID"), False)
                    GarnolioLog(String.Format("Pulling schedule for the following resource: {0} at {1}", strINIResourceName, clsCenter.GetCenter(CIntNull(lngResourceKeyCenter, 0)).CenterAbbr), "", "")
                End If

                ' ShowSQL receives the query text before it runs.
                strScheduleSQL = GetImpacFamily_SchedulePullSQL(dteCaptureStart, lngResourceKeyRV, blnUseStaffID)
                ShowSQL(strScheduleSQL)

                blnValidPatient = False
                strMessage = ""
                strDataID = ""
                intPatientID = 0

                'Note even though we call the tables different names, we are building the schedule and its appointments
                Using dt As DataTable = GetRVDT(strScheduleSQL, Settings, 0, 120, False)
                    ' An empty result is only logged. The next resource is then processed.
                    If dt.Rows.Count > 0 Then

                        Select Case Settings.RVSystem
                            ' These two systems return date and time as separate text columns,
                            ' with the duration split into minutes and seconds. The two added
                            ' columns are filled per row below, whereas the web systems compute
                            ' App_DtTm and dteEnd in SQL.
                            Case enumDatabaseRef.Circadiance, enumDatabaseRef.Varian
                                'Add a field for app_dtm
                                dt.Columns.Add("App_DtTm", GetType(Date))
                                dt.Columns.Add("dteEnd", GetType(Date))
                        End Select

                        GarnolioLog(String.Format("Processing {0} schedule item{1} for the resource {2}", dt.Rows.Count, CStrNull(IIf(dt.Rows.Count > 1, "s", ""), ""), lngResourceKeyRV), "", "")

                        For Each dr As DataRow In dt.Rows

                            If Settings.MyBackgroundWorker.CancellationPending Then
                                GarnolioLog("Cancelled Schedule Pull", "", "")

                                'Simply exit the routine
                                Exit Sub

                            End If

                            ' Reset for every row so that no value from the previous row carries
                            ' over.
                            dteApp = #1/1/0001#
                            dteEnd = #1/1/0001#
                            lngScheduleID = 0
                            lngScheduleSetID = 0
                            lngScheduleNumber = 1
                            strMessage = ""

                            GarnolioLog(String.Format("Finding ONCOCHART patient for RV key {0}", CStrNull(dr("Pat_ID1"), "")), "", "")

                            'Get the patient from the current
                            strDataID = GetMappingIDFromSer(CLngNull(dr("Pat_ID1"), 0),
                                                            clsSettings.eRVFamily.ImpacFamily,
                                                            Settings.RVIDField,
                                                            False)

                            ' An empty mapping ID means the RV patient has no value in
                            ' Settings.RVIDField. The row is marked invalid but can still drive a
                            ' cancellation below.
                            If strDataID = "" Then
                                strMessage = String.Format("No ID provided for ID: {0}", CLngNull(dr("Pat_ID1"), 0))
                                GarnolioLog(String.Format("Failed to add Scheduled Activity Item #{0}. {1}", CStrNull(dr("Sch_ID"), ""), strMessage), "", "")
                                intPatientID = 0
                                blnValidPatient = False
                            Else
                                ' Results are cached by mapping ID for the whole run, including
                                ' failed lookups stored as 0. A patient with many appointments, or
                                ' booked on several resources, is therefore resolved once.
                                If Not dictRVID_OCPatientID.TryGetValue(strDataID, intPatientID) Then
                                    'Get the patient id from the data id
                                    intPatientID = GetPatientIDFromMappingID(strDataID,
                                                                             Settings.OncochartIDField,
                                                                             Settings.OncochartIDFieldBU)

                                    dictRVID_OCPatientID.Add(strDataID, intPatientID)
                                End If

                                If intPatientID <= 0 Then
                                    'no need to add it
                                    strMessage &= String.Format("Could not find the patient with the RV Key {0} and mapping ID {1}", CStrNull(dr("Pat_ID1"), ""), strDataID)
                                    blnValidPatient = False
                                Else
                                    blnValidPatient = True
                                End If
                            End If

                            'NOW - we have to find the OCSCHED_ID. If found AND the STATUS
                            'is active, then we need to update the OCSCHED_APPID field with
                            'the current value
                            '-------------------------------------------------------------------------------------------------------------------

                            Select Case strINIVersion
                                Case "2.0"
                                    'LANTIS - Need to handle the canceled appointments first
                                    '*************************************************************************************************************
                                    mySchedule = Nothing

                                    GarnolioLog(String.Format("Check schedule status : {0}", CStrNull(dr("Status"), "")), "", "")
                                    ' A Status of 'CANCELLED' in any letter case, or equal to
                                    ' CANCELEDAPPTIDENTIFIER, cancels the matching local
                                    ' appointment. This branch needs neither a valid patient nor a
                                    ' matching resource.
                                    If CStrNull(dr("Status"), "").ToUpper = "CANCELLED" Or CStrNull(dr("Status"), "") = CANCELEDAPPTIDENTIFIER Then
                                        GarnolioLog(String.Format("Debug: Schedule is cancelled in RV, find oncochart schedule id with RV sched id {0}", CLngNull(dr("Sch_ID"), 0)), "", "")
                                        ' Matches the RV Sch_ID against either lngSch_ID or
                                        ' lngSch_Set_ID. A result of 0 means there is nothing
                                        ' local to cancel, so the row is skipped.
                                        Dim lngScheduleStatusID As Long = GetOncochartScheduleIDFromLantisSch_ID(CIntNull(dr("Sch_ID"), 0))
                                        If lngScheduleStatusID = 0 Then
                                            Continue For
                                        End If

                                        'Get the schedule from schedule manager
                                        GarnolioLog(String.Format("Canceling schedule entry. Sch_Id:{0} ", CIntNull(dr("Sch_Id"), 0)), "", "")
                                        mySchedule = clsScheduleManager.FindAppointmentByID(CIntNull(lngScheduleStatusID, 0))

                                        If mySchedule Is Nothing Then
                                            'There is supposed to be a schedule in the database
                                            GarnolioLog(String.Format("Could not find appointment object in ONCOchart associated with the Sch_Id value: {0}", CIntNull(dr("Sch_Id"), 0)), "", "")
                                        Else
                                            ' RecordChanges receives Nothing as its message list,
                                            ' so ImpacFamily changes queue no calendar-update
                                            ' messages.
                                            mySchedule.CancelAppointment("Canceled In RV", False)

                                            'Save the data
                                            mySchedule.RecordChanges(False, False, False, Nothing, Nothing, False)
                                        End If
                                    ElseIf CLngNull(dr("ResourceID"), 0) = lngResourceKeyRV Then
                                        If Not blnValidPatient Then
                                            GarnolioLog(String.Format("Failed to add Scheduled Activity Item #{0}. {1}", CStrNull(dr("Sch_ID"), ""), strMessage), "", "")
                                            Continue For
                                        Else

                                            'This was defined in the select statement of the main sql statement
                                            '-------------------------------------------------------------------------------------------------------------------
                                            'Get the appointment start time
                                            'dteApp
                                            '-------------------------------------------------------------------------------------------------------------------
                                            'Get the discipline and modality if the device is at multiple sites
                                            '-------------------------------------------------------------------------------------------------------------------
                                            Select Case Settings.RVSystem
                                                Case enumDatabaseRef.Circadiance, enumDatabaseRef.Varian
                                                    GarnolioLog("Get combined appointment date and time", "", "")
                                                    ' Start is the date and time text joined and parsed.
                                                    ' End is start plus DurationMin minutes and
                                                    ' DurationSec seconds. Example: a start of 09:00
                                                    ' with DurationMin 30 and DurationSec 15 gives an
                                                    ' end of 09:30:15.
                                                    dr("App_DtTm") = GetImpacCombinedDateTime(CStrNull(dr("App_Date"), ""), CStrNull(dr("App_Time"), ""))
                                                    dr("dteEnd") = GetLantisScheduleEndTime(CDateNull(dr("App_DtTm"), #1/1/0001#), CIntNull(dr("DurationMin"), 0), CIntNull(dr("DurationSec"), 0))
                                            End Select

                                            dteApp = CDateNull(dr("App_DtTm"), #1/1/0001#)
                                            dteEnd = CDateNull(dr("dteEnd"), #1/1/0001#)

                                            GarnolioLog(String.Format("Schedule date and time {0} to {1}", dteApp, dteEnd), "", "")
                                            '-------------------------------------------------------------------------------------------------------------------
                                            'Get any important data while looping
                                            '-------------------------------------------------------------------------------------------------------------------

                                            lngScheduleID = CLngNull(dr("Sch_ID"), 0)
                                            lngScheduleSetID = CLngNull(dr("Sch_Set_ID"), 0)
                                            lngScheduleNumber = 1
                                            ' Merges the RV notes and activity name into a single
                                            ' note string; see ParseScheduleNotes for the four
                                            ' cases.
                                            strScheduleNotes = ParseScheduleNotes(CStrNull(dr("Notes"), ""), CStrNull(dr("Activity"), ""))

                                            '************************************************************************************
                                            'Now we need to either update the schedule or create one
                                            '-------------------------------------------------------------------------------------------------------------------

                                            lngOCScheduleID = 0

                                            'Since there is potential that we are pulling both ONCOCHART and RV Data
                                            'we need to see if the global schedule has already been added to the schedule
                                            'file before we pull it. This may be an issue because of the ID collision
                                            'issue expressed in Varis. This should be handled by checking to see if
                                            'the ScheduledActivitySer is used in the lngSch_ID field in the mapping table
                                            'for the first record
                                            GarnolioLog(String.Format("Debug: Find oncochart schedule id with RV sched id {0}", CLngNull(dr("Sch_ID"), 0)), "", "")
                                            ' The Sch_ID or Sch_Set_ID match decides between
                                            ' updating an existing appointment and adding a new
                                            ' one.
                                            lngOCScheduleID = GetOncochartScheduleIDFromLantisSch_ID(CIntNull(dr("Sch_ID"), 0))

                                            If lngOCScheduleID > 0 Then
                                                GarnolioLog(String.Format("Updating existing schedule. Sch_Id:{0} ", CIntNull(dr("Sch_Id"), 0)), "", "")

                                                'Get the schedule
                                                'Find the schedule object in the schedule manager
                                                'Creates the schedule manager if it is not found
                                                mySchedule = clsScheduleManager.FindAppointmentByID(CIntNull(lngOCScheduleID, 0))

                                                'Update the data
                                                With mySchedule
                                                    ' Existing appointment: start, end and note are
                                                    ' overwritten whether or not they changed, and the
                                                    ' edit time uses the server clock.
                                                    .StartDate = dteApp
                                                    .EndDate = dteEnd
                                                    .Note = strScheduleNotes
                                                    .EditedUserID = MyGlobals.UserID
                                                    .EditedDate = SysDate(eSysDateType.Server)

                                                    'Save the data
                                                    .RecordChanges(False, False, False, Nothing, Nothing, False)
                                                End With

                                            Else
                                                'Add the schedule item
                                                '-------------------------------------------------------------------------------------------------------------------

                                                'Load the patient object.
                                                GarnolioLog(String.Format("Debug: Creating Patient object for patient with RV Key {0}", CStrNull(dr("Pat_Id1"), "")), "", "")
                                                ' Loaded with True as the second argument. Its
                                                ' AutKey, name, stage, center and physician fill the
                                                ' new appointment.
                                                Dim patPat As clsPatient = clsPatient.GetPatient(intPatientID, True)
                                                GarnolioLog(String.Format("Adding new schedule for {0}. Sch_Id:{1} ", patPat.PrimaryID, CIntNull(dr("Sch_Id"), 0)), "", "")

                                                'Create a schedule object
                                                mySchedule = clsScheduleManager.AddNew()

                                                With mySchedule

                                                    'add data to the record
                                                    .PatientID = patPat.AutKey
                                                    ' The patient ID stored is the AutKey, while the
                                                    ' name is built from the patient object.
                                                    .PatientName = patPat.PatientName(eNameType.FirstMiddleLastAbbr)
                                                    .CreatedUserID = MyGlobals.UserID
                                                    .CreatedDate = SysNow(eSysDateType.Local)
                                                    .StageID = patPat.CurrentCourse.StageID
                                                    .StartDate = dteApp
                                                    .EndDate = dteEnd

                                                    'The code assumes that we are pulling one resource per patient
                                                    'Future functionality will have to add additional records
                                                    .ResourceID = intResourceKeyOC
                                                    ' The center comes from the patient's current
                                                    ' course, whereas the VarisFamily branch uses the
                                                    ' resource's center.
                                                    .CenterID = patPat.CurrentCourse.CenterID
                                                    .PhysicianID = CIntNull(GetOCStaffKey(CIntNull(dr("ResourceID"), 0), "", Settings, patPat.CurrentCourse.PhysicianID), 0)
                                                    .PhysicianName = clsMaintTables.tblUser_GetName(.PhysicianID, eNameType.FirstLast)
                                                    .IsWaiting = False
                                                    .PickedUp = False
                                                    .SubCategoryID = 0
                                                    .Note = strScheduleNotes
                                                    ' Storing Sch_Id and Sch_Set_Id lets
                                                    ' GetOncochartScheduleIDFromLantisSch_ID find this
                                                    ' appointment on later runs. The next change to it
                                                    ' in RV then updates it instead of adding another
                                                    ' appointment.
                                                    .Sch_Id = CIntNull(dr("Sch_Id"), 0)
                                                    .Sch_Set_Id = CIntNull(dr("Sch_Set_ID"), 0)

                                                    .Canceled = False
                                                    .OutageID = 0

                                                    'Save the data
                                                    .RecordChanges(False, False, False, Nothing, Nothing, False)

                                                End With

                                            End If
                                        End If
                                    End If

                            End Select

                        Next

                    Else
                        'Skip to the next one
                        GarnolioLog(String.Format("No scheduled items found for the resource {0}", lngResourceKeyRV), "", "")
                    End If

                End Using
            Next

            'Now look to see if any appointments have been canceled
            If Settings.CancelSuppressedSchedules Then

                Dim rs As New ADODB.Recordset
                Dim lstCanceled As New List(Of Integer)
                Dim strImpacCanceledScheduleSQL As String = ""
                Dim intScheduleID As Integer = 0

                ' Today's server date fills both placeholders. The query returns rows with
                ' App_DtTm after the start of today, Edit_DtTm on today's date, a positive
                ' Pat_ID1, and Version <> 0 or Suppressed = 1. Rows edited on an earlier day are
                ' not checked here.
                strImpacCanceledScheduleSQL = String.Format(BuildSQL({"SELECT s.Notes, s.Sch_Id, s.App_DtTm, s.Pat_ID1, s.Staff_ID, s.Edit_DtTm, ", _
                                                                      "    CASE s.SchStatus_Hist_SD WHEN 'X' THEN 'CANCELLED' ELSE '' END as [Status] ", _
                                                                      "FROM Schedule s ", _
                                                                      "WHERE s.App_DtTm > '{0}' ", _
                                                                      "AND CAST(s.Edit_DtTm AS DATE) = '{0}' ", _
                                                                      "AND COALESCE(s.Pat_ID1,0) > 0 ", _
                                                                      "AND (s.Version <> 0 or s.Suppressed = 1)"}),
                                                            Format(SysNow(eSysDateType.Server), "yyyy-MM-dd"))

                ShowSQL(strImpacCanceledScheduleSQL)

                ' Each returned row is checked for a cancellation request first, then mapped to an
                ' active local appointment.
                Using dt As DataTable = GetRVDT(strImpacCanceledScheduleSQL, Settings, 0, 120, False)
                    For Each drScheduleItem As DataRow In dt.Rows
                        If Settings.MyBackgroundWorker.CancellationPending Then
                            GarnolioLog("Cancelled Schedule Pull (Cancelled Schedules)", "", "")
                            Exit Sub
                        End If
                        With drScheduleItem
                            ' The True argument excludes local appointments that already have
                            ' dteCanceled set, so a given appointment is cancelled here only once.
                            intScheduleID = GetOCScheduleID_FromImpac(CIntNull(.Item("Sch_Id"), 0), _
                                                                      True)

                            If intScheduleID > 0 Then
                                'Cancel this appointment
                                lstCanceled.Add(intScheduleID)
                                ' Cancels with a direct UPDATE of tblSchedule, not through an
                                ' appointment object. The cancel time is the RV Edit_DtTm, and the
                                ' reason is the RV notes prefixed with 'CANCELED IN RV : '.
                                CancelScheduleRow(pintScheduleID:=intScheduleID,
                                                  pblnCanceled:=True,
                                                  pdteCanceled:=CDateNull(.Item("Edit_DtTm"), #1/1/0001#),
                                                  pstrCancelReason:="CANCELED IN RV : " & CStrNull(.Item("Notes"), ""))
                            Else
                                GarnolioLog("No active ONCOCHART schedule found for Sch_ID:" & CIntNull(.Item("Sch_Id"), 0), "", "")
                            End If
                        End With
                    Next

                    ' Logs the local schedule IDs cancelled in this pass as a comma-separated
                    ' list.
                    If lstCanceled.Count > 0 Then
                        GarnolioLog("Marked the following schedules in ONCOCHART as canceled:" & ControlChars.CrLf & JoinList(Of Integer)(lstCanceled, ","), "", "")
                    Else
                        GarnolioLog("No suppressed schedules canceled this cycle.", "", "")
                    End If

                End Using

            End If

            ' Reached only when no exception occurred and no cancellation request ended the run
            ' early.
            UpdateDate(clsSettings.eCapturedDates.CaptureSchedule, Settings.RVID, dteCaptureEnd)

        Catch ex As Exception
            ' Source and message are logged here, then the exception is rethrown; PullSchedule
            ' refreshes patients and passes it on.
            GarnolioLog(String.Format("Error in modSchedulePull.PullScheduleFromImpacFamily. Source:{0}, Message: {1}.", ex.Source, ex.Message), "", "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the appointment note from the RV notes and activity. Example with activity 'Sim':
    ''' notes '' give 'Activity-Sim'; notes 'Bring chart' and activity '' give 'Bring chart'; both
    ''' present give 'Bring chart :Activity-Sim'; both empty give ''.
    ''' </summary>
    Private Function ParseScheduleNotes(pNotes As String, pActivity As String) As String
        Try
            Dim strNotes As String = ""
            'wrap it in a check
            If pNotes = "" AndAlso pActivity <> "" Then
                strNotes = String.Format("Activity-{0}", pActivity)
            ElseIf pNotes <> "" AndAlso pActivity = "" Then
                strNotes = pNotes
            ElseIf pNotes <> "" AndAlso pActivity <> "" Then
                strNotes = String.Format("{0} :Activity-{1}", pNotes, pActivity)
            End If

            Return strNotes

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "ParseScheduleNotes", "", "")
            Throw
        End Try

    End Function
#End Region

#Region "Get Data"

    'NOTE: In pulling here, we are going to work our way backwards to be able to find the correct fields
    'If we pass in the AutKey, then we get the schedule and its appointments. This wasn't happening so
    'to fix this issue we changed a variable to ID from AutKey

    Private Function GetVarisFamily_SchedulePullSQL(strCaptureStart As String,
                                       strCaptureEnd As String,
                                       lngResourceKeyRV As Long) As String

        ' Builds the per-resource VarisFamily change query, where {0} is the RV ResourceSer. The
        ' returned columns include PatientSer, start and end times, ActivitySer,
        ' ScheduledActivitySer, ObjectStatus, ActivityNote and ActivityInstanceSer, which
        ' structProcessSchedule and the resource list read. The text is logged through ShowSQL
        ' before it is returned.
        Try
            Dim strSQL As String = ""
            Dim strScheduledActivity As String = ""
            Dim blnPullOutages As Boolean

            'Pull the names and add them to the patient link table
            'Loop through the contacts in the Pats_Ident table
            'Pull the name,  pats_ident
            'Loop through and update the fields with the correct data
            'Need to start with the outer ones first
            'Need to loop until there are no records left
            'Now pull the outages from the database that are relevant.
            'The upshot of this is that we will need to run a separate loop
            'for both. But this will mark the resource as outage but will not mark a patient (sch_id) to look at

            blnPullOutages = GarnolioReadINI_RV_Boolean("PullOutages", False, 0)

            '**********************************************************************************************
            'VARIS7 DOESN'T PASS IN THE DATE ANYMORE
            '**********************************************************************************************
            If Settings.RVSystem = enumDatabaseRef.Varian_EMR Then

                ' This branch uses only the start bound {1}. A row counts as changed when any of
                ' the location, attendee, schedule or instance history times is at or after it; on
                ' an initial pull, the schedule's start time replaces its history time. Cancelled
                ' codes and deleted schedules are left out here and handled by the cancel queries.
                Dim strComplexObjectStatus As String = ""
                Dim strCheckStatusSQL As String = ""

                If Settings.SchedulePullComplexObjectStatus Then
                    ' With SchedulePullComplexObjectStatus, the location or attendee status is
                    ' also returned, and rows whose first non-null status of the two is 'Deleted'
                    ' are dropped.
                    strComplexObjectStatus = ", COALESCE(pl.ObjectStatus, a.ObjectStatus) PatientLocationObjectStatus"
                    strCheckStatusSQL = "AND COALESCE(pl.ObjectStatus, a.ObjectStatus, '') <> 'Deleted'"
                End If

                ' MaxDate is the latest of the four history times. Each is converted with style
                ' 121 and cut to 16 characters, from year to minutes, so the text sorts in time
                ' order and both MAX and the final ORDER BY work on strings.
                strSQL = String.Format("SELECT DISTINCT sa.PatientSer,sa.ScheduledStartTime,sa.ScheduledEndTime,ai.ActivitySer,sa.ScheduledActivitySer,sa.ObjectStatus,COALESCE(sa.ActivityNote,'') AS ActivityNote,ai.ActivityInstanceSer, 
(SELECT MAX(v) FROM (VALUES (CONVERT(VARCHAR(16),sa.HstryDateTime,121)),(CONVERT(VARCHAR(16),ai.HstryDateTime,121)),(CONVERT(VARCHAR(16),pl.HstryDateTime,121)),(CONVERT(VARCHAR(16),a.HstryDateTime,121))) AS VALUE(v)) As MaxDate {2} 
FROM ScheduledActivity sa 
JOIN ActivityInstance ai ON sa.ActivityInstanceSer=ai.ActivityInstanceSer 
LEFT JOIN PatientLocation pl ON sa.ScheduledActivitySer= pl.ScheduledActivitySer 
LEFT JOIN Attendee a ON ai.ActivityInstanceSer=a.ActivityInstanceSer 
WHERE (pl.ResourceSer = {0} OR a.ResourceSer = {0}) 
AND (pl.HstryDateTime >= '{1}' OR a.HstryDateTime >= '{1}' OR " & If(Settings.IsInitialSchedulePull, "sa.ScheduledStartTime >= '{1}'", "sa.HstryDateTime >= '{1}'") & " OR ai.HstryDateTime >= '{1}') 
AND   sa.ScheduledActivityCode NOT LIKE 'Cancelled%' 
AND   sa.ObjectStatus <> 'Deleted' 
AND   COALESCE(sa.PatientSer,'') <> '' 
{3}", lngResourceKeyRV, strCaptureStart, strComplexObjectStatus, strCheckStatusSQL)

            Else
                'The only way to get historics, is to actually set the date back. Period.
                'Setting the check on this won't do anything unless the date is before the capture date
                If Not blnPullOutages Then
                    ' Unless outages are pulled, rows without a patient are excluded from the
                    ' non-EMR query.
                    strScheduledActivity = String.Format("{0} AND   sa.PatientSer IS NOT NULL  ", vbNewLine)
                Else
                    strScheduledActivity = ""
                End If

                ' Non-EMR systems use both bounds. A row matches when its location or attendee
                ' entry for this resource changed within the window from {1} to {2}, and the
                ' activity starts at or after the window start.
                strSQL = String.Format("SELECT sa.*, ai.ActivitySer 
FROM ScheduledActivity sa, PatientLocation pl, Attendee a, ActivityInstance ai 
WHERE ((pl.ScheduledActivitySer = sa.ScheduledActivitySer AND pl.ResourceSer = {0} AND pl.HstryDateTime >= '{1}' AND pl.HstryDateTime <= '{2}') 
 OR (a.ActivityInstanceSer = sa.ActivityInstanceSer AND a.ResourceSer = {0} AND a.HstryDateTime >= '{1}' AND a.HstryDateTime <= '{2}')) 
AND   sa.ActivityInstanceSer = ai.ActivityInstanceSer 
AND   sa.ScheduledStartTime >= '{1}' 
AND   sa.ScheduledActivityCode NOT LIKE 'Cancelled%' {3} ", lngResourceKeyRV, strCaptureStart, strCaptureEnd, strScheduledActivity)
            End If

            ' The EMR query is ordered by the latest change and the others by start time.
            strSQL = String.Concat(strSQL, " ", If(Settings.RVSystem = enumDatabaseRef.Varian_EMR, "ORDER BY MaxDate ", "ORDER BY ScheduledStartTime"))
            ShowSQL(strSQL)

            Return strSQL

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetVarisFamily_SchedulePullSQL", "", "")
            Throw

        End Try

    End Function

    Private Function GetVarisFamily_ScheduleCancelPullSQL(strCaptureStart As String,
                                      strCaptureEnd As String,
                                      lngResourceKeyRV As Long,
                                      pTable As String) As String

        ' Counterpart of the pull query that finds deleted or cancelled activities for one
        ' resource. pTable chooses the PatientLocation or the Attendee join. ScheduledActivityCode
        ' is in every column list so CancelSchedulesVarisFamily can test its 'Cancelled' prefix.
        Try
            Dim strSQL As String = ""
            Dim strScheduledActivity As String = ""
            Dim blnPullOutages As Boolean

            'Pull the names and add them to the patient link table
            'Loop through the contacts in the Pats_Ident table
            'Pull the name,  pats_ident
            'Loop through and update the fields with the correct data
            'Need to start with the outer ones first
            'Need to loop until there are no records left
            'Now pull the outages from the database that are relevant.
            'The upshot of this is that we will need to run a separate loop
            'for both. But this will mark the resource as outage but will not mark a patient (sch_id) to look at

            blnPullOutages = GarnolioReadINI_RV_Boolean("PullOutages", False, 0)

            'DEC 15-2017
            'NOTE: we are going to ONLY test the cancel as a running task for now.
            'We still need to get the on-startup operations working.
            '-------------------------------------------------------------------------------------
            'Get the schedule cancel sql statement
            If Settings.RVSystem = enumDatabaseRef.Varian_EMR Then
                Dim strComplexObjectStatus As String = ""
                Dim strCheckStatusSQL As String = ""

                ' With SchedulePullComplexObjectStatus, a 'Deleted' status on the joined row is
                ' additionally required, which narrows the result.
                If pTable.ToLower = "patientlocation" Then
                    If Settings.SchedulePullComplexObjectStatus Then
                        strComplexObjectStatus = ", pl.ObjectStatus PatientLocationObjectStatus"
                        strCheckStatusSQL = "AND pl.ObjectStatus = 'Deleted'"
                    End If

                    ' A row is returned when its schedule is deleted or its code starts with
                    ' 'Cancelled', and any of the three joined history times is at or after the
                    ' start bound.
                    strSQL = String.Format("SELECT DISTINCT sa.PatientSer,sa.ScheduledStartTime,sa.ScheduledEndTime,ai.ActivitySer,sa.ScheduledActivitySer,sa.ObjectStatus,sa.ScheduledActivityCode,COALESCE(sa.ActivityNote,'') AS ActivityNote,ai.ActivityInstanceSer, 
(SELECT MAX(v) FROM (VALUES (CONVERT(VARCHAR(16),sa.HstryDateTime,121)),(CONVERT(VARCHAR(16),ai.HstryDateTime,121)),(CONVERT(VARCHAR(16),pl.HstryDateTime,121))) AS VALUE(v)) As MaxDate {2} 
FROM ScheduledActivity sa 
JOIN ActivityInstance ai ON sa.ActivityInstanceSer=ai.ActivityInstanceSer 
LEFT JOIN PatientLocation pl ON sa.ScheduledActivitySer= pl.ScheduledActivitySer 
WHERE pl.ResourceSer = {0} 
AND (pl.HstryDateTime >= '{1}' OR sa.HstryDateTime >= '{1}' OR ai.HstryDateTime >= '{1}') 
AND (sa.ObjectStatus = 'Deleted' OR sa.ScheduledActivityCode LIKE 'Cancelled%') 
AND COALESCE(sa.PatientSer,'') <> '' 
{3}", lngResourceKeyRV, strCaptureStart, strComplexObjectStatus, strCheckStatusSQL)

                ElseIf pTable.ToLower = "attendee" Then
                    If Settings.SchedulePullComplexObjectStatus Then
                        strComplexObjectStatus = ", a.ObjectStatus PatientLocationObjectStatus"
                        strCheckStatusSQL = "AND a.ObjectStatus = 'Deleted'"
                    End If

                    strSQL = String.Format("SELECT DISTINCT sa.PatientSer,sa.ScheduledStartTime,sa.ScheduledEndTime,ai.ActivitySer,sa.ScheduledActivitySer,sa.ObjectStatus,sa.ScheduledActivityCode,COALESCE(sa.ActivityNote,'') AS ActivityNote,ai.ActivityInstanceSer,
(SELECT MAX(v) FROM (VALUES (CONVERT(VARCHAR(16),sa.HstryDateTime,121)),(CONVERT(VARCHAR(16),ai.HstryDateTime,121)),(CONVERT(VARCHAR(16),a.HstryDateTime,121))) AS VALUE(v)) As MaxDate {2} 
FROM ScheduledActivity sa 
JOIN ActivityInstance ai on sa.ActivityInstanceSer = ai.ActivityInstanceSer 
LEFT JOIN Attendee a ON ai.ActivityInstanceSer=a.ActivityInstanceSer 
WHERE a.ResourceSer = {0} 
AND (a.HstryDateTime >= '{1}' OR sa.HstryDateTime >= '{1}' OR ai.HstryDateTime >= '{1}') 
AND (sa.ObjectStatus = 'Deleted' OR sa.ScheduledActivityCode LIKE 'Cancelled%') 
AND COALESCE(sa.PatientSer,'') <> '' 
{3}", lngResourceKeyRV, strCaptureStart, strComplexObjectStatus, strCheckStatusSQL)

                End If
            Else
                If Not blnPullOutages Then
                    strScheduledActivity = String.Format("{0} AND   sa.PatientSer IS NOT NULL  ", vbNewLine)
                Else
                    strScheduledActivity = ""
                End If

                ' Non-EMR systems only look for 'Cancelled%' codes, with the history time inside
                ' the window from {1} to {2}.
                If pTable.ToLower = "patientlocation" Then
                    strSQL = String.Format("SELECT sa.*, ai.ActivitySer 
FROM ScheduledActivity sa,PatientLocation pl, ActivityInstance ai 
WHERE pl.ScheduledActivitySer=sa.ScheduledActivitySer 
AND sa.ActivityInstanceSer = ai.ActivityInstanceSer 
AND pl.ResourceSer = {0} 
AND pl.HstryDateTime >= '{1}' 
AND pl.HstryDateTime <= '{2}' 
AND sa.ScheduledStartTime >= '{1}' 
AND sa.ScheduledActivityCode LIKE 'Cancelled%' {3}", lngResourceKeyRV, strCaptureStart, strCaptureEnd, strScheduledActivity)

                ElseIf pTable.ToLower = "attendee" Then
                    strSQL = String.Format("SELECT sa.*, ai.ActivitySer 
FROM ScheduledActivity sa, Attendee a, ActivityInstance ai 
WHERE a.ActivityInstanceSer = sa.ActivityInstanceSer 
AND sa.ActivityInstanceSer = ai.ActivityInstanceSer 
AND a.ResourceSer = {0} 
AND a.HstryDateTime >= '{1}' 
AND a.HstryDateTime <= '{2}' 
AND sa.ScheduledStartTime >= '{1}' 
AND sa.ScheduledActivityCode LIKE 'Cancelled%' {3} ", lngResourceKeyRV, strCaptureStart, strCaptureEnd, strScheduledActivity)

                End If

            End If

            ' Uses the same ordering rule as the pull query: MaxDate for EMR, start time
            ' otherwise.
            strSQL = String.Concat(strSQL, " ", If(Settings.RVSystem = enumDatabaseRef.Varian_EMR, "ORDER BY MaxDate ", "ORDER BY ScheduledStartTime"))
            ShowSQL(strSQL)

            Return strSQL

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetVarisFamily_ScheduleCancelPullSQL", "", "")
            Throw

        End Try

    End Function

    Private Function GetImpacFamily_SchedulePullSQL(pdteCaptureStart As Date, pintResourceKeyRV As Integer, pblnUseStaffID As Boolean) As String

        ' Builds the per-resource ImpacFamily query. Every branch returns ResourceID, Pat_ID1,
        ' Sch_ID, Sch_Set_ID, Notes, Activity and a Status column, which the row loop reads. An
        ' initial pull filters on appointment date, and later pulls filter on edit date.
        Try
            Dim strSQL As String = ""

            Dim blnCheckSuppressed As Boolean

            ' When the INI flag is set, rows with Suppressed = 1 are excluded.
            blnCheckSuppressed = GarnolioReadINI_RV_Boolean("CheckSuppressedSched", False, 0)

            ' Column holding the resource key: Staff_ID when the resource is flagged to use staff
            ' IDs, otherwise Location.
            Dim strLocation As String = IIf(pblnUseStaffID, "Staff_ID", "Location").ToString

            Select Case Settings.RVSystem

                ' Web systems compute dteEnd as App_DtTm plus Duration_Time / 6000 minutes in
                ' integer arithmetic, so a Duration_Time of 180000 adds 30 minutes. Here {1}
                ' receives the Date value itself, written with the current culture's default
                ' format; the other branch formats it as yyyy-MM-dd.
                Case enumDatabaseRef.Circadiance_Web, enumDatabaseRef.Varian_Web
                    strSQL = String.Format(BuildSQL({"SELECT s.Notes, s.Activity, s.Sch_Set_Id, s.Sch_Id, s.App_DtTm, s.Duration_time as [Duration],", _
                                                     "    s.Pat_ID1, s.{3} as ResourceID,", _
                                                     "    CONVERT(varchar(10),s.App_DtTm,101) As [App_Date],", _
                                                     "    CONVERT(varchar(8),s.App_DtTm,108) AS [App_Time],", _
                                                     "    CASE s.SchStatus_Hist_SD WHEN 'X' THEN 'CANCELLED' ELSE '' END AS [Status],", _
                                                     "    DATEADD(MINUTE,((Duration_Time/6000)),App_DtTm) AS [dteEnd], s.Staff_ID", _
                                                     "FROM Schedule s ", _
                                                     "WHERE {3} = {0} ", _
                                                     If(Settings.IsInitialSchedulePull, "AND s.App_DtTm > '{1}' ", "AND s.Edit_DtTm > '{1}' "), _
                                                     "AND Version = 0 ", _
                                                     "AND COALESCE(s.Pat_ID1,0) > 0 ", _
                                                     "{2} "}),
                                            pintResourceKeyRV,
                                            pdteCaptureStart,
                                            IIf(blnCheckSuppressed, "AND s.Suppressed <> 1 ", "").ToString,
                                            strLocation)

                Case enumDatabaseRef.Circadiance, enumDatabaseRef.Varian
                    ' ImpacUseJoins chooses a LEFT JOIN to Admin, which keeps schedule rows with
                    ' no Admin row, or an implicit inner join, which drops them.
                    If Settings.ImpacUseJoins(True) Then
                        ' The capture start is split into a date string {1} and a time string {2},
                        ' because these systems keep edit date and edit time in separate columns.
                        strSQL = String.Format(BuildSQL({"SELECT {4} AS ResourceID, s.Pat_ID1,", _
                                                         "    s.Status, Sch_ID, Notes, CONVERT(App_Date,SQL_CHAR) AS App_Date,", _
                                                         "    CONVERT(App_Time,SQL_CHAR) AS App_Time,", _
                                                         "    MINUTE(Duration) AS DurationMin, SECOND(Duration) AS DurationSec, Sch_Set_ID, Activity ", _
                                                         "FROM Schedule s ", _
                                                         "LEFT JOIN Admin a ON s.Pat_ID1=a.Pat_ID1 ", _
                                                         "WHERE {4} = {0} ", _
                                                         If(Settings.IsInitialSchedulePull, "AND s.App_Date >= '{1}' ", "AND   (s.Edit_Date >= '{1}' " & vbNewLine & "       OR " & vbNewLine & "       (s.Edit_Date='{1}' AND s.Edit_Time >= '{2}')) "), _
                                                         "{3} "}),
                                                pintResourceKeyRV,
                                                Format(pdteCaptureStart, "yyyy-MM-dd"),
                                                Format(pdteCaptureStart, "HH:mm:ss"),
                                                IIf(blnCheckSuppressed, "AND Suppressed <> 1 ", "").ToString,
                                                strLocation)

                    Else
                        'Need to start with the outer ones first
                        'Need to loop until there are no records left
                        'Now pull the outages from the database that are relevant.
                        'The upshot of this is that we will need to run a separate loop
                        'for both. But this will mark the resource as outage but will not mark a patient (sch_id) to look at
                        strSQL = String.Format(BuildSQL({"SELECT {4} AS ResourceID, s.Pat_ID1,", _
                                                         "    s.Status, Sch_ID, Notes, App_Date,", _
                                                         "    CONVERT(App_Time,SQL_CHAR) AS App_Time,", _
                                                         "    MINUTE(Duration) AS DurationMin, SECOND(Duration) AS DurationSec, Sch_Set_ID, Activity ", _
                                                         "FROM   Schedule s, Admin a ", _
                                                         "WHERE  s.Pat_ID1 = a.Pat_ID1 ", _
                                                         "AND    s.{4} = {0} ", _
                                                         If(Settings.IsInitialSchedulePull, "AND s.App_Date >= '{1}' ", "AND    (s.Edit_Date >= '{1}' " & vbNewLine & "        OR " & vbNewLine & "        (s.Edit_date > '{1}' AND s.Edit_Time >= '{2}')) "), _
                                                         "AND    (s.Edit_Date >= '{1}' ", _
                                                         "        OR ", _
                                                         "        (s.Edit_date > '{1}' AND s.Edit_Time >= '{2}')) ", _
                                                         "{3} "}),
                                                pintResourceKeyRV,
                                                Format(pdteCaptureStart, "yyyy-MM-dd"),
                                                Format(pdteCaptureStart, "HH:mm:ss"),
                                                IIf(blnCheckSuppressed, "AND Suppressed <> 1 ", "").ToString,
                                                strLocation)

                    End If

            End Select

            Return strSQL

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetImpacFamily_SchedulePullSQL", "", "")
            Throw
        End Try

    End Function

    Private Function GetINIResourceName(pIdentifier As ePullIdentifier, pCounter As Integer) As String
        ' Reads the key ResourceNameInOC{n} or ResourceNameInRV{n}, so pCounter 0 with RV reads
        ' ResourceNameInRV0. An identifier outside the two cases returns an empty string, and
        ' callers treat an empty string as no resource.
        Try
            Dim strResourceName_INI As String = ""

            Select Case pIdentifier
                Case ePullIdentifier.OC
                    strResourceName_INI = CStrNull(GarnolioReadINI(String.Format("ResourceNameInOC{0}", pCounter), ""), "")

                Case ePullIdentifier.RV
                    strResourceName_INI = CStrNull(GarnolioReadINI(String.Format("ResourceNameInRV{0}", pCounter), ""), "")

            End Select

            Return strResourceName_INI

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetINIResourceName", "", "")
            Throw
        End Try

    End Function


#End Region

#Region "Calendar"

    ''' <summary>
    ''' Keys remembered for one pulled resource so the VarisFamily cancel pass can run after every
    ''' schedule has been saved.
    ''' </summary>
    Private Structure structCancelSchedule
        Public Property ResourceCenterID As Integer
        Public Property ResourceKeyOC As Integer
        Public Property ResourceKeyRV As Long
    End Structure

    ''' <summary>
    ''' One merged RV scheduled activity. Its scalar fields come from the first data row seen, and
    ''' Resources grows as the same activity turns up under other pulled resources.
    ''' </summary>
    Private Structure structProcessSchedule
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property ScheduledActivitySer As Long
        Public Property ObjectStatus As String
        Public Property PatientSer As Long
        Public Property ActivityNote As String
        Public Property ActivityInstanceSer As Long
        Public Property OCPatientID As Integer
        ''' <summary>
        ''' A reference list: copies of the structure share it, which is why resources can be added
        ''' through the dictionary indexer.
        ''' </summary>
        Public Property Resources As List(Of structScheduleResource)

        ''' <summary>
        ''' Missing dates fall back to #1/1/0001#, which the save pass rejects. Missing numbers fall
        ''' back to 0 and missing text to an empty string.
        ''' </summary>
        Public Sub New(pDR As DataRow, pintPatientID As Integer)
            Me.StartDate = CDateNull(pDR("ScheduledStartTime"), #1/1/0001#)
            Me.EndDate = CDateNull(pDR("ScheduledEndTime"), #1/1/0001#)
            Me.ScheduledActivitySer = CLngNull(pDR("ScheduledActivitySer"), 0)
            Me.ObjectStatus = CStrNull(pDR("ObjectStatus"), "")
            Me.PatientSer = CLngNull(pDR("PatientSer"), 0)
            Me.ActivityNote = CStrNull(pDR("ActivityNote"), "")
            Me.ActivityInstanceSer = CIntNull(pDR("ActivityInstanceSer"), 0)

            Me.OCPatientID = pintPatientID
            Me.Resources = New List(Of structScheduleResource)

        End Sub

    End Structure

    ''' <summary>
    ''' One resource attached to a merged activity, together with the RV ActivitySer used to find
    ''' its local procedure.
    ''' </summary>
    Private Structure structScheduleResource
        Public Property ResourceCenterID As Integer
        Public Property ResourceKeyOC As Integer
        Public Property ActivitySer As Long

    End Structure


    Private Function GetStaffKeyRV(pResourceName As String) As Integer
        ' Finds the RV key for a resource name. For ImpacFamily it matches Staff initials or last
        ' name; for VarisFamily it matches Machine.MachineId. Returns 0 when nothing matches or
        ' the family is neither of these.
        Try
            Dim strSQL As String = ""
            Dim intReturn As Integer

            Select Case Settings.RVFamily

                Case clsSettings.eRVFamily.ImpacFamily
                    ' Two SELECTs joined with UNION ALL: one matching trimmed initials, the other
                    ' trimmed last name. Only the first returned row is used.
                    strSQL = String.Format("SELECT Staff_ID FROM Staff WHERE RTrim(LTrim(Initials))='{0}' {1}" & _
                                           "UNION ALL {1}" & _
                                           "SELECT Staff_ID FROM Staff WHERE RTrim(LTrim(Last_Name))='{0}' ",
                                           Replace(pResourceName, "'", "''"), vbNewLine)

                    ' The appended condition is attached to the WHERE of the last SELECT, the
                    ' last-name match.
                    If Settings.RVSystem = enumDatabaseRef.Circadiance_Web Then
                        strSQL &= vbNewLine & " AND (Deleted=0 AND Status_inactive = 0) "
                    End If

                    Using dt As DataTable = GetRVDT(strSQL, Settings, 0, 120, False)
                        If dt IsNot Nothing Then
                            'no need to check if more are added because it is the same person
                            If dt.Rows.Count > 0 Then
                                intReturn = CIntNull(dt.Rows(0).Item("Staff_ID"), 0)
                            End If
                        End If
                    End Using

                ' Single quotes in the name are doubled before the name is embedded in the SQL
                ' text.
                Case clsSettings.eRVFamily.VarisFamily
                    'should be using the Machine table to get the name
                    strSQL = String.Format("SELECT * From Machine WHERE MachineId ='{0}'", Replace(pResourceName, "'", "''"))

                    'Use RVF function to get RS
                    Using dt As DataTable = GetRVDT(strSQL, Settings, 0, 120, False)
                        If dt IsNot Nothing Then
                            'no need to check if more are added because it is the same person
                            If dt.Rows.Count > 0 Then
                                intReturn = CIntNull(dt.Rows(0).Item("ResourceSer"), 0)
                            End If
                        End If
                    End Using

            End Select

            Return intReturn

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetRVStaffKey", "", "")
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Returns the local resource ID whose trimmed strResource equals the trimmed name. Callers
    ''' treat 0 as no match.
    ''' </summary>
    Private Function GetResourceKeyOC(pResourceName As String) As Integer
        Try
            Dim strSQL As String = String.Format("SELECT lngResourceID FROM tblResource WHERE RTrim(LTrim(strResource)) = '{0}' ", Replace(pResourceName.Trim, "'", "''"))
            Dim insResourceID As Integer = GetFieldValue(Of Integer)("lngResourceID", enumDatabaseRef.OncoChart, strSQL)

            Return insResourceID

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetResourceKeyOC", "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetResourceKeyOC, returning the resource's center. Callers treat 0 as no
    ''' match.
    ''' </summary>
    Private Function GetResourceCenterOC(pResourceName As String) As Integer
        Try
            Dim strSQL As String = String.Format("SELECT lngCenterID FROM tblResource WHERE RTrim(LTrim(strResource)) = '{0}' ", Replace(pResourceName.Trim, "'", "''"))
            Dim lngCenterID_OC As Integer = GetFieldValue(Of Integer)("lngCenterID", enumDatabaseRef.OncoChart, strSQL)

            Return lngCenterID_OC

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetResourceCenterOC", "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the minutes and then the seconds to the start time. A part that is 0 or negative is
    ''' ignored, so a duration of 0 minutes and 0 seconds returns the start unchanged.
    ''' </summary>
    Private Function GetLantisScheduleEndTime(pApp_Date As DateTime, pMin As Integer, pSec As Integer) As DateTime
        Try
            Dim dteApp As DateTime = pApp_Date

            GarnolioLog(String.Format("Time before step 1 (adding {0} minutes) {1}", pMin, dteApp), "", "")
            If pMin > 0 Then dteApp = dteApp.AddMinutes(pMin)

            GarnolioLog(String.Format("Time before step 2 (adding {0} seconds) {1}", pSec, dteApp), "", "")
            If pSec > 0 Then dteApp = dteApp.AddSeconds(pSec)

            GarnolioLog(String.Format("Final total end date {0}", dteApp), "", "")

            Return dteApp

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetLantisScheduleEndTime", "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Finds the local schedule carrying an RV ScheduledActivitySer. The center filter is added
    ''' only in overlap mode with a positive center ID, since then several centers can hold the same
    ''' RV activity.
    ''' </summary>
    Private Function GetOCScheduleID_FromAriaScheduleID(pScheduledActivitySer As Integer, Optional pintCenterID As Integer = 0) As Integer

        Try
            Dim strSQL As String = _
                String.Format("SELECT lngScheduleID FROM tblSchedule WHERE lngScheduledActivitySer = {0} {1}", _
                              pScheduledActivitySer, _
                              If(Settings.RVOverlap AndAlso pintCenterID > 0, " AND lngCenterID = " & pintCenterID, ""))

            Dim intScheduleID = GetFieldValue(Of Integer)("lngScheduleID", enumDatabaseRef.OncoChart, strSQL)

            'Return to call
            Return intScheduleID

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetOCScheduleID_FromAriaScheduleID", "", "")
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Matches the RV ID against both lngSch_ID and lngSch_Set_ID and returns the first row's
    ''' lngScheduleID, or 0 when the table is Nothing or empty.
    ''' </summary>
    Private Function GetOncochartScheduleIDFromLantisSch_ID(pintSch_ID As Integer) As Integer
        Dim lngReturn As Integer = 0
        Try
            Dim strSQL As String = String.Format("SELECT lngScheduleID FROM tblSchedule WHERE lngSch_ID = {0} OR lngSch_Set_ID = {0}", pintSch_ID)
            Using dt As DataTable = clsDataAccess.GetDT(enumDatabaseRef.OncoChart, strSQL, -1)
                If dt Is Nothing Then Return 0
                If dt.Rows.Count < 1 Then Return 0
                lngReturn = CIntNull(dt.Rows(0).Item("lngScheduleID"), 0)
            End Using
            Return lngReturn
        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetOncochartScheduleIDFromLantisSch_ID", "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Finds an active local schedule by lngSch_Id. With pblnExcludeCanceled True, rows that have
    ''' dteCanceled set are ignored. On an exception it logs and falls through without a Return, so
    ''' it yields the Integer default of 0, which the caller reads as no match.
    ''' </summary>
    Private Function GetOCScheduleID_FromImpac(pScheduledActivitySer As Integer, Optional pblnExcludeCanceled As Boolean = True) As Integer

        Try
            Dim strSQL As String = _
                "SELECT lngScheduleID FROM tblSchedule WHERE lngSch_Id = " & pScheduledActivitySer & If(pblnExcludeCanceled, " AND dteCanceled IS NULL", "")

            ShowSQL(strSQL)

            Return GetFieldValue(Of Integer)("lngScheduleID", enumDatabaseRef.OncoChart, strSQL)

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetOCScheduleID_FromImpac", "", "")

        End Try

    End Function

    ''' <summary>
    ''' Joins date and time with a space and parses the result. Text that cannot be parsed gives
    ''' #1/1/0001#.
    ''' </summary>
    Private Function GetImpacCombinedDateTime(pDate As String, pTime As String) As DateTime
        Try
            Dim tempDate As String = String.Format("{0} {1}", pDate, pTime)

            GarnolioLog(String.Format("Combined {0} and {1} to get {2}", pDate, pTime, tempDate), "", "")

            Return CDateNull(tempDate, #1/1/0001#)

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetImpacCombinedDateTime", "", "")
            Throw
        End Try
    End Function


    ''' <summary>
    ''' COALESCE makes a NULL flag read as False, so only an explicit 1 selects Staff_ID matching.
    ''' </summary>
    Private Function ResourceUsesStaffID(pResourceID As Integer) As Boolean
        Try
            Dim strSQL As String = String.Format("SELECT COALESCE(blnGarnoLioUseStaffID,0) AS blnGarnoLioUseStaffID FROM tblResource WHERE lngResourceID = {0}",
                                                 pResourceID)

            Dim blnAnswer As Boolean = GetFieldValue(Of Boolean)("blnGarnoLioUseStaffID", enumDatabaseRef.OncoChart, strSQL)

            Return blnAnswer

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "ResourceUsesStaffID", "", "")
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Resolves a resource name to an RV ResourceSer by searching the machine, doctor, staff and
    ''' auxiliary names and IDs, and for Varian_EMR also venue names. UNION drops duplicate pairs,
    ''' and the first row's ResourceSer is returned, or 0 when nothing matches.
    ''' </summary>
    Private Function GetResourceSer_FromOCResourceName(pVARISResName As String) As Long
        Try
            Dim lngResourceSer As Long = 0
            Dim strSQL As String = ""

            Select Case Settings.RVSystem
                Case enumDatabaseRef.Varis, enumDatabaseRef.Varis_Web, enumDatabaseRef.Varian_Web
                    strSQL = String.Format("SELECT r.ResourceSer,ids.ResourceName 
FROM Resource r JOIN (SELECT ResourceSer,MachineId           AS ResourceName FROM Machine 
    UNION SELECT ResourceSer,AliasName     AS ResourceName FROM Doctor 
    UNION SELECT ResourceSer,DoctorId      AS ResourceName FROM Doctor 
    UNION SELECT ResourceSer,AliasName     AS ResourceName FROM Staff 
    UNION SELECT ResourceSer,StaffId       AS ResourceName FROM Staff 
    UNION SELECT ResourceSer,AuxiliaryName AS ResourceName FROM Auxiliary 
    UNION SELECT ResourceSer,AuxiliaryId   AS ResourceName FROM Auxiliary) ids ON ids.ResourceSer=r.ResourceSer 
WHERE ResourceName ='{0}' 
GROUP BY r.ResourceSer,ids.ResourceName", Replace(pVARISResName.Trim, "'", "''"))

                Case enumDatabaseRef.Varian_EMR
                    strSQL = String.Format("SELECT r.ResourceSer,ids.ResourceName 
FROM Resource r JOIN (SELECT ResourceSer,MachineId           AS ResourceName FROM Machine 
    UNION SELECT ResourceSer,AliasName     AS ResourceName FROM Doctor 
    UNION SELECT ResourceSer,DoctorId      AS ResourceName FROM Doctor 
    UNION SELECT ResourceSer,AliasName     AS ResourceName FROM Staff 
    UNION SELECT ResourceSer,StaffId       AS ResourceName FROM Staff 
    UNION SELECT ResourceSer,AuxiliaryName AS ResourceName FROM Auxiliary 
    UNION SELECT ResourceSer, AuxiliaryId   AS ResourceName FROM Auxiliary 
    UNION SELECT ResourceSer, VenueName    AS ResourceName FROM Venue) ids ON ids.ResourceSer=r.ResourceSer 
WHERE ResourceName ='{0}'", Replace(pVARISResName.Trim, "'", "''"))

            End Select

            'Lets even do a check if there are multiple records
            ShowSQL(strSQL)
            Using dt As DataTable = GetRVDT(strSQL, Settings, 0, 120, False)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        lngResourceSer = clsSharedMethod.CLngNull(dt.Rows(0).Item("ResourceSer"), 0)
                    End If
                End If
            End Using

            Return lngResourceSer

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetResourceSer_FromOCResourceName", "", "")
            Throw

        End Try

    End Function

    ''' <summary>
    ''' In overlap mode the ActivitySer is first translated through tblGarnoLio_ProcedureMapping
    ''' into a local procedure ID. That ID is then searched for in lngActivityID_VARIS, which
    ''' MapScheduleResources_Varis sets to the procedure's own ID. Without overlap, the ActivitySer
    ''' is searched for directly. Errors are logged and give 0.
    ''' </summary>
    Private Function GetProcedureCodeFromActivitySer(pActivitySer As Long) As Integer
        Try
            If Settings.RVOverlap Then
                pActivitySer = GetProcedureMappingID(plngRVValue:=pActivitySer)
            End If

            If pActivitySer = 0 Then Return 0

            Dim strSQL As String = String.Format("SELECT lngProcedureID FROM tblResource_Procedure WHERE lngActivityID_VARIS = {0}", pActivitySer)
            Return GetFieldValue(Of Integer)("lngProcedureID", enumDatabaseRef.OncoChart, strSQL)
        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetProcedureCodeFromActivitySer", "", "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the mapped local ID for an RV activity. On an exception it logs and returns the
    ''' uninitialised default, 0.
    ''' </summary>
    Private Function GetProcedureMappingID(plngRVValue As Long) As Integer
        Dim intReturn As Integer
        Try
            Dim strSQL As String = String.Format("SELECT lngOncoChartID FROM tblGarnoLio_ProcedureMapping WHERE lngOriginalID = {0} AND lngRVID = {1}",
                                                 plngRVValue, Settings.RVID)

            intReturn = GetFieldValue(Of Integer)("lngOncoChartID", enumDatabaseRef.OncoChart, strSQL)

        Catch ex As Exception
            LogError(ex, "GarnoLio", "GetMappingValue", "", "")
        End Try
        Return intReturn
    End Function

    ''' <summary>
    ''' Asks the RV server for its current time using the dialect of each system, GETDATE() or
    ''' Now(), and returns it as yyyy-MM-dd HH:mm:ss text for use as the capture end.
    ''' </summary>
    Private Function GetFormattedCurrentRVDate() As String
        Try
            Dim strSQL As String = ""
            Dim dteReturn As Date = Nothing

            Select Case Settings.RVFamily

                Case clsSettings.eRVFamily.ImpacFamily

                    If Settings.RVSystem = enumDatabaseRef.Circadiance_Web Then
                        strSQL = "SELECT GETDATE() AS MyDate"
                    Else
                        strSQL = "SELECT Now() AS MyDate"
                    End If

                Case clsSettings.eRVFamily.VarisFamily
                    strSQL = "SELECT GetDate() AS MyDate"

            End Select

            dteReturn = CDateNull(GetFieldValue_RV("MyDate", strSQL, Settings, False), #1/1/0001#)

            Return Format(dteReturn, "yyyy-MM-dd HH:mm:ss")

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "GetFormattedCurrentRVDate", "", "")
            Throw

        End Try


    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Attaches one procedure to an appointment for a resource. It exits with a log entry when the
    ''' procedure key is 0 or less or when the patient or appointment is Nothing.
    ''' </summary>
    Private Sub UpdateResourceProcedures(pPat As clsPatient, pAppt As clsScheduleManager.clsAppointment, pProcedureKey As Integer, pResourceID As Integer)

        Try
            If pProcedureKey <= 0 Then
                GarnolioLog("modSchedulePull.UpdateResourceProcedures: No activity id supplied. The routine will now exit.", "", "")
                Exit Sub
            End If

            If pPat Is Nothing Then
                GarnolioLog("modSchedulePull.UpdateResourceProcedures: No patient selected. The routine will now exit.", "", "")
                Exit Sub
            End If

            If pAppt Is Nothing Then
                GarnolioLog("modSchedulePull.UpdateResourceProcedures: No appointment object provided. The routine will now exit.", "", "")
                Exit Sub
            End If

            'Set the procedure for the appointment
            GarnolioLog(String.Format("Refresh schedule procedures for the schedule id {0}", pAppt.ScheduleID), "", "")
            pAppt.AddAdditionalResource(pResourceID, pProcedureKey)


        Catch ex As Exception
            LogError(ex, "modSchedulePull", "UpdateResourceProcedures", "", "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads dteStart of a local schedule. On an exception it logs and returns #1/1/0001#.
    ''' </summary>
    Private Function GetScheduleStartDate(pScheduleID As Long) As Date

        Try
            Dim strSQL As String
            Dim dteReturn As Date

            strSQL = String.Format("SELECT dteStart FROM tblSchedule WHERE lngScheduleID={0}", pScheduleID)

            dteReturn = clsDataAccess.GetFieldValue(Of Date)("dteStart", enumDatabaseRef.OncoChart, strSQL)

            Return dteReturn

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "UpdateResourceProcedures", "", "")
            Return #1/1/0001#
        End Try

    End Function

    ''' <summary>
    ''' Marks one local schedule as cancelled with a direct UPDATE. IDs below 1 are rejected with a
    ''' log entry.
    ''' </summary>
    Private Sub CancelScheduleRow(pintScheduleID As Integer,
                                  pblnCanceled As Boolean,
                                  pdteCanceled As DateTime,
                                  pstrCancelReason As String)
        Try
            If pintScheduleID < 1 Then
                GarnolioLog("No schedule id was provided to cancel the schedule item. The schedule id is required", "", "")
                Exit Sub
            End If

            'save the ONCOCHART values
            Dim strSql As String = String.Format(BuildSQL({"UPDATE tblSchedule",
                                                           "SET blnCanceled = {0}, dteCanceled ='{1}', lngCanceledUserID = {2}, strCancelReason = '{3}'",
                                                           "WHERE lngScheduleID = {4}"}),
                                                 CByte(pblnCanceled),
                                                 Format(pdteCanceled, "yyyy-MM-dd HH:mm"),
                                                 MyGlobals.UserID,
                                                 clsSharedMethod.Clean(pstrCancelReason),
                                                 pintScheduleID)

            ' The cancel time is written to the minute (yyyy-MM-dd HH:mm), the cancelling user is
            ' MyGlobals.UserID, and the reason passes through Clean before it is placed in quotes.
            ShowSQL(strSql)

            'Execute
            SQLExecCmd(enumDatabaseRef.OncoChart,
                       strSql, SQLExecutionType.NonQuery, -1, True, False)

        Catch ex As Exception
            LogError(ex, "modSchedulePull", "CancelScheduleRow", "", "")
            Throw
        End Try
    End Sub

#End Region

End Module
