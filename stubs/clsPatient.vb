' Stand-in for onco.presentation.clsPatient: a patient with its course manager and addresses (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.presentation
    Public Class clsPatient
        Public ReadOnly Property CourseManager As clsCourseManager
        Public ReadOnly Property PrimaryID As String
        Public Shared Sub RefreshAll(p1 As Boolean) : End Sub
        Public ReadOnly Property PatientID As Integer
        Public ReadOnly Property PatientView As clsPatientView
        Public ReadOnly Property CurrentCourse As clsCourse
        Public Shared Function GetPatient(p1 As Integer, p2 As Boolean) As clsPatient : End Function
        Public Sub Release(p1 As Boolean) : End Sub
        Public Function PatientName(p1 As clsSharedMethod.eNameType) As Object : End Function
        Public ReadOnly Property AutKey As Long
        Public ReadOnly Property SSN As String
        Public Shared Function GetNewPatient() As clsPatient : End Function
        Public Function CreateNewCourse() As clsCourse : End Function
        Public ReadOnly Property Addresses As clsAddress
        Public Function CourseByStageID(p1 As Integer) As clsCourse : End Function
    End Class
End Namespace
