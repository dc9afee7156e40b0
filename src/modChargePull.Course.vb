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
            Dim strWhere As String = String.Format("intCourseSer = {0}", pCourseSer)
            If Settings.RVOverlap Then strWhere &= String.Format(" AND lngRVID = {0}", Settings.RVUID)
            Using dt As DataTable = clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.treatmentDose, "SELECT * FROM tblTx11_Course WHERE " & strWhere)
                Dim dr As DataRow
                If dt.Rows.Count = 0 Then
                    dr = dt.NewRow
                    dr("intCourseSer") = pCourseSer
                    If Settings.RVOverlap Then dr("lngRVID") = Settings.RVUID
                    dt.Rows.Add(dr)
                Else
                    dr = dt.Rows(0)
                End If
                If clsSharedMethod.CIntNull(dr("lngStageID"), 0) <> pStageID Then dr("lngStageID") = pStageID
                clsDataAccess.DataTable_RecordChanges(clsDataAccess.enumDatabaseRef.treatmentDose, dt, "tblTx11_Course", "intCourseSer")
            End Using
        Catch ex As Exception
            LogError(ex, "modChargePull", "Upd_Tx_CourseWithStageId")
        End Try
    End Sub

End Module
