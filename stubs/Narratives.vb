' Stand-in for onco.business.Narratives: narratives and their billing method (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.business.Narratives
    Public Class NarrMethods
        Public Shared Function GetNarrBillMethod(pNarrType As Object, pNarrForm As String, Optional pOption As Object = Nothing) As eNarrBillMethod : End Function
        Public Shared Function CreateBlankNarr(p1 As String, p2 As String, p3 As String, p4 As Date, p5 As Object, p6 As clsProcedures.eProcedureLookupID, p7 As Long, Optional p8 As Object = Nothing, Optional p9 As clsSpecialty.eSpecialtyFlag = Nothing, Optional p10 As Boolean = False) As Integer : End Function
    End Class
    Public Enum eNarrBillMethod
        Narr
        OpenIfAvailable
        ChargeAndNarrative
        ChargeOnly
        NarrativeOnly
        CreateNarr
        PreferNarr
        UseCPT
        UseInsteadOfCharge
        UsedAndDidNotCharged
    End Enum
    Public Class clsNarrOptions
        Public Shared Function GetOptions(p1 As Integer) As clsNarrOptions.clsNarrOptionsView : End Function
        Public Class clsNarrOptionsView
            Public ReadOnly Property FormDxMapping As Boolean
        End Class
    End Class
    Public Enum eNarrBillMapping
        Blocks
        Stereotactic
    End Enum

End Namespace
