Imports onco.data

Partial Module GarnoLio

    ''' <summary>
    ''' The statement that writes one row of an Impac table into its clone in the chart database: an update of the
    ''' clone's row when it is there, else an insert. The clone has the table's name and the columns of the row (the
    ''' select list of GetCloneImportSQL_ForTable); the row is found by the table's own ID column.
    ''' </summary>
    Public Function GetClone_InsertUpdateStatement_ForTable(pRow As DataRow, pTableName As String) As String
        Dim strKey As String = GetCloneKeyColumn(pTableName)
        If strKey = "" OrElse Not pRow.Table.Columns.Contains(strKey) Then
            Throw New ArgumentException(String.Format("No clone key known for the table {0}.", pTableName))
        End If
        Return InsertOrUpdateSQL(pTableName, RowValues(pRow), {strKey})
    End Function

    ''' <summary>The row's values by column name.</summary>
    Friend Function RowValues(pRow As DataRow) As Dictionary(Of String, Object)
        Return pRow.Table.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) pRow(c))
    End Function

    ''' <summary>
    ''' IF NOT EXISTS … INSERT … ELSE UPDATE: pValues (by column name) as a new row of pTable, or, when the row with the
    ''' values of the pKeys columns is there, into its other columns. The statement is run as text (often in batches),
    ''' so the values stand in it as literals.
    ''' </summary>
    Friend Function InsertOrUpdateSQL(pTable As String, pValues As Dictionary(Of String, Object), pKeys As IEnumerable(Of String)) As String
        Dim lstColumns As New List(Of String), lstValues As New List(Of String), lstSets As New List(Of String), lstWhere As New List(Of String)
        For Each kvp As KeyValuePair(Of String, Object) In pValues
            Dim strValue As String = SQLLiteral(kvp.Value)
            lstColumns.Add("[" & kvp.Key & "]")
            lstValues.Add(strValue)
            If pKeys.Contains(kvp.Key, StringComparer.OrdinalIgnoreCase) Then
                lstWhere.Add(String.Format("[{0}] = {1}", kvp.Key, strValue))
            Else
                lstSets.Add(String.Format("[{0}] = {1}", kvp.Key, strValue))
            End If
        Next

        Dim strWhere As String = String.Join(" AND ", lstWhere)
        Return BuildSQL(String.Format("IF NOT EXISTS(SELECT * FROM [{0}] WHERE {1}) BEGIN ", pTable, strWhere),
                        String.Format("   INSERT INTO [{0}] ({1}) VALUES ({2}) END ", pTable, String.Join(",", lstColumns), String.Join(",", lstValues)),
                        If(lstSets.Count = 0, "", String.Format("ELSE BEGIN UPDATE [{0}] SET {1} WHERE {2} END ", pTable, String.Join(",", lstSets), strWhere)))
    End Function

    ''' <summary>The ID column that names one row of each Impac table that GetCloneImportSQL_ForTable reads.</summary>
    Private Function GetCloneKeyColumn(pTableName As String) As String
        Select Case pTableName.Trim.ToLower
            Case "admdept" : Return "ADE_ID"
            Case "admin" : Return "ADM_ID"
            Case "dose_hst" : Return "DHS_ID"
            Case "fld_hst" : Return "FHS_ID"
            Case "patient" : Return "Pat_ID1"
            Case "ident" : Return "IDENT_ID"
            Case "machine" : Return "MAC_ID"
            Case "staff" : Return "Staff_ID"
            Case "site" : Return "SIT_ID"
            Case "txfield" : Return "FLD_ID"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>A value as a SQL literal: NULL, a number in invariant form, a quoted date, 0x bytes, or quoted text with its quotes doubled.</summary>
    Private Function SQLLiteral(pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return "NULL"
        Select Case Type.GetTypeCode(pValue.GetType)
            Case TypeCode.Boolean
                Return If(CBool(pValue), "1", "0")
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Decimal
                Return Convert.ToString(pValue, Globalization.CultureInfo.InvariantCulture)
            Case TypeCode.Single, TypeCode.Double
                Dim dblValue As Double = Convert.ToDouble(pValue)
                If Double.IsNaN(dblValue) OrElse Double.IsInfinity(dblValue) Then Return "NULL"
                Return dblValue.ToString("R", Globalization.CultureInfo.InvariantCulture)
            Case TypeCode.DateTime
                Return "'" & CDate(pValue).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Select
        If TypeOf pValue Is Byte() Then Return "0x" & BitConverter.ToString(DirectCast(pValue, Byte())).Replace("-", "")
        Return "'" & pValue.ToString.Replace("'", "''") & "'"
    End Function

End Module
