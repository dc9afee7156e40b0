' Resolves configuration for one RV system, chosen by the RVID given to the constructor, and keeps
' each value after its first read. Most getters test a Nothing or nullable backing field. They
' read the key through GarnolioReadINI_RV or one of its RVDB, RVImport, Bridge or global siblings,
' store the result, and return that stored copy until ResetCachedSettings clears it. RV feeds
' GetRVSystem to produce RVSystem, which in turn drives RVFamily, the default in RVIDField,
' DoctorTableHasDegreeField and AriaTXLogRadiation_Meterset, so whichever of these is read first
' resolves the system name. A few members, such as the window times, PullPatientFiles,
' FilePullStopTime and FirstImportTimeStart, skip the cache and read on every call.
Imports Sybase.Data.AseClient
Imports onco.business
Imports onco.data
Imports onco.data.clsOncomaint
Imports System.ComponentModel

Public Class clsSettings
    Public Const TNAME_DATABASE As String = "database"
    Public Const TNAME_ROUTINES As String = "routines"
    Public Const TNAME_SETTIGNS As String = "settings"

    ''' <summary>
    ''' Nullable so that Nothing can mean not yet resolved. RVSystem fills it from GetRVSystem, and
    ''' ResetCachedSettings sets it back to Nothing.
    ''' </summary>
    Private m_eRV? As clsDataAccess.enumDatabaseRef
    Private m_intRVID As Integer
    Private m_strRV As String
    Private m_strRVDatabaseName As String
    Private m_strRVSecondDatabaseName As String
    Private m_strConnString As String
    Private m_strDSN As String
    Private m_strDriver As String
    Private m_strServerName As String
    Private m_strOwner As String
    Private m_strUserName As String
    Private m_strPassword As String
    Private m_strPort As String
    Private m_strTimeout As String
    Private m_strIntegrated As String
    ''' <summary>
    ''' Nullable, so a False assigned through the UseASEConnection setter counts as known and is not
    ''' overwritten by a later read.
    ''' </summary>
    Private m_blnUseASEConnection As Boolean?


    Private m_strOCField As String
    Private m_strRVField As String

    Private m_strFilePullFromLoc As String
    Private m_intFilePullEMRNode As Integer
    Private m_dteFilePullStopTime As DateTime

    Private m_strOCFieldBU As String
    Private m_strRVFieldBU As String

    Private m_strRVPrimaryIDField As String
    Private m_strRVSecondaryIDField As String
    Private m_strRVAcctNumField As String

    ''' <summary>
    ''' Like the other Boolean? fields, this uses Nothing for a value not yet read, which a plain
    ''' Boolean could not tell apart from False.
    ''' </summary>
    Private m_blnImportRefPhys As Boolean?
    Private m_blnImportRefPhysWithMnemonic As Boolean?
    Private m_blnImportAttending As Boolean?

    Private m_blnAllowPort As Boolean?
    Private m_blnAllowBlock As Boolean?
    Private m_blnAllowBID As Boolean?
    Private m_blnAllowElectron As Boolean?
    Private m_blnExportEcart As Boolean?
    Private m_blnAllowSBRT As Boolean?
    Private m_blnAllowIsodose As Boolean?
    Private m_blnAllowProton As Boolean?

    Private m_strMosaiqVersion As String

    Private m_blnHDRBrachyTx As Boolean?
    Private m_blnSBRTTxOnly As Boolean?

    Private m_strCaptureAdditionalCPTs As String

    ''' <summary>
    ''' Built once by SendInvalidPatientStatusMessageTo. The same list instance is handed to every
    ''' caller until ResetCachedSettings drops it.
    ''' </summary>
    Private m_lstSendMessagePatientStatus As List(Of Integer)
    Private m_blnWriteDosage As Boolean?
    Private m_blnTrackingDailyDose As Boolean?
    Private m_blnUseClinConTable As Boolean?
    Private m_blnUseDoseSnapshot As Boolean?
    Private m_blnCancelSuppressedSchedules As Boolean?
    Private m_blnForceArea1 As Boolean?
    Private m_strRefPointIDFilter As String
    Private m_blnSuppressSuperDebug As Boolean?
    Private m_blnDoctorHasDegreeField As Boolean?
    Private m_strIgnoreSSNs As String
    Private m_strPatID1List As String
    Private m_blnFieldsByPlanSetupID As Boolean?
    Private m_blnBlankNarrReadyForPhys As Boolean?
    Private m_blnChargesUseOncologistFlag As Boolean?
    Private m_lstChargesAriaActivityCodeFilter As List(Of String)
    Private m_strUserReqCPTs As String
    Private m_blnUseWPNSigner As Boolean?
    Private m_lstNonDeliveredProcedures As List(Of String)
    Private m_intRounding As Integer?
    Private m_blnPullInsurance As Boolean?
    Private m_blnImpacUseJoins As Boolean?
    Private m_blnAllowTxForNonActive As Boolean?
    Private m_strCPQueryNumber_LANTIS As String
    Private m_strFUDateRange As String
    Private m_strGenericFileName As String
    Private m_strFilePullServerName As String
    Private m_strFilePullRootPath As String
    Private m_blnFilePullFollowUp As Boolean?
    Private m_blnFilePullEncounter As Boolean?
    Private m_strEncounterDateRange As String
    Private m_strExplicitPatientSers As String
    Private m_blnPullModality As Boolean?
    Private m_strCharge_ImportPatIDFilter As String
    Private m_strInstIDFilter As String
    Private m_strMOS_IgnoreMachIDs As String
    Private m_strIMRTIdentifier As String
    Private m_strCalendarOnlyList As String
    Private m_strChargePullTest_Pat_ID_InList As String
    Private m_intChargePullBufferMinutes As Integer?
    Private m_blnPullMissedForEOTAndI As Boolean?
    Private m_intTestingPatID As Integer?
    Private m_blnSuspendInpatient As Boolean?
    Private m_intTimeZoneAdj As Integer?
    Private m_strPatientAutkey As String
    Private m_strPatIDFilter As String
    Private m_strTxLog_PatSer As String
    Private m_strTxLog_QAFilterString As String
    Private m_blnFillBlankSSN As Boolean?
    Private m_blnUseUserDefID As Boolean?
    Private m_intCommandTimeout As Integer?

    ''' <summary>
    ''' The six Impac table and column fields are filled in pairs from three |-separated settings,
    ''' but each field is read and cached on its own.
    ''' </summary>
    Private m_strImpacPrimaryIDTable As String
    Private m_strImpacPrimaryIDColumn As String
    Private m_strImpacSecondaryIDTable As String
    Private m_strImpacSecondaryIDColumn As String
    Private m_strImpacAcctIDTable As String
    Private m_strImpacAcctIDColumn As String

    Private m_strImpacPrimaryIDOrderBy As String
    Private m_strImpacSecondaryIDOrderBy As String
    Private m_strImpacAcctIDOrderBy As String

    Private m_blnGetPatientFromRV As Boolean?
    Private m_blnProcessTXChargesFromRV As Boolean?
    Private m_blnTransTXLogFromRV As Boolean?
    Private m_blnGetScheduleFromRV As Boolean?
    Private m_blnGetStageFromRV As Boolean?
    Private m_blnPullFiles As Boolean
    Private m_blnUpdatePatientAccountNumbers? As Boolean
    Private m_blnGenerateSSNs? As Boolean

    Private m_blnCalculateCharges? As Boolean
    Private m_blnMapToDeptID? As Boolean
    Private m_intMapPatientsToCenterID? As Integer
    Private m_blnImpacUsesOCTables? As Boolean
    Private m_blnUseTxLogForDoseCalc? As Boolean
    Private m_intImportTimeBuffer As Integer?
    Private m_blnSuppressImport As Boolean?
    Private m_blnImportOnly? As Boolean


    ''' <summary>
    ''' Built by ImportTableNames. ResetCachedSettings empties this list before releasing it.
    ''' </summary>
    Private m_lstImportTableNames As List(Of String)
    Private m_strImportPatIDFilter As String
    Private m_blnElectronsCalendarOnly? As Boolean
    Private m_blnElectronUseOnly? As Boolean
    Private m_blnAltTotalDosages As Boolean?
    Private m_blnDose_FilterEmptyFractions? As Boolean
    Private m_blnDose_FilterByRegDate? As Boolean
    Private m_blnDosePull_AddSitesWithZeroDose? As Boolean
    Private m_intDose_DateRangeInterval As Integer?
    Private m_blnDose_TrackCurrent? As Boolean
    Private m_blnAllowNULLStartDate? As Boolean
    Private m_blnAssignInpatientLocation? As Boolean
    Private m_blnDose_UsingTxDates? As Boolean
    Private m_strAllowBlock_SkipActivityCategory As String

    Private m_strAccurayDICOMPath As String
    Private m_blnDisable? As Boolean

    ''' <summary>
    ''' Keyed by the first ^ field of each BlankNarrativeMapping entry, and built only once per
    ''' reset.
    ''' </summary>
    Private m_dictBlankNarrativeMapping As Dictionary(Of String, strctBlankNarrativeForm)
    Private m_blnSBRTUseG0340? As Boolean
    Private m_blnAlternateMosaiqPatientPullQuery? As Boolean
    Private m_blnRequirePrimaryID? As Boolean
    Private m_intPatientPullPerBatch? As Integer
    Private m_blnInitialPatientPull? As Boolean
    Private m_blnInitialSchedulePull? As Boolean
    Private m_blnRVOverlap? As Boolean
    Private m_blnCreateOncochartResourceProcedures? As Boolean
    Private m_intRVUID? As Integer
    Private m_intRVCenterID? As Integer
    Private m_strVarianDeptID As String
    Private m_intPrimaryIDMaxLength? As Integer
    Private m_blnTXLogHistorical? As Boolean
    Private m_blnUseDailyLogs? As Boolean
    Private m_blnSendMessagePatientStatusToAttending? As Boolean
    Private m_blnChargeCapture_UseLeft5? As Boolean
    Private m_dteInitialPullCreationDate? As Date
    Private m_blnSchedulePullComplexObjectStatus? As Boolean
    Private m_blnSchedulePullSendUpdates? As Boolean
    Private m_blnElectronsUseSessionFractionation? As Boolean
    Private m_strDefaultInpatientLocation As String
    Private m_blnValidateBID? As Boolean
    ''' <summary>
    ''' Initialised rather than left Nothing because AriaTXLogRadiation_Meterset returns it
    ''' directly. RVSystem overwrites it for Aria systems, and ResetCachedSettings restores this
    ''' same text.
    ''' </summary>
    Private m_strAriaTXLogRadiation_Meterset As String = "MetersetPerGy"
    Private m_strCenterRVIDMap As String
    Private m_intCenterCount? As Integer
    Private m_blnSchedulePullAllowHistorical? As Boolean

    Private m_oADODBStruct As clsDataAccess.strctADODB
    Private m_BackgroundWorker As BackgroundWorker

    ''' <summary>
    ''' The connection members from here read the database settings through GarnolioReadINI_RVDB for
    ''' section RVID and keep the first result. A setter replaces the stored value until
    ''' ResetCachedSettings, after which the next get reads the settings again.
    ''' </summary>
    Public Property RVDatabaseName As String
        Get
            If m_strRVDatabaseName Is Nothing Then m_strRVDatabaseName = GarnolioReadINI_RVDB("db_name", , RVID)
            Return m_strRVDatabaseName
        End Get
        Set(value As String)
            m_strRVDatabaseName = value
        End Set
    End Property
    Public Property RVDatabaseNameSecondary As String
        Get
            If m_strRVSecondDatabaseName Is Nothing Then m_strRVSecondDatabaseName = GarnolioReadINI_RVDB("db_name_secondary", , RVID)
            Return m_strRVSecondDatabaseName
        End Get
        Set(value As String)
            m_strRVSecondDatabaseName = value
        End Set
    End Property
    Public Property ConnectionString As String
        Get
            If m_strConnString Is Nothing Then m_strConnString = GarnolioReadINI_RVDB("string", , RVID)
            Return m_strConnString
        End Get
        Set(value As String)
            m_strConnString = value
        End Set
    End Property

    ''' <summary>
    ''' CBoolNull converts the text, with False as its second argument and "FALSE" as the default
    ''' given to the read. CBool then unwraps the nullable field for the caller.
    ''' </summary>
    Public Property UseASEConnection As Boolean
        Get
            If m_blnUseASEConnection Is Nothing Then m_blnUseASEConnection = CBoolNull(GarnolioReadINI_RVDB("UseASEConnection", "FALSE", RVID), False)
            Return CBool(m_blnUseASEConnection)
        End Get
        Set(value As Boolean)
            m_blnUseASEConnection = value
        End Set
    End Property


    Public Property DSN As String
        Get
            If m_strDSN Is Nothing Then m_strDSN = GarnolioReadINI_RVDB("DSN", , RVID)
            Return m_strDSN
        End Get
        Set(value As String)
            m_strDSN = value
        End Set
    End Property

    Public Property Driver As String
        Get
            If m_strDriver Is Nothing Then m_strDriver = GarnolioReadINI_RVDB("Driver", , RVID)
            Return m_strDriver
        End Get
        Set(value As String)
            m_strDriver = value
        End Set
    End Property

    Public Property ServerName As String
        Get
            If m_strServerName Is Nothing Then m_strServerName = GarnolioReadINI_RVDB("ServerName", , RVID)
            Return m_strServerName
        End Get
        Set(value As String)
            m_strServerName = value
        End Set
    End Property

    Public Property Owner As String
        Get
            If m_strOwner Is Nothing Then m_strOwner = GarnolioReadINI_RVDB("Owner", , RVID)
            Return m_strOwner
        End Get
        Set(value As String)
            m_strOwner = value
        End Set
    End Property

    Public Property UserName As String
        Get
            If m_strUserName Is Nothing Then m_strUserName = GarnolioReadINI_RVDB("UserName", , RVID)
            Return m_strUserName
        End Get
        Set(value As String)
            m_strUserName = value
        End Set
    End Property

    Public Property Password As String
        Get
            If m_strPassword Is Nothing Then m_strPassword = GarnolioReadINI_RVDB("Password", , RVID)
            Return m_strPassword
        End Get
        Set(value As String)
            m_strPassword = value
        End Set
    End Property

    Public Property Port As String
        Get
            If m_strPort Is Nothing Then m_strPort = GarnolioReadINI_RVDB("Port", , RVID)
            Return m_strPort
        End Get
        Set(value As String)
            m_strPort = value
        End Set
    End Property

    Public Property Timeout As String
        Get
            If m_strTimeout Is Nothing Then m_strTimeout = GarnolioReadINI_RVDB("timeout", , RVID)
            Return m_strTimeout
        End Get
        Set(value As String)
            m_strTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, unlike Timeout. "60" is the default handed to the read, and CIntNull converts the
    ''' text once; the result is kept until reset.
    ''' </summary>
    Public ReadOnly Property CommandTimeout As Integer
        Get
            If m_intCommandTimeout Is Nothing Then
                m_intCommandTimeout = CIntNull(GarnolioReadINI_RVDB("CommandTimeout", "60", RVID))
            End If
            Return CInt(m_intCommandTimeout)
        End Get
    End Property

    Public Property Integrated As String
        Get
            If m_strIntegrated Is Nothing Then m_strIntegrated = GarnolioReadINI_RVDB("Integrated", , RVID)
            Return m_strIntegrated
        End Get
        Set(value As String)
            m_strIntegrated = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the "string" key on every call, bypassing m_strConnString. It returns the configured
    ''' text even after ConnectionString has been assigned a different value.
    ''' </summary>
    Public ReadOnly Property PremadeConnectionString As String
        Get
            Dim strConnString As String = GarnolioReadINI_RVDB("string", , RVID)
            Return strConnString
        End Get
    End Property

    ''' <summary>
    ''' The three sleep members read SleepTimeInMinutes on every call, with "15" as the default. Val
    ''' keeps only the leading number, so "20" gives 20 and text with no leading digits gives 0.
    ''' </summary>
    Public ReadOnly Property SleepTime As Integer
        Get
            Dim intSleepTimeInMinutes As Integer = CIntNull(Val(GarnolioReadINI("SleepTimeInMinutes", "15")))
            Return intSleepTimeInMinutes
        End Get
    End Property
    ''' <summary>
    ''' Shared so it can be read without an instance. It must use the same key and default as
    ''' SleepTime and SleepTimeInMilliseconds.
    ''' </summary>
    Public Shared ReadOnly Property SleepTimeInMinutes As Integer
        Get
            Dim intSleepTimeInMinutes As Integer = CIntNull(Val(GarnolioReadINI("SleepTimeInMinutes", "15")))
            Return intSleepTimeInMinutes
        End Get
    End Property
    Public ReadOnly Property SleepTimeInMilliseconds As Integer
        Get

            Dim intSleepTimeInMinutes As Integer = CIntNull(Val(GarnolioReadINI("SleepTimeInMinutes", "15")))

            ' At 60000 milliseconds per minute, 15 becomes 900000. Minute values above 35791 push
            ' the product past Integer.MaxValue.
            Dim intSleepTime As Integer = CIntNull(intSleepTimeInMinutes * 60000)
            Return intSleepTime
        End Get
    End Property


    ''' <summary>
    ''' Not cached. The result is EarliestCaptureDate, raised when needed to SysDate minus
    ''' EarliestCaptureDays; a days value of -1 leaves the configured date alone.
    ''' </summary>
    Public ReadOnly Property EarliestChargeCaptureDate As Date
        Get
            Dim dteEarliestChargeCaptureDate As Date
            Try
                Dim dteEarliestCaptureDate As Date
                Dim strEarliestCaptureDate As String = CStrNull(GarnolioReadINI("EarliestCaptureDate", "1/1/1990"))
                Dim lngEarliestCaptureDays As Long = CLngNull(GarnolioReadINI("EarliestCaptureDays", "-1"))
                ' When the text is not a date, the local keeps Date's default, the earliest
                ' representable date, so only the days limit on the next lines can move it.
                If IsDate(strEarliestCaptureDate) Then dteEarliestCaptureDate = CDateNull(strEarliestCaptureDate)
                If lngEarliestCaptureDays <> -1 Then
                    ' Math.Abs makes 45 and -45 both mean 45 days before SysDate. A configured
                    ' date older than that is replaced by SysDate minus 45 days; a newer one is
                    ' kept.
                    If dteEarliestCaptureDate < DateAdd(DateInterval.Day, -1 * Math.Abs(lngEarliestCaptureDays), SysDate) Then
                        dteEarliestCaptureDate = DateAdd(DateInterval.Day, -1 * Math.Abs(lngEarliestCaptureDays), SysDate)
                    End If
                End If
                dteEarliestChargeCaptureDate = dteEarliestCaptureDate
            Catch ex As Exception
                LogError(ex, "clsSettings", "EarliestChargeCaptureDate", , "Returning the date value for tomorrow so that the routine does not pull using an incorrect date")
                ' Any exception in the reads or conversions above ends here. The fallback is one
                ' day after SysNow, a start date that is still in the future.
                dteEarliestChargeCaptureDate = CDateNull(SysNow.AddDays(1))
            End Try


            Return dteEarliestChargeCaptureDate
        End Get
    End Property
    Public ReadOnly Property ForcePull As Boolean
        Get
            Dim blnForcePull As Boolean = GarnolioReadINI_Boolean("ForcePull")
            Return blnForcePull
        End Get
    End Property

    ''' <summary>
    ''' Today's date from SysNow joined with the time of day from WindowTimeStart, rebuilt on every
    ''' call so it follows the current date. TimeValue throws on text that is not a time.
    ''' </summary>
    Public Shared ReadOnly Property StartTime As Date
        Get
            Dim strStartTime As String
            Dim dteStartTime, dteStart As Date


            strStartTime = CStrNull(GarnolioReadINI("WindowTimeStart", "00:00:00"))
            dteStartTime = TimeValue(strStartTime)
            dteStart = SysNow
            ' Turning SysNow into text and back through DateValue strips the time part. This
            ' relies on both conversions using the same culture format.
            dteStart = DateValue(dteStart.ToString)
            dteStart = dteStart.Add(New TimeSpan(dteStartTime.Hour, dteStartTime.Minute, dteStartTime.Second))

            Return dteStart
        End Get
    End Property
    ''' <summary>
    ''' Reads WindowTimeStop only when WindowTimeEnd is empty. For example, with WindowTimeEnd unset
    ''' and WindowTimeStop at 18:30:00, the result is today at 18:30:00.
    ''' </summary>
    Public Shared ReadOnly Property StopTime As Date
        Get
            Dim strStopTime As String
            Dim dteStopTime, dteStop As Date

            strStopTime = CStrNull(GarnolioReadINI("WindowTimeEnd", ""))
            If strStopTime = "" Then
                strStopTime = CStrNull(GarnolioReadINI("WindowTimeStop", "23:59:00")) ''Default on Configwindow 
            End If
            dteStopTime = TimeValue(strStopTime)
            dteStop = SysNow
            dteStop = DateValue(dteStop.ToString)
            dteStop = dteStop.Add(New TimeSpan(dteStopTime.Hour, dteStopTime.Minute, dteStopTime.Second))

            Return dteStop
        End Get
    End Property

    ''' <summary>
    ''' The read passes -1 as its last argument instead of RVID, so the list is the same for every
    ''' system.
    ''' </summary>
    Public ReadOnly Property SendInvalidPatientStatusMessageTo As List(Of Integer)
        Get
            If m_lstSendMessagePatientStatus Is Nothing Then
                m_lstSendMessagePatientStatus = New List(Of Integer)
                Dim strPatientStatusesToType As String
                strPatientStatusesToType = ReadBridgeINIValue("SendInvalidPatientStatusMessageTo", , -1)
                If strPatientStatusesToType <> "" Then
                    ' The text is split on | and each part goes through CIntNull, so "3|7" yields
                    ' 3 and 7. An empty setting leaves an empty list rather than Nothing.
                    Dim arrStatuses = strPatientStatusesToType.Split(New Char() {"|"c})
                    For Each strStatus In arrStatuses
                        m_lstSendMessagePatientStatus.Add(CIntNull(strStatus))
                    Next
                End If
            End If
            Return m_lstSendMessagePatientStatus
        End Get
    End Property

    Public ReadOnly Property SendInvalidPatientStatusMessageToAttending As Boolean
        Get
            ' Also read with -1 instead of RVID, and kept in its own nullable field after the
            ' first read.
            If m_blnSendMessagePatientStatusToAttending Is Nothing Then m_blnSendMessagePatientStatusToAttending = ReadBridgeINISetting("SendInvalidPatientStatusMessageToAttending", , -1)
            Return CBool(m_blnSendMessagePatientStatusToAttending)
        End Get
    End Property

    ''' <summary>
    ''' Most per-system flags follow this pattern: the first read goes through
    ''' GarnolioReadINI_RV_Boolean for RVID, and later reads return the stored value until
    ''' ResetCachedSettings.
    ''' </summary>
    Public ReadOnly Property UseDoseSnapshot As Boolean
        Get
            If m_blnUseDoseSnapshot Is Nothing Then
                m_blnUseDoseSnapshot = GarnolioReadINI_RV_Boolean("UseDoseSnapshot", , RVID)
            End If
            Return CBool(m_blnUseDoseSnapshot)
        End Get
    End Property

    ''' <summary>
    ''' Read through GarnolioReadINI_Boolean without RVID, so every system's instance sees the same
    ''' value.
    ''' </summary>
    Public ReadOnly Property SuppressSuperDebugStatements As Boolean
        Get
            If m_blnSuppressSuperDebug Is Nothing Then m_blnSuppressSuperDebug = GarnolioReadINI_Boolean("SuppressSuperDebug", False)
            Return CBool(m_blnSuppressSuperDebug)
        End Get
    End Property

    ''' <summary>
    ''' Two-level lookup. The per-system PullInsurance key wins when it has text. Otherwise
    ''' PullInsurance under Settings is read with "TRUE" as its default, and CBoolNull gets True as
    ''' its second argument.
    ''' </summary>
    Public ReadOnly Property PullInsurance As Boolean
        Get
            If m_blnPullInsurance Is Nothing Then 'if there isn't a value from the database
                Dim strPullInsurance As String = GarnolioReadINI_RV("PullInsurance", , RVID)
                If strPullInsurance = "" Then strPullInsurance = ReadIniValue("Settings", "PullInsurance", "TRUE")
                m_blnPullInsurance = CBoolNull(strPullInsurance, True)
            End If
            Return CBool(m_blnPullInsurance)
        End Get
    End Property

    ''' <summary>
    ''' FUDaterange, GenericFileName, FilePullServerName, EncounterDateRange and the two TxLog
    ''' values come from GarnolioReadINI without RVID, so each instance caches the same global
    ''' value.
    ''' </summary>
    Public ReadOnly Property FUDaterange As String
        Get
            If m_strFUDateRange Is Nothing Then m_strFUDateRange = GarnolioReadINI("FUDaterange")
            Return m_strFUDateRange
        End Get
    End Property

    Public ReadOnly Property GenericFileName As String
        Get
            If m_strGenericFileName Is Nothing Then m_strGenericFileName = GarnolioReadINI("GenericFileName")
            Return m_strGenericFileName
        End Get
    End Property

    Public ReadOnly Property FilePullServerName As String
        Get
            If m_strFilePullServerName Is Nothing Then m_strFilePullServerName = GarnolioReadINI("FilePullServerName")
            Return m_strFilePullServerName
        End Get
    End Property


    Public ReadOnly Property EncounterDateRange As String
        Get
            If m_strEncounterDateRange Is Nothing Then m_strEncounterDateRange = GarnolioReadINI("EncounterDateRange")
            Return m_strEncounterDateRange
        End Get
    End Property

    ''' <summary>
    ''' A global flag whose default is True, unlike most flags here.
    ''' </summary>
    Public ReadOnly Property SuspendInpatient As Boolean
        Get
            If m_blnSuspendInpatient Is Nothing Then m_blnSuspendInpatient = GarnolioReadINI_Boolean("SuspendInpatient", True)
            Return CBool(m_blnSuspendInpatient)
        End Get
    End Property


    Public ReadOnly Property TxLog_PatSer As String
        Get
            If m_strTxLog_PatSer Is Nothing Then m_strTxLog_PatSer = GarnolioReadINI("TxLog_PatSer")
            Return m_strTxLog_PatSer
        End Get
    End Property


    Public ReadOnly Property TxLog_QAFilterString As String
        Get
            If m_strTxLog_QAFilterString Is Nothing Then m_strTxLog_QAFilterString = GarnolioReadINI("TxLog_QAFilterString")
            Return m_strTxLog_QAFilterString
        End Get
    End Property

    ''' <summary>
    ''' RVOverlap, CreateOncochartResourceProcedures and UseDailyLogs are global flags that default
    ''' to False and are cached per instance.
    ''' </summary>
    Public ReadOnly Property RVOverlap As Boolean
        Get
            If m_blnRVOverlap Is Nothing Then m_blnRVOverlap = GarnolioReadINI_Boolean("RVOverlap", False)
            Return CBool(m_blnRVOverlap)
        End Get
    End Property

    Public ReadOnly Property CreateOncochartResourceProcedures As Boolean
        Get
            If m_blnCreateOncochartResourceProcedures Is Nothing Then m_blnCreateOncochartResourceProcedures = GarnolioReadINI_Boolean("CreateOncochartResourceProcedures", False)
            Return CBool(m_blnCreateOncochartResourceProcedures)
        End Get
    End Property

    Public ReadOnly Property UseDailyLogs As Boolean
        Get
            If m_blnUseDailyLogs Is Nothing Then m_blnUseDailyLogs = GarnolioReadINI_Boolean("UseDailyLogs", False)
            Return CBool(m_blnUseDailyLogs)
        End Get
    End Property

    ''' <summary>
    ''' The section number for nearly every read in this class. Changing it after values are cached
    ''' does not clear them; ResetCachedSettings must follow for the new section to take effect.
    ''' </summary>
    Public Property RVID As Integer
        Get
            Return m_intRVID
        End Get
        Set(value As Integer)
            m_intRVID = value
        End Set
    End Property
    ''' <summary>
    ''' VarisFamily is the zero member, which is also what RVFamily returns for any system it does
    ''' not name.
    ''' </summary>
    Public Enum eRVFamily
        VarisFamily
        ImpacFamily
        Elekta
        Accuray
    End Enum

    ''' <summary>
    ''' VARIAN_SQL_ARIA11, which GetRVSystem returns for both ARIA11 and ARIA15, has no Case here.
    ''' Like any unnamed value it drops out of the Select, and the getter returns eRVFamily's
    ''' default, VarisFamily.
    ''' </summary>
    Public ReadOnly Property RVFamily As eRVFamily
        Get
            Select Case RVSystem
                Case clsDataAccess.enumDatabaseRef.VARIAN_SQL_ARIA, clsDataAccess.enumDatabaseRef.VARIAN_SQL_ARIA10, clsDataAccess.enumDatabaseRef.VARIAN_SQL_VARIS
                    Return eRVFamily.VarisFamily
                Case clsDataAccess.enumDatabaseRef.Impac_SQL, clsDataAccess.enumDatabaseRef.LANTIS_SQL, clsDataAccess.enumDatabaseRef.MOSAIQ
                    Return eRVFamily.ImpacFamily
                Case clsDataAccess.enumDatabaseRef.Elekta
                    Return eRVFamily.Elekta
                Case clsDataAccess.enumDatabaseRef.Accuray
                    Return eRVFamily.Accuray
            End Select
        End Get

    End Property
    ''' <summary>
    ''' Resolved from RV on first access and then fixed until ResetCachedSettings. If RV is Nothing,
    ''' the ToUpper call inside GetRVSystem throws.
    ''' </summary>
    Public ReadOnly Property RVSystem As clsDataAccess.enumDatabaseRef
        Get
            If m_eRV Is Nothing Then
                m_eRV = GetRVSystem(RV)
                If m_eRV = clsDataAccess.enumDatabaseRef.VARIAN_SQL_ARIA OrElse m_eRV = clsDataAccess.enumDatabaseRef.VARIAN_SQL_ARIA10 OrElse m_eRV = clsDataAccess.enumDatabaseRef.VARIAN_SQL_ARIA11 Then
                    ' ARIA15 shares VARIAN_SQL_ARIA11 with ARIA11, so only the raw RV text tells
                    ' them apart. ARIA15 selects the column name Meterset, and the other Aria
                    ' names select MetersetPerGy.
                    m_strAriaTXLogRadiation_Meterset = If(RV.ToUpper = "ARIA15", "Meterset", "MetersetPerGy")
                End If
            End If

            Return m_eRV.Value
        End Get
    End Property

    ''' <summary>
    ''' For RVID 0 or 1 the global RVSoftware key is tried first. For larger IDs, or when that read
    ''' gives nothing, the per-system key is read; Nothing compares equal to "" in Visual Basic, so
    ''' both cases reach the second read.
    ''' </summary>
    Public ReadOnly Property RV As String
        Get
            If m_strRV Is Nothing Then
                If RVID <= 1 Then
                    m_strRV = GarnolioReadINI("RVSoftware")
                End If
                If m_strRV = "" Then m_strRV = GarnolioReadINI_RV("RVSoftware", , RVID)
            End If
            Return m_strRV
        End Get
    End Property
    Public ReadOnly Property OncochartIDField As String
        Get
            If m_strOCField Is Nothing Then
                m_strOCField = CStrNull(GarnolioReadINI_RV("ID_Fld_OC", "strPrimaryID", RVID))
            End If
            Return m_strOCField
        End Get
    End Property
    ''' <summary>
    ''' The setter lets a caller override the configured backup column for this instance until
    ''' reset.
    ''' </summary>
    Public Property OncochartIDFieldBU As String
        Get
            If m_strOCFieldBU Is Nothing Then m_strOCFieldBU = CStrNull(GarnolioReadINI_RV("ID_Fld_OC_Backup", "strSecondaryID", RVID))
            Return m_strOCFieldBU
        End Get
        Set(value As String)
            m_strOCFieldBU = value
        End Set
    End Property

    Public ReadOnly Property RVIDField As String
        Get
            If m_strRVField Is Nothing Then
                ' The default depends on RVFamily, which makes RVSystem and RV resolve first.
                ' Unless ID_Fld_RV is set, a MOSAIQ system gets "IDA" and an Aria system gets
                ' "PatientId".
                Dim strDefaultFromCode As String = CStrNull(IIf(RVFamily = eRVFamily.ImpacFamily, "IDA", "PatientId"), "''")
                m_strRVField = CStrNull(GarnolioReadINI_RV("ID_Fld_RV", strDefaultFromCode, RVID))
            End If
            Return m_strRVField
        End Get
    End Property
    Public Property RVIDFieldBU As String
        Get
            If m_strRVFieldBU Is Nothing Then m_strRVFieldBU = CStrNull(GarnolioReadINI_RV("ID_Fld_RV_Backup", , RVID))
            Return m_strRVFieldBU
        End Get
        Set(value As String)
            m_strRVFieldBU = value
        End Set
    End Property


    ''' <summary>
    ''' The three ID field properties read the keys PrimaryID, SecondaryID and AcctNum, with no
    ''' default. An assignment through a setter replaces the cached value until reset.
    ''' </summary>
    Public Property RVPrimaryIDField As String
        Get
            If m_strRVPrimaryIDField Is Nothing Then m_strRVPrimaryIDField = CStrNull(GarnolioReadINI_RV("PrimaryID", , RVID))
            Return m_strRVPrimaryIDField
        End Get
        Set(value As String)
            m_strRVPrimaryIDField = value
        End Set
    End Property

    Public Property RVSecondaryIDField As String
        Get
            If m_strRVSecondaryIDField Is Nothing Then m_strRVSecondaryIDField = CStrNull(GarnolioReadINI_RV("SecondaryID", , RVID))
            Return m_strRVSecondaryIDField
        End Get
        Set(value As String)
            m_strRVSecondaryIDField = value
        End Set
    End Property

    Public Property RVAcctNumField As String
        Get
            If m_strRVAcctNumField Is Nothing Then m_strRVAcctNumField = CStrNull(GarnolioReadINI_RV("AcctNum", , RVID))
            Return m_strRVAcctNumField
        End Get
        Set(value As String)
            m_strRVAcctNumField = value
        End Set
    End Property

    Public ReadOnly Property GenerateSSNs As Boolean
        Get
            ' Taken from the Settings section through ReadIniValueBln rather than from the
            ' per-system section, though it is still cached per instance.
            If m_blnGenerateSSNs Is Nothing Then m_blnGenerateSSNs = ReadIniValueBln("Settings", "GenerateSSNs", False)
            Return CBool(m_blnGenerateSSNs)
        End Get
    End Property
    ''' <summary>
    ''' CalculateCharges and MapToDeptID pass no default; MapToDeptID reads the key UseDeptID, not
    ''' its own name.
    ''' </summary>
    Public ReadOnly Property CalculateCharges As Boolean
        Get
            If m_blnCalculateCharges Is Nothing Then m_blnCalculateCharges = GarnolioReadINI_RV_Boolean("CalculateCharges", , RVID)
            Return CBool(m_blnCalculateCharges)
        End Get
    End Property
    Public ReadOnly Property MapToDeptID As Boolean
        Get
            If m_blnMapToDeptID Is Nothing Then m_blnMapToDeptID = GarnolioReadINI_RV_Boolean("UseDeptID", , RVID)
            Return CBool(m_blnMapToDeptID)
        End Get
    End Property
    ''' <summary>
    ''' Explicit False default; otherwise cached like the other per-system flags.
    ''' </summary>
    Public ReadOnly Property ImpacUsesOCTables As Boolean
        Get
            If m_blnImpacUsesOCTables Is Nothing Then m_blnImpacUsesOCTables = GarnolioReadINI_RV_Boolean("ImpacUsesOCTables", False, RVID)
            Return CBool(m_blnImpacUsesOCTables)
        End Get
    End Property

    ''' <summary>
    ''' A Settings-section flag that defaults to True, cached like the per-system flags.
    ''' </summary>
    Public ReadOnly Property WriteDosage As Boolean
        Get
            If m_blnWriteDosage Is Nothing Then m_blnWriteDosage = ReadIniValueBln("Settings", "WriteDosage", True)
            Return CBool(m_blnWriteDosage)
        End Get
    End Property
    ''' <summary>
    ''' Defaults to False and is cached per instance.
    ''' </summary>
    Public ReadOnly Property TrackingDailyDose As Boolean
        Get
            If m_blnTrackingDailyDose Is Nothing Then m_blnTrackingDailyDose = GarnolioReadINI_RV_Boolean("TrackingDailyDose", False, RVID)
            Return CBool(m_blnTrackingDailyDose)
        End Get
    End Property
    ''' <summary>
    ''' AllowBlock and AllowPort default to True, so they stay on unless configured off.
    ''' </summary>
    Public ReadOnly Property AllowBlock As Boolean
        Get
            If m_blnAllowBlock Is Nothing Then m_blnAllowBlock = GarnolioReadINI_RV_Boolean("AllowBlock", True, RVID)
            Return CBool(m_blnAllowBlock)
        End Get
    End Property
    ''' <summary>
    ''' Raw text with no default, kept as read until reset.
    ''' </summary>
    Public ReadOnly Property AllowBlock_SkipActivityCategory As String
        Get
            If m_strAllowBlock_SkipActivityCategory Is Nothing Then m_strAllowBlock_SkipActivityCategory = GarnolioReadINI_RV("AllowBlock_SkipActivityCategory", , RVID)
            Return m_strAllowBlock_SkipActivityCategory
        End Get
    End Property

    Public ReadOnly Property AllowPort As Boolean
        Get
            If m_blnAllowPort Is Nothing Then m_blnAllowPort = GarnolioReadINI_RV_Boolean("AllowPort", True, RVID)
            Return CBool(m_blnAllowPort)
        End Get
    End Property
    ''' <summary>
    ''' pblnDefault matters only on the first read. Later calls get the stored value whatever
    ''' default they pass, so the first caller decides the fallback.
    ''' </summary>
    Public ReadOnly Property AllowBID(Optional pblnDefault As Boolean = True) As Boolean
        Get
            If m_blnAllowBID Is Nothing Then
                m_blnAllowBID = GarnolioReadINI_RV_Boolean("AllowBID", pblnDefault, RVID)
            End If
            Return CBool(m_blnAllowBID)
        End Get
    End Property
    Public ReadOnly Property AllowElectron(Optional pblnDefault As Boolean = True) As Boolean
        Get
            If m_blnAllowElectron Is Nothing Then m_blnAllowElectron = GarnolioReadINI_RV_Boolean("AllowElectron", pblnDefault, RVID)
            Return CBool(m_blnAllowElectron)
        End Get
    End Property
    ''' <summary>
    ''' As with AllowElectron, only the first caller's default can take effect.
    ''' </summary>
    Public ReadOnly Property ExportEcart(Optional pblnDefault As Boolean = False) As Boolean
        Get
            If m_blnExportEcart Is Nothing Then m_blnExportEcart = GarnolioReadINI_RV_Boolean("ExportEcart", pblnDefault, RVID)
            Return CBool(m_blnExportEcart)
        End Get
    End Property

    ''' <summary>
    ''' The property name and the setting key differ: this reads ElectronsCalendarOnly into
    ''' m_blnElectronsCalendarOnly.
    ''' </summary>
    Public ReadOnly Property ElectronStartNoNarrative As Boolean
        Get
            If m_blnElectronsCalendarOnly Is Nothing Then m_blnElectronsCalendarOnly = GarnolioReadINI_RV_Boolean("ElectronsCalendarOnly", , RVID)
            Return CBool(m_blnElectronsCalendarOnly)
        End Get
    End Property
    Public ReadOnly Property ElectronUseOnly As Boolean
        Get
            If m_blnElectronUseOnly Is Nothing Then m_blnElectronUseOnly = GarnolioReadINI_RV_Boolean("ElectronUseOnly", , RVID)
            Return CBool(m_blnElectronUseOnly)
        End Get
    End Property

    ''' <summary>
    ''' AllowSBRT, AllowISODose and AllowProton pass no default; AllowISODose reads the upper-case
    ''' key AllowISODOSE.
    ''' </summary>
    Public ReadOnly Property AllowSBRT As Boolean
        Get
            If m_blnAllowSBRT Is Nothing Then m_blnAllowSBRT = GarnolioReadINI_RV_Boolean("AllowSBRT", , RVID)
            Return CBool(m_blnAllowSBRT)
        End Get
    End Property

    Public ReadOnly Property AllowISODose As Boolean
        Get
            If m_blnAllowIsodose Is Nothing Then m_blnAllowIsodose = GarnolioReadINI_RV_Boolean("AllowISODOSE", , RVID)
            Return CBool(m_blnAllowIsodose)
        End Get
    End Property

    Public ReadOnly Property AllowProton As Boolean
        Get
            If m_blnAllowProton Is Nothing Then m_blnAllowProton = GarnolioReadINI_RV_Boolean("AllowProton", , RVID)
            Return CBool(m_blnAllowProton)
        End Get
    End Property
    Public ReadOnly Property CaptureAdditionalCPTs As String
        Get
            If m_strCaptureAdditionalCPTs Is Nothing Then m_strCaptureAdditionalCPTs = CStrNull(GarnolioReadINI_RV("CaptureAdditionalCPTs", , RVID))
            Return m_strCaptureAdditionalCPTs

        End Get
    End Property


    ''' <summary>
    ''' pKey names the setting directly, and nothing is cached, so each override key is read on
    ''' every call.
    ''' </summary>
    Public ReadOnly Property NarrativeOverride(pKey As String) As String
        Get
            Return CStrNull(GarnolioReadINI_RV(pKey, , RVID))
        End Get
    End Property
    ''' <summary>
    ''' FilePullFromLocation and FilePullEMRNode are uncached. The node text goes through CIntNull
    ''' with no default given to the read.
    ''' </summary>
    Public ReadOnly Property FilePullFromLocation As String
        Get
            Return CStrNull(GarnolioReadINI_RV("FilePullRoot", , RVID))
        End Get
    End Property
    Public ReadOnly Property FilePullEMRNode As Integer
        Get
            Return CIntNull(GarnolioReadINI_RV("FilePullNode", , RVID))
        End Get
    End Property

    ''' <summary>
    ''' Uncached. A value at or before NULLDATE, including the placeholder default handed to the
    ''' read, counts as unset and is replaced by today's short date joined with
    ''' m_dteFilePullStopTime and parsed again.
    ''' </summary>
    Public ReadOnly Property FilePullStopTime As Date
        Get
            Dim dteFPST As Date = CDateNull(GarnolioReadINI_RV("FilePullStopTime", "1/1/0001", RVID))
            If dteFPST <= NULLDATE Then dteFPST = CDateNull(SysNow.ToShortDateString & " " & m_dteFilePullStopTime)
            Return dteFPST
        End Get
    End Property


    ''' <summary>
    ''' The routine flags from here through GetScheduleFromRV are cached per instance and pass no
    ''' default to the read.
    ''' </summary>
    Public ReadOnly Property GetPatientFromRV As Boolean
        Get
            If m_blnGetPatientFromRV Is Nothing Then m_blnGetPatientFromRV = GarnolioReadINI_RV_Boolean("GetPatientFromRV", , RVID)
            Return CBool(m_blnGetPatientFromRV)
        End Get
    End Property
    Public ReadOnly Property UpdatePatientAccountNumbers As Boolean
        Get
            If m_blnUpdatePatientAccountNumbers Is Nothing Then m_blnUpdatePatientAccountNumbers = GarnolioReadINI_RV_Boolean("UpdatePatientAccountNumbers", , RVID)
            Return CBool(m_blnUpdatePatientAccountNumbers)
        End Get
    End Property

    Public ReadOnly Property GetStageFromRV As Boolean
        Get
            If m_blnGetStageFromRV Is Nothing Then m_blnGetStageFromRV = GarnolioReadINI_RV_Boolean("GetStageFromRV", , RVID)
            Return CBool(m_blnGetStageFromRV)
        End Get
    End Property
    Public ReadOnly Property TransTXLogFromRV As Boolean
        Get
            If m_blnTransTXLogFromRV Is Nothing Then m_blnTransTXLogFromRV = GarnolioReadINI_RV_Boolean("TransTXLogFromRV", , RVID)
            Return CBool(m_blnTransTXLogFromRV)
        End Get
    End Property

    Public ReadOnly Property ProcessTXChargesFromRV As Boolean
        Get
            If m_blnProcessTXChargesFromRV Is Nothing Then m_blnProcessTXChargesFromRV = GarnolioReadINI_RV_Boolean("ProcessTXChargesFromRV", , RVID)
            Return CBool(m_blnProcessTXChargesFromRV)
        End Get
    End Property
    Public ReadOnly Property GetScheduleFromRV As Boolean
        Get
            If m_blnGetScheduleFromRV Is Nothing Then m_blnGetScheduleFromRV = GarnolioReadINI_RV_Boolean("GetScheduleFromRV", , RVID)
            Return CBool(m_blnGetScheduleFromRV)
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other routine flags, this one has no backing field and is read on every call.
    ''' </summary>
    Public ReadOnly Property PullPatientFiles As Boolean
        Get
            Return GarnolioReadINI_RV_Boolean("PullPatientFiles", , RVID)
        End Get
    End Property


    ''' <summary>
    ''' Defaults to True; ImportRefPhysWithMnemonic and ImportAttending below default to False.
    ''' </summary>
    Public ReadOnly Property ImportRefPhys As Boolean
        Get
            If m_blnImportRefPhys Is Nothing Then m_blnImportRefPhys = GarnolioReadINI_RV_Boolean("ImportRefPhys", True, RVID)
            Return CBool(m_blnImportRefPhys)
        End Get
    End Property

    Public ReadOnly Property ImportRefPhysWithMnemonic As Boolean
        Get
            If m_blnImportRefPhysWithMnemonic Is Nothing Then m_blnImportRefPhysWithMnemonic = GarnolioReadINI_RV_Boolean("ImportRefPhysWithMnemonic", False, RVID)
            Return CBool(m_blnImportRefPhysWithMnemonic)
        End Get
    End Property
    Public ReadOnly Property ImportAttending As Boolean
        Get
            If m_blnImportAttending Is Nothing Then m_blnImportAttending = GarnolioReadINI_RV_Boolean("ImportAttending", False, RVID)
            Return CBool(m_blnImportAttending)
        End Get
    End Property
    Public ReadOnly Property MosaiqVersion As String
        Get
            If m_strMosaiqVersion Is Nothing Then m_strMosaiqVersion = GarnolioReadINI_RV("MOS_VERS", , RVID)
            Return m_strMosaiqVersion
        End Get
    End Property
    ''' <summary>
    ''' HDRBrachyTx and SBRTTxOnly pass no default and are cached until reset.
    ''' </summary>
    Public ReadOnly Property HDRBrachyTx As Boolean
        Get
            If m_blnHDRBrachyTx Is Nothing Then m_blnHDRBrachyTx = GarnolioReadINI_RV_Boolean("HDRBrachyTx", , RVID)
            Return CBool(m_blnHDRBrachyTx)
        End Get
    End Property

    Public ReadOnly Property SBRTTxOnly As Boolean
        Get
            If m_blnSBRTTxOnly Is Nothing Then m_blnSBRTTxOnly = GarnolioReadINI_RV_Boolean("SBRTTxOnly", , RVID)
            Return CBool(m_blnSBRTTxOnly)
        End Get
    End Property

    ''' <summary>
    ''' Reads the key UseClinConTable and defaults to True.
    ''' </summary>
    Public ReadOnly Property UseClinicalConceptsTable As Boolean
        Get
            If m_blnUseClinConTable Is Nothing Then m_blnUseClinConTable = GarnolioReadINI_RV_Boolean("UseClinConTable", True, RVID)
            Return CBool(m_blnUseClinConTable)
        End Get
    End Property

    ''' <summary>
    ''' CancelSuppressedSchedules and ForceArea1 pass no default.
    ''' </summary>
    Public ReadOnly Property CancelSuppressedSchedules As Boolean
        Get
            If m_blnCancelSuppressedSchedules Is Nothing Then m_blnCancelSuppressedSchedules = GarnolioReadINI_RV_Boolean("CancelSuppressedSchedules", , RVID)
            Return CBool(m_blnCancelSuppressedSchedules)
        End Get
    End Property

    Public ReadOnly Property ForceArea1 As Boolean
        Get
            If m_blnForceArea1 Is Nothing Then m_blnForceArea1 = GarnolioReadINI_RV_Boolean("ForceArea1", , RVID)
            Return CBool(m_blnForceArea1)
        End Get
    End Property

    Public ReadOnly Property RefPointIDFilter As String
        Get
            ' Stored upper-cased, so "ab1" is kept as "AB1".
            If m_strRefPointIDFilter Is Nothing Then m_strRefPointIDFilter = CStrNull(GarnolioReadINI_RV("RefPointIDFilter", , RVID)).ToUpper
            Return m_strRefPointIDFilter
        End Get
    End Property

    ''' <summary>
    ''' Turns a |-separated list into a quoted, comma-separated SQL list once: "A|B" becomes
    ''' "'A','B'". An empty setting stays empty. The cached field holds the quoted form, so later
    ''' calls return it without quoting again.
    ''' </summary>
    Public ReadOnly Property IgnoreSSNs As String
        Get
            If m_strIgnoreSSNs Is Nothing Then
                m_strIgnoreSSNs = CStrNull(GarnolioReadINI_RV("IgnoreSSNs", , RVID))
                If m_strIgnoreSSNs <> "" Then
                    Dim arrString As String() = m_strIgnoreSSNs.Split(New Char() {"|"c})
                    m_strIgnoreSSNs = "'" & String.Join("','", arrString) & "'"

                End If
            End If
            Return m_strIgnoreSSNs
        End Get
    End Property

    ''' <summary>
    ''' Reads the key Pat_ID1List, which differs from the property name.
    ''' </summary>
    Public ReadOnly Property PatID1List As String
        Get
            If m_strPatID1List Is Nothing Then m_strPatID1List = CStrNull(GarnolioReadINI_RV("Pat_ID1List", , RVID))
            Return m_strPatID1List
        End Get
    End Property

    Public ReadOnly Property FieldsByPlanSetupID As Boolean
        Get
            If m_blnFieldsByPlanSetupID Is Nothing Then m_blnFieldsByPlanSetupID = GarnolioReadINI_RV_Boolean("FieldsByPlanSetupID", False, RVID)
            Return CBool(m_blnFieldsByPlanSetupID)
        End Get
    End Property

    ''' <summary>
    ''' FieldsByPlanSetupID and BlankNarrReadyForPhys default to False.
    ''' </summary>
    Public ReadOnly Property BlankNarrReadyForPhys As Boolean
        Get
            If m_blnBlankNarrReadyForPhys Is Nothing Then m_blnBlankNarrReadyForPhys = GarnolioReadINI_RV_Boolean("BlankNarrReadyForPhys", False, RVID)
            Return CBool(m_blnBlankNarrReadyForPhys)
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True, and its backing field is named m_blnChargesUseOncologistFlag.
    ''' </summary>
    Public ReadOnly Property ChargesAriaUseOncologistFlag As Boolean
        Get
            If m_blnChargesUseOncologistFlag Is Nothing Then m_blnChargesUseOncologistFlag = GarnolioReadINI_RV_Boolean("ChargesAriaUseOncologistFlag", True, RVID)
            Return CBool(m_blnChargesUseOncologistFlag)
        End Get
    End Property


    ''' <summary>
    ''' Built once from a comma-separated setting. An empty setting gives an empty list.
    ''' </summary>
    Public ReadOnly Property ChargesAriaActivityCodeFilter As List(Of String)
        Get
            If m_lstChargesAriaActivityCodeFilter Is Nothing Then
                m_lstChargesAriaActivityCodeFilter = New List(Of String)
                Dim strFilter As String = GarnolioReadINI_RV("ChargesAriaActivityCodeFilter", , RVID)
                If strFilter <> "" Then
                    Dim arrFilters As String() = strFilter.Split(New Char() {","c})

                    For Each strTemp In arrFilters
                        strTemp = strTemp.Trim
                        ' Entries are trimmed first; an entry not already starting with a quote is
                        ' wrapped in single quotes, so " X1, 'Y2'" gives 'X1' and 'Y2'. Only the
                        ' leading character is checked.
                        If Not strTemp.StartsWith("'") Then strTemp = "'" & strTemp & "'"
                        m_lstChargesAriaActivityCodeFilter.Add(strTemp)
                    Next
                End If
            End If
            Return m_lstChargesAriaActivityCodeFilter
        End Get
    End Property

    Public ReadOnly Property UserReqCPTs As String
        Get
            If m_strUserReqCPTs Is Nothing Then m_strUserReqCPTs = GarnolioReadINI_RV("UserReqCPTs", , RVID)
            Return m_strUserReqCPTs
        End Get
    End Property
    Public ReadOnly Property UseWPNSigner As Boolean
        Get
            If m_blnUseWPNSigner Is Nothing Then m_blnUseWPNSigner = GarnolioReadINI_RV_Boolean("UseWPNSigner", , RVID)
            Return CBool(m_blnUseWPNSigner)
        End Get
    End Property
    ''' <summary>
    ''' Split on | with no trimming. An empty setting gives an empty list rather than Nothing.
    ''' </summary>
    Public ReadOnly Property NonDeliveredProcedures As List(Of String)
        Get
            If m_lstNonDeliveredProcedures Is Nothing Then
                Dim strList As String = GarnolioReadINI_RV("NonDeliveredProcedures", , RVID)
                If strList <> "" Then
                    m_lstNonDeliveredProcedures = New List(Of String)(strList.Split(New Char() {"|"c}))
                Else
                    m_lstNonDeliveredProcedures = New List(Of String)

                End If
            End If
            Return m_lstNonDeliveredProcedures
        End Get
    End Property

    ''' <summary>
    ''' Shared and uncached. Empty text gives NULLDATE; otherwise the result is today's date plus
    ''' the configured time of day, so 07:00:00 becomes today at 07:00.
    ''' </summary>
    Public Shared ReadOnly Property NonDeliveredProceduresStartTime As Date
        Get
            Dim strStartTime As String = GarnolioReadINI("NonDeliveredProceduresStartTime", "")
            If strStartTime = "" Then
                Return NULLDATE
            Else
                Dim dteStart As Date = SysNow
                dteStart = dteStart.Date
                Return dteStart.Add(TimeValue(strStartTime).TimeOfDay)
            End If
        End Get
    End Property

    ''' <summary>
    ''' "1" is the default handed to the read, and CIntNull converts the text once.
    ''' </summary>
    Public ReadOnly Property Rounding As Integer
        Get
            If m_intRounding Is Nothing Then
                m_intRounding = CIntNull(GarnolioReadINI_RV("Rounding", "1", RVID))

            End If

            Return CInt(m_intRounding)
        End Get
    End Property

    ''' <summary>
    ''' Same first-caller-decides default as AllowBID.
    ''' </summary>
    Public ReadOnly Property ImpacUseJoins(Optional pblnDefault As Boolean = True) As Boolean
        Get
            If m_blnImpacUseJoins Is Nothing Then
                m_blnImpacUseJoins = GarnolioReadINI_RV_Boolean("ImpacUseJoins", pblnDefault, RVID)
            End If
            Return CBool(m_blnImpacUseJoins)
        End Get
    End Property
    Public ReadOnly Property AllowTxForNonActive As Boolean
        Get
            If m_blnAllowTxForNonActive Is Nothing Then
                m_blnAllowTxForNonActive = GarnolioReadINI_RV_Boolean("AllowTxForNonActive", False, RVID)
            End If
            Return CBool(m_blnAllowTxForNonActive)
        End Get
    End Property

    ''' <summary>
    ''' "1" is the default handed to the read, and the result is kept as text.
    ''' </summary>
    Public ReadOnly Property CPQueryNumber_LANTIS As String
        Get
            If m_strCPQueryNumber_LANTIS Is Nothing Then m_strCPQueryNumber_LANTIS = CStrNull(GarnolioReadINI_RV("CPQueryNumber_LANTIS", "1", RVID))
            Return m_strCPQueryNumber_LANTIS
        End Get
    End Property

    Public ReadOnly Property FilePullRootPath As String
        Get
            If m_strFilePullRootPath Is Nothing Then m_strFilePullRootPath = GarnolioReadINI_RV("FilePullRootPath", , RVID)
            Return m_strFilePullRootPath
        End Get
    End Property

    ''' <summary>
    ''' FilePullFollowUp and FilePullEncounter default to False.
    ''' </summary>
    Public ReadOnly Property FilePullFollowUp As Boolean
        Get
            If m_blnFilePullFollowUp Is Nothing Then m_blnFilePullFollowUp = GarnolioReadINI_RV_Boolean("FilePullFollowUp", False, RVID)
            Return CBool(m_blnFilePullFollowUp)
        End Get
    End Property

    Public ReadOnly Property FilePullEncounter As Boolean
        Get
            If m_blnFilePullEncounter Is Nothing Then m_blnFilePullEncounter = GarnolioReadINI_RV_Boolean("FilePullEncounter", False, RVID)
            Return CBool(m_blnFilePullEncounter)
        End Get
    End Property


    Public ReadOnly Property ExplicitPatientSers As String
        Get
            If m_strExplicitPatientSers Is Nothing Then m_strExplicitPatientSers = GarnolioReadINI_RV("ExplicitPatientSers", , RVID)
            Return m_strExplicitPatientSers
        End Get
    End Property
    ''' <summary>
    ''' Uses the generic GarnolioReadINI_RV(Of Boolean) overload rather than
    ''' GarnolioReadINI_RV_Boolean, with False as its default.
    ''' </summary>
    Public ReadOnly Property AllowNULLStartDate As Boolean
        Get
            If m_blnAllowNULLStartDate Is Nothing Then m_blnAllowNULLStartDate = GarnolioReadINI_RV(Of Boolean)("AllowNULLStartDate", False, RVID)
            Return CBool(m_blnAllowNULLStartDate)
        End Get
    End Property
    Public ReadOnly Property VarianDeptID As String
        Get
            If m_strVarianDeptID Is Nothing Then m_strVarianDeptID = GarnolioReadINI_RV("VarianDeptID", , RVID)
            Return m_strVarianDeptID
        End Get
    End Property
    Public ReadOnly Property PullModality As Boolean
        Get
            If m_blnPullModality Is Nothing Then m_blnPullModality = GarnolioReadINI_RV_Boolean("PullModality", , RVID)
            Return CBool(m_blnPullModality)
        End Get
    End Property

    ''' <summary>
    ''' Charge_ImportPatIDFilter, ImportPatIDFilter and InstIDFilter are raw text with no default,
    ''' kept until reset.
    ''' </summary>
    Public ReadOnly Property Charge_ImportPatIDFilter As String
        Get
            If m_strCharge_ImportPatIDFilter Is Nothing Then m_strCharge_ImportPatIDFilter = GarnolioReadINI_RV("Charge_ImportPatIDFilter", , RVID)
            Return m_strCharge_ImportPatIDFilter
        End Get
    End Property

    Public ReadOnly Property ImportPatIDFilter As String
        Get
            If m_strImportPatIDFilter Is Nothing Then m_strImportPatIDFilter = GarnolioReadINI_RV("ImportPatIDFilter", , RVID)
            Return m_strImportPatIDFilter
        End Get
    End Property

    Public ReadOnly Property InstIDFilter As String
        Get
            If m_strInstIDFilter Is Nothing Then m_strInstIDFilter = GarnolioReadINI_RV("InstIDFilter", , RVID)
            Return m_strInstIDFilter
        End Get
    End Property
    ''' <summary>
    ''' Raw text with no default, kept until reset.
    ''' </summary>
    Public ReadOnly Property MOS_IgnoreMachIDs As String
        Get
            If m_strMOS_IgnoreMachIDs Is Nothing Then m_strMOS_IgnoreMachIDs = GarnolioReadINI_RV("MOS_IgnoreMachIDs", , RVID)
            Return m_strMOS_IgnoreMachIDs
        End Get
    End Property

    ''' <summary>
    ''' "IMRT Tx" is the default handed to the read.
    ''' </summary>
    Public ReadOnly Property IMRTIdentifier As String
        Get
            If m_strIMRTIdentifier Is Nothing Then m_strIMRTIdentifier = GarnolioReadINI_RV("IMRTIdentifier", "IMRT Tx", RVID)
            Return m_strIMRTIdentifier
        End Get
    End Property

    Public ReadOnly Property CalendarOnlyList As String
        Get
            If m_strCalendarOnlyList Is Nothing Then m_strCalendarOnlyList = GarnolioReadINI_RV("CalendarOnlyList", , RVID)
            Return m_strCalendarOnlyList
        End Get
    End Property


    Public ReadOnly Property ChargePullTest_Pat_ID_InList As String
        Get
            If m_strChargePullTest_Pat_ID_InList Is Nothing Then m_strChargePullTest_Pat_ID_InList = GarnolioReadINI_RV("ChargePullTest_Pat_ID_InList", , RVID)
            Return m_strChargePullTest_Pat_ID_InList
        End Get
    End Property

    ''' <summary>
    ''' A non-numeric value, including an empty one, is replaced by "-15" before conversion: "abc"
    ''' gives -15 and "30" gives 30. The result is cached.
    ''' </summary>
    Public ReadOnly Property ChargePullBufferMinutes As Integer
        Get
            If m_intChargePullBufferMinutes Is Nothing Then
                Dim strChargePullBufferMinutes As String = GarnolioReadINI_RV("ChargePullBufferMinutes", "-15", RVID)
                If Not IsNumeric(strChargePullBufferMinutes) Then strChargePullBufferMinutes = "-15"
                m_intChargePullBufferMinutes = CIntNull(strChargePullBufferMinutes)
            End If
            Return CInt(m_intChargePullBufferMinutes)
        End Get
    End Property

    Public ReadOnly Property PullMissedForEOTAndI As Boolean
        Get
            If m_blnPullMissedForEOTAndI Is Nothing Then m_blnPullMissedForEOTAndI = GarnolioReadINI_RV_Boolean("PullMissedForEOTAndI", , RVID)
            Return CBool(m_blnPullMissedForEOTAndI)
        End Get
    End Property

    ''' <summary>
    ''' The read is given no default; CIntNull converts the raw text once.
    ''' </summary>
    Public ReadOnly Property TestingPatID As Integer
        Get
            If m_intTestingPatID Is Nothing Then m_intTestingPatID = CIntNull(GarnolioReadINI_RV("TestingPatID", , RVID))
            Return CInt(m_intTestingPatID)
        End Get
    End Property

    ''' <summary>
    ''' "0" is the default handed to the read.
    ''' </summary>
    Public ReadOnly Property TimeZoneAdj As Integer
        Get
            If m_intTimeZoneAdj Is Nothing Then m_intTimeZoneAdj = CIntNull(GarnolioReadINI_RV("TimeZoneAdj", "0", RVID))
            Return CInt(m_intTimeZoneAdj)
        End Get

    End Property
    Public ReadOnly Property FillBlankSSN As Boolean
        Get
            If m_blnFillBlankSSN Is Nothing Then m_blnFillBlankSSN = GarnolioReadINI_RV_Boolean("FillBlankSSN", , RVID)
            Return CBool(m_blnFillBlankSSN)
        End Get
    End Property
    ''' <summary>
    ''' Reads UseUserDefID and falls back to the plural key UseUserDefIDs only when the first is
    ''' empty. CBoolNull gets False as its second argument.
    ''' </summary>
    Public ReadOnly Property UseUserDefID As Boolean
        Get
            If m_blnUseUserDefID Is Nothing Then
                Dim strTemp As String = GarnolioReadINI_RV("UseUserDefID", , RVID)
                If strTemp = "" Then strTemp = GarnolioReadINI_RV("UseUserDefIDs", , RVID)
                m_blnUseUserDefID = CBoolNull(strTemp, False)
            End If

            Return CBool(m_blnUseUserDefID)
        End Get
    End Property
    ''' <summary>
    ''' PrimaryIDTableAndCol holds a table and a column separated by |: "T|C" gives table T here and
    ''' column C from Impac_PrimaryIDColumn. The two properties each read and split the setting and
    ''' cache their part separately.
    ''' </summary>
    Public ReadOnly Property Impac_PrimaryIDTable As String
        Get
            If m_strImpacPrimaryIDTable Is Nothing Then
                Dim strTemp As String = GarnolioReadINI_RV("PrimaryIDTableAndCol", , RVID)
                Dim arrTemp As String() = strTemp.Split(New Char() {"|"c})
                m_strImpacPrimaryIDTable = arrTemp(0)

            End If

            Return m_strImpacPrimaryIDTable
        End Get
    End Property
    Public ReadOnly Property Impac_PrimaryIDColumn As String
        Get
            If m_strImpacPrimaryIDColumn Is Nothing Then
                Dim strTemp As String = GarnolioReadINI_RV("PrimaryIDTableAndCol", , RVID)
                Dim arrTemp As String() = strTemp.Split(New Char() {"|"c})
                ' Without a | the column is "", so a value of just "T" sets the table only.
                If arrTemp.Length > 1 Then m_strImpacPrimaryIDColumn = arrTemp(1) Else m_strImpacPrimaryIDColumn = ""
            End If
            Return m_strImpacPrimaryIDColumn
        End Get
    End Property


    ''' <summary>
    ''' Same split as the primary ID pair, using SecondaryIDTableAndCol.
    ''' </summary>
    Public ReadOnly Property Impac_SecondaryIDTable As String
        Get
            If m_strImpacSecondaryIDTable Is Nothing Then
                Dim strTemp As String = GarnolioReadINI_RV("SecondaryIDTableAndCol", , RVID)
                Dim arrTemp As String() = strTemp.Split(New Char() {"|"c})
                m_strImpacSecondaryIDTable = arrTemp(0)
            End If
            Return m_strImpacSecondaryIDTable
        End Get
    End Property
    Public ReadOnly Property Impac_SecondaryIDColumn As String
        Get
            If m_strImpacSecondaryIDColumn Is Nothing Then
                Dim strTemp As String = GarnolioReadINI_RV("SecondaryIDTableAndCol", , RVID)
                Dim arrTemp As String() = strTemp.Split(New Char() {"|"c})
                If arrTemp.Length > 1 Then m_strImpacSecondaryIDColumn = arrTemp(1) Else m_strImpacSecondaryIDColumn = ""
            End If
            Return m_strImpacSecondaryIDColumn
        End Get
    End Property
    ''' <summary>
    ''' Same split as the primary ID pair, using AcctIDTableAndCol.
    ''' </summary>
    Public ReadOnly Property Impac_AcctIDTable As String
        Get
            If m_strImpacAcctIDTable Is Nothing Then
                Dim strTemp As String = GarnolioReadINI_RV("AcctIDTableAndCol", , RVID)
                Dim arrTemp As String() = strTemp.Split(New Char() {"|"c})
                m_strImpacAcctIDTable = arrTemp(0)

            End If
            Return m_strImpacAcctIDTable
        End Get
    End Property
    Public ReadOnly Property Impac_AcctIDColumn As String
        Get
            If m_strImpacAcctIDColumn Is Nothing Then
                Dim strTemp As String = GarnolioReadINI_RV("AcctIDTableAndCol", , RVID)
                Dim arrTemp As String() = strTemp.Split(New Char() {"|"c})
                If arrTemp.Length > 1 Then
                    m_strImpacAcctIDColumn = arrTemp(1)
                Else
                    m_strImpacAcctIDColumn = ""
                End If

            End If
            Return m_strImpacAcctIDColumn
        End Get
    End Property
    ''' <summary>
    ''' Turns | into spaces and adds " ORDER BY " with a leading space, so the text can be appended
    ''' to a query: "colA|DESC" gives " ORDER BY colA DESC". An empty setting stays "", and no
    ''' clause is appended.
    ''' </summary>
    Public ReadOnly Property Impac_PrimaryIDOrderBy As String
        Get
            If m_strImpacPrimaryIDOrderBy Is Nothing Then
                m_strImpacPrimaryIDOrderBy = GarnolioReadINI_RV("PrimaryIDOrderBy", , RVID).Replace("|", " ")
                If m_strImpacPrimaryIDOrderBy <> "" Then m_strImpacPrimaryIDOrderBy = " ORDER BY " & m_strImpacPrimaryIDOrderBy
            End If
            Return m_strImpacPrimaryIDOrderBy
        End Get
    End Property
    ''' <summary>
    ''' Same transformation for SecondaryIDOrderBy; Impac_AcctIDOrderBy below does the same for
    ''' AcctIDOrderBy.
    ''' </summary>
    Public ReadOnly Property Impac_SecondaryIDOrderBy As String
        Get
            If m_strImpacSecondaryIDOrderBy Is Nothing Then
                m_strImpacSecondaryIDOrderBy = GarnolioReadINI_RV("SecondaryIDOrderBy", , RVID).Replace("|", " ")
                If m_strImpacSecondaryIDOrderBy <> "" Then m_strImpacSecondaryIDOrderBy = " ORDER BY " & m_strImpacSecondaryIDOrderBy
            End If
            Return m_strImpacSecondaryIDOrderBy
        End Get
    End Property

    Public ReadOnly Property Impac_AcctIDOrderBy As String
        Get
            If m_strImpacAcctIDOrderBy Is Nothing Then
                m_strImpacAcctIDOrderBy = GarnolioReadINI_RV("AcctIDOrderBy", , RVID).Replace("|", " ")
                If m_strImpacAcctIDOrderBy <> "" Then m_strImpacAcctIDOrderBy = " ORDER BY " & m_strImpacAcctIDOrderBy
            End If
            Return m_strImpacAcctIDOrderBy
        End Get
    End Property

    ''' <summary>
    ''' pblnDefault applies only on the first read, as with AllowBID.
    ''' </summary>
    Public ReadOnly Property UseTxLogForDoseCalc(Optional pblnDefault As Boolean = False) As Boolean
        Get
            If m_blnUseTxLogForDoseCalc Is Nothing Then m_blnUseTxLogForDoseCalc = GarnolioReadINI_RV_Boolean("UseTxLogForDoseCalc", pblnDefault, RVID)
            Return CBool(m_blnUseTxLogForDoseCalc)
        End Get
    End Property

    ''' <summary>
    ''' Generic Boolean read with False as its default.
    ''' </summary>
    Public ReadOnly Property ImportOnly As Boolean
        Get
            If m_blnImportOnly Is Nothing Then m_blnImportOnly = GarnolioReadINI_RV(Of Boolean)("ImportOnly", False, RVID)
            Return CBool(m_blnImportOnly)
        End Get
    End Property

    ''' <summary>
    ''' Split on commas with no trimming, so "a, b" gives "a" and " b". An empty setting gives one
    ''' empty entry, because String.Split on "" returns a single element.
    ''' </summary>
    Public ReadOnly Property ImportTableNames As List(Of String)
        Get
            If m_lstImportTableNames Is Nothing Then
                m_lstImportTableNames = New List(Of String)
                Dim strTableNames As String = GarnolioReadINI_RV("ImportTableNames", , RVID)
                m_lstImportTableNames.AddRange(strTableNames.Split(New Char() {","c}))

            End If
            Return m_lstImportTableNames
        End Get
    End Property


    ''' <summary>
    ''' The Dose and DosePull flags from here use the generic Boolean read.
    ''' Dose_FilterEmptyFractions defaults to True, and the others default to False.
    ''' </summary>
    Public ReadOnly Property AltTotalDosages As Boolean
        Get
            If m_blnAltTotalDosages Is Nothing Then m_blnAltTotalDosages = GarnolioReadINI_RV(Of Boolean)("AltTotalDosages", False, RVID)
            Return CBool(m_blnAltTotalDosages)
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True, unlike the neighbouring dose flags.
    ''' </summary>
    Public ReadOnly Property Dose_FilterEmptyFractions As Boolean
        Get
            If m_blnDose_FilterEmptyFractions Is Nothing Then
                m_blnDose_FilterEmptyFractions = GarnolioReadINI_RV(Of Boolean)("Dose_FilterEmptyFractions", True, RVID)
            End If
            Return CBool(m_blnDose_FilterEmptyFractions)
        End Get
    End Property

    Public ReadOnly Property Dose_FilterByRegDate As Boolean
        Get
            If m_blnDose_FilterByRegDate Is Nothing Then m_blnDose_FilterByRegDate = GarnolioReadINI_RV(Of Boolean)("Dose_FilterByRegDate", False, RVID)
            Return CBool(m_blnDose_FilterByRegDate)
        End Get
    End Property

    Public ReadOnly Property DosePull_AddSitesWithZeroDose As Boolean
        Get
            If m_blnDosePull_AddSitesWithZeroDose Is Nothing Then m_blnDosePull_AddSitesWithZeroDose = GarnolioReadINI_RV(Of Boolean)("DosePull_AddSitesWithZeroDose", False, RVID)
            Return CBool(m_blnDosePull_AddSitesWithZeroDose)
        End Get
    End Property

    ''' <summary>
    ''' Defaults to 30 through the generic Integer read.
    ''' </summary>
    Public ReadOnly Property Dose_DateRangeInterval As Integer
        Get
            If m_intDose_DateRangeInterval Is Nothing Then
                m_intDose_DateRangeInterval = GarnolioReadINI_RV(Of Integer)("Dose_DateRangeInterval", 30, RVID)
            End If
            Return CInt(m_intDose_DateRangeInterval)
        End Get
    End Property

    Public ReadOnly Property Dose_TrackCurrent As Boolean
        Get
            If m_blnDose_TrackCurrent Is Nothing Then
                m_blnDose_TrackCurrent = GarnolioReadINI_RV(Of Boolean)("Dose_TrackCurrent", False, RVID)
            End If
            Return CBool(m_blnDose_TrackCurrent)
        End Get
    End Property

    ''' <summary>
    ''' AssignInpatientLocation defaults to False; DefaultInpatientLocation below is raw text with
    ''' no default.
    ''' </summary>
    Public ReadOnly Property AssignInpatientLocation As Boolean
        Get
            If m_blnAssignInpatientLocation Is Nothing Then
                m_blnAssignInpatientLocation = GarnolioReadINI_RV(Of Boolean)("AssignInpatientLocation", False, RVID)
            End If
            Return CBool(m_blnAssignInpatientLocation)
        End Get
    End Property
    Public ReadOnly Property DefaultInpatientLocation As String
        Get
            If m_strDefaultInpatientLocation Is Nothing Then
                m_strDefaultInpatientLocation = GarnolioReadINI_RV("DefaultInpatientLocation", , RVID)
            End If
            Return m_strDefaultInpatientLocation
        End Get
    End Property

    Public ReadOnly Property Dose_UsingTxDates As Boolean
        Get
            If m_blnDose_UsingTxDates Is Nothing Then
                m_blnDose_UsingTxDates = GarnolioReadINI_RV(Of Boolean)("Dose_UsingTxDates", False, RVID)
            End If
            Return CBool(m_blnDose_UsingTxDates)
        End Get
    End Property

    ''' <summary>
    ''' Tests against "" rather than Nothing, and Nothing equals "" in Visual Basic. An empty
    ''' configured path is therefore read again on every call instead of being cached.
    ''' </summary>
    Public ReadOnly Property AccurayDICOMPath As String
        Get
            If m_strAccurayDICOMPath = "" Then m_strAccurayDICOMPath = GarnolioReadINI_RV("AccurayDICOMPath", , RVID)
            Return m_strAccurayDICOMPath
        End Get
    End Property

    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Public ReadOnly Property Disable As Boolean
        Get
            If m_blnDisable Is Nothing Then m_blnDisable = GarnolioReadINI_RV_Boolean("Disable", False, RVID)
            Return CBool(m_blnDisable)
        End Get
    End Property


    ''' <summary>
    ''' One entry of BlankNarrativeMapping: the narrative type and form text from the setting, plus
    ''' a procedure that is either parsed from the setting or looked up.
    ''' </summary>
    Structure strctBlankNarrativeForm
        Dim NarrativeType As String
        Dim NarrativeForm As String
        Dim Procedure As clsProcedures.eProcedureLookupID
    End Structure
    ''' <summary>
    ''' Parses the BlankNarrativeMapping setting once. Entries are separated by | and the fields
    ''' within an entry by ^, in the order key, type, optional form, optional procedure; "K^T" has
    ''' key K and type T.
    ''' </summary>
    Public ReadOnly Property BlankNarrativeMapping As Dictionary(Of String, strctBlankNarrativeForm)
        Get
            If m_dictBlankNarrativeMapping Is Nothing Then
                m_dictBlankNarrativeMapping = New Dictionary(Of String, strctBlankNarrativeForm)
                Dim strNarrativeMapping As String = GarnolioReadINI_RV("BlankNarrativeMapping", , RVID)
                If strNarrativeMapping <> "" Then
                    Dim arrTemplates As String() = strNarrativeMapping.Split(New Char() {"|"c})
                    For Each strtemplate In arrTemplates
                        ' Every entry needs at least a key and a type, because arrTemp(1) is read
                        ' unconditionally.
                        Dim arrTemp As String() = strtemplate.Split(New Char() {"^"c})
                        Dim strNF As String = arrTemp(0)
                        Dim objTemp As strctBlankNarrativeForm

                        objTemp = New strctBlankNarrativeForm
                        objTemp.NarrativeType = arrTemp(1)

                        If arrTemp.Length > 2 Then
                            objTemp.NarrativeForm = arrTemp(2)
                            If arrTemp.Length > 3 Then
                                ' With four or more fields, the fourth is parsed as an
                                ' eProcedureLookupID name or number. When the parse fails,
                                ' TryParse leaves Procedure at the enum's zero value.
                                [Enum].TryParse(Of clsProcedures.eProcedureLookupID)(arrTemp(3), objTemp.Procedure)
                            Else
                                ' With exactly three fields, the procedure comes from the form's
                                ' lngProcedureID. When that gives zero, tested here through
                                ' CByte(Nothing), the narrative type's lngDefaultProcedureID is
                                ' used instead.
                                objTemp.Procedure = CastToEnum(Of clsProcedures.eProcedureLookupID)(CIntNull(tblNarrForm_GetValue(objTemp.NarrativeType, objTemp.NarrativeForm, "lngProcedureID")))
                                If objTemp.Procedure = CByte(Nothing) Then
                                    objTemp.Procedure = CastToEnum(Of clsProcedures.eProcedureLookupID)(CIntNull(tblNarr_Type_GetValue(objTemp.NarrativeType, "lngDefaultProcedureID")))
                                End If
                            End If
                        Else
                            ' With only a key and a type, the type's lngDefaultProcedureID is used
                            ' directly.
                            objTemp.Procedure = CastToEnum(Of clsProcedures.eProcedureLookupID)(CIntNull(tblNarr_Type_GetValue(objTemp.NarrativeType, "lngDefaultProcedureID")))
                        End If


                        ' Dictionary.Add throws ArgumentException on a repeated key, so each key
                        ' may appear only once in the setting.
                        m_dictBlankNarrativeMapping.Add(strNF, objTemp)

                    Next
                End If

            End If
            Return m_dictBlankNarrativeMapping
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True.
    ''' </summary>
    Public ReadOnly Property SBRTUseG0340 As Boolean
        Get
            If m_blnSBRTUseG0340 Is Nothing Then m_blnSBRTUseG0340 = GarnolioReadINI_RV_Boolean("SBRTUseG0340", True, RVID)
            Return CBool(m_blnSBRTUseG0340)
        End Get
    End Property

    ''' <summary>
    ''' The key AltMosaiqPPQuery differs from the property name.
    ''' </summary>
    Public ReadOnly Property AlternateMosaiqPatientPullQuery As Boolean
        Get
            If m_blnAlternateMosaiqPatientPullQuery Is Nothing Then m_blnAlternateMosaiqPatientPullQuery = GarnolioReadINI_RV_Boolean("AltMosaiqPPQuery", , RVID)
            Return CBool(m_blnAlternateMosaiqPatientPullQuery)
        End Get
    End Property
    ''' <summary>
    ''' Reads the key RequirePrimID.
    ''' </summary>
    Public ReadOnly Property RequirePrimaryID As Boolean
        Get
            If m_blnRequirePrimaryID Is Nothing Then m_blnRequirePrimaryID = GarnolioReadINI_RV_Boolean("RequirePrimID", , RVID)
            Return CBool(m_blnRequirePrimaryID)
        End Get
    End Property
    ''' <summary>
    ''' Defaults to 50 through the generic Integer read.
    ''' </summary>
    Public ReadOnly Property InitialPullNumberPerBatch As Integer
        Get
            If m_intPatientPullPerBatch Is Nothing Then m_intPatientPullPerBatch = GarnolioReadINI_RV(Of Integer)("InitialPullNumberPerBatch", 50, RVID)
            Return CInt(m_intPatientPullPerBatch)
        End Get
    End Property
    ''' <summary>
    ''' Generic Date read; the result is unwrapped with CDate.
    ''' </summary>
    Public ReadOnly Property InitialPullCreationDate As Date
        Get
            If m_dteInitialPullCreationDate Is Nothing Then m_dteInitialPullCreationDate = GarnolioReadINI_RV(Of Date)("InitialPullCreationDate", #1/1/1900#, RVID)
            Return CDate(m_dteInitialPullCreationDate)
        End Get
    End Property

    ''' <summary>
    ''' IsInitialPatientPull uses the generic read with False; IsInitialSchedulePull below uses the
    ''' Boolean helper with no default.
    ''' </summary>
    Public ReadOnly Property IsInitialPatientPull As Boolean
        Get
            If m_blnInitialPatientPull Is Nothing Then m_blnInitialPatientPull = GarnolioReadINI_RV(Of Boolean)("IsInitialPatientPull", False, RVID)
            Return CBool(m_blnInitialPatientPull)
        End Get
    End Property

    ''' <summary>
    ''' Its field is reset along with the others in ResetCachedSettings.
    ''' </summary>
    Public ReadOnly Property IsInitialSchedulePull As Boolean
        Get
            If m_blnInitialSchedulePull Is Nothing Then m_blnInitialSchedulePull = GarnolioReadINI_RV_Boolean("IsInitialSchedulePull", , RVID)
            Return CBool(m_blnInitialSchedulePull)
        End Get
    End Property

    ''' <summary>
    ''' MapPatientsToCenterID and RVCenterID default to 0.
    ''' </summary>
    Public ReadOnly Property MapPatientsToCenterID As Integer
        Get
            If m_intMapPatientsToCenterID Is Nothing Then m_intMapPatientsToCenterID = GarnolioReadINI_RV(Of Integer)("MapPatientsToCenterID", 0, RVID)
            Return CInt(m_intMapPatientsToCenterID)
        End Get
    End Property

    Public ReadOnly Property RVUID As Integer
        Get
            ' RVID is both the default and the section, so an unset RVUID equals RVID: RVID 3
            ' gives 3.
            If m_intRVUID Is Nothing Then m_intRVUID = GarnolioReadINI_RV(Of Integer)("RVUID", RVID, RVID)
            Return CInt(m_intRVUID)
        End Get
    End Property
    Public ReadOnly Property RVCenterID As Integer
        Get
            If m_intRVCenterID Is Nothing Then m_intRVCenterID = GarnolioReadINI_RV(Of Integer)("RVCenterID", 0, RVID)
            Return CInt(m_intRVCenterID)
        End Get
    End Property

    ''' <summary>
    ''' TXLogHistorical and ChargeCapture_UseLeft5 default to False.
    ''' </summary>
    Public ReadOnly Property TXLogHistorical As Boolean
        Get
            If m_blnTXLogHistorical Is Nothing Then m_blnTXLogHistorical = GarnolioReadINI_RV(Of Boolean)("TXLogHistorical", False, RVID)
            Return CBool(m_blnTXLogHistorical)
        End Get
    End Property

    Public ReadOnly Property ChargeCapture_UseLeft5 As Boolean
        Get
            If m_blnChargeCapture_UseLeft5 Is Nothing Then m_blnChargeCapture_UseLeft5 = GarnolioReadINI_RV(Of Boolean)("ChargeCapture_UseLeft5", False, RVID)
            Return CBool(m_blnChargeCapture_UseLeft5)
        End Get
    End Property

    ''' <summary>
    ''' The keys use an underscore after SchedulePull. ComplexObjectStatus defaults to False and
    ''' SendUpdates to True.
    ''' </summary>
    Public ReadOnly Property SchedulePullComplexObjectStatus As Boolean
        Get
            If m_blnSchedulePullComplexObjectStatus Is Nothing Then m_blnSchedulePullComplexObjectStatus = GarnolioReadINI_RV(Of Boolean)("SchedulePull_ComplexObjectStatus", False, RVID)
            Return CBool(m_blnSchedulePullComplexObjectStatus)
        End Get
    End Property

    Public ReadOnly Property SchedulePullSendUpdates As Boolean
        Get
            If m_blnSchedulePullSendUpdates Is Nothing Then m_blnSchedulePullSendUpdates = GarnolioReadINI_RV(Of Boolean)("SchedulePull_SendUpdates", True, RVID)
            Return CBool(m_blnSchedulePullSendUpdates)
        End Get
    End Property

    Public ReadOnly Property ElectronsUseSessionFractionation As Boolean
        Get
            If m_blnElectronsUseSessionFractionation Is Nothing Then m_blnElectronsUseSessionFractionation = GarnolioReadINI_RV_Boolean("ElectronsUseSessionFractionation", , RVID)
            Return CBool(m_blnElectronsUseSessionFractionation)
        End Get
    End Property
    Public ReadOnly Property ValidateBID As Boolean
        Get
            If m_blnValidateBID Is Nothing Then m_blnValidateBID = GarnolioReadINI_RV_Boolean("ValidateBID", , RVID)
            Return CBool(m_blnValidateBID)
        End Get
    End Property


    ''' <summary>
    ''' Returns the field as it stands. The Aria-specific value is set only while RVSystem resolves,
    ''' so RVSystem must be read first or the initial MetersetPerGy is returned.
    ''' </summary>
    Public ReadOnly Property AriaTXLogRadiation_Meterset As String
        Get
            Return m_strAriaTXLogRadiation_Meterset
        End Get
    End Property

    ''' <summary>
    ''' Reads the key AllowHistoricSchedule.
    ''' </summary>
    Public ReadOnly Property SchedulePullAllowHistorical As Boolean
        Get
            If m_blnSchedulePullAllowHistorical Is Nothing Then m_blnSchedulePullAllowHistorical = GarnolioReadINI_RV_Boolean("AllowHistoricSchedule", , RVID)
            Return CBool(m_blnSchedulePullAllowHistorical)
        End Get
    End Property

    ''' <summary>
    ''' DO NOT USE
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property RunOnce_PatientAutkey As String
        Get
            If m_strPatientAutkey Is Nothing Then m_strPatientAutkey = GarnolioReadINI_Runonce("PatientAutKey")
            Return m_strPatientAutkey
        End Get
    End Property
    ''' <summary>
    ''' DO NOT USE
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property RunOnce_PatIDFilter As String
        Get
            If m_strPatIDFilter Is Nothing Then m_strPatIDFilter = GarnolioReadINI_Runonce("PatIDFilter")
            Return m_strPatIDFilter
        End Get
    End Property

    ''' <summary>
    ''' Uncached. The text needs at least three colon-separated parts: "06:30:15" gives 6 h 30 min
    ''' 15 s. Fewer parts throw IndexOutOfRangeException, and non-numeric parts fail in CInt.
    ''' </summary>
    Public ReadOnly Property FirstImportTimeStart As TimeSpan
        Get
            Dim strTemp As String = GarnolioReadINI_RVImport(Of String)("FirstImportTimeStart", "00:00:00")
            Dim arrTime As String() = strTemp.Split(New Char() {":"c})
            Return New TimeSpan(CInt(arrTime(0)), CInt(arrTime(1)), CInt(arrTime(2)))
        End Get
    End Property

    ''' <summary>
    ''' Same parsing, for LastImportTimeStart.
    ''' </summary>
    Public ReadOnly Property LastImportTimeStart As TimeSpan
        Get
            Dim strTemp As String = GarnolioReadINI_RVImport(Of String)("LastImportTimeStart", "00:00:00")
            Dim arrTime As String() = strTemp.Split(New Char() {":"c})
            Return New TimeSpan(CInt(arrTime(0)), CInt(arrTime(1)), CInt(arrTime(2)))
        End Get
    End Property

    Public ReadOnly Property ImportTimeBuffer As Integer
        Get
            ' The import settings come through GarnolioReadINI_RVImport, which is given no RVID
            ' here.
            If m_intImportTimeBuffer Is Nothing Then m_intImportTimeBuffer = GarnolioReadINI_RVImport(Of Integer)("ImportTimeBuffer", 15)
            Return CInt(m_intImportTimeBuffer)
        End Get
    End Property

    ''' <summary>
    ''' Defaults to False and is cached until reset.
    ''' </summary>
    Public ReadOnly Property SuppressImport As Boolean
        Get
            If m_blnSuppressImport Is Nothing Then m_blnSuppressImport = GarnolioReadINI_RVImport(Of Boolean)("SuppressImport", False)
            Return CBool(m_blnSuppressImport)
        End Get
    End Property


    ''' <summary>
    ''' Both testing flags read section 0 whatever RVID holds, and neither is cached.
    ''' </summary>
    Public ReadOnly Property TestingVarisFamily As Boolean
        Get
            Return GarnolioReadINI_RV_Boolean("TestingVarisFamily", False, 0)
        End Get
    End Property

    Public ReadOnly Property TestingImpacFamily As Boolean
        Get
            Return GarnolioReadINI_RV_Boolean("TestingImpacFamily", False, 0)
        End Get
    End Property

    Private m_blnTestingVarisFamily As Boolean
    Private m_blnTestingImpacFamily As Boolean

    ''' <summary>
    ''' Asks the RV database, through modPatientPull.FindColumn with RVSystem, whether Doctor has a
    ''' Degree column. RV must therefore be resolvable. The answer is kept until reset.
    ''' </summary>
    Public ReadOnly Property DoctorTableHasDegreeField As Boolean
        Get
            If m_blnDoctorHasDegreeField Is Nothing Then m_blnDoctorHasDegreeField = modPatientPull.FindColumn("Doctor", "Degree", RVSystem)
            Return CBool(m_blnDoctorHasDegreeField)
        End Get
    End Property

    ''' <summary>
    ''' Raw text with no default, kept until reset.
    ''' </summary>
    Public ReadOnly Property CenterRVIDMap As String
        Get
            If m_strCenterRVIDMap Is Nothing Then m_strCenterRVIDMap = GarnolioReadINI_RV("CenterRVIDMap", , RVID)
            Return m_strCenterRVIDMap
        End Get
    End Property

    ''' <summary>
    ''' Defaults to 1 through the generic Integer read.
    ''' </summary>
    Public ReadOnly Property CenterCount As Integer
        Get
            If m_intCenterCount Is Nothing Then m_intCenterCount = GarnolioReadINI_RV(Of Integer)("CenterCount", 1, RVID)
            Return CInt(m_intCenterCount)
        End Get
    End Property


    Public Property MyBackgroundWorker As BackgroundWorker
        Get
            Return m_BackgroundWorker
        End Get
        Set(value As BackgroundWorker)
            m_BackgroundWorker = value
        End Set
    End Property

    ''' <summary>
    ''' Asks tblOncoDB once per instance for the width of tblPatient.strPrimaryID; the value does
    ''' not depend on RVID.
    ''' </summary>
    Public ReadOnly Property PrimaryIDMaxLength As Integer
        Get
            If m_intPrimaryIDMaxLength Is Nothing Then
                m_intPrimaryIDMaxLength = clsDataAccess.ColMaxLength(clsDataAccess.enumDatabaseRef.tblOncoDB, "tblPatient", "strPrimaryID")
            End If
            Return CInt(m_intPrimaryIDMaxLength)

        End Get
    End Property

    ''' <summary>
    ''' Each member's value is fixed explicitly, so members must keep their numbers; a new member
    ''' takes the next free number after 33.
    ''' </summary>
    Public Enum eCapturedDates
        ClinicalConcept = 0
        Course = 1
        Field = 2
        FieldRefPoint = 3
        Patient = 4
        PlanSetup = 5
        RefPoint = 6
        RefPointHstry = 7
        TreatmentFieldHstry = 8
        ChargeCapture = 9
        Session = 10
        PatientPull = 11
        PatientPush = 12
        TxField = 13
        Fld_Hst = 14
        Dose_Hst = 15
        Site = 16
        CaptureSchedule = 17
        Machine = 18
        Activity = 19
        FilePull = 20
        AccountArchived = 21
        Radiation = 22
        RadiationRefPoint = 23
        Prescription = 24
        TFHFull = 25
        RadiationHstry = 26
        ExternalField = 27
        ExternalFieldCommonHstry = 28
        ExternalFieldHstry = 29
        DoseContribution = 30
        DoseConfig = 31
        EnergyMode = 32
        NonDeliveredProcedures = 33
    End Enum

    ''' <summary>
    ''' Same order as the routine flag properties GetPatientFromRV through PullPatientFiles; values
    ''' are implicit from 0.
    ''' </summary>
    Public Enum eRoutines
        GetPatientFromRV
        UpdatePatientAccountNumbers
        GetStageFromRV
        TransTXLogFromRV
        ProcessTXChargesFromRV
        GetScheduleFromRV
        PullPatientFIles
    End Enum

    ''' <summary>
    ''' Matches case-insensitively; ARIA11 and ARIA15 share VARIAN_SQL_ARIA11. There is no Case
    ''' Else, so an unmatched name returns eRVSystem's initial value, the enum's zero member, and a
    ''' Nothing pRV throws on ToUpper.
    ''' </summary>
    Public Shared Function GetRVSystem(pRV As String) As clsDataAccess.enumDatabaseRef
        Dim eRVSystem As clsDataAccess.enumDatabaseRef
        Select Case pRV.ToUpper
            Case "ARIA"
                eRVSystem = clsDataAccess.enumDatabaseRef.VARIAN_SQL_ARIA
            Case "ARIA10"
                eRVSystem = clsDataAccess.enumDatabaseRef.VARIAN_SQL_ARIA10
            Case "ARIA11", "ARIA15"
                eRVSystem = clsDataAccess.enumDatabaseRef.VARIAN_SQL_ARIA11
            Case "ELEKTA"
                eRVSystem = clsDataAccess.enumDatabaseRef.Elekta
            Case "IMPAC"
                eRVSystem = clsDataAccess.enumDatabaseRef.Impac_SQL
            Case "LANTIS"
                eRVSystem = clsDataAccess.enumDatabaseRef.LANTIS_SQL
            Case "MOSAIQ"
                eRVSystem = clsDataAccess.enumDatabaseRef.MOSAIQ
            Case "VARIS"
                eRVSystem = clsDataAccess.enumDatabaseRef.VARIAN_SQL_VARIS
            Case "ACCURAY"
                eRVSystem = clsDataAccess.enumDatabaseRef.Accuray
        End Select
        Return eRVSystem
    End Function


    ''' <summary>
    ''' Builds the time left until today's StartTime and splits it into hours, minutes and seconds.
    ''' Only values above 1 get plural labels, so a start of 22:00:00 at 20:15:30 gives ("hour",1),
    ''' ("mins",44), ("secs",30).
    ''' </summary>
    Public Shared Function GetStartCountDown() As List(Of KeyValuePair(Of String, Integer))
        Dim lstStartCountDown As New List(Of KeyValuePair(Of String, Integer))

        ' The tick difference against server now becomes a Date whose time part is the interval.
        ' When now is already past StartTime, the ticks are negative and the Date constructor
        ' throws ArgumentOutOfRangeException.
        Dim dteStartTimeCountDown As New Date(StartTime.Ticks - SysNow(clsSharedMethod.eSysDateType.Server).Ticks)

        With lstStartCountDown
            .Add(New KeyValuePair(Of String, Integer)(CStrNull(IIf((dteStartTimeCountDown.Hour > 1), "hours", "hour"), ""), dteStartTimeCountDown.Hour))
            .Add(New KeyValuePair(Of String, Integer)(CStrNull(IIf((dteStartTimeCountDown.Minute > 1), "mins", "min"), ""), dteStartTimeCountDown.Minute))
            .Add(New KeyValuePair(Of String, Integer)(CStrNull(IIf((dteStartTimeCountDown.Second > 1), "secs", "sec"), ""), dteStartTimeCountDown.Second))
        End With
        Return lstStartCountDown

    End Function


    ''' <summary>
    ''' Sets the cached fields back to Nothing, so the next read of each property goes back to the
    ''' settings. RVID is kept, so the same section is read again. Members that read on every call
    ''' need no entry here.
    ''' </summary>
    Public Sub ResetCachedSettings()
        m_strRV = Nothing
        ' Clearing m_eRV together with m_strRV makes the next RVSystem read run GetRVSystem on a
        ' freshly read RV and set the meterset text again.
        m_eRV = Nothing
        m_strRVDatabaseName = Nothing
        m_strRVSecondDatabaseName = Nothing
        m_strConnString = Nothing
        m_blnUseASEConnection = Nothing
        m_strDSN = Nothing
        m_strDriver = Nothing
        m_strServerName = Nothing
        m_strOwner = Nothing
        m_strUserName = Nothing
        m_strPassword = Nothing
        m_strPort = Nothing
        m_strTimeout = Nothing
        m_strIntegrated = Nothing

        m_strOCField = Nothing

        m_strOCFieldBU = Nothing
        m_strRVField = Nothing
        m_strRVFieldBU = Nothing

        m_blnAllowBlock = Nothing
        m_blnAllowPort = Nothing
        m_blnAllowBID = Nothing
        m_blnAllowElectron = Nothing
        m_blnExportEcart = Nothing
        m_blnAllowIsodose = Nothing
        m_blnAllowProton = Nothing
        m_blnAllowSBRT = Nothing
        m_blnImportAttending = Nothing
        m_blnImportRefPhys = Nothing
        m_blnImportRefPhysWithMnemonic = Nothing
        m_strMosaiqVersion = Nothing
        m_blnHDRBrachyTx = Nothing
        m_blnSBRTTxOnly = Nothing
        m_strCaptureAdditionalCPTs = Nothing

        m_lstSendMessagePatientStatus = Nothing
        m_blnWriteDosage = Nothing

        m_blnTrackingDailyDose = Nothing

        m_blnUseClinConTable = Nothing

        m_blnUseDoseSnapshot = Nothing

        m_blnCancelSuppressedSchedules = Nothing
        m_blnForceArea1 = Nothing
        m_strRefPointIDFilter = Nothing
        m_blnSuppressSuperDebug = Nothing
        m_strIgnoreSSNs = Nothing
        m_strPatID1List = Nothing
        m_strRVAcctNumField = Nothing
        m_strRVPrimaryIDField = Nothing
        m_strRVSecondaryIDField = Nothing

        m_blnFieldsByPlanSetupID = Nothing
        m_blnBlankNarrReadyForPhys = Nothing
        m_blnChargesUseOncologistFlag = Nothing
        m_lstChargesAriaActivityCodeFilter = Nothing
        m_strUserReqCPTs = Nothing
        m_blnUseWPNSigner = Nothing
        m_lstNonDeliveredProcedures = Nothing
        m_intRounding = Nothing
        m_blnPullInsurance = Nothing
        m_blnImpacUseJoins = Nothing
        m_blnAllowTxForNonActive = Nothing
        m_strCPQueryNumber_LANTIS = Nothing
        m_strFUDateRange = Nothing
        m_strGenericFileName = Nothing
        m_strFilePullServerName = Nothing
        m_strFilePullRootPath = Nothing
        m_blnFilePullFollowUp = Nothing
        m_blnFilePullEncounter = Nothing
        m_strEncounterDateRange = Nothing
        m_strExplicitPatientSers = Nothing
        m_blnPullModality = Nothing
        m_strCharge_ImportPatIDFilter = Nothing
        m_strInstIDFilter = Nothing
        m_strMOS_IgnoreMachIDs = Nothing
        m_strIMRTIdentifier = Nothing
        m_strCalendarOnlyList = Nothing
        m_strChargePullTest_Pat_ID_InList = Nothing
        m_blnPullMissedForEOTAndI = Nothing
        m_intChargePullBufferMinutes = Nothing
        m_intTestingPatID = Nothing
        m_blnSuspendInpatient = Nothing
        m_intTimeZoneAdj = Nothing
        m_strPatientAutkey = Nothing
        m_strPatIDFilter = Nothing
        m_strTxLog_PatSer = Nothing
        m_strTxLog_QAFilterString = Nothing
        m_blnFillBlankSSN = Nothing
        m_blnUseUserDefID = Nothing
        m_blnImpacUsesOCTables = Nothing
        m_blnCalculateCharges = Nothing
        m_intCommandTimeout = Nothing

        m_strImpacPrimaryIDTable = Nothing
        m_strImpacPrimaryIDColumn = Nothing
        m_strImpacSecondaryIDTable = Nothing
        m_strImpacSecondaryIDColumn = Nothing
        m_strImpacAcctIDTable = Nothing
        m_strImpacAcctIDColumn = Nothing
        m_strImpacPrimaryIDOrderBy = Nothing
        m_strImpacSecondaryIDOrderBy = Nothing
        m_strImpacAcctIDOrderBy = Nothing

        m_blnProcessTXChargesFromRV = Nothing
        m_blnTransTXLogFromRV = Nothing
        m_blnGetScheduleFromRV = Nothing
        m_blnGetPatientFromRV = Nothing
        m_blnGetStageFromRV = Nothing
        m_blnUpdatePatientAccountNumbers = Nothing
        m_blnGenerateSSNs = Nothing
        m_blnMapToDeptID = Nothing
        m_blnUseTxLogForDoseCalc = Nothing
        m_intImportTimeBuffer = Nothing

        m_blnSuppressImport = Nothing
        m_blnImportOnly = Nothing
        ' Clear empties the list for any caller still holding the reference ImportTableNames
        ' returned, before the field is dropped.
        If m_lstImportTableNames IsNot Nothing Then
            m_lstImportTableNames.Clear()
            m_lstImportTableNames = Nothing
        End If

        m_strImportPatIDFilter = Nothing
        m_blnElectronsCalendarOnly = Nothing
        m_blnElectronUseOnly = Nothing
        m_blnAltTotalDosages = Nothing
        m_blnDose_FilterEmptyFractions = Nothing
        m_blnDose_FilterByRegDate = Nothing
        m_blnDosePull_AddSitesWithZeroDose = Nothing
        m_intDose_DateRangeInterval = Nothing
        m_blnDose_TrackCurrent = Nothing
        m_blnAllowNULLStartDate = Nothing
        m_blnAssignInpatientLocation = Nothing
        m_blnDose_UsingTxDates = Nothing
        m_strAccurayDICOMPath = Nothing
        m_strAllowBlock_SkipActivityCategory = Nothing
        m_blnDisable = Nothing
        m_dictBlankNarrativeMapping = Nothing

        m_blnSBRTUseG0340 = Nothing
        m_blnAlternateMosaiqPatientPullQuery = Nothing
        m_blnRequirePrimaryID = Nothing
        m_intPatientPullPerBatch = Nothing
        m_blnInitialPatientPull = Nothing


        m_intMapPatientsToCenterID = Nothing
        m_blnRVOverlap = Nothing
        m_blnCreateOncochartResourceProcedures = Nothing

        m_intRVCenterID = Nothing
        m_intRVUID = Nothing
        m_intPrimaryIDMaxLength = Nothing
        m_blnTXLogHistorical = Nothing
        m_blnUseDailyLogs = Nothing
        m_blnChargeCapture_UseLeft5 = Nothing
        m_dteInitialPullCreationDate = Nothing
        m_blnSchedulePullComplexObjectStatus = Nothing
        m_blnSchedulePullSendUpdates = Nothing
        m_blnElectronsUseSessionFractionation = Nothing
        m_strDefaultInpatientLocation = Nothing
        m_blnValidateBID = Nothing
        ' Restored to its initializer rather than Nothing, because AriaTXLogRadiation_Meterset
        ' returns it without a lazy read.
        m_strAriaTXLogRadiation_Meterset = "MetersetPerGy"
        m_blnDoctorHasDegreeField = Nothing
        m_strCenterRVIDMap = Nothing
        m_intCenterCount = Nothing
        m_blnSchedulePullAllowHistorical = Nothing
        m_blnInitialSchedulePull = Nothing
        m_strVarianDeptID = Nothing
    End Sub

    ''' <summary>
    ''' Only RVID is set here; every other value is resolved lazily on first read, so the section
    ''' must be right from the start, or ResetCachedSettings must follow any later change.
    ''' </summary>
    Public Sub New(pintRVID As Integer)
        RVID = pintRVID

    End Sub

End Class
