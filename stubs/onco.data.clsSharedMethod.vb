' Stand-in for onco.data.clsSharedMethod (the vendor library cannot be had here): the INI file, the program's log,
' instance checks, null-safe converters and small string helpers that the program calls.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

Namespace onco.data
    Public Module clsSharedMethod
        ''' <summary>Stand-in only: full path of the program's INI (ONCOchart.ini), set by LoadINIPaths or by a test.</summary>
        Public Property IniFile As String = ""

        ''' <summary>Finds the INI: the GARNOLIO_INI environment variable, else ONCOchart.ini beside the program.</summary>
        Public Function LoadINIPaths() As Boolean
            Dim strPath As String = Environment.GetEnvironmentVariable("GARNOLIO_INI")
            If String.IsNullOrEmpty(strPath) Then strPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ONCOchart.ini")
            If Not File.Exists(strPath) Then Return False
            IniFile = Path.GetFullPath(strPath)
            Return True
        End Function

        ''' <summary>Folder of the INI; the log file and the chart database default there.</summary>
        Public ReadOnly Property IniFolder As String
            Get
                Return Path.GetDirectoryName(Path.GetFullPath(If(IniFile = "", "ONCOchart.ini", IniFile)))
            End Get
        End Property

        Private Function OtherInstances(pSameDirectory As Boolean) As Integer
            Dim intMe As Integer = Process.GetCurrentProcess().Id
            Dim strExe As String = Reflection.Assembly.GetEntryAssembly()?.Location
            If String.IsNullOrEmpty(strExe) Then Return 0
            If Not Directory.Exists("/proc") Then Return Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length - 1
            ' Under Mono every program runs as "mono": tell them apart by the assembly on the command line.
            Dim intCount As Integer = 0
            For Each strDir As String In Directory.GetDirectories("/proc")
                Dim intPid As Integer
                If Not Integer.TryParse(Path.GetFileName(strDir), intPid) OrElse intPid = intMe Then Continue For
                Dim lstArgs() As String
                Try
                    lstArgs = File.ReadAllText(Path.Combine(strDir, "cmdline")).Split(ChrW(0))
                Catch
                    Continue For
                End Try
                If lstArgs.Length < 2 OrElse Not Path.GetFileName(lstArgs(0)).StartsWith("mono") Then Continue For
                Dim strArg As String = lstArgs.FirstOrDefault(Function(a) Path.GetFileName(a) = Path.GetFileName(strExe))
                If strArg Is Nothing Then Continue For
                ' A copy started from another folder names another full path.
                If pSameDirectory AndAlso strArg.Contains("/") AndAlso strArg <> strExe Then Continue For
                intCount += 1
            Next
            Return intCount
        End Function

        ''' <summary>How many copies of this program run on this machine, this one included.</summary>
        Public Function InstanceCount() As Integer
            Return OtherInstances(False) + 1
        End Function

        Public Function SameDirectoryInstanceConflict() As Boolean
            Return OtherInstances(True) > 0
        End Function

        ''' <summary>Another copy on the same chart database; one machine holds one chart database here, so any other copy.</summary>
        Public Function SameDBInstanceConflict() As Boolean
            Return OtherInstances(False) > 0
        End Function

#Region "INI"
        Private ReadOnly m_objIniLock As New Object

        Private Function IniLines(pFile As String) As List(Of String)
            If pFile = "" Then pFile = IniFile
            If pFile = "" OrElse Not File.Exists(pFile) Then Return New List(Of String)
            Return New List(Of String)(File.ReadAllLines(pFile))
        End Function

        ''' <summary>Index of the key's line within the section, or -1; pSectionEnd gets the line after the section's last line (-1 when no section).</summary>
        Private Function FindKey(pLines As List(Of String), pSection As String, pKey As String, ByRef pSectionEnd As Integer) As Integer
            Dim blnIn As Boolean = False
            pSectionEnd = -1
            For i As Integer = 0 To pLines.Count - 1
                Dim strLine As String = pLines(i).Trim
                If strLine.StartsWith("[") AndAlso strLine.EndsWith("]") Then
                    blnIn = String.Equals(strLine.Substring(1, strLine.Length - 2).Trim, pSection, StringComparison.OrdinalIgnoreCase)
                    If blnIn Then pSectionEnd = i + 1
                ElseIf blnIn Then
                    If strLine <> "" Then pSectionEnd = i + 1
                    Dim intEq As Integer = strLine.IndexOf("="c)
                    If intEq > 0 AndAlso String.Equals(strLine.Substring(0, intEq).Trim, pKey, StringComparison.OrdinalIgnoreCase) Then Return i
                End If
            Next
            Return -1
        End Function

        Public Function ReadIniValue(pSection As String, pKey As String, Optional pDefault As String = "", Optional pFile As String = "") As String
            SyncLock m_objIniLock
                Dim lst As List(Of String) = IniLines(pFile)
                Dim intEnd As Integer
                Dim i As Integer = FindKey(lst, pSection, pKey, intEnd)
                If i < 0 Then Return pDefault
                Dim strValue As String = lst(i).Substring(lst(i).IndexOf("="c) + 1).Trim
                Return If(strValue = "", pDefault, strValue)
            End SyncLock
        End Function

        ''' <summary>An INI flag: TRUE, 1, YES or -1 is on, any other value off, none pDefault.</summary>
        Private Function IniFlag(pValue As String, pDefault As Boolean) As Boolean
            If pValue = "" Then Return pDefault
            Return {"TRUE", "1", "YES", "-1"}.Contains(pValue.ToUpper)
        End Function

        Public Function ReadIniValueBln(pSection As String, pKey As String, pDefault As Boolean, Optional pFile As String = "") As Boolean
            Return IniFlag(ReadIniValue(pSection, pKey, "", pFile), pDefault)
        End Function

        Public Sub WriteIniValue(pSection As String, pKey As String, pValue As String, pFile As String)
            SyncLock m_objIniLock
                If pFile = "" Then pFile = IniFile
                Dim lst As List(Of String) = IniLines(pFile)
                Dim intEnd As Integer
                Dim i As Integer = FindKey(lst, pSection, pKey, intEnd)
                If i >= 0 Then
                    lst(i) = pKey & "=" & pValue
                ElseIf intEnd >= 0 Then
                    lst.Insert(intEnd, pKey & "=" & pValue)
                Else
                    lst.Add("[" & pSection & "]")
                    lst.Add(pKey & "=" & pValue)
                End If
                File.WriteAllLines(pFile, lst)
            End SyncLock
        End Sub

        ''' <summary>A bridge key from the RV section of pRVID (-1: the shared [garnolio-rv] section), then [garnolio].</summary>
        Public Function ReadBridgeINIValue(pKey As String, Optional pDefault As String = "", Optional pRVID As Integer = -1) As String
            Dim strValue As String = ReadIniValue(If(pRVID > 0, "garnolio-rv" & pRVID, "garnolio-rv"), pKey, "")
            If strValue = "" Then strValue = ReadIniValue("garnolio", pKey, "")
            Return If(strValue = "", pDefault, strValue)
        End Function

        Public Function ReadBridgeINISetting(pKey As String, Optional pDefault As Boolean = False, Optional pRVID As Integer = -1) As Boolean?
            Return IniFlag(ReadBridgeINIValue(pKey, "", pRVID), pDefault)
        End Function
#End Region

#Region "Log"
        Private ReadOnly m_objLogLock As New Object

        ''' <summary>Stand-in only: the program's log file, garnolio.log beside the INI.</summary>
        Public ReadOnly Property LogFile As String
            Get
                Return Path.Combine(IniFolder, "garnolio.log")
            End Get
        End Property

        Public Sub GarnolioLog(pMessage As String, Optional pSSN As String = "", Optional pPrimaryID As String = "")
            Dim strLine As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & pMessage
            If pSSN <> "" Then strLine &= vbTab & "SSN: " & pSSN
            If pPrimaryID <> "" Then strLine &= vbTab & "ID: " & pPrimaryID
            SyncLock m_objLogLock
                Try
                    File.AppendAllText(LogFile, strLine & Environment.NewLine)
                Catch
                End Try
            End SyncLock
        End Sub

        Public Sub GarnolioLog_Format(pFormat As String, ParamArray pArgs() As Object)
            GarnolioLog(String.Format(pFormat, pArgs))
        End Sub

        Public Function DebugMode() As Boolean
            Return Debugger.IsAttached
        End Function
#End Region

#Region "Converters"
        Private Function IsNull(pValue As Object) As Boolean
            Return pValue Is Nothing OrElse IsDBNull(pValue)
        End Function

        ''' <summary>pConvert(pValue); pDefault when the value is null, blank or cannot be converted.</summary>
        Private Function ConvertOr(Of T)(pValue As Object, pDefault As T, pConvert As Func(Of Object, T)) As T
            Try
                If IsNull(pValue) OrElse CStr(pValue).Trim = "" Then Return pDefault
                Return pConvert(pValue)
            Catch
                Return pDefault
            End Try
        End Function

        Public Function CIntNull(pValue As Object, Optional pDefault As Integer = 0) As Integer
            Return ConvertOr(pValue, pDefault, Function(v) CInt(v))
        End Function

        Public Function CLngNull(pValue As Object, Optional pDefault As Long = 0) As Long
            Return ConvertOr(pValue, pDefault, Function(v) CLng(v))
        End Function

        Public Function CDblNull(pValue As Object, Optional pDefault As Double = 0) As Double
            Return ConvertOr(pValue, pDefault, Function(v) CDbl(v))
        End Function

        Public Function CStrNull(pValue As Object, Optional pDefault As String = "") As String
            If IsNull(pValue) Then Return pDefault
            Return CStr(pValue)
        End Function

        Public Function CDateNull(pValue As Object, Optional pDefault As Date = Nothing) As Date
            Return ConvertOr(pValue, pDefault, Function(v) CDate(v))
        End Function

        Public Function CBoolNull(pValue As Object, Optional pDefault As Boolean = False) As Boolean
            Return ConvertOr(pValue, pDefault, AddressOf ToBoolean)
        End Function

        ''' <summary>Yes/Y and No/N besides what CBool reads.</summary>
        Private Function ToBoolean(pValue As Object) As Boolean
            Select Case CStr(pValue).Trim.ToUpper
                Case "YES", "Y" : Return True
                Case "NO", "N" : Return False
            End Select
            Return CBool(pValue)
        End Function

        Public Function CTNull(Of T)(pValue As Object, pDefault As T) As T
            Try
                If IsNull(pValue) Then Return pDefault
                If TypeOf pValue Is T Then Return DirectCast(pValue, T)
                Dim tType As Type = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
                If tType.IsEnum Then Return CType([Enum].ToObject(tType, CInt(pValue)), T)
                If TypeOf pValue Is String AndAlso CStr(pValue).Trim = "" AndAlso tType IsNot GetType(String) Then Return pDefault
                If tType Is GetType(Boolean) Then Return CType(CObj(CBoolNull(pValue, CBool(CObj(pDefault)))), T)
                Return CType(Convert.ChangeType(pValue, tType, Globalization.CultureInfo.CurrentCulture), T)
            Catch
                Return pDefault
            End Try
        End Function

        Public Function CBit(pValue As Boolean) As Integer
            Return If(pValue, 1, 0)
        End Function

        Public Function CastToEnum(Of T)(pValue As Object) As T
            Return CType([Enum].ToObject(GetType(T), CInt(pValue)), T)
        End Function

        ''' <summary>The enum member's name with spaces between its words.</summary>
        Public Function GetDescription(Of T)(pValue As T) As String
            Return AddSpacing(pValue.ToString, False)
        End Function

        Public Function JoinList(Of T)(pList As List(Of T), pDelimiter As String) As String
            Return String.Join(pDelimiter, pList)
        End Function
#End Region

#Region "Dates"
        Public ReadOnly Property NULLDATE As Date = #1/1/1900#

        Public Function SysNow(Optional pType As eSysDateType = eSysDateType.Server) As Date
            Return Now
        End Function

        Public Function SysDate(Optional pType As eSysDateType = eSysDateType.Server) As Date
            Return If(pType = eSysDateType.DateOnly OrElse pType = eSysDateType.ServerDate, Today, Now)
        End Function

        Public Sub Wait(pSeconds As Double)
            Threading.Thread.Sleep(CInt(pSeconds * 1000))
        End Sub
#End Region

#Region "Strings"
        ''' <summary>Doubles single quotes so that a value can stand inside a SQL string literal.</summary>
        Public Function Clean(pValue As String) As String
            Return If(pValue, "").Replace("'", "''")
        End Function

        Public Function LimitString(pValue As String, pMaxLength As Integer, pFlag As Boolean) As String
            pValue = If(pValue, "")
            Return If(pValue.Length > pMaxLength, pValue.Substring(0, pMaxLength), pValue)
        End Function

        ''' <summary>"InactivePatient" gives "Inactive Patient"; underscores become spaces.</summary>
        Public Function AddSpacing(pValue As String, pFlag As Boolean) As String
            Return Regex.Replace(If(pValue, "").Replace("_", " "), "(?<=[a-z0-9])(?=[A-Z])", " ")
        End Function

        Public Function CleanPath(pPath As String) As String
            Return If(pPath, "").Trim.Trim(""""c)
        End Function

        Public Function MakeNumeric(pValue As String) As String
            Return Regex.Replace(If(pValue, ""), "[^0-9]", "")
        End Function

        ''' <summary>Ten digits become (999)999-9999; other numbers are given back as they came.</summary>
        Public Function FormatPhone(pPhone As String) As String
            Dim strDigits As String = MakeNumeric(pPhone)
            If strDigits.Length = 11 AndAlso strDigits.StartsWith("1") Then strDigits = strDigits.Substring(1)
            If strDigits.Length <> 10 Then Return If(pPhone, "").Trim
            Return String.Format("({0}){1}-{2}", strDigits.Substring(0, 3), strDigits.Substring(3, 3), strDigits.Substring(6))
        End Function

        ''' <summary>The chart's states: strState (the name) and strStateAbbr.</summary>
        Public ReadOnly Property Datatable_States As DataTable
            Get
                Return clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.Oncochart, "SELECT strState, strStateAbbr FROM tblStates")
            End Get
        End Property

        Public Function GetDistinctValues(pTable As DataTable, pColumn As String) As DataTable
            Return pTable.DefaultView.ToTable(True, pColumn)
        End Function

        Public Sub DestroyDataset(pDataSet As DataSet)
            If pDataSet IsNot Nothing Then pDataSet.Dispose()
        End Sub

        Public Sub DestroyDataTable(pTable As DataTable)
            If pTable IsNot Nothing Then pTable.Dispose()
        End Sub
#End Region

        Public Delegate Sub DelegateInvoker(Of T)(pItem As T)
        Public Enum eSysDateType
            Server
            Client
            sysDT
            DateTimeNow
            Local
            OncoValues
            ServerDate
            DateTime
            LocServer
            DateAndTime
            DateOnly
        End Enum
        Public Enum eGender
            Male
            Female
            Unknown
        End Enum
        Public Enum eNameType
            FirstMiddleLastAbbr
            FirstLast
        End Enum
        Public Enum eYesNo
            Yes = 1
        End Enum
        Public Enum eEMRNodeIDType
            ChildNodeID
            NodeID
        End Enum
    End Module
End Namespace
