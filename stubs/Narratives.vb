' Stand-in for onco.business.Narratives: narratives and their billing method (the vendor library cannot be had here).
' The chart tables: tblNarr_Type (a narrative type, its billing method lngBillMethod), tblNarrForm (its forms),
' tblNarr_Plan (a narrative made for a patient's course, signed by its physician).
Option Strict Off
Option Explicit On

Namespace onco.business.Narratives
    Public Class NarrMethods
        ''' <summary>The narrative type a billing mapping stands for.</summary>
        Private Shared Function NarrTypeOf(pNarrType As Object) As Object
            If TypeOf pNarrType Is eNarrBillMapping Then
                Return If(CType(pNarrType, eNarrBillMapping) = eNarrBillMapping.Blocks, "SIM", "STEO")
            End If
            Return pNarrType
        End Function

        ''' <summary>
        ''' How the chart bills a narrative type (tblNarr_Type.lngBillMethod, by its name or ID): a type with no billing method
        ''' set is charged only. pNarrForm and pOption change nothing here.
        ''' </summary>
        Public Shared Function GetNarrBillMethod(pNarrType As Object, pNarrForm As String, Optional pOption As Object = Nothing) As eNarrBillMethod
            Dim objType As Object = NarrTypeOf(pNarrType)
            Dim objMethod As Object
            If TypeOf objType Is String Then
                objMethod = ChartSql.Scalar("SELECT lngBillMethod FROM tblNarr_Type WHERE strNarrType = @p0", objType)
            Else
                objMethod = ChartSql.Scalar("SELECT lngBillMethod FROM tblNarr_Type WHERE lngNarrTypeID = @p0", CIntNull(objType, 0))
            End If
            Return CType(CIntNull(objMethod, CInt(eNarrBillMethod.ChargeOnly)), eNarrBillMethod)
        End Function

        ''' <summary>
        ''' Makes a blank narrative of the type and form for the patient (by SSN) and course number on the day (tblNarr_Plan);
        ''' returns its ID, 0 when the patient or course is not in the chart.
        ''' </summary>
        Public Shared Function CreateBlankNarr(p1 As String, p2 As String, p3 As String, p4 As Date, p5 As Object, p6 As clsProcedures.eProcedureLookupID, p7 As Long, Optional p8 As Object = Nothing, Optional p9 As clsSpecialty.eSpecialtyFlag = Nothing, Optional p10 As Boolean = False) As Integer
            Dim intPatientID As Integer = CIntNull(ChartSql.Scalar("SELECT lngPatientID FROM tblPatient WHERE strSSN = @p0", p1), 0)
            Dim intStageID As Integer = CIntNull(ChartSql.Scalar("SELECT lngStageID FROM tblStage WHERE lngPatientID = @p0 AND intCourseNumber = @p1", intPatientID, CIntNull(p5, 0)), 0)
            If intPatientID <= 0 OrElse intStageID <= 0 Then Return 0
            Dim intTypeID As Integer = CIntNull(ChartSql.Scalar("SELECT lngNarrTypeID FROM tblNarr_Type WHERE strNarrType = @p0", p2), 0)
            Dim intFormID As Integer = CIntNull(ChartSql.Scalar("SELECT lngNarrFormID FROM tblNarrForm WHERE strNarrForm = @p0 AND (lngNarrTypeID = @p1 OR @p1 = 0)", p3, intTypeID), 0)
            Return CInt(ChartSql.Insert("INSERT INTO tblNarr_Plan (lngNarrFormID, lngPatientID, lngStageID, lngNarrTypeID, lngProcedureID, lngSignerID, dteService, blnReadyForPhys, lngSpecialty, dteSysLog) " &
                                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                                        intFormID, intPatientID, intStageID, intTypeID, p6, p7, p4.Date, p10, p9, Now))
        End Function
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
        ''' <summary>A narrative type's options (tblNarr_Type).</summary>
        Public Shared Function GetOptions(p1 As Integer) As clsNarrOptions.clsNarrOptionsView
            Return New clsNarrOptionsView With {.FormDxMapping = CBoolNull(ChartSql.Scalar("SELECT blnFormDxMapping FROM tblNarr_Type WHERE lngNarrTypeID = @p0", p1), False)}
        End Function
        Public Class clsNarrOptionsView
            Public Property FormDxMapping As Boolean
        End Class
    End Class
    Public Enum eNarrBillMapping
        Blocks
        Stereotactic
    End Enum

End Namespace
