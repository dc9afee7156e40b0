Option Strict Off
Option Explicit On

Imports onco.data

Partial Module modPatientPull

    ''' <summary>
    ''' Percent threshold. The capture date moves forward only when the failure rate is strictly
    ''' below this. For example, 14 failures out of 100 rows is 14%, so the date advances; 15 out of
    ''' 100 is 15%, so it does not.
    ''' </summary>
    Private Const FAILURE_RATE As Integer = 15
#Region "Properties / Variables"
    Private m_oSettings As clsSettings
    Private m_lngCenterCount As Long
    Public Property CenterCount As Long
        Get
            Return m_lngCenterCount
        End Get
        Set(value As Long)
            m_lngCenterCount = value
        End Set
    End Property
    Private m_lstCenterMap As New Dictionary(Of Integer, String)
    Public Property CenterMap As Dictionary(Of Integer, String)
        Get
            Return m_lstCenterMap
        End Get
        Set(value As Dictionary(Of Integer, String))
            m_lstCenterMap = value
        End Set
    End Property
    Private m_strCenterIDMap As String
    Public Property CenterIDMap() As String
        Get
            Return m_strCenterIDMap
        End Get
        Set(ByVal value As String)
            m_strCenterIDMap = value
        End Set
    End Property
#End Region

#Region "Main Patient Pulls"
    ''' <summary>
    ''' BuildCenterMap runs first because the save paths depend on it. Systems outside both Case
    ''' lists import nothing, but the patient list still refreshes.
    ''' </summary>
    Public Sub PullPatients()
        Try


            BuildCenterMap()

            Select Case GarnoLio.Settings.RVSystem
                Case onco.data.clsDataAccess.enumDatabaseRef.VarisVision, onco.data.clsDataAccess.enumDatabaseRef.VarisSQL, onco.data.clsDataAccess.enumDatabaseRef.Varis, onco.data.clsDataAccess.enumDatabaseRef.VarisAria
                    If GarnoLio.Settings.IsInitialPatientPull Then
                        InitialPatientPull_VarisFamily()
                    Else
                        PullPatientsFromVarisFamily()
                    End If
                Case onco.data.clsDataAccess.enumDatabaseRef.Aria, onco.data.clsDataAccess.enumDatabaseRef.RadOnc, onco.data.clsDataAccess.enumDatabaseRef.RadOncTX
                    If GarnoLio.Settings.IsInitialPatientPull Then
                        InitialPatientPull_ImpacFamily()
                    Else
                        PullPatientsFromImpacFamily()
                    End If
            End Select

        Catch ex As Exception
            Throw
        Finally
            ' The refresh runs even when the pull throws.
            onco.presentation.clsPatient.RefreshAll(True)
        End Try

    End Sub

    ''' <summary>
    ''' The result is the earliest of the patient, address and payor times that are strictly later
    ''' than pCaptureTime. For example, with capture 10:00, patient 09:00, address 11:00 and payor
    ''' 10:30, the result is 10:30. A time equal to pCaptureTime is not counted.
    ''' </summary>
    Private Function ChoosePatientPullUpdateDate(ByVal pPatientTime As DateTime, ByVal pPatientAddressTime As DateTime, ByVal pPatientPayorTime As DateTime, ByVal pCaptureTime As DateTime) As DateTime
        '<summary>
        'Depending on which arguments are passed in, the function will return a DateTime value.
        'Of the patient, address and payor times that are newer than pCaptureTime (the date presently in ONCO_ADMIN),
        'the earliest is returned. If none is newer, pCaptureTime is returned.
        '</summary>
        Try
            'only allow timestamps that are newer than the capture time
            Dim ltUseTimeList As New List(Of DateTime)

            If pPatientTime > pCaptureTime Then
                ltUseTimeList.Add(pPatientTime)
            End If

            If pPatientAddressTime > pCaptureTime Then
                ltUseTimeList.Add(pPatientAddressTime)
            End If

            If pPatientPayorTime > pCaptureTime Then
                ltUseTimeList.Add(pPatientPayorTime)
            End If

            'too many cases to list here, simply return pCaptureTime
            If ltUseTimeList.Count = 0 Then
                Return pCaptureTime
            End If

            'there is just one value in the list. Return that 
            If ltUseTimeList.Count = 1 Then
                Return ltUseTimeList(0)
            End If

            'sorts in ascending order. The earliest time is first.
            ltUseTimeList.Sort()
            Return ltUseTimeList(0)

        Catch ex As Exception
            ' On any error the unchanged capture time is returned, so no date is skipped.
            clsSharedMethod.GarnolioLog("There was a problem determining the UpdateDate. Returning the original capture date.", "", "")
            Return pCaptureTime
        End Try
    End Function

    Private Function SaveDemographics(pPat As onco.presentation.clsPatient, pdr As DataRow, pprocessType As ePullType) As Boolean

        Try
            Select Case GarnoLio.Settings.RVFamily
                Case clsSettings.eRVFamily.ImpacFamily
                    Return SaveDemographics_ImpacFamily(pPat, pdr, pprocessType)

                Case clsSettings.eRVFamily.VarisFamily
                    Return SaveDemographics_VarisFamily(pPat, pdr, pprocessType)

                Case clsSettings.eRVFamily.Elekta
                    ' Elekta reports success without saving anything. Any other family falls
                    ' through to End Function and returns False.
                    Return True

            End Select
        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "SaveDemographics", "", "")
            Return False
        End Try

    End Function

#Region "Varis Patient Pull"

    Private Sub PullPatientsFromVarisFamily()
        Try
            ' The stored date is replaced by server time taken before the query minus 15 minutes.
            ' Rows changed during or just before this run are read again next time. Those rows are
            ' found by IsPatientInOC and go down the edit path instead of being added twice.
            Dim ldtLastCaptureDate As Date = GarnoLio.GetPreviousCaptureDate(clsSettings.eCapturedDates.PatientPull, False)
            Dim lblnSuccess As Boolean = False

            'Get the time before sql
            Dim ldtBeforeWork = onco.data.clsSharedMethod.SysNow(onco.data.clsSharedMethod.eSysDateType.LocServer)

            'Time for a 15 minute lag
            ldtBeforeWork = ldtBeforeWork.AddMinutes(-15)

            Using ldt As DataTable = GarnoLio.GetRVDT(GetPatientPullSQL_VarisFamily(ldtLastCaptureDate), GarnoLio.Settings, 0, 120, False)
                If Not ldt Is Nothing Then
                    If ldt.Rows.Count > 0 Then lblnSuccess = True
                    Dim failedToProcessPatients As New List(Of String)
                    For Each ldr As DataRow In ldt.Rows
                        If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                            onco.data.clsSharedMethod.GarnolioLog("Cancelled Patient Pull", "", "")

                            're-set for safety
                            lblnSuccess = False
                            Exit For
                        End If


                        ' Rows with a blank SSN are skipped unless FillBlankSSN is on. This test
                        ' reads the row's SSN even when GenerateSSNs will replace it later.
                        If clsSharedMethod.CStrNull(ldr("SSN"), "") <> "" OrElse GarnoLio.Settings.FillBlankSSN Then
                            'success is true when no error was encountered
                            If Not ProcessPatientFromVarisFamily(ldr) Then
                                clsSharedMethod.GarnolioLog(String.Format("Failed to process patient {0}", clsSharedMethod.CStrNull(ldr("PatID"), "")), "", "")
                                failedToProcessPatients.Add(clsSharedMethod.CStrNull(ldr("PatID"), ""))
                            End If
                        End If
                    Next
                    ' This is False when the query returned no rows or the run was cancelled. In
                    ' either case the previous capture date is kept.
                    If lblnSuccess Then
                        ' Both counts are integers, but VB's "/" returns a Double, so nothing
                        ' truncates. The denominator includes rows skipped for a blank SSN, which
                        ' never count as failures. For example, 3 failures in 20 rows gives 15.0,
                        ' so the date is kept.
                        Dim failurerate As Single = (failedToProcessPatients.Count / ldt.Rows.Count) * 100
                        If failurerate < FAILURE_RATE Then
                            clsSharedMethod.GarnolioLog(String.Format("Updating the capture date to {0}", ldtBeforeWork), "", "")
                            GarnoLio.UpdateDate(clsSettings.eCapturedDates.PatientPull, GarnoLio.Settings.RVID, ldtBeforeWork)
                        Else
                            clsSharedMethod.GarnolioLog(String.Format(GarnoLio.BuildSQL("Failure rate: {0}%", _
                                                                                            "The following patients failed to process so the capture date has not been updated:", _
                                                                                            vbTab & "{1}"), _
                                                                        failurerate, Join(failedToProcessPatients.ToArray(), ", ")), "", "")
                        End If
                    End If
                Else
                    onco.data.clsSharedMethod.GarnolioLog("PatientPull: Datatable is nothing.", "", "")
                End If
            End Using

        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "PullPatientsFromVarisFamily", "", "")
            Throw
        End Try

    End Sub

    Private Function ProcessPatientFromVarisFamily(p_dr As DataRow) As Boolean

        Dim lpat As onco.presentation.clsPatient = Nothing
        Dim lpullType As ePullType = ePullType.Add

        Try
            Dim lblnpatLocked As Boolean = False
            Dim lstrLockingUser As String = ""
            Dim llngPatientKey As Long = 0

            Dim patID As String = clsSharedMethod.CStrNull(p_dr("PatID"), "")
            Dim patID2 As String = clsSharedMethod.CStrNull(p_dr("PatID2"), "")
            Dim acctNum As String = clsSharedMethod.CStrNull(p_dr("AcctNum"), "")
            Dim RVID As String = clsSharedMethod.CStrNull(p_dr(GarnoLio.Settings.RVIDField), "")
            Dim lintPatID As Integer = 0
            Dim lstrSSN As String = ""

            ' Add or edit is decided by the RVIDField value. The edit lookup at
            ' GetPatientIDFromMappingID uses the same value.
            If GarnoLio.IsPatientInOC(clsSharedMethod.CStrNull(p_dr(GarnoLio.Settings.RVIDField), "")) Then
                lpullType = ePullType.Edit
            End If

            If lpullType = ePullType.Add Then
                '* Add a new patient
                lpat = onco.presentation.clsPatient.GetNewPatient

                'Get SSN
                'Either generate the next SSN or use the SSN of the row
                If GarnoLio.Settings.GenerateSSNs Then
                    ' With GenerateSSNs on, the row's SSN is ignored for new patients. Edits keep
                    ' the SSN already stored.
                    lstrSSN = onco.business.clsPatientView.CalculateNextSSN(True)
                Else
                    lstrSSN = FormatSSN(clsSharedMethod.CStrNull(p_dr("SSN"), ""))
                End If

                With lpat.PatientView
                    .SSN = lstrSSN
                    .PrimaryID = patID
                    .RVID = RVID

                    '*   Pull in patient identifiers on add. We need to do this here
                    '*   for edits in the off chance they are different than what we have in ONCOCHART.
                    If patID2 <> "" Then
                        .SecondaryID = patID2
                    End If
                    If acctNum <> "" Then
                        .AccountNum = acctNum
                    End If
                End With
            Else
                lintPatID = GarnoLio.GetPatientIDFromMappingID(RVID, "", "")
                If lintPatID > 0 Then
                    lpat = onco.presentation.clsPatient.GetPatient(lintPatID, False)
                    With lpat.PatientView
                        If patID2 <> "" Then .SecondaryID = patID2
                        If acctNum <> "" Then .AccountNum = acctNum
                        lstrSSN = .SSN
                    End With
                Else
                    ' An existing patient whose mapping returns no ID is reported as a failure,
                    ' not added again.
                    Return False
                End If
            End If
            If Not ValidatePatPullCredentials(lstrSSN, RVID, patID) Then
                'If patient is bad to process quit processing
                Return False
            End If

            If SaveDemographics(lpat, p_dr, lpullType) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "ProcessPatientFromVarisFamily", "", "")
            Throw
        Finally
            'make sure to release any object we may have opened
            If lpullType = ePullType.Add AndAlso lpat IsNot Nothing Then
                lpat.Release(False)
                lpat = Nothing
            End If
        End Try

    End Function

    Private Function GetPatientPullSQL_VarisFamily(pCaptureDate As Date) As String
        Try

            Dim strIgnoreSSNs As String = ""
            Dim primaryid As String = GarnoLio.Settings.RVPrimaryIDField
            Dim secondaryid As String = GarnoLio.Settings.RVSecondaryIDField
            Dim acctnum As String = GarnoLio.Settings.RVAcctNumField
            Dim strSal As String = ""

            ' IgnoreSSNs is pasted as-is inside NOT IN (...), so the setting must already be a
            ' valid SQL value list.
            If GarnoLio.Settings.IgnoreSSNs <> "" Then
                strIgnoreSSNs = String.Format(" AND SSN NOT IN ({0}) ", GarnoLio.Settings.IgnoreSSNs)
            Else
                strIgnoreSSNs = ""
            End If

            ' This condition must be built before blank field names are swapped for ''. Otherwise
            ' the Trim test would pass and the clause would become COALESCE('', '') <> '', which
            ' matches no row.
            Dim strPrimaryIDCondition As String = If(GarnoLio.Settings.RequirePrimaryID AndAlso primaryid.Trim <> "", " AND COALESCE(" & primaryid & ", '') <> '' ", "")

            'null the variables just incase the primaryid and/or secondaryid may be null
            If primaryid = "" OrElse primaryid = " " Then
                primaryid = "''"
            End If
            If secondaryid = "" OrElse secondaryid = " " Then
                secondaryid = "''"
            End If
            If acctnum = "" OrElse acctnum = " " Then
                acctnum = "''"
            End If

            '***
            'Build the sql
            strSal = String.Format("SELECT DISTINCT A.PatientSer AS Ser,COALESCE(A.SSN,'') AS SSN,COALESCE({0},'') AS PatID,COALESCE({1},'') AS PatID2, COALESCE({2},'') AS AcctNum,
                A.Sex,A.DateOfBirth,A.CreationDate,A.LastName,A.FirstName,A.MiddleName, A.{6} 
FROM Patient A 
LEFT JOIN PatientAddress AB ON AB.PatientSer = A.PatientSer 
LEFT JOIN Address B ON B.AddressSer=AB.AddressSer 
LEFT JOIN PatientPayor C ON C.PatientSer = A.PatientSer 
 
WHERE A.PatientType = 'ActivePatient' 
AND (A.HstryDateTime  >= '{3}' OR 
AB.HstryDateTime >= '{3}' OR 
C.HstryDateTime  >= '{3}') 
{4}{5} ORDER BY Ser ", primaryid, secondaryid, acctnum, pCaptureDate, strIgnoreSSNs, strPrimaryIDCondition, GarnoLio.Settings.RVIDField)
            GarnoLio.ShowSQL(strSal)
            GetPatientPullSQL_VarisFamily = strSal
        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "GetPatientPullSQL_VarisFamily", "", "")
            Throw
        End Try
    End Function

    Private Sub InitialPatientPull_VarisFamily()

        Try
            Dim strIgnoreSSNs As String = ""
            Dim primaryid As String = GarnoLio.Settings.RVPrimaryIDField
            Dim secondaryid As String = GarnoLio.Settings.RVSecondaryIDField
            Dim acctnum As String = GarnoLio.Settings.RVAcctNumField
            Dim rvid As String = GarnoLio.Settings.RVIDField
            Dim strSal As String = ""
            Dim incVal As Integer = GarnoLio.Settings.InitialPullNumberPerBatch
            Dim creationDateCriteria As String
            Dim lastPatientSer As Integer

            If GarnoLio.Settings.IgnoreSSNs <> "" Then
                strIgnoreSSNs = String.Format(" AND SSN NOT IN ({0}) ", GarnoLio.Settings.IgnoreSSNs)
            Else
                strIgnoreSSNs = ""
            End If


            '2018-02-06 Add Creation Date option
            If GarnoLio.Settings.InitialPullCreationDate > clsSharedMethod.NULLDATE Then
                creationDateCriteria = String.Format(" AND CreationDate >= '{0}' ", GarnoLio.Settings.InitialPullCreationDate)
            Else
                creationDateCriteria = ""
            End If

            Dim strPrimaryIDCondition As String = If(GarnoLio.Settings.RequirePrimaryID AndAlso primaryid.Trim <> "", " AND COALESCE(" & primaryid & ", '') <> '' ", "")

            'null the variables just incase the primaryid and/or secondaryid may be null
            If primaryid = "" OrElse primaryid = " " Then
                primaryid = "''"
            End If
            If secondaryid = "" OrElse secondaryid = " " Then
                secondaryid = "''"
            End If
            If acctnum = "" OrElse acctnum = " " Then
                acctnum = "''"
            End If

            clsSharedMethod.GarnolioLog_Format("These settings are being used for the initial patient pull: |RequirePrimaryID: {0} |RVPrimaryIDField: {1} |RequirePrimaryID Condition: {2} |CreationDate Condition: {3}".Replace("|", vbCrLf), GarnoLio.Settings.RequirePrimaryID, primaryid, strPrimaryIDCondition, creationDateCriteria)

            '***
            'Build the sql
            strSal = "SELECT DISTINCT TOP " & incVal & " A.PatientSer AS Ser, " & _
                "COALESCE(A.SSN,'') AS SSN, COALESCE({0},'') AS PatID, COALESCE({1},'') AS PatID2, COALESCE({2},'') AS AcctNum, " & vbCrLf & _
                "    A.Sex, A.DateOfBirth, A.CreationDate, A.LastName, A.FirstName, A.MiddleName, A.{7} " & vbCrLf & _
                "FROM Patient A " & vbCrLf & _
                "LEFT JOIN PatientAddress AB ON AB.PatientSer = A.PatientSer " & vbCrLf & _
                "LEFT JOIN Address B ON B.AddressSer = AB.AddressSer " & vbCrLf & _
                "LEFT JOIN PatientPayor C ON C.PatientSer = A.PatientSer " & vbCrLf & _
                "WHERE A.PatientType = 'ActivePatient' AND A.PatientSer > {3} {4} {5} {6} ORDER BY Ser"

            ' Batches are paged by serial. Each query takes the next TOP incVal rows with
            ' PatientSer above the last serial seen, ordered by Ser. lastPatientSer starts at 0. For
            ' example, with a batch of 500 and serials 1 to 1200, the batches end at 500, 1000 and
            ' 1200, and the fourth query returns nothing, which ends the loop.
            Dim sql As String = String.Format(strSal, primaryid, secondaryid, acctnum, lastPatientSer, strIgnoreSSNs, strPrimaryIDCondition, creationDateCriteria, rvid)
            GarnoLio.ShowSQL(sql)

            'Get the data table
            Dim dt As DataTable = GarnoLio.GetRVDT(sql, GarnoLio.Settings, 0, 120, False)
            '*NEW
            Dim failedToProcessPatients As New List(Of String)
            Dim patientCounter As Integer

            ' Nothing in the initial pull updates the capture date.
            Do Until (dt Is Nothing OrElse dt.Rows.Count = 0)
                For Each ldr As DataRow In dt.Rows

                    If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                        ' Exiting the For still logs this batch's failures. The Do loop then stops
                        ' at the second cancellation check.
                        Exit For
                    End If


                    If clsSharedMethod.CStrNull(ldr("SSN"), "") <> "" OrElse GarnoLio.Settings.FillBlankSSN Then
                        ' Unlike the incremental pull, each row is guarded here. One patient's
                        ' exception is logged as a failure and the batch keeps going.
                        Try
                            'success is true when no error was encountered
                            If Not ProcessPatientFromVarisFamily(ldr) Then
                                failedToProcessPatients.Add(clsSharedMethod.CStrNull(ldr("PatID"), ""))
                                clsSharedMethod.GarnolioLog(String.Format("Failed to process patient {0}", clsSharedMethod.CStrNull(ldr("PatID"), "")), "", "")
                            End If

                            ' Rows that returned False are counted here. Rows skipped for SSN and
                            ' rows that threw are not.
                            patientCounter += 1
                        Catch pullBySerException As Exception
                            failedToProcessPatients.Add(clsSharedMethod.CStrNull(ldr("PatID"), ""))
                            clsSharedMethod.GarnolioLog(String.Format("Failed to process patient {0}", clsSharedMethod.CStrNull(ldr("PatID"), "")), "", "")
                            GarnoLio.LogError(pullBySerException, "modPatientPull", "InitialPatientPull_VarisFamily", "", "")
                        End Try
                    End If

                    'set last patient serial
                    lastPatientSer = clsSharedMethod.CIntNull(ldr("Ser"), 0)
                Next

                'Log all the patients that failed to get pulled in
                If failedToProcessPatients.Count > 0 Then
                    clsSharedMethod.GarnolioLog(String.Format("The following patients failed to process:" & vbTab & "{0}", Join(failedToProcessPatients.ToArray, ", ")), "", "")
                    ' The list is cleared so that each batch logs only its own failures.
                    failedToProcessPatients.Clear()
                End If

                If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                    clsSharedMethod.GarnolioLog("Cancelled Patient Pull", "", "")
                    Exit Do
                End If

                sql = String.Format(strSal, primaryid, secondaryid, acctnum, lastPatientSer, strIgnoreSSNs, strPrimaryIDCondition, creationDateCriteria, rvid)
                GarnoLio.ShowSQL(sql)

                dt = GarnoLio.GetRVDT(sql, GarnoLio.Settings, 0, 120, False)
            Loop
            clsSharedMethod.GarnolioLog("Initial patient pull finished. Total number of records processed: " & patientCounter, "", "")
        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "InitialPatientPull_VarisFamily", "", "")
            Throw
        End Try

    End Sub

    Private Function SaveDemographics_VarisFamily(pPat As onco.presentation.clsPatient, pdr As DataRow, pprocessType As ePullType) As Boolean
        Try

            Dim center As Integer

            Dim lPatView As onco.business.clsPatientView = pPat.PatientView

            'Series of variables are employed to track SaveChanges invocation of objects 
            ' so 'SaveChanges' doesnt get invoked for the object where no values were modified/changed
            Dim lblnPatientInsuranceRecordsExists As Boolean = False
            Dim lblnImportReferringPhysician As Boolean = False
            Dim lblnImportAttending As Boolean = False
            Dim llngAutKey As Long = 0
            Dim llngRefPhysOCID As Long = 0
            Dim llngVaid As Long = 0


            ' This Key value is required for Altering patient data, 
            '  it was intitially used for Edge case basis but was never used for Add
            If pprocessType = ePullType.Edit Then
                ' AutKey is read only for edits.
                llngAutKey = pPat.AutKey
            End If

            ' Ser is the RV serial. It drives the center lookup, the insurance check and the
            ' marital and employment lookups. It is also written to the view's RVID below,
            ' replacing the RVIDField value set during an add. The lookups by RVIDField match it
            ' only when that field is the serial.
            llngVaid = clsSharedMethod.CLngNull(pdr("Ser"), 0)

            ' A center is resolved only when more than one center is mapped and the system is
            ' Varis. Otherwise center stays 0 and the course keeps its default. A non-zero
            ' MapPatientsToCenterID overrides either result later.
            If CenterCount > 1 Then
                'Get the correct center id if there is more than one center mapped
                If GarnoLio.Settings.RVSystem = onco.data.clsDataAccess.enumDatabaseRef.Varis Then
                    Dim lid = modPatientPull.GetInstIDFromPatRVKey(llngVaid.ToString)
                    center = modPatientPull.GetCenterIDFromInstID(lid)
                End If
            End If

            'Check to see if patient is currently in patInsPayor table
            lblnPatientInsuranceRecordsExists = modPatientPull.PatientHasInsurance(llngVaid)

            'Get values from the INI settings
            lblnImportReferringPhysician = clsSharedMethod.CBoolNull(GarnoLio.GarnolioReadINI_RV_Boolean("ImportRefPhys", False, 0), False)
            lblnImportAttending = clsSharedMethod.CBoolNull(GarnoLio.GarnolioReadINI_RV_Boolean("ImportAttending", True, 0), False)

            With lPatView
                ' A null DOB or CreationDate becomes 1/1/1900 rather than staying empty.
                .DOB = clsSharedMethod.CDateNull(pdr("DateOfBirth"), #1/1/1900#)

                'Set the Patient.RVID property to pdr("Ser") IMPORTANT for patient scheduling working properly
                .RVID = clsSharedMethod.CStrNull(llngVaid, "")

                'Set the Patient.Registered property to pdr("CreationDate")
                If pprocessType = ePullType.Add Then
                    .Registered = clsSharedMethod.CDateNull(pdr("CreationDate"), #1/1/1900#)
                End If

                '*** Patient Name
                .LastName = clsSharedMethod.CStrNull(pdr("LastName"), "")
                ' DataRow column lookup falls back to a case-insensitive match, so "FIrstName"
                ' still finds FirstName.
                .FirstName = clsSharedMethod.CStrNull(pdr("FIrstName"), "")
                If clsSharedMethod.CStrNull(pdr("MiddleName"), "") <> "" Then
                    ' Only the first character of the middle name is kept.
                    .MiddleName = clsSharedMethod.CStrNull(pdr("MiddleName"), "").Substring(0, 1)
                Else
                    .MiddleName = ""
                End If

                '*** Sex
                Select Case clsSharedMethod.CStrNull(pdr("Sex"), "").Trim.ToLower
                    Case "male", "m"
                        .Gender = onco.data.clsSharedMethod.eGender.Male
                    Case "female", "f"
                        .Gender = onco.data.clsSharedMethod.eGender.Female
                    Case "unknown", "u"
                        .Gender = onco.data.clsSharedMethod.eGender.Unknown
                    Case Else
                        onco.data.clsSharedMethod.GarnolioLog("Patient gender is not specified. Patient will be pulled into ONCOCHART as UNKNOWN.", "", "")
                        .Gender = onco.data.clsSharedMethod.eGender.Unknown
                End Select

                '*** MartialStsCd
                '*** EmployStsCd
                '*** Disablity
                Dim lstrMartialStsCd As String = GetMaritalStatus_VarisFamily(llngVaid)
                Dim lstrEmployStsCd As String = GetEmploymentStatus_VarisFamily(llngVaid)
                ' Disability is derived from the employment code, so the employment status must be
                ' fetched first.
                Dim lstrDisability As String = GetDisability_VarisFamily(lstrEmployStsCd)
                .MaritalStatus = lstrMartialStsCd
                .EmploymentStatus = lstrEmployStsCd
                .Disability = lstrDisability
            End With

            'Get ReferringPhysicianID - This has to be done before attempting to insert a course
            '   so this can be added to the course at that time
            If lblnImportReferringPhysician = True Then
                llngRefPhysOCID = GetRefPhysOCID_VarisFamily(clsSharedMethod.CIntNull(pdr("Ser"), 0))
            End If


            '*** Check Patient.Courses.Count for 0 because there might already be a "Registered" course (loaded from Billing initially in COC prior to pull)
            'Retrieve the default course or initial add one
            Dim lCurcourse As onco.business.clsCourse

            ' A new course is also made for an existing patient with no current course.
            If pprocessType = ePullType.Add Or (pprocessType = ePullType.Edit And pPat.CurrentCourse Is Nothing) Then
                lCurcourse = pPat.CreateNewCourse
                With lCurcourse
                    .Specialty = onco.data.clsSpecialty.eSpecialtyFlag.Onco
                    ' On that edit path this resets Registered from CreationDate, although 493
                    ' otherwise sets it only on add.
                    .Patient.Registered = clsSharedMethod.CDateNull(pdr("CreationDate"), #1/1/1900#)

                    If llngRefPhysOCID > 0 Then
                        onco.data.clsSharedMethod.GarnolioLog(String.Format("Adding the Referring Physician {0} to the patients record.", llngRefPhysOCID), "", "")
                    End If
                    ' When referring physicians are not imported, this stores 0.
                    .RefPhysicianID = clsSharedMethod.CIntNull(llngRefPhysOCID, 0)

                    'Add default center id to the course if more than one center is mapped
                    If center > 0 Then
                        .CenterID = center
                    End If

                End With
            Else 'Update referring physician if different
                lCurcourse = pPat.CurrentCourse


                ' An existing course's referring physician is only replaced by a found, different
                ' ID. It is never cleared.
                If llngRefPhysOCID > 0 And pPat.CurrentCourse.RefPhysicianID <> llngRefPhysOCID Then
                    onco.data.clsSharedMethod.GarnolioLog(String.Format("Updating the patient's record with the Referring Physician {0}.", llngRefPhysOCID), "", "")
                    pPat.CurrentCourse.RefPhysicianID = clsSharedMethod.CIntNull(llngRefPhysOCID, 0)
                End If
            End If

            'Check to see if the field to map patient's to a center id is set
            If GarnoLio.Settings.MapPatientsToCenterID <> 0 Then
                'if the field is set, set the centerid of the course to what is in that field
                lCurcourse.CenterID = GarnoLio.Settings.MapPatientsToCenterID
            End If


            'Save changes to both objects - we have to save changes in both object in 1 iteration or the FK won't save right in the second object
            'Patient View and course have to be saved in secure to prevent the another user from overwriting it. When a user has a patient open,
            '   the lock is released when the patient record is saved so on save changes, the EndPatientTransaction method is being invoked.
            '   Therefore if another user modifies the record while it is open, and this user tries to modify the patient, a message would display
            '   stating that a change has been made the patient and to close and re-open the patient to see the latest values to minimize 
            '   overwriting the latest values by the stale data
            'IMPORTANT: Disabled Secure. Lock status is handled from Garnolio side since Garnolio doesn't need approval from ONCOCHART
            ' Garnolio just needs to ensure its state is latest in DB
            pPat.PatientView.RecordChanges()

            ' This runs after the patient view's RecordChanges, so a new patient's PatientID is
            ' available for the course. Keep this order.
            If pprocessType = ePullType.Add Then
                lCurcourse.SysLogDate = onco.data.clsSharedMethod.SysNow(onco.data.clsSharedMethod.eSysDateType.LocServer)
                lCurcourse.PatientID = pPat.PatientView.PatientID
            End If
            lCurcourse.RecordChanges()

            '******
            '** Addresses
            'Parse out the address information and add them into cls_Patient.Address collection based on prioritized order
            SaveAddress_VarisFamily(pdr, pPat)


            onco.data.clsSharedMethod.GarnolioLog("PullInsurance: " & GarnoLio.Settings.PullInsurance.ToString, "", "")

            '*******
            '** Insurance 
            If GarnoLio.Settings.PullInsurance = True Then
                '2014-02-04 Insurance will sync if there was any
                If lblnPatientInsuranceRecordsExists = True Then
                    ' Insurance syncs only when PullInsurance is on and the RV already had payor
                    ' records before this save.
                    SaveInsurance_VarisFamily(pdr, pPat, pprocessType)
                End If
            End If

            clsSharedMethod.GarnolioLog("Added Patient " & llngVaid & " into ONCOCHART ", "", "")

            Return True

        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "SaveDemographics_VarisFamily", "", "")
            Throw
        End Try
    End Function

    Private Sub SaveEmergencyContacts_VarisFamily(pdr As DataRow, pPat As onco.presentation.clsPatient)
        Try

            Dim llngPatID As Long = clsSharedMethod.CLngNull(pdr("Ser"), 0)
            '******
            '** Emergency Contacts
            Dim lstrSQL As String = String.Format("SELECT PatientSer,RelationShip,LastName,FirstName,MiddleName,PhoneNumber1,PhoneNumber2,EMailAddress,AddressLine1,AddressLine2,CityOrTownship,StateOrProvince,PostalCode FROM Patient pat JOIN PointOfContact p on pat.PatientSer=p.PatientSer JOIN Address a ON a.AddressSer=p.AddressSer WHERE pat.PatientSer = {0}", llngPatID)


            Using dtEmg As DataTable = GarnoLio.GetRVDT(lstrSQL, GarnoLio.Settings, 0, 120, False)
                If Not dtEmg Is Nothing Then
                    For Each r As DataRow In dtEmg.Rows

                    Next
                End If
            End Using


        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "SaveEmergencyContacts_VarisFamily", "", "")
        End Try
    End Sub
#End Region
#End Region

End Module
