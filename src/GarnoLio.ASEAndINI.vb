' Turns a table name and a cut-off date into an incremental SELECT for one of a fixed set of
' source tables, builds a connection string for the configured source system, runs queries into a
' DataTable through either the Sybase ASE client or ADODB, and reads settings from INI sections
' with layered fallbacks. Query building and execution form one path: GetCloneImportSQL_ForTable
' produces SQL text, and GetASEDT resolves a connection through RVConnectionString and executes
' it. Patient filtering comes from the module-level Settings, while the connection details and
' timeouts come from the clsSettings passed in, so both must be populated before these calls. The
' typed INI readers all fetch a string with an empty default. When nothing is found they return
' the caller's default unchanged, and otherwise they convert the text with CTNull.
Imports onco.data
Imports onco.business
Imports System.Data.OleDb
Imports System.IO
Imports System.Threading
Imports onco.data.clsObjectRetrieval
Imports onco.data.clsDataAccess.clsConnectionDrv
Imports onco.data.clsSharedMethod
Imports onco.business.clsAllergy
Imports onco.business.clsBusinessObject
Imports onco.data.clsDataAccess
Imports onco.business.clsContainer
Imports onco.business.clsInstitution
Imports onco.business.clsOffice
Imports onco.business.clsPatient
Imports ADODB
Imports System.Data.SqlClient
Imports Sybase.Data.AseClient



Partial Module GarnoLio
#Region "Methods for exporting to Rad Visage"
    ''' <summary>
    ''' Builds the incremental extract query for one table, selecting rows whose edit date is on or
    ''' after pWhereDate, or for patients whose create date also qualifies. Each table has its own
    ''' fixed column list, and the query itself replaces zero dates and converts several columns to
    ''' character, integer or timestamp form. An unknown or blank table name is logged and produces
    ''' an empty string, which callers must treat as no query.
    ''' </summary>
    Private Function GetCloneImportSQL_ForTable(pTableName As String, pWhereDate As Date, pDBID As Integer) As String
        Try
            Dim lResult As String = ""
            Dim lAddFilter As String = ""
            ' The filter text goes verbatim into an IN list, so it must already be a
            ' comma-separated list of values that fit Pat_ID1. It begins with AND and is appended
            ' after the date condition.
            If Settings.ImportPatIDFilter.Trim <> "" Then lAddFilter = String.Format("AND Pat_ID1 IN ({0})", Settings.ImportPatIDFilter)

            ' Table names match case-insensitively, so Patient and PATIENT select the same query.
            Select Case pTableName.ToLower
                Case "admdept"
                    ' AdmDept and TxField compare Edit_Date as a timestamp against the date text,
                    ' while the other tables compare its character form.
                    lResult = String.Format("SELECT ADE_ID,ADE_Set_Id,Version,CONVERT(Create_Date,SQL_TIMESTAMP) AS Create_Date,Create_Time,Create_Id,CONVERT(Edit_Date,SQL_TIMESTAMP) AS Edit_Date,Edit_Time,Edit_Id,Note_Id,Status,Pat_Id1,Inst_Id,CONVERT(Reserved,SQL_VARCHAR) AS Reserved FROM AdmDept WHERE CONVERT(Edit_Date,SQL_TIMESTAMP) >='{0}' {1} ", pWhereDate.ToString("yyyy-MM-dd"), lAddFilter)
                Case "admin"
                    ' Each IF replaces the zero date '0000-00-00' with '1900-01-01', so the column
                    ' carries a real date string instead of a zero placeholder. The cut-off is
                    ' formatted yyyy-MM-dd. Because that form puts the year first and is
                    ' zero-padded, comparing it as text against the converted Edit_Date gives the
                    ' same order as comparing the dates.
                    lResult = String.Format("SELECT ADM_ID,ADM_Set_ID,Pat_ID1,IF (CONVERT(Create_Date, SQL_CHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date, SQL_CHAR)) AS Create_Date,CONVERT(Create_Time, SQL_CHAR) AS Create_Time,Create_ID,IF (CONVERT(Edit_Date,SQL_CHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_CHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_CHAR) AS Edit_Time,Edit_ID,Status,Note_ID,In_Out,Birth_Place,Race,Gender,Marital,Pat_Adr1,Pat_Adr2,Pat_City,Pat_State,Pat_Postal,Pat_Country,Pat_Home_Phone,Pat_Home_Phone_Ex,Pat_Fax,Pat_Pager,Pat_CellPhone,Pat_EMail,Pat_Work_Phone,Pat_Work_Phone_Ex,Pat_County,Pat_Cens_Trc,Pat_Cens_ID,Pat_Emp_Stat,Pat_Occupat,Accnt_Sts,Adm_MD_ID,Attending_Md_Id,Pri_Md_ID,Ref_Md_ID,IF (CONVERT(Consult_Date,SQL_CHAR)='0000-00-00','1900-01-01',CONVERT(Consult_Date,SQL_CHAR)) AS Consult_Date FROM Admin WHERE CONVERT(Edit_Date,SQL_VARCHAR) >='{0}' {1} ", pWhereDate.ToString("yyyy-MM-dd"), lAddFilter)
                Case "dose_hst"
                    ' Mu is cast to an integer inside the query, while Mu_Cgray and the dose
                    ' columns pass through as stored.
                    lResult = String.Format("SELECT CRC,DHS_ID,Pat_ID1,Course_ID,Site_ID,IF (CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID,CONVERT(Edit_Date,SQL_VARCHAR) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Status,Inst_ID,Note_ID,SIT_ID,FLD_SET_ID,FLD_ID,Field_ID,IF (CONVERT(Tx_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Tx_Date,SQL_VARCHAR)) AS Tx_Date,CONVERT(Tx_Time,SQL_VARCHAR) AS Tx_Time, Fractions_Tx,CONVERT(Mu, SQL_INTEGER) AS Mu,Mu_Cgray,Verified,Modality,Energy,Type,PIAcqDevice,Fx_Number_InEffect,Dose_Ttl_Cum_Act,Dose_Ttl_Act,Dose_Tx_Act,Dose_Addtl_Projected,Cum_Addtl_Projected,Staff_ID,Staff_ID2,Machine_ID,Notes,PCI_ID,PTC_ID,CHG_ID,PrevDelivered,MAC_ID,SIS_ID FROM Dose_Hst WHERE CONVERT(Edit_Date,SQL_VARCHAR) >='{0}' {1} ", pWhereDate.ToString("yyyy-MM-dd"), lAddFilter)
                Case "fld_hst"
                    ' Mu and Mu_Wedge are cast to integers and Time_Tx to character data, as in
                    ' the dose history query.
                    lResult = String.Format("SELECT CRC,FHS_ID,Pat_ID1,Field_ID,IF (CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID,IF (CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Status,Inst_ID,Note_ID,IF (CONVERT(Tx_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Tx_Date,SQL_VARCHAR)) AS Tx_Date,CONVERT(Tx_Time,SQL_VARCHAR) AS Tx_Time,DHS_ID,Type,Modality,Energy,CONVERT(Mu, SQL_INTEGER) AS Mu,CONVERT(Mu_Wedge, SQL_INTEGER) AS Mu_Wedge,CONVERT(Time_Tx,SQL_VARCHAR) AS Time_Tx,Doserate,Block,BlockSlot,SID FROM Fld_Hst WHERE CONVERT(Edit_Date,SQL_VARCHAR) >='{0}'{1} ", pWhereDate.ToString("yyyy-MM-dd"), lAddFilter)
                Case "patient"
                    ' Patient rows qualify on either the edit or the create date, so a record
                    ' created after the cut-off is picked up even if its edit date is older. The
                    ' parentheses group the OR, so the appended patient filter applies to both
                    ' conditions.
                    lResult = String.Format("SELECT Pat_ID1,PAT_Set_ID,Version,IF(CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID,IF(CONVERT(Birth_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Birth_Date,SQL_VARCHAR)) AS Birth_Date,IF(CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Note_ID,Salutation,SS_Number,Last_Name,First_Name,MIddle_Name,Suffix,Alias_Name,Stmt_Cycle,Use_Alternate_Stmt,Clin_Status,Status,Inactive,Restricted,Reserved FROM Patient WHERE (CONVERT(Edit_Date,SQL_VARCHAR) >='{0}' OR CONVERT(Create_Date,SQL_VARCHAR) >='{0}') {1} ", pWhereDate.ToString("yyyy-MM-dd"), lAddFilter)
                Case "ident"
                    ' Start_Date and End_Date get the same zero-date replacement as the audit
                    ' dates, and the patient filter applies through Pat_Id1.
                    lResult = String.Format("SELECT IDENT_ID,IDENT_Set_ID,Version,IF(CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID,IF(CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,IF (CONVERT(Start_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Start_Date,SQL_VARCHAR)) AS Start_Date,IF (CONVERT(End_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(End_Date,SQL_VARCHAR)) AS End_Date,Status,Pat_Id1,Inst_ID,IDA,IDB,IDB_Inst_ID,IDC,IDC_Inst_Id,IDD,IDD_Inst_Id,IDE,IDE_Inst_Id,IDF,IDF_Inst_Id,Reserved FROM IDENT WHERE CONVERT(Edit_Date,SQL_VARCHAR) >='{0}' {1} ", pWhereDate.ToString("yyyy-MM-dd"), lAddFilter)
                Case "machine"
                    ' The machine and staff format strings have no {1} placeholder, so the patient
                    ' filter is never appended and every row edited since the cut-off is returned.
                    lResult = String.Format("SELECT CRC,MAC_ID,MAC_Set_ID,Version,Record_Type,Source_Name,Source_Model,Source_Version,Target_ID,Description,Reference_Set_ID,IF (CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Status,Reserved,Characterization FROM Machine WHERE CONVERT(Edit_Date,SQL_VARCHAR) >='{0}' ", pWhereDate.ToString("yyyy-MM-dd"))
                Case "staff"
                    lResult = String.Format("SELECT STF_Set_ID,Version,Staff_ID,PNP_ID,Initials,User_Name,Code,IF (CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID,IF (CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Status,Note_ID,Sch_Duration,Clinic_ID,Overrides,SS_Number,License,Upin,Bill_Credentials,Other_Credentials,NonPhysician,Acc_Assign,Last_Name,First_Name,Mdl_Initial,Suffix,Adr1,Adr2,City,State,Postal,Country,Work_Phone,Work_Phone_Ex,Fax,Pager,Pager_Ex,CellPhone,EMail,Home_Phone,Home_Phone_Ex,Schedule,Sch_ID1,Sch_ID2,Sch_ID3,Sch_ID4,Sch_ID5,Reserved FROM Staff WHERE CONVERT(Edit_Date,SQL_VARCHAR) >='{0}' ", pWhereDate.ToString("yyyy-MM-dd"))
                Case "site"
                    lResult = String.Format("SELECT CRC,SIT_ID,SIT_SET_ID,Version,Pat_ID1,Course_ID,Site_ID,IF (CONVERT(Create_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Create_Date,SQL_VARCHAR)) AS Create_Date,CONVERT(Create_Time,SQL_VARCHAR) AS Create_Time,Create_ID,IF (CONVERT(Edit_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Edit_Date,SQL_VARCHAR)) AS Edit_Date,CONVERT(Edit_Time,SQL_VARCHAR) AS Edit_Time,Edit_ID,Cosigner_PNP_ID,Status,Note_ID,PCP_Set_ID,IF (CONVERT(Eff_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Eff_Date,SQL_VARCHAR)) AS Eff_Date,IF (CONVERT(Eff_Time,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Eff_Time,SQL_VARCHAR)) AS Eff_Time,Site_Name,Setup_Note_ID,Technique,Modality,Energy,Target,Rx_Depth,Target_Units,Dose_Tx,Dose_Ttl,Dose_Ttl_Cum,Fractions,Frac_Pattern,Notes,Tentative_Fx,IF (CONVERT(Arc_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Arc_Date,SQL_VARCHAR)) AS Arc_Date,IF (CONVERT(Start_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Start_Date,SQL_VARCHAR)) AS Start_Date,IF (CONVERT(Last_Date,SQL_VARCHAR)='0000-00-00','1900-01-01',CONVERT(Last_Date,SQL_VARCHAR)) AS Last_Date,Dose_Act,Frac_Act,Chg_ID,Sequence,Reference_SIT_Set_ID,Reference_Fraction,Reference_Fx_Offset,PCI_ID1,Dose1,AmendedDose1,FxThresholdFxDose1 FROM Site WHERE CONVERT(Edit_Date,SQL_VARCHAR) >='{0}' {1} ", pWhereDate.ToString("yyyy-MM-dd"), lAddFilter)
                Case "txfield"
                    ' The doubled quotes inside the VB literal emit Version and Type as
                    ' double-quoted identifiers in the SQL, and Notes is cast to character data.
                    lResult = String.Format("SELECT FLD_ID,FLD_SET_ID,""Version"",Pat_ID1,Course_ID,Site_ID,CONVERT(Create_Date,SQL_TIMESTAMP) AS Create_Date,Create_Time,Create_ID,CONVERT(Edit_Date,SQL_TIMESTAMP) AS Edit_Date,Edit_Time,Edit_ID,Cosigner_PNP_ID,TxFromDHS_ID,Status,Note_ID,SIT_Set_ID,Field_ID,Field_Name,Sim_Fld_ID,SIM_SET_ID,Machine_ID,MachineCharID,Resequence,CONVERT(Start_Date,SQL_VARCHAR) AS Start_Date,CONVERT(Last_Tx_Date,SQL_VARCHAR) AS Last_Tx_Date,Last_Tx_Time,Fractions_Tx,TentativeFx,Cgray,Mu_Cgray,SID,Tol_Tbl_ID,""Type"",Modality,Energy,Mu,Mu_Wedge,Time_Tx,Doserate,Arc_Mu,Block,BlockSlot,Blk_Desc,Sad,Ssd,SDD,Mlc,MLC_Points,Alert,MU_Round,Sequence,CONVERT(Notes,SQL_VARCHAR) AS Notes FROM TxField WHERE CONVERT(Edit_Date,SQL_TIMESTAMP) >='{0}' {1} ", pWhereDate.ToString("yyyy-MM-dd"), lAddFilter)
                Case Else
                    ' An unmatched name leaves lResult empty. The message tells a blank name apart
                    ' from an unsupported one, and it is only logged, never thrown.
                    Dim lMessage As String = ""
                    If pTableName.Trim = "" Then
                        lMessage = "No table name provided"
                    Else
                        lMessage = String.Format("No handling specified for the table {0}.", pTableName)
                    End If
                    GarnolioLog(lMessage)
            End Select
            ' ShowSQL receives the text even when it is empty, and the same text is then returned.
            ShowSQL(lResult)
            Return lResult
        Catch ex As Exception
            ' Exceptions are rethrown with their original stack, so callers see the failure rather
            ' than an empty query.
            Throw
        End Try
    End Function
#End Region
#Region "ASE Dispence Methods"
    ''' <summary>
    ''' Produces the connection string for the source system described by pSettings. An explicit
    ''' ConnectionString in the settings takes precedence, and only when it is empty is one
    ''' assembled from the individual fields according to RVSystem. An exception is logged and
    ''' becomes an empty string. That is the same value returned for a system with no matching case,
    ''' and GetASEDT stops on either.
    ''' </summary>
    Public ReadOnly Property RVConnectionString(pSettings As clsSettings) As String
        Get
            Dim lResult As String = ""
            With pSettings
                Try
                    lResult = .ConnectionString
                    If lResult = "" Then
                        Dim lDSN As String = ""
                        Dim lServer As String = ""
                        Dim lOwner As String = ""
                        Dim lUser As String = ""
                        Dim lPassword As String = ""
                        Dim lDriver As String = ""
                        Dim lPort As String = ""
                        Dim lTimeOut As String = ""
                        Dim lIntegrated As String = ""
                        Dim lDatabaseName As String = ""


                        ' All fields are read up front, whether or not the selected system uses
                        ' them.
                        lDSN = .DSN
                        lDriver = .Driver
                        lServer = .ServerName
                        lOwner = .Owner
                        lUser = .UserName
                        lPassword = .Password
                        lPort = .Port
                        lTimeOut = .Timeout
                        lIntegrated = .Integrated
                        lDatabaseName = .RVDatabaseName

                        ' RVSystem picks the string format. The avConnect and avConnect64 branches
                        ' produce identical text, one by concatenation and one by String.Format.
                        ' Any enum value without a case leaves the result empty.
                        Select Case .RVSystem
                            Case clsDataAccess.enumDatabaseRef.avConnect
                                lResult = "DSN=" & lDSN & ";Driver=" & lDriver & ";DBQ=" & lDatabaseName & ";UID=" & lUser & ";PWD=" & lPassword & ";ServerName=" & lServer
                            Case clsDataAccess.enumDatabaseRef.avConnect64
                                lResult = String.Format("DSN={0};Driver={1};DBQ={2};UID={3};PWD={4};ServerName={5}", lDSN, lDriver, lDatabaseName, lUser, lPassword, lServer)
                            ' All three Sybase variants share one format choice. UseASEConnection
                            ' should agree with the branch GetASEDT takes, because the Data
                            ' Source/Port form goes to AseConnection and the driver form goes to
                            ' ADODB.
                            Case clsDataAccess.enumDatabaseRef.Sybase, clsDataAccess.enumDatabaseRef.SybaseRV83, clsDataAccess.enumDatabaseRef.Sybase16
                                If .UseASEConnection Then
                                    lResult = String.Format("Data Source={0};Port={1};Database={2}; User ID={3};Password={4};", lServer, lPort, lDatabaseName, lUser, lPassword)
                                Else
                                    ' Server and port are joined with a comma in NetworkAddress.
                                    ' For example, ServerName dbhost and Port 5000 give
                                    ' NetworkAddress=dbhost,5000.
                                    lResult = String.Format("Driver={0};DB={1};UID={2};PWD={3};NetworkAddress={4},{5}", lDriver, lDatabaseName, lUser, lPassword, lServer, lPort)
                                End If
                            Case clsDataAccess.enumDatabaseRef.SQLServer
                                ' This form uses only the server and credentials; no database
                                ' name, port or timeout from the settings is included.
                                lResult = "Provider=MSDASQL.1;Driver={SQL Server};server=" & lServer & ";uid=" & lUser & ";pwd=" & lPassword
                            Case clsDataAccess.enumDatabaseRef.MSSQL
                                ' Timeout and Integrated are inserted as text without checks. User
                                ' Id and Password are always blank in this form, so authentication
                                ' depends on the Integrated Security value.
                                lResult = "Data Source=" & lServer & ";Initial Catalog='" & lDatabaseName & "';Connect Timeout=" & lTimeOut & ";Integrated Security='" & lIntegrated & "';Max Pool Size=100;Persist Security Info='false';Connection Lifetime=0;Pooling='true';Enlist='true';User Id=;Password="

                            Case clsDataAccess.enumDatabaseRef.Oncology
                                ' The Oncology system hands the system value to GetConnStr instead
                                ' of building the string here.
                                lResult = GetConnStr(.RVSystem)
                        End Select
                    End If
                Catch ex As Exception
                    LogError(ex, "GARNOLIO", "RVConnStr", "")
                    Return ""
                End Try
            End With

            Return lResult

        End Get
    End Property


    ''' <summary>
    ''' Runs pSQL against the source system and returns the rows as a new DataTable, or Nothing when
    ''' the connection string cannot be built or any step fails. UseASEConnection chooses between
    ''' the Sybase ASE ADO.NET client and an ADODB recordset copied through an OleDbDataAdapter, and
    ''' both apply the settings' CommandTimeout. Errors are logged rather than thrown, so callers
    ''' must check for Nothing.
    ''' </summary>
    Public Function GetASEDT(pSQL As String, pSettings As clsSettings) As DataTable
        Dim lConn As AseConnection = Nothing
        Dim lComm As AseCommand = Nothing
        Dim lAdapt As AseDataAdapter = Nothing
        Dim lDS As DataSet = Nothing
        Dim lDT As DataTable = Nothing
        Dim lConnStr As String = ""

        If pSettings Is Nothing Then GarnolioLog("The object clsSettings has not been instantiated and the routine cannot continue.")

        With pSettings
            Try
                ' The connection string is resolved first, and an empty result ends the call with
                ' Nothing before any connection object is created.
                lConnStr = RVConnectionString(pSettings)
                If lConnStr = "" Then
                    GarnolioLog("Could not build the connection string")
                    Return Nothing
                End If
                ' On the ASE path the connection is opened, the adapter fills the table straight
                ' from the command, and the connection is closed, in that order.
                If .UseASEConnection Then
                    lConn = New AseConnection(lConnStr)
                    lConn.Open()
                    lComm = New AseCommand(pSQL, lConn)
                    lComm.CommandTimeout = pSettings.CommandTimeout
                    lAdapt = New AseDataAdapter(lComm)
                    lDT = New DataTable
                    lAdapt.Fill(lDT)
                    lConn.Close()
                Else
                    Dim lADOConnection As New ADODB.ConnectionClass
                    Dim lADORs As New ADODB.RecordsetClass
                    Dim lOleDa As New OleDb.OleDbDataAdapter
                    Try
                        lADOConnection.ConnectionString = lConnStr
                        lADOConnection.CommandTimeout = pSettings.CommandTimeout
                        lADOConnection.Open()

                        Dim lCommand As New ADODB.CommandClass
                        lCommand.ActiveConnection = lADOConnection
                        lCommand.CommandType = CommandTypeEnum.adCmdText
                        lCommand.CommandText = pSQL
                        ' In ADODB a Command has its own CommandTimeout, separate from the
                        ' connection's, so the value is assigned again for the query that actually
                        ' runs.
                        lCommand.CommandTimeout = pSettings.CommandTimeout


                        With lADORs
                            ' A client-side, forward-only, read-only cursor is enough because the
                            ' fill reads the recordset once, from start to end.
                            .CursorLocation = CursorLocationEnum.adUseClient
                            .CursorType = CursorTypeEnum.adOpenForwardOnly
                            .LockType = LockTypeEnum.adLockReadOnly
                            .Open(lCommand)
                            lDT = New DataTable
                            ' OleDbDataAdapter.Fill accepts an ADODB Recordset as its source
                            ' object and copies its rows into lDT.
                            lOleDa.Fill(lDT, lADORs)
                        End With
                    Catch ex As Exception
                        ' The rethrow reaches the outer Catch, which logs the error and returns
                        ' Nothing.
                        Throw
                    Finally
                        ' Cleanup closes the recordset before its connection, and a State of 0
                        ' means the object is already closed. Failures here are logged and
                        ' swallowed, so they do not replace an exception already in flight.
                        Try
                            If lADORs IsNot Nothing AndAlso lADORs.State <> 0 Then lADORs.Close()
                            If lADOConnection IsNot Nothing AndAlso lADOConnection.State <> 0 Then lADOConnection.Close()
                        Catch ex As Exception
                            LogError(ex, "GarnoLio", "GetASEDT", "")
                        End Try
                    End Try
                End If

                ' A copy is returned because the Finally block runs after this expression is
                ' evaluated and passes lDT to DestroyDataTable. The caller therefore gets a table
                ' that the cleanup does not touch.
                Return lDT.Copy
            Catch ex As Exception
                ' The log entry records which access path was chosen, to help trace the failure.
                LogError(ex, "GarnoLio", "GetASEDT", "", CStrNull(IIf(.UseASEConnection, "Using ASE Driver", "Using ADO.NET")))
                If lDS IsNot Nothing Then DestroyDataset(lDS)
                If lDT IsNot Nothing Then DestroyDataTable(lDT)
                DestroyASEConnection(lConn)
                DestroyASECommand(lComm)
                DestroyASEAdapter(lAdapt)
                Return Nothing
            Finally
                ' Finally runs on success and on failure alike, and the ASE helpers below check
                ' for Nothing first, so they take no action for objects that were never created.
                DestroyDataset(lDS)
                DestroyDataTable(lDT)
                DestroyASEConnection(lConn)
                DestroyASECommand(lComm)
                DestroyASEAdapter(lAdapt)
            End Try
        End With
    End Function


    ''' <summary>
    ''' Closes the connection only if it is still open. An error while closing is logged and does
    ''' not propagate out of the cleanup.
    ''' </summary>
    Private Sub DestroyASEConnection(pConn As AseConnection)
        Try
            If pConn IsNot Nothing Then
                If pConn.State = ConnectionState.Open Then pConn.Close()
                pConn = Nothing
            End If
        Catch ex As Exception
            LogError(ex, "GarnoLio", "DestroyASEConnection", "")
            'Purposefully left unhandled
        End Try
    End Sub
    ''' <summary>
    ''' Any exception here is logged and not propagated, the same as in the connection helper.
    ''' </summary>
    Private Sub DestroyASECommand(pComm As AseCommand)
        Try
            If pComm IsNot Nothing Then pComm = Nothing
        Catch ex As Exception
            LogError(ex, "GarnoLio", "DestroyASECommand", "")
            'Purposefully left unhandled
        End Try
    End Sub
    ''' <summary>
    ''' Any exception here is logged and not propagated, the same as in the connection helper.
    ''' </summary>
    Private Sub DestroyASEAdapter(pAdapt As AseDataAdapter)
        Try
            If pAdapt IsNot Nothing Then pAdapt = Nothing
        Catch ex As Exception
            LogError(ex, "GarnoLio", "DestroyASEAdapter", "")
            'Purposefully left unhandled
        End Try
    End Sub
#End Region
#Region "GarnoLio INI management"
    ''' <summary>
    ''' Reads the Key from the RV system INI file.  First checks the garnolio-rvdb{n} section, then the garnolio-rvdb section as a fallback for the first system.  Returns the assigned value.
    ''' </summary>
    ''' <param name="pKey">The key to read</param>
    ''' <param name="pRVDB">Optional.  If the data should be read from a specific RV system, this number is added to the section name. eg "garnolio-rvdb2"</param>
    ''' <param name="pDefault">The default value to return.  If omitted, an empty string will be used.</param>
    ''' <returns>String value of the key passed</returns>
    ''' <remarks></remarks>
    Public Function GarnolioReadINI_RVDB(pKey As String, Optional pDefault As String = "", Optional pRVDB As Integer = 0) As String
        ' When pRVDB is 0, pDefault is passed straight to ReadIniValue for the plain section. Any
        ' other value, negative ones included, becomes part of the section name, so -1 reads
        ' garnolio-rvdb-1.
        Try
            Dim lResult As String = pDefault
            If pRVDB = 0 Then
                'If no pRVDB is defined, read the default section.
                lResult = ReadIniValue("garnolio-rvdb", pKey, pDefault)
            Else
                Dim lSection As String = String.Format("garnolio-rvdb{0}", pRVDB)
                lResult = ReadIniValue(lSection, pKey)
                ' Only system 1 falls back to the plain garnolio-rvdb section. Higher numbers
                ' use their own numbered section and then pDefault.
                If lResult = "" AndAlso pRVDB = 1 Then lResult = ReadIniValue("garnolio-rvdb", pKey)
                ' For numbered sections, pDefault is applied only here, once both lookups have
                ' come back empty.
                If lResult = "" Then lResult = pDefault
            End If

            Return lResult
        Catch ex As Exception
            LogError(ex, "GARNOLIO", "GarnolioReadINI_RVDB")
            ' On failure this returns Nothing rather than pDefault. VB string equality treats
            ' Nothing as equal to "", so the callers' empty checks fall through to their own
            ' defaults.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a flag through GarnolioReadINI_RVDB, passing the string form of pDefault ("True" or
    ''' "False") as the fallback. A missing key therefore yields that text, which CBoolNull then
    ''' converts. An exception gives False whatever pDefault was.
    ''' </summary>
    Public Function GarnolioReadINI_RVDB_Setting(pKey As String, Optional pDefault As Boolean = False, Optional pDBID As Integer = 0) As Boolean
        Try
            Dim lResult As Boolean = False
            lResult = CBoolNull(GarnolioReadINI_RVDB(pKey, pDefault.ToString, pDBID))
            Return lResult
        Catch ex As Exception
            LogError(ex, "GARNOLIO", "GarnolioReadINI_RVDB_Setting", , "Returning False")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the value from the garnolio INI file.
    ''' </summary>
    ''' <param name="pKey">String value to find within the garnolio section of the INI</param>
    ''' <param name="pDefault">The default value to return.  If omitted, an empty string will be used.</param>
    ''' <returns>The contents of the specified key</returns>
    ''' <remarks></remarks>
    Public Function GarnolioReadINI(pKey As String, Optional pDefault As String = "") As String
        ' The garnolio section takes priority. When it is empty, GarnolioReadINI_RV is tried
        ' with DBID 0, and pDefault is used last.
        Try
            Dim lResult As String = ReadIniValue("garnolio", pKey)
            If lResult = "" Then lResult = GarnolioReadINI_RV(pKey, pDefault, 0)
            If lResult = "" Then lResult = pDefault
            Return lResult
        Catch ex As Exception
            LogError(ex, "GARNOLIO", "GarnolioReadINI")
            ' An error returns Nothing, which the typed overload's empty check treats like a
            ' missing key.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the key from the Garnolio Section of the INI file.
    ''' </summary>
    ''' <typeparam name="T">The return type for the INI key.</typeparam>
    ''' <param name="pKey">The Identifier for the requested value.</param>
    ''' <param name="pDefault">Optional. The default value to return if the Key value string is empty.</param>
    ''' <returns>T, a variable of the type provided.</returns>
    ''' <remarks></remarks>
    Public Function GarnolioReadINI(Of T)(pKey As String, Optional pDefault As T = Nothing) As T
        ' The empty-string default lets a missing key be detected, so pDefault is returned as is
        ' rather than converted from text. For example, with T Integer and pDefault 30, a missing
        ' key returns 30, while a value of "45" goes to CTNull with 30 as its fallback.
        Dim lValue As String = GarnolioReadINI(pKey, "")
        If lValue = "" Then Return pDefault
        Return CTNull(Of T)(lValue, pDefault)
    End Function
    ''' <summary>
    ''' Returns the Key from the Radiation Visage Data Section of the INI file.
    ''' </summary>
    ''' <typeparam name="T">The return type for the INI key.</typeparam>
    ''' <param name="pKey">The identifier for the requested value.</param>
    ''' <param name="pDefault">Optional. The default value to be returned if the key value string is empty</param>
    ''' <param name="pRVDB">Optional. If the data does not reside in the default system, this number is added to the section name, eg "garnolio-rvdb2"</param>
    ''' <returns>T, a variable of the type provided.</returns>
    ''' <remarks></remarks>
    Public Function GarnolioReadINI_RVDB(Of T)(pKey As String, Optional pDefault As T = Nothing, Optional pRVDB As Integer = 0) As T
        ' Follows the same pattern for the numbered system sections. pRVDB selects the section
        ' exactly as in the string overload, and only a non-empty value is handed to CTNull.
        Dim lValue As String = GarnolioReadINI_RVDB(pKey, "", pRVDB)
        If lValue = "" Then Return pDefault
        Return CTNull(Of T)(lValue, pDefault)
    End Function
    ''' <summary>
    ''' Typed wrapper over the string GarnolioReadINI_RV. An empty value returns pDefault as it
    ''' is.
    ''' </summary>
    Public Function GarnolioReadINI_RV(Of T)(pKey As String, Optional pDefault As T = Nothing, Optional pDBID As Integer = 0) As T
        ' pDBID is forwarded to the string overload, and the "" default is what lets an absent key
        ' skip CTNull.
        Dim lValue As String = GarnolioReadINI_RV(pKey, "", pDBID)
        If lValue = "" Then Return pDefault
        Return CTNull(Of T)(lValue, pDefault)
    End Function


#End Region
End Module
