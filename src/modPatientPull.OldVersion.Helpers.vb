' Helpers for the patient pull: they check a pulled patient's SSN and primary ID against the
' ONCOchart patient table, write ADT rows to the interface log, and read INI settings into
' module-level state (the center map and the ID column names). They also move emergency contact,
' address and contact values from pulled rows into a clsPatientView's in-memory tables. Most
' helpers log their own errors and return a sentinel (False, an empty string, 0 or -1) instead of
' throwing, so callers must check those values. ValidatePatientID and BuildCenterMap are the
' exceptions: they rethrow. BuildCenterMap and SetInitialProperties must run before any code that
' reads CenterMap or the *IDCol fields.
Imports onco.data.clsSharedMethod
Imports GARNOLIO.GarnoLio

Imports onco.data

Imports onco.business
Imports onco.data.components
Imports onco.presentation

Partial Module modPatientPull

    ''' <summary>
    ''' Checks the passed in ID against all other patients in the database.
    ''' </summary>
    Private Function ValidatePatientID(ByVal p_strSSN As String, ByVal p_strID As String) As Boolean
        Try
            ' An empty ID is refused before any SQL is built. A query on an empty ID would match
            ' every patient whose ID column is empty.
            If p_strID = "" Then
                GarnolioLog("There is no value provided for the patient id. The routine cannot continue.", "", "")
                Return False

            End If

            ' The query looks for a different patient (SSN not equal to this one) that already
            ' holds the same ID in the configured ID column. Single quotes are doubled in both
            ' values so they stay inside their SQL literals. A Nothing SSN becomes an empty
            ' string.
            Dim str_SQL As String = String.Format("SELECT * FROM tblPatient WHERE {0}='{1}' AND strSSN <> '{2}'", Settings.OncochartIDField, p_strID.Replace("'", "''"), CStrNull(p_strSSN, "").Replace("'", "''"))
            ' ValidatePatPullCredentials treats a False result here as the ID being held by
            ' another patient.
            Return (onco.data.clsDataAccess.GetEOF(clsDataAccess.enumDatabaseRef.OncoData, str_SQL))
        Catch ex As Exception
            LogError(ex, "modPatientPull", "ValidatePatientID", "", "")

            ' The exception is rethrown after logging. ValidatePatPullCredentials catches it and
            ' reports the patient as invalid.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Some centers want to maintain a record in their interface table of when a 
    ''' patient is added or modified in the Therapy site.
    ''' </summary>
    Private Sub UpdateInterfaceLog(ByVal pPat As clsPatient, ByVal pProcessType As ePullType)
        Try
            ' The center's billing mode decides how many log rows each event writes.
            Dim enmBillingMode As clsCenter.eBillingMode = GarnoLio.MyGlobals.Center.BillingMode
            Dim lst_SQL As New List(Of String)

            If enmBillingMode <> clsCenter.eBillingMode.None Then
                'The log will write the ADT message once, when adding, and once when updating
                If pProcessType = ePullType.Add Then
                    ' The add event is written as ADT A04, with billing ID 0 and billing company
                    ' 1, keyed by the center abbreviation and the patient's SSN.
                    Dim str_SQL As String = String.Format("INSERT INTO tblInterfacelog (strCenterAbbr,lngBillingID,strSSN,strType,strEvent,lngBillingCo) VALUES ('{0}',0,'{1}','ADT','A04',1)", CStrNull(MyGlobals.CenterAbbr, "").Replace("'", "''"), CStrNull(pPat.PatientView.SSN, "").Replace("'", "''"))
                    lst_SQL.Add(str_SQL)

                Else
                    ' Any process type other than Add is logged as an update, ADT event A08.
                    Dim str_SQL As String = String.Format("INSERT INTO tblInterfacelog (strCenterAbbr,lngBillingID,strSSN,strType,strEvent,lngBillingCo) VALUES ('{0}',0,'{1}','ADT','A08',1)", CStrNull(MyGlobals.CenterAbbr, "").Replace("'", "''"), CStrNull(pPat.PatientView.SSN, "").Replace("'", "''"))
                    lst_SQL.Add(str_SQL)

                End If
            Else
                'The log will write the ADT message twice, when adding and when updating
                If pProcessType = ePullType.Add Then
                    ' With billing mode None, the same A04 row is queued twice.
                    For i As Int32 = 1 To 2
                        Dim str_SQL As String = String.Format("INSERT INTO tblInterfacelog (strCenterAbbr,lngBillingID,strSSN,strType,strEvent,lngBillingCo) VALUES ('{0}',0,'{1}','ADT','A04',1)", CStrNull(MyGlobals.CenterAbbr, "").Replace("'", "''"), CStrNull(pPat.PatientView.SSN, "").Replace("'", "''"))
                        lst_SQL.Add(str_SQL)

                    Next

                Else
                    ' With billing mode None, the same A08 row is queued twice.
                    For i As Int32 = 1 To 2
                        Dim str_SQL As String = String.Format("INSERT INTO tblInterfacelog (strCenterAbbr,lngBillingID,strSSN,strType,strEvent,lngBillingCo) VALUES ('{0}',0,'{1}','ADT','A08',1)", CStrNull(MyGlobals.CenterAbbr, "").Replace("'", "''"), CStrNull(pPat.PatientView.SSN, "").Replace("'", "''"))
                        lst_SQL.Add(str_SQL)

                    Next
                End If
            End If

            ' All queued inserts go to the database in a single SQLExecCmd call.
            If lst_SQL.Count > 0 Then clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.OncoData, lst_SQL, clsDataAccess.SQLExecutionType.ExecuteNonQuery, -1)
        Catch ex As Exception
            ' The error is logged and not rethrown, so a failed log write does not stop the
            ' patient pull.
            LogError(ex, "modPatientPull", "UpdateInterfaceLog", "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Tests whether there is a patient in oncochart with this Primary ID and SSN combination.
    ''' If not, the patient is to be filtered from processing. They will not be appear on the 
    ''' list of existing patients on the Patient Pull dialog.
    ''' </summary>
    Private Function ValidatePatPullCredentials(ByVal pSSN As String, ByVal pPrimaryID As String) As Boolean
        Try
            ' Checks are ordered from cheapest to costliest: a missing SSN, then its length, then
            ' the database lookup.
            If CStrNull(pSSN, "") = "" Then
                GarnolioLog("No SSN was provided.", "", "")
                Return False
            End If
            'the primary ssn is not formatted correctly
            If pSSN.Length <> 11 Then
                Dim str_error As String = ""
                If pSSN.Length < 11 Then
                    str_error = String.Format("The SSN has too few characters: {0}", pSSN.Length)
                ElseIf pSSN.Length > 11 Then
                    str_error = String.Format("The SSN has too many characters: {0}", pSSN.Length)
                End If
                GarnolioLog(String.Format("The SSN is not in the correct format for patient [Primary ID {0}]. {1}", pPrimaryID, str_error), "", "")
                Return False
            End If

            'the patient already exists in oncochart
            If Not ValidatePatientID(pSSN, pPrimaryID) Then
                GarnolioLog(String.Format("This patient's primary id [{0}] is already in use by another patient in ONCOCHART.", pPrimaryID), "", "")
                Return False
            End If

            'validation has passed
            Return True
        Catch ex As Exception
            LogError(ex, "modPatientPull", "ValidatePatPullCredentials", "", "")
            ' Any error, including one rethrown by ValidatePatientID, filters the patient out
            ' rather than stopping the caller.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the multiple RVID center map and puts together a new one based
    ''' on the settings in the INI file.
    ''' </summary>
    Private Sub BuildCenterMap()

        Try
            Dim l_lstMap As New List(Of KeyValuePair(Of Int64, String))
            ' CenterIDMap and CenterCount are stored even when the method exits early. CenterCount
            ' defaults to 1 when the INI has no entry.
            CenterIDMap = clsSharedMethod.CStrNull(GarnoLioReadINI_RV("CenterRVIDMap", "", 0), "")
            CenterCount = clsSharedMethod.CLngNull(GarnoLioReadINI_RV("CenterCount", "1", 0), 0)

            'if there are multiple ids in this system, there should be a map
            If CenterCount <= 1 Then Exit Sub

            'format is CenterID:RVID|CenterID:RVID......
            Dim i_centerArray() As String = CenterIDMap.Split("|"c)
            ' Each pipe-separated entry is split on its colon. For example, "1:A|2:B" yields the
            ' pairs (1,"A") and (2,"B"). An entry with no colon makes i_tempArray(1) throw, and
            ' the exception reaches the caller through the Throw below.
            For i As Integer = 0 To i_centerArray.Length - 1
                Dim i_tempArray() As String = i_centerArray(i).Split(":"c)
                ' A center ID that is not numeric becomes 0, not an error.
                Dim l_CenterID As Long = clsSharedMethod.CLngNull(i_tempArray(0), 0)
                Dim l_strRVID As String = clsSharedMethod.CStrNull(i_tempArray(1), "")

                l_lstMap.Add(New KeyValuePair(Of Int64, String)(l_CenterID, l_strRVID))
            Next

            'set the centermap
            CenterMap = l_lstMap

        Catch ex As Exception
            'error log thrown from within called methods
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' The ID getter for this  center
    ''' </summary>
    Private Sub SetInitialProperties()

        Try
            'these are being set outside of the patient processing loop because they will not change for the length of each iteration.
            'putting the reads outside of the loop will reduce the OS level file access
            PrimaryIDCol = CStrNull(GarnoLioReadINI_RV("PrimaryID", "", Settings.RVID), "")
            SecondaryIDCol = CStrNull(GarnoLioReadINI_RV("SecondaryID", "", Settings.RVID), "")
            AccountNumberIDCol = CStrNull(GarnoLioReadINI_RV("AcctNum", "", Settings.RVID), "")


        Catch ex As Exception
            LogError(ex, "modPatientPull", "SetInitialProperties", "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Removes backslashes, parentheses and hyphens but keeps spaces and dots. For example, "(555)
    ''' 123-4567" becomes "555 1234567". A Nothing input throws inside the Try, so the original
    ''' Nothing is returned.
    ''' </summary>
    Private Function ClearPhoneFormat(ByVal pOriginalNumber As String) As String
        Try
            Dim newnumber As String = ""
            newnumber = pOriginalNumber.Replace("\", "").Replace("(", "").Replace(")", "").Replace("-", "")

            Return newnumber
        Catch ex As Exception
            LogError(ex, "modPatientPull", "ClearPhoneFormat", "", "Because of the error the routine is the original number with the formatting in place.")
            Return pOriginalNumber
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored value of the patient's contact of the given type
    ''' (phone number or e-mail) from tblContact.
    ''' </summary>
    ''' <param name="pIntReferenceType"></param>
    ''' <param name="pContactType"></param>
    ''' <param name="pPatView"></param>
    Private Function GetContactValue(ByVal pIntReferenceType As Int64, _
                                     ByVal pContactType As String, _
                                     ByVal pPatView As clsPatientView) As String

        Try
            Dim str_Value As String = ""
            Dim str_col As String = ""
            ' The contact code decides which column holds the value. Phone codes read
            ' strPhoneNumber and NET reads strEmail. Any other code is logged and returns an empty
            ' string before any table is searched.
            Select Case pContactType
                Case "PRN", "WPN", "ORN"
                    str_col = "strPhoneNumber"

                Case "NET"
                    str_col = "strEmail"
                Case Else
                    GarnolioLog(String.Format("The code {0} could not be identified as a contact type.", pContactType), "", "")
                    Return ""
            End Select

            ' Searches the patient view's in-memory contact table, not the database. It matches
            ' contact type 3, the given reference ID and the use code. Only the four codes
            ' accepted above can reach this filter string.
            Dim pRows() As DataRow = pPatView.Contacts.DataTable_tblContact.Select(String.Format("intContactType=3 AND intReferenceID={0} AND strUserCode = '{1}'", pIntReferenceType, pContactType))
            'found contact in the tblContact for this patient
            If Not pRows Is Nothing Then
                'there is a row on the first row of this table
                If pRows.Length > 0 Then
                    ' When several rows match, only the first is used. A null value becomes an
                    ' empty string.
                    str_Value = CStrNull(pRows(0).Item(str_col), "")
                End If
            End If

            pRows = Nothing

            Return str_Value
        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetContactValue", "", "Because of the error the routine is returning a empty string")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Pull the existing contact key
    ''' </summary>
    ''' <param name="pIntReferenceType"></param>
    ''' <param name="pContactType"></param>
    ''' <param name="pPatView"></param>
    Private Function GetContactKey(ByVal pIntReferenceType As Int64, _
                                     ByVal pContactType As String, _
                                     ByVal pPatView As clsPatientView) As Int64
        Try
            Dim intKey As Int64 = 0

            ' Only validates the code, using the same four codes as GetContactValue. The column
            ' read below is the same for all of them.
            Select Case pContactType
                Case "PRN", "WPN", "ORN"

                Case "NET"
                Case Else
                    GarnolioLog(String.Format("The code {0} could not be identified as a contact type.", pContactType), "", "")
                    Return 0
            End Select

            Dim pRows() As DataRow = pPatView.Contacts.DataTable_tblContact.Select(String.Format("intContactType=3 AND intReferenceID={0} AND strUserCode = '{1}'", pIntReferenceType, pContactType))
            'found contact in the tblContact for this patient
            If Not pRows Is Nothing Then
                'there is a row on the first row of this table
                If pRows.Length > 0 Then
                    ' Returns 0 when no matching contact exists, 0 for a missing key value, and -1
                    ' on error. A caller can therefore tell "not found" from "failed".
                    intKey = clsSharedMethod.CLngNull(pRows(0).Item("lngContactID"), 0)
                End If
            End If
            pRows = Nothing
            Return intKey
        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetContactKey", "", "Because of the error the routine is returning -1")
            Return -1
        End Try
    End Function
    Private Function IsEmergenctContactAddressInOncochart(ByVal intEmergencyContactKey As Int64, ByVal p_PatView As clsPatientView) As Int64
        Try
            Dim intAddressKey As Int64 = 0

            Return intAddressKey
        Catch ex As Exception
            LogError(ex, "modPatientPull", "IsEmergencyContactAddressInOncochart", "", "Because of the error the routine is returning -1")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Finds an existing emergency contact by exact last name, first name and relationship in the
    ''' patient view's table. It returns its autkey, 0 when none matches and -1 on error.
    ''' </summary>
    Private Function IsEmergencyContactInOncochart(ByVal p_LName As String, ByVal p_FName As String, ByVal p_Relationship As String, ByVal pPatView As clsPatientView) As Int64
        Try
            Dim intEmergencyContactKey As Int64 = 0
            ' Each value has its quotes doubled and Nothing mapped to an empty string, so names
            ' with apostrophes still match.
            Dim pDr() As DataRow = pPatView.EmergencyContacts.DataTable_tblEmergencyContact.Select(String.Format("strLastName='{0}' AND strFirstName='{1}' AND strRelationship='{2}'", CStrNull(p_LName, "").Replace("'", "''"), CStrNull(p_FName, "").Replace("'", "''"), CStrNull(p_Relationship, "").Replace("'", "''")))
            If pDr Is Nothing Then
                Return 0
            Else
                If pDr.Length > 0 Then
                    ' If several contacts share the same name and relationship, the first row's
                    ' key is returned.
                    intEmergencyContactKey = CLngNull(pDr(0).Item("autkey"), 0)
                End If
            End If
            Return intEmergencyContactKey
        Catch ex As Exception
            LogError(ex, "modPatientPull", "IsEmergencyContactInOncochart", "", "Because of the error the routine is returning -1")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' RV returns at least three columns in the same record
    ''' </summary>
    ''' <param name="p_dt"></param>
    Private Function GetNumberOfRVContacts(ByVal p_dt As DataTable) As Integer
        Try
            Dim intCount As Integer = 0
            ' A row counts as a contact if any one of FName, LName or Relate is non-empty. For
            ' example, a row with only Relate set counts, and a fully blank row does not. A table
            ' missing any of these columns throws, giving -1.
            For Each dr As DataRow In p_dt.Rows
                If CStrNull(dr.Item("FName"), "") <> "" Or CStrNull(dr.Item("LName"), "") <> "" Or CStrNull(dr.Item("Relate"), "") <> "" Then
                    intCount += 1
                End If

            Next
            Return intCount
        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetNumberOfRVContacts", "", "Because of the error, the routine is returning -1 as the number of contacts.")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Updates the emergency contact with the given key, or adds a new one when the key is 0 or
    ''' less, from a pulled row's LName, FName and Relate columns. It returns the contact's key, or
    ''' -1 on error.
    ''' </summary>
    Private Function RecordEmergencyContactRow(ByVal p_dr As DataRow, ByVal pPatView As clsPatientView, Optional ByVal intEmergencyContactKey As Int64 = 0, Optional ByVal p_blnPrimary As Boolean = False) As Int64
        Try

            Dim pDrPatient() As DataRow
            If intEmergencyContactKey > 0 Then
                GarnolioLog(String.Format("Updating emergency contact ( key:{0} ) for the patient with the ONCOchart key {1}.", intEmergencyContactKey, pPatView.PatientID), "", "")
                pDrPatient = Nothing
                ' On update, each field is written only when it differs, so unchanged rows are not
                ' marked as modified. A key not found in the table leaves nothing changed, and the
                ' given key is still returned.
                pDrPatient = pPatView.EmergencyContacts.DataTable_tblEmergencyContact.Select(String.Format("autkey={0}", intEmergencyContactKey))
                If Not pDrPatient Is Nothing Then
                    If pDrPatient.Length > 0 Then
                        With pDrPatient(0)
                            If CStrNull(.Item("strLastName"), "") <> CStrNull(p_dr.Item("LName"), "") Then .Item("strLastName") = CStrNull(p_dr.Item("LName"), "")
                            If CStrNull(.Item("strFirstName"), "") <> CStrNull(p_dr.Item("FName"), "") Then .Item("strFirstName") = CStrNull(p_dr.Item("FName"), "")
                            ' The pulled relationship code is translated before it is compared, so
                            ' the stored translated value is compared like with like.
                            If CStrNull(.Item("strRelationship"), "") <> TranslateMosaiqContactRelationship(CStrNull(p_dr.Item("Relate"), "")) Then .Item("strRelationship") = TranslateMosaiqContactRelationship(CStrNull(p_dr.Item("Relate"), ""))
                            ' Booleans are compared through CBoolNull but stored as a byte.
                            If CBoolNull(.Item("blnPrimaryContact"), False) <> p_blnPrimary Then .Item("blnPrimaryContact") = CByte(p_blnPrimary)
                        End With
                    End If
                End If
            Else
                Dim pEc As clsEmergencyContact = pPatView.EmergencyContacts.AddNew
                With pEc
                    .LastName = CStrNull(p_dr.Item("LName"), "")
                    .FirstName = CStrNull(p_dr.Item("FName"), "")
                    .Relationship = TranslateMosaiqContactRelationship(CStrNull(p_dr.Item("Relate"), ""))
                    .PrimaryContact = p_blnPrimary

                End With
            End If

            ' Changes are saved for both paths before the new key is read, because the added row
            ' needs its autkey from the save.
            pPatView.EmergencyContacts.RecordChanges()
            ' The contact's key is returned: the given one on update, the added row's once saved.
            If intEmergencyContactKey <= 0 Then
                With pPatView.EmergencyContacts.DataTable_tblEmergencyContact
                    ' The key of a new contact is taken from the table's last row after saving.
                    ' This relies on the added contact being that row.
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
    ''' Updates the address with the given autkey, or adds one when it is 0 or less, from a pulled
    ''' row's Addr1, Addr2, City, State and Country. It returns the address key, or -1 when no key
    ''' results or an error occurs.
    ''' </summary>
    Private Function RecordEmergencyContactAddress(ByVal p_dr As DataRow, ByVal pEmergencyContactAutkey As Int64, ByVal pAddressAutkey As Int64, ByVal pPatView As clsPatientView, Optional p_isPrimary As Boolean = False) As Int64
        Try
            Dim intKey As Int64 = 0
            If pAddressAutkey > 0 Then
                ' The update path changes only fields that differ. A key not found in the Address
                ' table still returns that key.
                Dim pDra() As DataRow = pPatView.Address.Address.Select(String.Format("autkey={0}", pAddressAutkey))
                If Not pDra Is Nothing Then
                    If pDra.Length > 0 Then
                        With pDra(0)
                            If CStrNull(.Item("strAddr1"), "") <> CStrNull(p_dr.Item("Addr1"), "") Then .Item("strAddr1") = CStrNull(p_dr.Item("Addr1"), "")
                            If CStrNull(.Item("strAddr2"), "") <> CStrNull(p_dr.Item("Addr2"), "") Then .Item("strAddr2") = CStrNull(p_dr.Item("Addr2"), "")
                            If CStrNull(.Item("strCity"), "") <> CStrNull(p_dr.Item("City"), "") Then .Item("strCity") = CStrNull(p_dr.Item("City"), "")
                            If CStrNull(.Item("strState"), "") <> CStrNull(p_dr.Item("State"), "") Then .Item("strState") = CStrNull(p_dr.Item("State"), "")
                            If CStrNull(.Item("strCountry"), "") <> CStrNull(p_dr.Item("Country"), "") Then .Item("strCountry") = CStrNull(p_dr.Item("Country"), "")
                            If CBoolNull(.Item("blnPrimaryAddress"), False) <> p_isPrimary Then .Item("blnPrimaryAddress") = CByte(p_isPrimary)

                        End With
                    End If
                End If
                pPatView.Address.RecordChanges()
            Else
                Dim pDr As DataRowView = pPatView.Address.AddNew
                With pDr
                    .Item("strAddr1") = CStrNull(p_dr.Item("Addr1"), "")
                    .Item("strAddr2") = CStrNull(p_dr.Item("Addr2"), "")
                    .Item("strCity") = CStrNull(p_dr.Item("City"), "")
                    .Item("strState") = CStrNull(p_dr.Item("State"), "")
                    .Item("strCountry") = CStrNull(p_dr.Item("Country"), "")
                    .Item("blnPrimaryAddress") = p_isPrimary
                End With
                ' For a new address, the key is read from the first row of the table returned by
                ' RecordChanges. If nothing is returned, pAddressAutkey stays 0 or below.
                Dim pDt As DataTable = pPatView.Address.RecordChanges
                If Not pDt Is Nothing Then
                    If pDt.Rows.Count > 0 Then pAddressAutkey = CLngNull(pDt.Rows(0).Item("autkey"), 0)

                End If

            End If

            ' A key of 0 or below is turned into -1, so 0 and -1 both come out as -1. For example,
            ' an add whose save returns no rows gives -1.
            intKey = CLngNull(IIf(pAddressAutkey <= 0, -1, pAddressAutkey), 0)

            Return intKey
        Catch ex As Exception
            LogError(ex, "modPatientPull", "RecordEmergencyContactAddress", "", "Because of the error the routine is returning -1")
            Return -1
        End Try
    End Function
    Private Sub WriteTableContact(ByVal pPatView As clsPatientView, ByVal pContactType As Integer, ByVal pEmgContAutkey As Int64, ByVal p_UseCode As String, ByVal p_Value As String, Optional ByVal p_PhoneExt As String = "", Optional ByVal p_ContAutkey As Int64 = 0)
        Try
            Dim strColName As String = ""
            Dim strTypeCode As String = ""
            ' Phone codes map to strPhoneNumber and NET to strEmail. Only when the code is ORN is
            ' the type code CP; PRN and WPN are given PH.
            If p_UseCode = "PRN" Or p_UseCode = "WPN" Or p_UseCode = "ORN" Then
                strColName = "strPhoneNumber"
                If p_UseCode = "ORN" Then
                    strTypeCode = "CP"
                Else
                    strTypeCode = "PH"
                End If
            ElseIf p_UseCode = "NET" Then
                strColName = "strEmail"
                strTypeCode = "Internet"
            End If

            ' Only an existing contact, one with a positive autkey found in the patient view's
            ' contact table, has its value column set.
            If p_ContAutkey > 0 Then
                Dim pDrCont() As DataRow = pPatView.Contacts.DataTable_tblContact.Select(String.Format("autkey={0}", p_ContAutkey))
                If Not pDrCont Is Nothing Then
                    If pDrCont.Length > 0 Then
                        pDrCont(0).Item(strColName) = p_Value

                    End If
                End If
            Else

            End If
        Catch ex As Exception
            LogError(ex, "modPatientPull", "WriteTableContact", "", "")
        End Try
    End Sub

End Module
