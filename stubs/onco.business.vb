' Stand-in for onco.business: courses, procedures, patient views, narratives (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.business
    Public Class clsCourse
        Public ReadOnly Property Procedures As clsProcedures
        Public ReadOnly Property Center As clsCenter
        Public ReadOnly Property Patient As clsPatientView
        Public Property Modality(Optional pDate As Object = Nothing) As eModality
            Get : End Get
            Set(value As eModality) : End Set
        End Property
        Public ReadOnly Property StageID As Integer
        Public Property PatientID As Object
        Public ReadOnly Property Status As clsCourse.eStageStatus
        Public ReadOnly Property StageDate As Object
        Public ReadOnly Property EOTDaily As Boolean
        Public Property PhysicianID As Long
        Public ReadOnly Property EOTDate As Date
        Public ReadOnly Property GetDiagnosisID As Object
        Public Property CenterID As Long
        Public ReadOnly Property CourseNumber As Object
        Public ReadOnly Property StagingPhysician As Long
        Public Property Specialty As clsSpecialty.eSpecialtyFlag
        Public Property RefPhysicianID As Long
        Public Property SysLogDate As Date
        Public Sub RecordChanges() : End Sub
        Public Property StartDate As Date
        Public Sub SetModality(p1 As clsCourse.eModality) : End Sub
        Public ReadOnly Property FollowUpCode As Object
        Public Enum eModality
            Tomo
            IMRT
            Proton
            Conventional
            SBRT
            SRS
        End Enum
        Public Enum eEnergy
            none
            eNA
            eNone
            e40
            e60
            e10
        End Enum
        Public Enum eComplexity
            Basic
            eC1
            eC2
            eC3
            eCTomo
            e3Level3
        End Enum
        Public Enum eStageStatus
            StageStatusUndefined
            Inactive
            Active
            Cancelled
            Discontinued
            StoppedInError
            Complete
        End Enum
    End Class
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
    Public Class clsPatientView
        Public ReadOnly Property CurrentCourse As clsCourse
        Public ReadOnly Property Contacts As clsContacts
        Public ReadOnly Property EmergencyContacts As clsEmergencyContacts
        Public ReadOnly Property Address As clsAddress
        Public Function GenderChar() As String : End Function
        Public Shared Function GenderChar(pGender As clsSharedMethod.eGender, pFlag As Boolean) As String : End Function
        Public Shared Function DoesPatientExist(p1 As String, p2 As clsPatientView.eDemoQueryWhere) As Boolean : End Function
        Public Function InsID(p1 As Date) As Integer : End Function
        Public ReadOnly Property PatientID As Object
        Public Shared Function CalculateNextSSN(p1 As Boolean) As String : End Function
        Public Property DOB As Date
        Public Property RVID As String
        Public Property Registered As Date
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property MaritalStatus As String
        Public Property EmploymentStatus As String
        Public Property Disability As String
        Public Shared Function GenderFromChar(p1 As String) As clsSharedMethod.eGender : End Function
        Public ReadOnly Property ONCOCHARTID As String
        Public Property Gender As clsSharedMethod.eGender
        Public Property SSN As String
        Public Property PrimaryID As String
        Public Property SecondaryID As String
        Public Property AccountNum As String
        Public Sub RecordChanges() : End Sub
        Public ReadOnly Property DataTable_Insurance As DataTable
        Public Function DataRowView_tblPatient(p1 As String) As Object : End Function
        Public ReadOnly Property InsCO As String
        Public ReadOnly Property LastName_FirstName As Object
        Public Enum eDemoQueryWhere
            SSN
        End Enum
    End Class
    Public Class clsInsurance
        Public ReadOnly Property CPTCodeSet As clsInsurance.eCPTCodeSetType
        Public Enum eCPTCodeSetType
            AMA
        End Enum
    End Class
    Public Class clsInsuranceManager
        Public Shared ReadOnly Property Instance As clsInsuranceManager
        Public Function Find(p1 As String, p2 As Integer) As clsInsurance : End Function
    End Class
    Public Class clsEmergencyContact
        Public ReadOnly Property Addresses As clsAddress
        Public Property LastName As String
        Public Property FirstName As String
        Public Property Relationship As String
        Public Property PrimaryContact As Boolean
        Public Property ReferenceType As clsEmergencyContacts.eEmergencyContactType
        Public ReadOnly Property Contacts As clsContacts
    End Class
    Public Class clsEmergencyContacts
        Public ReadOnly Property EmergencyContacts As List(Of clsEmergencyContact)
        Public ReadOnly Property DataTable_tblEmergencyContact As DataTable
        Public Function AddNew() As clsEmergencyContact : End Function
        Public Sub RecordChanges() : End Sub
        Public Enum eEmergencyContactType
            Patient
        End Enum
    End Class
    Public Class clsCourseManager
        Public ReadOnly Property Courses As List(Of clsCourse)
        Public Function Course(p1 As Integer) As clsCourse : End Function
        Public Sub Refresh(p1 As Boolean) : End Sub
        Public ReadOnly Property AddNew As clsCourse
    End Class
End Namespace

Namespace onco.business.Narratives
    Public Class NarrMethods
        Public Shared Function GetNarrBillMethod(pNarrType As Object, pNarrForm As String, Optional pOption As Object = Nothing) As eNarrBillMethod : End Function
        Public Shared Function CreateBlankNarr(p1 As String, p2 As String, p3 As String, p4 As Date, p5 As Object, p6 As clsProcedures.eProcedureLookupID, p7 As Long, Optional p8 As Object = Nothing, Optional p9 As clsSpecialty.eSpecialtyFlag = Nothing, Optional p10 As Boolean = False) As Integer : End Function
    End Class
    Public Enum eNarrBillMethod
        Narr
        OpenIfAvailable
        ChargeAndNarrative
        ChargeOnly
        NarrativeOnly
        CreateNarr
        PreferNarr
        UseCPT
        UseInsteadOfCharge
        UsedAndDidNotCharged
    End Enum
    Public Class clsNarrOptions
        Public Shared Function GetOptions(p1 As Integer) As clsNarrOptions.clsNarrOptionsView : End Function
        Public Class clsNarrOptionsView
            Public ReadOnly Property FormDxMapping As Boolean
        End Class
    End Class
    Public Enum eNarrBillMapping
        Blocks
        Stereotactic
    End Enum
End Namespace
