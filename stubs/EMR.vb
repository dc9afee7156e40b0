' Stand-in for onco.presentation.EMR: EMR nodes and document assignment (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.presentation.EMR
    Public Class clsEMRNodes
        Public Shared ReadOnly Property DataTable_EMR_Nodes As DataTable
    End Class
    Public Class clsEMR
        Public Shared Function Apply_Assign(p1 As String, p2 As clsPatientView, p3 As Integer, p4 As Date, p5 As String, p6 As clsSharedMethod.eEMRNodeIDType, p7 As Boolean, p8 As Boolean, p9 As Integer, p10 As Integer, p11 As Long) As Integer : End Function
    End Class

End Namespace
