' Pulls patients in ID-ordered batches from the configured source database for the ImpacFamily
' systems. InitialPatientPull_ImpacFamily asks InitialPatientPullSQL_ImpacFamily for a query
' template chosen by Settings.RVSystem. InitialPatientPullBuildSQL_ImpacFamily then fills that
' template's numbered placeholders with the last patient ID seen and with filters taken from
' Settings. Each returned row that has an SSN, or every row when GenerateSSNs is set, goes to
' ProcessPatient_ImpacFamily. The two SQL functions must agree on placeholder numbering for each
' RVSystem, because one writes the slots and the other fills them.
Partial Module modPatientPull

    ''' <summary>
    ''' Returns an unfilled template whose {n} slots are filled later by
    ''' InitialPatientPullBuildSQL_ImpacFamily. The batch size is concatenated in now, so during one
    ''' pull every batch uses the InitialPullNumberPerBatch read when the template was built. Any
    ''' RVSystem without a Case here yields an empty string.
    ''' </summary>
    Private Function InitialPatientPullSQL_ImpacFamily() As String
        Dim mstrSQL As String = ""

        Select Case Settings.RVSystem
            Case onco.data.clsDataAccess.enumDatabaseRef.RVMOSAIQ
                ' Both branches return the same columns and the same two slots: {0} for the last
                ' patient ID and {1} for extra filter text. They differ only in how the edit date
                ' and time are joined into HstryDateTime: SQL Server CONVERT styles 121 and 108
                ' when the OC tables are read, and CONCAT with SQL_CHAR otherwise.
                If Settings.ImpacUsesOCTables Then
                    ' VARCHAR(10) keeps only the yyyy-mm-dd part of style 121, and style 108 gives
                    ' hh:mi:ss, so HstryDateTime reads as the date, one space, then the time.
                    mstrSQL = BuildSQL({
                                  "SELECT TOP " & Settings.InitialPullNumberPerBatch & " A.Pat_ID1 AS PatientID,",
                                  "    A.Birth_Date AS DateOfBirth, ",
                                  "    '' as PatientID2, RTRIM(A.SS_Number) as SSN, ",
                                  "    A.Last_Name as LastName, A.First_Name FirstName, A.Middle_Name as MiddleName, ",
                                  "    B.Gender as Sex, B.Marital, B.Pat_Emp_Stat as PatEmploymentStatus, ",
                                  "    B.Pat_Adr1 as AddressLine1, B.Pat_Adr2 as AddressLine2, ",
                                  "    B.Pat_City as CityOrTownship, B.Pat_State as StateOrProvince, ",
                                  "    B.Pat_Postal as PostalCode, B.Pat_Home_Phone as HomePhone,",
                                  "    B.Pat_Work_Phone as WorkPhone, B.Pat_Country as Country, ",
                                  "    B.Create_Date as CreationDate, ",
                                  "    Convert(VARCHAR(10),B.Edit_Date, 121) + ' ' + Convert(VARCHAR(11),B.Edit_Time, 108) as HstryDateTime, ",
                                  "    B.Emg_FName,B.Emg_LName,B.Emg_Adr1,B.Emg_Adr2,B.Emg_City,B.Emg_State,B.Emg_Postal,B.Emg_Country,",
                                  "    B.Emg_Home_Phone,B.Emg_CellPhone,B.Emg_Work_Phone,B.Emg_EMail,B.Emg_Relate, ",
                                  "    B.Ref_Md_ID as RefIDNum ",
                                  "FROM Patient A Inner JOIN Admin B ON A.Pat_ID1 = B.Pat_ID1 ",
                                  "WHERE A.Pat_ID1 > {0} {1}",
                                  "Order By A.Pat_ID1"
                             })
                Else
                    ' PatientID2 is a constant empty string in both RVMOSAIQ branches, so later
                    ' code sees the column but never a value from the database.
                    mstrSQL = BuildSQL({
                                  "SELECT TOP " & Settings.InitialPullNumberPerBatch & " A.Pat_ID1 AS PatientID,",
                                  "    A.Birth_Date AS DateOfBirth,",
                                  "    '' AS PatientID2, RTRIM(A.SS_Number) AS SSN,",
                                  "    A.Last_Name as LastName, A.First_Name FirstName, A.Middle_Name as MiddleName, ",
                                  "    B.Gender as Sex, B.Marital, B.Pat_Emp_Stat as PatEmploymentStatus, ",
                                  "    B.Pat_Adr1 as AddressLine1, B.Pat_Adr2 as AddressLine2, ",
                                  "    B.Pat_City as CityOrTownship, B.Pat_State as StateOrProvince, ",
                                  "    B.Pat_Postal as PostalCode, B.Pat_Home_Phone as HomePhone,",
                                  "    B.Pat_Work_Phone as WorkPhone, B.Pat_Country as Country, ",
                                  "    B.Create_Date as CreationDate, ",
                                  "    CONCAT(CONCAT(Convert(B.Edit_Date, SQL_CHAR),' '),Convert(B.Edit_Time, SQL_CHAR)) as HstryDateTime, ",
                                  "    B.Emg_FName,B.Emg_LName,B.Emg_Adr1,B.Emg_Adr2,B.Emg_City,B.Emg_State,B.Emg_Postal,B.Emg_Country,",
                                  "    B.Emg_Home_Phone,B.Emg_CellPhone,B.Emg_Work_Phone,B.Emg_EMail,B.Emg_Relate, ",
                                  "    B.Ref_Md_ID as RefIDNum ",
                                  "FROM Patient A Inner JOIN Admin B ON A.Pat_ID1 = B.Pat_ID1 ",
                                  "WHERE A.Pat_ID1 > {0} {1} ",
                                  "Order By A.Pat_ID1"
                             })
                End If

            Case onco.data.clsDataAccess.enumDatabaseRef.RVLANTIS
                ' PPQueryNumber_LANTIS picks between two query shapes; only the exact text "1"
                ' selects the first, and any other value, including an empty one, selects the
                ' IDENT join.
                Dim mstrInitialPullQuery As String = onco.data.clsSharedMethod.CStrNull(GarnolioReadINI_RV("PPQueryNumber_LANTIS", "", 0), "")
                If mstrInitialPullQuery = "1" Then
                    ' Takes PatientID2 from Patient.Pat_IDA and the SSN from Admin. There are five
                    ' slots: {0} to {2} are the primary ID, secondary ID and account number column
                    ' expressions, {3} is the last patient ID and {4} is the extra filter text.
                    mstrSQL = "SELECT TOP " & Settings.InitialPullNumberPerBatch & " A.Pat_ID1 as PatientID, A.Birth_Date as DateOfBirth, A.Pat_IDA AS PatientID2,RTRIM(B.SS_Number) as SSN,A.Last_Name AS LastName,A.First_Name AS FirstName,A.Middle_Name AS MiddleName,B.Gender as Sex,B.Marital,B.Pat_Emp_Stat AS PatEmploymentStatus, B.Pat_Adr1 AS AddressLine1,B.Pat_Adr2 AS AddressLine2, B.Pat_City AS CityOrTownship, B.Pat_State AS StateOrProvince, B.Pat_Postal AS PostalCode, B.Pat_Home_Phone AS HomePhone,B.Pat_Work_Phone AS WorkPhone, B.Pat_Country AS Country, B.Create_Date AS CreationDate, CONCAT(CONCAT(CONVERT(B.Edit_Date, SQL_CHAR), ' '),CONVERT(B.Edit_Time, SQL_CHAR)) AS HstryDateTime, B.Emg_FName,B.Emg_LName,B.Emg_Adr1,B.Emg_Adr2,B.Emg_City,B.Emg_State,B.Emg_Postal,B.Emg_Country,B.Emg_Home_Phone,B.Emg_CellPhone,B.Emg_Work_Phone,B.Emg_EMail,B.Emg_Relate,B.Student,B.Disabled,B.Ref_Md_ID AS RefIDNum,{0} AS PrimID,{1} AS SecondaryID,{2} AS AcctNum FROM Patient A INNER JOIN Admin B ON A.Pat_ID1 = B.Pat_ID1 WHERE A.Pat_ID1 > {3} {4} ORDER By A.Pat_ID1 "
                Else
                    ' Has the same slots as the first shape, but PatientID2 comes from IDENT.IDA
                    ' and the SSN from Patient; the inner join to IDENT leaves out any patient
                    ' with no IDENT row.
                    mstrSQL = "SELECT TOP " & Settings.InitialPullNumberPerBatch & " A.Pat_ID1 as PatientID, A.Birth_Date as DateOfBirth, C.IDA AS PatientID2,RTRIM(A.SS_Number) as SSN,A.Last_Name AS LastName,A.First_Name AS FirstName,A.Middle_Name AS MiddleName,B.Gender as Sex,B.Marital,B.Pat_Emp_Stat AS PatEmploymentStatus, B.Pat_Adr1 AS AddressLine1,B.Pat_Adr2 AS AddressLine2, B.Pat_City AS CityOrTownship, B.Pat_State AS StateOrProvince, B.Pat_Postal AS PostalCode, B.Pat_Home_Phone AS HomePhone,B.Pat_Work_Phone AS WorkPhone, B.Pat_Country AS Country, B.Create_Date AS CreationDate, CONCAT(CONCAT(CONVERT(B.Edit_Date, SQL_CHAR), ' '),CONVERT(B.Edit_Time, SQL_CHAR)) AS HstryDateTime, B.Emg_FName,B.Emg_LName,B.Emg_Adr1,B.Emg_Adr2,B.Emg_City,B.Emg_State,B.Emg_Postal,B.Emg_Country,B.Emg_Home_Phone,B.Emg_CellPhone,B.Emg_Work_Phone,B.Emg_EMail,B.Emg_Relate,B.Student,B.Disabled,B.Ref_Md_ID AS RefIDNum,{0} AS PrimID,{1} AS SecondaryID,{2} AS AcctNum FROM Patient A INNER JOIN Admin B ON A.Pat_ID1 = B.Pat_ID1 INNER JOIN IDENT C ON C.Pat_ID1 = A.Pat_ID1 WHERE A.Pat_ID1 > {3} {4} ORDER By A.Pat_ID1"
                End If
            Case onco.data.clsDataAccess.enumDatabaseRef.RVMOSAIQ_12

                ' When this is set, the ID columns and all filters are resolved into the text here
                ' rather than in the builder.
                If Settings.AlternateMosaiqPatientPullQuery Then
                    Dim mstrPrimaryIDField As String = Settings.RVPrimaryIDField 'PrimaryID
                    Dim mstrSecondaryIDField As String = Settings.RVSecondaryIDField 'SecID
                    Dim mstrAcctNumField As String = Settings.RVAcctNumField 'AcctNum

                    ' Each table in the alternate query gets a fixed one-letter alias, and the
                    ' alias chosen for an ID column below must match the one given to its table in
                    ' the FROM clause.
                    Dim PatientAlphaDesig As String = "A"
                    Dim AdminAlphaDesig As String = "B"
                    Dim IDENTAlphaDesig As String = "C"
                    Dim VW_AlphaDesig As String = "D"
                    Dim ACCOUNTSAlphaDesig As String = "E"
                    Dim ADMDEPTAlphaDesig As String = "F"

                    Dim mstrPrimaryIDTable As String = onco.data.clsSharedMethod.CStrNull(GarnolioReadINI_RV("PrimaryIDTable", "IDENT", 0), "")
                    Dim mstrSecondaryIDTable As String = onco.data.clsSharedMethod.CStrNull(GarnolioReadINI_RV("SecondaryIDTable", "IDENT", 0), "")
                    Dim mstrAcctNumTable As String = onco.data.clsSharedMethod.CStrNull(GarnolioReadINI_RV("AcctNumTable", "IDENT", 0), "")
                    Dim mstrPrimaryIDTable_Alpha As String = ""
                    Dim mstrSecondaryIDTable_Alpha As String = ""
                    Dim mstrAcctNumTable_Alpha As String = ""

                    ' Matching is on the upper-cased table name, so ident and IDENT both map to
                    ' alias C; a name outside these six leaves the alias empty.
                    Select Case mstrPrimaryIDTable.ToUpper
                        Case "PATIENT"
                            mstrPrimaryIDTable_Alpha = PatientAlphaDesig
                        Case "ADMIN"
                            mstrPrimaryIDTable_Alpha = AdminAlphaDesig
                        Case "VW_PATIENT"
                            mstrPrimaryIDTable_Alpha = VW_AlphaDesig
                        Case "ACCOUNTS"
                            mstrPrimaryIDTable_Alpha = ACCOUNTSAlphaDesig
                        Case "ADMDEPT"
                            mstrPrimaryIDTable_Alpha = ADMDEPTAlphaDesig
                        Case "IDENT"
                            mstrPrimaryIDTable_Alpha = IDENTAlphaDesig
                    End Select

                    Select Case mstrSecondaryIDTable.ToUpper
                        Case "PATIENT"
                            mstrSecondaryIDTable_Alpha = PatientAlphaDesig
                        Case "ADMIN"
                            mstrSecondaryIDTable_Alpha = AdminAlphaDesig
                        Case "VW_PATIENT"
                            mstrSecondaryIDTable_Alpha = VW_AlphaDesig
                        Case "ACCOUNTS"
                            mstrSecondaryIDTable_Alpha = ACCOUNTSAlphaDesig
                        Case "ADMDEPT"
                            mstrSecondaryIDTable_Alpha = ADMDEPTAlphaDesig
                        Case "IDENT"
                            mstrSecondaryIDTable_Alpha = IDENTAlphaDesig
                    End Select

                    Select Case mstrAcctNumTable.ToUpper
                        Case "PATIENT"
                            mstrAcctNumTable_Alpha = PatientAlphaDesig
                        Case "ADMIN"
                            mstrAcctNumTable_Alpha = AdminAlphaDesig
                        Case "VW_PATIENT"
                            mstrAcctNumTable_Alpha = VW_AlphaDesig
                        Case "ACCOUNTS"
                            mstrAcctNumTable_Alpha = ACCOUNTSAlphaDesig
                        Case "ADMDEPT"
                            mstrAcctNumTable_Alpha = ADMDEPTAlphaDesig
                        Case "IDENT"
                            mstrAcctNumTable_Alpha = IDENTAlphaDesig
                    End Select

                    Dim mstrPrimaryIDFieldSQL As String
                    Dim mstrSecondaryIDFieldSQL As String
                    Dim mstrAcctNumFieldSQL As String

                    ' An empty field setting becomes the SQL literal '' so the select list still
                    ' has the column. Otherwise the field is qualified by its table's alias, e.g.
                    ' table ACCOUNTS with field AcctNo gives E.AcctNo.
                    If Not mstrPrimaryIDField = "" Then
                        mstrPrimaryIDFieldSQL = String.Format("{0}.{1}", mstrPrimaryIDTable_Alpha, mstrPrimaryIDField)
                    Else
                        mstrPrimaryIDFieldSQL = "''"
                    End If

                    If Not mstrSecondaryIDField = "" Then
                        mstrSecondaryIDFieldSQL = String.Format("{0}.{1}", mstrSecondaryIDTable_Alpha, mstrSecondaryIDField)
                    Else
                        mstrSecondaryIDFieldSQL = "''"
                    End If

                    If Not mstrAcctNumField = "" Then
                        mstrAcctNumFieldSQL = String.Format("{0}.{1}", mstrAcctNumTable_Alpha, mstrAcctNumField)
                    Else
                        mstrAcctNumFieldSQL = "''"
                    End If

                    Dim pInstIDFilter As String
                    ' InstIDFilter is written verbatim into an IN list on the AdmDept alias F, so
                    ' it must already be SQL list text such as 3,7; an empty setting adds nothing.
                    If Not Settings.InstIDFilter = "" Then
                        pInstIDFilter = String.Format(" AND {0}.Inst_ID IN ({1}) ", ADMDEPTAlphaDesig, Settings.InstIDFilter)
                    Else
                        pInstIDFilter = " "
                    End If


                    Dim mstrSSNfilter As String
                    ' IgnoreSSNs is likewise written verbatim inside NOT IN (...) and compared
                    ' with the right-trimmed SSN, so its entries must already be SQL literals
                    ' ready for that list.
                    If Not Settings.IgnoreSSNs = "" Then
                        mstrSSNfilter = "AND RTRIM(" & PatientAlphaDesig & ".SS_Number) NOT IN (" & Settings.IgnoreSSNs & ")"
                    Else
                        mstrSSNfilter = " "
                    End If
                    ' The Pat_ID1 list and the initial creation date go with the SSN filter, as
                    ' on the other MOSAIQ 12 path.
                    If Not Settings.PatID1List = "" Then mstrSSNfilter &= String.Format(" AND {0}.Pat_ID1 IN ({1}) ", PatientAlphaDesig, Settings.PatID1List)
                    If Settings.InitialPullCreationDate > onco.data.clsSharedMethod.NULLDATE Then mstrSSNfilter &= String.Format(" AND {0}.Create_DtTm >= '{1}' ", AdminAlphaDesig, Settings.InitialPullCreationDate)

                    ' The test is added only when a primary ID field is configured. Without one,
                    ' PrimID is the literal '', and the COALESCE test would drop every row. With a
                    ' field set, rows whose ID is NULL or empty are excluded; e.g. a NULL C.IDA
                    ' gives COALESCE(C.IDA,'') = '', and the row is left out.
                    Dim pstrRequirePrimaryIDSQL As String = If(Settings.RequirePrimaryID AndAlso mstrPrimaryIDField <> "",
                                                           "AND COALESCE(" & mstrPrimaryIDFieldSQL & ", '') <> '' " & vbCrLf,
                                                           "")

                    ' The table aliases are format arguments {0} to {7} and {11}, and the filter
                    ' texts are {8} to {10}. The last patient ID cannot be a slot in this call, so
                    ' it is written as the marker [[LastID]] and turned back into {0} after
                    ' formatting, ready for the builder's own String.Format. Edit_DtTm takes the
                    ' later of the Patient and Admin edit times. The Accounts join keeps only each
                    ' patient's most recent row, and patients without accounts still appear with
                    ' NULLs.
                    mstrSQL = String.Format("SELECT DISTINCT TOP " & Settings.InitialPullNumberPerBatch & " {0}.Pat_ID1 AS PatientID," &
                                            "{0}.Birth_DtTm AS DateOfBirth,RTRIM({0}.SS_Number) AS SSN, " &
                                            "(CASE WHEN {0}.Edit_DtTm > {1}.Edit_DtTm THEN {0}.Edit_DtTm ELSE {1}.Edit_DtTm END) AS Edit_DtTm, " &
                                            "{0}.Last_Name AS LastName," &
                                            "{0}.First_Name AS FirstName," &
                                            "{0}.Middle_Name AS MiddleName, " &
                                            "{1}.Gender AS Sex,{1}.Marital,{1}.Pat_Emp_Stat AS PatEmploymentStatus,{1}.Pat_Adr1 AS AddressLine1, " &
                                            "{1}.Pat_Adr2 AS AddressLine2,{1}.Pat_City AS CityOrTownShip,{1}.Pat_State AS StateOrProvince,{1}.Pat_Postal AS PostalCode,{1}.Pat_Home_Phone " &
                                            " AS HomePhone,{1}.Pat_Work_Phone AS WorkPhone,{1}.Pat_Country AS Country,{1}.Pat_CellPhone as CellPhone,{1}.Pat_Pager AS Pager,{1}.Pat_Email AS email, " &
                                            "{1}.Create_DtTm AS CreationDate,{1}.Edit_DtTm AS HstryDateTime, " &
                                            "{1}.Emg_FName,{1}.EMG_LName,{1}.Emg_Adr1,{1}.Emg_Adr2,{1}.Emg_City,{1}.Emg_State,{1}.Emg_Postal,{1}.Emg_Country,{1}.Emg_Home_Phone," &
                                            "{1}.Emg_CellPhone,{1}.Emg_Work_Phone,{1}.Emg_EMail,{1}.Emg_Relate,{1}.Employed,{1}.Student,{1}.Disabled,COALESCE({1}.Ref_Md_ID,0) AS RefIDNum," &
                                            "COALESCE({1}.Attending_Md_Id,0) AS PhysID,{2} AS PrimID,{3} AS SecondaryID,{4} AS AcctNum " &
                                            "FROM Patient {0} INNER JOIN Admin {1} ON {0}.Pat_ID1 = {1}.Pat_ID1 JOIN IDENT {5} ON {0}.Pat_ID1={5}.Pat_Id1 INNER JOIN vw_Patient {6} ON {0}.Pat_ID1 = {6}.Pat_ID1 JOIN AdmDept {7} ON {0}.Pat_ID1 = {7}.Pat_ID1 " &
                                            "LEFT JOIN Accounts {11} ON {0}.Pat_ID1 = {11}.Pat_ID1 AND {11}.Create_DtTm = (SELECT MAX(Create_DtTm) FROM Accounts WHERE Pat_ID1 = {0}.Pat_ID1) " &
                                            "WHERE {0}.Pat_ID1 > [[LastID]] {8} {9} {10} ORDER BY {0}.Pat_ID1 ",
                                            PatientAlphaDesig, AdminAlphaDesig, mstrPrimaryIDFieldSQL, mstrSecondaryIDFieldSQL, mstrAcctNumFieldSQL,
                                            IDENTAlphaDesig, VW_AlphaDesig, ADMDEPTAlphaDesig, pInstIDFilter, mstrSSNfilter, pstrRequirePrimaryIDSQL, ACCOUNTSAlphaDesig).Replace("[[LastID]]", "{0}")
                Else
                    ' This template has seven slots for the builder: {0} primary ID, {1} secondary
                    ' ID, {2} account number inside the Accounts subquery, {3} last patient ID,
                    ' {4} institution filter, {5} the Pat_ID1 list plus the SSN and creation-date
                    ' filters, and {6} the required-primary-ID test. The inner join to AdmDept E
                    ' is what the institution filter tests, and it leaves out patients with no
                    ' AdmDept row. The Accounts LEFT JOIN keeps patients without accounts and uses
                    ' only each patient's latest account.
                    mstrSQL = BuildSQL({
                                  "SELECT DISTINCT TOP " & Settings.InitialPullNumberPerBatch & " A.Pat_ID1 as PatientID,",
                                  "    A.Birth_DtTm as DateOfBirth,",
                                  "    '' as PatientID2, RTRIM(A.SS_Number) as SSN,",
                                  "    (CASE WHEN A.Edit_DtTm >= B.Edit_DtTm THEN A.Edit_DtTm ELSE B.Edit_DtTm END ) as Edit_DtTm,",
                                  "    A.Last_Name as LastName, A.First_Name as FirstName, A.Middle_Name as MiddleName, ",
                                  "    B.Gender as Sex, B.Marital, B.Pat_Emp_Stat as PatEmploymentStatus, ",
                                  "    B.Pat_Adr1 as AddressLine1, B.Pat_Adr2 as AddressLine2, ",
                                  "    B.Pat_City as CityOrTownship, B.Pat_State as StateOrProvince, ",
                                  "    B.Pat_Postal as PostalCode, B.Pat_Home_Phone as HomePhone,",
                                  "    B.Pat_Work_Phone as WorkPhone, B.Pat_Country as Country, ",
                                  "    B.Pat_CellPhone as CellPhone, B.Pat_Pager as Pager, B.Pat_EMail as email,",
                                  "    B.Create_DtTm as CreationDate, B.Edit_DtTm as HstryDateTime, ",
                                  "    B.Emg_FName,B.Emg_LName,B.Emg_Adr1,B.Emg_Adr2,B.Emg_City,B.Emg_State,B.Emg_Postal,B.Emg_Country,",
                                  "    B.Emg_Home_Phone,B.Emg_CellPhone,B.Emg_Work_Phone,B.Emg_EMail,B.Emg_Relate,B.Student,B.Employed,B.Disabled, ",
                                  "    COALESCE({0},'') AS PrimID, {1} AS SecondaryID, D.AcctNum,",
                                  "    COALESCE(B.Ref_Md_ID,0) as RefIDNum,COALESCE(B.Attending_Md_Id,0) AS PhysID ",
                                  "FROM Patient A ",
                                  "INNER JOIN Admin B ON A.Pat_ID1 = B.Pat_ID1 ",
                                  "INNER JOIN vw_Patient C ON A.Pat_ID1 = C.Pat_ID1 ",
                                  "LEFT JOIN (SELECT {2} AS AcctNum,acc.Pat_ID1 ",
                                  "           FROM Accounts acc WHERE acc.Create_DtTm = (SELECT MAX(Create_DtTm) FROM Accounts WHERE Pat_ID1 = acc.Pat_ID1)) D ON A.Pat_ID1=D.Pat_ID1 ",
                                  "JOIN AdmDept E ON E.Pat_ID1=A.Pat_ID1 ",
                                  "WHERE A.Pat_ID1 > {3} ",
                                  "{4}{5}{6}ORDER BY A.Pat_ID1"
                             })
                End If

        End Select

        Return mstrSQL
    End Function

    ''' <summary>
    ''' Runs a query for every Pat_ID1 whose Patient or Admin row was edited at or after
    ''' pCaptureDate and returns the IDs as one comma-separated string. The edit date and time are
    ''' joined as text and compared with the capture date formatted as yyyy-MM-dd HH:mm:ss, so the
    ''' test is a string comparison that holds only while both sides share that layout.
    ''' </summary>
    Private Function GetIMPACPat_IDList(pCaptureDate As DateTime, Optional pImpacUsesOCTables As Boolean = False) As String
        Dim pstrPatientIDList As String = ""

        Dim pobjDT As DataTable = Nothing
        Try
            Dim pstrCaptureDate As String = Format(pCaptureDate, "yyyy-MM-dd HH:mm:ss")
            ' pstrPatientIDList holds the query text here; the ID list itself is built in
            ' pstrPatientIDs. UNION ALL keeps duplicates, so a patient edited in both tables
            ' appears twice, and the constant -1 row means the result is never empty. For example,
            ' edits to patients 12 and 40 in Patient and to 12 in Admin could come back as
            ' "12,40,12,-1".
            pstrPatientIDList = String.Format("SELECT A.Pat_ID1 FROM Patient A WHERE CONCAT(CONCAT(CONVERT(A.Edit_Date,SQL_CHAR),' '),CONVERT(A.Edit_Time,SQL_CHAR)) >= '{0}' " &
                                              "UNION ALL SELECT B.Pat_ID1 FROM Admin B WHERE CONCAT(CONCAT(CONVERT(B.Edit_Date,SQL_CHAR),' '),CONVERT(B.Edit_Time,SQL_CHAR)) >= '{0}' UNION ALL " &
                                              "SELECT -1 AS Pat_ID1 ", pstrCaptureDate)

            onco.data.clsSharedMethod.GarnolioLog(pstrPatientIDList, "", "")


            ' pImpacUsesOCTables decides which database answers: the OC connection through
            ' clsDataAccess.GetDT, or the source system through GetRVDT.
            If pImpacUsesOCTables Then
                pobjDT = onco.data.clsDataAccess.GetDT(onco.data.clsDataAccess.enumDatabaseRef.OC, pstrPatientIDList, -1)
            Else
                pobjDT = GetRVDT(pstrPatientIDList, Settings, 0, 120, False)
            End If

            Dim pobjPatientIDList As List(Of String) = New List(Of String)
            Dim pstrPatientIDs As String = ""

            ' Each row's Pat_ID1 is read as text; a NULL becomes an empty string that still takes
            ' a place in the list.
            For Each objRow As DataRow In pobjDT.Rows
                pobjPatientIDList.Add(onco.data.clsSharedMethod.CStrNull(objRow("Pat_ID1"), ""))
            Next

            pstrPatientIDs = Join(pobjPatientIDList.ToArray, ",")
            ' Falls back to -1 so the returned text is still a usable IN-list value when no IDs
            ' were collected.
            If pstrPatientIDs = "" Then
                pstrPatientIDs = "-1"
            End If

            Return pstrPatientIDs
        Catch ex As Exception
            Throw
        Finally
            ' The table is released in Finally whether the query succeeded or threw.
            onco.data.clsSharedMethod.DestroyDataTable(pobjDT)
        End Try

    End Function

    ''' <summary>
    ''' Runs the whole initial pull as keyset paging. Each query asks for the next
    ''' InitialPullNumberPerBatch patients with Pat_ID1 above the last one handled, ordered by
    ''' Pat_ID1. The loop stops on an empty batch or when the background worker has a cancellation
    ''' request. For example, with a batch size of 100, a first batch ending at ID 250 makes the
    ''' next query start at Pat_ID1 &gt; 250.
    ''' </summary>
    Private Sub InitialPatientPull_ImpacFamily()
        ' Starts at the Integer default 0, so the first batch takes patients with Pat_ID1 above 0.
        Dim mLastID As Integer
        Dim oRow As DataRow
        Dim mintProcessResult As Integer

        Try
            Dim mstrSQL As String = ""
            ' The template is built once and reused for every batch; only the last ID changes
            ' between calls to the builder.
            mstrSQL = InitialPatientPullSQL_ImpacFamily()

            Dim pstrBuiltSQL As String = InitialPatientPullBuildSQL_ImpacFamily(mstrSQL, mLastID)
            ' ShowSQL receives the template with its placeholders, not the filled query that runs.
            ShowSQL(mstrSQL)

            ' YDIF-113
            Dim oDT As DataTable = GetRVDT(pstrBuiltSQL, Settings, 0, 120, False)
            ' A Nothing or empty table ends the loop, which is the normal finish once the cursor
            ' passes the highest Pat_ID1.
            While (Not oDT Is Nothing AndAlso oDT.Rows.Count > 0)

                For Each oRow In oDT.Rows
                    ' Cancellation is checked before each row, so no further row starts after a
                    ' request; the check after the For loop then leaves the While.
                    If Settings.MyBackgroundWorker.CancellationPending Then Exit For

                    ' A row is processed when it has a non-empty SSN, or always when GenerateSSNs
                    ' is on; other rows are skipped but still advance the cursor below.
                    If Not onco.data.clsSharedMethod.CStrNull(oRow("SSN"), "") = "" OrElse Settings.GenerateSSNs Then
                        onco.data.clsSharedMethod.GarnolioLog_Format("Start Pull for patient {0}", onco.data.clsSharedMethod.CStrNull(oRow("PrimID"), ""))
                        mintProcessResult = ProcessPatient_ImpacFamily(oRow)
                        ' A failed result is only logged, and the loop goes on with the next row.
                        If mintProcessResult <> eProcessPatientResult.Success Then
                            onco.data.clsSharedMethod.GarnolioLog_Format("Failed to process patient {0}", onco.data.clsSharedMethod.CStrNull(oRow("PrimID"), ""))
                        End If

                    End If

                    ' The cursor moves past each patient, skipped, failed or processed, so a
                    ' failed patient is not retried in this run and a batch of skipped ones ends.
                    mLastID = onco.data.clsSharedMethod.CIntNull(oRow("PatientID"), 0)

                Next

                If Settings.MyBackgroundWorker.CancellationPending Then
                    onco.data.clsSharedMethod.GarnolioLog("Cancelled Patient Pull", "", "")
                    Exit While
                End If

                ' The next batch reuses the same template with the updated mLastID, e.g. 250 after
                ' a batch whose last row had PatientID 250.
                pstrBuiltSQL = InitialPatientPullBuildSQL_ImpacFamily(mstrSQL, mLastID)
                ShowSQL(mstrSQL)
                oDT = GetRVDT(pstrBuiltSQL, Settings, 0, 120, False)

            End While

        Catch oEx As System.Exception
            Throw


        End Try

    End Sub

    ''' <summary>
    ''' Fills the template from InitialPatientPullSQL_ImpacFamily for the same Settings.RVSystem,
    ''' putting the last patient ID and filter text into that system's slot order. RVMOSAIQ uses two
    ''' slots, RVLANTIS five, and RVMOSAIQ_12 seven, or one for the alternate query. Any other
    ''' system returns an empty string.
    ''' </summary>
    Private Function InitialPatientPullBuildSQL_ImpacFamily(pstrSQL As String, pintLastPatientID As Integer) As String

        Dim pstrInitialPullQuery As String = onco.data.clsSharedMethod.CStrNull(GarnolioReadINI_RV("PPQueryNumber_LANTIS", "", 0), "")
        Dim pInstIDFilter As String = Settings.InstIDFilter
        Dim pstrPatientIDFilter As String = ""
        Dim pstrSD_ID_TypesFilter As String = ""
        Dim mstrSSNfilter As String = ""
        Dim pstrPrimaryIDField As String = Settings.RVPrimaryIDField
        Dim pstrSecondaryIDField As String = Settings.RVSecondaryIDField
        Dim pstrAcctNumField As String = Settings.RVAcctNumField
        ' RequirePrimaryID counts only when a primary ID field is named, since a literal ''
        ' primary ID would fail the COALESCE test on every row.
        Dim pRequirePrimaryID As Boolean = Settings.RequirePrimaryID AndAlso Not pstrPrimaryIDField = ""
        Dim pstrRequirePrimaryIDSQL As String = ""

        Dim pstrBuiltSQL As String = ""

        Select Case Settings.RVSystem
            Case onco.data.clsDataAccess.enumDatabaseRef.RVMOSAIQ
                ' For RVMOSAIQ both the SSN exclusion and the creation-date limit go into slot
                ' {1}, after WHERE A.Pat_ID1 > {0}; with neither set, the slot holds a single
                ' space.
                mstrSSNfilter = If(Not Settings.IgnoreSSNs = "",
                    vbCrLf & String.Format("AND A.SS_Number NOT IN ({0})", Settings.IgnoreSSNs),
                    " ")

                ' The creation-date limit is added only for a date later than NULLDATE, so leaving
                ' InitialPullCreationDate at NULLDATE pulls patients of any creation date.
                If Settings.InitialPullCreationDate > onco.data.clsSharedMethod.NULLDATE Then
                    mstrSSNfilter = mstrSSNfilter & vbCrLf & String.Format("AND B.Create_Date >= '{0}'", Settings.InitialPullCreationDate)
                End If

                pstrBuiltSQL = String.Format(pstrSQL, pintLastPatientID, mstrSSNfilter)

            Case onco.data.clsDataAccess.enumDatabaseRef.RVLANTIS
                ' The RVLANTIS templates have no institution filter, so InstIDFilter has no effect
                ' for this system.
                mstrSSNfilter = If(Not Settings.IgnoreSSNs = "",
                    String.Format("AND A.SS_Number NOT IN ({0})", Settings.IgnoreSSNs),
                    " ")

                If Settings.InitialPullCreationDate > onco.data.clsSharedMethod.NULLDATE Then
                    mstrSSNfilter = mstrSSNfilter & vbCrLf & String.Format("AND B.Create_Date >= '{0}'", Settings.InitialPullCreationDate)
                End If
                ' With no primary ID field set, PrimID falls back to the patient's own Pat_ID1,
                ' while missing secondary ID and account number fields become the literal ''.
                ' Field settings are otherwise written in as given, so they must be column
                ' expressions valid in the template, such as A.Pat_IDA.
                If pstrPrimaryIDField = "" Then
                    pstrPrimaryIDField = "A.Pat_ID1 "
                End If
                If pstrSecondaryIDField = "" Then
                    pstrSecondaryIDField = "''"
                End If
                If pstrAcctNumField = "" Then
                    pstrAcctNumField = "''"
                End If
                ' Slot order matches the RVLANTIS templates: the three ID expressions, then the
                ' last ID, then the filter text.
                pstrBuiltSQL = String.Format(pstrSQL, pstrPrimaryIDField, pstrSecondaryIDField, pstrAcctNumField, pintLastPatientID, mstrSSNfilter)
            Case onco.data.clsDataAccess.enumDatabaseRef.RVMOSAIQ_12
                If Settings.AlternateMosaiqPatientPullQuery Then
                    ' The alternate template already holds every setting (the Pat_ID1 list and
                    ' creation date with its SSN filter), so only the last patient ID is left to fill.
                    pstrBuiltSQL = String.Format(pstrSQL, pintLastPatientID)
                Else
                    ' Written in as an IN list, so InstIDFilter may hold several comma-separated
                    ' IDs here too.
                    pstrPatientIDFilter = If(pInstIDFilter <> "", String.Format("AND E.Inst_ID IN ({0}) " & vbCrLf, pInstIDFilter), "")

                    ' Slot {5} collects the Pat_ID1 list, the SSN exclusion and the creation-date
                    ' limit. With only IgnoreSSNs set it holds just the NOT IN clause, and with
                    ' nothing set it is empty.
                    If Not Settings.PatID1List = "" Then
                        mstrSSNfilter = String.Format("AND A.Pat_ID1 IN ({0}) " & vbCrLf, Settings.PatID1List)
                    Else
                        mstrSSNfilter = ""
                    End If

                    If Not Settings.IgnoreSSNs = "" Then
                        mstrSSNfilter = mstrSSNfilter & If(Not Settings.IgnoreSSNs = "",
                                                           String.Format("AND A.SS_Number NOT IN ({0})", Settings.IgnoreSSNs),
                                                           " ") & vbCrLf
                    End If

                    If Settings.InitialPullCreationDate > onco.data.clsSharedMethod.NULLDATE Then
                        mstrSSNfilter = mstrSSNfilter & vbCrLf & String.Format("AND B.Create_DtTm >= '{0}'", Settings.InitialPullCreationDate)
                    End If

                    ' Empty ID settings become '' here. Unlike the alternate query, no table alias
                    ' is added, so a configured field must already be a resolvable expression. The
                    ' account number field lands inside the Accounts subquery aliased acc.
                    If pstrPrimaryIDField = "" Then
                        pstrPrimaryIDField = "''"
                    End If
                    If pstrSecondaryIDField = "" Then
                        pstrSecondaryIDField = "''"
                    End If
                    If pstrAcctNumField = "" Then
                        pstrAcctNumField = "''"
                    End If
                    ' The COALESCE test wraps the configured expression as written, so a field
                    ' C.IDA yields AND COALESCE(C.IDA, '') <> ''.
                    pstrRequirePrimaryIDSQL = If(pRequirePrimaryID,
                                               "AND COALESCE(" & pstrPrimaryIDField & ", '') <> '' " & vbCrLf,
                                               "")
                    ' The argument order must stay in step with the seven slots written by the
                    ' non-alternate RVMOSAIQ_12 template.
                    pstrBuiltSQL = String.Format(pstrSQL, pstrPrimaryIDField, pstrSecondaryIDField, pstrAcctNumField, pintLastPatientID, pstrPatientIDFilter, mstrSSNfilter, pstrRequirePrimaryIDSQL)
                End If
        End Select

        Return pstrBuiltSQL
    End Function

    ''' <summary>
    ''' Dispatches the referring physician lookup by RVFamily; a family without a Case falls through
    ''' to 0.
    ''' </summary>
    Private Function GetRefPhysOCID(pID As Integer) As Integer
        Select Case Settings.RVFamily
            Case clsSettings.eRVFamily.ImpacFamily
                Return GetRefPhysOCID_ImpacFamily(pID)
            Case clsSettings.eRVFamily.VarisFamily
                Return GetRefPhysOCID_VarisFamily(pID)
        End Select
        Return 0
    End Function
End Module
