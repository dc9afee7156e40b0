' Stand-in for onco.business.clsPatientView, clsInsurance, clsInsuranceManager, clsEmergencyContact and
' clsEmergencyContacts: a patient's demographics (one tblPatient row), insurance (tblSubscriber, tblInsurance) and
' emergency contacts (tblEmergencyContact), read from and saved to the chart database (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Imports System.Globalization

Namespace onco.business
    ''' <summary>
    ''' A patient's demographics: one tblPatient row, read when made (a new, unsaved row for ID 0) and written by
    ''' RecordChanges. Its contacts, address, emergency contacts, insurance and courses are read when first used.
    ''' </summary>
    Public Class clsPatientView
        ''' <summary>Generated SSNs take the area number 000, which is never issued, so they cannot meet a real one.</summary>
        Private Const GENERATED_SSN_AREA As String = "000"

        Private ReadOnly m_dtPatient As DataTable
        Private m_oContacts As clsContacts
        Private m_oEmergencyContacts As clsEmergencyContacts
        Private m_oAddress As clsAddress
        Private m_dtInsurance As DataTable
        Private m_oCourseManager As clsCourseManager

        ''' <summary>Stand-in only: the patient pPatientID of tblPatient; 0 (or an ID not there) gives a new patient.</summary>
        Friend Sub New(pPatientID As Integer)
            m_dtPatient = ChartSql.TableToEdit("tblPatient", "SELECT * FROM tblPatient WHERE lngPatientID = @p0", pPatientID)
            If m_dtPatient.Rows.Count = 0 Then m_dtPatient.Rows.Add(m_dtPatient.NewRow)
        End Sub

        Private ReadOnly Property Row As DataRow
            Get
                Return m_dtPatient.Rows(0)
            End Get
        End Property
        Private Function GetText(pColumn As String) As String
            Return CStrNull(Row(pColumn), "")
        End Function
        Private Sub SetValue(pColumn As String, pValue As Object)
            If pValue Is Nothing OrElse (TypeOf pValue Is Date AndAlso CDate(pValue) = Date.MinValue) Then pValue = DBNull.Value
            If Not Object.Equals(Row(pColumn), pValue) Then Row(pColumn) = pValue
        End Sub
        Private Function GetDate(pColumn As String) As Date
            Return CDateNull(Row(pColumn), Nothing)
        End Function

        ''' <summary>Stand-in only: the course manager of this patient (clsPatient.CourseManager).</summary>
        Friend ReadOnly Property CourseManager As clsCourseManager
            Get
                If m_oCourseManager Is Nothing Then m_oCourseManager = New clsCourseManager(CInt(PatientID), Me)
                Return m_oCourseManager
            End Get
        End Property
        Public ReadOnly Property CurrentCourse As clsCourse
            Get
                Return CourseManager.Current
            End Get
        End Property
        Public ReadOnly Property Contacts As clsContacts
            Get
                If m_oContacts Is Nothing Then m_oContacts = New clsContacts(clsContacts.eContactType.Patient, Function() CLng(PatientID))
                Return m_oContacts
            End Get
        End Property
        Public ReadOnly Property EmergencyContacts As clsEmergencyContacts
            Get
                If m_oEmergencyContacts Is Nothing Then m_oEmergencyContacts = New clsEmergencyContacts(Function() CLng(PatientID))
                Return m_oEmergencyContacts
            End Get
        End Property
        ''' <summary>The patient's addresses (clsPatient.Addresses is the same object).</summary>
        Public ReadOnly Property Address As clsAddress
            Get
                If m_oAddress Is Nothing Then m_oAddress = New clsAddress(CInt(clsPatientAddresses.enumAddressType.Patient), 0, Function() CLng(PatientID))
                Return m_oAddress
            End Get
        End Property

        Public Function GenderChar() As String
            Return GenderChar(Gender, False)
        End Function
        ''' <summary>M, F or U.</summary>
        Public Shared Function GenderChar(pGender As clsSharedMethod.eGender, pFlag As Boolean) As String
            Select Case pGender
                Case clsSharedMethod.eGender.Male : Return "M"
                Case clsSharedMethod.eGender.Female : Return "F"
                Case Else : Return "U"
            End Select
        End Function
        Public Shared Function GenderFromChar(p1 As String) As clsSharedMethod.eGender
            Select Case If(p1, "").Trim.ToUpper
                Case "M" : Return clsSharedMethod.eGender.Male
                Case "F" : Return clsSharedMethod.eGender.Female
                Case Else : Return clsSharedMethod.eGender.Unknown
            End Select
        End Function

        ''' <summary>Whether a patient of tblPatient has this value (an SSN).</summary>
        Public Shared Function DoesPatientExist(p1 As String, p2 As clsPatientView.eDemoQueryWhere) As Boolean
            Select Case p2
                Case eDemoQueryWhere.SSN
                    Return CLngNull(ChartSql.Scalar("SELECT COUNT(*) FROM tblPatient WHERE strSSN = @p0", p1), 0) > 0
            End Select
            Return False
        End Function
        ''' <summary>
        ''' The next SSN for a patient who has none: one above the highest generated SSN (area 000) of tblPatient, as
        ''' 000-00-0001 (p1) or 000000001.
        ''' </summary>
        Public Shared Function CalculateNextSSN(p1 As Boolean) As String
            Dim lngLast As Long = 0
            For Each dr As DataRow In ChartSql.Table("SELECT strSSN FROM tblPatient WHERE strSSN LIKE @p0", GENERATED_SSN_AREA & "%").Rows
                Dim strDigits As String = MakeNumeric(CStrNull(dr("strSSN"), ""))
                If strDigits.Length = 9 Then lngLast = Math.Max(lngLast, CLng(strDigits))
            Next
            Dim strNext As String = (lngLast + 1).ToString("000000000", CultureInfo.InvariantCulture)
            If Not p1 Then Return strNext
            Return strNext.Substring(0, 3) & "-" & strNext.Substring(3, 2) & "-" & strNext.Substring(5)
        End Function

        ''' <summary>The policy of the first insurance level in force on the date (tblInsurance.lngInsuranceID), 0 when none.</summary>
        Public Function InsID(p1 As Date) As Integer
            For Each dr As DataRow In DataTable_Insurance.Rows
                If dr.RowState = DataRowState.Deleted Then Continue For
                Dim dteFrom As Date = CDateNull(dr("dteEffective"), NULLDATE)
                Dim dteTo As Date = CDateNull(dr("dteExpiration"), NULLDATE)
                If dteFrom <= p1 AndAlso (dteTo <= NULLDATE OrElse dteTo >= p1) Then Return CIntNull(dr("lngInsuranceID"), 0)
            Next
            Return 0
        End Function
        ''' <summary>tblPatient.lngPatientID; 0 until a new patient is saved.</summary>
        Public ReadOnly Property PatientID As Object
            Get
                Return CIntNull(Row("lngPatientID"), 0)
            End Get
        End Property
        Public Property DOB As Date
            Get
                Return GetDate("dteDOB")
            End Get
            Set(value As Date)
                SetValue("dteDOB", value)
            End Set
        End Property
        Public Property RVID As String
            Get
                Return GetText("strRVID")
            End Get
            Set(value As String)
                SetValue("strRVID", value)
            End Set
        End Property
        Public Property Registered As Date
            Get
                Return GetDate("dteRegistered")
            End Get
            Set(value As Date)
                SetValue("dteRegistered", value)
            End Set
        End Property
        Public Property LastName As String
            Get
                Return GetText("strLastName")
            End Get
            Set(value As String)
                SetValue("strLastName", value)
            End Set
        End Property
        Public Property FirstName As String
            Get
                Return GetText("strFirstName")
            End Get
            Set(value As String)
                SetValue("strFirstName", value)
            End Set
        End Property
        Public Property MiddleName As String
            Get
                Return GetText("strMiddleName")
            End Get
            Set(value As String)
                SetValue("strMiddleName", value)
            End Set
        End Property
        Public Property MaritalStatus As String
            Get
                Return GetText("strMaritalStatus")
            End Get
            Set(value As String)
                SetValue("strMaritalStatus", value)
            End Set
        End Property
        Public Property EmploymentStatus As String
            Get
                Return GetText("strEmploymentStatus")
            End Get
            Set(value As String)
                SetValue("strEmploymentStatus", value)
            End Set
        End Property
        Public Property Disability As String
            Get
                Return GetText("strDisability")
            End Get
            Set(value As String)
                SetValue("strDisability", value)
            End Set
        End Property
        ''' <summary>The patient's number in the chart, as shown to users (tblPatient.lngPatientID).</summary>
        Public ReadOnly Property ONCOCHARTID As String
            Get
                Return CStr(PatientID)
            End Get
        End Property
        ''' <summary>Stored as one letter, tblPatient.strGender (M, F, U).</summary>
        Public Property Gender As clsSharedMethod.eGender
            Get
                Return GenderFromChar(GetText("strGender"))
            End Get
            Set(value As clsSharedMethod.eGender)
                SetValue("strGender", GenderChar(value, False))
            End Set
        End Property
        Public Property SSN As String
            Get
                Return GetText("strSSN")
            End Get
            Set(value As String)
                SetValue("strSSN", value)
            End Set
        End Property
        Public Property PrimaryID As String
            Get
                Return GetText("strPrimaryID")
            End Get
            Set(value As String)
                SetValue("strPrimaryID", value)
            End Set
        End Property
        Public Property SecondaryID As String
            Get
                Return GetText("strSecondaryID")
            End Get
            Set(value As String)
                SetValue("strSecondaryID", value)
            End Set
        End Property
        Public Property AccountNum As String
            Get
                Return GetText("strAccountNum")
            End Get
            Set(value As String)
                SetValue("strAccountNum", value)
            End Set
        End Property
        ''' <summary>Writes the patient to tblPatient: a new one is added (and gets its lngPatientID), a changed one updated.</summary>
        Public Sub RecordChanges()
            If Row.RowState = DataRowState.Unchanged Then Return
            If m_dtPatient.Columns.Contains("dteSysLog") Then Row("dteSysLog") = SysNow()
            clsDataAccess.DataTable_RecordChanges(m_dtPatient, "tblPatient", "lngPatientID", True, Nothing)
        End Sub
        ''' <summary>
        ''' The patient's insurance levels: tblSubscriber rows with the company columns of tblInsurance that tblSubscriber has not
        ''' (strNumber, strName, blnGovernment, strAddress1, strState, strWorkOther); a save of tblSubscriber leaves them out.
        ''' New rows get negative keys until saved.
        ''' </summary>
        Public ReadOnly Property DataTable_Insurance As DataTable
            Get
                If m_dtInsurance Is Nothing Then
                    m_dtInsurance = ChartSql.TableToEdit("tblSubscriber", "SELECT s.*, i.strNumber, i.strName, i.blnGovernment, i.strAddress1, i.strState, i.strWorkOther " &
                                                         "FROM tblSubscriber s LEFT JOIN tblInsurance i ON i.lngInsuranceID = s.lngInsuranceID " &
                                                         "WHERE s.lngPatientID = @p0 ORDER BY s.lngLevel", PatientID)
                    With m_dtInsurance.Columns("lngSubscriberID")
                        .AutoIncrementSeed = -1
                        .AutoIncrementStep = -1
                        .AutoIncrement = True
                    End With
                End If
                Return m_dtInsurance
            End Get
        End Property
        Public Function DataRowView_tblPatient(p1 As String) As Object
            Return m_dtPatient.DefaultView(0)(p1)
        End Function
        ''' <summary>The company of the first insurance level (tblInsurance.strName), "" when none.</summary>
        Public ReadOnly Property InsCO As String
            Get
                Dim dr As DataRow = DataTable_Insurance.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) r.RowState <> DataRowState.Deleted)
                Return If(dr Is Nothing, "", CStrNull(dr("strName"), ""))
            End Get
        End Property
        Public ReadOnly Property LastName_FirstName As Object
            Get
                Return LastName & ", " & FirstName
            End Get
        End Property
        Public Enum eDemoQueryWhere
            SSN
        End Enum
    End Class

    ''' <summary>An insurance company: one tblInsurance row.</summary>
    Public Class clsInsurance
        Private ReadOnly m_drInsurance As DataRow

        Friend Sub New(pRow As DataRow)
            m_drInsurance = pRow
        End Sub

        ''' <summary>The code set the company bills in (tblInsurance.lngCPTCodeSet).</summary>
        Public ReadOnly Property CPTCodeSet As clsInsurance.eCPTCodeSetType
            Get
                Return CType(CIntNull(m_drInsurance("lngCPTCodeSet"), CInt(eCPTCodeSetType.AMA)), eCPTCodeSetType)
            End Get
        End Property
        Public Enum eCPTCodeSetType
            AMA
        End Enum
    End Class

    ''' <summary>Looks insurance companies up in tblInsurance.</summary>
    Public Class clsInsuranceManager
        Public Shared ReadOnly Property Instance As New clsInsuranceManager

        ''' <summary>The company whose field p1 (e.g. InsuranceID: lngInsuranceID) holds p2, or Nothing.</summary>
        Public Function Find(p1 As String, p2 As Integer) As clsInsurance
            Dim dt As DataTable = clsMaintTables.tblInsurance
            Dim strColumn As String = {"lng", "int", "str", ""}.Select(Function(s) s & p1).FirstOrDefault(Function(c) dt.Columns.Contains(c))
            If strColumn Is Nothing Then Return Nothing
            Dim dr As DataRow = dt.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) CStrNull(r(strColumn), "") = p2.ToString(CultureInfo.InvariantCulture))
            Return If(dr Is Nothing, Nothing, New clsInsurance(dr))
        End Function
    End Class

    ''' <summary>One emergency contact of a patient (a tblEmergencyContact row) with its phones and address.</summary>
    Public Class clsEmergencyContact
        Private ReadOnly m_drContact As DataRow
        Private m_oAddresses As clsAddress
        Private m_oContacts As clsContacts

        Friend Sub New(pRow As DataRow)
            m_drContact = pRow
        End Sub

        ''' <summary>Stand-in only: tblEmergencyContact.lngEmergencyContactID, 0 until saved.</summary>
        Friend ReadOnly Property EmergencyContactID As Long
            Get
                Return CLngNull(m_drContact("lngEmergencyContactID"), 0)
            End Get
        End Property
        Private Function GetText(pColumn As String) As String
            Return CStrNull(m_drContact(pColumn), "")
        End Function
        Private Sub SetValue(pColumn As String, pValue As Object)
            If pValue Is Nothing Then pValue = DBNull.Value
            If Not Object.Equals(m_drContact(pColumn), pValue) Then m_drContact(pColumn) = pValue
        End Sub

        Public ReadOnly Property Addresses As clsAddress
            Get
                If m_oAddresses Is Nothing Then m_oAddresses = New clsAddress(clsAddress.EMERGENCYCONTACT, 0, Function() EmergencyContactID)
                Return m_oAddresses
            End Get
        End Property
        Public Property LastName As String
            Get
                Return GetText("strLastName")
            End Get
            Set(value As String)
                SetValue("strLastName", value)
            End Set
        End Property
        Public Property FirstName As String
            Get
                Return GetText("strFirstName")
            End Get
            Set(value As String)
                SetValue("strFirstName", value)
            End Set
        End Property
        Public Property Relationship As String
            Get
                Return GetText("strRelationship")
            End Get
            Set(value As String)
                SetValue("strRelationship", value)
            End Set
        End Property
        Public Property PrimaryContact As Boolean
            Get
                Return CBoolNull(m_drContact("blnPrimaryContact"), False)
            End Get
            Set(value As Boolean)
                SetValue("blnPrimaryContact", value)
            End Set
        End Property
        Public Property ReferenceType As clsEmergencyContacts.eEmergencyContactType
            Get
                Return CType(CIntNull(m_drContact("intReferenceType"), 0), clsEmergencyContacts.eEmergencyContactType)
            End Get
            Set(value As clsEmergencyContacts.eEmergencyContactType)
                SetValue("intReferenceType", CLng(value))
            End Set
        End Property
        Public ReadOnly Property Contacts As clsContacts
            Get
                If m_oContacts Is Nothing Then m_oContacts = New clsContacts(clsContacts.eContactType.EmergencyContact, Function() EmergencyContactID)
                Return m_oContacts
            End Get
        End Property

        ''' <summary>Stand-in only: saves the phones and address once the contact itself has its key.</summary>
        Friend Sub RecordDetails()
            If m_oContacts IsNot Nothing Then m_oContacts.RecordChanges()
            If m_oAddresses IsNot Nothing Then m_oAddresses.RecordChanges()
        End Sub
    End Class

    ''' <summary>A patient's emergency contacts (tblEmergencyContact rows of one lngPatientID), read when first used.</summary>
    Public Class clsEmergencyContacts
        Private ReadOnly m_fnPatientID As Func(Of Long)
        Private m_dtContact As DataTable
        Private m_lstContacts As List(Of clsEmergencyContact)

        ''' <summary>Stand-in only: pGetPatientID gives the patient's key (a new patient has it only once saved).</summary>
        Friend Sub New(pGetPatientID As Func(Of Long))
            m_fnPatientID = pGetPatientID
        End Sub

        Private Sub Load()
            If m_dtContact IsNot Nothing Then Return
            m_dtContact = ChartSql.TableToEdit("tblEmergencyContact", "SELECT * FROM tblEmergencyContact WHERE lngPatientID = @p0 ORDER BY lngEmergencyContactID", m_fnPatientID())
            m_lstContacts = m_dtContact.Rows.Cast(Of DataRow).Select(Function(dr) New clsEmergencyContact(dr)).ToList
        End Sub

        Public ReadOnly Property EmergencyContacts As List(Of clsEmergencyContact)
            Get
                Load()
                Return m_lstContacts
            End Get
        End Property
        Public ReadOnly Property DataTable_tblEmergencyContact As DataTable
            Get
                Load()
                Return m_dtContact
            End Get
        End Property
        Public Function AddNew() As clsEmergencyContact
            Load()
            Dim dr As DataRow = m_dtContact.NewRow
            m_dtContact.Rows.Add(dr)
            Dim oContact As New clsEmergencyContact(dr)
            m_lstContacts.Add(oContact)
            Return oContact
        End Function
        ''' <summary>Writes the added and changed contacts to tblEmergencyContact, then their phones and addresses.</summary>
        Public Sub RecordChanges()
            If m_dtContact Is Nothing Then Return
            ChartSql.SaveOwnedRows(m_dtContact, "lngEmergencyContactID", "lngPatientID", m_fnPatientID, "An emergency contact cannot be saved before its patient is saved.")
            For Each oContact As clsEmergencyContact In m_lstContacts
                oContact.RecordDetails()
            Next
        End Sub
        Public Enum eEmergencyContactType
            Patient
        End Enum
    End Class
End Namespace
