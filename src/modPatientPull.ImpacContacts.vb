' Copies one patient's contact numbers, kin and emergency contacts and insurance from an
' Impac-family RV database into the chart's patient view. SaveContacts_ImpacFamily reads numbers
' from a data row it is given, while SaveEmergencyContacts_ImpacFamily and
' SaveInsurance_ImpacFamily run their own RV queries. Each save method builds up edits on a
' patient-view collection and then records them with a single call after its loop. The helper
' functions clean and check phone text, find the institution and center for a patient, test for
' insurance or a clashing name, and format a short display name. Several of them pick their SQL
' text by the configured RVFamily.
Imports onco.business
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.shared
Imports onco.presentation
Partial Module modPatientPull

    ''' <summary>
    ''' Sends each number to AddUpdateContact_ImpacFamily as a pair of use code (PRN, WPN, NET, BPN)
    ''' and equipment code (PH, CP, Internet, BP). Any exception is logged and swallowed, so a
    ''' failed contact save does not stop the rest of the patient pull.
    ''' </summary>
    Private Sub SaveContacts_ImpacFamily(ByVal pdr As DataRow, ByVal pPat As onco.presentation.clsPatient)
        Try
            'Define variables
            Dim lngAutKey As Integer = pPat.AutKey
            Dim lngContactTypeCode As Integer = 0
            Dim strHomePhone, strWorkPhone, strEmail As String

            strHomePhone = CStrNull(pdr("HomePhone"), "")
            strWorkPhone = CStrNull(pdr("WorkPhone"), "")
            strEmail = ""

            ' The home phone and, further down, the cell phone share the use code PRN and differ
            ' only in equipment code (PH against CP).
            AddUpdateContact_ImpacFamily(pPat.PatientView.Contacts, pPat.PatientView.ONCOCHARTID, "PRN", "PH", strHomePhone, onco.data.clsContacts.eContactType.TelephoneNumber, "")
            AddUpdateContact_ImpacFamily(pPat.PatientView.Contacts, pPat.PatientView.ONCOCHARTID, "WPN", "PH", strWorkPhone, onco.data.clsContacts.eContactType.TelephoneNumber, "")

            ' Reading a column that does not exist would throw, and the Catch would then skip
            ' every later contact and RecordChanges. The Contains checks let source rows without
            ' these columns still save the home and work numbers.
            If pdr.Table.Columns.Contains("CellPhone") Then
                AddUpdateContact_ImpacFamily(pPat.PatientView.Contacts, pPat.PatientView.ONCOCHARTID, "PRN", "CP", CStrNull(pdr("CellPhone"), ""), onco.data.clsContacts.eContactType.TelephoneNumber, "")
            End If
            If pdr.Table.Columns.Contains("Email") Then
                AddUpdateContact_ImpacFamily(pPat.PatientView.Contacts, pPat.PatientView.ONCOCHARTID, "NET", "Internet", CStrNull(pdr("Email"), ""), onco.data.clsContacts.eContactType.TelephoneNumber, "")
            End If
            If pdr.Table.Columns.Contains("Pager") Then
                AddUpdateContact_ImpacFamily(pPat.PatientView.Contacts, pPat.PatientView.ONCOCHARTID, "BPN", "BP", CStrNull(pdr("Pager"), ""), onco.data.clsContacts.eContactType.TelephoneNumber, "")
            End If


            ' RecordChanges runs once, after all the adds. It is skipped if any earlier call
            ' throws.
            pPat.PatientView.Contacts.RecordChanges()
        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "SaveContacts_ImpacFamily")
        End Try
    End Sub
    ''' <summary>
    ''' The UNION ALL returns up to two rows per matching Admin record. The kin row comes first with
    ''' PrimContact 1 and isKin 1, then the emergency row with 0 and 0. The emergency half fills the
    ''' employer columns with empty strings so both halves have the same column list.
    ''' </summary>
    Private Sub SaveEmergencyContacts_ImpacFamily(ByVal poPat As clsPatientView, ByVal pintRVPatientID As Integer)
        Try
            Dim sSql As String = GarnoLio.BuildSQL("SELECT p.First_Name AS Pat_Fname, p.Last_Name AS Pat_LName,", _
                                      "    Kin_FName AS FName,Kin_LName AS LName,", _
                                      "    Kin_Adr1 AS Addr1,Kin_Adr2 as Addr2,Kin_City AS City,Kin_State AS State,Kin_Postal AS Zip,Kin_Country AS Country,", _
                                      "    Kin_Home_Phone AS HomePhone,Kin_Home_Phone_Ex AS HomePhoneExt,Kin_Fax AS Fax,Kin_Pager AS Pager,Kin_CellPhone AS CellPhone,Kin_EMail AS EMail,", _
                                      "    Kin_Work_Phone AS WorkPhone,Kin_Work_Phone_Ex AS WorkPhoneExt,Kin_Relate AS Relate,", _
                                      "    Kin_Occupat AS Occupation,Kin_Employer AS Employer,", _
                                      "    Kin_Emp_Adr1 + ' ' + Kin_Emp_Adr2 AS EmpAddr,Kin_Emp_City AS EmpCity,Kin_Emp_State AS EmpState,Kin_Emp_Postal AS EmpZip,Kin_Emp_Country AS EmpCountry,", _
                                      "    Kin_Emp_Phone AS EmpPhone,Kin_Emp_Phone_Ex AS EmpPhoneExt,Kin_Emp_Fax AS EmpFax,Kin_Emp_Pager AS EmpPager,Kin_Emp_CellPhone AS EmpCellPhone,Kin_Emp_EMail AS EmpEmail, kin.Pat_ID1,1 as PrimContact,1 AS isKin", _
                                      "FROM Admin kin, Patient p", _
                                      "WHERE kin.Pat_ID1 =" & pintRVPatientID & " AND p.Pat_ID1=kin.Pat_ID1", _
                                      "UNION ALL", _
                                      "SELECT p.First_Name AS Pat_Fname, p.Last_Name AS Pat_LName,", _
                                      "    Emg_FName AS FName,Emg_LName AS LName,", _
                                      "    Emg_Adr1 AS Addr1,Emg_Adr2 AS Addr2,Emg_City AS City,Emg_State AS State,Emg_Postal AS Zip,Emg_Country AS Country,", _
                                      "    Emg_Home_Phone AS HomePhone,Emg_Home_Phone_Ex AS HomePhoneExt,Emg_Fax AS Fax,Emg_Pager AS Pager,Emg_CellPhone AS CellPhone,Emg_EMail AS EMail,", _
                                      "    Emg_Work_Phone AS WorkPhone,Emg_Work_Phone_Ex AS WorkPhoneExt,Emg_Relate AS Relate,", _
                                      "    '' AS Occupation,'' AS Employer,", _
                                      "    '' AS EmpAddr,'' AS EmpCity,'' AS EmpState,'' AS EmpZip,'' AS EmpCountry,", _
                                      "    '' AS EmpPhone,'' AS EmpPhoneExt,'' AS EmpFax,'' AS EmpPager,'' AS EmpCellPhone,'' AS EmpEMail, emg.Pat_ID1,0 AS PrimContact, 0 AS isKin", _
                                      "FROM Admin emg, Patient p", _
                                      "WHERE emg.Pat_ID1 =" & pintRVPatientID & " and p.Pat_ID1=emg.Pat_ID1 ")
            GarnoLio.ShowSQL(sSql)

            ' The nullable flag marks only the first row that is kept as primary. For example, if
            ' the kin row has a blank first name it is skipped and the emergency row becomes
            ' primary. If both rows are named, kin is primary and emergency is not.
            Dim isPrimary As Boolean? = Nothing
            Using kinEmergencyContacts As DataTable = GarnoLio.GetRVDT(sSql, GarnoLio.Settings)
                For Each dr As DataRow In kinEmergencyContacts.Rows
                    Dim lName As String = CStrNull(dr("LName"), "").Trim
                    Dim fName As String = CStrNull(dr("FName"), "").Trim
                    ' A row missing either the first or the last name after trimming is never
                    ' passed on and does not use up the primary slot.
                    If lName = "" OrElse fName = "" Then Continue For

                    If Not isPrimary.HasValue Then
                        isPrimary = True
                    Else
                        isPrimary = False
                    End If

                    AddUpdateEmergencyContact_ImpacFamily(poPat, dr, isPrimary.Value)
                Next
            End Using
            ' Runs even when no row was kept. As in SaveContacts, errors are only logged and are
            ' not rethrown.
            poPat.EmergencyContacts.RecordChanges()

        Catch ex As Exception
            onco.data.clsSharedMethod.GarnolioLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The patient's payers (Pat_Pay, by priority) become the insurance levels 1, 2, ... A payer is matched to a chart
    ''' insurance company as the Varis family does (its name against strExternalID). A payer with no company is logged and
    ''' skipped, and the next payer takes its level. The row of a level is updated, or added when there is none.
    ''' </summary>
    Private Sub SaveInsurance_ImpacFamily(ByVal pdr As DataRow, ByVal pPat As onco.presentation.clsPatient)
        Try
            ' Only as many levels as there are matched payers are written. A level already present
            ' in DataTable_Insurance above that count is left unchanged. For example, three
            ' existing rows and two matched payers leave level 3 as it was.
            Dim intNextLevel As Integer = 1
            Dim strSQL As String = String.Format(GarnoLio.BuildSQL("SELECT pp.Policy_Num, pp.Group_Num, pp.Relationship, pp.Ins_LName, pp.Ins_FName, pyr.Payer_Name",
                                                                   "FROM   Pat_Pay pp JOIN Payer pyr ON pyr.Payer_ID = pp.Payer_ID",
                                                                   "WHERE  pp.Pat_ID1 = {0}",
                                                                   "ORDER BY pp.Priority"), CLngNull(pdr.Item("PatientID"), 0))
            GarnoLio.ShowSQL(strSQL)

            Using dt As DataTable = GarnoLio.GetRVDT(strSQL, GarnoLio.Settings)
                For Each row As DataRow In dt.Rows
                    ' The payer name goes through Clean before it is placed in the DataTable
                    ' filter. Only the first matching chart insurance row is used.
                    Dim rows() As DataRow = clsMaintTables.tblInsurance.Select("strExternalID='" & Clean(CStrNull(row("Payer_Name"), "")) & "'")
                    If rows.Length = 0 Then
                        GarnolioLog(String.Format("Could not find the insurance, {0}, in oncochart.", CStrNull(row("Payer_Name"), "")), "", "")
                        Continue For
                    End If

                    ' If several rows share this level, only the first one is overwritten.
                    Dim objRow As DataRow = pPat.PatientView.DataTable_Insurance.Select("lngLevel = " & intNextLevel).FirstOrDefault
                    If objRow Is Nothing Then
                        ' The new row is added to the table first and its columns are filled in
                        ' afterwards.
                        objRow = pPat.PatientView.DataTable_Insurance.NewRow
                        pPat.PatientView.DataTable_Insurance.Rows.Add(objRow)
                    End If
                    With objRow
                        .Item("lngPatientID") = pPat.PatientID
                        .Item("lngLevel") = intNextLevel
                        .Item("lngInsuranceID") = rows(0)("lngInsuranceID")
                        .Item("strNumber") = rows(0)("strNumber")
                        .Item("strPolicyNum") = CStrNull(row("Policy_Num"), "")
                        .Item("strGroupNum") = CStrNull(row("Group_Num"), "")
                        ' The RV relationship text goes through the Varis-family mapping. The
                        ' chart code it returns decides whose identity fills the row.
                        Dim strRelation As String = Relationship_VarisFamily(CStrNull(row("Relationship"), ""))
                        .Item("strRelation") = strRelation
                        ' The insured is the patient ("self"), or the one the RV names.
                        If strRelation = "SEL" Then
                            .Item("strSSN") = pPat.PatientView.SSN
                            .Item("dteDOB") = pPat.PatientView.DOB
                            .Item("strLastName") = pPat.PatientView.LastName
                            .Item("strFirstName") = pPat.PatientView.FirstName
                        Else
                            ' In this branch strSSN and dteDOB are not written. An existing row
                            ' therefore keeps the SSN and DOB it already had, and a new row leaves
                            ' them unset.
                            .Item("strLastName") = CStrNull(row("Ins_LName"), "")
                            .Item("strFirstName") = CStrNull(row("Ins_FName"), "")
                        End If
                        ' Each row written in this pass is stamped with the current date and time
                        ' and with the running user's ID.
                        .Item("dteSysLog") = SysDate(clsSharedMethod.eSysDateType.DateAndTime)
                        .Item("lngUserID") = MyGlobals.UserID
                    End With
                    intNextLevel += 1
                Next
            End Using

            ' All level edits are recorded together after the loop.
            RecordInsuranceChanges(pPat)
        Catch ex As Exception
            onco.data.clsSharedMethod.GarnolioLog(String.Format("Error in SaveImpacFamilyInsurance:{0}", ex.Message))
            ' Unlike the contact savers, this method logs the error and then rethrows it, so the
            ' caller sees the failure.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Turns a use code into readable text for log messages. Matching ignores case because of
    ''' ToLower, and any code not listed gets the default text.
    ''' </summary>
    Private Function GetUseDescription(ByVal pUseCode As String) As String
        Select Case pUseCode.ToLower
            Case "asn" : Return "Answering Service Number"
            Case "bpn" : Return "Beeper Number"
            Case "emr" : Return "Emergency Number"
            Case "net" : Return "Network (email) Address"
            Case "orn" : Return "Other Residence Number"
            Case "prn" : Return "Primary Residence Number"
            Case "vhn" : Return "Vacation Home Number"
            Case "wpn" : Return "Work Number"
            Case Else : Return "Unkown use type"
        End Select
    End Function
    ''' <summary>
    ''' Strips label words, reduces the text with MakeNumeric, and then rejects empty, all-zero or
    ''' short results. Numbers longer than ten digits pass. For example, "home 555-1234" loses
    ''' "home"; if MakeNumeric leaves the seven digits 5551234, the method logs a format error plus
    ''' the area-code note and returns False.
    ''' </summary>
    Private Function ValidatePhoneNumber(ByVal pNumber As String, ByVal pUseCode As String) As Boolean
        Try
            Dim strCleaned As String = RemoveWords(pNumber)
            Dim strNumber As String = onco.data.clsSharedMethod.MakeNumeric(strCleaned)
            Dim strUseCode As String = GetUseDescription(pUseCode)

            ' The second comparison can never be true, since a trimmed string holds no edge space.
            ' The first test alone handles empty input.
            If strNumber.Trim = "" Or strNumber.Trim = " " Then
                GarnoLioLog("The " & strUseCode & " phone number has no value")
                Return False

            End If
            If IsNumeric(strNumber) Then
                ' Only exactly ten or exactly seven zeros are caught here. Other all-zero lengths
                ' fall to the length test below.
                If strNumber.Trim = "0000000000" Or (strNumber = "0000000") Then
                    GarnoLioLog("The " & strUseCode & " phone number " & strCleaned & " is not a valid phone number.")
                    Return False
                End If
                If strNumber.Length < 10 Then
                    Dim errors As New List(Of String)
                    errors.Add("The " & strUseCode & " phone number " & strCleaned & " is not a valid format.")
                    If strNumber.Length() = 7 Then errors.Add("The Area Code must be provided.")
                    GarnoLioLog(Join(errors.ToArray, " "))
                    Return False
                End If
            Else
                ' Text that is not numeric is rejected without writing a log entry.
                Return False
            End If
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Keeps the first ten digits before formatting. If MakeNumeric keeps only digits, "555 123
    ''' 4567 x89" becomes 5551234567 and the extension is dropped.
    ''' </summary>
    Private Function ParsePhoneNumber(ByVal pPhoneNumber As String) As String
        Try
            Dim strCleaned As String = RemoveWords(pPhoneNumber)
            Dim strNumber As String = onco.data.clsSharedMethod.MakeNumeric(strCleaned)
            strNumber = Left(strNumber, 10)
            strNumber = onco.data.clsSharedMethod.FormatPhone(strNumber)

            Return strNumber
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Longer forms such as "mother's" and "cellphone" are listed before their shorter parts. They
    ''' are removed whole, so removing "cell" first cannot leave "phone" behind.
    ''' </summary>
    Private Function RemoveWords(ByVal pPhone As String) As String
        Try
            Dim strNumber As String = pPhone
            Dim listWordsToRemove As New List(Of String)
            With listWordsToRemove
                .Add("mother's")
                .Add("father's")
                .Add("daughter's")
                .Add("son's")
                .Add("mother")
                .Add("father")
                .Add("daughter")
                .Add("son")
                .Add("cellphone")
                .Add("homephone")
                .Add("workphone")
                .Add("cell")
                .Add("home")
                .Add("work")
                .Add("ext")
                .Add("s ")
                .Add("none")
            End With
            For Each word As String In listWordsToRemove
                ' Matching ignores case. Once any word matches, the whole string is lowercased,
                ' and it stays lowercase in the returned text.
                If strNumber.ToLower.Contains(word) Then
                    strNumber = strNumber.ToLower.Replace(word, "")
                End If
            Next

            ' Only the ends are trimmed. Inner spaces left where words were removed stay in the
            ' string.
            Return strNumber.Trim
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns 1 when the key is not a whole number, when the RV family has no query here, or when
    ''' no row comes back. If a patient has several departments, the first column of the first row
    ''' is used.
    ''' </summary>
    Private Function GetInstIDFromPatRVKey(ByVal pPatKey As String) As Integer
        Try
            Dim sSQL As String
            Dim intInstID As Integer = 1
            Dim lngPatKey As Long
            If Not Long.TryParse(pPatKey, lngPatKey) Then Return intInstID

            Select Case GarnoLio.Settings.RVFamily
                Case clsSettings.eRVFamily.VarisFamily
                    sSQL = String.Format("SELECT DepartmentSer FROM PatientDepartment WHERE PatientSer={0}", lngPatKey)
                Case clsSettings.eRVFamily.ImpacFamily
                    sSQL = String.Format("SELECT Inst_ID FROM AdmDept WHERE Pat_ID1={0}", lngPatKey)
                Case Else
                    '~~ RVFamily not set up
                    Return intInstID
            End Select
            GarnoLio.ShowSQL(sSQL)
            Using dt As DataTable = GarnoLio.GetRVDT(sSQL, GarnoLio.Settings)
                If dt.Rows.Count > 0 Then
                    intInstID = CIntNull(dt.Rows(0)(0))
                End If
            End Using

            Return intInstID
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' CenterMap turns an institution ID into the key for tblCenter_Row. If the key is absent or no
    ''' center row is found, the function value is never assigned and the function returns 0, the
    ''' Integer default.
    ''' </summary>
    Private Function GetCenterIDFromInstID(ByVal pInstID As Integer) As Integer
        Try
            If CenterMap.ContainsKey(pInstID) Then
                Dim dr As DataRow = onco.data.clsMaintTables.tblCenter_Row(CenterMap(pInstID))
                If dr IsNot Nothing Then
                    GetCenterIDFromInstID = CIntNull(dr("lngCenterID"), 0)
                    GarnoLioLog_Format("CenterMap Key: {0}  CenterMap Value: {1}  Center ID: {2}", pInstID, CenterMap(pInstID), GetCenterIDFromInstID)
                Else
                    GarnoLioLog_Format("CenterMap Key: {0}  CenterMap Value: {1}  Center ID: {2}", pInstID, CenterMap(pInstID), "N/A")
                End If
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns True as soon as the query returns any row. Impac reads Pat_Pay and Varis reads
    ''' PatientPayor, both by the patient key.
    ''' </summary>
    Private Function PatientHasInsurance(ByVal pPatRVKey As Long) As Boolean
        Try
            Dim hasIns As Boolean = False
            Dim sSQL As String = ""

            Select Case GarnoLio.Settings.RVFamily
                Case clsSettings.eRVFamily.ImpacFamily
                    sSQL = String.Format("SELECT 1 FROM Pat_Pay WHERE Pat_ID1={0}", pPatRVKey)
                Case clsSettings.eRVFamily.VarisFamily
                    sSQL = String.Format("SELECT * FROM PatientPayor WHERE PatientSer={0}", pPatRVKey)
                Case clsSettings.eRVFamily.Elekta

            End Select

            Using dt As DataTable = GarnoLio.GetRVDT(sSQL, GarnoLio.Settings)
                If dt.Rows.Count > 0 Then
                    hasIns = True
                End If
            End Using
            Return hasIns
        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "PatientHasInsurance")
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns True when another chart patient has the same last and first name but a different
    ''' SSN. GetEOF returning True means the query found no such row. Rows whose strSSN is NULL do
    ''' not satisfy &lt;&gt; in SQL, so they are not counted.
    ''' </summary>
    Private Function IsNameInUse(ByVal pLastName As String, ByVal pFirstName As String, ByVal pSSN As String) As Boolean
        Try
            Dim sSQL As String = String.Format("SELECT lngPatientID FROM tblPatient WHERE strLastName='{0}' AND strFirstName='{1}' AND strSSN <> '{2}'", Clean(pLastName), Clean(pFirstName), Replace(pSSN, "'", "''"))
            Dim isEOF As Boolean = onco.data.clsDataAccess.GetEOF(onco.data.clsDataAccess.enumDatabaseRef.SQL, sSQL)

            If isEOF = True Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "IsNameInUse")
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds "initial. last", for example "john" and " Smith " give "j. Smith". An empty first
    ''' name gives ". Smith", and a Nothing argument throws, is logged and is rethrown.
    ''' </summary>
    Private Function ParsedName(ByVal pLastName As String, ByVal pFirstName As String) As String
        Try
            Dim fInit As String = ""
            If pFirstName.Trim <> "" Then fInit = pFirstName.Trim.Substring(0, 1)
            Dim pName As String = String.Format("{0}. {1}", fInit, pLastName.Trim)

            Return pName
        Catch ex As Exception
            GarnoLio.LogError(ex, "modPatientPull", "ParsedName")
            Throw
        End Try
    End Function
End Module
