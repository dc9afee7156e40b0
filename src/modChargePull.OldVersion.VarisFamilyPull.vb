' Pulls treatment charges from the record system set in Settings.RVSystem into OncoChart, one
' patient and one course at a time. PullChargesFromVarisFamily builds a capture window from the
' last pull date, the configured earliest capture date and a minute buffer. It then queries the
' patients with charges in that window and either hands them all to the Aria11 routine or walks
' them itself. For each patient it loads the record, finds the course through
' GetCurrentCourseStageID, and checks the course status and EOT before it processes doses. When
' charges were found it moves the stored capture date forward. The other members build per-family
' dose-total SQL, detect electron treatments, and resolve center and physician IDs, falling back
' to the patient's own values.
Imports onco.data
Imports onco.business
Imports onco.presentation
Imports onco.components
Imports System.Windows.Forms
Imports System.ComponentModel

Partial Friend Module modChargePull

    ''' <summary>
    ''' Builds the per-site dose-total query for the configured family. Varis sums Dose_Ttl_Act and
    ''' Eclipse sums Dose_Addtl_Projected, each rounded to one decimal; Impac multiplies per-site
    ''' maxima. The patient key is formatted straight into the SQL text.
    ''' </summary>
    Private Function GetDoseTotalSQL_ImpacFamily(ByVal pPatientRVKey As Long) As String
        Try

            ' Any family not listed in the Select Case leaves the result as an empty string.
            GetDoseTotalSQL_ImpacFamily = ""
            Select Case Settings.RVSystem
                Case clsSettings.eRVFamily.VarisFamily
                    GetDoseTotalSQL_ImpacFamily = String.Format("SELECT Site_Id AS Site_Name, Round(Sum(Dose_Ttl_Act),1) AS TtlDose FROM Dose_Hst WHERE Pat_Id1={0} GROUP BY Site_ID", pPatientRVKey)
                Case clsSettings.eRVFamily.ImpacFamily
                    ' Impac totals are the product of per-site maxima, so a maximum of 25
                    ' fractions with a maximum dose of 2.0 gives 50.0. Sites come back largest
                    ' total first.
                    GetDoseTotalSQL_ImpacFamily = String.Format("SELECT MAX(Fractions_Tx) * MAX(s.Dose_Tx) AS TtlDose,Site_Name FROM Dose_Hst d,Site s WHERE d.Course_Id=s.Courese_Id AND   d.Pat_Id1=s.Pat_Id1 AND s.Pat_Id1={0} GROUP BY Site_Name ORDER BY TtlDose DESC ", pPatientRVKey)
                Case clsSettings.eRVFamily.EclipseFamily
                    GetDoseTotalSQL_ImpacFamily = String.Format("SELECT A.SIT_Id,B.Site_Name, Round(Sum(A.Dose_Addtl_Projected),1) AS TtlDose FROM Dose_Hst A JOIN Site B ON A.SIT_ID=B.SIT_ID WHERE A.Pat_ID1={0} GROUP BY A.SIT_ID,B.Site_Name ", pPatientRVKey)
            End Select
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetDoseTotalSQL_BySystem", "", "")
            ' Rethrows after logging, so callers still see the failure.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns True when any Dose_Hst row for the patient on the treatment date has modality "E",
    ''' in any letter case. Only ImpacFamily runs a query; every other family returns False.
    ''' </summary>
    Private Function ElectronsUsed_ImpacFamily(ByVal pTxDate As Date, ByVal pPatientRVKey As Long) As Boolean
        Try
            Dim strSQL As String = ""
            Dim dt As DataTable
            Dim dr As DataRow
            Select Case Settings.RVSystem
                Case clsSettings.eRVFamily.ImpacFamily
                    ' The converted Tx_Date text is compared with a yyyy-MM-dd string, so rows
                    ' match by calendar day and the time of day is ignored.
                    strSQL = String.Format("SELECT Modality FROM Dose_Hst WHERE Pat_ID1 = {0} AND CONVERT(Tx_Date,SQL_CHAR) = '{1}' ", pPatientRVKey, Format(pTxDate, "yyyy-MM-dd"))
                    dt = GetRVDT(strSQL, Settings, 0)
                    ' The Using block disposes the table on every path out, including the early
                    ' Return True inside the loop.
                    Using dt
                        If Not (dt Is Nothing) Then
                            For Each dr In dt.Rows
                                ' CStrNull turns a null Modality into an empty string, which never
                                ' matches "E".
                                If (clsSharedMethod.CStrNull(dr.Item("Modality"), "").ToUpper = "E") Then
                                    Return True
                                End If
                            Next
                        End If
                    End Using
            End Select
            Return False
        Catch ex As Exception
            LogError(ex, "modChargePull", "ElectronsUsed_ImpacFamily", "", "")
            Throw
        End Try
    End Function
    ''' <summary>
    ''' When MapToDeptID is set, the center comes from the department serial; otherwise it is the
    ''' patient's center. A result of zero or less falls back to MyGlobals.CenterID. On an exception
    ''' the patient's center is returned as it stands, without that global fallback.
    ''' </summary>
    Private ReadOnly Property VarisFamilyCenterID(ByVal pDepartmentSer As Integer, ByVal pPatientCenter As Integer) As Integer
        Get
            Try
                Dim intCenter As Integer
                If Settings.MapToDeptID Then
                    intCenter = GetCenterID_VarisFamily(pDepartmentSer)
                Else
                    intCenter = pPatientCenter
                End If
                If intCenter <= 0 Then intCenter = MyGlobals.CenterID
                Return intCenter
            Catch ex As Exception
                LogError(ex, "modChargePull", "VarisFamilyCenterID", "", "")
                GarnolioLog("Assigning the patient's current center id.", "", "")
                Return pPatientCenter
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Maps the attending oncologist serial and mnemonic to an OncoChart staff key. A null or
    ''' non-positive key, or any exception, yields the patient's current physician ID instead.
    ''' </summary>
    Private ReadOnly Property VarisFamilyOncochartPhysicianID(ByVal pAttendingOncSer As Integer, _
                                                         ByVal pMnemonic As String, _
                                                         ByVal pPatientPhysID As Integer) As Integer
        Get
            Try
                Dim intStaffID As Integer = 0

                intStaffID = clsSharedMethod.CIntNull(GetOCStaffKey(pAttendingOncSer, pMnemonic, clsSettings.eRVFamily.VarisFamily, 0), 0)

                'Physician ID
                If intStaffID <= 0 Then
                    intStaffID = pPatientPhysID
                End If
                Return intStaffID
            Catch ex As Exception
                LogError(ex, "modChargePull", "VarisFamilyOncochartPhysicianID", "", "")
                GarnolioLog("Assigning the patient's current physician id.", "", "")
                Return pPatientPhysID
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Errors are logged and swallowed here. Because UpdateDate is the last step, any failure
    ''' before it leaves the stored capture date unchanged, so the next run retries the same window.
    ''' </summary>
    Private Sub PullChargesFromVarisFamily()
        Try
            Dim blnChargesFound As Boolean = False
            Dim patVarian As clsPatient = Nothing
            Dim dtmLastModDate As Date
            Dim dtmLastPullDate As Date
            Dim dtmSysDate As Date
            Dim dtmEarliestCaptureDate As Date
            Dim dtmEndCap As Date
            Dim intMinuteBuffer As Integer
            Dim blnAllowTxForNonActive As Boolean
            Dim strSQL As String

            'Get the last run date
            dtmEndCap = SysNow(clsSharedMethod.eSysDateType.DateAndTime).AddMinutes(-15)
            dtmLastPullDate = LastPullDate(clsSettings.eCapturedDates.ChargeCapture)
            dtmSysDate = SysNow(clsSharedMethod.eSysDateType.DateOnly)
            dtmEarliestCaptureDate = Settings.EarliestChargeCaptureDate
            ' Minutes added to the start of the window, read from the INI with a default of -15.
            ' With the default, the next run after the 9:45 stamp starts reading at 9:30,
            ' overlapping the previous window.
            intMinuteBuffer = clsSharedMethod.CIntNull(GarnoLioReadINI_RV("ChargePullBufferMinutes", "-15", 0), 0)
            ' When True, a course that is not Active is still processed, unless it is
            ' StoppedInError.
            blnAllowTxForNonActive = clsSharedMethod.CBoolNull(GarnoLioReadINI_RV("AllowTxForNonActive", "FALSE", 0), False)

            ' The window never starts before the configured earliest capture date.
            If dtmLastPullDate < dtmEarliestCaptureDate Then
                dtmLastPullDate = dtmEarliestCaptureDate
            End If
            ' Reaching this point with a date at or before 1901 means no usable earliest capture
            ' date was set. The sub exits before querying and leaves the stored date alone.
            If dtmLastPullDate <= #1/1/1901# Then
                GarnolioLog("Application cannot continue. The administrator must enter the earliest charge capture date into the ONCOCHART.ini file.", "", "")
                Exit Sub
            End If
            'add a minute buffer
            dtmLastPullDate = dtmLastPullDate.AddMinutes(intMinuteBuffer)
            strSQL = GetSQL_VarisFamilyPatientsWithCharges(dtmLastPullDate, dtmSysDate)
            Using dtRV As DataTable = GetRVDT(strSQL, Settings, 0)
                If Not dtRV Is Nothing Then
                    GarnolioLog("dtRV.Rows.Count=" & dtRV.Rows.Count, "", "")
                    If dtRV.Rows.Count > 0 Then
                        blnChargesFound = True
                        ' The Aria11 routine handles the whole table, and its result alone decides
                        ' whether the capture date advances.
                        If Settings.RVSystem = clsSettings.eRVFamily.Aria11 Then
                            blnChargesFound = ProcessAria11Charges(dtRV, _
                                                                   dtmLastPullDate, _
                                                                   dtmSysDate, _
                                                                   dtmEarliestCaptureDate, _
                                                                   blnAllowTxForNonActive)
                        Else

                            With dtRV
                                Dim drRV As DataRow
                                Dim intStageID As Integer
                                Dim currentCourse As clsCourse

                                'Make sure the patient has records before continuing
                                If dtRV.Rows.Count > 0 Then
                                    blnChargesFound = True
                                End If

                                ' The 1-based position shown in the status message. It is
                                ' incremented on every path, including both Continue For exits, so
                                ' the count stays in step with the rows.
                                Dim intPatCount As Integer = 1
                                For Each drRV In .Rows
                                    intStageID = 0
                                    currentCourse = Nothing

                                    PrintChargePullStatusMessage(intPatCount, .Rows.Count)

                                    'Get the patient record
                                    patVarian = GetPatientFromPatientRow(GetPatientRecord_VarisFamily(clsSharedMethod.CLngNull(drRV.Item("PatientSer"), 0)))
                                    If Not (patVarian Is Nothing) Then

                                        'Get the latest stage ID
                                        intStageID = GetCurrentCourseStageID(patVarian, False)
                                        If intStageID <= 0 Then
                                            GarnolioLog("No Stage ID found. Continuing to next record.", "", "")
                                            intPatCount = intPatCount + 1
                                            Continue For 'Next patient
                                        Else
                                            'Get the course object based on the stage id
                                            currentCourse = patVarian.CourseManager.Course(intStageID)
                                            If (currentCourse Is Nothing) Then
                                                GarnolioLog(String.Format("No Course record found with the stage id {0}. Continuing to next record.", intStageID), "", "")
                                                intPatCount = intPatCount + 1
                                                Continue For 'Next patient
                                            End If

                                            'Print the course header in the message window
                                            PrintCourseHeaderMessage(intStageID, currentCourse)
                                            'Check the course status
                                            If (currentCourse.Status = clsCourse.eStageStatus.StoppedInError) _
                                                Or ((currentCourse.Status <> clsCourse.eStageStatus.Active) And (blnAllowTxForNonActive = False)) Then
                                                'Print the course status in the message window
                                                PrintCourseStatusMessage("invalidstatus", patVarian.PrimaryID, currentCourse.Status, Date.MinValue)
                                            Else
                                                'Check to make sure the patient doesn't have an EOT
                                                If currentCourse.EOTDaily Then
                                                    ' A course with a daily EOT is reported as Complete
                                                    ' with its EOT date, and no doses are processed.
                                                    PrintCourseStatusMessage("eot", patVarian.PrimaryID, clsCourse.eStageStatus.Complete, currentCourse.EOTDate)
                                                Else
                                                    ' A patient without treatment records leaves the
                                                    ' flag as the earlier patients set it, so it does
                                                    ' not keep the capture date from advancing past
                                                    ' the charges they pulled.
                                                    If GetAriaTreatmentRecords(patVarian, _
                                                                               clsSharedMethod.CLngNull(drRV.Item("PatientSer"), 0), _
                                                                               dtmLastPullDate, _
                                                                               dtmSysDate, _
                                                                               currentCourse) = False Then
                                                    Else
                                                        blnChargesFound = True
                                                        ' Doses are processed only after treatment records
                                                        ' exist for the same patient serial, window and
                                                        ' course.
                                                        ProcessDoses(clsSharedMethod.CLngNull(drRV.Item("PatientSer"), 0), _
                                                                     patVarian, _
                                                                     currentCourse, _
                                                                     Settings)
                                                    End If
                                                End If 'EOT
                                            End If 'course status
                                        End If 'stage Id > 0

                                    End If 'patient object does not equal nothing

                                    intPatCount = intPatCount + 1
                                Next

                            End With
                        End If

                        ' The stored date is the timestamp taken at the start, not the finish
                        ' time. If the query returned no rows, the date stays where it was.
                        If blnChargesFound Then
                            UpdateDate(clsSettings.eCapturedDates.ChargeCapture, dtmEndCap)
                        End If
                    Else
                        GarnolioLog(String.Format("No records to process for the timeframe {0} to {1} ", dtmLastPullDate, dtmSysDate), "", "")
                    End If
                Else
                    GarnolioLog("No records found.", "", "")
                End If
            End Using
        Catch ex As Exception
            LogError(ex, "modChargePull", "PullChargesFromVarisFamily", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the patient's current course stage in the OncoChart tblStage table.
    ''' </summary>
    Private Function GetCurrentCourseStageID(ByVal pPat As clsPatient, Optional ByVal pAllowTxForNonActive As Boolean = False) As Integer
        Try
            Dim intCurrentStageID As Integer
            Dim strSQL As String
            Dim strStatusSQL As String

            ' String.Format with no arguments returns the literal clause unchanged.
            strStatusSQL = String.Format("AND strStatus='A'")
            ' Placeholder {1} receives either the active-status clause or an empty string, so one
            ' template serves both queries.
            strSQL = "SELECT MAX(lngStageID) AS lngStageID FROM tblStage WHERE lngPatientID={0} {1}"
            intCurrentStageID = 0

            GarnolioLog("Check for the current ACTIVE course.", "", "")
            GarnolioLog(String.Format(strSQL, pPat.PatientID, strStatusSQL), "", "")
            ' A missing or null result becomes 0 through CIntNull, which triggers the unfiltered
            ' lookup. For example, with stages 3 (active) and 5 (complete) the first query returns
            ' 3; if neither were active, the second would return 5.
            intCurrentStageID = clsSharedMethod.CIntNull(clsDataAccess.GetFieldValue("lngStageID", _
                                                                    clsDataAccess.enumDatabaseRef.OncoChart, _
                                                                    String.Format(strSQL, pPat.PatientID, strStatusSQL)), 0)
            GarnolioLog(intCurrentStageID.ToString, "", "")

            If intCurrentStageID <= 0 Then
                GarnolioLog("Could not find an ACTIVE course for the patient. Getting the current non-active stage id", "", "")
                GarnolioLog(String.Format(strSQL, pPat.PatientID, ""), "", "")
                intCurrentStageID = clsSharedMethod.CIntNull(clsDataAccess.GetFieldValue("lngStageID", _
                                                                    clsDataAccess.enumDatabaseRef.OncoChart, _
                                                                    String.Format(strSQL, pPat.PatientID, "")), 0)
            End If
            Return intCurrentStageID
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetCurrentCourseStageID", "", "")
            ' Returning 0 on failure makes the caller log "No Stage ID found" and move on to the
            ' next patient.
            Return 0
        End Try
    End Function

End Module
