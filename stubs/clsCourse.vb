' Stand-in for onco.business.clsCourse and clsCourseManager: a patient's courses (tblStage) (the vendor library cannot be had here).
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
    Public Class clsCourseManager
        Public ReadOnly Property Courses As List(Of clsCourse)
        Public Function Course(p1 As Integer) As clsCourse : End Function
        Public Sub Refresh(p1 As Boolean) : End Sub
        Public ReadOnly Property AddNew As clsCourse
    End Class

End Namespace
