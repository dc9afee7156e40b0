Imports ADODB
Imports onco.data
Imports onco.data.clsDataAccess
Imports onco.business
Imports onco.presentation
Imports onco.data.components

Partial Module modPatientPull

#Region "Save Demographics Impac Family"


    ''' <summary>
    ''' Writes one incoming row into the patient, the course, the address, contacts, insurance and
    ''' emergency contacts. Add and update pulls differ in which fields may be overwritten. Returns
    ''' True or throws.
    ''' </summary>
    Private Function SaveDemographics_ImpacFamily(ByVal pPat As clsPatient, ByVal pdr As DataRow, ByVal pProccess As ePullType) As Boolean
        Try

            '*************************************************************************************************************************
            ' Purpose:	Save Imapc's patient data; this was reworked based on Impac's 'Synch Demographics'
            ' Patent Interface (Appendix A tblPatient)
            '
            ' Inputs:	clsPatient, Data Row of incoming data, Process Type (Add or Update)
            ' Outputs:	True if saved sucessfully; errors are passed on to the caller
            '*************************************************************************************************************************
            Dim l_blnPatientHasMultipleInsurances As Boolean = False
            ' 0 means no center resolved. In that case the course's CenterID is left alone.
            Dim l_lngCenterID As Integer = 0
            Dim l_lngInsID As Integer = 0
            Dim l_bln_UpdateAddress As Boolean = False

            '------------------------------------------------------------------------------------
            ' Added the InstID filter to the PatientID to see if this patient already exist with Impac for this InstID
            ' SCR# 17261
            '------------------------------------------------------------------------------------
            If CenterCount > 1 Then
                If Settings.RVSystem = enumDatabaseRef.OBFamily Then
                    l_lngCenterID = 0
                    l_lngInsID = GetInstIDFromPatRVKey(CStrNull(pdr.Item("PatientID")))
                    'Determine the CenterID by checking the Institution ID and match it against the Impac OBFamily lookup table (Settings.Site)
                    l_lngCenterID = GetCenterIDFromInstID(l_lngInsID)
                End If
            End If
            l_blnPatientHasMultipleInsurances = PatientHasInsurance(CLngNull(pdr.Item("PatientID"), 0))
            '2. Save demographics record                                                        
            With pPat.PatientView
                '------------------------------------------------------------------------------------
                ' CSD-963, CSD-875, TNIB-202 Impac BCTR:Demographics do not update in ONCOCHART. With next pull, 
                ' the incomplete record was updated. The removal of all the stuff below is safe. We check
                ' their status before we add the record.
                '------------------------------------------------------------------------------------
                .DOB = CDateNull(pdr.Item("DateOfBirth"))

                ' only set registered date when pulling the information for the first time.
                If pProccess = ePullType.Add Then
                    ' Registered is written only on Add, so later update pulls keep the original
                    ' registration date.
                    .Registered = CDateNull(pdr.Item("CreationDate"))
                End If

                ' make sure no NULLS and trim spaces
                .LastName = CStrNull(pdr.Item("LastName")).Trim
                .FirstName = CStrNull(pdr.Item("FirstName")).Trim

                ' get single character middle initial (if one was passed at all)
                If CStrNull(pdr.Item("MiddleName")).Trim <> "" Then .MiddleName = CStrNull(pdr.Item("MiddleName")).Trim.Substring(0, 1)

                ' translate the provided gender into the ONCOCHART enumeration
                Select Case CStrNull(pdr.Item("Sex")).Trim.ToUpper
                    ' Input is trimmed and upper-cased, so "male" and " Male " also match. Any
                    ' other value, including blank, is logged and stored as Unknown.
                    Case "MALE"
                        .Gender = eGender.Male
                    Case "FEMALE"
                        .Gender = eGender.Female
                    Case "UNKNOWN"
                        .Gender = eGender.Unknown
                    Case Else
                        ' use "unknown" as a default case
                        GarnolioLog("Patient gender is not specified. Patient will be pulled into ONCOCHART as UNKNOWN.")
                        .Gender = eGender.Unknown
                End Select
                '-----------------------------------------------------------------------------------------
                'impac sends a full string and onco stores only one character 
                'we take only the first letter of marital value that is sent by impac and store in onco
                '-----------------------------------------------------------------------------------------
                Select Case CStrNull(pdr.Item("Marital")).Trim.Length

                    Case 1 'single character
                        .MaritalStatus = CStrNull(pdr.Item("Marital")).Trim

                    ' Only the first character is kept, so "Married" is stored as "M".
                    Case Is > 1 'multiple characters
                        .MaritalStatus = CStrNull(pdr.Item("Marital")).Trim.Substring(0, 1)

                    ' Empty or whitespace-only marital values fall through here and leave the
                    ' stored status unchanged.
                    Case Else

                End Select
                '-----------------------------------------------------------------------------------------
                ' Employement determination (mapping Impac's PATEMPLOYMENTSTATUS table to ONCOCHART's
                ' employment structure seems best done in two parts).
                '-----------------------------------------------------------------------------------------
                Dim EmploymentStatus As String = ""
                Dim Disability As String = ""

                ' Part 1: First determine employment status

                Select Case CStrNull(pdr.Item("PatEmploymentStatus")).Trim.ToUpper
                    Case "RETIRED"
                        EmploymentStatus = "Retired"
                    Case "SELF EMPLOYED"
                        EmploymentStatus = "Self-employed"
                    Case "UNEMPLOYED"
                        EmploymentStatus = "Not Employed"
                    Case "CHILD"
                        EmploymentStatus = "Not Employed"
                    Case "INMATE"
                        EmploymentStatus = "Not Employed"
                    Case "DISABLED"
                        EmploymentStatus = "Not Employed"
                    Case "UNKNOWN"
                        EmploymentStatus = "Unknown"
                    Case Else
                        ' An unrecognized or blank status still gets assigned below, so on an
                        ' update it clears any employment status stored earlier.
                        EmploymentStatus = ""                   ' leave blank for now
                End Select

                ' Part 2: If there is a disability, make sure that it gets described. If not, imply "No disability".
                ' Note: Impac's "disabled" field is a bit, not a date.
                If CBoolNull(pdr.Item("Disabled"), False) Then
                    Disability = "Permanent Disability"
                Else
                    ' A null Disabled flag also lands here, because CBoolNull defaults to False.
                    Disability = "No Disability"
                End If

                .EmploymentStatus = EmploymentStatus
                .Disability = Disability


            End With
            '------------------------------------------------------------------------------------
            ' CSD-963, CSD-875, TNIB-202 Impac BCTR:Demographics do not update in ONCOCHART. With next pull, 
            ' the incomplete record was updated. Added an exception to assign the Patient ID and the
            ' Impac Patient ID.
            '------------------------------------------------------------------------------------
            Dim pCourse As clsCourse
            ' Add always creates a new course. Update reuses the current course and creates one
            ' only when none exists. Either new course is flagged Onc.
            If pProccess = ePullType.Add Then
                pCourse = pPat.CreateNewCourse()
                pCourse.Specialty = clsSpecialty.eSpecialtyFlag.Onc
            Else
                pCourse = pPat.CurrentCourse
                If pCourse Is Nothing Then
                    pCourse = pPat.CourseManager.AddNew
                    pCourse.Specialty = clsSpecialty.eSpecialtyFlag.Onc
                End If

            End If
            ' 0 means no physician was found or importing is turned off.
            Dim l_RefPhys As Integer = 0
            Dim l_Attending As Integer = 0
            With pCourse
                '------------------------------------------------------------------------------------
                ' Get the referring provider 
                ' Comparing the names may cause discrepancies (when last name matches, but first name doesn't  
                ' or if there are two physcians with the same first and last name.)
                ' Removing FName And LName from pdr.item for Referring Physician
                '------------------------------------------------------------------------------------
                If Settings.ImportRefPhys Then
                    If Settings.ImportRefPhysWithMnemonic Then
                        l_RefPhys = GetReferringPhyisicianIDFromMnemonic(CStrNull(pdr.Item("RefIDNum")))
                    Else
                        l_RefPhys = GetRefPhysOCID(CIntNull(pdr.Item("RefIDNum")))
                    End If
                End If

                If Settings.ImportAttending Then
                    Dim l_Physician As String = CStrNull(pdr.Item("PhysID")) ' use physcian ID
                    GarnolioLog("Importing Attending with the " & Settings.RV & " PhysID = " & l_Physician)
                    l_Attending = GetUserIDWithMnemonic(l_Physician)
                    GarnolioLog("Found the ONCOCHART ID for the attending physician: " & l_Attending)
                End If

                If pProccess = ePullType.Add Then
                    .StartDate = CDateNull(pdr.Item("CreationDate"))
                    ' A missing creation date falls back to the server date so the course always
                    ' has a start date.
                    If Not .StartDate > NULLDATE Then .StartDate = SysDate(eSysDateType.Server)

                    ' add Referring Physician to Core Flow only if exits, and if we do pull referring phys info
                    .RefPhysicianID = l_RefPhys
                    .PhysicianID = l_Attending
                    ' CenterID is set only when a center was resolved. It stays 0 unless there is
                    ' more than one center and the RV system is OBFamily.
                    If l_lngCenterID > 0 Then .CenterID = l_lngCenterID
                Else
                    'Removed the Demographic pull values overiding Core Flow
                    'enhancement -TFS 1950
                    If l_RefPhys = 0 And Settings.ImportRefPhys = True Then
                        ' On update a referring physician of 0 leaves the course's current value
                        ' in place. The course is only overwritten when a match was found or
                        ' importing is off. With importing off, l_RefPhys stays 0 and is never
                        ' assigned.
                        GarnolioLog("NO requesting physician was added. Either there was none assigned or " & vbCrLf & "there was a discrepancy in the data preventing GarnoLio from recognizing the requesting physician." & vbCrLf & "Please manually add the requesting physician through ONCOChart's patient demographics interface. ")
                    Else
                        If Settings.ImportRefPhys Then
                            GarnolioLog("Updating requesting physician for patient RVID " & pPat.PatientView.RVID)
                            .RefPhysicianID = l_RefPhys
                        Else
                            GarnolioLog("GarnoLio is not pulling requesting physicians for this environment.")
                        End If
                    End If

                    If Settings.ImportAttending Then
                        ' On update the attending physician is written only when a match was found
                        ' (ID > 0). On Add, a 0 is written as is.
                        If l_Attending > 0 Then
                            GarnolioLog("Updating attending physician for patient RVID " & pPat.PatientView.RVID)
                            .PhysicianID = l_Attending
                        End If
                    Else
                        GarnolioLog("GarnoLio is not pulling attending physicians for this environment during demographic pulls.")
                    End If
                End If

            End With

            ' Save the changes	  
            pPat.PatientView.RecordChanges()

            ' Set the address list to this patient before making changes.
            pPat.Addresses.ReferenceID = pPat.PatientID

            'set lngPatientID
            If pProccess = ePullType.Add Then
                ' These run after the patient view has been saved, so the new course is linked to
                ' the saved patient's ID. Update pulls keep the course's existing values.
                pCourse.SysLogDate = SysNow(eSysDateType.Server)
                pCourse.PatientID = pPat.PatientView.PatientID
            End If
            pCourse.RecordChanges()


            ' Handle Impac's address format
            If Not pPat.Addresses.HasAddress Then
                ' add a new address to the patient
                With CType(pPat.Addresses.BindingSource_tblAddress.AddNew, DataRowView)
                    ' A new address is written from every incoming field, blanks included, and
                    ' becomes the primary address.
                    .Item("lngReferenceType") = CIntNull(clsPatientAddresses.enumAddressType.Patient)
                    .Item("lngReferenceID") = pPat.PatientID
                    .Item("strAddress1") = CStrNull(pdr.Item("AddressLine1")).Trim
                    .Item("strAddress2") = CStrNull(pdr.Item("AddressLine2")).Trim
                    .Item("strCity") = CStrNull(pdr.Item("CityOrTownship")).Trim
                    .Item("strState") = CStrNull(pdr.Item("StateOrProvince")).Trim
                    .Item("strZip") = CStrNull(pdr.Item("PostalCode")).Trim
                    .Item("strCountry") = CStrNull(pdr.Item("Country")).Trim
                    .Item("blnPrimaryAddress") = 1
                End With

                ' A newly added address is always saved. An existing one is saved only if some
                ' field changed.
                l_bln_UpdateAddress = True
            Else
                ' update existing addresses
                With CType(pPat.Addresses.BindingSource_tblAddress.Current, DataRowView)

                    ' On update an address field changes only when the incoming value is non-blank
                    ' and differs from the stored one, so a blank in the feed never clears a
                    ' stored value. The comparison is case-sensitive, so a change in letter case
                    ' alone counts as a change.
                    If CStrNull(pdr.Item("AddressLine1")).Trim <> "" And CStrNull(.Item("strAddress1")) <> CStrNull(pdr.Item("AddressLine1")).Trim Then
                        .Item("strAddress1") = CStrNull(pdr.Item("AddressLine1")).Trim
                        l_bln_UpdateAddress = True
                    End If

                    If CStrNull(pdr.Item("AddressLine2")).Trim <> "" And CStrNull(.Item("strAddress2")) <> CStrNull(pdr.Item("AddressLine2")).Trim Then
                        .Item("strAddress2") = CStrNull(pdr.Item("AddressLine2")).Trim
                        l_bln_UpdateAddress = True
                    End If

                    If CStrNull(pdr.Item("CityOrTownShip")).Trim <> "" And CStrNull(.Item("strCity")) <> CStrNull(pdr.Item("CityOrTownship")).Trim Then
                        .Item("strCity") = CStrNull(pdr.Item("CityOrTownship")).Trim
                        l_bln_UpdateAddress = True
                    End If

                    If CStrNull(pdr.Item("StateOrProvince")).Trim <> "" And CStrNull(.Item("strState")) <> CStrNull(pdr.Item("StateOrProvince")).Trim Then
                        .Item("strState") = CStrNull(pdr.Item("StateOrProvince")).Trim
                        l_bln_UpdateAddress = True
                    End If

                    If CStrNull(pdr.Item("PostalCode")).Trim <> "" And CStrNull(.Item("strZip")) <> CStrNull(pdr.Item("PostalCode")).Trim Then
                        .Item("strZip") = CStrNull(pdr.Item("PostalCode")).Trim
                        l_bln_UpdateAddress = True
                    End If

                    If CStrNull(pdr.Item("Country")).Trim <> "" And CStrNull(.Item("strCountry")) <> CStrNull(pdr.Item("Country")).Trim Then
                        .Item("strCountry") = CStrNull(pdr.Item("Country")).Trim
                        l_bln_UpdateAddress = True
                    End If

                End With
            End If

            ' save the address  
            If l_bln_UpdateAddress Then pPat.Addresses.RecordChanges()


            ' Emergency Contact Update
            SaveContacts_ImpacFamily(pdr, pPat)

            ' Patient Insurance Update
            SaveInsurance_ImpacFamily(pdr, pPat)

            ' Save the Emergency Contact from the Patient screen.

            SaveEmergencyContacts_ImpacFamily(pPat.PatientView, CIntNull(pdr.Item("PatientID"), 0))

            Return True


        Catch ex As Exception

            ' Rethrows with the original stack trace, so any failure reaches the caller rather
            ' than returning False.
            Throw

        End Try
    End Function


#End Region

#Region "Save Contacts Impac Family"


    ''' <summary>
    ''' Does nothing for a blank contact value, so stored data is kept. Otherwise it updates the
    ''' single contact found for this ContactType/UseCode/TypeCode combination, or adds one if there
    ''' is none.
    ''' </summary>
    Private Sub AddUpdateContact_ImpacFamily(ByVal poContacts As clsContacts, ByVal pstrOCID As String, ByVal pstrUseCode As String, ByVal pstrTypeCode As String, ByVal pstrContact As String, Optional ByVal peContactType As clsContacts.eContactType = clsContacts.eContactType.Patient, Optional ByVal pstrExtension As String = "")
        '----------------------------------------------------------
        ' Purpose: Add contact data for a patient. Implies use type
        '
        ' Inputs:
        ' Outputs:
        '----------------------------------------------------------
        'If pstrContact is "" then return immediately
        If pstrContact.Trim = "" Then Exit Sub

        ' Attempt to retrieve an existing contact (by use and type)
        Dim pView As clsContacts.clsContactsView = _
        poContacts.contactList.Find(New KeyValuePair(Of String, Object)() _
            {New KeyValuePair(Of String, Object)("ContactType", CInt(peContactType)), _
            New KeyValuePair(Of String, Object)("UseCode", pstrUseCode), _
            New KeyValuePair(Of String, Object)("TypeCode", pstrTypeCode)})

        ' If no contact exists, create one.
        If pView Is Nothing Then
            GarnolioLog_Format("Adding {4} Contact (OCID {0}): Use Code: [{1}]; Type Code: [{2}]; Contact Data: [{3}]", pstrOCID, pstrUseCode, pstrTypeCode, pstrContact, peContactType)
            pView = poContacts.AddNew()
        Else
            GarnolioLog_Format("Updating {4} Contact (OCID {0}): Use Code: [{1}]; Type Code: [{2}]; Contact Data: [{3}]", pstrOCID, pstrUseCode, pstrTypeCode, pstrContact, peContactType)
        End If

        ' Save the contact (adding or updating)
        With pView
            .ContactType = peContactType

            ' Required
            .UseCode = pstrUseCode
            .TypeCode = pstrTypeCode

            ' A UseCode of exactly "NET" (case-sensitive) stores an e-mail address. Every other
            ' code is treated as a phone number.
            If pstrUseCode = "NET" Then
                .Email = pstrContact
            Else
                .PhoneNumber = ParsePhoneNumber(pstrContact)
                ' The extension is always overwritten. A caller that omits it, such as the cell
                ' phone, stores an empty extension.
                .Extension = pstrExtension
            End If
        End With
    End Sub

    ''' <summary>
    ''' Input is trimmed and upper-cased before matching. Daughter and son both map to CHD, blank
    ''' maps to UNK, and anything unrecognized maps to OTH.
    ''' </summary>
    Private Function TranslateRelationshipString_Impac(ByVal p_OriginalRelate As String) As String

        Dim l_NewRelate As String

        Select Case p_OriginalRelate.Trim.ToUpper
            Case "BROTHER"
                l_NewRelate = "BRO"
            Case "DAUGHTER"
                l_NewRelate = "CHD"
            Case "SON"
                l_NewRelate = "CHD"
            Case "FRIEND"
                l_NewRelate = "FND"
            Case "FATHER"
                l_NewRelate = "FTH"
            Case "MOTHER"
                l_NewRelate = "MTH"
            Case "SELF"
                l_NewRelate = "SEL"
            Case "SISTER"
                l_NewRelate = "SIS"
            Case "SPOUSE"
                l_NewRelate = "SPO"
            ' This case is reached after Trim, so whitespace-only values also map to UNK.
            Case ""
                l_NewRelate = "UNK"
            Case Else
                l_NewRelate = "OTH"
        End Select

        Return l_NewRelate
    End Function

    Private Sub AddUpdateEmergencyContact_ImpacFamily(ByVal poPat As clsPatientView, ByVal pDR As DataRow, ByVal pblnPrimary As Boolean)
        '----------------------------------------------------------
        ' Purpose: Add Emergency Contact Data for an existing patient
        '
        ' Inputs:
        ' Outputs:
        '----------------------------------------------------------
        Dim pfirst As String = CStrNull(pDR.Item("FName")).Trim
        Dim plast As String = CStrNull(pDR.Item("LName")).Trim

        ' Both names are required. A row missing either one adds and updates nothing, including
        ' its phones and address.
        If pfirst = "" OrElse plast = "" Then Exit Sub

        Dim pRel As String = TranslateRelationshipString_Impac(CStrNull(pDR.Item("Relate")))

        ' Attempt to retrieve an existing contact (by name)
        Dim pEmergContact As clsEmergencyContact = Nothing
        ' The match is on trimmed first and last name, ignoring case, and the first hit wins. A
        ' renamed contact is therefore added as a new entry rather than updated.
        For Each pTestContact As clsEmergencyContact In poPat.EmergencyContacts.EmergencyContacts
            If pTestContact.FirstName.Trim.ToLower = pfirst.ToLower AndAlso pTestContact.LastName.Trim.ToLower = plast.ToLower Then
                ' match found
                pEmergContact = pTestContact
                Exit For
            End If
        Next

        ' If no emergency contact exists, create one.
        If pEmergContact Is Nothing Then
            GarnolioLog_Format("Adding Emergency Contact (OCID {0}): Relationship: [{1}], Name: [{2} {3}]", poPat.ONCOCHARTID, pRel, pfirst, plast)
            pEmergContact = poPat.EmergencyContacts.AddNew
        Else
            GarnolioLog_Format("Updating Emergency Contact (OCID {0}): Relationship: [{1}], Name: [{2} {3}]", poPat.ONCOCHARTID, pRel, pfirst, plast)
        End If

        ' Save the contact (adding or updating)
        With pEmergContact
            .PrimaryContact = pblnPrimary   ' Set to true if a primary contact. Only one allowed.
            .ReferenceType = clsEmergencyContacts.eEmergencyContactType.Patient

            .Relationship = pRel
            .FirstName = pfirst
            .LastName = plast

            ' Add/Update patient contact data (Phone: (Primary, Home), (Primary, Work), (Primary Cell), Internet/Email)
            Dim pphone As String

            ' Impac provides only this informationa
            ' Home Phone: (Home,Primary)
            pphone = CStrNull(pDR.Item("HomePhone")).Trim
            ' Home and cell share UseCode PRN and are told apart only by TypeCode (PH vs CP), so
            ' each maps to its own contact entry.
            AddUpdateContact_ImpacFamily(.Contacts, poPat.ONCOCHARTID, "PRN", "PH", pphone, clsContacts.eContactType.EmergencyContact, CStrNull(pDR.Item("HomePhoneExt")))


            ' Work Phone: (Work,Primary)
            pphone = CStrNull(pDR.Item("WorkPhone")).Trim
            AddUpdateContact_ImpacFamily(.Contacts, poPat.ONCOCHARTID, "WPN", "PH", pphone, clsContacts.eContactType.EmergencyContact, CStrNull(pDR.Item("WorkPhoneExt")))

            ' Cell Phone: (Cell,Primary)
            pphone = CStrNull(pDR.Item("CellPhone")).Trim
            AddUpdateContact_ImpacFamily(.Contacts, poPat.ONCOCHARTID, "PRN", "CP", pphone, clsContacts.eContactType.EmergencyContact)

            ' Email: (Internet, Internet)
            pphone = CStrNull(pDR.Item("EMail")).Trim
            AddUpdateContact_ImpacFamily(.Contacts, poPat.ONCOCHARTID, "NET", "Internet", pphone, clsContacts.eContactType.EmergencyContact)

            ' Add/Update patient address data
            If Not .Addresses.HasAddress Then .Addresses.AddNew()

            With .Addresses
                ' Limits enforced below: Addr1 and Addr2 up to 100 characters, City up to 50,
                ' State 2, Zip 10. A state longer than 2 characters is translated first. If it is
                ' still too long after translation, the check throws.
                Dim pAddr1 As String = CStrNull(pDR.Item("Addr1")).Trim
                Dim pAddr2 As String = CStrNull(pDR.Item("Addr2")).Trim
                Dim pcity As String = CStrNull(pDR.Item("City")).Trim
                Dim pstate As String = CStrNull(pDR.Item("State")).Trim
                Dim pzip As String = CStrNull(pDR.Item("Zip")).Trim

                ' ensure that state has an abbreviation
                If pstate.Length > 2 Then pstate = TranslateStateNameToAbbr(pstate)


                ' Overflow Check
                If pAddr1.Length > 100 OrElse pAddr2.Length > 100 OrElse pcity.Length > 50 OrElse pstate.Length > 2 OrElse pzip.Length > 10 _
                    Then Throw New ArgumentOutOfRangeException(String.Format( _
                        "Address data is too long for tblAddress:" & _
                        "|Addr1: [{0}]" & _
                        "|Addr2: [{1}]" & _
                        "|City: [{2}]" & _
                        "|State: [{3}]" & _
                        "|Zip: [{4}]", pAddr1, pAddr2, pcity, pstate, pzip _
                        ).Replace("|", vbCrLf))

                ' These are assigned only after the length check passes, so a single oversized
                ' field leaves the whole address untouched. Unlike the patient address, blank
                ' incoming values overwrite the stored ones. The contacts above have already been
                ' changed by the time the exception is thrown.
                .Address1 = pAddr1
                .Address2 = pAddr2
                .City = pcity
                .State = pstate
                .Zip = pzip

            End With
        End With
    End Sub

#End Region


    ''' <summary>
    ''' this is my best effort to attempt to make sure that a state is recorded in an acceptable oncochart format
    ''' </summary>
    Private Function TranslateStateNameToAbbr(ByVal pStateName As String) As String
        Try

            Dim l_strStateAbbr As String = ""
            ' A null name or a name containing a single quote makes this throw. The catch then
            ' logs the error and returns an empty string.
            Dim strSelect As String = String.Format("strState='{0}'", pStateName.ToLower)

            If Datatable_States.Select(strSelect) Is Nothing = False Then
                Dim dr() As System.Data.DataRow = Datatable_States.Select(strSelect)
                If dr.Length > 0 Then
                    l_strStateAbbr = clsSharedMethod.CStrNull(dr(0).Item("strStateAbbr"), "")

                End If
            End If

            ' Returns an empty string when no state matches, never the original name.
            Return l_strStateAbbr

        Catch ex As Exception
            LogError(ex, "modPatientPull", "TranslateStateNameToAbbr", "", "")
            Return ""
        End Try
    End Function
End Module
