' Builds the SQL text for a patient delta pull and picks one of three query shapes from
' Settings.RVSystem. Every shape joins Patient to Admin and returns demographic, address,
' emergency-contact and referral columns under fixed aliases. Rows are limited either to records
' edited since the capture moment or to the ID list that GetIMPACPat_IDList returns. Optional SSN
' exclusions, institution filters, Pat_ID1 lists and a required-primary-ID check are spliced into
' the WHERE clause as text fragments. In the third branch, an alternate-query setting passes the
' work to BuildAlternatePullSQL_Mosaiq, which turns INI-configured table names into join aliases.
Imports System.Math
Imports onco
Imports onco.data
Imports onco.data.clsSharedMethod
Imports ECMModule.FileUtils


Partial Module modPatientPull

#Region "Impac Family / Lantis Level Pull Code"

    ''' <summary>
    ''' Returns the query for the configured source system. If RVSystem matches none of the three
    ''' cases, no branch runs, and the empty default is passed to ShowSQL and returned.
    ''' </summary>
    Private Function GetPatientPullSQL_ImpacFamily(ByVal pCaptureDate As Date) As String
        Try
            'DEFAULTS
            Dim pPatientPullSQL As String = ""

            'POSSIBLE SETTINGS
            Dim pDBQuery As String = CStrNull(GarnolioReadINI_RV("PPQueryNumber_LANTIS", "", 0), "")

            ' The institution filter is read only by the third branch, in both its main and
            ' alternate forms.
            Dim pInstIDFilter As String = Settings.InstIDFilter
            Dim pDeptIDList As String = "" 'place holder for dept filter in future if we get there
            ' The capture moment is split into a year-month-day text and a 24-hour time text
            ' because the first query compares the separate Edit_Date and Edit_Time columns. For
            ' example, a capture at 14:07:09 gives pDeltaTime "14:07:09".
            Dim pDeltaDate As String = Format(pCaptureDate, "yyyy-MM-dd")
            Dim pDeltaTime As String = Format(pCaptureDate, "HH:mm:ss")
            Dim pPatientIDList As String = ""
            Dim pIgnoreSSNs As String = ""

            ' These settings are column expressions pasted verbatim into the SELECT as PrimID,
            ' SecondaryID and AcctNum. Each branch replaces an empty value with its own default.
            Dim pPrimaryIDField As String = Settings.RVPrimaryIDField
            Dim pSecondaryIDField As String = Settings.RVSecondaryIDField
            Dim pAcctNumField As String = Settings.RVAcctNumField

            ' Requiring a primary ID only counts when a primary ID field is configured. Within
            ' this function, only the third branch's main query uses this flag.
            Dim pRequirePrimaryID As Boolean = Settings.RequirePrimaryID AndAlso pPrimaryIDField <> ""

            Select Case Settings.RVSystem
                Case clsDataAccess.enumDatabaseRef.ImpacNET
                    'Get list of IgnoreSSN's
                    pIgnoreSSNs = CStrNull(IIf(Settings.IgnoreSSNs <> "", vbCrLf & _
                            String.Format("AND A.SS_Number NOT IN ({0})", Settings.IgnoreSSNs), " "), "")
                    ' The SSN fragment above starts on a new line. With no SSNs configured it
                    ' becomes a single space, so the {2} slot adds nothing to the query.
                    If Settings.ImpacUsesOCTables = True Then
                        ' A row qualifies when Patient or Admin was edited on a later date, or on
                        ' the capture date at or after the capture time. For example, with capture
                        ' time 14:07:09, an edit at 14:07:09 on that date matches and one at
                        ' 14:07:08 does not. CONVERT style 121 cut to ten characters gives the
                        ' date, and style 108 gives the time.
                        pPatientPullSQL = String.Format(BuildSQL({
                            "SELECT A.Pat_ID1 AS PatientID,",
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
                            "WHERE (A.Edit_Date > '{0}' OR (A.Edit_Date = '{0}' AND A.Edit_Time >= '{1}')) ",
                            "OR (B.Edit_Date > '{0}' OR (B.Edit_Date = '{0}' AND B.Edit_Time >= '{1}')) {2}",
                            "Order By A.Pat_ID1"}),
                            pDeltaDate, pDeltaTime, pIgnoreSSNs)
                    Else
                        ' Without the OC tables, the changed patients are fetched first as an ID
                        ' list, and the query selects by Pat_ID1 IN that list. The history
                        ' timestamp is built with CONCAT and CONVERT to SQL_CHAR instead of style
                        ' codes.
                        pPatientIDList = GetIMPACPat_IDList(pCaptureDate, Settings.ImpacUsesOCTables)

                        pPatientPullSQL = String.Format(BuildSQL({
                            "SELECT A.Pat_ID1 AS PatientID,",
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
                            "WHERE A.Pat_ID1 in ({0}) {1} ",
                            "Order By A.Pat_ID1"}), pPatientIDList, pIgnoreSSNs)
                    End If


                ' The second branch builds the SSN exclusion without a leading line break. It
                ' always restricts rows to the fetched Pat_ID1 list.
                Case clsDataAccess.enumDatabaseRef.Sunquest
                    pIgnoreSSNs = CStrNull( _
                        IIf(Settings.IgnoreSSNs <> "", String.Format("AND A.SS_Number NOT IN ({0})", _
                        Settings.IgnoreSSNs), " "), "")

                    ' Here the primary ID defaults to the Patient key, so PrimID then repeats
                    ' PatientID. The secondary ID and account number default to the literal '', so
                    ' those output columns always exist.
                    If pPrimaryIDField = "" Then pPrimaryIDField = "A.Pat_ID1 "
                    If pSecondaryIDField = "" Then pSecondaryIDField = "''"
                    If pAcctNumField = "" Then pAcctNumField = "''"

                    ' The ID list is fetched the same way in both sub-queries below; only the
                    ' SELECT and the joins differ.
                    pPatientIDList = GetIMPACPat_IDList(pCaptureDate, Settings.ImpacUsesOCTables)
                    'sql by ID type
                    If pDBQuery = "1" Then
                        ' This query takes PatientID2 from Patient.Pat_IDA and the SSN from Admin.
                        ' Only aliases A and B are joined, so configured ID field expressions must
                        ' refer to those tables. Patients without an IDENT row are kept.
                        pPatientPullSQL = String.Format("SELECT " _
                            & "A.Pat_ID1 as PatientID, " _
                            & "A.Birth_Date as DateOfBirth, " _
                            & "A.Pat_IDA AS PatientID2," _
                            & "RTRIM(B.SS_Number) as SSN," _
                            & "A.Last_Name AS LastName," _
                            & "A.First_Name AS FirstName," _
                            & "A.Middle_Name AS MiddleName," _
                            & "B.Gender as Sex,B.Marital,B.Pat_Emp_Stat AS PatEmploymentStatus, " _
                            & "B.Pat_Adr1 AS AddressLine1,B.Pat_Adr2 AS AddressLine2, " _
                            & "B.Pat_City AS CityOrTownship, B.Pat_State AS StateOrProvince, " _
                            & "B.Pat_Postal AS PostalCode, B.Pat_Home_Phone AS HomePhone," _
                            & "B.Pat_Work_Phone AS WorkPhone, B.Pat_Country AS Country, " _
                            & "B.Create_Date AS CreationDate, " _
                            & "CONCAT(CONCAT(CONVERT(B.Edit_Date, SQL_CHAR), ' '),CONVERT(B.Edit_Time, SQL_CHAR)) AS HstryDateTime, " _
                            & "B.Emg_FName,B.Emg_LName,B.Emg_Adr1,B.Emg_Adr2,B.Emg_City," _
                            & "B.Emg_State,B.Emg_Postal,B.Emg_Country," _
                            & "B.Emg_Home_Phone,B.Emg_CellPhone,B.Emg_Work_Phone,B.Emg_EMail,B.Emg_Relate," _
                            & "B.Student,B.Disabled,B.Ref_Md_ID AS RefIDNum," _
                            & "{0} AS PrimID,{1} AS SecondaryID,{2} AS AcctNum " _
                            & "FROM Patient A INNER JOIN Admin B ON A.Pat_ID1 = B.Pat_ID1 " _
                            & "WHERE A.Pat_ID1 IN ({3}) {4} " _
                            & "ORDER By A.Pat_ID1 " _
                            , pPrimaryIDField, pSecondaryIDField, pAcctNumField, pPatientIDList, pIgnoreSSNs)
                        'original Sql
                    Else
                        ' This query takes PatientID2 from IDENT.IDA through an inner join. A
                        ' patient without an IDENT row is dropped, and one with several IDENT rows
                        ' comes back once per row. The SSN comes from Patient here, and ID
                        ' expressions may also refer to alias C.
                        pPatientPullSQL = String.Format("SELECT " _
                           & "A.Pat_ID1 as PatientID, " _
                           & "A.Birth_Date as DateOfBirth, " _
                           & "C.IDA AS PatientID2," _
                           & "RTRIM(A.SS_Number) as SSN," _
                           & "A.Last_Name AS LastName," _
                           & "A.First_Name AS FirstName," _
                           & "A.Middle_Name AS MiddleName," _
                           & "B.Gender as Sex,B.Marital,B.Pat_Emp_Stat AS PatEmploymentStatus, " _
                           & "B.Pat_Adr1 AS AddressLine1,B.Pat_Adr2 AS AddressLine2, " _
                           & "B.Pat_City AS CityOrTownship, B.Pat_State AS StateOrProvince, " _
                           & "B.Pat_Postal AS PostalCode, B.Pat_Home_Phone AS HomePhone," _
                           & "B.Pat_Work_Phone AS WorkPhone, B.Pat_Country AS Country, " _
                           & "B.Create_Date AS CreationDate, " _
                           & "CONCAT(CONCAT(CONVERT(B.Edit_Date, SQL_CHAR), ' '),CONVERT(B.Edit_Time, SQL_CHAR)) AS HstryDateTime, " _
                           & "B.Emg_FName,B.Emg_LName,B.Emg_Adr1,B.Emg_Adr2,B.Emg_City," _
                           & "B.Emg_State,B.Emg_Postal,B.Emg_Country," _
                           & "B.Emg_Home_Phone,B.Emg_CellPhone,B.Emg_Work_Phone,B.Emg_EMail,B.Emg_Relate," _
                           & "B.Student,B.Disabled,B.Ref_Md_ID AS RefIDNum," _
                           & "{0} AS PrimID,{1} AS SecondaryID,{2} AS AcctNum " _
                           & "FROM Patient A INNER JOIN Admin B ON A.Pat_ID1 = B.Pat_ID1 " _
                           & "INNER JOIN IDENT C ON C.Pat_ID1 = A.Pat_ID1 " _
                           & "WHERE A.Pat_ID1 IN ({3}) {4} " _
                           & "ORDER By A.Pat_ID1" _
                           , pPrimaryIDField, pSecondaryIDField, pAcctNumField, pPatientIDList, pIgnoreSSNs)
                    End If

                ' The third branch either hands the raw IgnoreSSNs and institution settings to the
                ' alternate builder or builds the main query inline below.
                Case clsDataAccess.enumDatabaseRef.MosaiqSQL
                    'Mosaiq exclusion to remove pre-casting
                    If Settings.AlternateMosaiqPatientPullQuery Then
                        ' The alternate query gets the raw IgnoreSSNs and InstIDFilter settings,
                        ' and applies the PatID1List restriction itself.
                        pPatientPullSQL = BuildAlternatePullSQL_Mosaiq(pCaptureDate, pInstIDFilter, Settings.IgnoreSSNs)
                    Else
                        '*** Get the required filters ***
                        Dim pInstFilter As String = IIf(pInstIDFilter <> "", String.Format("AND E.Inst_ID IN ({0}) " & vbCrLf, _
                            pInstIDFilter), "").ToString
                        ' pIgnoreSSNs is reused to hold the Pat_ID1 restriction first, and the SSN
                        ' exclusion is appended after it. Each piece ends in a line break, so the
                        ' {4}{5}{6} slots can sit side by side without spaces. The institution
                        ' filter applies to AdmDept, which has alias E here.
                        pIgnoreSSNs = IIf(Settings.PatID1List <> "", String.Format("AND A.Pat_ID1 IN ({0}) " & vbCrLf, _
                            Settings.PatID1List), "").ToString

                        'what about ignore ssn's
                        If Settings.IgnoreSSNs <> "" Then
                            pIgnoreSSNs = pIgnoreSSNs & IIf(Settings.IgnoreSSNs <> "", String.Format("AND A.SS_Number NOT IN ({0})", _
                                Settings.IgnoreSSNs), " ").ToString() & vbCrLf
                        End If

                        ' Unlike the second branch, an empty primary ID field becomes '' rather
                        ' than the patient key. An empty PrimID then fails the required-ID filter
                        ' only if that filter is on, and it can't be on without a configured
                        ' field.
                        If pPrimaryIDField = "" Then pPrimaryIDField = "''"
                        If pSecondaryIDField = "" Then pSecondaryIDField = "''"
                        If pAcctNumField = "" Then pAcctNumField = "''"

                        'set ignore no PrimaryID patients filter
                        Dim pNoPrimaryIDFilter As String = IIf(pRequirePrimaryID, "AND COALESCE(" & pPrimaryIDField & ", '') <> '' " & vbCrLf, "").ToString()

                        ' Edit_DtTm reports the later of the Patient and Admin edit times, and
                        ' Patient's value wins a tie. Subquery D keeps each patient's Accounts
                        ' rows with the newest Create_DtTm, and the account expression {2} is
                        ' evaluated there under alias acc. Patients without accounts still appear,
                        ' with a null AcctNum. The inner AdmDept join drops patients with no
                        ' department row. DISTINCT collapses identical rows that come from several
                        ' departments. Each edit time has one second subtracted before it is
                        ' compared with the capture. With a capture at 10:00:00, an edit at
                        ' 10:00:01 fails and one at 10:00:02 passes. pCaptureDate is rendered by
                        ' String.Format's default date-time text, not by the yyyy-MM-dd pattern.
                        pPatientPullSQL = String.Format(BuildSQL({
                            "SELECT DISTINCT A.Pat_ID1 as PatientID,",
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
                            "WHERE (DATEADD(SS,-1,A.Edit_DtTm) > '{3}' ",
                            "    OR DATEADD(SS,-1,B.Edit_DtTm) > '{3}') ",
                            "{4}{5}{6}ORDER BY A.Pat_ID1"}),
                             pPrimaryIDField, pSecondaryIDField, pAcctNumField, pCaptureDate, pInstFilter, pIgnoreSSNs, pNoPrimaryIDFilter)
                    End If
            End Select

            ' ShowSQL receives exactly the text that is returned, including the empty string when
            ' no branch matched.
            ShowSQL(pPatientPullSQL)
            Return pPatientPullSQL

        Catch ex As Exception
            ' The rethrow keeps the original exception and its stack trace for the caller.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the third branch's alternate query. pInstIds and pIgnoreSSNs are comma-separated
    ''' lists spliced verbatim into IN clauses, and an empty value skips its filter.
    ''' </summary>
    Private Function BuildAlternatePullSQL_Mosaiq(ByVal pLastCapture As DateTime, Optional ByVal pInstIds As String = "", _
        Optional ByVal pIgnoreSSNs As String = "") As String
        Try

            'for less joins we will need the tbl/alias for the primary secondary
            'acct num fields
            Dim pPrimaryIDField As String = Settings.RVPrimaryIDField
            Dim pSecondaryIDField As String = Settings.RVSecondaryIDField
            Dim pAcctNumField As String = Settings.RVAcctNumField

            ' These alias letters differ from the main query's: here C is IDENT, D is vw_Patient,
            ' E is Accounts and F is AdmDept. A field expression written for one query may
            ' therefore point at a different table in the other.
            Dim pPatientAlias As String = "A"           'A (primary table for pulling data)
            Dim pAdminAlias As String = "B"             'B
            Dim pIdentAlias As String = "C"             'C
            Dim pVwPatientAlias As String = "D"         'D
            Dim pAcctNumberAlias As String = "E"        'E
            Dim pAdmDeptAlias As String = "F"           'F

            Dim pPrimaryAlias As String = ""
            Dim pSecondaryAlias As String = ""
            Dim pAcctNumAlias As String = ""

            ' Each ID column's table is read from the INI file and defaults to IDENT. The same ID
            ' field settings are combined with these tables below.
            Dim pPrimaryTbl As String = CStrNull(GarnolioReadINI_RV("PrimaryIDTable", "IDENT", 0), "")
            Dim pSecondaryTbl As String = CStrNull(GarnolioReadINI_RV("SecondaryIDTable", "IDENT", 0), "")
            Dim pAcctNumTbl As String = CStrNull(GarnolioReadINI_RV("AcctNumTable", "IDENT", 0), "")


            ' Table names are matched case-insensitively, and a name outside the six listed leaves
            ' the alias empty. For example, "Vw_Patient" becomes "VW_PATIENT", which maps to D, so
            ' a primary field "IDA" becomes "D.IDA".
            Select Case pPrimaryTbl.ToUpper
                Case "PATIENT"
                    pPrimaryAlias = pPatientAlias
                Case "ADMIN"
                    pPrimaryAlias = pAdminAlias
                Case "VW_PATIENT"
                    pPrimaryAlias = pVwPatientAlias
                Case "ACCOUNTS"
                    pPrimaryAlias = pAcctNumberAlias
                Case "ADMDEPT"
                    pPrimaryAlias = pAdmDeptAlias
                Case "IDENT"
                    pPrimaryAlias = pIdentAlias
            End Select

            Select Case pSecondaryTbl.ToUpper
                Case "PATIENT"
                    pSecondaryAlias = pPatientAlias
                Case "ADMIN"
                    pSecondaryAlias = pAdminAlias
                Case "VW_PATIENT"
                    pSecondaryAlias = pVwPatientAlias
                Case "ACCOUNTS"
                    pSecondaryAlias = pAcctNumberAlias
                Case "ADMDEPT"
                    pSecondaryAlias = pAdmDeptAlias
                Case "IDENT"
                    pSecondaryAlias = pIdentAlias
            End Select

            Select Case pAcctNumTbl.ToUpper
                Case "PATIENT"
                    pAcctNumAlias = pPatientAlias
                Case "ADMIN"
                    pAcctNumAlias = pAdminAlias
                Case "VW_PATIENT"
                    pAcctNumAlias = pVwPatientAlias
                Case "ACCOUNTS"
                    pAcctNumAlias = pAcctNumberAlias
                Case "ADMDEPT"
                    pAcctNumAlias = pAdmDeptAlias
                Case "IDENT"
                    pAcctNumAlias = pIdentAlias
            End Select

            'LETS BUILD STRING STATEMENTS FOR THE REPNO COLNAME

            Dim pPrimary As String
            Dim pSecondary As String
            Dim pAcctNum As String


            'which if any filters do we need?
            Dim pInstFilter As String

            'string statement for primary id replacement

            If pPrimaryIDField <> "" Then
                ' An empty field setting becomes the literal '', so PrimID, SecondaryID and
                ' AcctNum always exist as output columns.
                pPrimary = String.Format("{0}.{1}", pPrimaryAlias, pPrimaryIDField)
            Else : pPrimary = "''"
            End If

            If pSecondaryIDField <> "" Then
                pSecondary = String.Format("{0}.{1}", pSecondaryAlias, pSecondaryIDField)
            Else : pSecondary = "''"
            End If

            If pAcctNumField <> "" Then
                pAcctNum = String.Format("{0}.{1}", pAcctNumAlias, pAcctNumField)
            Else : pAcctNum = "''"
            End If

            ' The institution filter targets AdmDept through alias F. When no IDs are given, slot
            ' {9} gets a single space instead.
            If pInstIds <> "" Then
                pInstFilter = String.Format(" AND {0}.Inst_ID IN ({1}) ", pAdmDeptAlias, pInstIds)
            Else : pInstFilter = ""
            End If
            ' The required-ID check tests the alias-qualified expression, so a null or empty value
            ' in the mapped table excludes the patient.
            Dim pPrimIDFilter As String = If(Settings.RequirePrimaryID AndAlso pPrimaryIDField <> "", "AND COALESCE(" & pPrimary & ", '') <> '' " & vbCrLf, "")
            Dim pIgnoreIDs As String
            ' Unlike the main query, SSNs are trimmed before the NOT IN comparison, so values with
            ' trailing spaces still match the exclusion list.
            If pIgnoreSSNs <> "" Then
                pIgnoreIDs = "AND RTRIM(" & pPatientAlias & ".SS_Number) NOT IN (" & pIgnoreSSNs & ")"
            Else : pIgnoreIDs = " "
            End If
            ' The Pat_ID1 list restricts this query as it does the main one.
            If Settings.PatID1List <> "" Then pIgnoreIDs &= String.Format(" AND {0}.Pat_ID1 IN ({1}) ", pPatientAlias, Settings.PatID1List)


            ' Slots: {0} Patient, {1} Admin, {2}-{4} the ID expressions, {5} IDENT, {6}
            ' vw_Patient, {7} AdmDept, {8} last capture, {9}-{11} optional filters, {12} Accounts
            ' (the patient's newest account, for an ID kept there). The IDENT join is inner, so
            ' patients without an IDENT row are dropped. When both edit times are equal, Admin's
            ' value is returned.
            Dim pAlternatePullSQL As String = String.Format("SELECT " _
                    & "DISTINCT {0}.Pat_ID1 AS PatientID," _
                    & "{0}.Birth_DtTm AS DateOfBirth," _
                    & "RTRIM({0}.SS_Number) AS SSN, " _
                    & "(CASE WHEN {0}.Edit_DtTm > {1}.Edit_DtTm THEN {0}.Edit_DtTm ELSE {1}.Edit_DtTm END) AS Edit_DtTm, " _
                    & "{0}.Last_Name AS LastName,{0}.First_Name AS FirstName,{0}.Middle_Name AS MiddleName, " _
                    & "{1}.Gender AS Sex,{1}.Marital,{1}.Pat_Emp_Stat AS PatEmploymentStatus," _
                    & "{1}.Pat_Adr1 AS AddressLine1, {1}.Pat_Adr2 AS AddressLine2," _
                    & "{1}.Pat_City AS CityOrTownShip,{1}.Pat_State AS StateOrProvince,{1}.Pat_Postal AS PostalCode," _
                    & "{1}.Pat_Home_Phone  AS HomePhone,{1}.Pat_Work_Phone AS WorkPhone,{1}.Pat_Country AS Country," _
                    & "{1}.Pat_CellPhone as CellPhone,{1}.Pat_Pager AS Pager,{1}.Pat_Email AS email," _
                    & " {1}.Create_DtTm AS CreationDate,{1}.Edit_DtTm AS HstryDateTime," _
                    & " {1}.Emg_FName,{1}.EMG_LName,{1}.Emg_Adr1,{1}.Emg_Adr2,{1}.Emg_City,{1}.Emg_State,{1}.Emg_Postal,{1}.Emg_Country," _
                    & "{1}.Emg_Home_Phone,{1}.Emg_CellPhone,{1}.Emg_Work_Phone,{1}.Emg_EMail,{1}.Emg_Relate," _
                    & "{1}.Employed,{1}.Student,{1}.Disabled,COALESCE({1}.Ref_Md_ID,0) AS RefIDNum," _
                    & "COALESCE({1}.Attending_Md_Id,0) AS PhysID," _
                    & "{2} AS PrimID,{3} AS SecondaryID,{4} AS AcctNum " _
                    & "FROM Patient {0} INNER JOIN Admin {1} ON {0}.Pat_ID1 = {1}.Pat_ID1 " _
                    & "JOIN IDENT {5} ON {0}.Pat_ID1={5}.Pat_Id1 " _
                    & "INNER JOIN vw_Patient {6} ON {0}.Pat_ID1 = {6}.Pat_ID1 " _
                    & "JOIN AdmDept {7} ON {0}.Pat_ID1 = {7}.Pat_ID1 " _
                    & "LEFT JOIN Accounts {12} ON {0}.Pat_ID1 = {12}.Pat_ID1 AND {12}.Create_DtTm = (SELECT MAX(Create_DtTm) FROM Accounts WHERE Pat_ID1 = {0}.Pat_ID1) " _
                    & "WHERE (DATEADD(SS,-1,{0}.Edit_DtTm) > '{8}' or DATEADD(SS,-1,{1}.Edit_DtTm) > '{8}') " _
                    & "{9} {10} {11} " _
                    & "ORDER BY {0}.Pat_ID1 " _
                     , pPatientAlias, pAdminAlias, pPrimary, pSecondary, pAcctNum, pIdentAlias, pVwPatientAlias, pAdmDeptAlias, pLastCapture, If(pInstIds <> "", pInstFilter, " "), pIgnoreIDs, pPrimIDFilter, pAcctNumberAlias)


            ' The returned query shifts each edit time back one second before comparing it with
            ' pLastCapture in String.Format's default rendering. An edit must therefore fall more
            ' than one second after the capture to be pulled, as in the main query.
            Return pAlternatePullSQL

        Catch ex As Exception
            ' Exceptions from reading settings or formatting the query reach the caller unchanged.
            Throw
        End Try
    End Function

#End Region

End Module
