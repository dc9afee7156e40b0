' Stand-in for onco.business.clsProcedures: a course's treatments and patient events (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.business
    Public Class clsProcedures
        Public Function AddPatientEvent(dteProcessDate As Date, lngProcedureID As Integer, Optional strCPT As String = "", Optional lngQty As Integer = 1, Optional lngUDPID As Integer = 0, Optional eValidationLevel As eCPTValidationLevel = Nothing, Optional blnCompleted As Boolean = False, Optional lngTDLogID As Integer = 0, Optional lngBillLogID As Integer = 0, Optional lngPhysicianID As Long = 0, Optional blnTransferred As Boolean = False, Optional strProcedureNotes As String = "", Optional strEnteredBy As String = "", Optional strRequestedByPhone As String = "", Optional lngActID As Integer = -1, Optional blnIPLocation As Boolean = False, Optional blnReversed As Boolean = False, Optional intCenterNum As Long = 0, Optional intEnteredBy As Integer = 0, Optional p20 As String = "", Optional p21 As Boolean = False, Optional p22 As Object = Nothing, Optional p23 As String = "", Optional p24 As Integer = -1, Optional p25 As Integer = -1, Optional p26 As Boolean = False, Optional p27 As Boolean = False, Optional p28 As String = "", Optional p29 As String = "", Optional p30 As Integer = 0) As strctPatientEventStructure : End Function
        Public Function TreatDay(pDate As Date, pModality As clsCourse.eModality, blnComplete As Boolean, blnBID As Boolean, Optional p5 As Boolean = False, Optional intUserID As Integer = 0, Optional strCPT As String = "", Optional p8 As Boolean = False, Optional blnUseWPNAsSigner As Boolean = False, Optional p10 As Boolean = False) As Boolean : End Function
        Public ReadOnly Property Center_ForBilling As onco.data.clsCenter
        Public Function GetProcCount(pProcedure As eProcedureLookupID, pDate As Date, p3 As Integer, p4 As Integer, p5 As Boolean) As Integer : End Function
        Public Function GetProcCountOnDay(pProcedure As eProcedureLookupID, pDate As Date, p3 As Integer, p4 As Integer, p5 As Boolean) As Integer : End Function
        Public Function GetCPTCountOnDay(pCPT As String, pDate As Date) As Integer : End Function
        Public Function GetTreatmentCountOnDay(pDate As Date) As Integer : End Function
        Public Function DoesProcExist(p1 As clsProcedures.eProcedureLookupID, p2 As Date) As Boolean : End Function
        Public ReadOnly Property DataTable_ProcedureLog As DataTable
        Public Sub RecordChanges_ProcedureLog() : End Sub
        Public Function GetTreatmentInpatient(p1 As Date) As Boolean : End Function
        Public Function GetInpatientLocationHospitalID(p1 As Date) As Integer : End Function
        Public ReadOnly Property DataTable_InpatientLocation As DataTable
        Public Sub RecordChanges_InpatientLocation() : End Sub
        Public Sub AdjustInpatientBilling(p1 As Date, p2 As Integer) : End Sub
        Public Function IsTreatmentBID(p1 As Date) As Boolean : End Function
        Public Function IsTreatmentCompleted(p1 As Date) As Boolean : End Function
        Public ReadOnly Property DataTable_BillingLog As DataTable
        Public Sub RecordChanges_BillingLog() : End Sub
        Public Enum eProcedureLookupID
            Electron
            ElectronLine
            InpatientCaseStart
            Blocks
            Radiosurgery
            SBRT
            Electrons_Use_Only
            Electrons_Start
            RadTx
            PortFilm_77417
            PortFilm_77280
            NeedsEval
            Ports
        End Enum
        Public Structure strctPatientEventStructure
            Public ReadOnly Property lngBillLogID As Integer
            Public ReadOnly Property lngPatEventLogKey As Object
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
