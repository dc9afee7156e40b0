' Stand-in for onco.business.clsProcedures: a course's treatments and patient events (the vendor library cannot be had here).
' The chart tables: tblProcedureLog (the patient-event/procedure log), tblBillingLog (the charge of an event with a CPT),
' tblTreatmentDay (one row per treatment TreatDay records), tblInpatientLocation.
Option Strict Off
Option Explicit On

Namespace onco.business
    Public Class clsProcedures
        Private ReadOnly m_oCourse As clsCourse
        Private m_dtProcedureLog, m_dtInpatientLocation, m_dtBillingLog As DataTable

        Friend Sub New(pCourse As clsCourse)
            m_oCourse = pCourse
        End Sub

        Private ReadOnly Property PatientID As Integer
            Get
                Return CIntNull(m_oCourse.PatientID, 0)
            End Get
        End Property

        ''' <summary>
        ''' Records a patient event (procedure) of the course on dteProcessDate's day in tblProcedureLog and, when it carries a
        ''' CPT, its charge in tblBillingLog. A physician or centre of 0 falls back to the course's. Returns the new keys.
        ''' </summary>
        Public Function AddPatientEvent(dteProcessDate As Date, lngProcedureID As Integer, Optional strCPT As String = "", Optional lngQty As Integer = 1, Optional lngUDPID As Integer = 0, Optional eValidationLevel As eCPTValidationLevel = Nothing, Optional blnCompleted As Boolean = False, Optional lngTDLogID As Integer = 0, Optional lngBillLogID As Integer = 0, Optional lngPhysicianID As Long = 0, Optional blnTransferred As Boolean = False, Optional strProcedureNotes As String = "", Optional strEnteredBy As String = "", Optional strRequestedByPhone As String = "", Optional lngActID As Integer = -1, Optional blnIPLocation As Boolean = False, Optional blnReversed As Boolean = False, Optional intCenterNum As Long = 0, Optional intEnteredBy As Integer = 0, Optional p20 As String = "", Optional p21 As Boolean = False, Optional p22 As Object = Nothing, Optional p23 As String = "", Optional p24 As Integer = -1, Optional p25 As Integer = -1, Optional p26 As Boolean = False, Optional p27 As Boolean = False, Optional p28 As String = "", Optional p29 As String = "", Optional p30 As Integer = 0) As strctPatientEventStructure
            Dim dteService As Date = dteProcessDate.Date
            Dim lngPhys As Long = If(lngPhysicianID > 0, lngPhysicianID, m_oCourse.PhysicianID)
            Dim lngCenter As Long = If(intCenterNum > 0, intCenterNum, m_oCourse.CenterID)
            strCPT = If(strCPT, "").Trim
            Dim lngBill As Long = lngBillLogID
            If lngBill <= 0 AndAlso strCPT <> "" Then
                lngBill = ChartSql.Insert("INSERT INTO tblBillingLog (lngPatientID, lngStageID, dteService, strCPT, lngQuantity, lngPhysicianID, lngCenterID, dteSysLog) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                          PatientID, m_oCourse.StageID, dteService, strCPT, lngQty, lngPhys, lngCenter, Now)
            End If
            Dim lngProcLog As Long = ChartSql.Insert("INSERT INTO tblProcedureLog (lngPatientID, lngStageID, lngProcedureID, strCPT, lngQuantity, lngUDPID, blnCompleted, dteService, lngBillID, lngTDLogID, " &
                                                     "blnTransferred, lngPhysicianID, lngCenterID, blnIPLocation, blnReversed, strNotes, strEnteredBy, lngEnteredBy, dteSysLog) " &
                                                     "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18)",
                                                     PatientID, m_oCourse.StageID, lngProcedureID, strCPT, lngQty, lngUDPID, blnCompleted, dteService, lngBill, lngTDLogID,
                                                     blnTransferred, lngPhys, lngCenter, blnIPLocation, blnReversed, strProcedureNotes, strEnteredBy, intEnteredBy, Now)
            If lngBill > 0 Then ChartSql.Exec("UPDATE tblBillingLog SET lngProcLogID = @p0 WHERE lngBillingLogID = @p1 AND lngProcLogID IS NULL", lngProcLog, lngBill)
            m_dtProcedureLog = Nothing
            m_dtBillingLog = Nothing
            Return New strctPatientEventStructure(CInt(lngBill), lngProcLog)
        End Function

        ''' <summary>
        ''' Records a treatment of the course on pDate's day: a tblTreatmentDay row and its completed treatment event (RadTx)
        ''' with the CPT, under intUserID (else the course physician). A day already treated takes a second treatment only as BID
        ''' (blnBID or p5); otherwise nothing is written and False is returned. blnComplete, p8, blnUseWPNAsSigner and p10 change
        ''' nothing here.
        ''' </summary>
        Public Function TreatDay(pDate As Date, pModality As clsCourse.eModality, blnComplete As Boolean, blnBID As Boolean, Optional p5 As Boolean = False, Optional intUserID As Integer = 0, Optional strCPT As String = "", Optional p8 As Boolean = False, Optional blnUseWPNAsSigner As Boolean = False, Optional p10 As Boolean = False) As Boolean
            Dim blnSecond As Boolean = blnBID OrElse p5
            If Not blnSecond AndAlso GetTreatmentCountOnDay(pDate) > 0 Then Return False
            Dim lngPhys As Long = If(intUserID > 0, intUserID, m_oCourse.PhysicianID)
            Dim lngTDLog As Long = ChartSql.Insert("INSERT INTO tblTreatmentDay (lngPatientID, lngStageID, dteTreatment, lngModality, strCPT, blnBID, lngPhysicianID, dteSysLog) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                                   PatientID, m_oCourse.StageID, pDate.Date, pModality, If(strCPT, ""), blnSecond, lngPhys, Now)
            Dim oEvent As strctPatientEventStructure = AddPatientEvent(pDate, eProcedureLookupID.RadTx, strCPT, 1, 0, eCPTValidationLevel.Default, True, CInt(lngTDLog), 0, lngPhys, True)
            ChartSql.Exec("UPDATE tblTreatmentDay SET lngProcLogID = @p0 WHERE lngTDLogID = @p1", oEvent.lngProcLogID, lngTDLog)
            Return oEvent.lngProcLogID > 0
        End Function

        Public ReadOnly Property Center_ForBilling As onco.data.clsCenter
            Get
                Return m_oCourse.Center
            End Get
        End Property
        ''' <summary>Events of this procedure on the course; pDate of Date.MinValue/Nothing counts all days.</summary>
        Public Function GetProcCount(pProcedure As eProcedureLookupID, pDate As Date, p3 As Integer, p4 As Integer, p5 As Boolean) As Integer
            If pDate <= NULLDATE Then
                Return CInt(ChartSql.Scalar("SELECT COUNT(*) FROM tblProcedureLog WHERE lngStageID = @p0 AND lngProcedureID = @p1 AND COALESCE(blnReversed, 0) = 0", m_oCourse.StageID, pProcedure))
            End If
            Return GetProcCountOnDay(pProcedure, pDate, p3, p4, p5)
        End Function
        Public Function GetProcCountOnDay(pProcedure As eProcedureLookupID, pDate As Date, p3 As Integer, p4 As Integer, p5 As Boolean) As Integer
            Return CInt(ChartSql.Scalar("SELECT COUNT(*) FROM tblProcedureLog WHERE lngStageID = @p0 AND lngProcedureID = @p1 AND date(dteService) = date(@p2) AND COALESCE(blnReversed, 0) = 0",
                                        m_oCourse.StageID, pProcedure, pDate))
        End Function
        Public Function GetCPTCountOnDay(pCPT As String, pDate As Date) As Integer
            Return CInt(ChartSql.Scalar("SELECT COUNT(*) FROM tblProcedureLog WHERE lngStageID = @p0 AND strCPT = @p1 AND date(dteService) = date(@p2) AND COALESCE(blnReversed, 0) = 0",
                                        m_oCourse.StageID, pCPT, pDate))
        End Function
        Public Function GetTreatmentCountOnDay(pDate As Date) As Integer
            Return CInt(ChartSql.Scalar("SELECT COUNT(*) FROM tblTreatmentDay WHERE lngStageID = @p0 AND date(dteTreatment) = date(@p1)", m_oCourse.StageID, pDate))
        End Function
        ''' <summary>Whether the course already holds an event of this procedure on pDate's day.</summary>
        Public Function DoesProcExist(p1 As clsProcedures.eProcedureLookupID, p2 As Date) As Boolean
            Return GetProcCountOnDay(p1, p2, 0, 0, False) > 0
        End Function
        Public ReadOnly Property DataTable_ProcedureLog As DataTable
            Get
                If m_dtProcedureLog Is Nothing Then m_dtProcedureLog = ChartSql.TableToEdit("tblProcedureLog", "SELECT * FROM tblProcedureLog WHERE lngStageID = @p0", m_oCourse.StageID)
                Return m_dtProcedureLog
            End Get
        End Property
        Public Sub RecordChanges_ProcedureLog()
            If m_dtProcedureLog IsNot Nothing Then clsDataAccess.DataTable_RecordChanges(clsDataAccess.enumDatabaseRef.Oncochart, m_dtProcedureLog, "tblProcedureLog", "lngProcLogID")
        End Sub
        ''' <summary>Whether the patient is already marked inpatient on pDate's day.</summary>
        Public Function GetTreatmentInpatient(p1 As Date) As Boolean
            Return CInt(ChartSql.Scalar("SELECT COUNT(*) FROM tblInpatientLocation WHERE lngPatientID = @p0 AND date(dteInpatient) = date(@p1)", PatientID, p1)) > 0
        End Function
        ''' <summary>The hospital of the patient's latest inpatient stay up to pDate's day; 0 when none.</summary>
        Public Function GetInpatientLocationHospitalID(p1 As Date) As Integer
            Return CIntNull(ChartSql.Scalar("SELECT lngHospitalID FROM tblInpatientLocation WHERE lngPatientID = @p0 AND date(dteInpatient) <= date(@p1) ORDER BY dteInpatient DESC LIMIT 1", PatientID, p1), 0)
        End Function
        Public ReadOnly Property DataTable_InpatientLocation As DataTable
            Get
                If m_dtInpatientLocation Is Nothing Then m_dtInpatientLocation = ChartSql.TableToEdit("tblInpatientLocation", "SELECT * FROM tblInpatientLocation WHERE lngPatientID = @p0", PatientID)
                Return m_dtInpatientLocation
            End Get
        End Property
        Public Sub RecordChanges_InpatientLocation()
            If m_dtInpatientLocation IsNot Nothing Then clsDataAccess.DataTable_RecordChanges(clsDataAccess.enumDatabaseRef.Oncochart, m_dtInpatientLocation, "tblInpatientLocation", "lngInpatientLocationID")
        End Sub
        ''' <summary>Moves the patient's charges of pDate's day to the inpatient hospital p2.</summary>
        Public Sub AdjustInpatientBilling(p1 As Date, p2 As Integer)
            ChartSql.Exec("UPDATE tblBillingLog SET lngHospitalID = @p0 WHERE lngPatientID = @p1 AND date(dteService) = date(@p2)", p2, PatientID, p1)
            m_dtBillingLog = Nothing
        End Sub
        ''' <summary>Whether the course already has a second (BID) treatment on pDate's day.</summary>
        Public Function IsTreatmentBID(p1 As Date) As Boolean
            Return CInt(ChartSql.Scalar("SELECT COUNT(*) FROM tblTreatmentDay WHERE lngStageID = @p0 AND date(dteTreatment) = date(@p1) AND blnBID = 1", m_oCourse.StageID, p1)) > 0
        End Function
        ''' <summary>Whether the course already has a treatment on pDate's day.</summary>
        Public Function IsTreatmentCompleted(p1 As Date) As Boolean
            Return GetTreatmentCountOnDay(p1) > 0
        End Function
        Public ReadOnly Property DataTable_BillingLog As DataTable
            Get
                If m_dtBillingLog Is Nothing Then m_dtBillingLog = ChartSql.TableToEdit("tblBillingLog", "SELECT * FROM tblBillingLog WHERE lngStageID = @p0", m_oCourse.StageID)
                Return m_dtBillingLog
            End Get
        End Property
        Public Sub RecordChanges_BillingLog()
            If m_dtBillingLog IsNot Nothing Then clsDataAccess.DataTable_RecordChanges(clsDataAccess.enumDatabaseRef.Oncochart, m_dtBillingLog, "tblBillingLog", "lngBillingLogID")
        End Sub
        ''' <summary>Procedure IDs of the chart (tblProcedureLog.lngProcedureID); 29, 39 and 47 are the IDs the program also writes as numbers.</summary>
        Public Enum eProcedureLookupID
            RadTx = 1
            Electron = 21
            ElectronLine = 22
            Electrons_Use_Only = 23
            Electrons_Start = 24
            InpatientCaseStart = 29
            Ports = 39
            PortFilm_77417 = 39
            Blocks = 47
            PortFilm_77280 = 47
            Radiosurgery = 50
            SBRT = 51
            NeedsEval = 60
        End Enum
        Public Structure strctPatientEventStructure
            Friend Sub New(pBillLogID As Integer, pProcLogID As Long)
                lngBillLogID = pBillLogID
                lngProcLogID = pProcLogID
            End Sub
            Public ReadOnly Property lngBillLogID As Integer
            ''' <summary>The event's key in the patient-event (procedure) log.</summary>
            Public ReadOnly Property lngPatEventLogKey As Object
                Get
                    Return lngProcLogID
                End Get
            End Property
            Public ReadOnly Property lngProcLogID As Long
        End Structure
        Public Class DatabaseType
        End Class
        Public Enum eCPTValidationLevel
            None
            [Default]
            VALIDATION_NONE
            ValidateOnClaimsUpload
            NotValidated
        End Enum
    End Class
End Namespace
