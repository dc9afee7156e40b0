' Stand-in for onco.data.clsDataAccess (the vendor library cannot be had here): the program's data access, done on
' SQLite through Mono.Data.Sqlite. Every chart name of enumDatabaseRef (Oncochart, Main, Primary, ...) opens the one
' chart database: the INI's [oncochart] string, by default oncochart.db beside the INI, made from ChartSchema.sql when
' it does not exist yet. Any other name is an RV reference and opens [garnolio-rvdb<CurrentRVID>] string. SqlDialect
' turns the program's SQL Server/Pervasive statements into SQLite.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace onco.data
    Public Module clsDataAccess
        ''' <summary>When True, the SQL of a statement that fails is written to the program's log as well.</summary>
        Public Property WriteSQLToApp As Boolean

        ''' <summary>Stand-in only: the RVID of the settings in use; an RV reference opens [garnolio-rvdb&lt;CurrentRVID&gt;] string.</summary>
        Public Property CurrentRVID As Integer = 1

        ''' <summary>The chart database's name, as the program puts it before ".dbo.table" (the stand-in drops such prefixes).</summary>
        Public ReadOnly Property DatabaseName_Oncochart As String
            Get
                Dim strFile As String = DataSourceOf(New DbConnectionStringBuilder With {.ConnectionString = GetConnStr(enumDatabaseRef.Oncochart)})
                Return If(strFile = "", "ONCOCHART", Path.GetFileNameWithoutExtension(strFile))
            End Get
        End Property

#Region "Connections"
        Private ReadOnly m_objCreateLock As New Object
        Private ReadOnly m_dctColumnKinds As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>True for the names the program uses for the chart database.</summary>
        Private Function IsChart(pDatabase As enumDatabaseRef) As Boolean
            Select Case pDatabase
                Case enumDatabaseRef.Oncochart, enumDatabaseRef.Main, enumDatabaseRef.Primary, enumDatabaseRef.OncoData, enumDatabaseRef.Oncology,
                     enumDatabaseRef.ChargeCapture, enumDatabaseRef.treatmentDose, enumDatabaseRef.ONCOLOG_DAT, enumDatabaseRef.LPConnect,
                     enumDatabaseRef.HIE, enumDatabaseRef.eBilling, enumDatabaseRef.ONCO, enumDatabaseRef.SQL, enumDatabaseRef.OC,
                     enumDatabaseRef.ONCOCHARTReadOnly, enumDatabaseRef.tblOncoDB, enumDatabaseRef.RVDatabase, enumDatabaseRef.RV
                    Return True
            End Select
            Return False
        End Function

        Private Function ChartConnectionString() As String
            Dim strConn As String = clsSharedMethod.ReadIniValue("oncochart", "string", "", "")
            If String.IsNullOrEmpty(strConn) Then strConn = "Data Source=" & Path.Combine(clsSharedMethod.IniFolder, "oncochart.db")
            Return strConn
        End Function

        Private Function RVConnectionString(pRVID As Integer) As String
            Dim strConn As String = clsSharedMethod.ReadIniValue("garnolio-rvdb" & pRVID, "string", "", "")
            If String.IsNullOrEmpty(strConn) AndAlso pRVID <= 1 Then strConn = clsSharedMethod.ReadIniValue("garnolio-rvdb", "string", "", "")
            If String.IsNullOrEmpty(strConn) Then Throw New InvalidOperationException(String.Format("SQLite stand-in: the INI has no [garnolio-rvdb{0}] string for RV database {0}.", pRVID))
            Return strConn
        End Function

        Private Function DataSourceKey(pBuilder As DbConnectionStringBuilder) As String
            For Each strKey As String In {"Data Source", "DataSource", "URI"}
                If pBuilder.ContainsKey(strKey) Then Return strKey
            Next
            Return Nothing
        End Function

        Private Function DataSourceOf(pBuilder As DbConnectionStringBuilder) As String
            Dim strKey As String = DataSourceKey(pBuilder)
            If strKey Is Nothing Then Return ""
            Dim strFile As String = CStr(pBuilder(strKey))
            If strFile.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then strFile = strFile.Substring(5)
            Return strFile
        End Function

        ''' <summary>
        ''' The connection string with its data source made absolute (a relative one is taken from the INI's folder). A
        ''' chart database that does not exist yet is made from ChartSchema.sql beside the program.
        ''' </summary>
        Private Function Prepare(pConnectionString As String, pChart As Boolean) As String
            Dim oBuilder As New DbConnectionStringBuilder
            Try
                oBuilder.ConnectionString = pConnectionString
            Catch ex As ArgumentException
                Throw New InvalidOperationException("SQLite stand-in: the connection string is not a key=value list: " & pConnectionString, ex)
            End Try
            Dim strKey As String = DataSourceKey(oBuilder)
            If strKey Is Nothing Then Throw New InvalidOperationException("SQLite stand-in: the connection string names no SQLite database file (Data Source=...): " & pConnectionString)
            Dim strFile As String = DataSourceOf(oBuilder)
            If strFile = ":memory:" Then Return pConnectionString
            If Not Path.IsPathRooted(strFile) Then strFile = Path.GetFullPath(Path.Combine(clsSharedMethod.IniFolder, strFile))
            oBuilder.Remove(strKey)
            oBuilder("Data Source") = strFile
            Dim strConn As String = oBuilder.ConnectionString
            SqlDialect.RegisterFunctions()
            If Not File.Exists(strFile) Then
                SyncLock m_objCreateLock
                    If Not File.Exists(strFile) Then
                        Dim strScript As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ChartSchema.sql")
                        If Not pChart OrElse Not File.Exists(strScript) Then Throw New FileNotFoundException("SQLite stand-in: the database " & strFile & " does not exist.", strFile)
                        CreateDatabase(strConn, strFile, File.ReadAllText(strScript))
                    End If
                End SyncLock
            End If
            Return strConn
        End Function

        Private Sub CreateDatabase(pConnectionString As String, pFile As String, pScript As String)
            Dim strFolder As String = Path.GetDirectoryName(pFile)
            If strFolder <> "" AndAlso Not Directory.Exists(strFolder) Then Directory.CreateDirectory(strFolder)
            Try
                Using oConn As New SqliteConnection(pConnectionString)
                    oConn.Open()
                    Using oTrans As SqliteTransaction = oConn.BeginTransaction
                        Using oCmd As SqliteCommand = oConn.CreateCommand
                            oCmd.Transaction = oTrans
                            oCmd.CommandText = pScript
                            oCmd.ExecuteNonQuery()
                            AddBitTriggers(oCmd)
                        End Using
                        oTrans.Commit()
                    End Using
                End Using
            Catch
                SqliteConnection.ClearAllPools()
                If File.Exists(pFile) Then File.Delete(pFile)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' SQL Server stores any nonzero value in a BIT column as 1 (the program writes Visual Basic's True, -1, and
        ''' CByte(True), 255): a trigger on each BIT column of the new database does the same after an insert or an update.
        ''' </summary>
        Private Sub AddBitTriggers(pCmd As SqliteCommand)
            Dim lstSQL As New List(Of String)
            pCmd.CommandText = "SELECT m.name, c.name FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type = 'table' AND upper(c.type) = 'BIT'"
            Using oReader As SqliteDataReader = pCmd.ExecuteReader
                While oReader.Read
                    Dim strTable As String = oReader.GetString(0), strColumn As String = oReader.GetString(1)
                    Dim strAction As String = String.Format("WHEN NEW.[{1}] NOT IN (0, 1) BEGIN UPDATE [{0}] SET [{1}] = 1 WHERE rowid = NEW.rowid; END;", strTable, strColumn)
                    lstSQL.Add(String.Format("CREATE TRIGGER [trgBit_{0}_{1}_Insert] AFTER INSERT ON [{0}] ", strTable, strColumn) & strAction)
                    lstSQL.Add(String.Format("CREATE TRIGGER [trgBit_{0}_{1}_Update] AFTER UPDATE OF [{1}] ON [{0}] ", strTable, strColumn) & strAction)
                End While
            End Using
            If lstSQL.Count = 0 Then Return
            pCmd.CommandText = String.Join(vbLf, lstSQL)
            pCmd.ExecuteNonQuery()
        End Sub

        Friend Function ConnectionFor(pDatabase As enumDatabaseRef) As String
            If IsChart(pDatabase) Then Return Prepare(ChartConnectionString(), True)
            Return Prepare(RVConnectionString(CurrentRVID), False)
        End Function

        Private Function OpenConnection(pConnectionString As String) As SqliteConnection
            Dim oConn As New SqliteConnection(pConnectionString)
            oConn.Open()
            Return oConn
        End Function

        ''' <summary>
        ''' The kind of each column name in this database (TEXT, DATETIME, DATE, TIME or NUMBER; "" when tables disagree), for
        ''' T-SQL "+" on strings and for date literals; cached per database.
        ''' </summary>
        Private Function ColumnKinds(pConn As SqliteConnection, pKey As String) As Dictionary(Of String, String)
            SyncLock m_dctColumnKinds
                Using oCmd As SqliteCommand = pConn.CreateCommand
                    ' Another connection may have changed the tables since: the schema version tells.
                    oCmd.CommandText = "PRAGMA schema_version"
                    pKey &= "|" & Convert.ToString(oCmd.ExecuteScalar)
                End Using
                Dim dct As Dictionary(Of String, String) = Nothing
                If m_dctColumnKinds.TryGetValue(pKey, dct) Then Return dct
                dct = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Using oCmd As SqliteCommand = pConn.CreateCommand
                    oCmd.CommandText = "SELECT c.name, c.type FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type IN ('table','view')"
                    Using oReader As SqliteDataReader = oCmd.ExecuteReader
                        While oReader.Read
                            Dim strType As String = Convert.ToString(oReader.GetValue(1)).ToUpperInvariant
                            Dim strKind As String
                            If strType.Contains("CHAR") OrElse strType.Contains("TEXT") OrElse strType.Contains("CLOB") Then
                                strKind = "TEXT"
                            ElseIf strType.Contains("DATETIME") OrElse strType.Contains("TIMESTAMP") Then
                                strKind = "DATETIME"
                            ElseIf strType = "DATE" OrElse strType = "TIME" Then
                                strKind = strType
                            ElseIf strType = "" Then
                                strKind = ""
                            Else
                                strKind = "NUMBER"
                            End If
                            Dim strName As String = oReader.GetString(0)
                            Dim strOld As String = Nothing
                            If dct.TryGetValue(strName, strOld) Then
                                If strOld <> strKind Then dct(strName) = ""
                            Else
                                dct(strName) = strKind
                            End If
                        End While
                    End Using
                End Using
                m_dctColumnKinds(pKey) = dct
                Return dct
            End SyncLock
        End Function

#End Region

#Region "Running SQL"
        ''' <summary>Runs the statements of one T-SQL batch in order; keeps the first result set.</summary>
        Private Class BatchRunner
            Private ReadOnly m_oConn As SqliteConnection
            Private ReadOnly m_oTrans As SqliteTransaction
            Private ReadOnly m_intTimeout As Integer
            Private ReadOnly m_strKey As String
            Private ReadOnly m_dctVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Private m_strOriginal As String
            Public Result As DataTable

            Public Sub New(pConn As SqliteConnection, pTrans As SqliteTransaction, pTimeout As Integer, pKey As String)
                m_oConn = pConn : m_oTrans = pTrans : m_intTimeout = pTimeout : m_strKey = pKey
            End Sub

            Public Sub RunBatch(pSQL As String)
                m_strOriginal = pSQL
                m_dctVars.Clear()
                For Each oNode As SqlNode In SqlDialect.ParseBatch(pSQL)
                    Run(oNode)
                Next
            End Sub

            Private Function ColumnKind(pName As String) As String
                Dim strKind As String = Nothing
                If ColumnKinds(m_oConn, m_strKey).TryGetValue(pName, strKind) Then Return strKind
                Return ""
            End Function

            Private Function Translate(pTokens As List(Of SqlToken)) As String
                Return SqlDialect.Translate(pTokens, m_dctVars, AddressOf ColumnKind, m_strOriginal)
            End Function

            Private Sub Run(pNode As SqlNode)
                If TypeOf pNode Is SqlBlockNode Then
                    For Each oItem As SqlNode In CType(pNode, SqlBlockNode).Items
                        Run(oItem)
                    Next
                ElseIf TypeOf pNode Is SqlIfNode Then
                    Dim oIf As SqlIfNode = CType(pNode, SqlIfNode)
                    Dim oValue As Object = Scalar("SELECT CASE WHEN " & Translate(oIf.Condition) & " THEN 1 ELSE 0 END")
                    If Convert.ToInt64(oValue) = 1 Then
                        Run(oIf.ThenPart)
                    ElseIf oIf.ElsePart IsNot Nothing Then
                        Run(oIf.ElsePart)
                    End If
                ElseIf TypeOf pNode Is SqlSetNode Then
                    Dim oSet As SqlSetNode = CType(pNode, SqlSetNode)
                    m_dctVars(oSet.VarName) = Scalar("SELECT " & Translate(oSet.Expression))
                Else
                    Dim lst As List(Of SqlToken) = CType(pNode, SqlStatementNode).Tokens
                    Dim strSQL As String = Translate(lst)
                    Dim dt As DataTable = Execute(strSQL)
                    If dt IsNot Nothing AndAlso Result Is Nothing Then Result = dt
                End If
            End Sub

            Private Function NewCommand(pSQL As String) As SqliteCommand
                Dim oCmd As SqliteCommand = m_oConn.CreateCommand
                oCmd.Transaction = m_oTrans
                oCmd.CommandText = pSQL
                If m_intTimeout > 0 Then oCmd.CommandTimeout = m_intTimeout
                ' The batch's @variables are the statement's parameters (SQLite skips those it does not use).
                For Each kv As KeyValuePair(Of String, Object) In m_dctVars
                    oCmd.Parameters.AddWithValue(kv.Key, If(kv.Value, DBNull.Value))
                Next
                Return oCmd
            End Function

            Private Function Scalar(pSQL As String) As Object
                Using oCmd As SqliteCommand = NewCommand(pSQL)
                    Try
                        Dim o As Object = oCmd.ExecuteScalar
                        Return If(o Is Nothing OrElse IsDBNull(o), Nothing, o)
                    Catch ex As SqliteException
                        Throw Failure(ex, pSQL)
                    End Try
                End Using
            End Function

            ''' <summary>Runs one SQLite statement: a result set as a DataTable, Nothing when it returns none.</summary>
            Private Function Execute(pSQL As String) As DataTable
                Using oCmd As SqliteCommand = NewCommand(pSQL)
                    Try
                        Using oReader As SqliteDataReader = oCmd.ExecuteReader
                            If oReader.FieldCount = 0 Then Return Nothing
                            Return ReadTable(oReader)
                        End Using
                    Catch ex As SqliteException
                        Throw Failure(ex, pSQL)
                    End Try
                End Using
            End Function

            Private Function Failure(ex As Exception, pSQL As String) As Exception
                Dim strMsg As String = ex.Message.Replace(vbCr, " ").Replace(vbLf, " ")
                Dim strLower As String = strMsg.ToLowerInvariant
                Dim strHead As String = "SQLite stand-in: "
                If strLower.Contains("syntax error") OrElse strLower.Contains("no such function") OrElse strLower.Contains("unrecognized token") Then strHead = "not supported by the SQLite stand-in: "
                Return New InvalidOperationException(strHead & strMsg & vbCrLf & "SQL: " & m_strOriginal & vbCrLf & "SQLite SQL: " & pSQL, ex)
            End Function
        End Class

        Private ReadOnly IsoDateTime As New Text.RegularExpressions.Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}(\.\d{1,7})?$")

        ''' <summary>A result set as a DataTable, typed like SQL Server would type it (dates as Date, bits as Boolean).</summary>
        Private Function ReadTable(pReader As SqliteDataReader) As DataTable
            Dim n As Integer = pReader.FieldCount
            Dim arrTypes(n - 1) As Type
            Dim arrDeclared(n - 1) As String
            Dim arrNames(n - 1) As String
            Dim hshNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To n - 1
                Dim strName As String = pReader.GetName(i)
                If String.IsNullOrEmpty(strName) Then strName = "Column"
                Dim strUnique As String = strName
                Dim intNo As Integer = 0
                While hshNames.Contains(strUnique)
                    intNo += 1 : strUnique = strName & intNo
                End While
                hshNames.Add(strUnique)
                arrNames(i) = strUnique
                arrDeclared(i) = If(pReader.GetDataTypeName(i), "")
                Try
                    arrTypes(i) = If(arrDeclared(i) = "", Nothing, pReader.GetFieldType(i))
                Catch
                    arrTypes(i) = Nothing
                End Try
            Next
            Dim lstRows As New List(Of Object())
            While pReader.Read
                Dim arr(n - 1) As Object
                For i As Integer = 0 To n - 1
                    If pReader.IsDBNull(i) Then
                        arr(i) = DBNull.Value
                        Continue For
                    End If
                    Try
                        arr(i) = pReader.GetValue(i)
                    Catch ex As FormatException
                        ' e.g. '' in a date column: SQL Server reads it as 1900-01-01.
                        Dim o As Date? = SqlDialect.ToDate(pReader.GetString(i))
                        arr(i) = If(o.HasValue, CObj(o.Value), DBNull.Value)
                    End Try
                Next
                lstRows.Add(arr)
            End While

            Dim dt As New DataTable
            For i As Integer = 0 To n - 1
                Dim oType As Type = arrTypes(i)
                Dim oSeen As Type = Nothing
                Dim blnMixed As Boolean = False
                Dim blnAllDates As Boolean = True
                For Each arr As Object() In lstRows
                    If IsDBNull(arr(i)) Then Continue For
                    If oSeen Is Nothing Then
                        oSeen = arr(i).GetType
                    ElseIf oSeen IsNot arr(i).GetType Then
                        blnMixed = True
                    End If
                    If blnAllDates AndAlso Not (TypeOf arr(i) Is String AndAlso IsoDateTime.IsMatch(CStr(arr(i)))) Then blnAllDates = False
                Next
                If oType Is Nothing OrElse oType Is GetType(Object) Then
                    ' A computed column: the type of its values (a full date text, e.g. GETDATE(), is a Date as on SQL Server).
                    If oSeen Is Nothing Then
                        oType = GetType(Object)
                    ElseIf blnMixed Then
                        oType = GetType(Object)
                    ElseIf oSeen Is GetType(String) AndAlso blnAllDates Then
                        oType = GetType(Date)
                        For Each arr As Object() In lstRows
                            If Not IsDBNull(arr(i)) Then arr(i) = SqlDialect.ToDate(arr(i)).Value
                        Next
                    Else
                        oType = oSeen
                    End If
                ElseIf blnMixed OrElse (oSeen IsNot Nothing AndAlso oSeen IsNot oType) Then
                    oType = GetType(Object)
                End If
                dt.Columns.Add(arrNames(i), oType)
            Next
            dt.BeginLoadData()
            For Each arr As Object() In lstRows
                dt.Rows.Add(arr)
            Next
            dt.EndLoadData()
            dt.AcceptChanges()
            Return dt
        End Function

        ''' <summary>Runs the SQL texts on one connection in one transaction; the first result set, or an empty table.</summary>
        Private Function RunSQL(pConnectionString As String, pSQL As IEnumerable(Of String), pTimeout As Integer) As DataTable
            Dim oResult As DataTable = Nothing
            Dim strCurrent As String = ""
            Try
                Using oConn As SqliteConnection = OpenConnection(pConnectionString)
                    Using oTrans As SqliteTransaction = oConn.BeginTransaction
                        Dim oRunner As New BatchRunner(oConn, oTrans, pTimeout, pConnectionString)
                        For Each strSQL As String In pSQL
                            strCurrent = strSQL
                            If String.IsNullOrWhiteSpace(strSQL) Then Continue For
                            oRunner.RunBatch(strSQL)
                        Next
                        oTrans.Commit()
                        oResult = oRunner.Result
                    End Using
                End Using
            Catch ex As Exception
                If WriteSQLToApp Then
                    Try
                        clsSharedMethod.GarnolioLog("SQL error: " & ex.Message & If(ex.Message.Contains(strCurrent), "", vbCrLf & "SQL: " & strCurrent), "", "")
                    Catch
                    End Try
                End If
                If TypeOf ex Is SqliteException Then Throw New InvalidOperationException("SQLite stand-in: " & ex.Message & vbCrLf & "SQL: " & strCurrent, ex)
                Throw
            End Try
            Return If(oResult, New DataTable)
        End Function

        ''' <summary>Stand-in only: runs SQL on the database of a connection string (for GetPervasive_Dt and the Sybase and ADODB stand-ins).</summary>
        Friend Function GetDT_ByConnectionString(pConnectionString As String, pSQL As String, pTimeout As Integer) As DataTable
            Return RunSQL(Prepare(pConnectionString, False), {pSQL}, pTimeout)
        End Function

        ''' <summary>Stand-in only: checks that the database of a connection string exists and can be opened.</summary>
        Friend Sub CheckConnectionString(pConnectionString As String)
            Using oConn As SqliteConnection = OpenConnection(Prepare(pConnectionString, False))
            End Using
        End Sub
#End Region

#Region "The program's calls"
        Public Function GetDT(Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pSQL As String = "", Optional pTimeout As Integer = -1) As DataTable
            Return RunSQL(ConnectionFor(pDatabase), {pSQL}, pTimeout)
        End Function

        Public Sub SQLExecCmd(Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pSQL As String = "", Optional pExecType As SQLExecutionType = SQLExecutionType.NonQuery, Optional pTimeout As Integer = -1, Optional pFlag1 As Boolean = True, Optional pFlag2 As Boolean = False)
            RunSQL(ConnectionFor(pDatabase), {pSQL}, pTimeout)
        End Sub

        ''' <summary>Runs every statement of the list in one transaction: all or none.</summary>
        Public Sub SQLExecCmd(pDatabase As enumDatabaseRef, pSQL As List(Of String), Optional pExecType As SQLExecutionType = SQLExecutionType.NonQuery, Optional pTimeout As Integer = -1, Optional pFlag1 As Boolean = True, Optional pFlag2 As Boolean = False)
            If pSQL Is Nothing OrElse pSQL.Count = 0 Then Return
            RunSQL(ConnectionFor(pDatabase), pSQL, pTimeout)
        End Sub

        ''' <summary>The named column of the first row; Nothing when there is no row, no such column, or NULL.</summary>
        Public Function GetFieldValue(pField As String, Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pSQL As String = "") As Object
            Using dt As DataTable = GetDT(pDatabase, pSQL)
                If dt.Rows.Count = 0 OrElse Not dt.Columns.Contains(pField) Then Return Nothing
                Dim o As Object = dt.Rows(0)(pField)
                Return If(IsDBNull(o), Nothing, o)
            End Using
        End Function

        Public Function GetFieldValue(Of T)(pField As String, Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pSQL As String = "") As T
            Dim o As Object = GetFieldValue(pField, pDatabase, pSQL)
            If o Is Nothing Then Return Nothing
            Return CType(ConvertValue(o, GetType(T)), T)
        End Function

        Private Function ConvertValue(pValue As Object, pType As Type) As Object
            Dim oType As Type = If(Nullable.GetUnderlyingType(pType), pType)
            If oType.IsInstanceOfType(pValue) Then Return pValue
            If oType Is GetType(Date) Then
                Dim d As Date? = SqlDialect.ToDate(pValue)
                If d.HasValue Then Return d.Value
                Throw New InvalidCastException("SQLite stand-in: '" & Convert.ToString(pValue) & "' is no date.")
            End If
            If oType Is GetType(String) Then Return If(TypeOf pValue Is Date, SqlDialect.FormatDate(CDate(pValue)), Convert.ToString(pValue, CultureInfo.InvariantCulture))
            Return Convert.ChangeType(pValue, oType, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The first row, or Nothing when the query returns none.</summary>
        Public Function GetDR(pDatabase As enumDatabaseRef, pSQL As String, pFlag As Boolean) As DataRow
            Dim dt As DataTable = GetDT(pDatabase, pSQL)
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)
        End Function

        ''' <summary>True when the query returns no row.</summary>
        Public Function GetEOF(pDatabase As enumDatabaseRef, pSQL As String) As Boolean
            Using dt As DataTable = GetDT(pDatabase, pSQL)
                Return dt.Rows.Count = 0
            End Using
        End Function

        Private Function BareTableName(pTable As String) As String
            Dim strName As String = pTable.Split("."c).Last.Trim
            Return strName.Trim("["c, "]"c, """"c)
        End Function

        ''' <summary>The declared type of a column, or Nothing when the table has no such column.</summary>
        Private Function ColumnType(pDatabase As enumDatabaseRef, pTable As String, pField As String) As String
            Using oConn As SqliteConnection = OpenConnection(ConnectionFor(pDatabase))
                Using oCmd As SqliteCommand = oConn.CreateCommand
                    oCmd.CommandText = "SELECT type FROM pragma_table_info(@t) WHERE name = @f COLLATE NOCASE"
                    oCmd.Parameters.AddWithValue("@t", BareTableName(pTable))
                    oCmd.Parameters.AddWithValue("@f", pField)
                    Dim o As Object = oCmd.ExecuteScalar
                    If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
                    Return CStr(o)
                End Using
            End Using
        End Function

        Public Function DoesFldExist(pDatabase As enumDatabaseRef, pTable As String, pField As String) As Boolean
            Return ColumnType(pDatabase, pTable, pField) IsNot Nothing
        End Function

        ''' <summary>The declared length of a text column (VARCHAR(n)); Nothing when the column has none or does not exist.</summary>
        Public Function ColMaxLength(pDatabase As enumDatabaseRef, pTable As String, pField As String) As Integer?
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(If(ColumnType(pDatabase, pTable, pField), ""), "\(\s*(\d+)")
            If Not m.Success Then Return Nothing
            Return CInt(m.Groups(1).Value)
        End Function

        Public Function IsRVDatatabase(pDatabase As enumDatabaseRef) As Boolean
            Return Not IsChart(pDatabase)
        End Function

        Public Function GetConnStr(pDatabase As enumDatabaseRef) As String
            If IsChart(pDatabase) Then Return ChartConnectionString()
            Return RVConnectionString(CurrentRVID)
        End Function

        ''' <summary>Runs the SQL on the given connection string (the RV database of pRVID when it is empty).</summary>
        Public Function GetPervasive_Dt(pSQL As String, pDatabase As enumDatabaseRef, pTimeout As Integer, pConnectionString As String, pRVID As Integer) As DataTable
            If String.IsNullOrEmpty(pConnectionString) Then pConnectionString = RVConnectionString(pRVID)
            Return GetDT_ByConnectionString(pConnectionString, pSQL, pTimeout)
        End Function

        ''' <summary>Calls pHandler once per row of the query's result.</summary>
        Public Sub ExecuteDataReader(pDatabase As enumDatabaseRef, pSQL As String, pHandler As clsSharedMethod.DelegateInvoker(Of OCDataReader), pTimeout As Integer)
            Using dt As DataTable = RunSQL(ConnectionFor(pDatabase), {pSQL}, pTimeout)
                Using oReader As DataTableReader = dt.CreateDataReader
                    While oReader.Read
                        pHandler(New OCDataReader(oReader))
                    End While
                End Using
            End Using
        End Sub

#Region "Saving DataTables"
        ''' <summary>A value as the chart stores it: dates as yyyy-MM-dd HH:mm:ss text, booleans and enums as integers.</summary>
        Friend Function DbValue(pValue As Object) As Object
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return DBNull.Value
            If TypeOf pValue Is Date Then Return SqlDialect.FormatDate(CDate(pValue))
            If TypeOf pValue Is Boolean Then Return If(CBool(pValue), 1L, 0L)
            If TypeOf pValue Is [Enum] Then Return Convert.ToInt64(pValue, CultureInfo.InvariantCulture)
            Return pValue
        End Function

        Private Function IsNewKey(pValue As Object) As Boolean
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return True
            Dim dbl As Double
            If Double.TryParse(Convert.ToString(pValue, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, dbl) Then Return dbl <= 0
            Return Convert.ToString(pValue) = ""
        End Function

        ''' <summary>
        ''' Writes the added and modified rows back to pTableName (a "db.dbo." prefix is dropped), matching rows
        ''' by pKeyField. Only columns the table has are written, less pExclude. An added row with no key of its own (empty,
        ''' 0 or negative, or an AutoIncrement column) gets the new key written back into it. Returns "oldKey=newKey" per row.
        ''' </summary>
        Private Function SaveRows(pRows As IEnumerable(Of DataRow), pTableName As String, pKeyField As String, pExclude As IEnumerable(Of String)) As List(Of String)
            Dim lstResult As New List(Of String)
            Dim lstRows As List(Of DataRow) = pRows.Where(Function(r) r.RowState = DataRowState.Added OrElse r.RowState = DataRowState.Modified).ToList
            If lstRows.Count = 0 Then Return lstResult
            Dim strTable As String = BareTableName(pTableName)
            Dim hshExclude As New HashSet(Of String)(If(pExclude, New String() {}), StringComparer.OrdinalIgnoreCase)
            Dim strConn As String = ConnectionFor(enumDatabaseRef.Oncochart)
            Using oConn As SqliteConnection = OpenConnection(strConn)
                Dim hshColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Using oCmd As SqliteCommand = oConn.CreateCommand
                    oCmd.CommandText = "SELECT name FROM pragma_table_info(@t)"
                    oCmd.Parameters.AddWithValue("@t", strTable)
                    Using oReader As SqliteDataReader = oCmd.ExecuteReader
                        While oReader.Read
                            hshColumns.Add(oReader.GetString(0))
                        End While
                    End Using
                End Using
                If hshColumns.Count = 0 Then Throw New InvalidOperationException("SQLite stand-in: the chart database has no table " & strTable & ".")
                Dim strKey As String = pKeyField
                Dim blnKeyInTable As Boolean = hshColumns.Contains(strKey)
                Dim lstDone As New List(Of DataRow)
                Using oTrans As SqliteTransaction = oConn.BeginTransaction
                    For Each oRow As DataRow In lstRows
                        Dim dt As DataTable = oRow.Table
                        Dim blnRowHasKey As Boolean = dt.Columns.Contains(strKey)
                        Using oCmd As SqliteCommand = oConn.CreateCommand
                            oCmd.Transaction = oTrans
                            Select Case oRow.RowState
                                Case DataRowState.Added
                                    Dim oOldKey As Object = If(blnRowHasKey, oRow(strKey), DBNull.Value)
                                    Dim blnNewKey As Boolean = Not blnRowHasKey OrElse dt.Columns(strKey).AutoIncrement OrElse IsNewKey(oOldKey)
                                    Dim lstCols As New List(Of String)
                                    For Each oCol As DataColumn In dt.Columns
                                        If Not hshColumns.Contains(oCol.ColumnName) OrElse hshExclude.Contains(oCol.ColumnName) Then Continue For
                                        If blnNewKey AndAlso String.Equals(oCol.ColumnName, strKey, StringComparison.OrdinalIgnoreCase) Then Continue For
                                        oCmd.Parameters.AddWithValue("@p" & lstCols.Count, DbValue(oRow(oCol)))
                                        lstCols.Add(oCol.ColumnName)
                                    Next
                                    If lstCols.Count = 0 Then
                                        oCmd.CommandText = String.Format("INSERT INTO [{0}] DEFAULT VALUES", strTable)
                                    Else
                                        oCmd.CommandText = String.Format("INSERT INTO [{0}] ([{1}]) VALUES ({2})", strTable, String.Join("], [", lstCols),
                                                                         String.Join(", ", Enumerable.Range(0, lstCols.Count).Select(Function(x) "@p" & x)))
                                    End If
                                    oCmd.ExecuteNonQuery()
                                    Dim oNewKey As Object = oOldKey
                                    If blnNewKey AndAlso blnKeyInTable Then
                                        oCmd.Parameters.Clear()
                                        oCmd.CommandText = String.Format("SELECT [{0}] FROM [{1}] WHERE rowid = last_insert_rowid()", strKey, strTable)
                                        oNewKey = oCmd.ExecuteScalar
                                        If blnRowHasKey Then
                                            Dim oCol As DataColumn = dt.Columns(strKey)
                                            Dim blnReadOnly As Boolean = oCol.ReadOnly
                                            oCol.ReadOnly = False
                                            oRow(strKey) = ConvertValue(oNewKey, oCol.DataType)
                                            oCol.ReadOnly = blnReadOnly
                                        End If
                                    End If
                                    lstResult.Add(Convert.ToString(oOldKey, CultureInfo.InvariantCulture) & "=" & Convert.ToString(oNewKey, CultureInfo.InvariantCulture))
                                Case DataRowState.Modified
                                    If Not blnRowHasKey OrElse Not blnKeyInTable Then Throw New InvalidOperationException("SQLite stand-in: cannot update " & strTable & " without its key " & strKey & ".")
                                    Dim lstSet As New List(Of String)
                                    For Each oCol As DataColumn In dt.Columns
                                        If Not hshColumns.Contains(oCol.ColumnName) OrElse hshExclude.Contains(oCol.ColumnName) Then Continue For
                                        If String.Equals(oCol.ColumnName, strKey, StringComparison.OrdinalIgnoreCase) Then Continue For
                                        oCmd.Parameters.AddWithValue("@p" & lstSet.Count, DbValue(oRow(oCol)))
                                        lstSet.Add(String.Format("[{0}] = @p{1}", oCol.ColumnName, lstSet.Count))
                                    Next
                                    Dim oKey As Object = oRow(strKey, DataRowVersion.Original)
                                    oCmd.Parameters.AddWithValue("@key", DbValue(oKey))
                                    If lstSet.Count > 0 Then
                                        oCmd.CommandText = String.Format("UPDATE [{0}] SET {1} WHERE [{2}] = @key", strTable, String.Join(", ", lstSet), strKey)
                                        oCmd.ExecuteNonQuery()
                                    End If
                                    lstResult.Add(Convert.ToString(oKey, CultureInfo.InvariantCulture) & "=" & Convert.ToString(oRow(strKey), CultureInfo.InvariantCulture))
                            End Select
                        End Using
                        lstDone.Add(oRow)
                    Next
                    oTrans.Commit()
                End Using
                For Each oRow As DataRow In lstDone
                    oRow.AcceptChanges()
                Next
            End Using
            Return lstResult
        End Function

        Public Sub DataTable_RecordChanges(pTable As DataTable, pTableName As String, pKeyField As String, pFlag As Boolean, pExcludeColumns As String())
            SaveRows(pTable.Rows.Cast(Of DataRow).ToList, pTableName, pKeyField, pExcludeColumns)
        End Sub

        Public Sub DataTable_RecordChanges(Optional pDatabase As enumDatabaseRef = enumDatabaseRef.Oncochart, Optional pTable As DataTable = Nothing, Optional pTableName As String = "", Optional pKeyField As String = "", Optional pFlag As Boolean = False)
            If pTable Is Nothing Then Return
            SaveRows(pTable.Rows.Cast(Of DataRow).ToList, If(pTableName = "", pTable.TableName, pTableName), pKeyField, Nothing)
        End Sub

        ''' <summary>Saves like DataTable_RecordChanges, leaving out the columns pColumns names; returns "oldKey=newKey" per saved row.</summary>
        Public Function DataTable_RecordChanges_ReturnList(pTable As DataTable, pTableName As String, pKeyField As String, pFlag As Boolean, ParamArray pColumns() As String) As List(Of String)
            Return SaveRows(pTable.Rows.Cast(Of DataRow).ToList, pTableName, pKeyField, pColumns)
        End Function

        ''' <summary>Saves one row; returns "oldKey=newKey".</summary>
        Public Function DataRow_RecordChanges(pRow As DataRow, pTableName As String, pKeyField As String, pFlag As Boolean, pExcludeColumns As String()) As String
            Dim lst As List(Of String) = SaveRows({pRow}, pTableName, pKeyField, pExcludeColumns)
            If lst.Count = 0 Then Return ""
            Return lst(0)
        End Function
#End Region
#End Region

        ''' <summary>One row of a query's result, handed to the ExecuteDataReader delegate.</summary>
        Public Class OCDataReader
            Private ReadOnly m_oRecord As IDataRecord
            Friend Sub New(pRecord As IDataRecord)
                m_oRecord = pRecord
            End Sub
            Default Public ReadOnly Property Item(pName As String) As Object
                Get
                    Return m_oRecord(pName)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' The names of one family's RV software share one value, so each RV name that clsSettings.GetRVSystem accepts reaches
        ''' GetRVDT: the Varis family (ARIA, ARIA10, ARIA11, ARIA15, VARIS) is Varis, the Impac family (IMPAC, LANTIS, MOSAIQ) is IMPAC,
        ''' and so are the branch names of each family's Aria-shaped or Mosaiq-shaped SQL. The initial patient pull's names
        ''' stand for the same systems as the delta pull's: RVMOSAIQ is ImpacNET, RVLANTIS is Sunquest, RVMOSAIQ_12 is MosaiqSQL.
        ''' </summary>
        Public Enum enumDatabaseRef
            PrognoCIS = 0
            IMPAC = 1
            Oncochart = 2
            VARIAN_SQL_ARIA = Varis
            VARIAN_SQL_ARIA10 = Varis
            VARIAN_SQL_VARIS = Varis
            Impac_SQL = IMPAC
            LANTIS_SQL = IMPAC
            MOSAIQ = IMPAC
            Elekta = 3
            Accuray = 4
            OncoData = 5
            TxLogRV1 = Varis
            Pervasive = 7
            NIH = 8
            Emdeon = 9
            VARIAN_IMPAC = 10
            Meditech = 11
            Varis = 12
            VARIAN_SQL_ARIA11 = Varis
            ARIAORACLE = 13
            ONCO = 14
            treatmentDose = 15
            avConnect = 16
            avConnect64 = 17
            Sybase = 18
            SybaseRV83 = 19
            Sybase16 = 20
            SQLServer = 21
            MSSQL = 22
            Oncology = 23
            tblOncoDB = 24
            ONCOCHARTReadOnly = 25
            Aria = Varis
            Aria10 = 26
            Aria11 = 27
            Lantis = 28
            ImpacRx = 29
            ImpacMed = 30
            VariansEclipse = IMPAC
            VariansMosaiq = IMPAC
            VariansARIA = Varis
            RV = 32
            VariSeed_RaySearch = IMPAC
            HIE = 34
            Impac_bridge_SQLServer = 35
            LANTIS_Bridge = 36
            MOSAIQ_Bridge = IMPAC
            Circadiance_Web = IMPAC
            Varian = Varis
            Varian_EMR = 37
            eBilling = 38
            Circadiance = 39
            Varian_Web = 40
            impac_brc = IMPAC
            impac_icr = 42
            impac_lcs = 43
            VarisVision = 44
            VarisSQL = 45
            VarisAria = 46
            RadOnc = IMPAC
            RadOncTX = 47
            Varis_Web = 48
            Primary = 49
            Variansystem = 50
            VariansystemVSP = 51
            AriaVSP = 52
            Varian6 = 53
            ChargeCapture = 54
            RV10 = 55
            Cliniworks = 56
            OBFamily = 57
            ONCOLOG_DAT = 58
            SQL = 59
            ImpacNET = 60
            Sunquest = 61
            MosaiqSQL = IMPAC
            RVMOSAIQ = ImpacNET
            RVLANTIS = Sunquest
            RVMOSAIQ_12 = MosaiqSQL
            OC = 64
            RVImpac = 65
            GEMS_ERMS = 66
            GEMS_ERMS_ESC = 67
            GEMS_NuMethods = 68
            RVDatabase = 69
            VIEWPOINT = 70
            ARIAMULTI = 71
            ARIANCI = 72
            LPConnect = 73
            VarisVV9 = 74
            MIM = 75
            VarisVitalV11 = 76
            Main = 77
            Varian_TempTest = 78
            Varian_DRAVODEX_AZ = 79
            Varian_DRAVODEX = Varis
            Varian_DRAVODEX_E = 80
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
