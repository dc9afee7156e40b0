Imports onco.data

Partial Module modChargePull

    ''' <summary>
    ''' Ties the RV course to its chart course (stage) in the treatment-log mirror: tblTx11_Course.lngStageID of the row
    ''' with intCourseSer (and, with RVOverlap, this RV's lngRVID, as the treatment-log synch keys it). A course the synch
    ''' has not mirrored yet gets its row now; the synch later fills in the rest of it.
    ''' </summary>
    Public Sub Upd_Tx_CourseWithStageId(pStageID As Integer, pCourseSer As Long)
        Try
            If pStageID <= 0 OrElse pCourseSer <= 0 Then Exit Sub
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.treatmentDose,
                                     modTXLog.GetTxLogUpsertSQL("tblTx11_Course", New Dictionary(Of String, Object) From {{"intCourseSer", pCourseSer}, {"lngStageID", pStageID}},
                                                                New List(Of String) From {"intCourseSer"}))
        Catch ex As Exception
            LogError(ex, "modChargePull", "Upd_Tx_CourseWithStageId")
        End Try
    End Sub

End Module
