' Pulls treatment charges from the treatment-record database chosen by Settings.RVSystem into the
' primary database. PullChargesFromVarisFamily works out a time window from the stored last pull
' date and asks for the patients treated in it. For Aria, AriaVSP and Varian6 it hands the whole
' result to ProcessAriaCharges. For other systems it resolves each row's patient, current course
' stage and course, then loads treatment records and processes doses. The stored pull point moves
' forward only when that work reports success. The smaller helpers build or run SQL against
' tblIMPAC_ChargeCapture_TX and the dose tables, and they all read the shared Settings object.
Imports System
Imports System.Diagnostics
Imports System.Windows.Forms
Imports ADODB
Imports Sybase.Data.AseClient
Imports System.Data

Imports onco.presentation
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.business


Partial Module modChargePull

    ''' <summary>
    ''' Records one captured treatment charge as a row in tblIMPAC_ChargeCapture_TX, marked
    ''' successful and stamped with the primary server's GETDATE(). Values are placed straight into
    ''' the SQL text. Only the patient ID has its single quotes doubled (O'Brien becomes O''Brien),
    ''' and a Nothing ID becomes an empty string. pPrimaryID is not read. The date is written by
    ''' String.Format using the current culture's format.
    ''' </summary>
    Private Sub ProcessTx_ImpacFamily(pRVID As String, pPrimaryID As String, pChargeID As Long, pFractions As Int32, pDate As Date)
        Try
            Dim mSQL As String = String.Format("INSERT INTO tblIMPAC_ChargeCapture_TX  " &
               " (strPatID,lngFractions_TX,dteDate,blnSuccess,lngCHG_ID,dteCaptured) VALUES  " &
               " ('{0}',{1},'{2}',{3},{4},GETDATE())",
               If(pRVID, "").Replace("'", "''"), pFractions, pDate, CBit(True), pChargeID
            )
            ' Logs the full statement before it runs, so a failing insert can be matched to its
            ' exact text.
            GarnolioLog(String.Format("Showdebug:{0}", mSQL), "", "")
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Primary, mSQL, clsDataAccess.SQLExecutionType.ExecuteNonQuery, -1, True, False)

        Catch ex As Exception
            ' Errors are logged and then rethrown, so the caller sees that the capture row was not
            ' written.
            LogError(ex, "modChargePull", "ProcessTx_ImpacFamily", "", "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the current time of the treatment-record database, moved back by pMinModifier
    ''' minutes. For example, a server time of 10:30 with a modifier of 5 gives 10:25. A null result
    ''' falls back to 1/1/1900. An RVSystem that is not listed leaves mDate as Nothing, which is
    ''' Date.MinValue, and that value is returned.
    ''' </summary>
    Private Function GetChargePullEndDate_ImpacFamily(Optional pMinModifier As Int32 = 0) As Date
        Try
            Dim mDate As Date = Nothing
            Select Case Settings.RVSystem
                Case onco.data.clsDataAccess.enumDatabaseRef.Variansystem, onco.data.clsDataAccess.enumDatabaseRef.VariansystemVSP
                    mDate = CDateNull(GetFieldValue_RV("MyDate", "SELECT Now() AS MyDate", Settings, True), #1/1/1900#)

                Case onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ
                    mDate = CDateNull(clsDataAccess.GetFieldValue("MyDate", onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ, "SELECT GETDATE() AS MyDate"), #1/1/1900#)

            End Select
            ' Only a positive modifier changes the time; zero or a negative value returns the
            ' server time unchanged.
            If pMinModifier > 0 Then
                mDate = DateAdd(DateInterval.Minute, -(1 * pMinModifier), mDate)
            End If
            Return mDate

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetChargePullEndDate", "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a charge was already captured. A positive pCHG_ID matches that charge ID.
    ''' Zero or less matches rows whose dteDate falls on the same calendar day as pDate, compared as
    ''' mm/dd/yyyy text (SQL style 101), for the numeric patient ID. pPat, pCourse and pCPT are not
    ''' read.
    ''' </summary>
    Private Function ChargeExists_ImpacFamily(ByVal pPat As clsPatient, ByVal pCourse As clsCourse, _
      ByVal pCHG_ID As Long, ByVal pDate As Date, _
      ByVal pCPT As String, pPatID_1 As Integer) As Boolean

        Try
            Dim mSQL As String = ""
            Dim mWhere As String
            Dim mDate As Date

            If pCHG_ID <= 0 Then
                mSQL = String.Format("SELECT lngCHG_ID " & vbCrLf & _
                      "FROM   tblImpac_ChargeCapture_TX " & vbCrLf & _
                      "WHERE  CONVERT(VARCHAR(10),dteDate,101) ='{0}' " & vbCrLf & _
                      "AND    strPatID = '{1}' ", Format(pDate, "MM/dd/yyyy"), pPatID_1)
            Else
                mSQL = String.Format("SELECT lngCHG_ID " & vbCrLf & _
                      "FROM   tblIMPAC_ChargeCapture_TX " & vbCrLf & _
                      "WHERE  lngCHG_ID={0}", pCHG_ID)
            End If
            ShowSQL(mSQL)
            If clsDataAccess.GetEOF(clsDataAccess.enumDatabaseRef.Primary, mSQL) = False Then
                ' This second query only fetches dteCaptured for the log message, and the method
                ' returns True whatever it finds. Its date filter is built with ToShortDateString,
                ' which follows the current culture.
                mWhere = CStrNull(IIf(pCHG_ID <= 0, _
                    String.Format("CONVERT(VARCHAR(10),dteDate,101) ='{0}' AND strPatID='{1}' ", pDate.ToShortDateString(), pPatID_1), _
                    String.Format("lngCHG_ID={0} ", pCHG_ID)), "")

                mSQL = String.Format("SELECT dteCaptured FROM tblIMPAC_ChargeCapture_TX WHERE {0}", mWhere)
                ShowSQL(mSQL)
                mDate = CDateNull(clsDataAccess.GetFieldValue("dteCaptured", clsDataAccess.enumDatabaseRef.Primary, mSQL), #1/1/1900#)
                GarnolioLog(String.Format("The charge {0} for RV PatientID {1} was captured by GARNOLIO on {2} ", pCHG_ID, pPatID_1, mDate), "", "")

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogError(ex, "modChargePull", "ChargeExists_ImpacFamily(clsPatient,Long,Date,String,optional integer)", _
                    "Because there was an error, the routine will return true to prevent a duplicate charge from dropping.", "")
            ' On any error the method answers True, so the caller treats the charge as already
            ' captured and does not write it again.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' String-keyed variant. It matches by charge ID when pCHG_ID is positive; otherwise it matches
    ''' by the day of pDate and the quote-escaped primary ID. It returns True when at least one row
    ''' comes back. pExpectedQty and pCPT are not read. Unlike the other overload, errors are
    ''' rethrown here.
    ''' </summary>
    Private Function ChargeExists_ImpacFamily( _
            ByVal pCHG_ID As Long, _
            ByVal pDate As Date, _
            ByVal p_PatientPrimID As String, _
            Optional pExpectedQty As Int64 = 0, _
            Optional pCPT As String = "") As Boolean
        Try
            Dim mSQL As String = ""

            If pCHG_ID <= 0 Then
                mSQL = String.Format("SELECT * " & vbCrLf & _
          "FROM   tblImpac_ChargeCapture_TX " & vbCrLf & _
          "WHERE  CONVERT(VARCHAR(10),dteDate,101) ='{0}' " & vbCrLf & _
          "AND    strPatID = '{1}' ", _
          Format(pDate, "MM/dd/yyyy"), If(p_PatientPrimID, "").Replace("'", "''"))
            Else
                mSQL = String.Format("SELECT * " & vbCrLf & _
                  "FROM   tblIMPAC_ChargeCapture_TX " & vbCrLf & _
                  "WHERE  lngCHG_ID={0}", pCHG_ID)
            End If
            ShowSQL(mSQL)
            If clsDataAccess.GetEOF(clsDataAccess.enumDatabaseRef.Primary, mSQL) = True Then
            End If
            ' The Using block disposes the table even on the early return; a Nothing or empty
            ' table gives False.
            Using dt As DataTable = clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.Primary, mSQL, -1)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        Return True
                    End If
                End If
            End Using
            Return False
        Catch ex As Exception
            LogError(ex, "modChargePull", "ChargeExists_ImpacFamily", "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Only builds the per-site dose total query; it does not run it. Variansystem sums
    ''' Dose_Ttl_Act per site, rounded to one decimal. VariansystemVSP multiplies the largest
    ''' fraction count by the largest dose per fraction for each site, largest first; for example,
    ''' 25 fractions at 2.0 gives 50. MOSAIQ sums Dose_Addtl_Projected joined to Site. Any other
    ''' system returns an empty string.
    ''' </summary>
    Private Function GetDoseTotalSQL_ImpacFamily(pPatientRVKey As Long) As String
        Try
            Dim mSQL As String = ""
            Select Case Settings.RVSystem
                Case onco.data.clsDataAccess.enumDatabaseRef.Variansystem
                    mSQL = String.Format("SELECT Site_Id AS Site_Name, " &
                       "Round(Sum(Dose_Ttl_Act),1) AS TtlDose " &
                       "FROM Dose_Hst " &
                       "WHERE Pat_Id1={0} GROUP BY Site_ID", pPatientRVKey
                    )
                Case onco.data.clsDataAccess.enumDatabaseRef.VariansystemVSP
                    mSQL = String.Format("SELECT MAX(Fractions_Tx) * MAX(s.Dose_Tx) AS TtlDose,Site_Name" &
                       " FROM Dose_Hst d,Site s" &
                       " WHERE d.Course_Id=s.Course_Id" &
                       " AND   d.Pat_Id1=s.Pat_Id1" &
                       " AND s.Pat_Id1={0}" &
                       " GROUP BY Site_Name" &
                       " ORDER BY TtlDose DESC ", pPatientRVKey
                    )
                Case onco.data.clsDataAccess.enumDatabaseRef.MOSAIQ
                    mSQL = String.Format("SELECT A.SIT_Id,B.Site_Name, " &
                       "Round(Sum(A.Dose_Addtl_Projected),1) AS TtlDose " &
                       "FROM Dose_Hst A JOIN Site B ON A.SIT_ID=B.SIT_ID " &
                       "WHERE A.Pat_ID1={0} GROUP BY A.SIT_ID,B.Site_Name ", pPatientRVKey
                    )

            End Select
            Return mSQL

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetDoseTotalSQL_BySystem", "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' True when any Dose_Hst row for the patient on pTxDate has modality E, in any letter case.
    ''' Only VariansystemVSP is queried; every other system returns False without a query. Tx_Date
    ''' is converted to text and compared with the yyyy-MM-dd form of pTxDate.
    ''' </summary>
    Private Function ElectronsUsed_ImpacFamily(pTxDate As Date, pPatientRVKey As Long) As Boolean
        Try
            Dim mSQL As String = ""

            Select Case Settings.RVSystem
                Case onco.data.clsDataAccess.enumDatabaseRef.VariansystemVSP
                    'here, pPatientRVKey will only be for the primary treatment site which keeps the orders.
                    mSQL = String.Format("SELECT Modality FROM Dose_Hst WHERE Pat_ID1 = {0} AND CONVERT(Tx_Date,SQL_CHAR) = '{1}' ", pPatientRVKey, Format(pTxDate, "yyyy-MM-dd"))

                    Using dt As DataTable = GetRVDT(mSQL, Settings, 0, 120, False)
                        If dt IsNot Nothing Then
                            For Each dr As DataRow In dt.Rows
                                If CStrNull(dr("Modality"), "").ToUpper = "E" Then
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

#Region "Workflow:  PullChargesFromVarisFamily"

    ''' <summary>
    ''' With MapToDeptID set, the department serial is mapped through GetCenterID_VarisFamily;
    ''' otherwise the patient's own center is used. A result of zero or less falls back to
    ''' MyGlobals.CenterID. On an exception the patient's center is returned as it is, without that
    ''' fallback.
    ''' </summary>
    Friend ReadOnly Property VarisFamilyCenterID(ByVal pDepartmentSer As Integer, ByVal pPatientCenter As Integer) As Integer
        Get
            Try
                Dim mCenterID As Integer
                If Settings.MapToDeptID Then
                    mCenterID = GetCenterID_VarisFamily(pDepartmentSer)
                    GarnolioLog_Format("Mapped DepartmentSer {0} to center ID {1}", pDepartmentSer, mCenterID)
                Else
                    mCenterID = pPatientCenter
                End If
                If (mCenterID <= 0) Then
                    mCenterID = MyGlobals.CenterID
                    GarnolioLog_Format("Center not found (0), using MyGlobals.CenterID ({0})", mCenterID)
                End If
                Return mCenterID
            Catch ex As Exception
                LogError(ex, "modChargePull", "VarisFamilyCenterID", "", "")
                GarnolioLog("Assigning the patient's current center id.", "", "")
                Return pPatientCenter
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Looks up the staff key for the attending oncologist and mnemonic. If the lookup gives zero
    ''' or less, or throws, the patient's existing physician ID is used instead.
    ''' </summary>
    Private ReadOnly Property VarisFamilyOncochartPhysicianID(ByVal pAttendingOncSer As Integer, _
            ByVal pMnemonic As String, ByVal pPatientPhysID As Integer) As Integer
        Get
            Try
                Dim mPhysicianID As Integer = 0
                mPhysicianID = GetOCStaffKey(pAttendingOncSer, pMnemonic, Settings, pPatientPhysID)
                If (mPhysicianID <= 0) Then mPhysicianID = pPatientPhysID
                Return mPhysicianID
            Catch ex As Exception
                LogError(ex, "modChargePull", "VarisFamilyOncochartPhysicianID", "", "")
                GarnolioLog("Assigning the patient's current physician id.", "", "")
                Return pPatientPhysID
            End Try
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The saved pull point is mDateBackCheck: local time 15 minutes before the run starts, not the
    ''' window end. A run at 10:00 saves 09:45, so the next run starts at 09:45 plus
    ''' ChargePullBufferMinutes. The window end comes from the server clock. Errors are logged and
    ''' not rethrown, and then the pull point stays where it was.
    ''' </summary>
    Private Sub PullChargesFromVarisFamily()
        Try
            'In case there are issues with polling, look back at the previous 15 minutes
            Dim mDateBackCheck As Date = SysNow(clsSharedMethod.eSysDateType.Local).AddMinutes(-15)

            Dim mResultOK As Boolean = False 'Default for test. 
            Dim mPat As clsPatient = Nothing

            ' The stored last pull date is raised to EarliestChargeCaptureDate when it is earlier,
            ' so the window never starts before the configured floor.
            Dim mLastPullDate As Date = GarnoLio.LastPullDate(clsSettings.eCapturedDates.ChargeCapture)
            Dim mPullEndDate As Date = SysNow(clsSharedMethod.eSysDateType.Server)
            Dim mPullStartDate As Date = Settings.EarliestChargeCaptureDate
            Dim mSQL As String = ""

            'Step 0: ensure that we have a valid starting point:
            If mLastPullDate < mPullStartDate Then mLastPullDate = mPullStartDate
            ' A date still on or before 1/1/1901 means neither the stored nor the configured date
            ' is set, so nothing is pulled.
            If mLastPullDate <= #1/1/1901# Then
                GarnolioLog(
                   "Application cannot continue. The administrator must enter the earliest charge capture date into the ONCOCHART.ini file.", "", ""
                )
            Else

                'offset for gaps that may occur due to processing time:
                mLastPullDate = mLastPullDate.AddMinutes(Settings.ChargePullBufferMinutes)

                'Step 1:  Get the list of patients that received treatment in the defined time window:
                'Current limitation in system permits pulling for all patients...

                mSQL = GetSQL_VarisFamilyPatientsWithCharges(mLastPullDate, mPullEndDate)

                ' Each returned row must carry PatientSer. A Nothing table or zero rows is only
                ' logged, and the pull point is not advanced.
                Using dt As DataTable = GetRVDT(mSQL, Settings, 0, 120, False)
                    If dt IsNot Nothing Then
                        GarnolioLog("dtRV.Rows.Count=" & dt.Rows.Count, "", "")
                        If dt.Rows.Count > 0 Then
                            'when sucessfully reviewing all charges...
                            mResultOK = True
                            ' Aria, AriaVSP and Varian6 hand the whole table to
                            ' ProcessAriaCharges, and its Boolean alone decides whether the pull
                            ' point advances.
                            If (Settings.RVSystem = clsDataAccess.enumDatabaseRef.Aria OrElse Settings.RVSystem = clsDataAccess.enumDatabaseRef.AriaVSP) OrElse Settings.RVSystem = clsDataAccess.enumDatabaseRef.Varian6 Then
                                mResultOK = ProcessAriaCharges(dt, mLastPullDate, mPullEndDate, mPullStartDate, Settings.AllowTxForNonActive)
                            Else
                                If dt.Rows.Count > 0 Then
                                    mResultOK = True
                                End If
                                Dim mProgress As Int32 = 1
                                For Each drChargeData As DataRow In dt.Rows
                                    ' Cancelling returns at once and skips the date update, so the
                                    ' next run covers the same window again.
                                    If Settings.MyBackgroundWorker.CancellationPending Then
                                        GarnolioLog("Charge pull cancelled", "", "")
                                        Return
                                    End If
                                    Dim mStageID As Int32 = 0
                                    Dim mCourse As clsCourse = Nothing

                                    'Print a progress message:
                                    PrintChargePullStatusMessage(mProgress, dt.Rows.Count)

                                    'Get patient:
                                    mPat = GetPatientFromPatientRow(GetPatientRecord_VarisFamily(CLngNull(drChargeData("PatientSer"), 0)), True)
                                    If mPat Is Nothing Then
                                        GarnolioLog("No Patient found. Continuing to next record.", "", "")
                                        mProgress += 1
                                        Continue For
                                    End If

                                    'Get CourseID:
                                    mStageID = GetCurrentCourseStageID(mPat, False)
                                    If mStageID <= 0 Then
                                        GarnolioLog("No Stage ID found. Continuing to next record.", "", "")
                                        mProgress += 1
                                        Continue For
                                    End If

                                    'Creates new Course object here, if no exist. 
                                    mCourse = mPat.CourseManager.Course(mStageID)
                                    If mCourse Is Nothing Then
                                        GarnolioLog(String.Format("No Course record found with the stage id {0}. Continuing to next record.", mStageID), "", "")
                                        mProgress += 1
                                        Continue For

                                    End If

                                    PrintCourseHeaderMessage(mStageID, mCourse)

                                    'Check Courses string for cancelled, discontinued
                                    If mCourse.Status = clsCourse.eStageStatus.Cancelled Or (mCourse.Status <> clsCourse.eStageStatus.Active And Not Settings.AllowTxForNonActive) Then
                                        PrintCourseStatusMessage(eCourseStatusType.InvalidStatus, mPat.PrimaryID, mCourse)
                                    ElseIf mCourse.EOTDaily Then
                                        PrintCourseStatusMessage(eCourseStatusType.EOT, mPat.PrimaryID, mCourse)
                                    Else
                                        'Add Doses to Course:
                                        If Not GetAriaTreatmentRecords(mPat, CIntNull(drChargeData("PatientSer"), 0), mLastPullDate, mPullEndDate, mCourse) Then
                                            mResultOK = False
                                        Else
                                            modDosage.ProcessDoses(CIntNull(drChargeData("PatientSer"), 0), mPat, mCourse)
                                        End If
                                    End If

                                    mProgress += 1
                                Next
                            End If

                            ' On this path mResultOK is True unless a treatment-record load
                            ' failed, so skipped patients never hold back the pull point.
                            If mResultOK Then
                                'Step 3: Update the incremental pull point so we don't keep pulling in the same data
                                Call GarnoLio.UpdateDate(clsSettings.eCapturedDates.ChargeCapture, Settings.RVID, mDateBackCheck)
                            End If
                        Else
                            GarnolioLog(String.Format("No records to process for the timeframe {0} to {1} ", mLastPullDate, mPullEndDate), "", "")
                        End If
                    Else
                        GarnolioLog("No records found.", "", "")
                    End If
                End Using
            End If
        Catch ex As Exception
            LogError(ex, "modChargePull", "PullChargesFromVarisFamily", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Selects the stage to charge against from tblStage for the patient, keeping only stages whose
    ''' specialty differs from the Radiation value (a null specialty counts as 0). Active stages
    ''' sort first, then the highest stage ID; for example, inactive stage 12 and active stage 9
    ''' give 9. pAllowTxForNonActive is not read. The method returns 0 when there is no row or an
    ''' error occurs.
    ''' </summary>
    Private Function GetCurrentCourseStageID(ByVal pPat As clsPatient, Optional pAllowTxForNonActive As Boolean = False) As Integer
        Try
            GarnolioLog("Check for the current ACTIVE RADI course.", "", "")
            Dim mSQLStage As String = String.Format("SELECT lngStageID, CASE WHEN strStatus = 'A' THEN 1 ELSE 0 END blnActive FROM tblStage WHERE lngPatientID = {0} AND COALESCE(lngSpecialty, 0) <> {1} ORDER BY blnActive DESC, lngStageID DESC", pPat.PatientID, CInt(clsDataStageSP.eSpecialty.Radiation))
            ShowSQL(mSQLStage)
            Dim drCurrentStage As DataRow = clsDataAccess.GetDR(clsDataAccess.enumDatabaseRef.Primary, mSQLStage, True)

            Dim mCurrentRadiationCourseStageID As Integer = 0
            If drCurrentStage IsNot Nothing Then
                mCurrentRadiationCourseStageID = CIntNull(drCurrentStage("lngStageID"), 0)
                Dim blnActive As Boolean = CBoolNull(drCurrentStage("blnActive"), False)
                GarnolioLog_Format("Course found with stage ID {0} is{1}ACTIVE", mCurrentRadiationCourseStageID, If(blnActive, " ", " NOT "))
                ' When the database says the stage is active but the cached course disagrees, the
                ' course manager is refreshed, so the caller's later Status check sees the current
                ' status.
                If blnActive AndAlso pPat.CourseByStageID(mCurrentRadiationCourseStageID).Status <> clsCourse.eStageStatus.Active Then pPat.CourseManager.Refresh(True)
            End If
            Return mCurrentRadiationCourseStageID
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetCurrentCourseStageID", "", "")
            Return 0
        End Try
    End Function


End Module
