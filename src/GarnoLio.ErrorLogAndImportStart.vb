' Imports Impac tables from the RV system into the ONCO database and logs errors for each GARNOLIO
' cycle. StartImpacTableImport imports every configured table, then re-imports the demographic
' tables for patients treated since yesterday, then records each table's result. Every Impac read
' goes through GetRVDT_Impac, which retries on deadlock, and every write goes through
' SQLCommitInBatches. Errors pass from LogError to WriteErrorLog_Bridge, which writes either to
' the rotating audit file or to GarnolioLog. On that path "|" marks a line break, so Impac queries
' have pipes removed before they run.
Option Strict Off
Option Explicit On

Imports onco.data.clsGlobals
Imports onco.data.clsDataAccess
Imports onco.data.clsErrorLog
Imports onco.data.clsSharedMethod
Imports System.Text.RegularExpressions
Imports onco.business

Partial Module GarnoLio

    ''' <summary>
    ''' Runs a query against the configured RV connection and returns its rows. On deadlock it
    ''' retries by calling itself with a higher pDeadLockRun, so callers leave that argument at its
    ''' default of 0. When the retries run out it returns Nothing instead of throwing, and callers
    ''' must check for that.
    ''' </summary>
    Public Function GetRVDT_Impac(ByVal pSQL As String, Optional ByVal pDeadLockRun As Int32 = 0) As DataTable
        Dim dt As DataTable

        ' Precondition: Settings.RVSystem must be Impac. Any other system fails here, before any
        ' query is sent.
        If Settings.RVSystem <> enumDatabaseRef.Impac Then
            Throw New ArgumentOutOfRangeException("GetRVDT_Impac is not valid for non-Impac RV systems.")
        End If

        ' substitute/remove "|" as this is used for fields to join the rows in the error messages and causes issues when the query presents it.
        pSQL = pSQL.Replace("|", "")

        Try
            ' Every connection detail comes from the shared Settings object, so that object must
            ' be loaded before any import runs.
            dt = GetPervasive_Dt(pSQL, Settings.RVSystem, Settings.CommandTimeout, Settings.ConnectionString, Settings.RVID)
        Catch ex As Exception
            ' check for deadlock
            If ex.Message.Contains("deadlock") Then
                ' restart up to three times if we have a deadlock issue
                If pDeadLockRun < MAXDEADLOCKRETRY Then
                    ' Worked example, assuming MAXDEADLOCKRETRY is 3. The first deadlock takes the
                    ' run count from 0 to 1 and logs "2 more times." The second logs "1 more
                    ' time." The third logs "0 more times." and adds the exit notice.
                    pDeadLockRun += 1
                    GarnolioLog(String.Format("Error occurred GetRVDT:{0} GARNOLIO will wait {1}s and attempt to run the query again {2} more time{3}{4}", _
                                            ex.Message, DEFAULTDEADLOCKWAIT, MAXDEADLOCKRETRY - pDeadLockRun, CStrNull(IIf(MAXDEADLOCKRETRY - pDeadLockRun = 1, ".", "s."), ""), _
                                            CStrNull(IIf(MAXDEADLOCKRETRY - pDeadLockRun = 0, " If the routine is not successful it will exit and pick up the data when the database is available on the next cycle.", ""), "")))
                    Wait(DEFAULTDEADLOCKWAIT)
                    ' The recursive call gets the SQL with pipes already removed. A deadlock
                    ' inside it is handled by that call's own Catch, so the count carries through.
                    dt = GetRVDT_Impac(pSQL, pDeadLockRun)
                Else
                    GarnolioLog("The routine encountered another deadlock issue and will now exit. Any data missed will be pulled on the next GARNOLIO cycle.")
                    ' The deadlock check is a case-sensitive match on "deadlock" in the message,
                    ' and only that case ends in a Nothing result.
                    dt = Nothing
                End If
            Else
                GarnolioLog(String.Format("Error occurred GetRVDT:{0}", ex.Message))
                ' A bare Throw rethrows the error with its stack trace intact. The caller's
                ' handler then decides whether the import continues.
                Throw
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Joins the query fragments with new lines, so each fragment lands on its own line when the
    ''' query is logged.
    ''' </summary>
    Function BuildSQL(ByVal ParamArray pSQL As String()) As String
        Return String.Join(vbNewLine, pSQL)
    End Function

    ''' <summary>
    ''' Parses the CaptureAdditionalCptProcedures setting for the passed pstrCPT.
    ''' </summary>
    ''' <param name="pstrCPT"></param>
    ''' <returns>A nullable structAdditionalCPTProcedure instance.</returns>
    Public Function GetAdditionalCPTProcedureID(ByVal pstrCPT As String, ByVal pSet As clsSettings) As Nullable(Of structAdditionalCPTProcedure)
        Dim objmatch As Match
        Dim aryMatch As String()
        Dim blnUtilizeProcedureID As Boolean
        Dim result As New structAdditionalCPTProcedure

        ' An empty setting means no additional CPTs are set up, and the function returns Nothing
        ' at once.
        If pSet.CaptureAdditionalCPTs <> "" Then
            ' Additional CPTs can be defined in the Settings.CaptureAdditionalCPTs
            ' by a list of [CPT]^[Section Implementation ID]{^UserDefinedProcedureID}.
            ' Example: CPT1^67;CPT2^117
            objmatch = Regex.Match(pSet.CaptureAdditionalCPTs, pstrCPT & "\^\d+(\^\d+)?")
            ' Example: with the setting "CPT1^67;CPT2^117^9" and pstrCPT "CPT2", the match is
            ' "CPT2^117^9". The split gives the pieces CPT2, 117 and 9. Only the first match in
            ' the setting is used.
            If objmatch.Success Then
                aryMatch = objmatch.Value.Split("^"c)
                ' Enum.TryParse accepts a numeric string, so "117" is read as the numeric value of
                ' the Procedure enum. A non-numeric piece that names no member makes the parse
                ' fail.
                blnUtilizeProcedureID = [Enum].TryParse(aryMatch(1), result.Procedure)
                If blnUtilizeProcedureID Then
                    If aryMatch.Length > 2 Then
                        ' The optional third piece becomes UserDefinedProcedureID. When it is
                        ' missing, that field keeps the structure's default.
                        result.UserDefinedProcedureID = CIntNull(aryMatch(2), 0)
                    End If
                    Return result
                End If
            End If
        End If
        ' Nothing here is a Nullable with no value. Callers test HasValue to tell whether the CPT
        ' is set up.
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends the statements in groups of pintBatchCount and logs the running count before each
    ''' group.
    ''' </summary>
    Public Sub SQLCommitInBatches(ByVal pDatabase As enumDatabaseRef, ByVal pSQL As List(Of String), Optional ByVal pintBatchCount As Int32 = 100)
        Dim newList As New List(Of String)
        Dim intCtr As Int32
        Try
            For Each item As String In pSQL
                newList.Add(item)
                intCtr += 1
                ' Example: 25 statements with a batch size of 10 are committed after items 10, 20
                ' and 25, because the last item flushes the rest. An empty list commits nothing.
                If intCtr Mod pintBatchCount = 0 OrElse intCtr = pSQL.Count Then
                    GarnolioLog("Committing Current Batch: " & intCtr.ToString)
                    SQLExecCmd(enumDatabaseRef.ONCO, newList)
                    newList.Clear()
                End If
            Next
        Catch ex As Exception
            LogError(ex, "GarnoLio", "SQLCommitInBatches")
            ' Only the statements of the failing batch are logged. Earlier batches have already
            ' been sent and are not undone here.
            GarnolioLog("Error in SQL:" & vbNewLine & Join(newList.ToArray, vbNewLine))
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Packs the exception into an OBErrors record for the bridge log, then also passes the
    ''' exception to the shared WriteErrorLog, so one error is written to both places.
    ''' </summary>
    Public Sub LogError(pEx As Exception, pModuleName As String, pRoutineName As String, Optional pErrline As String = "", Optional pMessage As String = "")
        Dim objOBErr As New OBErrors
        With objOBErr
            .strEx = pEx.ToString
            .strStackTrace = pEx.StackTrace
            .strModuleName = pModuleName
            .strRoutine = pRoutineName
            .strMessage = pMessage
        End With

        WriteErrorLog_Bridge(objOBErr)
        WriteErrorLog(pEx, False)
    End Sub

    Public Sub WriteErrorLog_Bridge(ByVal pOBError As OBErrors)
        Dim aryError As New List(Of String)
        Dim blnUsingTempAuditLog As Boolean

        ' This INI flag decides between the rotating file below and GarnolioLog.
        blnUsingTempAuditLog = GarnolioReadINI_RV_Boolean("UsingTempAuditLog", False)

        ' The trailing "|" after the header, and the "||" before the stack trace, become a line
        ' break and a blank line once pipes are replaced below. Any empty field is left out.
        aryError.Add("An Error was encountered in GARNOLIO|")
        If pOBError.strEx <> "" Then aryError.Add(pOBError.strEx)
        If pOBError.strModuleName <> "" Then aryError.Add(pOBError.strModuleName)
        If pOBError.strRoutine <> "" Then aryError.Add(pOBError.strRoutine)
        If pOBError.strMessage <> "" Then aryError.Add(pOBError.strMessage)
        If pOBError.strStackTrace <> "" Then
            aryError.Add("||" & pOBError.strStackTrace)
        End If

        If blnUsingTempAuditLog Then
            ' Every "|" is replaced with CRLF, including pipes inside the exception text. This is
            ' why GetRVDT_Impac strips pipes from queries.
            WriteAuditLogFile(Join(aryError.ToArray, " ").Replace("|", vbCrLf))
        Else
            GarnolioLog(Join(aryError.ToArray, " ").Replace("|", vbCrLf))
        End If
    End Sub

    ''' <summary>
    ''' Adds a timestamp to the message, plus the optional SSN and ID tags. It then appends the
    ''' message to the log file in the environment path, and rotates that file into a .bak copy once
    ''' it grows past 50 MB.
    ''' </summary>
    Public Sub WriteAuditLogFile(ByVal p_strOrigMsg As String, _
                    Optional ByVal p_strSSN As String = "", _
                    Optional ByVal p_strPatID As String = "")

        Try
            Dim sLogFile As String = ""
            Dim lngLogFileSize As Int64 = 0
            Dim sLogTime As String = ""
            Dim intBackupFileCount As Int32 = 0
            Dim sLine As String = ""

            ' Server time is preferred. If it formats to an empty string, the client clock is used
            ' instead.
            sLogTime = Format(SysNow(eSysDateType.Server), "MM/dd/yyyy HH:mm")

            If sLogTime = "" Then
                sLogTime = Format(SysNow(eSysDateType.Client), "MM/dd/yyyy HH:mm")
            End If

            p_strOrigMsg = sLogTime & vbTab & p_strOrigMsg

            If p_strSSN <> "" Then
                p_strOrigMsg = p_strOrigMsg & " " & "SSN:" & p_strSSN
            End If

            If p_strPatID <> "" Then
                p_strOrigMsg = p_strOrigMsg & " " & "ID:" & p_strPatID
            End If

            ' Debug.Print only has an effect in debug builds.
            Debug.Print(p_strOrigMsg)

            sLogFile = MyGlobals.Path.Environment & "\" & "garnoliodotnet_log" & ".txt"

            If System.IO.File.Exists(sLogFile) Then

                Dim myFileinfo As System.IO.FileInfo = New System.IO.FileInfo(sLogFile)

                ' Here we determine when to distinguish between garnoliodotnet_log, garnoliodotnet_log1, garnoliodotnet_log2,...
                If myFileinfo.Length / 1024 / 1024 > 50 Then 'convert to MB

                    ' Worked example: a file of 52,428,801 bytes gives just over 50 MB, so it is
                    ' rotated. A file of exactly 52,428,800 bytes gives 50 and is appended to
                    ' instead.
                    intBackupFileCount = intBackupFileCount + 1

                    ' Backup names run garnoliodotnet_log.bak, then garnoliodotnet_log2.bak,
                    ' garnoliodotnet_log3.bak and so on; no "1" name is produced. The search
                    ' stops at the first missing name, so a deleted backup's slot is reused next.
                    sLine = FileSystem.Dir(MyGlobals.Path.Environment & "\" & "garnoliodotnet_log" & ".bak")

                    'we need to find the backUpFile count
                    Do While sLine <> ""
                        intBackupFileCount = intBackupFileCount + 1
                        sLine = FileSystem.Dir(MyGlobals.Path.Environment & "\" & "garnoliodotnet_log" & intBackupFileCount & ".bak")
                    Loop

                    ' Example: when garnoliodotnet_log.bak and garnoliodotnet_log2.bak both exist,
                    ' the count goes 1, 2, 3, and the log is copied to garnoliodotnet_log3.bak.
                    System.IO.File.Copy(sLogFile, MyGlobals.Path.Environment & "\" & "garnoliodotnet_log" & CStrNull(IIf(intBackupFileCount = 1, "", intBackupFileCount), "") & ".bak")

                    ' After the copy, the live log is overwritten, so it starts again with only
                    ' the current message.
                    Using objLog As System.IO.StreamWriter = New System.IO.StreamWriter(sLogFile, False)
                        objLog.WriteLine(p_strOrigMsg)
                    End Using

                Else
                    'open the log file for appending with the updates since the last clear
                    Using objLog As System.IO.StreamWriter = New System.IO.StreamWriter(sLogFile, True)
                        objLog.WriteLine(p_strOrigMsg)
                    End Using

                End If
            Else
                Using objLog As System.IO.StreamWriter = New System.IO.StreamWriter(sLogFile, True)
                    objLog.WriteLine(p_strOrigMsg)
                End Using
            End If

        Catch ex As Exception
            ' A failure while writing the log is passed to the shared error log and not rethrown,
            ' so logging never stops the caller.
            WriteErrorLog(ex, True)
        End Try

    End Sub

    Public Sub ShowSQL(pSQL As String)
        ' Wraps the query in [SQL] and [/SQL] marker lines. Any pipes in it are shown as tabs.
        GarnolioLog(String.Format("{0}[SQL]{0}{1}{0}[/SQL]", vbNewLine, pSQL.Replace("|", vbTab)))
    End Sub

    ''' <summary>
    ''' Imports the tables in order, then handles the treated patients, then writes the status log.
    ''' Any exception that reaches the outer Catch logs only its message and skips every remaining
    ''' step.
    ''' </summary>
    Public Sub StartImpacTableImport(Optional p_blnAMSynch As Boolean = True)
        Try
            GarnolioLog(String.Format("Begin Reconciling {0} cloned tables in ONCOCHART.", Settings.RVSystem.ToString))

            ' Table names are keys, so a duplicate name in Settings.ImportTableNames makes Add
            ' throw. That ends the whole run through the outer Catch.
            Dim dictImportStatuses As New Dictionary(Of String, Boolean) ' maintain a log of import statuses for notification e-mail
            For Each table As String In Settings.ImportTableNames
                GarnolioLog("Importing table: " & table)

                ' import the current table
                Dim blnImportStatus As Boolean = PerformImpacTableImport(table, p_blnAMSynch, "")

                ' track the import status
                dictImportStatuses.Add(table, blnImportStatus)
            Next

            ' This runs after the full-table imports, so the per-patient demographic rows it
            ' writes come last.
            ImportPatientsCurrentlyBeingTreated()

            LogImportStatuses(dictImportStatuses)
        Catch ex As Exception
            GarnolioLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The patients with treatments in the last 24 hrs should have the demographic data
    ''' pulled. In some cases these patients wouldn't be retrieved since their Patient table
    ''' records may not show when their last update was. This routine takes these patients
    ''' and reconciles their updated data.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ImportPatientsCurrentlyBeingTreated()

        Dim dt As DataTable
        Dim dr As DataRow
        Dim strSQL As String

        ' stores a summary of the successful imported tables per patient.
        Dim strSpecificTxPatientSummary As New List(Of String)

        ' The cut-off is truncated to a date with ">=", so the window starts at yesterday's date and
        ' takes in the last 24 hours and more. It uses the client clock.
        strSQL = "SELECT DISTINCT Pat_ID1 FROM Dose_Hst WHERE Tx_Date >= '" & Format(SysNow(eSysDateType.Client).AddDays(-1), "yyyy-MM-dd") & "' "
        ' Each distinct patient found is passed to ImportDemographicTables_PerPatient.
        GarnolioLog("IMPAC IMPORT TREATED PATIENTS")

        ShowSQL(strSQL)
        ' A Nothing result after repeated deadlocks and an empty result are treated the same
        ' below: nothing is imported for this cycle.
        dt = GetRVDT_Impac(strSQL)

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            GarnolioLog("IMPAC IMPORT: The datatable was not opened")
            Exit Sub
        End If

        ' A Pat_ID1 of DBNull turns into an empty string and is still queried. Failures are caught
        ' per table inside the call, so one patient does not stop the others.
        For Each dr In dt.Rows
            ImportDemographicTables_PerPatient(CStrNull(dr("Pat_ID1"), ""))
        Next

        If strSpecificTxPatientSummary.Count > 0 Then GarnolioLog(Join(strSpecificTxPatientSummary.ToArray, vbNewLine))

    End Sub

    ''' <summary>
    ''' For one patient, reads each demographic table filtered by Pat_ID1 and turns every row into
    ''' an insert or update statement. It then commits that table's statements in batches of 10.
    ''' Each table has its own Try, so one failed table is logged and the next is still tried.
    ''' </summary>
    Private Sub ImportDemographicTables_PerPatient(ByVal pstrPatientID As String)
        Dim aryDemographicImportTableNames() As String = {"Patient", "Admin", "AdmDept", "Ident"}
        Dim strUpdateSQL As New List(Of String)
        Dim dt_ImpactableData As DataTable
        Dim strSQL As String


        For Each strTable As String In aryDemographicImportTableNames
            Try
                GarnolioLog("IMPORT IMPAC PATIENT SPECIFIC, Table: " & strTable & "    for patient: " & pstrPatientID)
                ' The match is on the lower-cased name, so the capitalised entries in the array
                ' reach the lower-case Case labels.
                Select Case strTable.ToLower
                    Case "admdept"
                        strSQL = "SELECT ADE_ID,ADE_Set_Id,Version,CONVERT(Create_Date,SQL_TIMESTAMP) AS Create_Date,Create_Time,Create_Id,CONVERT(Edit_Date,SQL_TIMESTAMP) AS Edit_Date,Edit_Time," & _
                                "Edit_Id,Note_Id,Status,Pat_Id1,Inst_Id,CONVERT(Reserved,SQL_VARCHAR) AS Reserved FROM AdmDept"
                    Case "admin"
                        ' In the date columns, a zero date "0000-00-00" is returned as
                        ' "1900-01-01", so the rows carry a usable date value instead of the zero
                        ' date.
                        strSQL = "SELECT ADM_ID,ADM_Set_ID,Pat_ID1,IF (CONVERT(Create_Date, SQL_CHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date, SQL_CHAR)) AS Create_Date,CONVERT(Create_Time, SQL_CHAR) AS Create_Time," & _
                                "Create_ID,IF (CONVERT(Edit_Date,SQL_CHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_CHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_CHAR) AS Edit_Time,Edit_ID,Status,Note_ID,In_Out," & _
                                "Birth_Place,Race,Gender,Marital,Pat_Adr1,Pat_Adr2,Pat_City,Pat_State,Pat_Postal,Pat_Country,Pat_Home_Phone,Pat_Home_Phone_Ex,Pat_Fax,Pat_Pager,Pat_CellPhone,Pat_EMail," & _
                                "Pat_Work_Phone,Pat_Work_Phone_Ex,Pat_County,Pat_Cens_Trc,Pat_Cens_ID,Pat_Emp_Stat,Pat_Occupat,Accnt_Sts,Adm_MD_ID,Attending_Md_Id,Pri_Md_ID,Ref_Md_ID,IF (CONVERT(Consult_Date,SQL_CHAR)='0000-00-00','1900-01-01',CONVERT(Consult_Date,SQL_CHAR)) AS Consult_Date " & _
                                "FROM Admin"
                    Case "dose_hst"
                        strSQL = "SELECT CRC,DHS_ID,Pat_ID1,Course_ID,Site_ID,IF (CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID," & _
                                "CONVERT(Edit_Date,SQL_VARCHAR) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Status,Inst_ID,Note_ID,SIT_ID,FLD_SET_ID,FLD_ID,Field_ID,IF (CONVERT(Tx_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Tx_Date,SQL_VARCHAR)) AS Tx_Date," & _
                                "CONVERT(Tx_Time,SQL_VARCHAR) AS Tx_Time, Fractions_Tx,Mu,Mu_Cgray,Verified,Modality,Energy,Type,PIAcqDevice,Fx_Number_InEffect,Dose_Ttl_Cum_Act,Dose_Ttl_Act,Dose_Tx_Act,Dose_Addtl_Projected,Cum_Addtl_Projected,Staff_ID,Staff_ID2,Machine_ID,Notes,PCI_ID,PTC_ID,CHG_ID,PrevDelivered,MAC_ID,SIS_ID FROM Dose_Hst "
                    Case "fld_hst"
                        strSQL = "SELECT CRC,FHS_ID,Pat_ID1,Field_ID,IF (CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID," & _
                                "IF (CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Status,Inst_ID," & _
                                "Note_ID,IF (CONVERT(Tx_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Tx_Date,SQL_VARCHAR)) AS Tx_Date,CONVERT(Tx_Time,SQL_VARCHAR) AS Tx_Time,DHS_ID,Type,Modality," & _
                                "Energy,Mu,Mu_Wedge,Time_Tx,Doserate,Block,BlockSlot,SID FROM Fld_Hst "
                    Case "patient"
                        strSQL = "SELECT Pat_ID1,PAT_Set_ID,Version,IF(CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID,IF(CONVERT(Birth_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Birth_Date,SQL_VARCHAR)) AS Birth_Date," & _
                                "IF(CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Note_ID,Salutation,SS_Number,Last_Name,First_Name,MIddle_Name,Suffix,Alias_Name,Stmt_Cycle,Use_Alternate_Stmt,Clin_Status,Status,Inactive,Restricted,Reserved FROM Patient "
                        'The Reserved field seems to have the Prev_MRN value.  Not sure why it is made a reserved field.  It has lots of ""used" (reserved) space in it.


                    Case "ident"
                        strSQL = "SELECT IDENT_ID,IDENT_Set_ID,Version,IF(CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID,IF(CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID," & _
                                "IF (CONVERT(Start_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Start_Date,SQL_VARCHAR)) AS Start_Date,IF (CONVERT(End_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(End_Date,SQL_VARCHAR)) AS End_Date,Status,Pat_Id1,Inst_ID,IDA,IDB,IDB_Inst_ID,IDC,IDC_Inst_Id,IDD,IDD_Inst_Id,IDE,IDE_Inst_Id,IDF,IDF_Inst_Id,Reserved " & _
                                "FROM IDENT "

                    Case "site"
                        strSQL = "SELECT CRC,SIT_ID,SIT_SET_ID,Version,Pat_ID1,Course_ID,Site_ID,IF (CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time," & _
                                "Create_ID,IF (CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Cosigner_PNP_ID,Status,Note_ID,PCP_Set_ID,IF (CONVERT(Eff_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Eff_Date,SQL_VARCHAR)) AS Eff_Date,IF (CONVERT(Eff_Time,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Eff_Time,SQL_VARCHAR)) AS Eff_Time," & _
                                "Site_Name,Setup_Note_ID,Technique,Modality,Energy,Target,Rx_Depth,Target_Units,Dose_Tx,Dose_Ttl,Dose_Ttl_Cum,Fractions,Frac_Pattern," & _
                                "Notes,Tentative_Fx,IF (CONVERT(Arc_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Arc_Date,SQL_VARCHAR)) AS Arc_Date,IF (CONVERT(Start_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Start_Date,SQL_VARCHAR)) AS Start_Date,IF (CONVERT(Last_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Last_Date,SQL_VARCHAR)) AS Last_Date," & _
                                "Dose_Act,Frac_Act,Chg_ID,Sequence,Reference_SIT_Set_ID,Reference_Fraction,Reference_Fx_Offset,PCI_ID1,Dose1,AmendedDose1,FxThresholdFxDose1 " & _
                                "FROM Site "

                    Case "txfield"
                        strSQL = "SELECT FLD_ID,FLD_SET_ID,""Version"",Pat_ID1,Course_ID,Site_ID,CONVERT(Create_Date,SQL_TIMESTAMP) AS Create_Date,Create_Time,Create_ID,CONVERT(Edit_Date,SQL_TIMESTAMP) AS Edit_Date,Edit_Time,Edit_ID," & _
                                    "Cosigner_PNP_ID,TxFromDHS_ID,Status,Note_ID,SIT_Set_ID,Field_ID,Field_Name,Sim_Fld_ID,SIM_SET_ID,Machine_ID,MachineCharID,Resequence,CONVERT(Start_Date,SQL_VARCHAR) AS Start_Date," & _
                                    "CONVERT(Last_Tx_Date,SQL_VARCHAR) AS Last_Tx_Date,Last_Tx_Time,Fractions_Tx,TentativeFx,Cgray,Mu_Cgray,SID,Tol_Tbl_ID,""Type"",Modality,Energy,Mu,Mu_Wedge,Time_Tx," & _
                                    "Doserate,Arc_Mu,Block,BlockSlot,Blk_Desc,Sad,Ssd,SDD,Mlc,MLC_Points,Alert,MU_Round," & _
                                    "Sequence,CONVERT(Notes,SQL_VARCHAR) AS Notes FROM TxField "

                    ' A blank or unknown table name is logged and skipped without running a query.
                    Case Else
                        Dim sReason As String = ""
                        If strTable.Trim = "" Then
                            sReason = "No table name provided"
                        Else
                            sReason = String.Format("No handling specified for the table {0}.", strTable)
                        End If

                        GarnolioLog(sReason)

                        Continue For
                End Select

                ' The WHERE clause is added after the table-specific SELECT. Single quotes in the
                ' patient ID are doubled, so an ID such as O'Neil stays one string literal.
                dt_ImpactableData = GetRVDT_Impac(strSQL & " WHERE Pat_ID1 = '" & Replace(pstrPatientID, "'", "''") & "'")
                ' Nothing after repeated deadlocks: the table is left for the next cycle.
                If dt_ImpactableData Is Nothing Then Continue For

                ' determine if there are any records to insert or update; only this table's rows are
                ' committed below.
                strUpdateSQL.Clear()
                For Each objDataRow As DataRow In dt_ImpactableData.Rows
                    ' One statement is produced per row. An empty result leaves the list empty,
                    ' and the commit below then does nothing.
                    strUpdateSQL.Add(GetClone_InsertUpdateStatement_ForTable(objDataRow, strTable))
                Next

                ' Batches of 10 keep the failing group that SQLCommitInBatches logs small.
                SQLCommitInBatches(enumDatabaseRef.ONCO, strUpdateSQL, 10)

            Catch ex As Exception
                ' The patient and table are passed as the message, so the bridge log shows which
                ' pair failed before the loop moves on.
                LogError(ex, "GarnoLio", "ImportDemographicTables_PerPatient", "", "Failed for patient: " & pstrPatientID & " on table: " & strTable)
                Continue For
            End Try
        Next
    End Sub

End Module
