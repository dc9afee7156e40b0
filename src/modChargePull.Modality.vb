' Maps a billing CPT code to a treatment modality for a course, then records that choice.
' ParseModalityForGarnolio starts from the course's current modality and overwrites it only for
' recognised codes, consulting the diagnosis and the center's TomoOnly flag for some codes.
' SetModality takes a modality, such as the parse result, and stores it on the course. It then
' derives complexity and energy values from the same code and inserts a row into
' tblTreatmentDelivery. Is77418 and IsIMRT are plain code-membership checks used for
' classification elsewhere.
Option Strict Off
Option Explicit On

Imports Sybase.Data.AseClient
Imports onco.data
Imports onco.business
Imports onco.presentation

Partial Module modChargePull

    ''' <summary>
    ''' Returns a modality for the code without changing the course; pCourse must be non-null since
    ''' its modality seeds the result.
    ''' </summary>
    Private Function ParseModalityForGarnolio(ByVal pCPT As String, ByVal pPat As onco.presentation.clsPatient, ByVal pCourse As onco.business.clsCourse) As onco.business.clsCourse.eModality
        Try

            clsSharedMethod.GarnolioLog(String.Format("Determine the modality (if not already set) based on the CPT Code {0} ", pCPT), "", "")

            clsSharedMethod.GarnolioLog(String.Format("Modality Check CPT: {0}", pCPT), "", "")
            Dim iDiagnosis As clsOncomaint.clsOncomaint.eDiagnosisType
            ' Seeding with the current modality means any code not listed below returns the course
            ' unchanged, e.g. "99999" yields whatever the course already had.
            Dim iModality As onco.business.clsCourse.eModality = pCourse.Modality(Nothing)
            ' Upper-casing lets a lowercase "g6015" match the G-code cases; purely numeric codes
            ' are unaffected.
            Dim iCPT As String = pCPT.ToUpper

            'IMRT

            Select Case iCPT
                Case "77385"
                    'GetDiagnosis
                    System.Enum.TryParse(pCourse.GetDiagnosisID.ToString, iDiagnosis)
                    ' For 77385 only three breast diagnoses can yield Tomo, and only at a TomoOnly
                    ' center; every other diagnosis gives IMRT even at such a center.
                    Select Case iDiagnosis
                        Case clsOncomaint.clsOncomaint.eDiagnosisType.Breast_External_Beam_With_SIB_or_Boost_DI, clsOncomaint.clsOncomaint.eDiagnosisType.Breast_External_Beam_with_Accelerated_Partial_Breast_Irradiation, clsOncomaint.clsOncomaint.eDiagnosisType.Breast_Regional_Node_Irradiation
                            If MyGlobals.Center.TomoOnly = True Then
                                clsSharedMethod.GarnolioLog("Determined: Tomo", "", "")
                                iModality = onco.business.clsCourse.eModality.Tomo
                            Else
                                clsSharedMethod.GarnolioLog("Determined: IMRT", "", "")
                                iModality = onco.business.clsCourse.eModality.IMRT
                            End If
                        Case Else
                            clsSharedMethod.GarnolioLog("Determined: IMRT", "", "")
                            iModality = onco.business.clsCourse.eModality.IMRT
                    End Select


                ' These codes ignore diagnosis: TomoOnly alone picks Tomo over IMRT.
                Case "77418", "77386", "G6015"
                    If MyGlobals.Center.TomoOnly = True Then
                        clsSharedMethod.GarnolioLog("Determined: Tomo", "", "")
                        iModality = onco.business.clsCourse.eModality.Tomo
                    Else
                        clsSharedMethod.GarnolioLog("Determined: IMRT", "", "")
                        iModality = onco.business.clsCourse.eModality.IMRT
                    End If
                ' Unlike the codes above, these give IMRT even at a TomoOnly center.
                Case "0073T", "G6016"
                    clsSharedMethod.GarnolioLog("Determined: IMRT", "", "")
                    iModality = onco.business.clsCourse.eModality.IMRT
                Case "77520", "77522", "77523", "77525"
                    clsSharedMethod.GarnolioLog("Determined: Proton", "", "")
                    iModality = onco.business.clsCourse.eModality.Proton
                Case "77401", "77402", "77403", "77404", "77406", "77407", "77408", "77409", "77411", "77412", "77413", "77414", "77416", "G6003", "G6004", "G6005", "G6006", "G6007", "G6008", "G6009", "G6010", "G6011", "G6012", "G6013", "G6014"
                    clsSharedMethod.GarnolioLog("Determined: Conventional", "", "")
                    iModality = onco.business.clsCourse.eModality.Conventional
                Case "G0339", "G0340"
                    clsSharedMethod.GarnolioLog("Determined: SBRT", "", "")
                    iModality = onco.business.clsCourse.eModality.SBRT
                ' 77373 keeps SRS or SBRT if the course already has one and otherwise defaults to
                ' SBRT, e.g. a Conventional course billed 77373 becomes SBRT.
                Case "77373"
                    'must determine of SBRT or SRS
                    If pCourse.Modality(Nothing) = onco.business.clsCourse.eModality.SBRT OrElse pCourse.Modality(Nothing) = onco.business.clsCourse.eModality.SRS Then
                        iModality = pCourse.Modality(Nothing) 'already set
                    Else
                        iModality = onco.business.clsCourse.eModality.SBRT
                    End If
                    ' Logs the enum's description text rather than its name, since either SBRT or
                    ' SRS can land here.
                    clsSharedMethod.GarnolioLog("Determined: " & clsSharedMethod.GetDescription(Of onco.business.clsCourse.eModality)(iModality), "", "")

                Case "77372"
                    clsSharedMethod.GarnolioLog("Determined: SRS", "", "")
                    iModality = onco.business.clsCourse.eModality.SRS
            End Select
            ParseModalityForGarnolio = iModality
        Catch ex As Exception
            LogError(ex, "modChargePull", "ParseModalityForGarnolio", "", "")
            ' On any exception the caller gets the course's existing modality, so a failure
            ' behaves like an unrecognised code.
            ParseModalityForGarnolio = pCourse.Modality(Nothing)
        End Try
        Exit Function
    End Function
    ''' <summary>
    ''' Stores pMod on the course, writes one delivery row for the code, and logs and swallows
    ''' errors.
    ''' </summary>
    Private Sub SetModality(ByVal pMod As onco.business.clsCourse.eModality, ByVal pCPT As String, ByVal pPat As onco.presentation.clsPatient, ByVal pCourse As clsCourse)
        Try
            Dim iSql As String = String.Empty
            ' These defaults are what gets inserted for codes with no case below, e.g. 77401,
            ' 0073T or the proton codes.
            Dim iEnergy As onco.business.clsCourse.eEnergy = onco.business.clsCourse.eEnergy.none
            Dim iComplexity As onco.business.clsCourse.eComplexity = onco.business.clsCourse.eComplexity.Basic

            ' Assigning before the Select matters: the 77373 branch reads the course modality, so
            ' it sees pMod rather than the previous value.
            pCourse.Modality(Nothing) = pMod

            ' Codes are compared exactly as passed, without the upper-casing done in
            ' ParseModalityForGarnolio.
            Select Case pCPT
                ' Each CPT code is paired with a G-code, and the three bands share one layout: the
                ' band sets complexity 0, 1 or 2, and position within the band sets energy 8, 2,
                ' 3, 4. For example, 77408 gives complexity 1 and energy 2.
                Case "77402", "77403", "77404", "77406", "G6003", "G6004", "G6005", "G6006"
                    iComplexity = 0
                    Select Case pCPT
                        Case "77402", "G6003"
                            iEnergy = 8
                        Case "77403", "G6004"
                            iEnergy = 2
                        Case "77404", "G6005"
                            iEnergy = 3
                        Case "77406", "G6006"
                            iEnergy = 4
                    End Select
                Case "77407", "77408", "77409", "77411", "G6007", "G6008", "G6009", "G6010"
                    iComplexity = 1
                    Select Case pCPT
                        Case "77407", "G6007"
                            iEnergy = 8
                        Case "77408", "G6008"
                            iEnergy = 2
                        Case "77409", "G6009"
                            iEnergy = 3
                        Case "77411", "G6010"
                            iEnergy = 4
                    End Select
                Case "77412", "77413", "77414", "77416", "G6011", "G6012", "G6013", "G6014"
                    iComplexity = 2
                    Select Case pCPT
                        Case "77412", "G6011"
                            iEnergy = 8
                        Case "77413", "G6012"
                            iEnergy = 2
                        Case "77414", "G6013"
                            iEnergy = 3
                        Case "77416", "G6014"
                            iEnergy = 4
                    End Select
                ' The IMRT/Tomo codes set only complexity, chosen by TomoOnly, so energy stays
                ' none.
                Case "77418", "77385", "77386", "G6015", "G6016"
                    If MyGlobals.Center.TomoOnly Then
                        iComplexity = 6
                    Else
                        iComplexity = 4
                    End If
                Case "G0339", "G0340"
                    iComplexity = 7
                    Select Case pCPT
                        Case "G0339"
                            iEnergy = 9
                        Case "G0340"
                            iEnergy = 10
                    End Select
                Case "77373"
                    'SBRT v SRS
                    If pCourse.Modality(Nothing) = onco.business.clsCourse.eModality.SRS Then
                        iComplexity = 8
                        iEnergy = 13
                    Else
                        iComplexity = 7
                        iEnergy = 11
                    End If
                Case "77372"
                    iComplexity = 8
                    iEnergy = 12
            End Select

            clsSharedMethod.GarnolioLog(String.Format("Energy: {0}", iEnergy.ToString), "", "")
            clsSharedMethod.GarnolioLog(String.Format("Complexity: {0}", iComplexity.ToString), "", "")

            ' Doubling apostrophes keeps a quote inside the CPT value from ending the SQL string
            ' literal; both date columns take the same SysNow value type.
            iSql = "INSERT INTO tblTreatmentDelivery (lngPatientID,lngStageID,dteEffective,strCPT,lngComplexity,lngEnergy,dteSysLog) " & vbCrLf & _
                 String.Format("VALUES ({0},{1},'{2}','{3}',{4},{5},'{6}')", pPat.PatientID, pCourse.StageID, clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.OncoValues), Replace(pCPT, "'", "''"), clsSharedMethod.CIntNull(iComplexity, 0), clsSharedMethod.CIntNull(iEnergy, 0), clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.OncoValues))


            ShowSQL(iSql)
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.OncoData, iSql, clsDataAccess.SQLExecutionType.NonQuery, -1, True, False)
            pCourse.Modality(Nothing) = pMod

        Catch ex As Exception
            ' The course modality has already been set at this point, so a failed insert leaves
            ' the course changed but with no delivery row.
            LogError(ex, "modChargePull", "SetModality", "", "")
        End Try
        Exit Sub
    End Sub

    ''' <summary>
    ''' Matches the codes that can resolve to Tomo in ParseModalityForGarnolio. G6016 and 0073T
    ''' are not included.
    ''' </summary>
    Private Function Is77418(ByVal pstrCPT As String) As Boolean
        ' Codes outside the list leave the return value at its default False; matching is
        ' case-sensitive.
        Select Case pstrCPT
            Case "77418", "77385", "77386", "G6015"
                Is77418 = True
        End Select

    End Function
    ''' <summary>
    ''' True for every code that ParseModalityForGarnolio can map to IMRT, regardless of the
    ''' TomoOnly setting, so it also covers the codes that become Tomo at a TomoOnly center.
    ''' </summary>
    Private Function IsIMRT(ByVal pstrCPT As String) As Boolean
        Select Case pstrCPT
            Case "77418", "0073T" '0073T maps to IMRT 
                IsIMRT = True
            Case "77385", "77386", "G6015", "G6016"
                IsIMRT = True
        End Select
    End Function


End Module
