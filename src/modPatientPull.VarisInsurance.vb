' Copies a patient's payor records from the source database into the patient's insurance table and
' saves the added and changed rows to tblSubscriber. SaveInsurance_VarisFamily reads one row per
' payor and address, gives each matched company the next coverage level, and fills the row from
' either the patient's own details or the subscriber columns. While filling rows it calls small
' helpers that turn free-text employer and relationship values into fixed labels and codes.
' RecordInsuranceChanges then writes the new subscriber IDs back into the patient's table. Errors
' are logged; most helpers return an empty or default value, while SaveInsurance_VarisFamily
' rethrows.
Option Explicit On
Option Strict On

Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.business
Imports onco.presentation

Partial Module modPatientPull

#Region "VARIS Family"
    ''' <summary>
    ''' Turns the patient's free-text employer into an employment status label. Returns "" when
    ''' there is no Employer row or an error occurs. Example: "Full-Time Nurse" becomes "full-time
    ''' nurse", fails the self and military tests and every exact case, contains "full-time" but not
    ''' "student", and so gives "Employed - Full-time".
    ''' </summary>
    Private Function GetEmploymentStatus_VarisFamily(ByVal pPatSer As Int64) As String

        Try

            Dim strSQL As String
            Dim strEmployer As String

            Dim strEmploymentStatus As String = ""

            strSQL = String.Format("SELECT EmployerName FROM Employer WHERE PatientSer = {0}", pPatSer)


            ' Only the first row is read when the patient has several Employer rows.
            Using dtFreeText As DataTable = GarnoLio.GetRVDT(strSQL, GarnoLio.Settings, 0, 120, False)
                If dtFreeText.Rows.Count > 0 Then
                    strEmployer = clsSharedMethod.CStrNull(dtFreeText.Rows(0).Item("EmployerName"), "").Trim.ToLower
                Else
                    Return ""
                End If

            End Using

            ' The self-employed tests run before the military and table tests, so they take
            ' priority over both.
            If strEmployer.Contains("self-employed") OrElse strEmployer.Contains("self employed") OrElse strEmployer = "selfemployed" OrElse strEmployer = "self" OrElse strEmployer = "self attorney" Then
                strEmploymentStatus = "Self Employed"
            ElseIf IsMilitary(strEmployer) Then
                strEmploymentStatus = "Active Duty Military"
            Else


                ' The exact matches include common misspellings, so "reitred" and "unemloyed"
                ' still map to the intended labels.
                Select Case strEmployer
                    Case "retired", "ret", "reitred", "retried"
                        strEmploymentStatus = "Retired"
                    Case "self employed"
                        strEmploymentStatus = "Self-employed"
                    Case "unemployed", "child", "inmate", "disabled", "housewife", "student/unemployed", "unemloyed", "unemploued", "uneployed"
                        strEmploymentStatus = "Not Employed"
                    Case "student full-time", "student - full-time", "student/full-time", "full-time student"
                        strEmploymentStatus = "Student - Full-time"
                    Case "student part-time", "student - part-time", "student/part-time", "part-time student"
                        strEmploymentStatus = "Student - Part-time"
                    Case "unknown", "unk", "not available"
                        strEmploymentStatus = "Unknown"
                    Case "part-time"
                        strEmploymentStatus = "Employed - Part-time"
                    Case ""
                        strEmploymentStatus = ""
                    ' Text that matches no exact case falls back to substring tests, and
                    ' unrecognised text counts as full-time employment. For example, "city
                    ' hospital" gives "Employed - Full-time", and "retired teacher" gives
                    ' "Retired".
                    Case Else
                        If strEmployer.Contains("retired") Then
                            strEmploymentStatus = "Retired"
                        ElseIf strEmployer.Contains("full-time") AndAlso Not strEmployer.Contains("student") Then
                            strEmploymentStatus = "Employed - Full-time"
                        ElseIf strEmployer.Contains("part-time") AndAlso Not strEmployer.Contains("student") Then
                            strEmploymentStatus = "Employed - Part-time"
                        Else
                            strEmploymentStatus = "Employed - Full-time"
                        End If
                End Select

            End If

            Return strEmploymentStatus

        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetEmploymentStatus_VarisFamily", "", "")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Expects text that is already trimmed and lowercased, as the caller supplies. Only "active
    ''' duty" is matched as a substring; the service names must match exactly, so "us army" is true
    ''' and "us army reserve" is false.
    ''' </summary>
    Private Function IsMilitary(ByVal pEmploymentStatus As String) As Boolean
        Try

            If pEmploymentStatus.Contains("active duty") _
                        OrElse pEmploymentStatus = "us air force" _
                        OrElse pEmploymentStatus = "us army" _
                        OrElse pEmploymentStatus = "us navy" _
                        OrElse pEmploymentStatus = "us marines" _
                        OrElse pEmploymentStatus = "united states air force" _
                        OrElse pEmploymentStatus = "united states army" _
                        OrElse pEmploymentStatus = "united states navy" _
                        OrElse pEmploymentStatus = "united states marines" _
                        OrElse pEmploymentStatus = "united states coast guard" _
                        OrElse pEmploymentStatus = "usaf" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            LogError(ex, "modPatientPull", "IsMilitary", "", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only "disabled", in any letter case, gives "Permanent Disability". The text is not trimmed,
    ''' so " disabled" gives "No Disability". A Nothing argument makes ToLower throw, and the
    ''' handler then returns "".
    ''' </summary>
    Private Function GetDisability_VarisFamily(ByVal pEmpStatus As String) As String
        Try

            Select Case pEmpStatus.ToLower

                Case "disabled"

                        Return "Permanent Disability"

                Case Else

            End Select

            Return "No Disability"

        Catch ex As Exception
            LogError(ex, "modPatientPull", "GetDisability_VarisFamily", "", "")
            Return ""
        End Try

    End Function
#End Region

#Region "Aria 11"
    Private Sub SaveInsurance_Aria11(ByVal pdr As DataRow, ByVal pPat As clsPatient)
        Try

            Dim strSQL As String = ""

            ' The query is built one line at a time and joined with newlines; the only placeholder
            ' is {0}, which String.Format fills below.
            Dim strSQLBuilder As New List(Of String)

            With strSQLBuilder
                .Add("SELECT  a.PolicyNumber AS PatientPolicyNum,a.PrimaryFlag AS PatientPrimaryFlag,")
                .Add("		  a.InsrdName AS PatientInsuredName,a.Relationship AS PatientRelationship,")
                .Add("        a.InsrdGroupName AS PatientInsuredGrpName,a.InsrdGroupNumber AS PatientInsuredGrpNum,")
                .Add("        a.VerificationDate AS PatientVerificationDate,")
                .Add("        b.PayorSer,b.PlanNumber as PayorPlanNumber,b.CompanyName AS PayorCompanyName,")
                .Add("		  b.StreetAddress1 AS PayorAddress1,b.StreetAddress2 AS PayorAddress2,")
                .Add("        b.City AS PayorCity,b.State AS PayorState,b.PostalCode AS PayorPostalCode,")
                .Add("  	  b.Phone AS PayorPhone ")
                .Add("FROM    PatientPayor a ")
                .Add("JOIN    Payor b ON b.PayorSer=a.PayorSer ")
                .Add("WHERE a.PatientSer = {0} ")
                ' LOWER makes the status test case-insensitive, so 'Active' and 'ACTIVE' both
                ' pass.
                .Add("AND     LOWER(b.ObjectStatus) = 'active' ")
            End With

            ' A null Ser gives 0, which puts PatientSer = 0 into the query.
            strSQL = String.Format(Join(strSQLBuilder.ToArray, vbNewLine), CLngNull(pdr("Ser"), 0))

            ShowSQL(strSQL)

            strSQLBuilder = Nothing

            ' The result table is created inside a Using block, so it is disposed when the block
            ' ends.
            Using dtInsurance = GarnoLio.GetRVDT(strSQL, GarnoLio.Settings, 0, 120, False)

            End Using

        Catch ex As Exception
            LogError(ex, "modPatientPull", "SaveInsuranceAria11", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Maps relationship text to a three-letter code after trimming and lowercasing it. Anything
    ''' not listed, including "" and "unknown" (only "unkn" gives UNK), becomes "OTH". There is no
    ''' handler here, so an exception goes to the caller's Catch.
    ''' </summary>
    Private Function Relationship_VarisFamily(ByVal pstrVarisRelationship As String) As String

        Select Case pstrVarisRelationship.Trim.ToLower
            Case "child"
                Return "CHD"
            Case "other"
                Return "OTH"
            Case "self"
                Return "SEL"
            Case "spouse"
                Return "SPO"
            Case "unkn"
                Return "UNK"
            Case Else
                Return "OTH"
        End Select

    End Function

    ''' <summary>
    ''' Each query row that finds a matching company fills the next coverage level, in query order.
    ''' A row whose company is missing is skipped before the level counter moves. Example: rows for
    ''' companies A (found), B (missing) and C (found) give A level 1 and C level 2.
    ''' </summary>
    Private Sub SaveInsurance_VarisFamily(ByVal pdr As DataRow, ByVal pPat As clsPatient, ByVal pProcessType As ePullType)
        Try

            Dim strSQL As String
            Dim objRow As DataRow
            Dim strNumber As String
            Dim lngInsuranceID As Long
            Dim intNextLevel As Integer = 1
            Dim dt As DataTable = Nothing
            Dim lngPatSer As Int64 = CLngNull(pdr("Ser"), 0)
            Dim strEmpStatus As String


            ' DISTINCT only removes rows that are identical in every selected column. The address
            ' lines are joined with spaces into one column; a null line counts as blank.
            strSQL = String.Format("SELECT DISTINCT p.SSN,LastName,FirstName,MiddleName, 
                RTRIM(COALESCE(a.AddressLine1,'') + ' ' + COALESCE(a.AddressLine2,'') + ' ' + COALESCE(a.AddressLine3,'')) AS AddressLine1, 
                a.CityOrTownship,a.StateOrProvince,a.PostalCode,HomePhone,WorkPhone,
                Sex,Relationship,p.PatientSer,pp.PayorSer,p.DateOfBirth, 
                pp.PolicyNumber, pyr.CompanyName, pp.InsrdGroupNumber, pyr.EffectiveDate, pyr.EndDate 
FROM PatientPayor pp 
JOIN Payor pyr ON pp.PayorSer=pyr.PayorSer 
JOIN Patient p ON pp.PatientSer=p.PatientSer 
JOIN PatientAddress pa ON pa.PatientSer=p.PatientSer 
JOIN Address a ON a.AddressSer=pa.AddressSer 
WHERE p.PatientSer={0} AND pyr.ObjectStatus = 'Active'", lngPatSer)

            dt = GarnoLio.GetRVDT(strSQL, GarnoLio.Settings, 0, 120, False)

            ' Read once before the loop, so the rows this loop adds do not switch later iterations
            ' into the update branch.
            Dim blnHadInsurance As Boolean = pPat.PatientView.DataTable_Insurance.Rows.Count > 0
            For Each row As DataRow In dt.Rows

                'Get the insurance policy number and insurance company ID from oncochart.
                strNumber = ""
                lngInsuranceID = 0
                ' The company name from the source is matched against strExternalID in the
                ' insurance lookup table; if several rows match, the first one is used.
                Dim rows() As DataRow = clsMaintTables.tblInsurance.Select("strExternalID='" & Clean(CStrNull(row("CompanyName"), "")) & "'")
                If rows.Length > 0 Then
                    strNumber = CStrNull(rows(0)("strNumber"), "")
                    lngInsuranceID = CLngNull(rows(0)("lngInsuranceID"), 0L)
                Else
                    clsSharedMethod.GarnolioLog(String.Format("Could not find the insurance, {0}, in oncochart.", CStrNull(row("CompanyName"), "")), "", "")
                    ' Continue For skips the level increment at the end of the loop, so the next
                    ' matched company takes this level.
                    Continue For
                End If

                'Create the Insurance row or get it from the table.
                objRow = Nothing
                ' A patient who had no insurance rows before this pull gets a new row for each
                ' level. Otherwise only an existing row at the current level is overwritten. A level
                ' with no row writes nothing but still uses up that level.
                If Not blnHadInsurance Then
                    objRow = pPat.PatientView.DataTable_Insurance.NewRow
                    pPat.PatientView.DataTable_Insurance.Rows.Add(objRow)
                Else
                    ' An existing row is found by its lngLevel value, so level 2 updates whichever
                    ' row currently holds level 2.
                    rows = pPat.PatientView.DataTable_Insurance.Select("lngLevel = " & intNextLevel)
                    If rows.Length > 0 Then
                        objRow = rows(0)
                    End If
                End If

                'Add the level in order of the query; primary first.
                If Not objRow Is Nothing Then
                    With objRow
                        .Item("lngPatientID") = pPat.PatientID
                        .Item("lngLevel") = intNextLevel

                        .Item("strSSN") = pPat.SSN
                        .Item("strPolicyNum") = clsSharedMethod.CStrNull(row("PolicyNumber"), "")
                        .Item("strGroupNum") = clsSharedMethod.CStrNull(row("InsrdGroupNumber"), "")
                        Dim strRelation As String

                        strRelation = clsSharedMethod.CStrNull(row("Relationship"), "").Trim.ToLower
                        ' When the subscriber is the patient, the patient's own demographics fill
                        ' the row; otherwise the subscriber columns from the query are used.
                        If strRelation = "self" Then

                            .Item("strSSN") = pPat.PatientView.SSN
                            .Item("dteDOB") = pPat.PatientView.DOB
                            .Item("strNumber") = strNumber
                            .Item("lngInsuranceID") = lngInsuranceID
                            .Item("strLastName") = pPat.PatientView.LastName
                            .Item("strFirstName") = pPat.PatientView.FirstName
                            .Item("strMiddleName") = pPat.PatientView.MiddleName
                            .Item("strAddress1") = pPat.PatientView.Address.Address1
                            .Item("strCity") = pPat.PatientView.Address.City
                            .Item("strState") = pPat.PatientView.Address.State
                            .Item("strZip") = pPat.PatientView.Address.Zip
                            .Item("strPhone") = pPat.PatientView.Address.Phone
                            .Item("strWorkOther") = pPat.PatientView.Address.WorkOther
                            .Item("strGender") = pPat.PatientView.GenderChar
                            .Item("strRelation") = "SEL"
                            ' The employer lookup depends only on the patient, so every level gets
                            ' the same status.
                            strEmpStatus = GetEmploymentStatus_VarisFamily(lngPatSer)
                            .Item("strEmploymentStatus") = strEmpStatus
                            .Item("strEmployerName") = ""
                            .Item("dteSysLog") = SysDate(clsSharedMethod.eSysDateType.DateAndTime)
                            .Item("lngUserID") = CLngNull(MyGlobals.UserID, 0L)
                            ' A null date is stored as 1/1/1900 and not left empty.
                            .Item("dteEffective") = CDateNull(row("EffectiveDate"), #1/1/1900#)
                            .Item("dteExpiration") = CDateNull(row("EndDate"), #1/1/1900#)
                            .Item("strInsAltPhone") = ""
                            .Item("strVerificationNotes") = ""
                            .Item("strSignature") = ""
                            .Item("strMaritalStatus") = pPat.PatientView.MaritalStatus
                        Else
                            .Item("strSSN") = CStrNull(row("SSN"), "")
                            .Item("dteDOB") = CDateNull(row("DateOfBirth"), #1/1/1900#)
                            .Item("strNumber") = strNumber
                            .Item("lngInsuranceID") = lngInsuranceID
                            .Item("strLastName") = CStrNull(row("LastName"), "")
                            .Item("strFirstName") = CStrNull(row("FirstName"), "")
                            .Item("strMiddleName") = CStrNull(row("MiddleName"), "")
                            .Item("strAddress1") = CStrNull(row("AddressLine1"), "")
                            .Item("strCity") = CStrNull(row("CityOrTownship"), "")
                            .Item("strState") = CStrNull(row("StateOrProvince"), "")
                            .Item("strZip") = CStrNull(row("PostalCode"), "")
                            ' Only the first character is kept, uppercased, so "female" becomes
                            ' "F" before it is converted to the enum and back to the stored
                            ' character.
                            Dim strGender As String = CStrNull(row("Sex"), "")
                            If strGender <> "" Then
                                strGender = strGender.Substring(0, 1).ToUpper
                            End If
                            Dim enmGender As clsSharedMethod.eGender = clsPatientView.GenderFromChar(strGender)
                            .Item("strGender") = clsPatientView.GenderChar(enmGender, False)
                            .Item("strPhone") = FormatPhone(CStrNull(row("HomePhone"), ""))
                            .Item("strWorkOther") = FormatPhone(CStrNull(row("WorkPhone"), ""))
                            ' Unlike the self branch, which always writes "SEL", this maps the
                            ' source text, so an unlisted value such as "parent" is stored as
                            ' "OTH".
                            .Item("strRelation") = Relationship_VarisFamily(CStrNull(row("Relationship"), ""))
                            strEmpStatus = GetEmploymentStatus_VarisFamily(lngPatSer)
                            .Item("strEmploymentStatus") = strEmpStatus
                            .Item("strEmployerName") = ""
                            .Item("dteSysLog") = SysDate(clsSharedMethod.eSysDateType.DateAndTime)
                            .Item("dteEffective") = CDateNull(row("EffectiveDate"), #1/1/1900#)
                            .Item("dteExpiration") = CDateNull(row("EndDate"), #1/1/1900#)
                            .Item("strInsAltPhone") = ""
                            .Item("strVerificationNotes") = ""
                            .Item("strSignature") = ""
                            ' Stored directly here, while the self branch passes it through
                            ' CLngNull with a default of 0.
                            .Item("lngUserID") = MyGlobals.UserID
                            .Item("strMaritalStatus") = ""
                        End If

                    End With

                End If
                intNextLevel += 1
            Next

            ' Runs once after every level has been filled, so all added and changed rows are saved
            ' together.
            RecordInsuranceChanges(pPat)

        Catch ex As Exception
            LogError(ex, "modPatientPull", "SaveInsurance_VarisFamily", "", "")
            ' Rethrown after logging so the caller sees that the insurance pull failed.
            Throw ex
        End Try
    End Sub

    ''' <summary>Saves the patient's added and changed insurance rows to tblSubscriber (both families).</summary>
    Private Sub RecordInsuranceChanges(ByVal pPat As clsPatient)
        ' GetChanges returns Nothing when no rows were added or changed, and in that case nothing
        ' is saved.
        Dim dtChanges As DataTable = pPat.PatientView.DataTable_Insurance.GetChanges
        If Not dtChanges Is Nothing Then
            ' Saves the table to tblSubscriber and returns ID pairs as "old=new" strings, which
            ' the loop below splits on "=".
            Dim lstIDPairs As List(Of String) = clsDataAccess.DataTable_RecordChanges_ReturnList(pPat.PatientView.DataTable_Insurance, "tblSubscriber", "lngSubscriberID", True, "strNumber", "strName", "blnGovernment", "strAddress1", "strCity", "strState", "strZip", "strPhone", "strWorkOther")
            For Each row As DataRow In dtChanges.Rows
                ' Only added rows are matched against the ID pairs.
                If row.RowState = DataRowState.Added Then
                    For Each strIDPair As String In lstIDPairs
                        Dim strIDs() As String = strIDPair.Split(New Char() {"="c})
                        ' IDs are compared as text. For example, the entry "-1=52" matches a
                        ' row whose lngSubscriberID is -1, and the patient's own row (not the
                        ' copy's) that still holds -1 is set to 52. A new ID that is not
                        ' numeric is stored as 0.
                        If CStrNull(row("lngSubscriberID"), "") = strIDs(0) Then
                            ' The old ID is placed unquoted into the filter, so it is compared as
                            ' a number against lngSubscriberID.
                            For Each drPatient As DataRow In pPat.PatientView.DataTable_Insurance.Select("lngSubscriberID = " & strIDs(0))
                                drPatient("lngSubscriberID") = CIntNull(strIDs(1), 0)
                            Next
                            ' The first matching pair ends the search for this row.
                            Exit For
                        End If
                    Next
                End If
            Next
        End If
    End Sub
#End Region

End Module
