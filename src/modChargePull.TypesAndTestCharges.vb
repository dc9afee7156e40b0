Imports onco.data
Imports onco.business
Imports onco.presentation
Imports onco.data.components
Imports ADODB


Partial Module modChargePull
    Public Enum eCourseStatusType
        InvalidStatus = 0
        EOT = 1
    End Enum
    Public Enum eElectronUse
        Start
        Use
        Halt
    End Enum
    ''' <summary>
    ''' The trailing comments pair each field with a column name that also appears in the test query
    ''' below, such as strCPT, CourseSer and ActivityCaptureSer.
    ''' </summary>
    Public Structure strctChargeData
        Dim PatientRVID As Integer      'PatientSer
        Dim ChargeID As Integer         'ActivityCaptureSer
        Dim ChargeDate As Date          'TreatmentDate
        Dim StaffRVID As Integer        'AttendingOncologistSer
        Dim Fractions As Integer
        Dim Quantity As Integer         'SessionCount
        Dim RVDailyTxCount As Integer   'ActivityInstanceSer
        Dim CPT As String               'strCPT
        Dim InPatient As Boolean
        Dim StageID As Integer          'CourseSer
    End Structure
    ''' <summary>
    ''' Builds one literal SELECT row per test treatment date, joins them with UNION into a single
    ''' query, runs it against the RV database and hands the resulting table to ProcessAriaCharges;
    ''' any exception is logged and swallowed, so the caller never sees a failure.
    ''' </summary>
    Public Sub InsertTestingCharges_IMRT()
        Try
            Dim CPTVal As String = "77418"
            Dim CourseSerVal As Long = 103351
            Dim PatientSerVal As Long = 16372
            ' This starting value is replaced with each entry of DateList inside the row-building
            ' loop.
            Dim TXDateVal As Date = CDateNull("2013-08-27", #1/1/1900#)
            Dim SessionSerVal As Long = 0
            Dim SessionInstanceSerVal As Long = 0
            Dim ActivityCaptureSerVal As Long = 0
            Dim DepartmentSerVal As Long = 0
            Dim AttendingOncologistSerVal As Long = 1
            Dim AttendingOncologistSerValUsed As Long = 1133
            Dim DoctorIDVal As String = "TESTDR"
            Dim PatientIDVal As String = "E000000001"
            Dim DateCount As Integer = 0

            Dim mysql As New List(Of String)

            ' The number of dates returned, fifteen here, sets how many rows the union query gets
            ' and how long both serial lists must be.
            Dim DateList As List(Of Date) = LoadTestingTreatmentDates()
            DateCount = DateList.Count


            Dim ActivityInstanceSerList As New List(Of Long)
            Dim ActivityInstanceSerStart As Long = 3002760L
            ' Only even indices above zero get a serial. Index 0 gives 0, 1 gives 0, 2 gives
            ' 3002762, 3 gives 0, 4 gives 3002764, and so on.
            For index As Integer = 0 To DateCount - 1
                If (index > 0) And (index Mod 2 = 0) Then
                    ActivityInstanceSerList.Add(ActivityInstanceSerStart + index)
                Else
                    ActivityInstanceSerList.Add(0)
                End If
            Next

            Dim ActivityCaptureSerList As New List(Of Long)
            'Now add sequential numbers to that
            Dim ActivityCaptureSerStart As Long = 4030922

            'modActivityCapture
            For iter As Integer = 0 To ActivityInstanceSerList.Count - 1
                ' Sequential serials, one per instance entry: index 0 gives 4030922 and index 14
                ' gives 4030936.
                ActivityCaptureSerList.Add(ActivityCaptureSerStart + iter)
            Next

            ' The patient lookup runs before any rows are built, so a missing patient is pulled in
            ' before the charges that refer to it are processed.
            If clsDataAccess.GetEOF(clsDataAccess.enumDatabaseRef.RV, String.Format("SELECT * FROM tblPatient WHERE strPrimaryID='{0}'",
                                                                          PatientIDVal)) = True Then
                InsertMissingPatient(PatientIDVal)
            End If

            For index As Integer = 0 To DateCount - 1
                SessionInstanceSerVal = ActivityInstanceSerList(index)
                ActivityCaptureSerVal = ActivityCaptureSerList(index)
                TXDateVal = DateList(index)
                ' Millisecond is read three times, so this is about 200000 + 111 × m when all
                ' reads agree. For example, m = 5 gives 200555, and the range is 200000 to 310889.
                ' Math.Round leaves the integer unchanged.
                DepartmentSerVal = 200000 + CIntNull(Math.Round(DateAndTime.Now.Millisecond, 0) * 100, 0) +
                                         CIntNull(Math.Round(DateAndTime.Now.Millisecond, 0) * 10, 0) + CIntNull(Math.Round(DateAndTime.Now.Millisecond, 0), 0)

                'modOMDCapture
                mysql.Add(String.Format("SELECT '{0}' AS strCPT,{1} as CourseSer,{2} AS PatientSer,CAST('{3}' AS DATETIME) AS TreatmentDate,
        {4} AS SessionSer, {5} AS ActivityInstanceSer,{6} AS DepartmentSer,
        {7} AS AttendingOncologistSer, '{8}' AS DoctorId,'{9}' AS PatientId,{10} AS ActivityCaptureSer ",
                                        CPTVal, CourseSerVal, PatientSerVal, TXDateVal, SessionInstanceSerVal, DepartmentSerVal, AttendingOncologistSerVal,
                                        AttendingOncologistSerValUsed, DoctorIDVal, PatientIDVal, ActivityCaptureSerVal))
            Next

            ' The rows are joined with " UNION " and a newline, and the single ORDER BY sorts the
            ' combined result. UNION drops duplicate rows, but each row carries a distinct
            ' ActivityCaptureSer, so none are lost.
            Dim sql As String = String.Format("{0}{1}{2}", Join(mysql.ToArray, " UNION " & vbNewLine), vbNewLine, "ORDER BY TreatmentDate")

            ShowSQL(sql)

            Using ONCODT As DataTable = GetRVDT(sql, Settings, 0, 120, False)

                ' All three fixed dates passed here fall before the earliest entry in the test
                ' date list.
                ProcessAriaCharges(ONCODT, CDateNull("2013-08-19", #1/1/1900#), CDateNull("2013-08-25", #1/1/1900#), CDateNull("2012-01-01", #1/1/1900#), False)

            End Using

        Catch ex As Exception
            LogError(ex, "modChargePull", "InsertTestingCharges", "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Returns fifteen timestamps in ascending order, all at the same time of day.
    ''' </summary>
    Private Function LoadTestingTreatmentDates() As List(Of Date)
        Dim retv As New List(Of Date)
        retv.Add(CDateNull("2013-08-27 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-08-28 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-08-29 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-08-30 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-03 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-04 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-05 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-06 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-09 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-10 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-11 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-12 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-13 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-16 07:00:00", #1/1/1900#))
        retv.Add(CDateNull("2013-09-17 07:00:00", #1/1/1900#))
        Return retv
    End Function
    ''' <summary>
    ''' Looks up the patient in the RV Patient table by the configured ID column and passes each
    ''' matching row to ProcessPatient_PublicAccessTest. It returns False when no column is
    ''' configured or when an exception is raised.
    ''' </summary>
    Private Function InsertMissingPatient(pPatientID As String) As Boolean
        Try
            Dim sql As String = ""
            ' The configured column name is spliced directly into the WHERE clause, so an empty
            ' setting is logged and stops the lookup before any query is built.
            If GARNOLIO.Settings.RVIDField = "" Then
                clsSharedMethod.GarnolioLog("There is no RV ID field", "", "")
                Return False
            End If
            ' The quotes in the ID are doubled so it stays inside its literal, for example O'Neil
            ' becomes O''Neil. No column from the left-joined address or payor tables is selected,
            ' so DISTINCT collapses the repeats those joins produce. AcctNum is always an empty
            ' string.
            sql = String.Format("SELECT DISTINCT A.PatientSer AS Ser,COALESCE(A.SSN,'') AS SSN,COALESCE(PatientId,'') AS PatID,COALESCE(PatientId2,'') AS PatID2, COALESCE(NULL,'') AS AcctNum, 
                A.Sex,A.DateOfBirth,A.CreationDate,A.LastName,A.FirstName,A.MiddleName 
FROM Patient A 
LEFT JOIN PatientAddress AB ON AB.PatientSer = A.PatientSer 
LEFT JOIN Address B ON B.AddressSer=AB.AddressSer 
LEFT JOIN PatientPayor C ON C.PatientSer = A.PatientSer 
WHERE {0} = '{1}'
ORDER BY Ser ", GARNOLIO.Settings.RVIDField, Replace(pPatientID, "'", "''"))

            Using tmpDT As DataTable = GetRVDT(sql, Settings, 0, 120, False)
                ' A Nothing result or an empty table skips processing without any logging.
                If Not IsNothing(tmpDT) Then
                    If tmpDT.Rows.Count > 0 Then
                        Dim drRow As DataRow
                        For Each drRow In tmpDT.Rows
                            ProcessPatient_PublicAccessTest(drRow)
                        Next
                    End If
                End If

            End Using

        Catch ex As Exception
            LogError(ex, "modChargePull", "InsertMissingPatient", "", "")
            Return False
        End Try
    End Function

End Module
