' Stand-in for onco.data.clsCenter: a treatment centre and its options (tblCenter, tblCenterOption) (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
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
End Namespace
