' Builds and runs the SQL that charge pulling uses to measure a treatment. It returns per-day
' treatment and port counts, field and area counts, highest energy, series serial and field
' normalization method. Each function branches on GarnoLio.Settings.RVSystem, and on MosaiqVersion
' or ImpacUsesOCTables, to pick a table layout and SQL dialect. The patient, session and date
' values are formatted straight into the statement text. The text goes through ShowSQL before it
' runs through GetRVDT or GetFieldValue_RV. A null or missing result becomes 0 or an empty string,
' and every exception is rethrown; some functions call LogError before rethrowing.
Imports System.Data
Imports System.Data.SqlClient
Imports onco.business
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.presentation
Imports onco.data.constants
Imports onco.data.businessobjects

Partial Module modChargePull

#Region "Aria"


   ''' <summary>
   ''' Counts Charge rows for one patient on one day whose code matches either the configured IMRT
   ''' hospital code or the given CPT code. The result is 0 when the query returns no table or no
   ''' row. For an RVSystem outside the three handled cases no statement is built.
   ''' </summary>
   Private Function GetRVTreatmentCountOnDay(pPat_ID1 As Long,
                                             pDate As Date,
                                             pCPT As String,
                                             Optional pIMRTIdentifier As String = "") As Integer
      Try
         Dim strSQL As String = ""
         Dim strCriteria As New List(Of String)
         Dim outValue As Integer = 0
         Dim strValue As String = ""

         Select Case GarnoLio.Settings.RVSystem

            Case clsDataAccess.enumDatabaseRef.ImpacRx, clsDataAccess.enumDatabaseRef.ImpacMed
               strCriteria.Add("SELECT    COUNT(*) AS TreatmentCount ")
               strCriteria.Add("FROM      Charge cg ")
               strCriteria.Add("LEFT JOIN CPT     c ON cg.HSP_Code=c.HSP_Code ")
               strCriteria.Add("WHERE     cg.Pat_ID1={0} ")
               strCriteria.Add("AND       cg.Proc_Date='{1}' ")
               ' The IMRT path is taken when the caller passes "imrt tx" in any letter case, or
               ' when Is77418 accepts the CPT code. It matches the lowercased HSP code against the
               ' lowercased IMRT identifier setting instead of matching the CPT code. For example,
               ' "IMRT Tx" lowers to "imrt tx" and takes this path.
               If pIMRTIdentifier.ToLower = "imrt tx" OrElse Is77418(pCPT) Then
                  strCriteria.Add("AND        LOWER(c.HSP_Code)='{2}' ")
                  strValue = GarnoLio.Settings.IMRTIdentifier.ToLower
               Else
                  strCriteria.Add("AND        c.CPT_Code='{2}' ")
                  strValue = pCPT.Trim
               End If
               ' The date is written as yyyy-MM-dd and compared for equality with Proc_Date. The
               ' patient id goes in unquoted as a number. Doubling any single quote in the match
               ' value keeps the value inside its SQL literal.
               strSQL = String.Format(Join(strCriteria.ToArray, ControlChars.CrLf), pPat_ID1, pDate.ToString("yyyy-MM-dd"), strValue.Replace("'", "''"))

            Case clsDataAccess.enumDatabaseRef.VariansEclipse
               With strCriteria
                  .Add("SELECT COUNT(cg.CHG_ID) TreatmentCount")
                  .Add("FROM Charge cg")
                  .Add("LEFT JOIN CPT c ON cg.Hsp_Code = c.Hsp_Code")
                  .Add("WHERE cg.Pat_ID1 = {0}")
                  ' Casting to FLOAT, flooring and casting back drops the time of day. A charge at
                  ' 14:30 on day D therefore compares equal to D at midnight, and every charge of
                  ' that day is counted.
                  .Add("AND CAST(FLOOR(CAST(cg.Proc_DtTm as FLOAT)) AS DateTime) = '{1}'")
                  If (pIMRTIdentifier.ToLower = "imrt tx") OrElse Is77418(pCPT) Then
                     ' When Is77418 chose the IMRT path but no identifier was passed, the match
                     ' falls back to CPT code. A non-empty identifier other than "imrt tx" is
                     ' compared as passed.
                     If pIMRTIdentifier <> "" Then
                        .Add("AND LOWER(c.Hsp_Code) = '{2}'")
                        If pIMRTIdentifier.ToLower = "imrt tx" Then
                           strValue = GarnoLio.Settings.IMRTIdentifier.ToLower
                        Else
                           strValue = pIMRTIdentifier
                        End If
                     Else
                        .Add("AND c.CPT_Code = '{2}'")
                        strValue = pCPT.Trim
                     End If
                  Else
                     .Add("AND c.CPT_Code = '{2}'")
                     strValue = pCPT.Trim
                  End If
               End With
               ' This branch writes the date with ToShortDateString, so the literal follows the
               ' current culture's short date pattern rather than the fixed yyyy-MM-dd used above.
               strSQL = String.Format(Join(strCriteria.ToArray, ControlChars.CrLf), pPat_ID1, pDate.ToShortDateString, strValue.Replace("'", "''"))

         End Select

         ShowSQL(strSQL)

         Using RVData As DataTable = GetRVDT(strSQL, GarnoLio.Settings, 0, 120, True)
            If RVData IsNot Nothing Then
               If RVData.Rows.Count > 0 Then
                  outValue = CIntNull(RVData.Rows(0)("TreatmentCount"), 0)
               End If
            End If
         End Using

         Return outValue

      Catch ex As Exception
         ' Logs with this function's name, then rethrows so the caller still sees the failure.
         LogError(ex, "modChargePull", "GetRVTreatmentCountOnDay", "", "")
         Throw
      End Try
   End Function

#End Region


   ''' <summary>
   ''' Counts fields delivered with more than 10 actual MU whose field has a positive MUpGy. The
   ''' VariansMosaiq query reaches history through the session's course and counts distinct FieldId
   ''' values, so repeated deliveries of one field count once. The other query counts history rows
   ''' of the session itself with no DISTINCT.
   ''' </summary>
   Private Function GetFieldCount(pSessionSer As Long) As Integer

      Try
         Dim strSQL As String = ""
         Dim outValue As Integer = 0

         Select Case GarnoLio.Settings.RVSystem
            Case clsDataAccess.enumDatabaseRef.VariansMosaiq
               strSQL = BuildSQL("SELECT   COUNT(*) FieldCount",
                                    "FROM     (SELECT DISTINCT(FieldId) FROM vv_TreatmentFieldHstry t",
                                    "          JOIN   Session s ON t.CourseSer = s.CourseSer",
                                    "          JOIN   Field f ON f.RadiationSer = t.RadiationSer",
                                    "          WHERE  s.SessionSer= {0}",
                                    "          AND    f.MUpGy > 0 ",
                                    "          AND    t.ActualMU > 10) A")
            Case Else
               strSQL = BuildSQL("SELECT   COUNT(*) FieldCount",
                                 "FROM     TreatmentFieldHstry t",
                                 "JOIN     Field f ON f.RadiationSer=t.RadiationSer",
                                 "WHERE    t.SessionSer={0} ",
                                 "AND      MUpGy>0 ",
                                 "AND      ActualMU>10 ")
         End Select

         strSQL = String.Format(strSQL, pSessionSer)
         ShowSQL(strSQL)
         ' Reads the FieldCount column; a null or absent value yields 0 through the CIntNull
         ' default.
         outValue = CIntNull(GetFieldValue_RV("FieldCount", strSQL, GarnoLio.Settings, False), 0)
         Return outValue

      Catch ex As Exception
         ' Rethrows without logging, so any logging is left to the caller.
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Returns the highest energy of the session's fields divided by 1000 in SQL. VariansMosaiq
   ''' joins history through the course, VariansARIA through the session serial. Every other system
   ''' reads the EnergyMode column instead of Energy.
   ''' </summary>
   Private Function GetEnergy(pSessionSer As Long) As Integer

      Try
         Dim strSQL As String = ""
         Dim outValue As Integer = 0

         Select Case GarnoLio.Settings.RVSystem
            Case clsDataAccess.enumDatabaseRef.VariansMosaiq
               strSQL = BuildSQL("SELECT MAX(e.Energy)/1000 as Energy",
                                 "FROM EnergyMode e",
                                 "JOIN Field f ON e.EnergyModeSer=f.EnergyModeSer",
                                 "JOIN vv_TreatmentFieldHstry t ON t.RadiationSer=f.RadiationSer",
                                 "JOIN Session s ON s.CourseSer = t.CourseSer",
                                 "WHERE s.SessionSer={0}")
            Case clsDataAccess.enumDatabaseRef.VariansARIA
               strSQL = BuildSQL("SELECT MAX(e.Energy)/1000 AS Energy",
                                 "FROM EnergyMode e",
                                 "JOIN Field f ON e.EnergyModeSer=f.EnergyModeSer",
                                 "JOIN TreatmentFieldHstry fh ON f.RadiationSer=fh.RadiationSer",
                                 "JOIN Session s ON fh.SessionSer=s.SessionSer",
                                 "WHERE s.SessionSer={0}")
            Case Else
               strSQL = BuildSQL("SELECT MAX(e.EnergyMode)/1000 AS Energy",
                                 "FROM EnergyMode e",
                                 "JOIN Field f ON e.EnergyModeSer=f.EnergyModeSer",
                                 "JOIN TreatmentFieldHstry fh ON f.RadiationSer=fh.RadiationSer",
                                 "JOIN Session s ON fh.SessionSer=s.SessionSer",
                                 "WHERE s.SessionSer={0}")
         End Select

         strSQL = String.Format(strSQL, pSessionSer)
         ShowSQL(strSQL)
         ' With no treated fields MAX gives NULL, which CIntNull turns into 0.
         outValue = CIntNull(GetFieldValue_RV("Energy", strSQL, GarnoLio.Settings, False), 0)

         Return outValue

      Catch ex As Exception
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Looks up a SeriesSer from treatment history rows with exactly this treatment time and
   ''' patient.
   ''' </summary>
   Public Function GetSeriesSer(pTreatDate As Date, pPatSer As Integer) As Integer
      Try
         Dim strSQL As String
         Dim outValue As Integer

         Select Case GarnoLio.Settings.RVSystem
            Case clsDataAccess.enumDatabaseRef.VariansMosaiq
               strSQL = BuildSQL("SELECT *", "FROM vv_TreatmentFieldHstry", "WHERE TreatmentDateTime='{0}' AND PatientSer={1}")
            Case Else
               strSQL = BuildSQL("SELECT *", "FROM TreatmentFieldHstry", "WHERE TreatmentDateTime='{0}' AND PatientSer={1}")
         End Select

         ' The date is inserted with its default culture text, so a row matches only when its
         ' stored time equals that text exactly.
         strSQL = String.Format(strSQL, pTreatDate, pPatSer)
         ShowSQL(strSQL)
         outValue = CIntNull(GetFieldValue_RV("SeriesSer", strSQL, GarnoLio.Settings, False), 0)

         Return outValue

      Catch ex As Exception
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Counts treatment areas for a session from history rows with more than 10 actual MU. Only the
   ''' VariansMosaiq query honours pSeries; a value of 0 or less adds no series filter.
   ''' </summary>
   Private Function GetAreaCount(pSessionSer As Integer, Optional ByVal pSeries As Integer = 0) As Integer

      Try

         Dim strCriteria As New List(Of String)
         Dim strSQL As String = ""
         Dim outValue As Integer = 0

         With strCriteria
            Select Case GarnoLio.Settings.RVSystem
               Case clsDataAccess.enumDatabaseRef.VariansMosaiq
                  If GarnoLio.Settings.FieldsByPlanSetupID Then
                     ' DISTINCT over the FieldId and PlanSetupId pair means a field used in two
                     ' plan setups gives two rows. PlanSetupId is selected so the IMRT check below
                     ' can see it.
                     .Add("SELECT DISTINCT(FieldId),PlanSetupId FROM vv_TreatmentFieldHstry t")
                     .Add("JOIN   Session s ON s.CourseSer = t.CourseSer")
                     .Add("WHERE  s.SessionSer = {0}")
                     .Add("AND    ActualMU > 10 ")
                     ' The series number is concatenated directly rather than going through the
                     ' {0} placeholder, which holds only the session serial.
                     If pSeries > 0 Then .Add("AND    t.SeriesSer=" & pSeries)
                  Else
                     .Add("SELECT DISTINCT(FieldName) FROM vv_TreatmentFieldHstry t")
                     .Add("JOIN   Session s ON s.CourseSer = t.CourseSer")
                     .Add("WHERE  s.SessionSer = {0}")
                     .Add("AND    ActualMU > 10")
                     If pSeries > 0 Then .Add("AND    t.SeriesSer=" & pSeries)
                  End If

               Case Else
                  .Add("SELECT DISTINCT(FieldName)")
                  .Add("FROM   TreatmentFieldHstry")
                  .Add("WHERE  SessionSer = {0}")
                  .Add("AND    ActualMU > 10 ")
            End Select

            strSQL = String.Format(Join(strCriteria.ToArray, vbCrLf), pSessionSer)

         End With

         ShowSQL(strSQL)

         Using RVData As DataTable = GetRVDT(strSQL, GarnoLio.Settings, 0, 120, False)
            ' Any plan setup whose ID contains "IMRT" (case-sensitive) makes the whole count 1,
            ' so the IMRT plan counts as one area.
            ' Only the Mosaiq query selects PlanSetupId.
            If GarnoLio.Settings.FieldsByPlanSetupID AndAlso RVData.Columns.Contains("PlanSetupId") Then
               For Each RWData As DataRow In RVData.Rows
                  If CStrNull(RWData("PlanSetupId"), "").Contains("IMRT") Then
                     outValue = 1
                     Exit For
                  End If
               Next
            End If
            ' Without an IMRT plan the area count is the number of distinct rows. For example,
            ' three distinct field names give 3, while any "IMRT" plan setup gives 1. An empty
            ' result gives 0.
            If outValue = 0 Then
               outValue = RVData.Rows.Count
            End If
         End Using

         Return outValue

      Catch ex As Exception
         Throw
      End Try

   End Function

   ''' <summary>
   ''' Only the VariansMosaiq case queries the database. Every other system returns an empty string
   ''' at once, so callers must treat "" as "not known".
   ''' </summary>
   Private Function CheckFldNormMethod(pSessionSer As Long) As String
      Try
         Dim strSQL As String = ""
         Dim rtnValue As String = ""

         Select Case GarnoLio.Settings.RVSystem
            Case clsDataAccess.enumDatabaseRef.VariansMosaiq
               ' DISTINCT can still return several methods when the fields differ. Only the one
               ' value returned by GetFieldValue_RV reaches the caller.
               strSQL = BuildSQL("SELECT DISTINCT FldNormMethod",
                                 "FROM   vv_TreatmentFieldHstry t",
                                 "JOIN   Field f ON f.RadiationSer = t.RadiationSer",
                                 "JOIN   Session s ON s.CourseSer = t.CourseSer",
                                 "WHERE  s.SessionSer = {0}",
                                 "AND    f.MUpGy > 0")
            Case Else
               Return ""
         End Select

         strSQL = String.Format(strSQL, pSessionSer)
         ShowSQL(strSQL)

         rtnValue = CStrNull(GetFieldValue_RV("FldNormMethod", strSQL, GarnoLio.Settings, False), "")
         Return rtnValue

      Catch ex As Exception
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Counts ports (field rows) for a patient on one treatment day, using the table and column
   ''' names of the configured system.
   ''' </summary>
   Private Function CalcCharges_ImpacFamily_MaxFields(pintPat_ID1 As Integer,
                                                      pdteTxDate As Date) As Integer
      Try

         Dim outValue As Integer = 0
         Dim strDateStartStop As String = ""
         Dim strTxDateStart As String = ""
         Dim strTxDateStop As String = ""
         Dim strTxTimeStop As String = ""
         Dim strSQLStatement As String = ""

         Select Case GarnoLio.Settings.RVSystem
            Case clsDataAccess.enumDatabaseRef.VariansEclipse
               ' Within VariansEclipse the MosaiqVersion string picks the schema. Versions "2.3",
               ' "2.4" and "2.6" read dose history; every other value reads TxField start times.
               Select Case GarnoLio.Settings.MosaiqVersion
                  Case "2.3", "2.4", "2.6"
                     strTxDateStart = pdteTxDate.ToShortDateString
                     strTxDateStop = pdteTxDate.AddDays(1).ToShortDateString
                     ' Counts dose history rows from the start of the day up to the next day, but
                     ' only for fields that have a last treatment time. Both bounds use the
                     ' culture's short date format.
                     strSQLStatement = String.Format("SELECT COUNT(d.FLD_ID) as [Ports] FROM Dose_Hst d JOIN TxField t ON d.FLD_ID = t.FLD_ID WHERE d.Pat_ID1 = {0} AND d.Tx_DtTm >= '{1}' AND d.Tx_DtTm < '{2}' AND NOT t.Last_Tx_DtTm IS NULL", pintPat_ID1, strTxDateStart, strTxDateStop)
                  Case Else
                     ' For day D the window is from midnight of D up to midnight of D+1.
                     strTxDateStop = Format(DateAdd(DateInterval.Day, 1, pdteTxDate), "yyyy-MM-dd")
                     strTxDateStart = Format(pdteTxDate, "yyyy-MM-dd")
                     strSQLStatement = String.Format("SELECT COUNT(*) as [Ports] FROM TxField WHERE   Pat_ID1 = {0} AND Start_DtTm < '{1}' AND Start_DtTm >= '{2}' ", pintPat_ID1, strTxDateStop, strTxDateStart)
               End Select
            Case clsDataAccess.enumDatabaseRef.ImpacMed
               strTxDateStart = Format(pdteTxDate, "yyyy-MM-dd")
               strTxDateStop = Format(DateAdd(DateInterval.Day, 1, pdteTxDate), "yyyy-MM-dd")
               strTxTimeStop = Format(pdteTxDate, "HH:mm:ss")
               ' Besides the day window, the time-of-day text must be at or after pdteTxDate's own
               ' time. For example, with pdteTxDate at 09:15:00, a treatment at 08:00:00 that day
               ' is not counted.
               strSQLStatement = String.Format("SELECT COUNT(*) AS Ports FROM Dose_Hst WHERE  Pat_ID1 = {0} AND (Tx_Date >= '{1}' AND CONVERT(Tx_Time,SQL_VARCHAR) >='{2}')AND  Tx_Date <  '{3}' ", pintPat_ID1, strTxDateStart, strTxTimeStop, strTxDateStop)
            Case clsDataAccess.enumDatabaseRef.ImpacRx
               strTxDateStart = Format(pdteTxDate, "yyyy-MM-dd")
               strTxDateStop = Format(DateAdd(DateInterval.Day, 1, pdteTxDate), "yyyy-MM-dd")
               strTxTimeStop = Format(pdteTxDate, "HH:mm:ss")
               If GarnoLio.Settings.ImpacUsesOCTables Then
                  ' Counts fields that started on or after the treatment day and last treated
                  ' before the next day.
                  strSQLStatement = String.Format("SELECT COUNT(*) AS [Ports] FROM TxField WHERE    Pat_ID1 = {0} AND Start_Date >= '{1}'AND Last_TX_Date < '{2}' ", pintPat_ID1, strTxDateStart, strTxDateStop)
               Else
                  strSQLStatement = String.Format("SELECT COUNT(*) AS Ports FROM TxField WHERE    Pat_ID1 =  {0} AND Start_Date >= '{1}' AND Last_TX_Date < '{3}'", pintPat_ID1, strTxDateStart, strTxTimeStop, strTxDateStop)
               End If
         End Select

         ShowSQL(strSQLStatement)
         Using RVData As DataTable = GetRVDT(strSQLStatement, GarnoLio.Settings, 0, 120, False)
            If RVData IsNot Nothing Then
               If RVData.Rows.Count > 0 Then
                  ' Reads the Ports alias that every branch above gives its count.
                  outValue = CIntNull(RVData.Rows(0)("Ports"), 0)
               End If
            End If
         End Using
         Return outValue

      Catch ex As Exception
         LogError(ex, "modChargePull", "CalcCharges_ImpacFamily_MaxFields", "", "")
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Returns the highest delivered energy for a patient around an entry date. The window depends
   ''' on the system, and no matching rows gives 0.
   ''' </summary>
   Private Function CalcCharges_ImpacFamily_MaxEnergy(pintPatSer As Integer,
                                                      pdteEntry As Date) As Integer
      Try
         Dim strSQL As String = ""
         Select Case GarnoLio.Settings.RVSystem
            Case clsDataAccess.enumDatabaseRef.VariansEclipse
               Select Case GarnoLio.Settings.MosaiqVersion
                  Case "2.3", "2.4", "2.6"
                     ' One row for the patient: the highest energy of the whole day.
                     strSQL = "SELECT Max(d.Energy) AS Energy FROM Dose_Hst d WHERE d.Pat_ID1 = " & pintPatSer & " AND d.Tx_DtTm >= '" & pdteEntry.ToShortDateString & "' AND d.Tx_DtTm < '" & pdteEntry.AddDays(1).ToShortDateString & "' GROUP by d.Pat_ID1"
                  Case Else
                     ' The day runs from its midnight up to the next, whatever the treatments' times of day.
                     strSQL = "SELECT Max(d.Energy) AS Energy FROM Dose_Hst d WHERE d.Pat_ID1 = " & pintPatSer & " AND (d.Tx_DtTm >= '" & Format(pdteEntry, "yyyy-MM-dd") & "' AND d.Tx_DtTm < '" & Format(pdteEntry.AddDays(1), "yyyy-MM-dd") & "') GROUP by d.Pat_ID1"
               End Select
            Case clsDataAccess.enumDatabaseRef.ImpacMed
               ' As with the port count, only treatments on the entry day at or after the entry's
               ' time of day are included.
               strSQL = "SELECT Max(d.Energy) AS Energy FROM Dose_Hst d WHERE d.Pat_ID1 = " & pintPatSer & " AND Tx_Date <'" & Format(pdteEntry.AddDays(1), "yyyy-MM-dd") & "' AND Tx_Date >='" & Format(pdteEntry, "yyyy-MM-dd") & "' AND CONVERT(Tx_Time,SQL_VARCHAR) >='" & Format(pdteEntry, "HH:mm:ss") & "' "
            Case clsDataAccess.enumDatabaseRef.ImpacRx
               ' Uses a window around the entry time on the entry's date rather than the whole
               ' day; BETWEEN includes both ends. For example, an entry at 10:00 covers 09:30:00
               ' through 10:30:00. Energy is cast to INT before MAX so the maximum is numeric.
               strSQL = "SELECT Max(CAST(d.Energy AS INT)) AS Energy FROM Dose_Hst d WHERE d.Pat_ID1 = " & pintPatSer & " AND (d.Tx_Date = '" & Format(pdteEntry, "yyyy-MM-dd") & "' AND (d.Tx_Time BETWEEN '" & Format(pdteEntry.AddMinutes(-30), "HH:mm:ss") & "' AND '" & Format(pdteEntry.AddMinutes(30), "HH:mm:ss") & "')) GROUP by d.Pat_ID1, d.Tx_Date"
         End Select

         ShowSQL(strSQL)

         Return CIntNull(GetFieldValue_RV("Energy", strSQL, GarnoLio.Settings, False), 0)

      Catch ex As Exception
         LogError(ex, "modChargePull", "GetMaxEnergy", "", "")
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Counts dose history rows for a patient from the treatment time onward. Under VariansEclipse
   ''' only versions "2.3", "2.4" and "2.6" build a statement.
   ''' </summary>
   Private Function CalcCharges_ImpacFamily_Areas(pintPatSer As Integer,
                                                  pdteTX As Date) As Integer
      Try

         Dim strSQL As String = ""
         Dim outValue As Integer

         Select Case GarnoLio.Settings.RVSystem
            Case clsDataAccess.enumDatabaseRef.VariansEclipse
               Select Case GarnoLio.Settings.MosaiqVersion
                  Case "2.3", "2.4", "2.6"
                     ' The lower bound keeps pdteTX's time of day. The upper bound is pdteTX plus
                     ' one day written with the default culture date-time text.
                     strSQL = String.Format("SELECT COUNT(FLD_ID) AS numFields FROM Dose_Hst WHERE Pat_ID1 = {0} AND Tx_DtTm >= '{1}' AND Tx_DtTm < '{2}'", pintPatSer, pdteTX.ToString("yyyy-MM-dd HH:mm:ss"), pdteTX.AddDays(1))
               End Select

            ' DISTINCT applies to the single count row, not inside COUNT, so a field with several
            ' dose rows adds each one.
            Case Else
               ' The OC-tables variant turns Tx_Time into hh:mm:ss text with CONVERT style 108.
               ' The other variant uses the SQL_VARCHAR form of CONVERT.
               If GarnoLio.Settings.ImpacUsesOCTables Then
                  strSQL = "SELECT DISTINCT COUNT(d.Field_ID) AS numFields FROM Dose_Hst d WHERE Pat_ID1=" & pintPatSer & " AND Tx_Date <'" & Format(pdteTX.AddDays(1), "yyyy-MM-dd") & "' AND Tx_Date >='" & Format(pdteTX, "yyyy-MM-dd") & "' AND CONVERT(VARCHAR(11),Tx_Time,108) >='" & Format(pdteTX, "HH:mm:ss") & "' "
               Else
                  strSQL = "SELECT DISTINCT COUNT(d.Field_ID) AS numFields FROM Dose_Hst d WHERE Pat_ID1=" & pintPatSer & " AND Tx_Date <'" & Format(pdteTX.AddDays(1), "yyyy-MM-dd") & "' AND Tx_Date >='" & Format(pdteTX, "yyyy-MM-dd") & "' AND CONVERT(Tx_Time,SQL_VARCHAR) >='" & Format(pdteTX, "HH:mm:ss") & "' "
               End If
         End Select

         ShowSQL(strSQL)

         outValue = CIntNull(GetFieldValue_RV("numFields", strSQL, GarnoLio.Settings, False), 0)
         Return outValue

      Catch ex As Exception
         LogError(ex, "modChargePull", "GetNumAreas", "", "")
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Builds literal charge rows, one per session on consecutive days, and passes them to
   ''' ProcessAriaCharges as if they came from the RV database.
   ''' </summary>
   Public Sub InsertTestingCharges_SBRT(cSet As clsSettings)
      Try

         Dim CPT As String = "G0340"
         Dim CourseSer As Long = 100555
         Dim PatSer As Long = 16461
         Dim TreatDate As Date = CDateNull("2013-08-19", #1/1/1900#)
         Dim SessionSer As Long = 0
         Dim AISer As Long = 0
         Dim DeptSer As Long = 1
         Dim AttOncSer As Long = 1133
         Dim strDocID As String = "DOCXA"
         Dim strPatID As String = "E000000001"
         Dim NumSessions As Integer = 5

         Dim strSQL As New List(Of String)
         For x As Integer = 0 To NumSessions - 1
            ' The first row keeps the start date and each later row adds one day, so five sessions
            ' span five consecutive days.
            If x > 0 Then TreatDate = TreatDate.AddDays(1)
            ' With m as the current millisecond, each serial is its base plus m*111. For example,
            ' m = 7 gives SessionSer 100777 and AISer 200777.
            SessionSer = 100000 + CIntNull(Math.Round(Now.Millisecond, 0) * 100, 0) + CIntNull(Math.Round(Now.Millisecond, 0) * 10, 0) + CIntNull(Math.Round(Now.Millisecond, 0), 0)
            AISer = 200000 + CIntNull(Math.Round(Now.Millisecond, 0) * 100, 0) + CIntNull(Math.Round(Now.Millisecond, 0) * 10, 0) + CIntNull(Math.Round(Now.Millisecond, 0), 0)
            strSQL.Add(String.Format("SELECT '{0}' AS strCPT,{1} as CourseSer,{2} AS PatientSer,'{3}' AS TreatmentDate," & vbCrLf &
               "        {4} AS SessionSer, {5} AS ActivityInstanceSer,{6} AS DepartmentSer," & vbCrLf &
               "        {7} AS AttendingOncologistSer, '{8}' AS DoctorId,'{9}' AS PatientId ", CPT, CourseSer, PatSer, TreatDate, SessionSer, AISer, DeptSer, AttOncSer, strDocID, strPatID))
         Next
         ' The per-session SELECTs are joined with UNION so a single query returns one row per
         ' session.
         Using RVData As DataTable = GetRVDT(Join(strSQL.ToArray, " UNION "), cSet, 0, 120, False)
            ProcessAriaCharges(RVData, CDateNull("2013-08-19", #1/1/1900#), CDateNull("2013-08-25", #1/1/1900#), CDateNull("2012-01-01", #1/1/1900#), False)
         End Using

      Catch ex As Exception
         LogError(ex, "modChargePull", "InsertTestingCharges", "", "")
         ' Errors are logged and swallowed here; the Return ends the sub instead of rethrowing.
         Return
      End Try
   End Sub
End Module
