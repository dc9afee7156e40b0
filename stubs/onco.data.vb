' Stand-in for the rest of onco.data: globals, maintenance tables, centre, modules, events (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    Public Class clsGlobals
        Public Sub New(pProgram As eProgram) : End Sub
        Public Property Parent As System.Windows.Forms.Form
        Public Property MDI_Client As Object
        Public ReadOnly Property Path As clsPath
        Public ReadOnly Property GlobalEvents As clsGlobalEvents
        Public ReadOnly Property Center As clsCenter
        Public ReadOnly Property UserID As Integer
        Public ReadOnly Property CenterAbbr As String
        Public ReadOnly Property CenterID As Integer
        Public Enum eProgram
            GARNOLIO
        End Enum
        Public Class clsPath
            Public ReadOnly Property Environment As String
        End Class
    End Class
    Public Module DllDeclarations
        Public Property MyGlobals As clsGlobals
    End Module
    Public Class clsErrorLog
        Public Shared Sub WriteErrorLog(p1 As Exception, p2 As Boolean) : End Sub
    End Class
    Public Class clsApp
    End Class
    Public Class clsObjectRetrieval
    End Class
    Public Class clsDatabaseUtilities
    End Class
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
    Public Class clsCenter
        Implements IDisposable
        Public Shared Function GetCenter(pCenterID As Object) As clsCenter : End Function
        Public Function ReadCenterOption(pOption As String) As Object : End Function
        Public Shared Function ReadCenterOption(pCenterID As Integer, pOption As String) As Object : End Function
        Public Function ReadCenterOption(Of T)(pOption As String) As T : End Function
        Public ReadOnly Property BillingMode As eBillingMode
        Public ReadOnly Property TomoOnly As Boolean
        Public ReadOnly Property FacilityType As eFacilityType
        Public Sub Dispose() Implements IDisposable.Dispose : End Sub
        Public ReadOnly Property WeeklyManagement As Object
        Public ReadOnly Property CenterAbbr As Object
        Public ReadOnly Property CenterID As Integer
        Public Enum eBillingMode
            Price_Master_2012
            None
        End Enum
        Public Enum eFacilityType
            HOSPITAL
            [Private]
            Inpatient
        End Enum
    End Class
    Public Class clsSpecialty
        Public Enum eSpecialtyFlag
            Onco
            Onc
            Oncology
        End Enum
    End Class
    Public Class clsModular
        Public Shared Function Expired(p1 As clsModular.eComponentType) As Boolean : End Function
        Public Enum eComponentType
            HybridCodeSetsEnabled
            ChargePullForSBRTCodes
            Brachy
        End Enum
    End Class
    Public Class clsUserSettings
        Public Shared Function ReadEnvSetting(Of T)(p1 As clsUserSettings.eUserSettings) As T : End Function
        Public Enum eUserSettings
            DefaultCPTCodeSet
        End Enum
    End Class
    Public Class clsGlobalEvents
        Public Shared Function GetGlobalEvents() As clsGlobalEvents : End Function
        Public Sub SendMessage(p1 As clsScheduleManager.clsAppointment, p2 As MessageEventArgs.GlobalTableMessageEventArgs) : End Sub
        Public Enum eMessageType
            GlobalScheduleUpdated
        End Enum
    End Class
    Public Class MessageEventArgs
        Public Class GlobalTableMessageEventArgs
            Inherits System.EventArgs
            Public Sub New(pMessageType As clsGlobalEvents.eMessageType, pTable As DataTable) : End Sub
        End Class
    End Class
    Public Class clsDataStageSP
        Public Enum eSpecialty
            Radiation
        End Enum
    End Class
End Namespace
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
Namespace onco.data.components
    Public Class Placeholder_components
    End Class

End Namespace
Namespace onco.data.constants
    Public Class Placeholder_constants
    End Class

End Namespace
Namespace onco.data.businessobjects
    Public Class Placeholder_businessobjects
    End Class

End Namespace
