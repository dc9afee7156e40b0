' Stand-in for onco.data.clsMaintTables: the chart's maintenance tables (users, resources, insurance, hospitals, centres) (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    Public Class clsMaintTables
        Public Shared ReadOnly Property tblResource_Procedure As DataTable
        Public Shared ReadOnly Property tblInpatientHospital As DataTable
        Public Shared ReadOnly Property tblInsurance As DataTable
        Public Shared ReadOnly Property tblPhysicianReferring As DataTable
        Public Shared Function tblUser_GetName(pUserID As Long, pNameType As clsSharedMethod.eNameType) As String : End Function
        Public Shared Function tblCenter_GetValue(Of T)(pCenterID As Long, pField As String) As T : End Function
        Public Shared Function tblInpatientHospital_FieldValue(pHospitalID As Integer, pField As String) As Object : End Function
        Public Shared Function tblCenter_Row(pCenterKey As String) As DataRow : End Function
        Public Shared Sub tblResource_Procedure_RecordChanges() : End Sub
        Public Shared Sub tblResource_Procedure_Refresh() : End Sub
        Public Shared Sub tblSchedule_Clean() : End Sub
    End Class
End Namespace
