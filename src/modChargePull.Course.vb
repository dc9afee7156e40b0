Imports onco.data

Partial Module modChargePull

    ''' <summary>
    ''' Ties the RV course to its chart course (stage) in the treatment-log mirror.
    ''' </summary>
    Public Sub Upd_Tx_CourseWithStageId(pStageID As Integer, pCourseSer As Long)
    End Sub

End Module
