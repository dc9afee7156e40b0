' Maps a patient's referring physician from the RV source database to a row in ONCOCHART's
' tblPhysicianReferring and returns its lngRefPhysicianID, or 0 for a self referral or any
' failure. There are two lookup paths. The Impac-family path reads the External table by PNP_ID
' and matches on last and first name. The Varis-family path reads the primary non-oncologist
' doctor from PatientDoctor and matches on strMnemonic, which holds the ResourceSer as text. When
' nothing matches, both paths hand the source row to SaveReferringPhysician, which fills the
' shared tblPhysicianReferring table using the degree and specialty helpers and then saves an
' address under the new ID. The last two functions check a patient before it is pulled: the SSN
' format, an existing SSN or name, and an ID already used under another SSN.
Imports onco.data
Imports onco.data.clsDataAccess
Imports onco.data.clsSharedMethod
Imports onco.data.clsMaintTables

Partial Module modPatientPull

    ''' <summary>
    ''' Returns the ID of the last source row that has both names, because each such row overwrites
    ''' lngRefPhysicianID. The LEFT JOIN to Ext_ID gives one row per external ID, so a physician can
    ''' come back as several rows. Once the first row saves a new physician, the later rows find it
    ''' through ReferringPhysicianExists.
    ''' </summary>
    Private Function GetRefPhysOCID_ImpacFamily(ByVal pRefIDNum As Integer) As Integer
        Try

            Dim lngRefPhysicianID As Integer = 0
            Dim strSQL As String = ""

            With Settings
                Select Case .RVSystem
                    Case enumDatabaseRef.RVImpac
                        ' The query strips ' Md.' from the last name and 'Dr. ' from the first
                        ' name before trimming, so a source value such as "Dr. John" is compared
                        ' as "John". The ORDER BY sorts on the trimmed aliases.
                        strSQL = String.Format(BuildSQL("SELECT RTrim(LTrim(REPLACE(Last_Name,' Md.',''))) AS LastName,",
                                                        "    RTrim(LTrim(REPLACE(First_Name,'Dr. ',''))) AS FirstName, ",
                                                        "    Mdl_Initial AS MiddleInitial, Suffix AS [Degree],",
                                                        "    Adr1 aS Addr, Adr2 AS Addr2,",
                                                        "    City, State_Province AS [State], Postal AS Zip,",
                                                        "    Country, Work_Phone AS OfficePhone,",
                                                        "    Fax AS PhoneFax, CellPhone as PhoneCell,",
                                                        "    Email, Specialty, PNP_ID ResourceSer, COALESCE(eid.Ext_Type,'') AS [Ext_Type],COALESCE(eid.ID_Code,'') AS [ID_Code]",
                                                        "FROM [External] e",
                                                        "LEFT JOIN Ext_ID eid ON eid.External_ID=e.External_ID",
                                                        "WHERE PNP_ID = {0}",
                                                        "ORDER BY LastName, FirstName"), pRefIDNum)
                    Case Else
                        ' External is a SQL keyword, so the table name is quoted in one of two
                        ' ways depending on the UseBracketsForKeywords INI setting, which defaults
                        ' to True and then gives [External]. Otherwise the name is double-quoted.
                        Dim strExternalTable = CStrNull(IIf(GarnolioReadINI_RV_Boolean("UseBracketsForKeywords", True, 0), "[External]", """External"""), "")

                        strSQL = String.Format(BuildSQL("SELECT RTrim(LTrim(REPLACE(Last_Name,' Md.',''))) AS LastName,",
                                                        "    RTrim(LTrim(REPLACE(First_Name,'Dr. ',''))) AS FirstName, ",
                                                        "    Mdl_Initial AS MiddleInitial, Suffix AS [Degree],",
                                                        "    Adr1 aS Addr, Adr2 AS Addr2,",
                                                        "    City, State_Province AS [State], Postal AS Zip,",
                                                        "    Country, Work_Phone AS OfficePhone,",
                                                        "    Fax AS PhoneFax, CellPhone as PhoneCell,",
                                                        "    Email, Specialty, PNP_ID ResourceSer, COALESCE(eid.Ext_Type,'') AS [Ext_Type],COALESCE(eid.ID_Code,'') AS [ID_Code]",
                                                        "FROM {0} e",
                                                        "LEFT  JOIN Ext_ID eid ON eid.External_ID=e.External_ID",
                                                        "WHERE PNP_ID = {1}",
                                                        "ORDER BY LastName, FirstName"), strExternalTable, pRefIDNum)
                End Select

            End With

            ' Logs the final SQL text before it runs against the RV database with a 120-second
            ' argument.
            ShowSQL(strSQL)

            Using objDT As DataTable = GetRVDT(strSQL, Settings, 0, 120, False)
                For Each dr As DataRow In objDT.Rows
                    ' A row missing either name is skipped with the log lines below, and the ID
                    ' keeps its earlier value, which is 0 if no prior row matched.
                    If CStrNull(dr("LastName"), "") <> "" AndAlso CStrNull(dr("FirstName"), "") <> "" Then
                        '++++++++++++++++++++++++++++++++++++++
                        'check if physician exists
                        '++++++++++++++++++++++++++++++++++++++
                        If (ReferringPhysicianExists(CStrNull(dr("LastName"), ""), CStrNull(dr("FirstName"), ""))) Then
                            ' This lookup compares the stored names as they are, while
                            ' ReferringPhysicianExists compares trimmed columns.
                            strSQL = "SELECT lngRefPhysicianID FROM tblPhysicianReferring WHERE strLastName='{0}' AND strFirstName='{1}' "
                            strSQL = String.Format(strSQL, Clean(CStrNull(dr("LastName"), "")), Clean(CStrNull(dr("FirstName"), "")))
                            lngRefPhysicianID = GetFieldValue(Of Integer)("lngRefPhysicianID", enumDatabaseRef.ONCOCHART, strSQL)
                        Else
                            'physician doesn't exist, save a new one
                            lngRefPhysicianID = SaveReferringPhysician(dr)
                        End If
                    Else
                        'last and first name need to have a value
                        'else return Self referral value (0)
                        GarnolioLog("There is no physician name selected to compare with the ONCOChart database. ", "", "")
                        GarnolioLog("The routine will return a value to indicate the patient is a self referral. ", "", "")
                        GarnolioLog("This can be changed in the patient's demographic screen in ONCOChart. ", "", "")
                    End If
                Next
            End Using

            Return lngRefPhysicianID

        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetRefPhysOCID_ImpacFamily", "", "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Unlike the Impac path, only the first returned row is used, and matching goes through
    ''' strMnemonic rather than the name. The ID stays 0 when the patient has no primary
    ''' non-oncologist doctor with an address row, and that case is logged after the End With.
    ''' </summary>
    Private Function GetRefPhysOCID_VarisFamily(ByVal pPatientSer As Integer) As Integer
        Try


            Dim lngRefPhysicianID As Integer = 0
            Dim lngResourceSer As Integer = 0
            Dim strSQL As New List(Of String)
            Dim strComSQL As String = ""

            With strSQL
                Select Case Settings.RVSystem
                    Case enumDatabaseRef.GEMS_ERMS, enumDatabaseRef.GEMS_ERMS_ESC
                        ' The GEMS_ERMS queries have no Degree column. SaveReferringPhysician
                        ' reads Degree only when AliasName is absent, and every query here selects
                        ' AliasName, so that gap is never reached.
                        .Add("SELECT A.ResourceSer, LastName, FirstName, COALESCE(MiddleName,'') AS MiddleInitial, Specialty, COALESCE(NameSuffix,'') AS NameSuffix, AliasName, COALESCE(PhoneNumber1,'') AS PhoneFax, ")
                        ' The address, e-mail and NPI columns that SaveReferringPhysician reads.
                        .Add("    AddressLine1 Addr, AddressLine2 Addr2, CityOrTownship City, StateOrProvince State, PostalCode Zip, NULL Country, EMailAddress Email, PhoneNumber1 OfficePhone, NULL Ext_Type, NULL ID_Code ")
                        .Add("FROM   PatientDoctor A ")
                        .Add("JOIN   Resource B ON B.ResourceSer=A.ResourceSer ")
                        .Add("JOIN   Doctor C ON C.ResourceSer=A.ResourceSer ")
                        .Add("JOIN   ResourceAddress D ON D.ResourceSer=A.ResourceSer ")
                        .Add("JOIN   Address E ON E.AddressSer=D.AddressSer ")
                        .Add("WHERE  PatientSer={0} ")
                        .Add("AND    A.PrimaryFlag=1 ")
                        ' Keeps a doctor when either the patient link or the doctor record says it
                        ' is not an oncologist.
                        .Add("AND    (A.OncologistFlag=0 OR C.OncologistFlag=0)")
                    Case Else
                        Dim strDegField As String
                        ' NuMethods always gets NULL Degree. The other systems get the real column
                        ' only when Settings reports that the Doctor table has one.
                        If Settings.RVSystem = enumDatabaseRef.GEMS_NuMethods Then
                            strDegField = "NULL Degree"
                        Else
                            strDegField = IIf(Settings.DoctorTableHasDegreeField, "Degree", "NULL Degree").ToString
                        End If
                        .Add("SELECT A.ResourceSer, LastName, FirstName, COALESCE(MiddleName,'') AS MiddleInitial, Specialty, " & strDegField & ",")
                        .Add("    COALESCE(NameSuffix,'') AS NameSuffix, AliasName, COALESCE(PhoneNumber1,'') AS PhoneFax, AddressLine1 Addr, AddressLine2 Addr2, CityOrTownship City, ")
                        .Add("    StateOrProvince State, PostalCode Zip, NULL Country, EMailAddress Email, PhoneNumber1 OfficePhone, NULL Ext_Type, NULL ID_Code")
                        .Add("FROM   PatientDoctor A ")
                        .Add("JOIN   Resource B ON B.ResourceSer = A.ResourceSer ")
                        .Add("JOIN   Doctor C ON C.ResourceSer = A.ResourceSer ")
                        .Add("JOIN   ResourceAddress D ON D.ResourceSer = A.ResourceSer ")
                        .Add("JOIN   Address E ON E.AddressSer = D.AddressSer ")
                        .Add("WHERE  PatientSer = {0} ")
                        .Add("AND    A.PrimaryFlag = 1 ")
                        .Add("AND    (A.OncologistFlag = 0 OR C.OncologistFlag = 0) ")
                End Select

                ' The fragments are joined with CRLF and then formatted, so {0} in the WHERE line
                ' becomes the patient ser. For example, 5012 gives "WHERE PatientSer = 5012".
                strComSQL = String.Format(Join(.ToArray, vbCrLf), pPatientSer)

                ShowSQL(strComSQL)

                Using objDT As DataTable = GetRVDT(strComSQL, Settings, 0, 120, False)
                    If Not (objDT Is Nothing) Then
                        If objDT.Rows.Count > 0 Then

                            lngResourceSer = CIntNull(objDT.Rows(0)("ResourceSer"), 0)
                            ' The IF EXISTS/ELSE form always returns exactly one row, either the
                            ' matching lngRefPhysicianID or a literal 0. That lets GetFieldValue
                            ' read a value even when there is no match. ResourceSer 347 is looked
                            ' up as strMnemonic='347'.
                            strComSQL = String.Format(BuildSQL("IF EXISTS(SELECT lngRefPhysicianID FROM tblPhysicianReferring WHERE strMnemonic='{0}') ",
                                                               "BEGIN ",
                                                               "    SELECT lngRefPhysicianID FROM tblPhysicianReferring WHERE strMnemonic='{0}' ",
                                                               "END ELSE BEGIN ",
                                                               "    SELECT 0 AS lngRefPhysicianID ",
                                                               "END "),
                                                      lngResourceSer.ToString)

                            ShowSQL(strComSQL)

                            lngRefPhysicianID = GetFieldValue(Of Integer)("lngRefPhysicianID", enumDatabaseRef.ONCOCHART, strComSQL)

                            ' A 0 here means no physician is stored with this mnemonic, so the
                            ' first source row is inserted and its new ID becomes the result.
                            If lngRefPhysicianID = 0 Then
                                lngRefPhysicianID = SaveReferringPhysician(objDT.Rows(0))
                            End If
                        Else
                            GarnolioLog(String.Format("Could not find an ID for the patients [Ser:{0}] referring physician. (0)", pPatientSer), "", "")
                        End If
                    Else
                        GarnolioLog(String.Format("Could not find an ID for the patients [Ser:{0}] referring physician. (nothing)", pPatientSer), "", "")
                    End If
                End Using
            End With


            If lngRefPhysicianID = 0 Then
                GarnolioLog("The referring physician could not be mapped with the provided ResourceSer:" & lngResourceSer.ToString & " ", "", "")
            End If

            Return lngRefPhysicianID

        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetRefPhysOCID_VarisFamily", "", "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Expects the row to carry the aliased columns that both lookup queries produce: ResourceSer,
    ''' names, MiddleInitial, Specialty, PhoneFax, Ext_Type, ID_Code, the address fields, Email and
    ''' OfficePhone. A missing column throws, is logged, and gives 0.
    ''' </summary>
    Private Function SaveReferringPhysician(pdr As DataRow) As Integer
        Try

            GarnolioLog(String.Format("Saving Referring Physician with the resource ser {0}. [{1}, {2} {3}]",
                                        CStrNull(pdr("ResourceSer"), ""),
                                        CStrNull(pdr("LastName"), ""),
                                        CStrNull(pdr("FirstName"), ""),
                                        CStrNull(pdr("MiddleInitial"), "")), "", "")

            Dim lngRefPhysicianID As Integer = 0
            ' The new row comes from the module-level tblPhysicianReferring DataTable, which is
            ' shared with the save call below.
            Dim dr As DataRow = tblPhysicianReferring.NewRow
            Dim strPhonePrimary As String = ""
            Dim strMiddleInitial As String = ""
            Dim strDegree As String = ""
            Dim lngSpecialty As Long = 0

            With dr
                If CStrNull(pdr("MiddleInitial"), "").Trim <> "" Then
                    ' Keeps only the first character of the trimmed middle name, so "Anne" becomes
                    ' "A".
                    strMiddleInitial = CStrNull(pdr("MiddleInitial"), "").Trim.Substring(0, 1)
                End If

                'Name suffix
                If (FindColumn("NameSuffix", pdr)) Then
                    strDegree = GetDegreeFromNameSuffix(pdr)
                End If

                ' The degree is tried in order: the name suffix, then the alias name if that
                ' column exists, and only then a plain Degree column. For the Impac query, which
                ' has neither NameSuffix nor AliasName, the Degree value mapped from Suffix is
                ' used as it is.
                If strDegree = "" Then
                    If FindColumn("AliasName", pdr) Then
                        strDegree = GetDegreeFromAliasName(pdr)
                    ElseIf FindColumn("Degree", pdr) Then
                        strDegree = CStrNull(pdr("Degree"), "")
                    Else
                        strDegree = ""
                    End If
                End If

                lngSpecialty = GetRVSpecialty(CStrNull(pdr("Specialty"), ""))

                .Item("strLastName") = CStrNull(pdr("LastName"), "").Trim
                .Item("strFirstName") = CStrNull(pdr("FirstName"), "").Trim
                .Item("strMiddleName") = strMiddleInitial
                .Item("strDegree") = strDegree
                .Item("strPhoneFax") = CStrNull(pdr("PhoneFax"), "")
                .Item("strID") = ""
                .Item("strGroupFacility") = ""
                ' The NPI is filled only when this row's Ext_Type trims to exactly "NPI". In that
                ' case ID_Code is copied; otherwise it is blank.
                .Item("strNPI") = IIf((CStrNull(pdr("Ext_Type"), "").Trim = "NPI"), CStrNull(pdr("ID_Code"), ""), "").ToString
                ' Storing the ResourceSer as the mnemonic is what lets the Varis path and
                ' GetReferringPhyisicianIDFromMnemonic find this physician later.
                .Item("strMnemonic") = CStrNull(pdr("ResourceSer"), "")
                .Item("lngSpecialtyCodeID") = lngSpecialty

            End With

            tblPhysicianReferring.Rows.Add(dr)

            ' Writes the table changes using lngRefPhysicianID as the key column. The ID is then
            ' read back from the row, and if it is still 0 it is looked up by mnemonic.
            DataTable_RecordChanges(tblPhysicianReferring, tblPhysicianReferring.TableName, "lngRefPhysicianID", True, New String() {"strRefName"})

            lngRefPhysicianID = CIntNull(dr("lngRefPhysicianID"), 0)

            If lngRefPhysicianID = 0 Then
                GarnolioLog("Searching for the added physicians id.", "", "")
                lngRefPhysicianID = GetReferringPhyisicianIDFromMnemonic(CStrNull(pdr("ResourceSer"), ""))
            End If

            ' The address is saved only once a positive physician ID is known, because clsAddress
            ' is keyed on the RefPhy address type plus that ID.
            If lngRefPhysicianID > 0 Then
                GarnolioLog("Saving Referring Physician Address with OC referring physician ID " & lngRefPhysicianID, "", "")

                Dim objAddress As New clsAddress(clsPatientAddresses.enumAddressType.RefPhy, lngRefPhysicianID)

                With objAddress
                    ' An existing address for this physician is loaded and overwritten field by
                    ' field. AddNew runs only when there is none.
                    If Not .HasAddress Then
                        .AddNew()
                    End If

                    .Address1 = CStrNull(pdr("Addr"), "")
                    .Address2 = CStrNull(pdr("Addr2"), "")
                    .City = CStrNull(pdr("City"), "")
                    .State = CStrNull(pdr("State"), "")
                    .Zip = CStrNull(pdr("Zip"), "")
                    .Country = CStrNull(pdr("Country"), "")
                    .EmailPrimary = CStrNull(pdr("Email"), "")

                    strPhonePrimary = CStrNull(pdr("OfficePhone"), "")
                    ' An empty office phone leaves WorkOther untouched. Otherwise the number is
                    ' passed through ParsePhoneNumber before it is stored.
                    If strPhonePrimary <> "" Then
                        .WorkOther = ParsePhoneNumber(strPhonePrimary)
                    End If


                    .RecordChanges()
                End With
            End If

            Return lngRefPhysicianID

        Catch ex As Exception
            LogError(ex, "modPatientPull", "SaveReferringPhysician", "", "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Looks the ID up by mnemonic with single quotes doubled. If nothing is found and the mnemonic
    ''' converts to a positive integer, the lookup falls back to GetRefPhysOCID with that number. A
    ''' non-numeric or zero mnemonic returns 0.
    ''' </summary>
    Public Function GetReferringPhyisicianIDFromMnemonic(ByVal pMnemonic As String) As Integer
        Try
            Dim strSQL As String = ""
            Dim lngRefPhyID As Integer = 0

            strSQL = String.Format("SELECT lngRefPhysicianID from tblPhysicianReferring WHERE strMnemonic='{0}'", Replace(pMnemonic, "'", "''"))
            lngRefPhyID = CIntNull(GetFieldValue("lngRefPhysicianID", enumDatabaseRef.ONCOCHART, strSQL), 0)

            If lngRefPhyID = 0 Then

                Dim lngResourceSer As Integer = CIntNull(pMnemonic, 0)

                If lngResourceSer > 0 Then
                    lngRefPhyID = GetRefPhysOCID(CIntNull(pMnemonic, 0))
                End If
            End If

            Return lngRefPhyID

        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetReferringPhyisicianIDFromMnemonic", "", "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns "M.D." or an empty string, and logs both the blank case and the unparsed case.
    ''' </summary>
    Public Function GetDegreeFromNameSuffix(pdr As DataRow) As String
        Try
            If (CStrNull(pdr("NameSuffix"), "").Trim = "") Then
                GarnolioLog("The Name/Suffix value is blank.", "", "")
                GetDegreeFromNameSuffix = ""
                Exit Function
            Else
                GarnolioLog(String.Format("Parsing the degree from the provided Name/Suffix {0}.", CStrNull(pdr("NameSuffix"), "").Trim), "", "")
                Dim strDegree = ""
                'Check if it is M.D.
                If CStrNull(pdr("NameSuffix"), "").Trim.Contains("M.D.") OrElse CStrNull(pdr("NameSuffix"), "").Trim.Contains("MD") OrElse CStrNull(pdr("NameSuffix"), "").Trim.Contains("M.D") AndAlso Not CStrNull(pdr("NameSuffix"), "").Trim.Contains("MD.") Then
                    strDegree = "M.D."
                Else
                    GarnolioLog(String.Format("Could not parse the degree from the Name/Suffix {0}.", CStrNull(pdr("NameSuffix"), "")), "", "")
                End If
                GetDegreeFromNameSuffix = strDegree
            End If
        Catch ex As Exception
            GarnolioLog("There was an error getting the degree from the provided name suffix. The routine will return a blank value for the degree", "", "")
            LogError(ex, "modPatientPull", "GetDegreeFromAliasName", "", "")
            GetDegreeFromNameSuffix = ""
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Uses the same parsing rule as GetDegreeFromNameSuffix, applied to AliasName. A suffix such
    ''' as "Smith MD" yields "M.D.".
    ''' </summary>
    Public Function GetDegreeFromAliasName(pdr As DataRow) As String
        Try
            If (CStrNull(pdr("AliasName"), "").Trim = "") Then
                GarnolioLog("The alias name value is blank.", "", "")
                GetDegreeFromAliasName = ""
                Exit Function
            Else
                GarnolioLog(String.Format("Parsing the degree from the provided alias name {0}.", CStrNull(pdr("AliasName"), "")), "", "")

                Dim strDegree = ""

                If CStrNull(pdr("AliasName"), "").Trim.Contains("M.D.") OrElse CStrNull(pdr("AliasName"), "").Trim.Contains("MD") OrElse CStrNull(pdr("AliasName"), "").Trim.Contains("M.D") AndAlso Not CStrNull(pdr("AliasName"), "").Trim.Contains("MD.") Then
                    strDegree = "M.D."
                Else
                    GarnolioLog(String.Format("Could not parse the degree from the alias name {0}.", CStrNull(pdr("AliasName"), "")), "", "")
                End If
                GetDegreeFromAliasName = strDegree

            End If
        Catch ex As Exception
            GarnolioLog("There was an error getting the degree from the provided alias name. The routine will return a blank value for the degree", "", "")
            LogError(ex, "modPatientPull", "GetDegreeFromAliasName", "", "")
            GetDegreeFromAliasName = ""
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Translates a few RV specialty names into ONCOCHART's vocabulary, then looks up the code by
    ''' exact description, with single quotes doubled. It returns 0 when the text is blank, has no
    ''' match, or errors.
    ''' </summary>
    Private Function GetRVSpecialty(pSpecialty As String) As Long
        Try
            Dim strSQL As String
            Dim lngSpecialty As Long = 0

            'translate specialties from the RV to the OC database vocabulary
            Select Case pSpecialty.ToLower

                Case "cardiology/vascular"
                    'Cardiovascular diseases
                    pSpecialty = "cardiology"

                Case "dermatologist"
                    'Dermatology
                    pSpecialty = "dermatology"

                ' "General practitioner" and "FP" both map to "family practice". Matching is
                ' case-insensitive because of ToLower.
                Case "general practitioner", "fp"
                    'Family practice
                    pSpecialty = "family practice"

                Case Else
                    ' Non-radiation oncology subspecialties drop the word, so "Medical Oncology"
                    ' becomes "medical" before the lookup. "Radiation Oncology" and a bare
                    ' "oncology" are looked up unchanged.
                    If pSpecialty.ToLower.Contains("oncology") Then
                        If Not pSpecialty.ToLower.Contains("radiation") Then
                            If pSpecialty.ToLower <> "oncology" Then
                                pSpecialty = pSpecialty.ToLower.Replace("oncology", "").Trim
                            End If
                        End If
                    ElseIf pSpecialty = "" Then
                        GarnolioLog("No specialty provided", "", "")
                        Return 0
                    End If

            End Select

            'Get specialty id
            strSQL = String.Format("SELECT lngSpecialtyCodeID FROM tblPhysicianSpecialtyCode WHERE strDescription='{0}' ", Replace(pSpecialty.Trim, "'", "''"))
            lngSpecialty = CLngNull(GetFieldValue("lngSpecialtyCodeID", enumDatabaseRef.ONCOCHART, strSQL), 0)

            If (lngSpecialty = 0) Then
                GarnolioLog_Format("Could not match the specialty {0} with any of the terms in ONCOCHART.", pSpecialty)
            End If

            GetRVSpecialty = lngSpecialty

        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetRVSpecialty", "", "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Matches on trimmed stored names against the names passed through Clean. Errors are logged
    ''' and rethrown, so the Impac caller's Catch turns them into 0.
    ''' </summary>
    Private Function ReferringPhysicianExists(ByVal pLastName As String, pFirstName As String) As Boolean
        Try


            Dim strSQL As String = String.Format("SELECT * FROM tblPhysicianReferring " &
                                                        "WHERE RTrim(LTrim(strLastName))='{0}' " &
                                                        "AND RTrim(LTrim(strFirstName)) = '{1}' ", Clean(pLastName), Clean(pFirstName))

            If GetEOF(enumDatabaseRef.ONCOCHART, strSQL) Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            LogError(ex, "modPatientPull", "ReferringPhysicianExists", "", "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns False at the first failed check, in this order: a missing SSN, SSN length, an
    ''' existing SSN, and an existing name. Each failure is logged.
    ''' </summary>
    Private Function ValidatePatientPullDatarow(ByVal pPatientRVID As Long, ByVal pLastName As String, ByVal pFirstName As String, pSSN As String) As Boolean
        ' When GenerateSSNs is on, an empty SSN passes this check but still reaches the length
        ' check below and fails it with length 0.
        If pSSN = "" And Not Settings.GenerateSSNs Then
            GarnolioLog(String.Format("There is not SSN provided for the patient {0}", pPatientRVID), "", "")
            Return False
        End If

        'check if SSN in in the right format for ONCOCHART
        If pSSN.Length <> 11 Then
            Dim strReason As String = ""
            If (pSSN.Length < 11) Then
                strReason = "The SSN has too few characters: " & pSSN.Length
            Else
                strReason = "The SSN has too many characters: " & pSSN.Length
            End If

            GarnolioLog(String.Format("The SSN is not in the correct format for patient [{0}]. {1}", pPatientRVID, strReason), "", "")
            Return False
        End If

        'patients may be duplicated in RV
        'check if patient is already in ONCOCHART (SSN)
        If Not CBoolNull(GetEOF(enumDatabaseRef.ONCOCHART, String.Format("SELECT * FROM tblPatient WHERE strSSN = '{0}'", Replace(pSSN, "'", "''"))), False) Then
            GarnolioLog("A patient already exists with this SSN.", "", "")
            Return False
        End If

        ' A patient is also rejected when another patient has exactly the same last and first
        ' name, even with a different SSN.
        If Not CBoolNull(GetEOF(enumDatabaseRef.ONCOCHART, String.Format("SELECT * FROM tblPatient WHERE strLastName='{0}' AND strFirstName='{1}' ", Clean(pLastName), Clean(pFirstName))), False) Then
            GarnolioLog(String.Format("A patient already exists with the name {0}, {1}.", pLastName, pFirstName), "", "")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns True when no other patient, identified by a different SSN, already holds this ID in
    ''' the column named by Settings.OncochartIDField. The column name is placed into the SQL
    ''' unquoted.
    ''' </summary>
    Private Function ValidatePatientID(p_strSSN As String, p_strID As String) As Boolean
        Try

            Dim blnUsed As Boolean

            If p_strID = "" Then
                GarnolioLog("There is no value provided for the patient id. The routine cannot continue.", "", "")
                Return False
            End If

            Dim strComSQL = String.Format("SELECT * FROM tblPatient WHERE {0}='{1}' AND strSSN <> '{2}'", Settings.OncochartIDField, Replace(p_strID, "'", "''"), Replace(p_strSSN, "'", "''"))

            ' GetEOF is True when the query finds no row, so True here means the ID is free.
            blnUsed = GetEOF(enumDatabaseRef.ONCOCHART, strComSQL)
            If Not blnUsed Then
                ' The SSN is masked to its last four characters, so "123-45-6789" is logged as
                ' "****-**-6789". An SSN shorter than four characters makes Substring throw, which
                ' the Catch logs and rethrows.
                GarnolioLog(String.Format("There is already a patient with the RV ID {0} and SSN {1}. GarnoLio will process the next patient in the list", p_strID, "****-**-" & p_strSSN.Substring(p_strSSN.Length - 4)), "", "")
            End If

            Return blnUsed

        Catch ex As Exception
            LogError(ex, "modPatientPull", "ValidatePatientID", "", "")
            Throw
        End Try
    End Function


End Module
