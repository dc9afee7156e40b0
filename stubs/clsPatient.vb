' Stand-in for onco.presentation.clsPatient: a patient of the chart database (tblPatient) with its demographics,
' addresses and courses (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.presentation
    ''' <summary>
    ''' A patient: its demographics (clsPatientView, one tblPatient row), addresses and course manager. GetPatient with
    ''' auto-retain keeps the object for later GetPatient calls until Release or RefreshAll.
    ''' </summary>
    Public Class clsPatient
        Private Shared ReadOnly m_dctRetained As New Dictionary(Of Integer, clsPatient)
        Private ReadOnly m_oView As clsPatientView

        Private Sub New(pView As clsPatientView)
            m_oView = pView
        End Sub

        ''' <summary>Forgets every retained patient, so the next GetPatient reads the chart again.</summary>
        Public Shared Sub RefreshAll(p1 As Boolean)
            SyncLock m_dctRetained
                m_dctRetained.Clear()
            End SyncLock
        End Sub
        ''' <summary>The patient p1 of tblPatient (the retained object if there is one), Nothing when there is none such.</summary>
        Public Shared Function GetPatient(p1 As Integer, p2 As Boolean) As clsPatient
            If p1 <= 0 Then Return Nothing
            SyncLock m_dctRetained
                Dim oPatient As clsPatient = Nothing
                If m_dctRetained.TryGetValue(p1, oPatient) Then Return oPatient
                Dim oView As New clsPatientView(p1)
                If CInt(oView.PatientID) <> p1 Then Return Nothing
                oPatient = New clsPatient(oView)
                If p2 Then m_dctRetained(p1) = oPatient
                Return oPatient
            End SyncLock
        End Function
        ''' <summary>A new patient, not in tblPatient until its PatientView.RecordChanges.</summary>
        Public Shared Function GetNewPatient() As clsPatient
            Return New clsPatient(New clsPatientView(0))
        End Function
        ''' <summary>Lets the patient go: a retained one is no longer handed out by GetPatient.</summary>
        Public Sub Release(p1 As Boolean)
            SyncLock m_dctRetained
                Dim oRetained As clsPatient = Nothing
                If m_dctRetained.TryGetValue(PatientID, oRetained) AndAlso oRetained Is Me Then m_dctRetained.Remove(PatientID)
            End SyncLock
        End Sub

        Public ReadOnly Property PatientView As clsPatientView
            Get
                Return m_oView
            End Get
        End Property
        Public ReadOnly Property CourseManager As clsCourseManager
            Get
                Return m_oView.CourseManager
            End Get
        End Property
        ''' <summary>The latest active course (else the latest course), Nothing when the patient has none.</summary>
        Public ReadOnly Property CurrentCourse As clsCourse
            Get
                Return m_oView.CurrentCourse
            End Get
        End Property
        ''' <summary>A new course of this patient; its RecordChanges adds it to tblStage.</summary>
        Public Function CreateNewCourse() As clsCourse
            Return CourseManager.AddNew
        End Function
        Public Function CourseByStageID(p1 As Integer) As clsCourse
            Return CourseManager.Course(p1)
        End Function
        Public ReadOnly Property PrimaryID As String
            Get
                Return m_oView.PrimaryID
            End Get
        End Property
        ''' <summary>tblPatient.lngPatientID (0 until a new patient is saved).</summary>
        Public ReadOnly Property PatientID As Integer
            Get
                Return CInt(m_oView.PatientID)
            End Get
        End Property
        ''' <summary>The patient's key, the reference of its addresses and contacts (tblPatient.lngPatientID).</summary>
        Public ReadOnly Property AutKey As Long
            Get
                Return PatientID
            End Get
        End Property
        Public ReadOnly Property SSN As String
            Get
                Return m_oView.SSN
            End Get
        End Property
        Public ReadOnly Property Addresses As clsAddress
            Get
                Return m_oView.Address
            End Get
        End Property
        ''' <summary>FirstMiddleLastAbbr: "First M. Last"; FirstLast: "First Last".</summary>
        Public Function PatientName(p1 As clsSharedMethod.eNameType) As Object
            Dim strMiddle As String = m_oView.MiddleName.Trim
            If p1 = clsSharedMethod.eNameType.FirstMiddleLastAbbr AndAlso strMiddle <> "" Then
                Return String.Format("{0} {1}. {2}", m_oView.FirstName, strMiddle.Substring(0, 1), m_oView.LastName)
            End If
            Return String.Format("{0} {1}", m_oView.FirstName, m_oView.LastName)
        End Function
    End Class
End Namespace
