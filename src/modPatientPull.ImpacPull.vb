Imports onco.data
Imports onco.business
Imports onco.presentation

Partial Module modPatientPull

#Region "Imports Specific - start"

    Private Sub PullPatientsFromImpacFamily()
        Dim dtmMostRecentDate As DateTime
        ' The time is taken before the query runs, so records edited while the pull is running
        ' fall after it and are read again next run instead of being skipped.
        Dim dtmNewCaptureDate As DateTime = clsSharedMethod.SysNow
        Dim dtmLastCaptureDate As DateTime = GarnoLio.GetPreviousCaptureDate(clsSettings.eCapturedDates.PatientPull, GarnoLio.Settings.ImpacUsesOCTables)
        Dim strDateColName As String = GetImpacDateColumn_OBRoutines("PatientPull")

        Try
            'This flag will indicate if any patients were pulled into ONCOCHART
            'This flag will be used later to determine if the capture date
            'should be updated.
            Dim blnSuccesfulPatientPull As Boolean = False

            ' The query is built from the last capture date, so only patients changed since then
            ' are returned.
            Dim strPatientPullSQL As String = GetPatientPullSQL_ImpacFamily(dtmLastCaptureDate)

            'Pull the primary IDs for the patients that need to be pulled.
            Using dt As DataTable = GarnoLio.GetRVDT(strPatientPullSQL, GarnoLio.Settings, , 120, False)
                For Each dr As DataRow In dt.Rows

                    ' Cancellation is checked before each row, so a cancel stops between patients
                    ' and never during one patient's save.
                    If GarnoLio.Settings.MyBackgroundWorker.CancellationPending Then
                        clsSharedMethod.GarnolioLog("Cancelled Patient Pull", "", "")
                        ' Clearing the flag means a cancelled run never advances the capture date,
                        ' even if earlier rows in this run saved.
                        blnSuccesfulPatientPull = False
                        Exit For
                    End If

                    'If the SSN is blank, then only attempt to pull the patient if
                    'GenerateSSNs is set to True in the GarnoLioSettings.xml
                    If clsSharedMethod.CStrNull(dr("SSN"), "") <> "" Or GarnoLio.Settings.GenerateSSNs Then
                        ' When the SSN is blank and GenerateSSNs is off, the row is skipped
                        ' without a log line, and it does not count toward the capture date
                        ' update.
                        clsSharedMethod.GarnolioLog_Format("Start Pull for patient {0}", clsSharedMethod.CStrNull(dr("PrimID"), ""))
                        Dim dtmHistryDTTM As DateTime 'datestamp column to be used to determine most recent date in loop
                        '8/25/08 - need to have separate when Clintegrity (versus Impac)
                        If GarnoLio.Settings.RVSystem = clsDataAccess.enumDatabaseRef.RV10 Then
                            ' RV10 names its change timestamp Edit_DtTm; the other systems use
                            ' HstryDateTime. A null value becomes 1/1/1900.
                            dtmHistryDTTM = clsSharedMethod.CDateNull(dr("Edit_DtTm"), #1/1/1900#)
                        Else
                            dtmHistryDTTM = clsSharedMethod.CDateNull(dr("HstryDateTime"), #1/1/1900#)
                        End If

                        'Set dtmMostRecentDate to the current row's HstryDateTime value
                        If dtmMostRecentDate = Nothing Or dtmHistryDTTM > dtmMostRecentDate Then
                            dtmMostRecentDate = dtmHistryDTTM
                        End If

                        Select Case ProcessPatient_ImpacFamily(dr)
                            Case eProcessPatientResult.Success
                                blnSuccesfulPatientPull = True
                            Case eProcessPatientResult.Failure_Save
                                clsSharedMethod.GarnolioLog_Format("Failed to process patient {0}", clsSharedMethod.CStrNull(dr("PrimID"), ""))
                            ' Every failure other than a save failure was already logged with its
                            ' reason inside ProcessPatient_ImpacFamily. This line only records the
                            ' patient ID.
                            Case Else
                                clsSharedMethod.GarnolioLog_Format("Failed to process patient {0}", clsSharedMethod.CStrNull(dr("PrimID"), ""))
                        End Select

                    End If
                Next

                ' The capture date moves only when at least one patient saved and the run was not
                ' cancelled. Otherwise the same rows come back next run, and patients already
                ' saved then match as edits.
                If blnSuccesfulPatientPull Then
                    clsSharedMethod.GarnolioLog_Format("Update the capture date to {0}", dtmNewCaptureDate)
                    GarnoLio.UpdateDate(clsSettings.eCapturedDates.PatientPull, GarnoLio.Settings.RVID, dtmNewCaptureDate)
                End If
            End Using

        Catch ex As Exception
            Throw
        End Try
    End Sub


    Private Function GetImpacDateColumn_OBRoutines(ByVal pColName As String) As String
        Try
            ' For "PatientPull" this gives "dtePatientPull" and "dteImpac_PatientPull".
            Dim DefaultCol As String = String.Format("dte{0}", pColName)
            Dim AlternateCol As String = String.Format("dteImpac_{0}", pColName)

            Dim ColName As String = GetImpacSpecificDateColumn(DefaultCol, AlternateCol)
            If ColName = "" Then
                ColName = DefaultCol
            End If
            Return ColName

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns pAlternateColName only when tblTx_CaptureDate has a column with that name. Otherwise
    ''' it returns pDefaultCol, and it also falls back to pDefaultCol on an empty result.
    ''' </summary>
    Private Function GetImpacSpecificDateColumn(ByVal pDefaultCol As String, ByVal pAlternateColName As String) As String
        Try
            'This code is designed to gather the name of a column from the tblTx_CaptureDate.
            'If the pAlternateColName is not found, then the column name, pDefaultCol itself
            'will be returned
            Dim strSQL As String = String.Format("IF NOT EXISTS(" &
                                "SELECT * FROM INFORMATION_SCHEMA.COLUMNS " &
                                "WHERE TABLE_NAME='tblTx_CaptureDate' AND COLUMN_NAME='{0}') BEGIN " &
                                "SELECT '{1}' AS ColName END ELSE BEGIN " &
                                "SELECT '{0}' AS ColName END ",
                                pAlternateColName, pDefaultCol)

            Dim ColName As String = clsSharedMethod.CStrNull(clsDataAccess.GetFieldValue("ColName", , strSQL), "")

            If ColName = "" Then
                ColName = pDefaultCol
            End If
            Return ColName
        Catch ex As Exception
            Throw
        End Try
    End Function

    'This function will be used by the VB Method Block (3100)
    Function GetImpacFamilyID(ByVal peIDType As ePatIDType, ByVal pstrRVID As String, ByVal pDR As DataRow) As String
        Dim strPatID As String = ""
        Try
            ' For Cliniworks, or when UseUserDefID is set, each ID is looked up in the configured
            ' table and column, keyed by the numeric patient ID. Otherwise it is read from the
            ' pulled row's own columns.
            If GarnoLio.Settings.RVSystem = clsDataAccess.enumDatabaseRef.Cliniworks OrElse GarnoLio.Settings.UseUserDefID Then
                ' The OrderBy setting is appended right after the number, so it must be empty or
                ' start with a space. For example, 42 and " ORDER BY Seq" give "Pat_Id1 = 42 ORDER
                ' BY Seq".
                Dim strOrigSQL As String = "SELECT {0} FROM {1} WHERE Pat_Id1 = {2}{3}"
                Dim strSQL As String = strOrigSQL
                'The patient ID is numeric; only a number is put into the query.
                Dim lngRVID As Long
                ' A non-numeric patient ID runs no query and returns an empty ID.
                If Long.TryParse(pstrRVID, lngRVID) Then
                    Select Case peIDType
                        Case ePatIDType.Primary
                            ' If the table or column setting is empty, no query runs and the ID
                            ' stays empty.
                            If GarnoLio.Settings.Impac_PrimaryIDTable <> "" AndAlso _
                                GarnoLio.Settings.Impac_PrimaryIDColumn <> "" Then

                                strSQL = String.Format(strSQL, GarnoLio.Settings.Impac_PrimaryIDColumn, GarnoLio.Settings.Impac_PrimaryIDTable, lngRVID, GarnoLio.Settings.Impac_PrimaryIDOrderBy)
                                strPatID = GarnoLio.GetFieldValue_RV(Of String)(GarnoLio.Settings.Impac_PrimaryIDColumn, strSQL, GarnoLio.Settings, False)
                            End If
                        Case ePatIDType.Secondary
                            If GarnoLio.Settings.Impac_SecondaryIDTable <> "" AndAlso _
                                GarnoLio.Settings.Impac_SecondaryIDColumn <> "" Then

                                strSQL = String.Format(strSQL, GarnoLio.Settings.Impac_SecondaryIDColumn, GarnoLio.Settings.Impac_SecondaryIDTable, lngRVID, GarnoLio.Settings.Impac_SecondaryIDOrderBy)
                                strPatID = GarnoLio.GetFieldValue_RV(Of String)(GarnoLio.Settings.Impac_SecondaryIDColumn, strSQL, GarnoLio.Settings, False)
                            End If
                        Case ePatIDType.Account
                            If GarnoLio.Settings.Impac_AcctIDTable <> "" AndAlso _
                                GarnoLio.Settings.Impac_AcctIDColumn <> "" Then

                                strSQL = String.Format(strSQL, GarnoLio.Settings.Impac_AcctIDColumn, GarnoLio.Settings.Impac_AcctIDTable, lngRVID, GarnoLio.Settings.Impac_AcctIDOrderBy)
                                strPatID = GarnoLio.GetFieldValue_RV(Of String)(GarnoLio.Settings.Impac_AcctIDColumn, strSQL, GarnoLio.Settings, False)
                            End If
                    End Select
                End If
            Else
                Select Case peIDType
                    Case ePatIDType.Primary
                        strPatID = clsSharedMethod.CStrNull(pDR("PrimID"), "")
                    Case ePatIDType.Secondary
                        strPatID = clsSharedMethod.CStrNull(pDR("SecondaryID"), "")
                    Case ePatIDType.Account
                        strPatID = clsSharedMethod.CStrNull(pDR("AcctNum"), "")
                End Select
            End If
        Catch ex As Exception
            Throw
        End Try

        ' Trimmed so that callers can treat a whitespace-only ID as blank.
        Return strPatID.Trim
    End Function

    Function ProcessPatient_ImpacFamily(ByVal pdr As DataRow) As eProcessPatientResult
        Try
            'This has the new patient object.
            Dim objOCPatient As clsPatient = Nothing
            'This had the SSN.
            Dim strSSN As String = ""
            ' PatientID is the source system key. It is stored as RVID and is the key used by the
            ' ID lookups.
            Dim strRVID As String = clsSharedMethod.CStrNull(pdr("PatientID"), "")
            Dim strPrimaryID As String = GetImpacFamilyID(ePatIDType.Primary, strRVID, pdr)
            Dim strSecondaryID As String = GetImpacFamilyID(ePatIDType.Secondary, strRVID, pdr)
            Dim strAcct As String = GetImpacFamilyID(ePatIDType.Account, strRVID, pdr)

            ''Set the default pull type as "Add"
            Dim ePullType As ePullType = modPatientPull.ePullType.Add

            'Patient ID variable
            Dim strPatientIDAlias As String = strPrimaryID
            ' The setting names are compared without regard to case. Any other value keeps the
            ' primary ID as the key that matches existing ONCOCHART patients.
            If String.Compare(GarnoLio.Settings.OncochartIDField, "strRVID", True) = 0 Then
                strPatientIDAlias = strRVID
            ElseIf String.Compare(GarnoLio.Settings.OncochartIDField, "strSecondaryID", True) = 0 Then
                strPatientIDAlias = strSecondaryID
            ElseIf String.Compare(GarnoLio.Settings.OncochartIDField, "strAccountNum", True) = 0 Then
                strPatientIDAlias = strAcct
            End If

            ''Read the Table tblPatient and see if the patient is there
            If GarnoLio.IsPatientInOC(strPatientIDAlias) Then
                ePullType = modPatientPull.ePullType.Edit
            End If

            If ePullType = modPatientPull.ePullType.Add Then
                ''Create the new patient object.
                objOCPatient = clsPatient.GetNewPatient()

                'Generate SSNs
                'Otherwise:
                'Use the SSN from the pulled record
                If GarnoLio.Settings.GenerateSSNs Then
                    ' A generated SSN replaces any SSN supplied on the pulled row.
                    strSSN = clsPatientView.CalculateNextSSN(True)
                Else
                    strSSN = FormatSSN(clsSharedMethod.CStrNull(pdr("SSN"), ""))
                End If

                objOCPatient.PatientView.SSN = strSSN
                objOCPatient.PatientView.PrimaryID = strPrimaryID.Trim
                objOCPatient.PatientView.RVID = strRVID
                ' A blank secondary ID or account number is not written. On an edit this keeps the
                ' stored value rather than clearing it.
                If strSecondaryID <> "" Then objOCPatient.PatientView.SecondaryID = strSecondaryID
                If strAcct <> "" Then objOCPatient.PatientView.AccountNum = strAcct
            ElseIf ePullType = modPatientPull.ePullType.Edit Then
                'Get the SSN from tblpatient
                'Unlike ASP-Based Development, we have the SSN, PrimaryID
                'and the RVID on the tblPatient record.
                strSSN = GarnoLio.GetPatientSSNByPatientID_OB(strPatientIDAlias)

                ' An edit needs the SSN already stored for the matched patient. Without it the row
                ' fails before any save, so the existing record is left unchanged.
                If strSSN <> "" Then
                    Dim intPatientID As Integer = 0
                    'Get the PatientID through our driving collection.
                    intPatientID = GarnoLio.GetPatientIDFromMappingID(strPatientIDAlias, GarnoLio.Settings.OncochartIDField, GarnoLio.Settings.OncochartIDFieldBU)
                    objOCPatient = clsPatient.GetPatient(intPatientID, False)
                    objOCPatient.PatientView.PrimaryID = strPrimaryID
                    If strSecondaryID <> "" Then objOCPatient.PatientView.SecondaryID = strSecondaryID
                    If strAcct <> "" Then objOCPatient.PatientView.AccountNum = strAcct
                Else
                    clsSharedMethod.GarnolioLog(String.Format("No SSN was found for the patient {0}",
                                                        clsSharedMethod.CIntNull(pdr("PatientID"), 0)), "", "")
                    Return eProcessPatientResult.Failure_SSN_NotFound
                End If
            End If

            'If validation passes do this block.
            'If we have gotten to this point we have Impac Pat rec and we know
            'if this patient is an add or an edit.

            'If the SSN is blank then we have a problem.
            'Blank SSN check
            If objOCPatient.PatientView.SSN = "" Then
                clsSharedMethod.GarnolioLog(String.Format("The SSN for this patient [{0}] is blank.",
                                                        clsSharedMethod.CIntNull(pdr("PatientID"), 0)), "", "")
                Return eProcessPatientResult.Failure_SSN_Blank
            End If

            'SSN in use already check
            'Note: This has to occur after the blank check but before the other checks.
            'It has to be this way because the existing SSN check automatically passes if
            'Blank.
            If ePullType = modPatientPull.ePullType.Add AndAlso _
                                GarnoLio.IsOCSSNInUse(strSSN) Then

                clsSharedMethod.GarnolioLog(String.Format("The SSN provided for {0} is already in use.",
                                                        clsSharedMethod.CIntNull(pdr("PatientID"), 0)), "", "")
                Return eProcessPatientResult.Failure_SSN_InUse
            End If

            'Wrong number of characters in SSN check.
            'Note: This has to occur after the blank check but before the other checks.
            'It has to be this way because the format SSN check automatically passes
            'if Blank.
            If objOCPatient.PatientView.SSN.Length <> 11 Then
                ' Only the length is checked here. Eleven characters fits nine digits with two
                ' separators, as in 123-45-6789; digits and separator positions are not verified.
                Dim strAddtlDesc As String = ""
                If objOCPatient.PatientView.SSN.Length < 11 Then
                    strAddtlDesc = String.Format("The SSN has too few characters: {0}", objOCPatient.PatientView.SSN.Length)
                ElseIf objOCPatient.PatientView.SSN.Length > 11 Then
                    strAddtlDesc = String.Format("The SSN has too many characters: {0}", objOCPatient.PatientView.SSN.Length)
                End If
                clsSharedMethod.GarnolioLog(String.Format("The SSN is not in the correct format for patient [{0}]. {1}",
                                           clsSharedMethod.CIntNull(pdr("PatientID"), 0), strAddtlDesc), "", "")
                Return eProcessPatientResult.Failure_SSN_Format
            End If


            ' A matching name is only logged. The pull continues because the SSN differs.
            If IsNameInUse(clsSharedMethod.CStrNull(pdr("LastName"), "").Trim, clsSharedMethod.CStrNull(pdr("FirstName"), "").Trim, strSSN) Then
                clsSharedMethod.GarnolioLog(String.Format("There is already a patient [{0}] with the name {1}, {2}. However, the SSNs are different so the patient will be pulled into ONCOCHART",
                                                    clsSharedMethod.CIntNull(pdr("PatientID"), 0), clsSharedMethod.CStrNull(pdr("LastName"), ""), clsSharedMethod.CStrNull(pdr("FirstName"), "")), "", "")
            End If

            'PatientID validation
            If ePullType = modPatientPull.ePullType.Add Then
                ' Only new patients are checked here. An edit keeps the ID it was matched on.
                If Not ValidatePatientID(objOCPatient.SSN, clsSharedMethod.CStrNull(objOCPatient.PatientView.DataRowView_tblPatient(GarnoLio.Settings.OncochartIDField), "")) Then
                    Return eProcessPatientResult.Failure_SSN_ID_Invalid
                End If
            End If

            ' The row counts as pulled only if the demographics save succeeds.
            If SaveDemographics(objOCPatient, pdr, ePullType) Then
                Return eProcessPatientResult.Success
            Else
                Return eProcessPatientResult.Failure_Save
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Module
