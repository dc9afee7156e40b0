' Stand-in for the rest of onco.data: globals, maintenance tables, centre, contacts, addresses, schedules (the vendor library cannot be had here).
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
    Public Class clsContacts
        Public ReadOnly Property contactList As clsContactList
        Public ReadOnly Property DataTable_tblContact As DataTable
        Public Function AddNew() As clsContacts.clsContactsView : End Function
        Public ReadOnly Property HasContacts As Boolean
        Public Sub RecordChanges() : End Sub
        Public Enum eContactType
            Patient
            EmergencyContact
            TelephoneNumber
        End Enum
        Public Class clsContactsView
            Public Property TypeCode As String
            Public Property UseCode As String
            Public Property PhoneNumber As String
            Public ReadOnly Property ContactID As Object
            Public Property ContactType As clsContacts.eContactType
            Public Property Email As String
            Public Property Extension As String
        End Class
        Public Class clsContactList
            Inherits List(Of clsContacts.clsContactsView)
            Public Function Find(pCriteria As KeyValuePair(Of String, Object)()) As clsContactsView : End Function
        End Class
    End Class
    Public Class clsPatientAddresses
        Public Enum enumAddressType
            Home
            Patient
            RefPhy
        End Enum
    End Class
    Public Class clsAddress
        Public ReadOnly Property Address As DataTable
        Public ReadOnly Property BindingSource_tblAddress As System.Windows.Forms.BindingSource
        Public Sub New(pType As clsPatientAddresses.enumAddressType, Optional pReferenceID As Long = 0) : End Sub
        Public Function AddNew() As DataRowView : End Function
        Public Function RecordChanges() As DataTable : End Function
        Public ReadOnly Property Key As Object
        Public ReadOnly Property HasAddress As Boolean
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property Country As String
        Public Property EmailPrimary As String
        Public Property WorkOther As String
        Public Property ReferenceID As Integer
        Public ReadOnly Property Phone As Object
    End Class
    Public Class clsScheduleManager
        Public Shared Function FindAppointmentByID(p1 As Integer) As clsScheduleManager.clsAppointment : End Function
        Public Shared Function AddNew() As clsScheduleManager.clsAppointment : End Function
        Public Shared Function GetScheduleManager(p1 As String) As clsScheduleManager : End Function
        Public Class clsAppointment
            Public ReadOnly Property ScheduledProcedures As List(Of Object)
            Public Property Canceled As Boolean
            Public Property CanceledUserID As Integer
            Public Property CanceledDate As Date
            Public Property CancelReason As String
            Public Property StartDate As Date
            Public Property EndDate As Date
            Public Property Note As String
            Public Property EditedDate As Date
            Public Property EditedUserID As Integer
            Public Property ResourceID As Integer
            Public Sub AddAdditionalResource(p1 As Integer, p2 As Integer) : End Sub
            Public Function RecordChanges(p1 As Boolean, p2 As Boolean, p3 As Boolean, p4 As Object, p5 As List(Of KeyValuePair(Of clsScheduleManager.clsAppointment, DataRow)), p6 As Boolean) As Boolean : End Function
            Public Property PatientID As Long
            Public Property PatientName As Object
            Public Property StageID As Integer
            Public Property PhysicianID As Long
            Public Property PhysicianName As String
            Public Property CenterID As Long
            Public Property IsWaiting As Boolean
            Public Property PickedUp As Boolean
            Public Property Complete As Boolean
            Public Property CreatedUserID As Integer
            Public Property Specialty As Integer
            Public Property ScheduledActivitySer As Long
            Public Property ActivityInstanceSer As Long
            Public Property OutageID As Integer
            Public Sub CancelAppointment(p1 As String, p2 As Boolean) : End Sub
            Public Property CreatedDate As Date
            Public Property SubCategoryID As Integer
            Public Property Sch_Id As Integer
            Public Property Sch_Set_Id As Integer
            Public ReadOnly Property ScheduleID As Object
        End Class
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
