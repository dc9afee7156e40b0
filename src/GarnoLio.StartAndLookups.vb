' Starts the program, loads the per-database bridge settings, and supplies lookups that translate
' patient and staff keys between the RV database and the Oncochart database. PreLaunch and
' LaunchApplication run first and end the process on any failed check. LoadBridgeSettings then
' fills m_lstSettings. The Settings property must point at a clsSettings before the date and ID
' routines run, because they read RVSystem, RVID, TimeZoneAdj and the ID fields from it. Capture
' dates live in tblTX_CaptureDate, one row per lngRVID, with the column named after an enum
' member, and every RV read goes through GetRVDT, which picks a data access path by RVSystem and
' reruns deadlocked queries.
Imports onco.data
Imports onco.business
Imports onco.presentation

Partial Module GarnoLio

#Region "Shared Variables"
    ''' <summary>
    ''' Seconds GetRVDT waits before rerunning a query that hit a deadlock; the retry log message
    ''' prints it with an s suffix.
    ''' </summary>
    Public Const DEFAULTDEADLOCKWAIT As Double = 20
    ''' <summary>
    ''' Number of reruns GetRVDT allows after the first deadlock, so one query is attempted at most
    ''' four times in all.
    ''' </summary>
    Public Const MAXDEADLOCKRETRY As Integer = 3
    ''' <summary>
    ''' Shared globals object built in PreLaunch and handed to both the data and presentation
    ''' libraries; it is Nothing until PreLaunch runs.
    ''' </summary>
    Public MyGlobals As clsGlobals
    Private m_strStatus As String = ""
    ''' <summary>
    ''' Holds SleepTimeInMilliseconds of the last settings entry loaded, since LoadBridgeSettings
    ''' overwrites it on every iteration.
    ''' </summary>
    Public Timer_Interval As Integer
    ''' <summary>
    ''' One clsSettings per configured RV database, replaced by a new list on each
    ''' LoadBridgeSettings call.
    ''' </summary>
    Public m_lstSettings As List(Of clsSettings)
    Public Property GarnolioStatus() As String
        Get
            Return m_strStatus
        End Get
        Set(ByVal value As String)
            m_strStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Current database settings read by the date, key and staff lookups below; they dereference it
    ''' directly, so it must be assigned before any of them is called.
    ''' </summary>
    Public Property Settings() As clsSettings
        Get
            Return GarnoLio.m_CurrentSettings
        End Get
        Set(ByVal value As clsSettings)
            GarnoLio.m_CurrentSettings = value
        End Set
    End Property
    Public ReadOnly Property AllSettings() As List(Of clsSettings)
        Get
            Return m_lstSettings
        End Get
    End Property
    Public m_intCurrentRVID As Integer
    Public m_CurrentSettings As clsSettings
    Public m_blnStart As Boolean = True
#End Region

#Region "Starting off the program (Launching, loading Settings...)"

    ''' <summary>
    ''' Runs the start-up checks in order and stops the whole process through End at the first one
    ''' that fails, loading the INI paths ahead of the instance-count, same-directory and
    ''' same-database conflict checks. It then builds MyGlobals bound to MDIMain, shares that one
    ''' object with both libraries, hooks up the global events and reads the user INI values.
    ''' </summary>
    Public Sub PreLaunch()

        If Not clsSharedMethod.LoadINIPaths Then End

        If clsSharedMethod.InstanceCount > 1 Then End
        If clsSharedMethod.SameDirectoryInstanceConflict Then End
        If clsSharedMethod.SameDBInstanceConflict Then End

        'to set the database writing the SQL directly to the error log
        clsDataAccess.WriteSQLToApp = True

        ' MyGlobals has to be created before the lines that hand it to DllDeclarations, or the
        ' libraries would receive Nothing.
        MyGlobals = New clsGlobals(clsGlobals.eProgram.GARNOLIO)
        With MyGlobals
            .Parent = MDIMain
            .MDI_Client = MDIMain.MDIClient
        End With
        onco.data.DllDeclarations.MyGlobals = MyGlobals
        onco.presentation.DllDeclarations.MyGlobals = MyGlobals
        MDIMain.oGlobalEvents = clsGlobalEvents.GetGlobalEvents

        modLaunchApp.InitAppUserIniValues()
    End Sub

    ''' <summary>
    ''' Ends the process when login fails; nothing after this call runs in that case.
    ''' </summary>
    Public Sub LaunchApplication()
        If Not modLaunchApp.ExecuteLogin(False, True) Then End
    End Sub

    ''' <summary>
    ''' Builds one clsSettings per index from 1 to the count read under the rvdbs key; a missing or
    ''' non-numeric count becomes 0 through CIntNull and leaves the list empty. For entries whose
    ''' RVSystem is enumDatabaseRef.PrognoCIS and whose connection string still holds the driver
    ''' clause, the clause is removed in memory and the shortened string is written back to the INI.
    ''' </summary>
    Public Sub LoadBridgeSettings()
        m_lstSettings = New List(Of clsSettings)

        Dim intCount As Integer = clsSharedMethod.CIntNull(GarnolioReadINI("rvdbs", "1"), 0)
        For i As Integer = 1 To intCount
            Dim oSet As New clsSettings(i)
            With oSet
                Timer_Interval = .SleepTimeInMilliseconds
                If .RVSystem = clsDataAccess.enumDatabaseRef.PrognoCIS AndAlso .ConnectionString.Contains("Driver={SQL Server};") Then
                    Dim strINIKey As String = "garnolio-rvdb" & i
                    ' The first database may be stored under the unnumbered key "garnolio-rvdb".
                    ' If "garnolio-rvdb1" does not hold this connection string, the unnumbered
                    ' key is the one rewritten.
                    If i = 1 AndAlso clsSharedMethod.ReadIniValue(strINIKey, "string", "", "") <> .ConnectionString Then
                        strINIKey = "garnolio-rvdb"
                    End If
                    ' Removing the clause before writing means a later run finds no driver clause
                    ' and skips this block for that entry.
                    .ConnectionString = .ConnectionString.Replace("Driver={SQL Server};", "")
                    clsSharedMethod.WriteIniValue(strINIKey, "string", .ConnectionString, "")
                End If
            End With
            ' Entries are added in index order, so AllSettings(0) holds database 1.
            m_lstSettings.Add(oSet)
        Next
    End Sub

#End Region

#Region "Dated functions (Capturing, Conversion of date)"
    ''' <summary>
    ''' Reads the last capture time for one date kind from the tblTX_CaptureDate row of
    ''' Settings.RVID. The column comes from GetImpacDateColumn on enumDatabaseRef.IMPAC systems and
    ''' from CapturedDateField elsewhere. A missing row or null value becomes 1/1/1900 before the
    ''' time-zone shift.
    ''' </summary>
    Public Function GetPreviousCaptureDate(pFld As clsSettings.eCapturedDates, Optional p_blnUsingOCTables As Boolean = False) As Date
        Dim dteLastCapture As Date = #1/1/1900#
        Dim strFld As String
        If Settings.RVSystem = clsDataAccess.enumDatabaseRef.IMPAC Then
            strFld = GetImpacDateColumn(pFld)
        Else
            strFld = CapturedDateField(pFld)
        End If

        If strFld = "" Then
            Return clsSharedMethod.CDateNull("", #1/1/1900#)
        End If

        dteLastCapture = clsSharedMethod.CDateNull(clsDataAccess.GetFieldValue(strFld, clsDataAccess.enumDatabaseRef.Oncochart, _
                                           "SELECT * " & _
                                           "FROM tblTX_CaptureDate " & _
                                           "WHERE lngRVID = " & Settings.RVID), #1/1/1900#)
        ' The clamp runs after the shift, so whatever the offset does, the returned date is never
        ' earlier than NULLDATE.
        dteLastCapture = AdjustTimeZone(dteLastCapture)
        If dteLastCapture < clsSharedMethod.NULLDATE Then dteLastCapture = clsSharedMethod.NULLDATE
        clsSharedMethod.GarnolioLog_Format("GetPreviousCaptureDate: {0} = {1}", strFld, dteLastCapture)
        Return dteLastCapture
    End Function

    ''' <summary>
    ''' Prefers the dteImpac_ column for a date kind when tblTx_CaptureDate has it and otherwise
    ''' falls back to the plain dte column, so a database without the extra columns still works.
    ''' </summary>
    Public Function GetImpacDateColumn(peType As clsSettings.eCapturedDates) As String
        Dim strDte As String = CapturedDateField(peType)
        Dim dteImpacDate As String = CapturedDateField(peType, True)

        If clsDataAccess.DoesFldExist(clsDataAccess.enumDatabaseRef.Oncochart, "tblTx_CaptureDate", dteImpacDate) Then
            Return dteImpacDate
        End If
        Return strDte
    End Function

    ''' <summary>
    ''' Adds Settings.TimeZoneAdj hours; for example a value of -5 turns 10:00 into 05:00, and 0
    ''' returns the input unchanged.
    ''' </summary>
    Public Function AdjustTimeZone(pDte As Date) As Date
        Dim dteNew As Date = pDte
        If Settings.TimeZoneAdj <> 0 Then dteNew = DateAdd(DateInterval.Hour, CDbl(Settings.TimeZoneAdj), pDte)
        Return dteNew
    End Function

    ''' <summary>
    ''' Writes one capture-date column for pintRVID, choosing the column the same way as
    ''' GetPreviousCaptureDate from the current Settings. A date at or before NULLDATE is replaced
    ''' by server time minus 15 minutes. The written value is not passed through AdjustTimeZone.
    ''' </summary>
    Public Sub UpdateDate(pFld As clsSettings.eCapturedDates, pintRVID As Integer, Optional dteDate As Date = #1/1/1900#)
        Dim strFld As String
        If Settings.RVSystem = clsDataAccess.enumDatabaseRef.IMPAC Then
            strFld = GetImpacDateColumn(pFld)
        Else
            strFld = CapturedDateField(pFld)
        End If
        clsSharedMethod.GarnolioLog(String.Format("strFld={0}", strFld), "", "")
        If dteDate <= clsSharedMethod.NULLDATE Then
            dteDate = clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.Server).AddMinutes(-15)
        End If
        clsSharedMethod.GarnolioLog(String.Format("dteDate={0}", dteDate), "", "")
        ' The invariant yyyy-MM-ddTHH:mm:ss form keeps the literal independent of the machine
        ' culture.
        Dim strSQL As String = String.Format("UPDATE tblTX_CaptureDate SET {0}='{1}' WHERE lngRVID = {2}", strFld, dteDate.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture), pintRVID)
        clsSharedMethod.GarnolioLog(strSQL, "", "")

        clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.Oncochart, strSQL, clsDataAccess.SQLExecutionType.NonQuery, -1, True, False)
    End Sub

    ''' <summary>
    ''' Builds a tblTX_CaptureDate column name from the enum member name: a member named X gives
    ''' dteX, or dteImpac_X when pblnImpac is set. Renaming an enum member therefore changes the
    ''' column that is read and written.
    ''' </summary>
    Private Function CapturedDateField(ByVal pDateType As clsSettings.eCapturedDates, Optional pblnImpac As Boolean = False) As String
        Dim strBase As String = pDateType.ToString
        Dim strStart As String
        If pblnImpac Then
            strStart = "dteImpac_"
        Else
            strStart = "dte"
        End If
        Return strStart & strBase
    End Function
#End Region

#Region "Converters (Convert OC and RV keys, mapping id, SSN...)"

#Region "GET and VERIFY patient in ONCOCHART"

    ''' <summary>
    ''' Looks for a tblPatient row whose Settings.OncochartIDField column equals the trimmed mapping
    ''' id, with single quotes doubled so the id stays inside its literal. GetEOF reports that no
    ''' rows were found, so its result is negated. Errors are logged with their stack trace and
    ''' rethrown.
    ''' </summary>
    Public Function IsPatientInOC(pMappingID As String) As Boolean
        Try


            Dim strFld As String = Settings.OncochartIDField
            Dim strSQL As String = String.Format("SELECT * FROM tblPatient WHERE {0}='{1}'", _
                                                 strFld,
                                                 Replace(pMappingID.TrimStart.TrimEnd, "'", "''"))
            Return Not clsSharedMethod.CBoolNull(clsDataAccess.GetEOF(clsDataAccess.enumDatabaseRef.Oncochart, strSQL), False)
        Catch ex As Exception
            clsSharedMethod.GarnolioLog(ex.Message & vbCrLf & ex.StackTrace.ToString, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Determines whether or not the inputed SerNum is in the oncochart.  
    ''' </summary>
    ''' <param name="pSer">The RVSer of the patient.</param>
    ''' <param name="pRVFamily">Whether or not the patient is under impac or varis</param>
    ''' <returns></returns>
    ''' <remarks>We are not add the patient to this function.  If the patient does not exists the function will log it and return false.</remarks>
    Public Function IsPatientInOC_BySer(pSer As String, pRVFamily As clsSettings.eRVFamily, pRVIDField As String, Optional p_test As Boolean = False) As Boolean
        Dim strKey As String
        Dim blnSer As Boolean

        Try
            ' A ser that is not numeric becomes 0 through CLngNull before the mapping lookup.
            strKey = GetMappingIDFromSer(clsSharedMethod.CLngNull(pSer, 0), pRVFamily, pRVIDField, p_test)
            ' An empty key means the RV row or its value was not found, so the patient is reported
            ' absent without querying Oncochart.
            If strKey = "" Then
                clsSharedMethod.GarnolioLog(String.Format("Could not find the ID Value for the patient with the RV Key of {0}", pSer), "", "")
                Return False
            End If

            blnSer = IsPatientInOC(strKey)

            Return blnSer


        Catch ex As Exception
            clsSharedMethod.GarnolioLog(ex.Message & vbCrLf & ex.StackTrace.ToString, "", "")
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the patient's mapping id from the RV database given its ser. pstrRVIDField is either a
    ''' Patient column or a Table|Column pair; ImpacFamily rows are matched on Pat_ID1, and all
    ''' other families on PatientSer. A null or missing value comes back as an empty string, and any
    ''' result is trimmed.
    ''' </summary>
    Public Function GetMappingIDFromSer(ByVal pPatSer As Long, pRVFamily As clsSettings.eRVFamily, pstrRVIDField As String, Optional p_test As Boolean = False) As String
        ' In test mode the ser itself serves as the mapping id.
        If p_test Then
            Return pPatSer.ToString
        End If
        Try
            Dim strRVFld As String = ""
            If pRVFamily = clsSettings.eRVFamily.ImpacFamily Then
                strRVFld = "Pat_ID1"
            ElseIf pRVFamily = clsSettings.eRVFamily.VarisFamily Then
                strRVFld = "PatientSer"
            End If

            ' When the requested field is the family's own ser column, no query is needed:
            ' ImpacFamily with field Pat_ID1 and ser 123 returns 123.
            If pstrRVIDField = strRVFld AndAlso strRVFld <> "" Then
                Return pPatSer.ToString
            End If

            Dim strSQL As String = ""
            Dim strFinalValue As String = ""

            If pRVFamily = clsSettings.eRVFamily.ImpacFamily Then
                If pstrRVIDField.Contains("|") Then
                    Dim arrData() As String = pstrRVIDField.Split("|"c)
                    Dim strIdentEndPortion As String

                    ' IDENT rows are limited to Version=0; with field IDENT|Col and ser 123 the
                    ' query is SELECT Col FROM IDENT WHERE Pat_ID1=123 AND Version=0.
                    If arrData(0) = "IDENT" Then
                        strIdentEndPortion = " AND Version=0"
                    Else
                        strIdentEndPortion = ""
                    End If
                    strSQL = String.Format("SELECT {0} FROM {1} WHERE Pat_ID1={2}{3}", arrData(1), arrData(0), pPatSer, strIdentEndPortion)
                    ' The field is narrowed to its column part so GetFieldValue_RV looks for the
                    ' column that the query actually returns.
                    pstrRVIDField = arrData(1)
                Else
                    strSQL = String.Format("SELECT {0} FROM Patient WHERE Pat_ID1={1}", pstrRVIDField, pPatSer)
                End If
            ElseIf pstrRVIDField.Contains("|") Then
                ' "Table|Column" reads Column from Table by the ser, as GetPatientSerFromMappingID
                ' looks the field up.
                Dim arrData() As String = pstrRVIDField.Split("|"c)
                strSQL = String.Format("SELECT {0} FROM {1} WHERE PatientSer={2}", arrData(1), arrData(0), pPatSer)
                pstrRVIDField = arrData(1)
            Else
                strSQL = String.Format("SELECT {0} FROM Patient WHERE PatientSer={1}", pstrRVIDField, pPatSer)
            End If
            ShowSQL(strSQL)
            strFinalValue = clsSharedMethod.CStrNull(GetFieldValue_RV(pstrRVIDField, strSQL, Settings), "").Trim
            Return strFinalValue
        Catch ex As Exception
            clsSharedMethod.GarnolioLog(ex.Message & vbCrLf & ex.StackTrace.ToString, "", "")
            Throw
        End Try


    End Function

    ''' <summary>
    ''' This function converts the mapping id to the ser number by using the database (rather than the integration engine).
    ''' </summary>
    ''' <param name="pMappingID">Represents the primary mapping id for the patient</param>
    ''' <param name="pBackupMappingID">Represents the backup mapping id for the patient</param>
    ''' <param name="pSet">The database settings to handle the rv system.</param>
    ''' <param name="pUseBackup">Whether or not we are using the backup.</param>
    ''' <returns></returns>
    Public Function GetPatientSerFromMappingID(pMappingID As String, pBackupMappingID As String, pSet As clsSettings, Optional pUseBackup As Boolean = False) As Integer
        Try
            Dim strSQL As String = ""
            Dim intSer As Integer = 0

            Dim strField As String = ""

            ' The field name comes from the ID_FLD_RV or ID_FLD_RV_BackUp key of the RV INI,
            ' depending on whether this is the backup pass.
            If pUseBackup Then
                strField = clsSharedMethod.CStrNull(GarnolioReadINI_RV("ID_FLD_RV_BackUp", "PatientId2", 0), "")
            Else
                strField = clsSharedMethod.CStrNull(GarnolioReadINI_RV("ID_FLD_RV", "PatientId", 0), "")
            End If

            ' The Table|Column form upper-cases both sides, so its match ignores case; the
            ' plain-column form below compares the stored value as is.
            If strField.Contains("|") Then
                Dim arrData() As String = strField.Split("|"c)
                strSQL = String.Format("SELECT PatientSer FROM {0} WHERE UPPER({1})='{2}' ", arrData(0), arrData(1), Replace(pMappingID.ToUpper, "'", "''"))
                clsSharedMethod.GarnolioLog(strSQL, "", "")
                intSer = clsSharedMethod.CIntNull(GetFieldValue_RV("PatientSer", strSQL, pSet), 0)
            ElseIf strField = "PatientSer" Then
                intSer = clsSharedMethod.CIntNull(pMappingID, 0)
            Else
                strSQL = String.Format("SELECT PatientSer FROM Patient WHERE {0}='{1}' ", strField, Replace(pMappingID, "'", "''"))
                clsSharedMethod.GarnolioLog(strSQL, "", "")
                intSer = clsSharedMethod.CIntNull(GetFieldValue_RV("PatientSer", strSQL, pSet), 0)
            End If

            ' Only the primary pass falls back: the recursive call sets pUseBackup, so it cannot
            ' recurse again, and the swapped pMappingID argument is not looked up there. Example:
            ' the primary id finds nothing, the backup id finds ser 57, and 57 is returned.
            If intSer = 0 And pUseBackup = False Then
                clsSharedMethod.GarnolioLog("No ser found using the primary mapping id. Using backup mapping id", "", "")
                intSer = GetPatientSerFromMappingID(pBackupMappingID, pMappingID, pSet, True)
                If intSer = 0 Then
                    clsSharedMethod.GarnolioLog("The patient could not be found using either the primary mapping id or the backup mapping id. This patient will not be processed.", "", "")
                    Return 0
                End If
            End If

            Return intSer
        Catch ex As Exception
            LogError(ex, "GarnoLio", "GetPatientSerFromMappingID", "", "")
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Finds lngPatientID in tblPatient for a mapping id, using the column names given or, when
    ''' blank, those read from the ID_FLD_OC and ID_FLD_OC_Backup INI keys. With a backup column,
    ''' one batch tries the primary column and, only when that yields NULL, the backup column, both
    ''' with the same mapping id. TOP 1 keeps a single row when several match.
    ''' </summary>
    Public Function GetPatientIDFromMappingID(pMappingID As String, Optional pFLD_OC_ID As String = "", Optional pFLD_OC_ID_BU As String = "") As Integer
        Try

            If pFLD_OC_ID.Trim = "" Then pFLD_OC_ID = clsSharedMethod.CStrNull(GarnolioReadINI_RV("ID_FLD_OC", "strPrimaryID", 0), "")
            If pFLD_OC_ID_BU.Trim = "" Then pFLD_OC_ID_BU = clsSharedMethod.CStrNull(GarnolioReadINI_RV("ID_FLD_OC_Backup", "strSecondaryID", 0), "")
            Dim strSQL As String = ""
            Dim intID As Integer = Nothing
            Dim strMappingID As String = Replace(pMappingID, "'", "''")

            If pFLD_OC_ID_BU = "" Then
                strSQL = String.Format("SELECT lngPatientID FROM tblPatient WHERE {0}='{1}' ", pFLD_OC_ID, strMappingID)
            Else
                strSQL = BuildSQL({"DECLARE @PatientID int",
                                  String.Format("SET @PatientID = (SELECT TOP 1 lngPatientID FROM tblPatient WHERE {0}='{1}') ", pFLD_OC_ID, strMappingID),
                                  "IF @PatientID IS NULL ",
                                  String.Format("SET @PatientID = (SELECT TOP 1 lngPatientID FROM tblPatient WHERE {0}='{1}') ", pFLD_OC_ID_BU, strMappingID),
                                  "SELECT @PatientID lngPatientID"
                                 })

            End If

            ShowSQL(strSQL)

            ' When neither column matches, the batch still returns one row whose lngPatientID is
            ' NULL, which GetFieldValue(Of Integer) then converts.
            intID = clsDataAccess.GetFieldValue(Of Integer)("lngPatientID", clsDataAccess.enumDatabaseRef.Oncochart, strSQL)

            Return intID

        Catch ex As Exception
            LogError(ex, "GarnoLio", "GetPatientIDFromMappingID", "", "")
        End Try
    End Function

#End Region

#Region "GET RVDT, FIELDVALUE RV"
    ''' <summary>
    ''' Runs pSQL through GetRVDT with a timeout of 120 and returns the named column of the first
    ''' row. It returns Nothing when the table is Nothing, empty or lacks the column; the Nothing
    ''' and missing-column cases are logged, an empty table is not. Errors are logged and rethrown.
    ''' </summary>
    Public Function GetFieldValue_RV(pFieldName As String, pSQL As String, pSettings As clsSettings, Optional pblnIgnoreImpacOCTables As Boolean = False) As Object
        Try
            Dim oValue As Object = Nothing

            Using dt As DataTable = GetRVDT(pSQL, pSettings, 0, 120, pblnIgnoreImpacOCTables)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then

                        If dt.Columns.Contains(pFieldName) Then
                            oValue = dt.Rows(0).Item(pFieldName)
                        Else
                            clsSharedMethod.GarnolioLog(String.Format("The column {0} is not in the list of columns for the datatable object.", pFieldName), "", "")
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    clsSharedMethod.GarnolioLog("There is no output for the table.", "", "")
                End If
            End Using

            Return oValue
        Catch ex As Exception
            clsSharedMethod.GarnolioLog(ex.Message & vbCrLf & ex.StackTrace.ToString, "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Typed form that converts the object result through CTNull with Nothing as the fallback
    ''' value.
    ''' </summary>
    Public Function GetFieldValue_RV(Of T)(pFieldName As String, pSQL As String, pSettings As clsSettings, Optional pblnIgnoreImpacOCTables As Boolean = False) As T
        Return clsSharedMethod.CTNull(Of T)(GetFieldValue_RV(pFieldName, pSQL, pSettings, pblnIgnoreImpacOCTables), Nothing)
    End Function
#End Region

#Region "OBSOLETE"
    ''' <summary>
    ''' Tests for tblUser_RVLink in the sys.objects catalog of the Oncochart database; any error
    ''' counts as the table being absent.
    ''' </summary>
    Public Function HasUser_RVLinkTable() As Boolean
        Try

            Dim strSQL As String = "SELECT * FROM sys.objects WHERE name='tblUser_RVLink'"
            Return Not clsDataAccess.GetEOF(clsDataAccess.enumDatabaseRef.Oncochart, strSQL)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the lngUserId linked to an RV staff key and family through tblUser_RvLink, limited
    ''' to users flagged as physicians. It returns 0 when the link table is absent, nothing matches
    ''' or an error occurs.
    ''' </summary>
    Public Function GetStaffKey_UserStaffLink(plngKey As Long, pRVFamily As Integer, Optional pCurrentOCPhysicianID As Long = 0) As Integer
        Try

            If Not HasUser_RVLinkTable() Then Return 0

            Dim strSQL As String = String.Format("SELECT u.lngUserId " & vbCrLf & _
                                                 "FROM   tblUser u " & vbCrLf & _
                                                 "JOIN   tblUser_RvLink r ON r.lngUserId=u.lngUserID " & vbCrLf & _
                                                 "WHERE  lngRVId={0} " & vbCrLf & _
                                                 "AND    lngRVFamily={1} " & vbCrLf & _
                                                 "AND    u.blnPhysician=1",
                                                 plngKey, pRVFamily)

            ShowSQL(strSQL)
            Dim intId As Integer = clsSharedMethod.CIntNull(clsDataAccess.GetFieldValue("lngUserId", clsDataAccess.enumDatabaseRef.Oncochart, strSQL), 0)
            Return intId

        Catch ex As Exception
            LogError(ex, "GarnoLio", "GetStaffKey_UserStaffLink", "", "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Gets the Physician id of the physician in the Doctor table that matches with the 
    ''' physician in the User table.
    ''' </summary>
    ''' <param name="pintStaffSer">The ser number of the current doctor.</param>
    ''' <param name="pSettings">The setting values of the current server.</param>
    ''' <returns></returns>
    ''' <remarks>Originally this was used to obtain a key for a user with the mnemonic "Unknown".</remarks>
    Public Function GetOCStaffKeyUsingName_Varis(pintStaffSer As Integer, pSettings As clsSettings) As Integer
        Try

            Dim strSQL As String
            Dim strFirst As String
            Dim strLast As String
            ' Reads the doctor's names by ResourceSer, then matches tblUser on exact first and
            ' last name. ORDER BY blnPhysician DESC makes a physician win over a non-physician
            ' with the same name. Both names must be non-empty for the second query to run.
            strSQL = "SELECT LastName, FirstName FROM Doctor WHERE ResourceSer = " & pintStaffSer
            Using dt As DataTable = GetRVDT(strSQL, pSettings)
                If dt.Rows.Count > 0 Then
                    strFirst = clsSharedMethod.CStrNull(dt.Rows(0).Item("FirstName"), "")
                    strLast = clsSharedMethod.CStrNull(dt.Rows(0).Item("LastName"), "")
                    If strFirst <> "" AndAlso strLast <> "" Then
                        strSQL = String.Format("SELECT TOP 1 lngUserID FROM tblUser WHERE strFirst = '{0}' AND strLast = '{1}' ORDER BY blnPhysician DESC", Replace(strFirst, "'", "''"), Replace(strLast, "'", "''"))
                        Dim intKey As Integer = clsDataAccess.GetFieldValue(Of Integer)("lngUserID", clsDataAccess.enumDatabaseRef.Oncochart, strSQL)

                        Return intKey
                    End If
                End If
            End Using

        Catch ex As Exception
            LogError(ex, "GarnoLio", "GetOCStaffKeyUsingName_Varis", "", "")
        End Try
    End Function

#End Region

#Region "Doctor"
    ''' <summary>
    ''' Attempts to translate an RV staff mnemonic or key into an Oncochart one. If there is
    ''' a user/staff link table for converting then that will be attempted first with the RV 
    ''' staff key alone. If a key is not found with this method then the RV mnemonic or staff
    ''' key (if mnemonic is blank) will be translated using the Oncochart user mnemonic.
    ''' </summary>
    ''' <returns>Oncochart staff key if successful or 0 if no match is found.</returns>
    ''' <param name="pintKey">RV staff key to translate.</param>
    ''' <param name="pstrMnemonic">RV staff mnemonic to translate.</param>
    ''' <param name="pSettings">RV settings to read from.</param>
    ''' <remarks></remarks>
    Public Function GetOCStaffKey(pintKey As Integer, pstrMnemonic As String, pSettings As clsSettings, Optional pCurrentOCPhysicianID As Integer = 0) As Integer
        Try

            Dim intOCKey As Integer = 0                 'Holds the Oncochart staff key
            Dim strLogMsg As String = ""                'Holds the log message
            Dim strMtd As String = ""                   'Holds the search method

            'Check to see if there is a user/staff link table in the Oncochart database. If 
            'there is then we want to look it up in there first. So if this value is found we 
            'do not need to look for a physician with the RV staff mnemonic.
            If GarnolioReadINI_RV_Boolean("UserStaffLink", False, 0) Then

                intOCKey = GetStaffKey_UserStaffLink(pintKey, clsSharedMethod.CIntNull(pSettings.RVFamily, 0), pCurrentOCPhysicianID)
                strMtd = " staff key lookup (user-staff link table)"
            End If
            ' A blank mnemonic is replaced by the key's text, so key 42 with no mnemonic is looked
            ' up as mnemonic 42 and the mnemonic test below passes.
            If pstrMnemonic = "" Then pstrMnemonic = pintKey.ToString

            'Try to look up the Oncochart staff key using the RV staff mnemonic first
            If intOCKey <= 0 And pstrMnemonic.Trim <> "" Then

                intOCKey = GetUserIDWithMnemonic(pstrMnemonic)
                strMtd = " doctor id (as mnemonic value)"
            End If

            'If we found a matching staff key then we will already have a log message and we're done.
            If intOCKey > 0 Then
                strLogMsg = String.Format("Found the OC Staff Key [{0}] using the method {1}. ", intOCKey, strMtd)
                clsSharedMethod.GarnolioLog(strLogMsg, "", "")
            Else
                ' Only eRVFamily.VarisFamily has a further fallback: the caller's current
                ' physician id when positive, else a name match. The not-found messages below are
                ' logged even when this fallback yields a key.
                If pSettings.RVFamily = clsSettings.eRVFamily.VarisFamily Then
                    If pCurrentOCPhysicianID > 0 Then
                        intOCKey = pCurrentOCPhysicianID
                    Else
                        intOCKey = GetOCStaffKeyUsingName_Varis(pintKey, pSettings)
                    End If
                End If
                ' The slots take a connector word and the key; with key 42 and mnemonic 42 the
                ' message reads Could not find the ONCOCHART staff key using either the RV Staff
                ' Key [42] or the Doctor ID [42].
                strLogMsg = "Could not find the ONCOCHART staff key using{0}the RV Staff Key [{1}]"

                If pstrMnemonic.Trim <> "" Then
                    strLogMsg = String.Format("{0} or the Doctor ID [{1}] ", String.Format(strLogMsg, " either ", pintKey), pstrMnemonic)
                Else
                    strLogMsg = String.Format(strLogMsg, " ", pintKey)
                End If

                clsSharedMethod.GarnolioLog(strLogMsg, "", "")

                clsSharedMethod.GarnolioLog("Therefore GARNOLIO will provide the patient's current treating physician id.", "", "")

            End If

            Return intOCKey

        Catch ex As Exception
            LogError(ex, "GarnoLio", "GetOCStaffKey", "", "")
            ' Nothing becomes 0 for the Integer result, the same value used for not found.
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Gets the ONCOCHART USERID linked to this mnemonic.  If it is blank, it will default to the "Unknown" mnemonic.
    ''' </summary>
    ''' <param name="pMnemonic">The mnemonic used to find the doctor that will be assigned to this oncochart.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUserIDWithMnemonic(pMnemonic As String) As Integer

        Try


            ' COALESCE turns a null mnemonic into an empty one and the second condition excludes
            ' it, so a blank argument never matches any user.
            Dim strSQL As String = String.Format("SELECT lngUserID FROM tblUser WHERE COALESCE(strMnemonic,'')='{0}' AND COALESCE(strMnemonic,'') <> '' ", Replace(pMnemonic, "'", "''"))

            ShowSQL(strSQL)

            Dim intID As Integer = clsDataAccess.GetFieldValue(Of Integer)("lngUserID", clsDataAccess.enumDatabaseRef.Oncochart, strSQL)

            Return intID

        Catch ex As Exception
            LogError(ex, "GarnoLio", "GetOCPhysKeyWithMnemonic", "", "")
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns strSSN of the tblPatient row whose ID_FLD_OC column equals the mapping id. It
    ''' returns an empty string when no row or a null value is found, and errors are rethrown.
    ''' </summary>
    Public Function GetPatientSSNByPatientID_OB(pMappingID As String) As String
        Try

            Dim strMappingID As String = clsSharedMethod.CStrNull(GarnolioReadINI_RV("ID_FLD_OC", "strPrimaryID", 0), "")
            Dim strSSN As String = ""
            Dim strSQL As String = String.Format("SELECT strSSN FROM tblPatient WHERE {0} = '{1}'", _
                                                 strMappingID, Replace(pMappingID, "'", "''"))
            Using dt As DataTable = clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.Oncochart, strSQL, -1)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        strSSN = clsSharedMethod.CStrNull(dt.Rows(0).Item("strSSN"), "")
                    End If
                End If
            End Using

            Return strSSN
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Checks to see if there exists a patient with a given ssn
    ''' </summary>
    ''' <param name="pSSN">ssn of the patient to check for.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsOCSSNInUse(pSSN As String) As Boolean
        ' Delegates to clsPatientView.DoesPatientExist, searching by SSN, and returns its answer.
        Try
            If clsPatientView.DoesPatientExist(pSSN, clsPatientView.eDemoQueryWhere.SSN) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Property form of GetPreviousCaptureDate with p_blnUsingOCTables left False, so it reads
    ''' against the current Settings.
    ''' </summary>
    Public ReadOnly Property LastPullDate(pFld As clsSettings.eCapturedDates) As Date
        Get
            Return GetPreviousCaptureDate(pFld)
        End Get
    End Property
#End Region

#Region "DataTable and DataRow Functions"
    ''' <summary>
    ''' Runs a query against the RV database that pSet describes and returns the result table. It
    ''' returns Nothing when RVSystem matches no case or the deadlock reruns run out. Pipe
    ''' characters are removed first, so Table|Column text never reaches the database. Only the
    ''' Oncochart, Meditech and Varis case uses pTimeout; the IMPAC cases use pSet.CommandTimeout
    ''' and PrognoCIS passes -1.
    ''' </summary>
    Public Function GetRVDT(pSQL As String, pSet As clsSettings, Optional pDeadLockRun As Integer = 0, Optional pTimeout As Integer = 120, Optional pblnIgnoreImpacOCTables As Boolean = False) As DataTable
        Dim dt As DataTable = Nothing
        pSQL = pSQL.Replace("|", "")
        Try
            Select Case pSet.RVSystem
                Case clsDataAccess.enumDatabaseRef.Pervasive, clsDataAccess.enumDatabaseRef.NIH, clsDataAccess.enumDatabaseRef.Emdeon
                    dt = GetASEDT(pSQL, pSet)
                Case clsDataAccess.enumDatabaseRef.IMPAC, clsDataAccess.enumDatabaseRef.VARIAN_IMPAC
                    ' With ImpacUsesOCTables set, the query runs on the Oncochart database unless
                    ' the caller asks to ignore that. Otherwise it goes through the connection
                    ' string for pSet.RVID.
                    If pSet.ImpacUsesOCTables AndAlso Not pblnIgnoreImpacOCTables Then
                        dt = clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.Oncochart, pSQL, pSet.CommandTimeout)
                    Else
                        dt = clsDataAccess.GetPervasive_Dt(pSQL, pSet.RVSystem, pSet.CommandTimeout, pSet.ConnectionString, pSet.RVID)
                    End If

                Case clsDataAccess.enumDatabaseRef.Oncochart, clsDataAccess.enumDatabaseRef.Meditech, clsDataAccess.enumDatabaseRef.Varis
                    dt = clsDataAccess.GetDT(pSet.RVSystem, pSQL, pTimeout)

                Case clsDataAccess.enumDatabaseRef.PrognoCIS
                    dt = clsDataAccess.GetDT(pSet.RVSystem, pSQL, -1)
            End Select

            Return dt
        Catch ex As Exception
            ' Only errors whose message contains deadlock are rerun: the counter rises, the log
            ' states the remaining reruns, and the routine waits DEFAULTDEADLOCKWAIT and calls
            ' itself. Trace: failures at counts 0, 1 and 2 log 2, 1 and 0 more times, the last
            ' adding the exit notice. A fourth failure, at count 3, logs and returns Nothing,
            ' while every other error is logged and rethrown.
            If ex.Message.Contains("deadlock") Then
                If pDeadLockRun < MAXDEADLOCKRETRY Then
                    pDeadLockRun += 1
                    clsSharedMethod.GarnolioLog(String.Format("Error occurred GetRVDT:{0} GARNOLIO will wait {1}s and attempt to run the query again {2} more time{3}{4}", ex.Message, DEFAULTDEADLOCKWAIT, MAXDEADLOCKRETRY - pDeadLockRun, clsSharedMethod.CStrNull(IIf(MAXDEADLOCKRETRY - pDeadLockRun = 1, ".", "s."), ""), clsSharedMethod.CStrNull(IIf(MAXDEADLOCKRETRY - pDeadLockRun = 0, " If the routine is not successful it will exit and pick up the data when the database is available on the next cycle.", ""), "")), "", "")
                    clsSharedMethod.Wait(DEFAULTDEADLOCKWAIT)
                    Return GetRVDT(pSQL, pSet, pDeadLockRun, pTimeout, pblnIgnoreImpacOCTables)
                Else
                    clsSharedMethod.GarnolioLog("The routine encountered another deadlock issue and will now exit. Any data missed will be pulled on the next GARNOLIO cycle.", "", "")
                    Return Nothing
                End If
            Else
                clsSharedMethod.GarnolioLog(String.Format("Error occurred GetRVDT:{0}", ex.Message), "", "")
                Throw
            End If

        End Try
    End Function

#End Region

End Module
