' Merges a source patient's address rows and home and work phone numbers into the local patient's
' address record and phone contacts, logging each change. It builds the address query from SQL
' over the Patient, PatientAddress and Address tables. SaveAddress_VarisFamily drives the work: it
' reads the rows, picks add or edit for each, copies the changed fields, and saves the address and
' contacts through their own RecordChanges calls. The two Print helpers only write log lines
' describing each change. GetMaritalStatus_VarisFamily separately reads a marital status and
' reduces it to one character. Both database-reading methods catch exceptions and pass them to
' LogError instead of throwing.
Imports System.Data.SqlClient
Imports Sybase.Data.AseClient
Imports System.Runtime.InteropServices

Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.business
Imports onco.presentation
Imports onco.presentation.frmMain


Partial Module modPatientPull

#Region "   Source Family insertion"
    ''' <summary>
    ''' Merges one source patient (pdr, whose "Ser" column keys the query) into pPat. Each returned
    ''' row either fills a new Home address or updates the patient's current address, and the home
    ''' and work numbers become PRN and WPN phone contacts.
    ''' </summary>
    Private Sub SaveAddress_VarisFamily(ByVal pdr As DataRow, ByVal pPat As clsPatient)
        ' blnAdd and blnEdit are set when a row picks its address target and are not cleared
        ' inside the loop, so once True they stay True for later rows of the same call.
        Dim blnAdd As Boolean = False
        Dim blnEdit As Boolean = False
        ' The PH flags drive the home phone (PRN) contact and the WPN flags drive the work phone
        ' contact. Add and edit never both hold for one row: add is only set when the patient has
        ' no contacts, and edit only when it has some.
        Dim blnAddPH As Boolean = False
        Dim blnEditPH As Boolean = False
        Dim blnAddWPN As Boolean = False
        Dim blnEditWPN As Boolean = False
        ' These hold the contacts touched by this call; a non-Nothing value later is what triggers
        ' saving the contact list.
        Dim conNew As clsContacts.clsContactsView = Nothing
        Dim conWork As clsContacts.clsContactsView = Nothing

        ' The query keeps only addresses with some street text. Except on the initial pull, it
        ' also keeps only those whose link or address history timestamp is on or after the
        ' previous capture date. Any exception inside the loop ends processing of the remaining
        ' rows.
        Try
            ' check if the vari property is older or newer
            Dim dtmVari As Date = GetPreviousCaptureDate(clsSettings.eCapturedDates.PatientPull, False)
            'Sort the primary address to the swith case order the first row is the primary
            Dim strSQL As String = String.Format("SELECT DISTINCT pa.PrimaryFlag AS [Primary],a.AddressLine1,a.AddressLine2, " & vbCrLf &
"                a.CityOrTownship,a.StateOrProvince,a.PostalCode,a.Country,p.HomePhone, " & vbCrLf &
"                p.WorkPhone " & vbCrLf &
"FROM     Patient p " & vbCrLf &
"JOIN     PatientAddress pa ON pa.PatientSer=p.PatientSer " & vbCrLf &
"JOIN     Address a ON a.AddressSer=pa.AddressSer " & vbCrLf &
"WHERE  p.PatientSer = {0} " & vbCrLf &
"AND   (a.AddressLine1 <> ''   OR a.AddressLine2 <> '' ) " & vbCrLf &
If(Settings.IsInitialPatientPull, "", "AND  (pa.HstryDateTime>='{1}' OR a.HstryDateTime >='{1}') " & vbCrLf) &
"ORDER BY PrimaryFlag DESC ", _
CLngNull(pdr("Ser"), 0), _
dtmVari)
            ShowSQL(strSQL)
            ' The result table is disposed when the Using block ends, and a Nothing result skips
            ' all processing.
            Using dt As DataTable = GetRVDT(strSQL, Settings, 0, 120, False)
                If Not dt Is Nothing Then
                    Dim drVau As DataRow
                    ' Loop through all records (if many)
                    For Each drVau In dt.Rows
                        ' This and the phone flags are reset for every source row, so a phone
                        ' added for one row is not added again for the next. The contacts are
                        ' set up once per call and are not reset here.
                        Dim blnRecord As Boolean = False
                        blnAddPH = False : blnEditPH = False : blnAddWPN = False : blnEditWPN = False
                        ' Add a new address
                        Dim objpataddress As clsAddress = Nothing
                        Dim ppatadd As DataRowView = Nothing
                        ' With an existing address, the current row of its binding source is
                        ' edited, so whichever address that source is positioned on receives the
                        ' source values.
                        If pPat.Addresses.HasAddress Then
                            ' Edit existing address
                            objpataddress = pPat.Addresses
                            ppatadd = pPat.Addresses.BindingSource_tblAddress.Current
                            blnEdit = True
                            GarnolioLog(String.Format("Processing ONCOCHART address entry {0} for edits.", CLngNull(ppatadd("lngAddressID"), 0)), "", "")
                        Else
                            ' Without one, a fresh Home address row is created; it is only
                            ' persisted if RecordChanges runs below.
                            objpataddress = New clsAddress(clsPatientAddresses.enumAddressType.Home)
                            ppatadd = objpataddress.AddNew()
                            blnAdd = True
                        End If
                        ' When the patient already has contacts, phones are only edited, never
                        ' added, so a patient with contacts but no PRN entry gets no home phone
                        ' from this method.
                        If pPat.PatientView.Contacts.HasContacts Then
                            For Each c As clsContacts.clsContactsView In pPat.PatientView.Contacts.contactList
                                If c.TypeCode = "PH" Then
                                    If c.UseCode = "PRN" Then
                                        ' A non-blank source number that fails validation skips
                                        ' this contact, leaving the stored phone untouched; a
                                        ' blank source number goes on to the comparison.
                                        If Not CStrNull(drVau("HomePhone"), "").Trim = "" And Not ValidatePhoneNumber(CStrNull(drVau("HomePhone"), ""), "PRN") Then Continue For
                                        ' The stored number is compared with the parsed source
                                        ' number, the same form that is written when the contact
                                        ' is edited.
                                        If c.PhoneNumber <> ParsePhoneNumber(CStrNull(drVau("HomePhone"), "")) Then
                                            blnAddPH = False
                                            blnEditPH = True
                                        End If
                                    End If
                                    If c.UseCode = "WPN" Then
                                        If Not CStrNull(drVau("WorkPhone"), "").Trim = "" And Not ValidatePhoneNumber(CStrNull(drVau("WorkPhone"), ""), "WPN") Then Continue For
                                        If c.PhoneNumber <> ParsePhoneNumber(CStrNull(drVau("WorkPhone"), "")) Then
                                            blnAddWPN = False
                                            blnEditWPN = True
                                        End If
                                    End If
                                End If
                            Next
                        Else
                            ' Without contacts, a number is added only if it is non-blank and
                            ' passes ValidatePhoneNumber for its use code.
                            If Not CStrNull(drVau("HomePhone"), "").Trim = "" And ValidatePhoneNumber(CStrNull(drVau("HomePhone"), ""), "PRN") Then blnAddPH = True
                            If Not CStrNull(drVau("WorkPhone"), "").Trim = "" And ValidatePhoneNumber(CStrNull(drVau("WorkPhone"), ""), "WPN") Then blnAddWPN = True
                        End If

                        ' All field reads and writes below act on the row chosen above, whether
                        ' new or existing.
                        With ppatadd

                            ' New rows are linked to the patient through reference type Home and
                            ' the patient's AutKey, and a new row is always marked for saving.
                            If blnAdd Then ' New Records
                                .Item("lngReferenceType") = CIntNull(clsPatientAddresses.enumAddressType.Home, 0)
                                .Item("lngReferenceID") = pPat.AutKey
                                blnRecord = True
                            End If

                            ' On add, every field is copied, blank or not. On edit, a field is
                            ' overwritten only when the source value is not Nothing or empty and
                            ' differs from the stored value compared with the trimmed source.
                            ' Example: stored "12 Main St" and source "12 Main St  " compare equal
                            ' after trimming, so the row is left unchanged.
                            If blnAdd Or (Not blnAdd And CStrNull(drVau("AddressLine1"), "").Trim <> "" _
                        And CStrNull(.Item("strAddress1"), "") <> CStrNull(drVau("AddressLine1"), "").Trim) Then
                                PrintAddressUpdateMessage(.Item("strAddress1"), drVau("AddressLine1"), "AddressLine1", blnAdd)
                                .Item("strAddress1") = CStrNull(drVau("AddressLine1"), "").Trim
                                blnRecord = True
                            End If

                            If blnAdd Or (Not blnAdd And CStrNull(drVau("AddressLine2"), "") <> "" _
                        And CStrNull(.Item("strAddress2"), "") <> CStrNull(drVau("AddressLine2"), "").Trim) Then
                                PrintAddressUpdateMessage(.Item("strAddress2"), drVau("AddressLine2"), "AddressLine2", blnAdd)
                                .Item("strAddress2") = CStrNull(drVau("AddressLine2"), "").Trim
                                blnRecord = True
                            End If

                            If blnAdd Or (Not blnAdd And CStrNull(drVau("CityOrTownShip"), "") <> "" _
                        And CStrNull(.Item("strCity"), "") <> CStrNull(drVau("CityOrTownship"), "").Trim) Then
                                PrintAddressUpdateMessage(.Item("strCity"), drVau("CityOrTownship"), "City", blnAdd)
                                .Item("strCity") = CStrNull(drVau("CityOrTownship"), "").Trim
                                blnRecord = True
                            End If

                            ' The source state is translated to an abbreviation before comparing,
                            ' so a state name from the source and the same state stored as an
                            ' abbreviation compare equal and cause no edit.
                            If blnAdd Or (Not blnAdd And CStrNull(drVau("StateOrProvince"), "") <> "" _
                        And CStrNull(.Item("strState"), "") <> TranslateStateNameToAbbr(CStrNull(drVau("StateOrProvince"), "").Trim)) Then
                                Dim pstrState As String = TranslateStateNameToAbbr(CStrNull(drVau("StateOrProvince"), "").Trim)
                                PrintAddressUpdateMessage(.Item("strState"), pstrState, "State", blnAdd)
                                .Item("strState") = pstrState
                                blnRecord = True
                            End If

                            If blnAdd Or (Not blnAdd And CStrNull(drVau("PostalCode"), "") <> "" _
                        And CStrNull(.Item("strZip"), "") <> CStrNull(drVau("PostalCode"), "").Trim) Then
                                PrintAddressUpdateMessage(.Item("strZip"), drVau("PostalCode"), "Zip", blnAdd)
                                .Item("strZip") = CStrNull(drVau("PostalCode"), "").Trim
                                blnRecord = True
                            End If

                            If blnAdd Or (Not blnAdd And CStrNull(drVau("Country"), "") <> "" _
                        And CStrNull(.Item("strCountry"), "") <> CStrNull(drVau("Country"), "").Trim) Then
                                PrintAddressUpdateMessage(.Item("strCountry"), drVau("Country"), "Country", blnAdd)
                                .Item("strCountry") = CStrNull(drVau("Country"), "").Trim
                                blnRecord = True
                            End If

                            ' The primary flag is compared as Boolean values, with CBoolNull
                            ' turning a Nothing stored value into False.
                            If blnAdd Or (Not blnAdd And CStrNull(drVau("Primary"), "") <> "" _
                        And CBoolNull(.Item("blnPrimaryAddress"), False) <> CBoolNull(drVau("Primary"), False)) Then
                                PrintAddressUpdateMessage(.Item("blnPrimaryAddress"), drVau("Primary"), "PrimaryAddress", blnAdd)
                                .Item("blnPrimaryAddress") = CBoolNull(drVau("Primary"), False)
                                blnRecord = True
                            End If

                            '---One time load of home phones from VARIS Home Phone as PRN in ONCOCHART---'
                            If blnAddPH Or blnEditPH Then

                                ' Select Case True runs the first case whose flag is True; since
                                ' add and edit are exclusive for a row, only one branch does work.
                                Select Case True
                                    'Add PRN contact
                                    Case blnAddPH

                                        GarnolioLog("Add PRN contact", "", "")
                                        conNew = pPat.PatientView.Contacts.AddNew()
                                        With conNew
                                            .TypeCode = "PH"
                                            .UseCode = "PRN"
                                            .PhoneNumber = ParsePhoneNumber(CStrNull(drVau("HomePhone"), "").Trim)
                                        End With

                                        'Edit PRN contact, if contact Type PRN is found (Safety catch)
                                    Case blnEditPH

                                        GarnolioLog("Edit PRN contact", "", "")
                                        ' This edits the first contact with use code PRN, whatever
                                        ' its type code; if none is found, conNew keeps its
                                        ' earlier value.
                                        For Each c As clsContacts.clsContactsView In pPat.PatientView.Contacts.contactList
                                            If c.UseCode = "PRN" Then conNew = c : Exit For
                                        Next
                                        If Not conNew Is Nothing Then conNew.PhoneNumber = ParsePhoneNumber(CStrNull(drVau("HomePhone"), "").Trim)

                                    Case Else
                                        GarnolioLog("No home phone to add or edit", "", "")
                                End Select

                                ' conNew must be set by one of the branches above, because its
                                ' PhoneNumber is read here for the log line.
                                PrintContactUpdateMessage(conNew.PhoneNumber, drVau("HomePhone"), "Home Phone", blnAddPH, blnEditPH)

                            End If
                            '---One time load of work phones from VARIS Work Phone as WPN in ONCOCHART---'
                            If blnAddWPN Or blnEditWPN Then

                                ' Same rules as the home phone block, applied to the work phone
                                ' number and conWork.
                                Select Case True
                                    'Add WPN contact
                                    Case blnAddWPN

                                        GarnolioLog("Add WPN contact", "", "")
                                        conWork = pPat.PatientView.Contacts.AddNew()
                                        With conWork
                                            .TypeCode = "PH"
                                            .UseCode = "WPN"
                                            .PhoneNumber = ParsePhoneNumber(CStrNull(drVau("WorkPhone"), "").Trim)
                                        End With

                                        'Edit WPN contact, if contact Type WPN is found (Safety catch)
                                    Case blnEditWPN

                                        GarnolioLog("Edit WPN contact", "", "")
                                        For Each c As clsContacts.clsContactsView In pPat.PatientView.Contacts.contactList
                                            If c.UseCode = "WPN" Then conWork = c : Exit For
                                        Next
                                        If Not conWork Is Nothing Then conWork.PhoneNumber = ParsePhoneNumber(CStrNull(drVau("WorkPhone"), "").Trim)

                                    Case Else
                                        GarnolioLog("No work phone to add or edit", "", "")
                                End Select

                                PrintContactUpdateMessage(conWork.PhoneNumber, drVau("WorkPhone"), "Work Phone", blnAddWPN, blnEditWPN)

                            End If

                            ' Save all change if add or edit.
                            If blnRecord Then

                                GarnolioLog("Saving address...", "", "")

                                ' On edit, RecordChanges saves the patient's existing address
                                ' object; a Nothing result only suppresses the success message.
                                If blnEdit Then
                                    If Not objpataddress.RecordChanges() Is Nothing Then _
                                        GarnolioLog(String.Format("Successfully updated changes for the address entry {0}.", CLngNull(ppatadd("lngAddressID"), 0)), "", "")

                                ElseIf blnAdd Then
                                    ' On add, RecordChanges returns the saved rows, and the first
                                    ' row's lngAddressID is logged as the key of the new address.
                                    Dim dtAdded As DataTable = objpataddress.RecordChanges()
                                    If Not dtAdded Is Nothing Then
                                        GarnolioLog(String.Format("Successfully added address record {0}", CLngNull(dtAdded.Rows(0)("lngAddressID"), 0)), "", "")
                                    End If
                                Else
                                    GarnolioLog(String.Format("Record is true but EditAddress={0} and AddAddress={1}.", blnEdit, blnAdd), "", "")
                                End If

                            Else
                                ' Reached when no field differed on an edit, so nothing is written
                                ' for this row.
                                GarnolioLog(String.Format("No changes required for address entry {0}", objpataddress.Key), "", "")
                            End If

                            ' conNew and conWork persist across rows, so once either is set, the
                            ' contact list is saved again for every later row.
                            If Not conNew Is Nothing Or Not conWork Is Nothing Then
                                GarnolioLog("Saving contacts...", "", "")
                                pPat.PatientView.Contacts.RecordChanges()

                                ' The edit flags are only set after a matching PRN or WPN contact
                                ' is seen in the list, so the contact variable is set whenever its
                                ' success message is logged.
                                If blnAddPH Then
                                    GarnolioLog(String.Format("Successfully added contact entry {0} for Home Phone.", conNew.ContactID), "", "")
                                ElseIf blnEditPH Then
                                    GarnolioLog(String.Format("Successfully updated contact {0} for Home Phone.", conNew.ContactID), "", "")
                                End If
                                If blnAddWPN Then
                                    GarnolioLog(String.Format("Successfully added contact entry {0} for Work Phone.", conWork.ContactID), "", "")
                                ElseIf blnEditWPN Then
                                    GarnolioLog(String.Format("Successfully updated contact {0} for Work Phone.", conWork.ContactID), "", "")
                                End If
                            Else
                                GarnolioLog("No changes required for patient phone numbers.", "", "")
                            End If

                        End With
                    Next
                End If
            End Using
        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller carries on without knowing how
            ' many rows were merged.
            LogError(ex, "modPatientPull", "SaveAddress_VarisFamily", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one log line per changed address field. On add, only the new value is logged. On
    ''' edit, the message names the old value, or says a value was added when the old one was
    ''' Nothing or empty. Example: old "Austin", new "Dallas", property "City" logs "Updating the
    ''' existing property City from Austin to Dallas."
    ''' </summary>
    Private Sub PrintAddressUpdateMessage(ByVal pObjOrig As Object, ByVal pObjNew As Object, ByVal pstrProperty As String, ByVal pAdd As Boolean)
        If pAdd Then
            GarnolioLog(String.Format("Adding the value {0} to the property {1}",
                                        CStrNull(pObjNew, ""), pstrProperty), "", "")
        Else
            If CStrNull(pObjOrig, "") <> "" Then
                GarnolioLog(String.Format("Updating the existing property {0} from {1} to {2}.",
                                            pstrProperty, CStrNull(pObjOrig, ""), CStrNull(pObjNew, "")), "", "")
            Else
                GarnolioLog(String.Format("Updating the existing property {0}, added the value {1}.",
                                            pstrProperty, CStrNull(pObjNew, "")), "", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs a phone contact change, writing the new number in parsed form. Nothing is logged unless
    ''' pAdd or pEdit is True, and pAdd wins if both are.
    ''' </summary>
    Private Sub PrintContactUpdateMessage(ByVal pObjOrig As Object, ByVal pObjNew As Object, ByVal pstrProperty As String, ByVal pAdd As Boolean, ByVal pEdit As Boolean)
        Dim strNewPhone As String = ""
        ' Only property names containing "home phone" or "work phone", matched case-insensitively,
        ' get a number; any other name leaves the logged value blank.
        If pstrProperty.ToLower.Contains("home phone") Or pstrProperty.ToLower.Contains("work phone") Then
            strNewPhone = ParsePhoneNumber(CStrNull(pObjNew, ""))
        End If
        If pAdd Then
            GarnolioLog(String.Format("Adding the value {0} to the property {1}",
                                        strNewPhone, pstrProperty), "", "")
        ElseIf pEdit Then
            If CStrNull(pObjOrig, "") <> "" Then
                GarnolioLog(String.Format("Updating the existing property {0} from {1} to {2}.",
                                            pstrProperty, CStrNull(pObjOrig, ""), strNewPhone), "", "")
            Else
                GarnolioLog(String.Format("Updating the existing property {0}, added the value {1}.",
                                            pstrProperty, strNewPhone), "", "")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the first letter of the patient's marital status from PatientParticular for the
    ''' given patient serial. It returns "" when there is no row, the value is empty, or any error
    ''' occurs.
    ''' </summary>
    Private Function GetMaritalStatus_VarisFamily(ByVal pPatSer As Long) As String

        Try
            Dim strSQL As String = String.Format("SELECT MaritalStatus FROM PatientParticular WHERE PatientSer = {0}", pPatSer)
            Dim pstrMarStatus As String = ""
            Dim pstrValue As String = ""
            Using dt As DataTable = GetRVDT(strSQL, Settings, 0, 120, False)
                If dt.Rows.Count > 0 Then
                    pstrMarStatus = CStrNull(dt.Rows(0)("MaritalStatus"), "")
                End If
            End Using
            ' A one-character value is only trimmed, while longer values are trimmed and cut to
            ' their first character. For example, "Married" gives "M" and " S " gives "S". A
            ' longer all-blank value trims to "", so Substring throws and the catch returns "".
            If pstrMarStatus.Length = 1 Then
                pstrValue = pstrMarStatus.Trim
            ElseIf pstrMarStatus.Length > 0 Then
                pstrValue = pstrMarStatus.Trim.Substring(0, 1)
            End If
            Return pstrValue

        Catch ex As Exception
            ' Any failure is logged and reduced to an empty result, so callers cannot tell an
            ' error from a missing status.
            LogError(ex, "modPatientPull", "SaveMaritalStatus_VarisFamily", "", "")
            Return ""
        End Try

    End Function

#End Region

End Module
