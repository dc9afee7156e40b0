' Stand-in for onco.data.clsCenter: a treatment centre and its options (tblCenter, tblCenterOption) (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    ''' <summary>
    ''' Reads a centre's tblCenter row once in GetCenter and serves its settings from it; with no
    ''' matching row, each field falls back to its default (BillingMode None, FacilityType Private,
    ''' TomoOnly False, others Nothing). Options are queried from tblCenterOption per call, null
    ''' giving Nothing.
    ''' </summary>
    Public Class clsCenter
        Implements IDisposable
        Private m_drCenter As DataRow

        Private Function Field(pName As String) As Object
            If m_drCenter Is Nothing Then Return Nothing
            Return m_drCenter(pName)
        End Function

        ''' <summary>The centre's tblCenter row; an unknown ID gives a centre with no settings.</summary>
        Public Shared Function GetCenter(pCenterID As Object) As clsCenter
            Dim oCenter As New clsCenter
            oCenter._CenterID = CIntNull(pCenterID, 0)
            oCenter.m_drCenter = onco.business.ChartSql.FirstRow("SELECT * FROM tblCenter WHERE lngCenterID = @p0", oCenter.CenterID)
            Return oCenter
        End Function
        ''' <summary>tblCenterOption.strValue of this centre's option, Nothing when unset.</summary>
        Public Function ReadCenterOption(pOption As String) As Object
            Return ReadCenterOption(CenterID, pOption)
        End Function
        Public Shared Function ReadCenterOption(pCenterID As Integer, pOption As String) As Object
            Dim objValue As Object = onco.business.ChartSql.Scalar("SELECT strValue FROM tblCenterOption WHERE lngCenterID = @p0 AND strKey = @p1", pCenterID, pOption)
            Return If(IsDBNull(objValue), Nothing, objValue)
        End Function
        Public Function ReadCenterOption(Of T)(pOption As String) As T
            Return CTNull(Of T)(ReadCenterOption(pOption), Nothing)
        End Function
        Public ReadOnly Property BillingMode As eBillingMode
            Get
                Return CType(CIntNull(Field("lngBillingMode"), CInt(eBillingMode.None)), eBillingMode)
            End Get
        End Property
        Public ReadOnly Property TomoOnly As Boolean
            Get
                Return CBoolNull(Field("blnTomoOnly"), False)
            End Get
        End Property
        Public ReadOnly Property FacilityType As eFacilityType
            Get
                Return CType(CIntNull(Field("lngFacilityType"), CInt(eFacilityType.Private)), eFacilityType)
            End Get
        End Property
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
        Public ReadOnly Property WeeklyManagement As Object
            Get
                Return Field("blnWeeklyManagement")
            End Get
        End Property
        Public ReadOnly Property CenterAbbr As Object
            Get
                Return Field("strCenterAbbr")
            End Get
        End Property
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
End Namespace
