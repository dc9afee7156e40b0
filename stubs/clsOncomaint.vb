' Stand-in for onco.data.clsOncomaint: CPT codes and narrative maintenance tables (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data.clsOncomaint
    Public Module clsOncomaint
        Public ReadOnly Property tblCPTCode As DataTable
        Public ReadOnly Property tblNarr_FormDiagnosis As DataTable
        Public ReadOnly Property tblProcedureLookup_TreatmentProcIDsString As String
        Public Function tblNarrForm_GetValue(p1 As String, p2 As String, p3 As String) As Object : End Function
        Public Function tblNarr_Type_GetValue(p1 As String, p2 As String) As Object : End Function
        Public Enum eDiagnosisType
            Breast_External_Beam_With_SIB_or_Boost_DI
            Breast_External_Beam_with_Accelerated_Partial_Breast_Irradiation
            Breast_Regional_Node_Irradiation
        End Enum
    End Module

End Namespace
