' Pulls rows of one named table from the Impac source, starting at a per-table capture date, and
' writes them into the ONCO database, then records per-table import outcomes.
' PerformImpacTableImport drives the flow: GetCloneImportDate reads the start date, a clone query
' fetches the rows, each row becomes an insert/update statement, the statements commit in batches,
' and only then is the capture date moved forward. The capture date lives in tblTX_CaptureDate,
' one column per table, keyed by Settings.RVID. LogImportStatuses separately writes success flags
' and attempt times to tblImpac_ImportStatus.
Imports System.Runtime.CompilerServices
Imports Extensions
Imports onco.business
Imports onco.data
Imports onco.presentation

Partial Module GarnoLio

    ''' <summary>
    ''' Builds at most one new status row from the dictionary. Keys are matched case-insensitively
    ''' and unknown keys are ignored. With an empty dictionary no row is added, but the save call
    ''' still runs.
    ''' </summary>
    Private Sub LogImportStatuses(ByVal pdictStatuses As Dictionary(Of String, Boolean))
        Try
            Dim dtStatuses As DataTable = clsDataAccess.GetDT(, "SELECT * FROM tblImpac_ImportStatus")
            Dim drStatus As DataRow

            ' Added rows get temporary keys counting down from -1, so they stay apart from IDs
            ' loaded by the SELECT while they are unsaved.
            With dtStatuses.Columns("lngImportStatusID")
                .AutoIncrement = True
                .AutoIncrementSeed = -1
                .AutoIncrementStep = -1
            End With

            drStatus = dtStatuses.NewRow
            ' One timestamp is shared by every attempt column in the row, so all tables logged
            ' together show the same attempt time.
            Dim dteAttempt As DateTime = clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.sysDT)
            If pdictStatuses.Count > 0 Then
                For Each kvp In pdictStatuses
                    ' Keys differing only in case, such as "Admin" and "admin", write the same
                    ' columns, and the later one in enumeration order wins.
                    Select Case kvp.Key.ToLower
                        Case "admdept"
                            drStatus("dteAdmDept_Attempt") = dteAttempt
                            drStatus("blnAdmDept_Success") = clsSharedMethod.CBit(kvp.Value)
                        Case "admin"
                            drStatus("dteAdmin_Attempt") = dteAttempt
                            drStatus("blnAdmin_Success") = clsSharedMethod.CBit(kvp.Value)
                        Case "dose_hst"
                            drStatus("dteDose_Hst_Attempt") = dteAttempt
                            drStatus("blnDose_Hst_Success") = clsSharedMethod.CBit(kvp.Value)
                        Case "fld_hst"
                            drStatus("dteFld_Hst_Attempt") = dteAttempt
                            drStatus("blnFld_Hst_Success") = clsSharedMethod.CBit(kvp.Value)
                        Case "patient"
                            drStatus("dtePatient_Attempt") = dteAttempt
                            drStatus("blnPatient_Success") = clsSharedMethod.CBit(kvp.Value)
                        Case "ident"
                            drStatus("dteIdent_Attempt") = dteAttempt
                            drStatus("blnIdent_Success") = clsSharedMethod.CBit(kvp.Value)
                        Case "machine"
                            drStatus("dteMachine_Attempt") = dteAttempt
                            drStatus("blnMachine_Success") = clsSharedMethod.CBit(kvp.Value)
                        Case "staff"
                            drStatus("dteStaff_Attempt") = dteAttempt
                            drStatus("blnStaff_Success") = clsSharedMethod.CBit(kvp.Value)
                        Case "site"
                            drStatus("dteSite_Attempt") = dteAttempt
                            drStatus("blnSite_Success") = clsSharedMethod.CBit(kvp.Value)
                        Case "txfield"
                            drStatus("dteTxField_Attempt") = dteAttempt
                            drStatus("blnTxField_Success") = clsSharedMethod.CBit(kvp.Value)
                    End Select
                Next

                dtStatuses.Rows.Add(drStatus)

            End If

            ' Persists the added row through the shared data-access layer, using lngImportStatusID
            ' as the key column.
            clsDataAccess.DataTable_RecordChanges(, dtStatuses, "tblImpac_ImportStatus", "lngImportStatusID", True)

        Catch ex As Exception
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Returns False after logging any failure. The capture date is updated only after the commit,
    ''' so a failed run leaves the old date and the next run pulls from it again.
    ''' </summary>
    Public Function PerformImpacTableImport(ByVal pTableName As String,
                                            ByVal p_blnAMSynch As Boolean,
                                            Optional pSQL As String = "") As Boolean
        Try
            ' Taken before the fetch, so rows changed while the pull is running fall after the new
            ' capture date and are picked up next time.
            Dim dteLatestPull As DateTime = clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.sysDT)

            Dim dteImportFrom As DateTime = GetCloneImportDate(pTableName, p_blnAMSynch, Settings.RVID)

            Dim cloneSQL As String = GetCloneImportSQL_ForTable(pTableName, dteImportFrom, Settings.RVID)

            Dim lst_sql_inserts As New List(Of String)

            Using dtImpac As DataTable = GetRVDT_Impac(cloneSQL, 0)
                For Each dr_impac As DataRow In dtImpac.Rows

                    lst_sql_inserts.Add(GetClone_InsertUpdateStatement_ForTable(dr_impac, pTableName))

                Next

            End Using

            ' Commits the statements ten at a time against the ONCO database.
            SQLCommitInBatches(enumDatabaseRef.ONCO, lst_sql_inserts, 10)

            ' The column name comes from the table name, so "Patient" updates dtePatient_OCTable.
            ' The date uses an invariant culture, so the text does not depend on regional
            ' settings.
            clsDataAccess.SQLExecCmd(, String.Format("UPDATE tblTX_CaptureDate SET dte{0}_OCTable = '{1}' WHERE lngRVID = {2}",
                                                     pTableName, dteLatestPull.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture), Settings.RVID))

            Return True

        Catch ex As Exception
            clsSharedMethod.GarnolioLog(String.Format("Error occurred. GarnoLio.PerformImpacTableImport: table: {0} @ {1}.  {2}",
                                        pTableName, clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.sysDT), ex.Message))
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Reads the dte{table}_OCTable column for the given RVID. For an AM synch the date moves back
    ''' one day, so a stored midnight becomes midnight of the previous day and widens the pull
    ''' window.
    ''' </summary>
    Private Function GetCloneImportDate(ByVal pTable As String, ByVal pblnAmSynch As Boolean, ByVal pDBID As Integer) As DateTime
        Try
            Dim dteFieldName As String = String.Format("dte{0}_OCTable", pTable)

            Dim dteResult As DateTime = clsDataAccess.GetFieldValue(Of DateTime)("dteThis",, String.Format("SELECT {0} AS dteThis FROM tblTx_CaptureDate WHERE lngRVID={1} ",
                                                                                   dteFieldName, pDBID))

            If pblnAmSynch Then
                dteResult = DateAdd(DateInterval.Day, -1, dteResult)
            End If

            Return dteResult

        Catch ex As Exception
            ' Rethrown so PerformImpacTableImport logs the error and returns False.
            Throw

        End Try

    End Function

End Module
