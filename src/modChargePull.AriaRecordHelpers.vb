' Helpers for the charge pull that read patient, session and treatment data from the Aria/Varian
' database. FindCPTOnDay_Aria checks whether any of several CPT codes was charged on a date,
' looking first in a supplied Aria table and then in the current course's procedures.
' GetAriaTreatmentRecords runs the charge-capture sessions query for a patient and date range, and
' passes each SessionSer to BillVarisFamilySession until the shared background worker asks to
' cancel. The other helpers map a Patient row to a clsPatient, or look up a Patient row or a
' session by serial number. Every method logs errors through LogError; some rethrow, while others
' return Nothing or False.
Imports System.Data.SqlClient
Imports onco.business
Imports onco.data
Imports onco.presentation

Partial Module modChargePull

#Region " Helpers "

    ''' <summary>
    ''' Returns True as soon as either source matches. When neither matches, or an exception is
    ''' logged, execution falls through and the function returns the Boolean default, False.
    ''' </summary>
    Private Function FindCPTOnDay_Aria(pdtAria As DataTable,
                                       pstrAriaPatientID As String,
                                       pdteTreatment As Date,
                                       poCurrentCourse As clsCourse,
                                       ParamArray pstrCPT() As String) As Boolean
        Try

            ' The window runs from midnight on the treatment date up to, but not including,
            ' midnight of the next day, so any time on that date matches. Joining the codes with
            ' "','" inside the quoted IN turns {"A","B"} into IN ('A','B').
            Dim lstrSQL As String = "PatientId = '{0}' AND TreatmentDate >= '{1}' AND TreatmentDate < '{2}' " +
                                    "AND strCPT IN ('{3}')"

            lstrSQL = String.Format(lstrSQL, pstrAriaPatientID, pdteTreatment.ToShortDateString,
                                    pdteTreatment.Date.AddDays(1).ToShortDateString, Join(pstrCPT, "','"))

            If pdtAria.Select(lstrSQL).Length > 0 Then Return True

            ' This fallback counts procedures already in the course for each code on the date part
            ' only, so charges that are not yet in the Aria table still count.
            For Each lstrCPT As String In pstrCPT
                If poCurrentCourse.Procedures.GetCPTCountOnDay(lstrCPT, pdteTreatment.Date) > 0 Then Return True
            Next

        Catch ex As Exception
            LogError(ex, "modChargePull", "FindCPTOnDay", "", "")
        End Try
    End Function 'FindCPTOnDay_Aria

    Private Function GetSessionSer(pActInstSer As Long) As Long
        Try
            Dim lngSessionSer As Long = 0
            ' COALESCE turns a null SessionSer into 0, so 0 means no session is linked to the
            ' activity instance.
            Dim lstrSQL = String.Format("SELECT COALESCE(SessionSer,0) AS SessionSer " & vbCrLf &
                                        "FROM   ScheduledActivity a " & vbCrLf &
                                        "JOIN   ActivitySession   b ON a.ScheduledActivitySer=b.ScheduledActivitySer " & vbCrLf &
                                        "WHERE  a.ActivityInstanceSer={0} ", pActInstSer)

            ShowSQL(lstrSQL)

            ' Pipe characters are removed from the SQL before it runs. CLngNull maps a null or
            ' missing result to 0L, matching the COALESCE default.
            lngSessionSer = clsSharedMethod.CLngNull(GetFieldValue_RV("SessionSer", lstrSQL.Replace("|", ""), Settings, False), 0L)

            Return lngSessionSer

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetSessionSer", "", "")
            Throw
        End Try
    End Function 'GetSessionSer

    Private Function GetPatientFromPatientRow(pDr As DataRow, Optional pblnAutoRetain As Boolean = True) As clsPatient
        Try
            Dim lintPatientID As Integer
            ' The row's RVIDField value is resolved to an internal patient ID through the
            ' configured primary and backup ID fields.
            lintPatientID = GetPatientIDFromMappingID(clsSharedMethod.CStrNull(pDr(Settings.RVIDField), ""),
                                                   Settings.OncochartIDField,
                                                   Settings.OncochartIDFieldBU)

            ' Any non-positive ID counts as unmapped. The PatientSer is logged and Nothing is
            ' returned, so callers must check for Nothing.
            If lintPatientID <= 0 Then
                clsSharedMethod.GarnolioLog(
                    String.Format("Unable to find patient for Ser [{0}]", clsSharedMethod.CLngNull(pDr("PatientSer"), 0L)),
                    "",
                    "")
                Return Nothing
            End If

            Return clsPatient.GetPatient(lintPatientID, pblnAutoRetain)

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetPatientFromPatientRow", "", "")
            Return Nothing
        End Try
    End Function 'GetPatientFromPatientRow


#End Region 'Helpers

#Region "Varian SQL"

    Public Function GetPatientRecord_VarisFamily(pPatientSer As Long) As DataRow
        Try
            ' Only the first matching row is returned. A null table and an empty table are logged
            ' with different markers, but both return Nothing.
            Using dt As DataTable = GetRVDT(String.Format("SELECT * FROM Patient WHERE PatientSer={0}", pPatientSer),
                                            Settings, 0, 120, False)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        Return dt.Rows(0)
                    Else
                        clsSharedMethod.GarnolioLog("Patient not found with the provided parameters. {Rows=0}", "", "")
                        Return Nothing
                    End If
                Else
                    clsSharedMethod.GarnolioLog("Patient not found with the provided parameters. {Rows=Nothing}", "", "")
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            LogError(ex, "modChargePull", "GetAriaPatientRecord", "", "")
            Throw
        End Try
    End Function 'GetPatientRecord_VarisFamily

#End Region

#Region "SQL - Varian"

#Region "Varian Treatments"

    ''' <summary>
    ''' pStartDate and pEndDate only shape the sessions query, while pPat, pPatSer and pCourse are
    ''' passed on to each billing call. Returns False on cancellation, when no rows are found, when
    ''' the table is null, or on an exception.
    ''' </summary>
    Private Function GetAriaTreatmentRecords(pPat As clsPatient,
                                             pPatSer As Integer,
                                             pStartDate As Date,
                                             pEndDate As Date,
                                             pCourse As clsCourse) As Boolean
        Try

            Dim lblnResult As Boolean = True

            Using dt = GetRVDT(GetChargeCaptureSessionsString_VarisFamily(pPatSer, pStartDate, pEndDate), Settings, 0, 120, False)

                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then

                        For Each dr As DataRow In dt.Rows

                            ' Cancellation is checked before each session, so sessions billed
                            ' earlier in the loop stay billed when the function returns False.
                            If Settings.MyBackgroundWorker.CancellationPending Then
                                clsSharedMethod.GarnolioLog("Cancelled Charge Pull", "", "")
                                Return False
                            End If

                            ' A null SessionSer becomes 0 and is still passed to
                            ' BillVarisFamilySession.
                            BillVarisFamilySession(
                                clsSharedMethod.CIntNull(dr("SessionSer"), 0), 0,
                                pPat, pPatSer, pCourse)

                        Next
                    Else
                        clsSharedMethod.GarnolioLog(String.Format("No treatment records found for Patient [Ser: {0}] ,ROWS=0", pPatSer), "", "")
                        Return False
                    End If

                Else
                    clsSharedMethod.GarnolioLog(String.Format("No treatment records found for Patient [Ser: {0}] ,NOTHING", pPatSer), "", "")
                    Return False
                End If
            End Using

            Return lblnResult

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetAriaTreatmentRecords", "", "")
            Return False
        End Try
    End Function 'GetAriaTreatmentRecords

#End Region

#End Region

End Module
