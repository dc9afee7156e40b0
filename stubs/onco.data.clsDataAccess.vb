' Stand-in for onco.data.clsDataAccess: the data access, on SQLite (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    Public Module clsDataAccess
        Public Property WriteSQLToApp As Boolean
        ''' <summary>Stand-in only: the RV database ([garnolio-rvdb&lt;n&gt;]) that an RV reference opens; the cycle sets it.</summary>
        Public Property CurrentRVID As Integer = 1
        Public ReadOnly Property DatabaseName_Oncochart As String
        Public Function GetFieldValue(pField As String, Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pSQL As String = "") As Object : End Function
        Public Function GetFieldValue(Of T)(pField As String, Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pSQL As String = "") As T : End Function
        Public Sub SQLExecCmd(Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pSQL As String = "", Optional pExecType As SQLExecutionType = SQLExecutionType.NonQuery, Optional pTimeout As Integer = -1, Optional pFlag1 As Boolean = True, Optional pFlag2 As Boolean = False) : End Sub
        Public Sub SQLExecCmd(pDatabase As enumDatabaseRef, pSQL As List(Of String), Optional pExecType As SQLExecutionType = SQLExecutionType.NonQuery, Optional pTimeout As Integer = -1, Optional pFlag1 As Boolean = True, Optional pFlag2 As Boolean = False) : End Sub
        Public Function GetDT(Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pSQL As String = "", Optional pTimeout As Integer = -1) As DataTable : End Function
        Public Function GetDR(pDatabase As enumDatabaseRef, pSQL As String, pFlag As Boolean) As DataRow : End Function
        Public Function GetEOF(pDatabase As enumDatabaseRef, pSQL As String) As Boolean : End Function
        Public Function DoesFldExist(pDatabase As enumDatabaseRef, pTable As String, pField As String) As Boolean : End Function
        Public Function ColMaxLength(pDatabase As enumDatabaseRef, pTable As String, pField As String) As Integer? : End Function
        Public Function IsRVDatatabase(pDatabase As enumDatabaseRef) As Boolean : End Function
        Public Function GetConnStr(pDatabase As enumDatabaseRef) As String : End Function
        Public Function GetPervasive_Dt(pSQL As String, pDatabase As enumDatabaseRef, pTimeout As Integer, pConnectionString As String, pRVID As Integer) As DataTable : End Function
        Public Sub ExecuteDataReader(pDatabase As enumDatabaseRef, pSQL As String, pHandler As clsSharedMethod.DelegateInvoker(Of OCDataReader), pTimeout As Integer) : End Sub
        Public Sub DataTable_RecordChanges(pTable As DataTable, pTableName As String, pKeyField As String, pFlag As Boolean, pExcludeColumns As String()) : End Sub
        Public Function DataTable_RecordChanges_ReturnList(pTable As DataTable, pTableName As String, pKeyField As String, pFlag As Boolean, ParamArray pColumns() As String) As List(Of String) : End Function
        Public Function DataRow_RecordChanges(pRow As DataRow, pTableName As String, pKeyField As String, pFlag As Boolean, pExcludeColumns As String()) As String : End Function
        Public Sub DataTable_RecordChanges(Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pTable As DataTable = Nothing, Optional pTableName As String = "", Optional pKeyField As String = "", Optional pFlag As Boolean = False) : End Sub
        Public Class OCDataReader
        End Class
        ''' <summary>
        ''' The names of one family's RV software share one value, so each RV name that clsSettings.GetRVSystem accepts reaches
        ''' GetRVDT: the Varis family (ARIA, ARIA10, ARIA11, ARIA15, VARIS) is Varis, the Impac family (IMPAC, LANTIS, MOSAIQ) is IMPAC,
        ''' and so are the branch names of each family's Aria-shaped or Mosaiq-shaped SQL.
        ''' </summary>
        Public Enum enumDatabaseRef
            PrognoCIS
            IMPAC
            Oncochart
            VARIAN_SQL_ARIA = Varis
            VARIAN_SQL_ARIA10 = Varis
            VARIAN_SQL_VARIS = Varis
            Impac_SQL = IMPAC
            LANTIS_SQL = IMPAC
            MOSAIQ = IMPAC
            Elekta
            Accuray
            OncoData
            TxLogRV1
            Pervasive
            NIH
            Emdeon
            VARIAN_IMPAC
            Meditech
            Varis
            VARIAN_SQL_ARIA11 = Varis
            ARIAORACLE
            ONCO
            treatmentDose
            avConnect
            avConnect64
            Sybase
            SybaseRV83
            Sybase16
            SQLServer
            MSSQL
            Oncology
            tblOncoDB
            ONCOCHARTReadOnly
            Aria
            Aria10
            Aria11
            Lantis
            ImpacRx
            ImpacMed
            VariansEclipse
            VariansMosaiq = IMPAC
            VariansARIA = Varis
            RV
            VariSeed_RaySearch
            HIE
            Impac_bridge_SQLServer
            LANTIS_Bridge
            MOSAIQ_Bridge = IMPAC
            Circadiance = IMPAC
            Varian = Varis
            Varian_EMR
            eBilling
            Circadiance_Web
            Varian_Web
            impac_brc
            impac_icr
            impac_lcs
            VarisVision
            VarisSQL
            VarisAria
            RadOnc = IMPAC
            RadOncTX
            Varis_Web
            Primary
            Variansystem
            VariansystemVSP
            AriaVSP
            Varian6
            ChargeCapture
            RV10
            Cliniworks
            OBFamily
            ONCOLOG_DAT
            SQL
            ImpacNET
            Sunquest
            MosaiqSQL = IMPAC
            RVMOSAIQ = IMPAC
            RVLANTIS
            RVMOSAIQ_12
            OC
            RVImpac
            GEMS_ERMS
            GEMS_ERMS_ESC
            GEMS_NuMethods
            RVDatabase
            VIEWPOINT
            ARIAMULTI
            ARIANCI
            LPConnect
            VarisVV9
            MIM
            VarisVitalV11
            Main
            Varian_TempTest
            Varian_DRAVODEX_AZ
            Varian_DRAVODEX
            Varian_DRAVODEX_E
        End Enum
        Public Enum SQLExecutionType
            NonQuery
            ExecuteNonQuery
        End Enum
        Public Structure strctADODB
        End Structure
        Public Class clsConnectionDrv
        End Class
    End Module
End Namespace
