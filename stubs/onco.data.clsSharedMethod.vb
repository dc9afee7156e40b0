' Stand-in for onco.data.clsSharedMethod: INI files, logging, converters (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    Public Module clsSharedMethod
        Public Function LoadINIPaths() As Boolean : End Function
        Public Function InstanceCount() As Integer : End Function
        Public Function SameDirectoryInstanceConflict() As Boolean : End Function
        Public Function SameDBInstanceConflict() As Boolean : End Function
        Public Function JoinList(Of T)(pList As List(Of T), pDelimiter As String) As String : End Function
        Public Function CIntNull(pValue As Object, Optional pDefault As Integer = 0) As Integer : End Function
        Public Function CLngNull(pValue As Object, Optional pDefault As Long = 0) As Long : End Function
        Public Function CDblNull(pValue As Object, Optional pDefault As Double = 0) As Double : End Function
        Public Function CStrNull(pValue As Object, Optional pDefault As String = "") As String : End Function
        Public Function CDateNull(pValue As Object, Optional pDefault As Date = Nothing) As Date : End Function
        Public Function CBoolNull(pValue As Object, Optional pDefault As Boolean = False) As Boolean : End Function
        Public Function CTNull(Of T)(pValue As Object, pDefault As T) As T : End Function
        Public Function CBit(pValue As Boolean) As Integer : End Function
        Public Function CastToEnum(Of T)(pValue As Object) As T : End Function
        Public Function GetDescription(Of T)(pValue As T) As String : End Function
        Public Function ReadIniValue(pSection As String, pKey As String, Optional pDefault As String = "", Optional pFile As String = "") As String : End Function
        Public Function ReadIniValueBln(pSection As String, pKey As String, pDefault As Boolean, Optional pFile As String = "") As Boolean : End Function
        Public Sub WriteIniValue(pSection As String, pKey As String, pValue As String, pFile As String) : End Sub
        Public Function ReadBridgeINIValue(pKey As String, Optional pDefault As String = "", Optional pRVID As Integer = -1) As String : End Function
        Public Function ReadBridgeINISetting(pKey As String, Optional pDefault As Boolean = False, Optional pRVID As Integer = -1) As Boolean? : End Function
        Public Sub GarnolioLog(pMessage As String, Optional pSSN As String = "", Optional pPrimaryID As String = "") : End Sub
        Public Sub GarnolioLog_Format(pFormat As String, ParamArray pArgs() As Object) : End Sub
        Public Function SysNow(Optional pType As eSysDateType = eSysDateType.Server) As Date : End Function
        Public Function SysDate(Optional pType As eSysDateType = eSysDateType.Server) As Date : End Function
        Public ReadOnly Property NULLDATE As Date
        Public Function Clean(pValue As String) As String : End Function
        Public Function LimitString(pValue As String, pMaxLength As Integer, pFlag As Boolean) As String : End Function
        Public Function AddSpacing(pValue As String, pFlag As Boolean) As String : End Function
        Public Function CleanPath(pPath As String) As String : End Function
        Public Function FormatPhone(pPhone As String) As String : End Function
        Public Function MakeNumeric(pValue As String) As String : End Function
        Public Function TranslateStateNameToAbbreviation(pState As String, pFlag1 As Boolean, Optional pFlag2 As Boolean = False) As String : End Function
        Public Function TranslateMosaiqContactRelationship(pRelate As String) As String : End Function
        Public Function GetClone_InsertUpdateStatement_ForTable(pRow As DataRow, pTable As String) As String : End Function
        Public Function GetDistinctValues(pTable As DataTable, pColumn As String) As DataTable : End Function
        Public Sub Wait(pSeconds As Double) : End Sub
        Public Function DebugMode() As Boolean : End Function
        Public Sub DestroyDataset(pDataSet As DataSet) : End Sub
        Public Sub DestroyDataTable(pTable As DataTable) : End Sub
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
            Yes
        End Enum
        Public Enum eEMRNodeIDType
            ChildNodeID
            NodeID
        End Enum
    End Module
End Namespace
