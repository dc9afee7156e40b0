' Stand-in for onco.data.clsAddress, clsContacts and clsPatientAddresses: addresses (tblAddress) and phone numbers or
' e-mail addresses (tblContact) of a patient, an emergency contact or a referring physician, read from and saved to the
' chart database (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    ''' <summary>
    ''' The contacts (tblContact rows) of one owner: a patient or an emergency contact (intReferenceType, intReferenceID).
    ''' Read when first used; RecordChanges saves the added and changed ones.
    ''' </summary>
    Public Class clsContacts
        Private ReadOnly m_eOwnerType As eContactType
        Private ReadOnly m_fnReferenceID As Func(Of Long)
        Private m_dtContact As DataTable
        Private m_lstContacts As clsContactList

        ''' <summary>Stand-in only: pGetReferenceID gives the owner's key, which an owner not saved yet has only later.</summary>
        Friend Sub New(pOwnerType As eContactType, pGetReferenceID As Func(Of Long))
            m_eOwnerType = pOwnerType
            m_fnReferenceID = pGetReferenceID
        End Sub

        Private Sub Load()
            If m_dtContact IsNot Nothing Then Return
            m_dtContact = onco.business.ChartSql.TableToEdit("tblContact", "SELECT * FROM tblContact WHERE intReferenceType = @p0 AND intReferenceID = @p1 ORDER BY lngContactID",
                                                             m_eOwnerType, m_fnReferenceID())
            m_lstContacts = New clsContactList
            For Each dr As DataRow In m_dtContact.Rows
                m_lstContacts.Add(New clsContactsView(dr))
            Next
        End Sub

        Public ReadOnly Property contactList As clsContactList
            Get
                Load()
                Return m_lstContacts
            End Get
        End Property
        Public ReadOnly Property DataTable_tblContact As DataTable
            Get
                Load()
                Return m_dtContact
            End Get
        End Property
        ''' <summary>A new contact of this owner (of the owner's contact type until set); RecordChanges adds it.</summary>
        Public Function AddNew() As clsContacts.clsContactsView
            Load()
            Dim dr As DataRow = m_dtContact.NewRow
            dr("intReferenceType") = CInt(m_eOwnerType)
            dr("intContactType") = CInt(m_eOwnerType)
            m_dtContact.Rows.Add(dr)
            Dim oView As New clsContactsView(dr)
            m_lstContacts.Add(oView)
            Return oView
        End Function
        Public ReadOnly Property HasContacts As Boolean
            Get
                Return contactList.Count > 0
            End Get
        End Property
        ''' <summary>Writes the added and changed contacts to tblContact; added ones get the owner's key, which must exist by now.</summary>
        Public Sub RecordChanges()
            If m_dtContact Is Nothing Then Return
            onco.business.ChartSql.SaveOwnedRows(m_dtContact, "lngContactID", "intReferenceID", m_fnReferenceID, "A contact cannot be saved before its owner (" & m_eOwnerType.ToString & ") is saved.")
        End Sub

        Public Enum eContactType
            Patient
            EmergencyContact
            TelephoneNumber
        End Enum

        ''' <summary>One contact: a phone number (TypeCode PH, CP, BP) or an e-mail address (Internet) with its use (PRN, WPN, NET, ...).</summary>
        Public Class clsContactsView
            Private ReadOnly m_drContact As DataRow

            Friend Sub New(pRow As DataRow)
                m_drContact = pRow
            End Sub

            Private Function GetText(pColumn As String) As String
                Return CStrNull(m_drContact(pColumn), "")
            End Function
            Private Sub SetText(pColumn As String, pValue As String)
                If IsDBNull(m_drContact(pColumn)) OrElse CStr(m_drContact(pColumn)) <> pValue Then m_drContact(pColumn) = If(pValue, "")
            End Sub

            Public Property TypeCode As String
                Get
                    Return GetText("strTypeCode")
                End Get
                Set(value As String)
                    SetText("strTypeCode", value)
                End Set
            End Property
            Public Property UseCode As String
                Get
                    Return GetText("strUserCode")
                End Get
                Set(value As String)
                    SetText("strUserCode", value)
                End Set
            End Property
            Public Property PhoneNumber As String
                Get
                    Return GetText("strPhoneNumber")
                End Get
                Set(value As String)
                    SetText("strPhoneNumber", value)
                End Set
            End Property
            ''' <summary>tblContact.lngContactID; 0 until the contact is saved.</summary>
            Public ReadOnly Property ContactID As Object
                Get
                    Return CLngNull(m_drContact("lngContactID"), 0)
                End Get
            End Property
            Public Property ContactType As clsContacts.eContactType
                Get
                    Return CType(CIntNull(m_drContact("intContactType"), 0), clsContacts.eContactType)
                End Get
                Set(value As clsContacts.eContactType)
                    If CIntNull(m_drContact("intContactType"), -1) <> CInt(value) Then m_drContact("intContactType") = CInt(value)
                End Set
            End Property
            Public Property Email As String
                Get
                    Return GetText("strEmail")
                End Get
                Set(value As String)
                    SetText("strEmail", value)
                End Set
            End Property
            Public Property Extension As String
                Get
                    Return GetText("strExtension")
                End Get
                Set(value As String)
                    SetText("strExtension", value)
                End Set
            End Property
        End Class

        Public Class clsContactList
            Inherits List(Of clsContacts.clsContactsView)

            ''' <summary>The first contact whose named properties all hold the given values (enums compared by number).</summary>
            Public Function Find(pCriteria As KeyValuePair(Of String, Object)()) As clsContactsView
                For Each oView As clsContactsView In Me
                    Dim blnMatch As Boolean = True
                    For Each kvp As KeyValuePair(Of String, Object) In pCriteria
                        If Not SameValue(CallByName(oView, kvp.Key, CallType.Get), kvp.Value) Then blnMatch = False : Exit For
                    Next
                    If blnMatch Then Return oView
                Next
                Return Nothing
            End Function

            Private Shared Function SameValue(pA As Object, pB As Object) As Boolean
                If TypeOf pA Is [Enum] Then pA = Convert.ToInt64(pA)
                If TypeOf pB Is [Enum] Then pB = Convert.ToInt64(pB)
                Return String.Equals(Convert.ToString(pA), Convert.ToString(pB))
            End Function
        End Class
    End Class

    Public Class clsPatientAddresses
        ''' <summary>tblAddress.lngReferenceType: whose address a row is. Home and Patient both name the patient's own address.</summary>
        Public Enum enumAddressType
            Home = 1
            Patient = 1
            RefPhy = 2
        End Enum
    End Class

    ''' <summary>
    ''' The addresses (tblAddress rows) of one owner (lngReferenceType, lngReferenceID), primary first. The properties
    ''' Address1 ... Phone read and write the current row (BindingSource_tblAddress.Current); RecordChanges saves.
    ''' </summary>
    Public Class clsAddress
        ''' <summary>Stand-in only: lngReferenceType of an emergency contact's address.</summary>
        Friend Const EMERGENCYCONTACT As Integer = 3

        Private ReadOnly m_intReferenceType As Integer
        Private m_lngReferenceID As Long
        Private ReadOnly m_fnReferenceID As Func(Of Long)
        Private m_dtAddress As DataTable
        Private m_oBinding As System.Windows.Forms.BindingSource

        ''' <summary>The addresses of pType with the owner pReferenceID (none for 0: a list to add a new owner's address to).</summary>
        Public Sub New(pType As clsPatientAddresses.enumAddressType, Optional pReferenceID As Long = 0)
            Me.New(CInt(pType), pReferenceID, Nothing)
        End Sub

        ''' <summary>Stand-in only: pGetReferenceID gives the owner's key when it is not known yet (an owner not saved yet).</summary>
        Friend Sub New(pReferenceType As Integer, pReferenceID As Long, pGetReferenceID As Func(Of Long))
            m_intReferenceType = pReferenceType
            m_lngReferenceID = pReferenceID
            m_fnReferenceID = pGetReferenceID
        End Sub

        Private Function OwnerID() As Long
            If m_lngReferenceID > 0 OrElse m_fnReferenceID Is Nothing Then Return m_lngReferenceID
            Return m_fnReferenceID()
        End Function

        Public ReadOnly Property Address As DataTable
            Get
                If m_dtAddress Is Nothing Then
                    m_dtAddress = onco.business.ChartSql.TableToEdit("tblAddress", "SELECT * FROM tblAddress WHERE lngReferenceType = @p0 AND lngReferenceID = @p1 " &
                                                                     "ORDER BY blnPrimaryAddress DESC, lngAddressID", m_intReferenceType, OwnerID())
                End If
                Return m_dtAddress
            End Get
        End Property
        Public ReadOnly Property BindingSource_tblAddress As System.Windows.Forms.BindingSource
            Get
                If m_oBinding Is Nothing Then m_oBinding = New System.Windows.Forms.BindingSource(Address, "")
                Return m_oBinding
            End Get
        End Property
        ''' <summary>A new address of this owner, put in the list at once (RecordChanges adds it to tblAddress); it becomes the current one.</summary>
        Public Function AddNew() As DataRowView
            Dim blnFirst As Boolean = Not HasAddress
            Dim drv As DataRowView = CType(BindingSource_tblAddress.AddNew, DataRowView)
            drv("lngReferenceType") = m_intReferenceType
            If OwnerID() > 0 Then drv("lngReferenceID") = OwnerID()
            drv("blnPrimaryAddress") = blnFirst
            BindingSource_tblAddress.EndEdit()
            Return drv
        End Function
        ''' <summary>
        ''' Writes the added, changed and deleted addresses to tblAddress (an added one gets the owner's key and type when it
        ''' has none). Returns those rows with their keys (lngAddressID), or Nothing when nothing was to be saved.
        ''' </summary>
        Public Function RecordChanges() As DataTable
            If m_dtAddress Is Nothing Then Return Nothing
            If m_oBinding IsNot Nothing Then m_oBinding.EndEdit()
            Dim lstChanged As New List(Of DataRow)
            For Each dr As DataRow In m_dtAddress.Rows
                If dr.HasVersion(DataRowVersion.Proposed) Then dr.EndEdit()
                If dr.RowState = DataRowState.Unchanged Then Continue For
                lstChanged.Add(dr)
                If dr.RowState = DataRowState.Added AndAlso CIntNull(dr("lngReferenceType"), 0) = 0 Then dr("lngReferenceType") = m_intReferenceType
            Next
            If lstChanged.Count = 0 Then Return Nothing
            Dim dtSaved As DataTable = m_dtAddress.Clone
            onco.business.ChartSql.SaveOwnedRows(m_dtAddress, "lngAddressID", "lngReferenceID", AddressOf OwnerID, "An address cannot be saved before its owner is saved.")
            For Each dr As DataRow In lstChanged
                If dr.RowState <> DataRowState.Detached Then dtSaved.ImportRow(dr)
            Next
            Return dtSaved
        End Function

        Private Function CurrentRow() As DataRowView
            Return TryCast(BindingSource_tblAddress.Current, DataRowView)
        End Function
        Private Function GetText(pColumn As String) As String
            Dim drv As DataRowView = CurrentRow()
            If drv Is Nothing Then Return ""
            Return CStrNull(drv(pColumn), "")
        End Function
        Private Sub SetText(pColumn As String, pValue As String)
            Dim drv As DataRowView = CurrentRow()
            If drv Is Nothing Then drv = AddNew()
            If IsDBNull(drv(pColumn)) OrElse CStr(drv(pColumn)) <> pValue Then drv(pColumn) = If(pValue, "")
        End Sub

        ''' <summary>The current address's tblAddress.lngAddressID (0 when not saved yet).</summary>
        Public ReadOnly Property Key As Object
            Get
                Dim drv As DataRowView = CurrentRow()
                Return If(drv Is Nothing, 0L, CLngNull(drv("lngAddressID"), 0))
            End Get
        End Property
        Public ReadOnly Property HasAddress As Boolean
            Get
                Return Address.Rows.Cast(Of DataRow).Any(Function(dr) dr.RowState <> DataRowState.Deleted)
            End Get
        End Property
        Public Property Address1 As String
            Get
                Return GetText("strAddress1")
            End Get
            Set(value As String)
                SetText("strAddress1", value)
            End Set
        End Property
        Public Property Address2 As String
            Get
                Return GetText("strAddress2")
            End Get
            Set(value As String)
                SetText("strAddress2", value)
            End Set
        End Property
        Public Property City As String
            Get
                Return GetText("strCity")
            End Get
            Set(value As String)
                SetText("strCity", value)
            End Set
        End Property
        Public Property State As String
            Get
                Return GetText("strState")
            End Get
            Set(value As String)
                SetText("strState", value)
            End Set
        End Property
        Public Property Zip As String
            Get
                Return GetText("strZip")
            End Get
            Set(value As String)
                SetText("strZip", value)
            End Set
        End Property
        Public Property Country As String
            Get
                Return GetText("strCountry")
            End Get
            Set(value As String)
                SetText("strCountry", value)
            End Set
        End Property
        Public Property EmailPrimary As String
            Get
                Return GetText("strEmail")
            End Get
            Set(value As String)
                SetText("strEmail", value)
            End Set
        End Property
        Public Property WorkOther As String
            Get
                Return GetText("strWorkOther")
            End Get
            Set(value As String)
                SetText("strWorkOther", value)
            End Set
        End Property
        ''' <summary>The owner's key (lngReferenceID) that added addresses get.</summary>
        Public Property ReferenceID As Integer
            Get
                Return CInt(OwnerID())
            End Get
            Set(value As Integer)
                m_lngReferenceID = value
            End Set
        End Property
        Public ReadOnly Property Phone As Object
            Get
                Return GetText("strPhone")
            End Get
        End Property
    End Class
End Namespace
