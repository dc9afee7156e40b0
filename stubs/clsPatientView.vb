' Stand-in for onco.business.clsPatientView, insurance and emergency contacts: a patient's demographics (tblPatient) (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.business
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
End Namespace
