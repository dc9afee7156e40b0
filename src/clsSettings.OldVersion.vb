' Holds the connection details and runtime options for one RV system. Connection values such as
' ConnectionString, DSN and Password are plain fields that stay Nothing until a caller assigns
' them. PremadeConnectionString, the sleep and window times, the per-system field names and the
' routine flags instead go back to the GarnoLio settings on every read, so edits to the settings
' show up without a new instance. Every per-system read passes section 0 whatever RVID holds.
' RVSystem decides RVFamily, and RVFamily picks the default patient ID column in RVIDField, so
' RVSystem must be assigned before either is read. GetRVSystem turns a system name into the
' enumDatabaseRef value a caller can assign to RVSystem.
Imports onco.data.clsDataAccess
Imports onco.data.clsApp
Imports onco.data.clsSharedMethod
Imports onco.presentation.clsXML
Imports onco.presentation.clsMapping

Public Class clsSettings
    Public Const TNAME_DATABASE As String = "database"
    Public Const TNAME_ROUTINES As String = "routines"
    Public Const TNAME_SETTIGNS As String = "settings"

#Region "Internal Class variables for persistance"
    ''' <summary>
    ''' Set only through RVSystem. Until it is assigned it holds enumDatabaseRef's zero member, and
    ''' RVFamily and RVIDField branch on it.
    ''' </summary>
    Private m_eRV As enumDatabaseRef 'the RVSystem enum
    Private m_iRVID As Int32
    Private m_sRV As String 'the RVSystem string name
    Private m_sRVDatabaseName As String 'name of the Varis database or instance name
    Private m_sRVSecondDatabaseName As String 'name of the Varis database or instance name
    Private m_sConnString As String ' the RV connstring
    Private m_sDSN As String
    Private m_sDriver As String
    Private m_sServerName As String
    Private m_sOwner As String
    Private m_sUserName As String
    Private m_sPassword As String
    Private m_sPort As String
    Private m_sTimeout As String
    Private m_sIntegrated As String
    Private m_bUseASEConnection As Boolean
    Private m_sOCField As String
    Private m_sRVField As String
    Private m_sFilePullFromLoc As String
    Private m_iFilePullEMRNode As Integer
    ''' <summary>
    ''' FilePullStopTime reads this when the configured stop time is unset: it appends this value as
    ''' text to today's date and parses the result again.
    ''' </summary>
    Private m_dFilePullStopTime As DateTime
    ''' <summary>
    ''' Stays Nothing until OncochartIDFieldBU is first read or set. The getter fills it once from
    ''' ID_Fld_OC_Backup and keeps that value for the life of the instance.
    ''' </summary>
    Private m_sOCFieldBU As String 'the backup field used for the RVSystem ID
    Private m_sRVFieldBU As String 'the backup field used for the RVSystem ID
    ''' <summary>
    ''' After the first get of RVPrimIDField this is never empty, because the getter writes the SQL
    ''' literal '' back into it.
    ''' </summary>
    Private m_sRVPrimIDField As String 'the field that stores the RV Patient ID
    Private m_sRVSecField As String 'the field that stores the secondary ID
    Private m_sRVAcctNumField As String 'the field that stores the Acct Number
    Private m_oADODBStruct As strctADODB

#Region "Routine settings"
  'Generic
    Private m_blnGenerateSSNs As Boolean 'For mapping routines that generate SSNs. 0 means do not generate, everything else will generate where possible.
    Private m_blnCalculateCharges As Boolean 'Does routine allow calculation of charges?
    Private m_blnMapToDeptID As Boolean 'Does routine allow mapping to RV Dept ID?
    Private m_blnImpacUsesOCTables As Boolean 'Does routine allow using OC tables for mapping to Impac Sites?
    Private m_blnPullFiles As Boolean ''Does routine pull patient files

    Private m_blnGetPatientFromRV As Boolean 'does routine get Secondary IDs/Pat Acct Nums? Only Varis
    Private m_blnUpdatePatientAccountNumbers As Boolean 'does routine get Secondary IDs/Pat Acct Nums? Only Varis
    Private m_blnGetStageFromRV As Boolean ' does routine get stage data from RV. Only Varis
    Private m_blnTransTXLogFromRV As Boolean ' Does routine import all patients listed in TXLSartup2 table? Only Varis
    Private m_blnProcessTXChargesFromRV As Boolean 'Does routine get txCharges from RV. Only Varis
    Private m_blnGetScheduleFromRV As Boolean 'Does routine get Schedule from RV. Only Varis

    'TESTING
    Private m_blnTestingVarisFamily As Boolean
    Private m_blnTestingImpacFamily As Boolean

#End Region

#End Region

    ''' <summary>
    ''' Members take implicit values from 0 upward in declaration order. Inserting a member anywhere
    ''' but the end renumbers every member after it.
    ''' </summary>
    Public Enum eCapturedDates
        ClinCon
        Course
        Field
        FieldRefPt
        Patient
        PlanSetup
        RefPoint
        RefPointHstry
        TreatmentFieldHstry
        ChargeCapture
        Session
        PatientPull
        PatientPush
        TxField
        FieldHstry
        DoseHstry
        Site
        CaptureSched
        Machine
        Activity
        FilePull
        AccountArchived
        Radiation
        RadiationRefPoint
        Prescription
        TFHFull
        RadiationHstry
        ExternalField
        ExternalFieldCommonHstry
        ExternalFieldHstry
        DoseContribution
        DoseConfig
        EnergyMode
    End Enum

    ''' <summary>
    ''' One member per routine flag property in the Routine settings region, in the same order as
    ''' those properties.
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
    ''' VarisFamily is the zero member, so it is also what RVFamily yields for a system that none of
    ''' its Case branches names.
    ''' </summary>
    Public Enum eRVFamily
        VarisFamily
        ImpacFamily
        Elekta
    End Enum

#Region "Connection strings"

    ''' <summary>
    ''' The properties from here through Integrated are plain stored values. Nothing is read from
    ''' the settings, so each one returns Nothing until a caller assigns it.
    ''' </summary>
    Public Property RVDatabaseName() As String
        Get
            Return m_sRVDatabaseName
        End Get
        Set(ByVal value As String)
            m_sRVDatabaseName = value
        End Set
    End Property
    Public Property RVDatabaseNameSecondary() As String
        Get
            Return m_sRVSecondDatabaseName
        End Get
        Set(ByVal value As String)
            m_sRVSecondDatabaseName = value
        End Set
    End Property


    Public Property ConnectionString() As String
        Get
            Return m_sConnString
        End Get
        Set(value As String)
            m_sConnString = value
        End Set
    End Property
    Public Property UseASEConnection() As Boolean
        Get
            Return m_bUseASEConnection
        End Get
        Set(value As Boolean)
            m_bUseASEConnection = value
        End Set
    End Property
    Public Property DSN() As String
        Get
            Return m_sDSN
        End Get
        Set(value As String)
            m_sDSN = value
        End Set
    End Property

    Public Property Driver() As String
        Get
            Return m_sDriver
        End Get
        Set(value As String)
            m_sDriver = value
        End Set
    End Property

    Public Property ServerName() As String
        Get
            Return m_sServerName
        End Get
        Set(value As String)
            m_sServerName = value
        End Set
    End Property

    Public Property Owner() As String
        Get
            Return m_sOwner
        End Get
        Set(value As String)
            m_sOwner = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_sUserName
        End Get
        Set(value As String)
            m_sUserName = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_sPassword
        End Get
        Set(value As String)
            m_sPassword = value
        End Set
    End Property

    Public Property Port() As String
        Get
            Return m_sPort
        End Get
        Set(value As String)
            m_sPort = value
        End Set
    End Property
    Public Property Timeout() As String
        Get
            Return m_sTimeout
        End Get
        Set(value As String)
            m_sTimeout = value
        End Set
    End Property

    Public Property Integrated() As String
        Get
            Return m_sIntegrated
        End Get
        Set(value As String)
            m_sIntegrated = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike ConnectionString, which only returns what was assigned, this reads the "string" key
    ''' on every call, always for section 0. The result goes through CStrNull with "" as its second
    ''' argument.
    ''' </summary>
    Public ReadOnly Property PremadeConnectionString() As String
        Get
            Return CStrNull(GarnoLio.GarnolioReadINI_RVDB("string", "", 0), "")
        End Get
    End Property

#End Region

#Region "MinuteSleep Properties"

    ''' <summary>
    ''' Re-reads SleepTimeInMinutes on every access, with "15" as the second argument of the read.
    ''' Val keeps only the leading number, so "10 min" gives 10 and text with no leading digits
    ''' gives 0.
    ''' </summary>
    Public ReadOnly Property SleepTime() As Integer
        Get
            Return CIntNull(Val(GarnoLio.GarnolioReadINI("SleepTimeInMinutes", "15")), 0)
        End Get
    End Property

    ''' <summary>
    ''' Shared copy of the SleepTime lookup, for callers without an instance. It must use the same
    ''' key and default as SleepTime and SleepTimeInMilliseconds.
    ''' </summary>
    Public Shared ReadOnly Property SleepTimeInMinutes() As Integer
        Get
            Return CIntNull(Val(GarnoLio.GarnolioReadINI("SleepTimeInMinutes", "15")), 0)
        End Get
    End Property

    Public ReadOnly Property SleepTimeInMilliseconds() As Integer
        Get
            Dim MM As Integer = CIntNull(Val(GarnoLio.GarnolioReadINI("SleepTimeInMinutes", "15")), 0)
            ' At 60000 milliseconds per minute, 15 becomes 900000. More than 35791 minutes pushes
            ' the product past the Integer range.
            Dim MS As Integer = CIntNull(MM * 60000, 0)
            Return MS
        End Get
    End Property

    ''' <summary>
    ''' Not cached. The result starts as EarliestCaptureDate; when EarliestCaptureDays is anything
    ''' but -1, it is raised so it is no earlier than the server date minus that many days.
    ''' </summary>
    Public ReadOnly Property EarliestChargeCaptureDate As Date
        Get
            Dim dtResult As Date
            Dim lngValue As Long
            Dim strValue As String

            Try
                strValue = CStrNull(GarnoLio.GarnolioReadINI("EarliestCaptureDate", "1/1/1990"), "")
                lngValue = CLngNull(GarnoLio.GarnolioReadINI("EarliestCaptureDays", "-1"), 0)

                ' When IsDate rejects the text, dtResult keeps Date's default, the earliest
                ' representable date, so a set EarliestCaptureDays alone decides the result.
                If IsDate(strValue) Then dtResult = CDateNull(strValue, #1/1/1900#)
                If lngValue <> -1 Then
                    ' Math.Abs makes 90 and -90 both mean 90 days back. A configured date older
                    ' than server date minus 90 days is replaced by that bound; a newer configured
                    ' date is kept.
                    If dtResult < DateAdd(DateInterval.Day, -1 * Math.Abs(lngValue), SysDate(eSysDateType.Server)) Then dtResult = DateAdd(DateInterval.Day, -1 * Math.Abs(lngValue), SysDate(eSysDateType.Server))
                End If

            Catch ex As Exception
                GarnoLio.LogError(ex, "clsSettings", "EarliestChargeCaptureDate", "", "Returning the date value for tomorrow so that the routine does not pull using an incorrect date")
                ' Any exception in the reads or conversions above ends here. This path uses local
                ' time, while the normal path compares against the server date.
                dtResult = CDateNull(SysNow(eSysDateType.Local).AddDays(1), #1/1/1900#)
            End Try

            Return dtResult
        End Get
    End Property

    Public ReadOnly Property ForcePull() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_Setting("ForcePull", False)
        End Get
    End Property

    ''' <summary>
    ''' Joins today's local date with the time of day from WindowTimeStart, so the value moves to
    ''' the next day at each midnight. TimeValue throws on text it cannot read as a time, and
    ''' nothing here catches that.
    ''' </summary>
    Public Shared ReadOnly Property StartTime() As DateTime
        Get
            Dim dtStart As DateTime
            Dim dtResult As DateTime
            Dim strStartTime As String

            strStartTime = CStrNull(GarnoLio.GarnolioReadINI("WindowTimeStart", "00:00:00"), "")
            dtStart = TimeValue(strStartTime)
            Dim ts As TimeSpan

            ' Turning now into text and parsing it back with DateValue drops the time part. This
            ' relies on ToString and DateValue using the same culture format.
            dtResult = DateValue(SysNow(eSysDateType.Local).ToString)
            ts = New TimeSpan(dtStart.Hour, dtStart.Minute, dtStart.Second)
            dtResult = dtResult.Add(ts)
            Return dtResult
        End Get
    End Property

    ''' <summary>
    ''' Built the same way as StartTime, from WindowTimeStop with "23:59:00" as its second argument.
    ''' A window that crosses midnight gives a StopTime earlier than StartTime on the same day.
    ''' </summary>
    Public Shared ReadOnly Property StopTime() As DateTime
        Get
            Dim dtResult As DateTime
            Dim dtStop As DateTime
            Dim strStopTime As String

            strStopTime = CStrNull(GarnoLio.GarnolioReadINI("WindowTimeStop", "23:59:00"), "")
            dtStop = TimeValue(strStopTime)
            'bring dtResults up to system time, kill its seconds and miliseconds

            Dim ts As TimeSpan 'A period of time, expressed as the number of days, hours, minutes, seconds, and milliseconds
            dtResult = DateValue(SysNow(eSysDateType.Local).ToString)
            ts = New TimeSpan(dtStop.Hour, dtStop.Minute, dtStop.Second)
            dtResult = dtResult.Add(ts)
            Return dtResult
        End Get
    End Property

    ''' <summary>
    ''' Splits StartTime itself into hour, minute and second entries, each with a label; this is the
    ''' clock time, not the time remaining. Only values above 1 get plural labels, so 06:01:00 gives
    ''' ("hours",6), ("min",1), ("sec",0).
    ''' </summary>
    Public Shared Function GetStartCountDown() As List(Of KeyValuePair(Of String, Integer))
        Dim dtValue As DateTime
        Dim objList As New List(Of KeyValuePair(Of String, Integer))

        dtValue = StartTime
        Dim strItem As String

        strItem = CStrNull(IIf(dtValue.Hour > 1, "hours", "hour"), "")
        objList.Add(New KeyValuePair(Of String, Integer)(strItem, dtValue.Hour))

        strItem = CStrNull(IIf(dtValue.Minute > 1, "mins", "min"), "")
        objList.Add(New KeyValuePair(Of String, Integer)(strItem, dtValue.Minute))

        strItem = CStrNull(IIf(dtValue.Second > 1, "secs", "sec"), "")
        objList.Add(New KeyValuePair(Of String, Integer)(strItem, dtValue.Second))

        Return objList

    End Function

#End Region

#Region "RV and Oncochart defaults"

    '----------------Desired Mapping--------------------
    'LOC_ID ---------------RadiationCode
    '
    Public Property RVID() As Int32
        Get
            Return m_iRVID
        End Get
        Set(ByVal value As Int32)
            m_iRVID = value
        End Set
    End Property

    ''' <summary>
    ''' A system value that none of the Case branches names falls off the end of the getter, which
    ''' in Visual Basic returns eRVFamily's default, VarisFamily.
    ''' </summary>
    Public ReadOnly Property RVFamily() As eRVFamily
        Get

            Select Case Me.RVSystem
                Case enumDatabaseRef.Aria, enumDatabaseRef.Aria10, enumDatabaseRef.Aria11, enumDatabaseRef.Varis
                    Return eRVFamily.VarisFamily
                Case enumDatabaseRef.Impac, enumDatabaseRef.Lantis, enumDatabaseRef.Mosaiq
                    Return eRVFamily.ImpacFamily
                Case enumDatabaseRef.Elekta
                    Return eRVFamily.Elekta
            End Select


        End Get
    End Property
    Public Property RVSystem() As enumDatabaseRef
        Get
            Return m_eRV
        End Get
        Set(ByVal value As enumDatabaseRef)
            m_eRV = value
        End Set
    End Property
    Public Property RV() As String
        Get
            Return m_sRV
        End Get
        Set(ByVal value As String)
            m_sRV = value
        End Set
    End Property

    ''' <summary>
    ''' Read on every call, unlike OncochartIDFieldBU, which keeps its first read.
    ''' </summary>
    Public ReadOnly Property OncochartIDField() As String
        Get
            Return CStrNull(GarnoLio.GarnoLioReadINI_RV("ID_Fld_OC", "strPrimaryID", 0), "")
        End Get
    End Property

    Public Property OncochartIDFieldBU() As String
        Get
            ' Only Nothing triggers the read. An empty string assigned through the setter is
            ' returned as it is and is never replaced.
            If m_sOCFieldBU Is Nothing Then m_sOCFieldBU = CStrNull(GarnoLio.GarnoLioReadINI_RV("ID_Fld_OC_Backup", "strSecondaryID", 0), "")
            Return m_sOCFieldBU
        End Get
        Set(ByVal value As String)
            m_sOCFieldBU = value
        End Set
    End Property

    Public ReadOnly Property RVIDField() As String
        Get
            ' The default column depends on RVFamily, so RVSystem must be set first: an
            ' Impac-family system such as Mosaiq defaults to "IDA", and any other family defaults
            ' to "PatientId".
            Dim strDefaultField As String = CStrNull(IIf(Me.RVFamily = eRVFamily.ImpacFamily, "IDA", "PatientId"), "''")
            Return CStrNull(GarnoLio.GarnoLioReadINI_RV("ID_Fld_RV", strDefaultField, 0), "")
        End Get
    End Property

    Public Property RVIDFieldBU() As String
        Get
            ' Same one-time fill as OncochartIDFieldBU, but an empty string is the second argument
            ' of the read.
            If m_sRVFieldBU Is Nothing Then m_sRVFieldBU = CStrNull(GarnoLio.GarnoLioReadINI_RV("ID_Fld_RV_Backup", "", 0), "")
            Return m_sRVFieldBU
        End Get
        Set(ByVal value As String)
            m_sRVFieldBU = value
        End Set
    End Property

    Public Property RVPrimIDField() As String
        Get
            ' Nothing compares equal to "" in Visual Basic, so an unset field also becomes ''
            ' here. The getter therefore changes the field it reads.
            If m_sRVPrimIDField = "" Then m_sRVPrimIDField = "''"
            Return m_sRVPrimIDField
        End Get
        Set(ByVal value As String)
            m_sRVPrimIDField = value
        End Set
    End Property

    ''' <summary>
    ''' Same substitution of '' for an empty or unset value as RVPrimIDField. RVAcctNumField below
    ''' does the same.
    ''' </summary>
    Public Property RVSecondIDField() As String
        Get
            If m_sRVSecField = "" Then m_sRVSecField = "''"
            Return m_sRVSecField
        End Get
        Set(ByVal value As String)
            m_sRVSecField = value
        End Set
    End Property

    Public Property RVAcctNumField() As String
        Get
            If m_sRVAcctNumField = "" Then m_sRVAcctNumField = "''"
            Return m_sRVAcctNumField
        End Get
        Set(ByVal value As String)
            m_sRVAcctNumField = value
        End Set
    End Property

    ''' <summary>
    ''' This flag and the ones after it call GarnolioReadINI_RV_Setting with False and section 0 on
    ''' every access; none of them is cached.
    ''' </summary>
    Public ReadOnly Property GenerateSSNs() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("GenerateSSNs", False, 0)
        End Get
    End Property
    Public ReadOnly Property CalculateCharges() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("CalculateCharges", False, 0)
        End Get
    End Property
    Public ReadOnly Property MapToDeptID() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("UseDeptID", False, 0)
        End Get
    End Property
    Public ReadOnly Property ImpacUsesOCTables() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("ImpacUsesOCTables", False, 0)
        End Get
    End Property
    ''' <summary>
    ''' The only flag in this region read from the Settings section through ReadIniValueBln, and it
    ''' passes True rather than False.
    ''' </summary>
    Public ReadOnly Property WriteDosage() As Boolean
        Get
            Return ReadIniValueBln("Settings", "WriteDosage", True, "")
        End Get
    End Property

    Public ReadOnly Property AllowBlock() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("AllowBlock", False, 0)
        End Get
    End Property

    Public ReadOnly Property AllowPort() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("AllowPort", False, 0)
        End Get
    End Property

    Public ReadOnly Property AllowBID() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("AllowBID", False, 0)
        End Get
    End Property

    Public ReadOnly Property AllowElectrons() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("AllowElectrons", False, 0)
        End Get
    End Property

    Public ReadOnly Property AllowSBRT() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("AllowSBRT", False, 0)
        End Get
    End Property

    Public ReadOnly Property AllowISODose() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("AllowISODOSE", False, 0)
        End Get
    End Property

    Public ReadOnly Property AllowProton() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("AllowProton", False, 0)
        End Get
    End Property

    Public ReadOnly Property CaptureAdditionalCPTs() As String
        Get
            Return CStrNull(GarnoLio.GarnoLioReadINI_RV("CaptureAdditionalCPTs", "", 0), "")
        End Get
    End Property

    ''' <summary>
    ''' pKey is used directly as the setting name, so any key in the per-system section can be read
    ''' through this property.
    ''' </summary>
    Public ReadOnly Property NarrativeOverride(ByVal pKey As String) As String
        Get
            Return CStrNull(GarnoLio.GarnoLioReadINI_RV(pKey, "", 0), "")
        End Get
    End Property

    Public ReadOnly Property FilePullFromLocation() As String
        Get
            Return CStrNull(GarnoLio.GarnoLioReadINI_RV("FilePullRoot", "", 0), "")
        End Get
    End Property

    Public ReadOnly Property FilePullEMRNode() As Integer
        Get
            ' The read is given no default; CIntNull receives the raw text with 0 as its second
            ' argument.
            Return CIntNull(GarnoLio.GarnoLioReadINI_RV("FilePullNode", "", 0), 0)
        End Get
    End Property

    Public ReadOnly Property FilePullStopTime() As DateTime
        Get
            ' The read and CDateNull are given two different placeholder dates, and the next line
            ' treats either one as unset.
            Dim pStop As DateTime = CDateNull(GarnoLio.GarnoLioReadINI_RV("FilePullStopTime", "1/1/0001", 0), #1/1/1900#)
            ' An unset stop time becomes today's local short date joined with m_dFilePullStopTime.
            ' The test compares formatted strings, so it matches only where ToShortDateString
            ' renders those dates exactly as written here.
            If pStop.ToShortDateString = "1/1/0001" Or pStop.ToShortDateString = "1/1/1900" Then pStop = CDateNull(SysNow(eSysDateType.Local).ToShortDateString & " " & m_dFilePullStopTime, #1/1/1900#)
            Return pStop
        End Get
    End Property

    ''' <summary>
    ''' Read on every call. A non-numeric value such as "abc" gives -15; "30" gives 30.
    ''' </summary>
    Public ReadOnly Property ChargePullBufferMinutes() As Integer
        Get
            Dim strValue As String = CStrNull(GarnoLio.GarnoLioReadINI_RV("ChargePullBufferMinutes", "-15", 0), "")
            Dim intResult As Integer = 0

            'kick back a neg number if the settings value was not numeric
            If IsNumeric(strValue) = False Then
                intResult = -15
            Else
                intResult = CIntNull(strValue, 0)
            End If

            Return intResult
        End Get
    End Property

#End Region

#Region "Routine settings properties"
    Public ReadOnly Property GetpatientFromRV() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("GetPatientFromRV", False, 0)
        End Get
    End Property

    Public ReadOnly Property UpdatePatientAccountNumbers() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("UpdatePatientAccountNumbers", False, 0)
        End Get
    End Property

    Public ReadOnly Property GetStageFromRV() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("GetStageFromRV", False, 0)
        End Get
    End Property

    Public ReadOnly Property TransTXLogFromRV() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("TransTXLogFromRV", False, 0)
        End Get
    End Property

    Public ReadOnly Property ProcessTXChargesFromRV() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("ProcessTXChargesFromRV", False, 0)
        End Get
    End Property

    Public ReadOnly Property GetScheduleFromRV() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("GetScheduleFromRV", False, 0)

        End Get
    End Property

    Public ReadOnly Property PullPatientFiles() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("PullPatientFiles", False, 0)

        End Get
    End Property

#End Region

#Region "TESTING VARISFAMILY PROPERTIES"

    ''' <summary>
    ''' Both testing flags read section 0 on every call.
    ''' </summary>
    Public ReadOnly Property TestingVarisFamily() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("TestingVarisFamily", False, 0)

        End Get
    End Property

    Public ReadOnly Property TestingImpacFamily() As Boolean
        Get
            Return GarnoLio.GarnolioReadINI_RV_Setting("TestingImpacFamily", False, 0)
        End Get
    End Property

    ''' <summary>
    ''' The name is upper-cased first, so "aria10" and "ARIA10" both give Aria10. pRV must not be
    ''' Nothing, because ToUpper is called on it.
    ''' </summary>
    Public Shared Function GetRVSystem(ByVal pRV As String) As enumDatabaseRef
        Select Case pRV.ToUpper
            Case "ARIA"
                Return enumDatabaseRef.Aria
            Case "ARIA10"
                Return enumDatabaseRef.Aria10
            Case "ARIA11"
                Return enumDatabaseRef.Aria11
            Case "ELEKTA"
                Return enumDatabaseRef.Elekta
            Case "IMPAC"
                Return enumDatabaseRef.Impac
            Case "LANTIS"
                Return enumDatabaseRef.Lantis
            Case "MOSAIQ"
                Return enumDatabaseRef.Mosaiq
            Case "VARIS"
                Return enumDatabaseRef.Varis
            Case Else
                ' Returning Nothing from a function typed as an enum yields its zero member, so an
                ' unknown name gives the same result as whichever system has value 0.
                Return Nothing
        End Select
    End Function

#End Region

End Class
