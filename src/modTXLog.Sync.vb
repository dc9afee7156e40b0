Imports System.Globalization
Imports onco.data
Imports onco.business

Partial Module modTXLog

    ''' <summary>
    ''' The read query of the TX log for one Impac-family table: the rows edited since the table's capture date, or
    ''' with TxLog_PatSer set, the rows of that one patient (Pat_ID1; Machine has none). An unknown name gives "".
    ''' </summary>
    Public Function GetTxLogSQL_ImpacFamily(pTable As String) As String
        If GetTxLogKey_ImpacFamily(pTable) = "" Then Return ""
        Dim strSql As String = String.Format("SELECT * FROM {0} ", pTable)
        If GarnoLio.Settings.TxLog_PatSer <> "" AndAlso pTable.ToUpper <> "MACHINE" Then
            Dim lngPatSer As Long
            Return strSql & String.Format("WHERE Pat_ID1 = {0} ", If(Long.TryParse(GarnoLio.Settings.TxLog_PatSer, lngPatSer), lngPatSer, 0))
        End If
        Return strSql & String.Format("WHERE Edit_DtTm >= '{0}' ", GetFormatteddateAndTimeString_ByTable(pTable))
    End Function

    ''' <summary>The table's capture date (dte&lt;Table&gt; of tblTX_CaptureDate) as a yyyy-MM-dd HH:mm:ss literal.</summary>
    Public Function GetFormatteddateAndTimeString_ByTable(pTable As String) As String
        Return GarnoLio.LastPullDate(GetTxLogDateEnumFromTableName(pTable)).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Insert-or-update of a row read by GetTxLogSQL_VarisFamily into the chart's tblTx_&lt;Table&gt;, keyed by
    ''' &lt;Table&gt;Ser or, when the row has none, by all its ...Ser columns.
    ''' </summary>
    Public Function GetOCTxLogInsertUpdateSQL_VarisFamily(pTable As String, pRow As DataRow) As String
        Dim lstKeys As New List(Of String)
        If pRow.Table.Columns.Contains(pTable & "Ser") Then
            lstKeys.Add(pRow.Table.Columns(pTable & "Ser").ColumnName)
        Else
            For Each col As DataColumn In pRow.Table.Columns
                If col.ColumnName.EndsWith("Ser", StringComparison.OrdinalIgnoreCase) Then lstKeys.Add(col.ColumnName)
            Next
        End If
        Return GetTxLogUpsertSQL("tblTx_" & pTable, GarnoLio.RowValues(pRow), lstKeys)
    End Function

    ''' <summary>Insert-or-update of a row read by GetTxLogSQL_ImpacFamily into the chart's tblTx_Impac_&lt;Table&gt;.</summary>
    Public Function GetOCTxLogInsertUpdateSQL_ImpacFamily(pTable As String, pRow As DataRow) As String
        Dim strKey As String = GetTxLogKey_ImpacFamily(pTable)
        If strKey = "" OrElse Not pRow.Table.Columns.Contains(strKey) Then Return ""
        Return GetTxLogUpsertSQL("tblTx_Impac_" & pTable, GarnoLio.RowValues(pRow), New List(Of String) From {strKey})
    End Function

    Private Function GetTxLogKey_ImpacFamily(pTable As String) As String
        Select Case pTable.ToUpper
            Case "PATIENT" : Return "Pat_ID1"
            Case "FLD_HST" : Return "FHS_ID"
            Case "MACHINE" : Return "MAC_ID"
            Case "DOSE_HST" : Return "DHS_ID"
            Case "SITE" : Return "SIT_ID"
            Case "TXFIELD" : Return "FLD_ID"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The insert-or-update of pValues (by column) into the TX-log mirror pMirror, the row found by pKeys plus, with
    ''' RVOverlap, this RV's lngRVID, as the other TX-log statements are.
    ''' </summary>
    Friend Function GetTxLogUpsertSQL(pMirror As String, pValues As Dictionary(Of String, Object), pKeys As List(Of String)) As String
        If pKeys.Count = 0 Then Return ""
        If GarnoLio.Settings.RVOverlap Then
            pValues("lngRVID") = GarnoLio.Settings.RVUID
            pKeys.Add("lngRVID")
        End If
        Return GarnoLio.InsertOrUpdateSQL(pMirror, pValues, pKeys)
    End Function

End Module

''' <summary>
''' The RV overlap part that every TX-log statement carries (with RVOverlap on: " AND lngRVID = n", ", lngRVID",
''' ", n"; else empty), and LastUpdate, the running count of statements committed so far for the current table.
''' </summary>
Public Class RvOverlapContext
    ''' <summary>A copy of pOther; Nothing gives an empty context.</summary>
    Public Sub New(pOther As RvOverlapContext)
        If pOther Is Nothing Then Return
        SharedWhere = pOther.SharedWhere
        SharedColumn = pOther.SharedColumn
        SharedValue = pOther.SharedValue
        LastUpdate = pOther.LastUpdate
    End Sub
    Public Property SharedWhere As String = ""
    Public Property SharedColumn As String = ""
    Public Property SharedValue As String = ""
    Public Property LastUpdate As Integer
End Class

''' <summary>The table being synched (TableName) and the overlap context shared by all tables.</summary>
Public Class TxLogTableState
    ''' <summary>A copy of pOther (the context stays shared); Nothing gives an empty state.</summary>
    Public Sub New(pOther As TxLogTableState)
        If pOther Is Nothing Then Return
        SharedData = pOther.SharedData
        TableName = pOther.TableName
    End Sub
    Public Property SharedData As RvOverlapContext
    Public Property TableName As String = ""
End Class

''' <summary>
''' One table's synch: the statement template (Query), the statements built from the RV rows (Statements), the
''' RadiationHstry keys for the sub-tables (RadHistories) and the newest HstryDateTime read (NewDate). The Process…
''' methods take one RV row each from ExecuteDataReader.
''' </summary>
Public Class TableSyncState
    ''' <summary>Statements are committed on the way once this many have gathered, as the radiation rows are.</summary>
    Friend Const FLUSHCOUNT As Integer = 10000

    ''' <summary>A copy of pOther with lists of its own; Nothing gives an empty state.</summary>
    Public Sub New(pOther As TableSyncState)
        If pOther Is Nothing Then Return
        TableState = pOther.TableState
        Query = pOther.Query
        If pOther.Statements IsNot Nothing Then Statements = New List(Of String)(pOther.Statements)
        If pOther.RadHistories IsNot Nothing Then RadHistories = New List(Of Integer)(pOther.RadHistories)
        NewDate = pOther.NewDate
    End Sub

    Public Sub ProcessPrescription(pReader As clsDataAccess.OCDataReader)
        AddStatement(pReader, CIntNull(pReader("intPrescriptionSer"), 0), Clean(CStrNull(pReader("strPrescriptionName"), "")),
                     Clean(CStrNull(pReader("strNotes"), "")), CIntNull(pReader("intNumberOfFractions"), 0),
                     Clean(CStrNull(pReader("strTechnique"), "")), Clean(CStrNull(pReader("strSite"), "")),
                     CDateNull(pReader("dteCreationDate"), #1/1/1900#), Clean(CStrNull(pReader("strCreationUserName"), "")),
                     CDateNull(pReader("dteHstryDateTime"), #1/1/1900#))
    End Sub

    ''' <summary>Also keeps the RadiationHstrySer for the sub-tables (ExternalFieldHstry, ExternalFieldCommonHstry).</summary>
    Public Sub ProcessRadiationHstry(pReader As clsDataAccess.OCDataReader)
        Dim intRadiationHstrySer As Integer = CIntNull(pReader("intRadiationHstrySer"), 0)
        AddStatement(pReader, intRadiationHstrySer, CDateNull(pReader("dteTreatmentStartTime"), #1/1/1900#),
                     CDblNull(pReader("dblTreatmentTime"), 0.0), CIntNull(pReader("intRadiationSer"), 0),
                     CIntNull(pReader("intFractionNumber"), 0), Clean(CStrNull(pReader("chrRadiationType"), "")),
                     Clean(CStrNull(pReader("strTreatmentDeliveryType"), "")), CDateNull(pReader("dteHstryDateTime"), #1/1/1900#))
        RadHistories.Add(intRadiationHstrySer)
    End Sub

    Public Sub ProcessRadiationRefPoint(pReader As clsDataAccess.OCDataReader)
        AddStatement(pReader, CIntNull(pReader("intRadiationSer"), 0), CIntNull(pReader("intRefPointSer"), 0),
                     CDateNull(pReader("dteHstryDateTime"), #1/1/1900#), CIntNull(pReader("intRTPlanSer"), 0))
    End Sub

    Public Sub ProcessRefPoint(pReader As clsDataAccess.OCDataReader)
        AddStatement(pReader, CIntNull(pReader("intRefPointSer"), 0), Clean(CStrNull(pReader("strRefPointId"), "")),
                     CDateNull(pReader("dteHstryDateTime"), #1/1/1900#), CIntNull(pReader("intPatientSer"), 0))
    End Sub

    Public Sub ProcessRefPointHstry(pReader As clsDataAccess.OCDataReader)
        AddStatement(pReader, CIntNull(pReader("intRefPointHstrySer"), 0), CDblNull(pReader("dblActualDose"), 0.0),
                     CIntNull(pReader("intRefPointSer"), 0), CDateNull(pReader("dteHstryDateTime"), #1/1/1900#),
                     CIntNull(pReader("intRadiationHstrySer"), 0))
    End Sub

    ''' <summary>
    ''' Keeps the row's HstryDateTime when it is the newest so far and adds Query filled with pValues followed by the
    ''' overlap condition, column and value; every FLUSHCOUNT statements are committed, LastUpdate counting them.
    ''' </summary>
    Private Sub AddStatement(pReader As clsDataAccess.OCDataReader, ParamArray pValues() As Object)
        Dim dteHstry As Date = CDateNull(pReader("dteHstryDateTime"), #1/1/1900#)
        If dteHstry > NewDate Then NewDate = dteHstry
        Dim oShared As RvOverlapContext = TableState.SharedData
        Dim lstArgs As New List(Of Object)(pValues)
        lstArgs.AddRange({oShared.SharedWhere, oShared.SharedColumn, oShared.SharedValue})
        Statements.Add(String.Format(Query, lstArgs.ToArray))
        If Statements.Count >= FLUSHCOUNT Then
            oShared.LastUpdate += Statements.Count
            GarnolioLog_Format("Total queries to be run for {0}: {1} ({2}-{3})", {TableState.TableName, Statements.Count, (oShared.LastUpdate - Statements.Count + 1), oShared.LastUpdate})
            GarnoLio.SQLCommitInBatches(clsDataAccess.enumDatabaseRef.treatmentDose, Statements, 100)
            Statements.Clear()
        End If
    End Sub

    Public Property TableState As TxLogTableState
    Public Property Query As String = ""
    Public Property Statements As New List(Of String)
    Public Property RadHistories As New List(Of Integer)
    Public Property NewDate As Date
End Class
