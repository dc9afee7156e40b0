' Stand-in for onco.data.clsAddress, clsContacts and clsPatientAddresses: addresses and phone numbers (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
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
End Namespace
