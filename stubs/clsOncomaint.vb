' Stand-in for onco.data.clsOncomaint: CPT codes and narrative maintenance tables (the vendor library cannot be had here).
' Each read goes to the chart database (tblCPTCode, tblNarr_FormDiagMapping, tblNarrForm, tblNarr_Type).
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

Namespace onco.data.clsOncomaint
    Public Module clsOncomaint
        Public ReadOnly Property tblCPTCode As DataTable
            Get
                Return onco.business.ChartSql.Table("SELECT * FROM tblCPTCode")
            End Get
        End Property
        Public ReadOnly Property tblNarr_FormDiagnosis As DataTable
            Get
                Return onco.business.ChartSql.Table("SELECT * FROM tblNarr_FormDiagMapping")
            End Get
        End Property
        ''' <summary>The procedure IDs that are treatments, as an SQL list: the treatment event clsProcedures.TreatDay writes.</summary>
        Public ReadOnly Property tblProcedureLookup_TreatmentProcIDsString As String
            Get
                Return CInt(onco.business.clsProcedures.eProcedureLookupID.RadTx).ToString
            End Get
        End Property
        ''' <summary>A column (p3) of the form p2 of narrative type p1.</summary>
        Public Function tblNarrForm_GetValue(p1 As String, p2 As String, p3 As String) As Object
            Return onco.business.ChartSql.Scalar(String.Format("SELECT f.{0} FROM tblNarrForm f JOIN tblNarr_Type t ON t.lngNarrTypeID = f.lngNarrTypeID WHERE t.strNarrType = @p0 AND f.strNarrForm = @p1", Column(p3)), p1, p2)
        End Function
        ''' <summary>A column (p2) of narrative type p1.</summary>
        Public Function tblNarr_Type_GetValue(p1 As String, p2 As String) As Object
            Return onco.business.ChartSql.Scalar(String.Format("SELECT {0} FROM tblNarr_Type WHERE strNarrType = @p0", Column(p2)), p1)
        End Function
        Private Function Column(pName As String) As String
            If Not Regex.IsMatch(pName, "^\w+$") Then Throw New ArgumentException("Not a column name: " & pName)
            Return pName
        End Function
        ''' <summary>Diagnosis IDs of the chart (tblStage.lngDiagnosisID); 0 is no diagnosis.</summary>
        Public Enum eDiagnosisType
            Breast_External_Beam_With_SIB_or_Boost_DI = 31
            Breast_External_Beam_with_Accelerated_Partial_Breast_Irradiation = 32
            Breast_Regional_Node_Irradiation = 33
        End Enum
    End Module

End Namespace
