' Stand-in for onco.presentation: the patient object, EMR nodes, messages and sign-in (the vendor library cannot be had here).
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
    Public Module DllDeclarations
        Public Property MyGlobals As clsGlobals
    End Module
    Public Class frmMain
        Inherits System.Windows.Forms.Form
    End Class
    Public Class clsXML
    End Class
    Public Class clsMapping
    End Class
    Public Class ucMessageCompose
        Public Shared Sub SendONCOCHARTMessage(p1 As String, p2 As Object, p3 As List(Of Integer)) : End Sub
    End Class
End Namespace

Namespace onco.presentation.EMR
    Public Class clsEMRNodes
        Public Shared ReadOnly Property DataTable_EMR_Nodes As DataTable
    End Class
    Public Class clsEMR
        Public Shared Function Apply_Assign(p1 As String, p2 As clsPatientView, p3 As Integer, p4 As Date, p5 As String, p6 As clsSharedMethod.eEMRNodeIDType, p7 As Boolean, p8 As Boolean, p9 As Integer, p10 As Integer, p11 As Long) As Integer : End Function
    End Class
End Namespace
