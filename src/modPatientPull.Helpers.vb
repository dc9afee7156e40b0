' Helpers for the patient pull: they write interface log rows, check and reformat an incoming SSN
' and primary ID, build the center map from settings, and read or update contact, emergency
' contact and address rows held in a clsPatientView's in-memory tables. Most routines catch their
' own errors, call LogError and return a sentinel instead of throwing. These sentinels are an
' empty string, 0, -1 or False, and callers must tell them apart from real keys. BuildCenterMap is
' the exception and rethrows. Lookups and writers share conventions: IsEmergencyContactInOncochart
' and GetContactKey return 0 when nothing matches, and RecordEmergencyContactRow and
' RecordEmergencyContactAddress take 0 to mean add a new row.
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.business
Imports onco.presentation
Imports onco.data.clsDataAccess

Partial Module modPatientPull
#Region "Variables"

    ''' <summary>
    ''' Each kind of patient ID is given an explicit value: 0, 1 or 2.
    ''' </summary>
    Friend Enum ePatIDType
        Primary = 0
        Secondary = 1
        Account = 2
    End Enum

#End Region

#Region "Functions"
    ' Update interface log based on patient pull.
    Private Sub UpdateInterfaceLog(ByVal pPat As clsPatient, ByVal pProcessType As ePullType)

        ' The center's billing mode decides how many log rows are written for one pull.
        Dim eBillingMode As clsCenter.eBillingMode = MyGlobals.Center.BillingMode
        Dim lstLogSQL As New List(Of String)
        Dim intCounter As Int32
        Dim sqlTemp As String
        ' Only the center abbreviation, SSN and event code vary per row; billing ID 0, type 'ADT'
        ' and billing company 1 are fixed in the template.
        Const conSQLLogInsert As String = "INSERT INTO tblInterfacelog (strCenterAbbr,lngBillingID,strSSN,strType,strEvent,lngBillingCo) VALUES ('{0}',0,'{1}','ADT','{2}',1)"

        Try

            Select Case eBillingMode
                Case clsCenter.eBillingMode.Price_Master_2012
                    ' In Price_Master_2012 mode two identical rows are queued: event "A04" for an
                    ' add and "A08" for any other pull type.
                    If pProcessType = modPatientPull.ePullType.Add Then
                        For intCounter = 1 To 2
                            ' Single quotes are doubled so a value such as O'Neil stays inside its
                            ' SQL string literal.
                            sqlTemp = String.Format(conSQLLogInsert, Replace(MyGlobals.CenterAbbr, "'", "''"), Replace(pPat.PatientView.SSN, "'", "''"), "A04")
                            lstLogSQL.Add(sqlTemp)
                        Next intCounter
                    Else
                        For intCounter = 1 To 2
                            sqlTemp = String.Format(conSQLLogInsert, Replace(MyGlobals.CenterAbbr, "'", "''"), Replace(pPat.PatientView.SSN, "'", "''"), "A08")
                            lstLogSQL.Add(sqlTemp)
                        Next intCounter
                    End If
                Case Else
                    ' Every other billing mode queues exactly one row, with the same A04/A08
                    ' choice as above.
                    If pProcessType = ePullType.Add Then
                        sqlTemp = String.Format(conSQLLogInsert, Replace(MyGlobals.CenterAbbr, "'", "''"), Replace(pPat.PatientView.SSN, "'", "''"), "A04")
                        lstLogSQL.Add(sqlTemp)
                    Else
                        sqlTemp = String.Format(conSQLLogInsert, Replace(MyGlobals.CenterAbbr, "'", "''"), Replace(pPat.PatientView.SSN, "'", "''"), "A08")
                        lstLogSQL.Add(sqlTemp)
                    End If
            End Select

            ' All queued inserts go to the billing database in one SQLExecCmd call as non-queries.
            If lstLogSQL.Count > 0 Then
                SQLExecCmd(clsDataAccess.enumDatabaseRef.eBilling, lstLogSQL, clsDataAccess.SQLExecutionType.NonQuery, -1, False)
            End If

        Catch ex As Exception
            ' A failure is only logged, so a patient pull is never stopped by the interface log.
            LogError(ex, "modPatientPull", "UpdateInterfaceLog", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, each logging its own reason: a
    ''' blank SSN, then the SSN length, then ValidatePatientID, then the primary ID length.
    ''' </summary>
    Private Function ValidatePatPullCredentials(ByVal pstrSSN As String, ByVal pstrRVID As String, ByVal pstrPrimaryID As String) As Boolean
        Try

            If clsSharedMethod.CStrNull(pstrSSN, "") = "" Then
                GarnolioLog("No SSN was provided.", "", "")
                Return False
            ElseIf pstrSSN.Length <> 11 Then
                Dim strIncorrectSSNlength As String = ""
                If pstrSSN.Length < 11 Then
                    strIncorrectSSNlength = String.Format("The SSN has too few characters: {0}", pstrSSN.Length)
                ElseIf pstrSSN.Length > 11 Then
                    strIncorrectSSNlength = String.Format("The SSN has too many characters: {0}", pstrSSN.Length)
                End If
                GarnolioLog(String.Format("The SSN is not in the correct format for patient [RV ID {0}]. {1}", pstrRVID, strIncorrectSSNlength), "", "")
                Return False
            ElseIf Not ValidatePatientID(pstrSSN, pstrRVID) Then
                GarnolioLog(String.Format("This patient's RVID [{0}] is already in use by another patient in ONCOCHART.", pstrRVID), "", "")
                Return False
            ElseIf pstrPrimaryID.Length > Settings.PrimaryIDMaxLength Then
                GarnolioLog_Format("This patient's RVID [{0}] has too many characters, max is {1}. This patient will not be processed.", pstrRVID, Settings.PrimaryIDMaxLength)
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' Any exception during the checks counts as invalid credentials.
            LogError(ex, "modPatientPull", "ValidatePatPullCredentials", "", "")
            Return False
        End Try
    End Function

    'BuildCenterMap
    Private Sub BuildCenterMap()

        Try
            Dim strLine As String()
            Dim strMap As String()
            Dim newCenterMap As New Generic.Dictionary(Of Int32, String)

            ' CenterIDMap and CenterCount are refreshed from settings on every call, even when the
            ' map itself is not rebuilt.
            CenterIDMap = Settings.CenterRVIDMap
            CenterCount = Settings.CenterCount

            ' With one center or fewer the method returns early, leaving CenterMap as it was.
            If CenterCount <= 1 Then
                'No need to map
                Exit Sub
            End If

            ' The setting is read as "id:value" pairs separated by "|"; for example
            ' "1:North|2:South" yields {1: "North", 2: "South"}.
            strLine = CenterIDMap.Split(CChar("|"))
            For intCounter As Int32 = 0 To strLine.Length - 1
                strMap = strLine(intCounter).Split(CChar(":"))
                Dim ID As Int32 = CIntNull(strMap(0), 0)
                Dim Value As String = CStrNull(strMap(1), "")
                ' Dictionary.Add throws on a repeated ID, and an entry without ":" makes strMap(1)
                ' fail; both reach the rethrow below.
                newCenterMap.Add(ID, Value)
            Next
            ' The map is built in newCenterMap and assigned only at the end, so a bad entry leaves the
            ' previous CenterMap in place.
            CenterMap = newCenterMap
        Catch ex As Exception
            ' Unlike the other helpers, errors are passed to the caller instead of being logged
            ' here.
            Throw
        End Try
    End Sub

    '******************************************************************************
    'Name:      ClearPhoneFormat
    'Purpose:   To remove special characters within a phone number
    '******************************************************************************
    Private Function ClearPhoneFormat(ByVal pOriginalNumber As String) As String

        Try
            Dim pCleanedNumber As String = ""

            ' Only backslash, parentheses and dashes are removed; for example "(555) 123-4567"
            ' becomes "555 1234567", with the space kept.
            pCleanedNumber = pOriginalNumber.Replace("\", "").Replace("(", "").Replace(")", "").Replace("-", "")

            Return pCleanedNumber

        Catch ex As Exception
            LogError(ex, "modPatientPull", "ClearPhoneFormat", "", "Because of the error the routine is the original number with the formatting in place.")
            ' On error, for instance a Nothing input, the original value is handed back unchanged.
            Return pOriginalNumber
        End Try
    End Function

    '******************************************************************************
    'Name:      GetContactValue
    '******************************************************************************
    Private Function GetContactValue(ByVal pIntReferenceType As Int64, ByVal pContactType As String, ByVal pPatView As clsPatientView) As String

        Try
            Dim pReturnVal As String = ""
            Dim pDataField As String = ""

            ' The contact code picks the column to read: the three phone codes share
            ' strPhoneNumber and NET reads strEmail.
            Select Case pContactType
                Case "PRN", "WPN", "ORN" 'Getting values for phone number
                    pDataField = "strPhoneNumber"
                Case "NET" 'Getting value for email
                    pDataField = "strEmail"
                Case Else
                    GarnolioLog(String.Format("The code {0} could not be identified as a contact type.", pContactType), "", "")
                    Return ""
            End Select


            ' The filter matches contact type 3 rows for the given reference ID and code, and only
            ' the first matching row is read.
            Dim locRows() As DataRow = pPatView.Contacts.DataTable_tblContact.Select(String.Format("intContactType=3 AND intReferenceID={0} AND strUserCode = '{1}'", pIntReferenceType, pContactType))
            If Not locRows Is Nothing Then
                If locRows.Length > 0 Then
                    pReturnVal = CStrNull(locRows(0).Item(pDataField), "")
                End If
            End If
            locRows = Nothing

            ' An empty string is returned both for an unknown code and for no matching row.
            Return pReturnVal

        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetContactValue", "", "Because of the error the routine is returning a empty string")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Uses the same filter as GetContactValue but returns lngContactID. It returns 0 for an
    ''' unknown code or no match, and -1 on error, so a caller can tell a missing contact apart from
    ''' a failure.
    ''' </summary>
    Private Function GetContactKey(ByVal pIntReferenceType As Int64, ByVal pContactType As String, ByVal pPatView As clsPatientView) As Int64
        Try
            Dim pReturnVal As Int64 = 0

            If Not (pContactType = "PRN" OrElse pContactType = "WPN" OrElse pContactType = "ORN" OrElse pContactType = "NET") Then
                GarnolioLog(String.Format("The code {0} could not be identified as a contact type.", pContactType), "", "")
                Return 0
            End If

            Dim locRows() As DataRow = pPatView.Contacts.DataTable_tblContact.Select(String.Format("intContactType=3 AND intReferenceID={0} AND strUserCode = '{1}'", pIntReferenceType, pContactType))
            If Not locRows Is Nothing Then
                If locRows.Length > 0 Then
                    pReturnVal = CLngNull(locRows(0).Item("lngContactID"), 0)
                End If
            End If
            locRows = Nothing

            Return pReturnVal

        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetContactKey", "", "Because of the error the routine is returning -1")
            Return -1
        End Try
    End Function

    Private Function IsEmergenctContactAddressInOncochart(ByVal intEmergencyContactKey As Int64, ByVal p_PatView As clsPatientView) As Int64

        Try
            Dim addFound As Int64 = 0

            Return addFound

        Catch ex As Exception
            LogError(ex, "modPatientPull", "IsEmergencyContactAddressInOncochart", "", "Because of the error the routine is returning -1")
            Return -1
        End Try
    End Function

    Private Function IsEmergencyContactInOncochart(ByVal p_LName As String, ByVal p_FName As String, ByVal p_Relationship As String, ByVal pPatView As clsPatientView) As Int64
        Try
            Dim conFound As Int64 = 0

            ' A contact is identified by last name, first name and relationship together, and the
            ' names pass through Clean before they go into the filter.
            Dim locRow() As DataRow = pPatView.EmergencyContacts.DataTable_tblEmergencyContact.Select(String.Format("strLastName='{0}' AND strFirstName='{1}' AND strRelationship='{2}'", Clean(p_LName), Clean(p_FName), p_Relationship))
            If locRow Is Nothing Then
                Return 0
            Else
                If locRow.Length > 0 Then
                    ' Returns the first match's autkey, 0 when no row matches and -1 on error; a 0
                    ' fits RecordEmergencyContactRow's add-new convention.
                    conFound = CLngNull(locRow(0).Item("autkey"), 0)
                End If
                Return conFound
            End If

        Catch ex As Exception
            LogError(ex, "modPatientPull", "IsEmergencyContactInOncochart", "", "Because of the error the routine is returning -1")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counts rows in which at least one of FName, LName or Relate is non-blank. For example, three
    ''' rows with one entirely blank give 2. A missing column makes it return -1.
    ''' </summary>
    Private Function GetNumberOfRVContacts(ByVal p_dt As DataTable) As Integer

        Try
            Dim intCount As Integer = 0

            For Each tmpDr As DataRow In p_dt.Rows
                If CStrNull(tmpDr.Item("FName"), "") <> "" Or CStrNull(tmpDr.Item("LName"), "") <> "" Or CStrNull(tmpDr.Item("Relate"), "") <> "" Then intCount += 1
            Next

            Return intCount

        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetNumberOfRVContacts", "", "Because of the error, the routine is returning -1 as the number of contacts.")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' A key above 0 updates that existing emergency contact, and any other key adds a new one.
    ''' Either way it saves through RecordChanges and returns the contact's key, or -1 on error.
    ''' </summary>
    Private Function RecordEmergencyContactRow(ByVal p_dr As DataRow, ByVal pPatView As clsPatientView, Optional ByVal intEmergencyContactKey As Int64 = 0, Optional ByVal p_blnPrimary As Boolean = False) As Int64

        Try
            If intEmergencyContactKey > 0 Then
                GarnolioLog(String.Format("Updating emergency contact ( key:{0} ) for the patient with the ONCOchart key {1}.", intEmergencyContactKey, pPatView.PatientID), "", "")
                Dim locRows() As DataRow = Nothing
                ' The lookup is against rows already loaded in the view, so an update key with no
                ' loaded row changes nothing but is still returned.
                locRows = pPatView.EmergencyContacts.DataTable_tblEmergencyContact.Select(String.Format("autkey={0}", intEmergencyContactKey))
                If Not locRows Is Nothing Then
                    If locRows.Length > 0 Then
                        With locRows(0)
                            ' Each field is written only when it differs, so matching data leaves
                            ' the row's values untouched.
                            If CStrNull(.Item("strLastName"), "") <> CStrNull(p_dr.Item("LName"), "") Then .Item("strLastName") = CStrNull(p_dr.Item("LName"), "")
                            If CStrNull(.Item("strFirstName"), "") <> CStrNull(p_dr.Item("FName"), "") Then .Item("strFirstName") = CStrNull(p_dr.Item("FName"), "")
                            ' The incoming relationship is translated first, so the comparison and
                            ' the stored value both use the translated form.
                            Dim strRelationship As String = TranslateRelationshipString_Impac(CStrNull(p_dr.Item("Relate"), ""))
                            If CStrNull(.Item("strRelationship"), "") <> strRelationship Then .Item("strRelationship") = strRelationship
                            If Not CBoolNull(.Item("blnPrimaryContact"), False) = p_blnPrimary Then .Item("blnPrimaryContact") = CByte(p_blnPrimary)
                        End With
                    End If
                End If
            Else
                ' New contacts are added through the view's collection so RecordChanges below
                ' saves them with the rest.
                Dim objContact As clsEmergencyContact = pPatView.EmergencyContacts.AddNew()
                With objContact
                    .LastName = CStrNull(p_dr.Item("LName"), "")
                    .FirstName = CStrNull(p_dr.Item("FName"), "")
                    .Relationship = TranslateRelationshipString_Impac(CStrNull(p_dr.Item("Relate"), ""))
                    .PrimaryContact = p_blnPrimary
                End With
            End If

            pPatView.EmergencyContacts.RecordChanges()
            ' The contact's key is returned: the given one on update, the added row's once saved.
            If intEmergencyContactKey <= 0 Then
                With pPatView.EmergencyContacts.DataTable_tblEmergencyContact
                    ' For a new contact the key is read from the last row of the table after
                    ' saving, so this relies on the saved row being last.
                    intEmergencyContactKey = CLngNull(.Rows(.Rows.Count - 1).Item("autkey"), 0)
                End With
            End If
            Return intEmergencyContactKey

        Catch ex As Exception
            LogError(ex, "modPatientPull", "RecordEmergencyContactRow", "", "Because of the error the routine is returning -1")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates the address whose autkey is given, or adds a new one when the key is 0 or less,
    ''' mapping Addr1, Addr2, City, State and Country from the source row.
    ''' </summary>
    Private Function RecordEmergencyContactAddress(ByVal p_dr As DataRow, ByVal pEmergencyContactAutkey As Int64, ByVal pAddressAutkey As Int64, ByVal pPatView As clsPatientView, Optional ByVal p_isPrimary As Boolean = False) As Int64

        Try
            Dim lngReturn As Int64 = 0

            If pAddressAutkey > 0 Then
                ' Only fields whose values differ are overwritten, and the primary flag is
                ' compared as a Boolean.
                Dim locRows() As DataRow = pPatView.Address.Address.Select(String.Format("autkey={0}", pAddressAutkey))
                If Not locRows Is Nothing Then
                    If locRows.Length > 0 Then
                        With locRows(0)
                            If CStrNull(.Item("strAddr1"), "") <> CStrNull(p_dr.Item("Addr1"), "") Then .Item("strAddr1") = CStrNull(p_dr.Item("Addr1"), "")
                            If CStrNull(.Item("strAddr2"), "") <> CStrNull(p_dr.Item("Addr2"), "") Then .Item("strAddr2") = CStrNull(p_dr.Item("Addr2"), "")
                            If CStrNull(.Item("strCity"), "") <> CStrNull(p_dr.Item("City"), "") Then .Item("strCity") = CStrNull(p_dr.Item("City"), "")
                            If CStrNull(.Item("strState"), "") <> CStrNull(p_dr.Item("State"), "") Then .Item("strState") = CStrNull(p_dr.Item("State"), "")
                            If CStrNull(.Item("strCountry"), "") <> CStrNull(p_dr.Item("Country"), "") Then .Item("strCountry") = CStrNull(p_dr.Item("Country"), "")
                            If Not CBoolNull(.Item("blnPrimaryAddress"), False) = p_isPrimary Then .Item("blnPrimaryAddress") = CByte(p_isPrimary)
                        End With
                    End If
                End If
                ' In the update branch the return of RecordChanges is not needed because the key
                ' is already known.
                pPatView.Address.RecordChanges()
            Else
                Dim drvAddress As DataRowView = pPatView.Address.AddNew()
                Dim dtChanges As DataTable
                With drvAddress
                    .Item("strAddr1") = CStrNull(p_dr.Item("Addr1"), "")
                    .Item("strAddr2") = CStrNull(p_dr.Item("Addr2"), "")
                    .Item("strCity") = CStrNull(p_dr.Item("City"), "")
                    .Item("strState") = CStrNull(p_dr.Item("State"), "")
                    .Item("strCountry") = CStrNull(p_dr.Item("Country"), "")
                    .Item("blnPrimaryAddress") = p_isPrimary
                End With
                ' The new address key is taken from the first row of the table returned by
                ' RecordChanges.
                dtChanges = pPatView.Address.RecordChanges()
                If Not dtChanges Is Nothing Then
                    If dtChanges.Rows.Count > 0 Then pAddressAutkey = CLngNull(dtChanges.Rows(0).Item("autkey"), 0)
                End If
            End If

            ' Any key of 0 or less becomes -1. For example, a new address whose save returns no
            ' rows gives -1, and an update returns the key that was passed in.
            lngReturn = CLngNull(IIf(pAddressAutkey <= 0, -1, pAddressAutkey), 0)

            Return lngReturn

        Catch ex As Exception
            LogError(ex, "modPatientPull", "RecordEmergencyContactAddress", "", "Because of the error the routine is returning -1")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Only an existing contact row can change: when p_ContAutkey is above 0, p_Value goes into the
    ''' phone column for PRN, WPN or ORN or into the email column for NET.
    ''' </summary>
    Private Sub WriteTableContact(ByVal pPatView As clsPatientView, ByVal pContactType As Integer, ByVal pEmgContAutkey As Int64, ByVal p_UseCode As String, ByVal p_Value As String, Optional ByVal p_PhoneExt As String = "", Optional ByVal p_ContAutkey As Int64 = 0)

        Try
            Dim strDataField As String = ""
            Dim strContactCode As String = ""

            ' Phone codes select strPhoneNumber and NET selects strEmail; for any other code the
            ' column name stays empty and the write below fails into the Catch.
            If p_UseCode = "PRN" Or p_UseCode = "WPN" Or p_UseCode = "ORN" Then
                strDataField = "strPhoneNumber"
                If p_UseCode = "ORN" Then
                    strContactCode = "CP"
                Else
                    strContactCode = "PH"
                End If
            ElseIf p_UseCode = "NET" Then
                strDataField = "strEmail"
                strContactCode = "Internet"
            End If

            If p_ContAutkey > 0 Then
                Dim locRows() As DataRow = pPatView.Contacts.DataTable_tblContact.Select(String.Format("autkey={0}", p_ContAutkey))
                If Not locRows Is Nothing Then
                    If locRows.Length > 0 Then locRows(0).Item(strDataField) = p_Value
                End If
            End If

        Catch ex As Exception
            LogError(ex, "modPatientPull", "WriteTableContact", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Normalizes an SSN to the 11-character dashed form that ValidatePatPullCredentials expects. A
    ''' value that cannot be formatted is either replaced by a generated SSN or returned unchanged,
    ''' depending on Settings.FillBlankSSN.
    ''' </summary>
    Private Function FormatSSN(ByVal pSSN As String) As String

        Dim strFormatted As String = ""
        Dim strPart1 As String = ""
        Dim strPart2 As String = ""
        Dim strPart3 As String = ""
        Dim blnValid As Boolean = True

        Try
            If Not pSSN.Contains("-") Then
                If pSSN.Length = 9 Then
                    ' A 9-character value is accepted if it is numeric or starts with "NS"; for
                    ' example "123456789" splits 3-2-4 into "123-45-6789".
                    If IsNumeric(pSSN) OrElse pSSN.Substring(0, 2) = "NS" Then
                        strPart1 = pSSN.Substring(0, 3)
                        strPart2 = pSSN.Substring(3, 2)
                        strPart3 = pSSN.Substring(5, 4)
                        strFormatted = String.Format("{0}-{1}-{2}", strPart1, strPart2, strPart3)
                    Else
                        blnValid = False
                        GarnolioLog("There are invalid characters in the patient's SSN and the SSN cannot be formatted correctly.", "", "")
                    End If
                Else
                    blnValid = False
                    GarnolioLog("The unformatted SSN is not of the proper length and cannot be formatted correctly.", "", "")
                End If
            Else
                ' Dashes are stripped and the result is formatted again by a recursive call, so
                ' "12-345-6789" also comes back as "123-45-6789".
                strFormatted = pSSN.Replace("-", "")
                If IsNumeric(strFormatted) OrElse pSSN.Substring(0, 2) = "NS" Then
                    ' The inner call handles its own invalid cases, including FillBlankSSN, so the
                    ' outer call keeps blnValid True and returns whatever the inner call produced.
                    strFormatted = FormatSSN(strFormatted)
                Else
                    blnValid = False
                    GarnolioLog("There are invalid characters in the patient's SSN and the SSN cannot be formatted correctly.", "", "")
                End If
            End If

            If Not blnValid Then
                ' When FillBlankSSN is on, an invalid SSN is swapped for
                ' clsPatientView.CalculateNextSSN(True) instead of being rejected later.
                If Settings.FillBlankSSN Then
                    GarnolioLog("Invalid SSN found, FillBlankSSN setting is creating new SSN", "", "")
                    strFormatted = clsPatientView.CalculateNextSSN(True)
                Else
                    ' Otherwise the input is returned as it came, and ValidatePatPullCredentials
                    ' will usually reject it on length.
                    Return pSSN
                End If
            End If

        Catch ex As Exception
            LogError(ex, "modPatientPull", "FormatSSN", "", "")
            Return pSSN
        End Try

        Return strFormatted
    End Function

    ''' <summary>
    ''' Checks the row's own table schema for a column with exactly this name before the caller
    ''' reads it; any error, such as a Nothing row, gives False.
    ''' </summary>
    Public Function FindColumn(ByVal pColumnName As String, ByVal pdr As DataRow) As Boolean

        Dim dc As DataColumn

        Try

            'this .. theoretically should loop through the columns 
            'in the IS data table until the column name is found
            'the return value is then passed back using a boolean value
            For Each dc In pdr.Table.Columns
                ' The name comparison uses the plain = operator on ColumnName.
                If dc.ColumnName = pColumnName Then
                    Return True
                End If
            Next
            Return False

        Catch ex As Exception
            GarnolioLog("There was an error finding the column name. The routine will return false", "", "")
            LogError(ex, "modPatientPull", "FindColumn(String,Datarow)", "", "")
            Return False
        End Try

    End Function

    Public Function FindColumn(ByVal pTableName As String, ByVal pColumnName As String, ByVal peDatabase As clsDataAccess.enumDatabaseRef) As Boolean

        'the purpose of this function is to dynamically retrieve a column from the 
        'extract view based of the value in column name
        Try

            'the col name is passed into the string
            Dim strSQL As String = ""

            ' --Use this one to check both IS and RV at the same time
            Dim lstBoth As New List(Of String)
            With lstBoth
                ' The query looks for the column on any object in sys.objects with the given name,
                ' so a view matches as well as a table.
                .Add("IF EXISTS(SELECT * FROM sys.columns c ")
                .Add("          WHERE object_id IN (SELECT object_id FROM sys.objects ")
                .Add("                              WHERE sys.objects.name='{0}') AND c.name='{1}')")
                ' The query returns a single colExists value of 1 or 0, which the callers below
                ' read as a Boolean.
                .Add("BEGIN SELECT 1 AS colExists END ")
                .Add("ELSE BEGIN SELECT 0 AS colExists END ")
            End With

            ' The lines are joined with CRLF, then the table and column names are inserted with
            ' their single quotes doubled.
            strSQL = String.Format(Join(lstBoth.ToArray(), vbCrLf), Replace(pTableName, "'", "''"), Replace(pColumnName, "'", "''"))
            ShowSQL(strSQL)

            ' The RV database is read through GetFieldValue_RV with the module's Settings, and
            ' every other database through the generic GetFieldValue.
            If clsDataAccess.IsRVDatatabase(peDatabase) Then
                Return CBoolNull(GetFieldValue_RV("colExists", strSQL, Settings, False), False)
            Else
                Return GetFieldValue(Of Boolean)("colExists", peDatabase, strSQL)
            End If

        Catch ex As Exception
            ' A failed query is logged and treated as the column not existing.
            GarnolioLog("There was an error finding the column name. The routine will return false", "", "")
            LogError(ex, "modPatientPull", "FindColumn(String,String)", "", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A public entry point that runs ProcessPatientFromVarisFamily on one row. True means only
    ''' that no exception escaped, not that the patient was processed.
    ''' </summary>
    Public Function ProcessPatient_PublicAccessTest(ByVal pdr As DataRow) As Boolean
        Try
            ProcessPatientFromVarisFamily(pdr)
            Return True
        Catch ex As Exception
            LogError(ex, "modPatientPull", "ProcessPatient_PublicAccessTest", "", "")
            Return False
        End Try
    End Function
#End Region

End Module
