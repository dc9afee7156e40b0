' Logs charge-pull progress and works out a course's treatment modality from a CPT code, storing
' the result as rows in tblTreatmentDelivery. GetCurrentModality derives a candidate modality with
' ParseModalityForGarnolio, keeps the course's existing modality when delivery rows already exist
' and disagree, and, only when the PullModality setting is on, calls SetModality to insert a new
' row whose complexity and energy come from the same CPT. CheckCurrentModality_VarisFamily later
' compares a computed CPT with the newest stored row. The CPT list builders produce
' comma-separated, single-quoted codes, and the count helpers query charge and field history
' tables through GetRVDT and GetFieldValue_RV. The Print helpers only format text for GarnolioLog.
Imports onco.business
Imports onco.data
Imports onco.presentation

Partial Module modChargePull

    ''' <summary>
    ''' Returns the CPT of the most recent delivery row for the course's patient and stage, which
    ''' wins over pstrCPT when they differ. For example, computed "77412" against stored "77413"
    ''' logs a mismatch and returns "77413".
    ''' </summary>
    Private Function CheckCurrentModality_VarisFamily(pPat As clsPatient, pstrCPT As String, pCourse As clsCourse) As String
        Try
            Dim strResult As String = ""
            Dim strDBCPT As String = ""

            'QUESTION: Though, modality collection is inherently different since in this situation code is radonly, if the Center's stage table 
            '          CPT code does not match up with what GarnoLio calculated, should we add a different record to reflect the difference?

            Dim strSql As String = String.Format("SELECT TOP 1 strCPT FROM tblTreatmentDelivery WHERE lngPatientID={0} AND lngStageID={1} ORDER BY dteEffective DESC ",
                                                 pCourse.PatientID,
                                                 pCourse.StageID)

            GarnoLio.ShowSQL(strSql)

            ' TOP 1 with ORDER BY dteEffective DESC picks the latest effective row. A null or
            ' empty table, or a null strCPT, leaves strDBCPT empty.
            Using dt As DataTable = clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.ONCOLOG_DAT, strSql)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        strDBCPT = clsSharedMethod.CStrNull(dt.Rows(0)("strCPT"))
                    End If
                End If
            End Using

            ' With no stored CPT neither branch runs, so the function returns an empty string, not
            ' pstrCPT.
            If strDBCPT <> "" Then
                If strDBCPT <> pstrCPT Then
                    clsSharedMethod.GarnolioLog(String.Format("CheckModality:The calculated value of {0} does not match with {1}. Returning {1}", pstrCPT, strDBCPT))
                    strResult = strDBCPT
                Else
                    clsSharedMethod.GarnolioLog("CheckModality: Match")
                    strResult = pstrCPT
                End If

            End If

            Return strResult
        Catch ex As Exception
            ' Only on an exception does the caller get its own CPT back.
            LogError(ex, "modChargePull", "CheckCurrentModality", , String.Format("Returning the CPT passed in as the parameter {0}", pstrCPT))
            Return pstrCPT
        End Try
    End Function

    ''' <summary>
    ''' Logs either a block describing the chosen course or, when pCourse is Nothing, a note that no
    ''' stage entry matched pFoundStageID. Errors are logged and swallowed.
    ''' </summary>
    Private Sub PrintCourseHeaderMessage(pFoundStageID As Integer, pCourse As clsCourse)
        Try
            If Not pCourse Is Nothing Then
                ' {0} is a line break and each {1} a tab, so every field starts on its own line
                ' indented by five tabs.
                Dim strMessage As String = "{0}{1}{1}{1}{1}{1}Using Course:  {0}{1}{1}{1}{1}{1}Stage ID:   {2}{0}{1}{1}{1}{1}{1}Status:     {3}{0}{1}{1}{1}{1}{1}Staged Date:{4}{0}{1}{1}{1}{1}{1}EOT Marked  {5}{0}"
                clsSharedMethod.GarnolioLog(String.Format(strMessage, vbNewLine, vbTab, pFoundStageID, pCourse.Status.ToString, pCourse.StageDate, pCourse.EOTDaily))
            Else
                clsSharedMethod.GarnolioLog(String.Format("Could not find a stage table entry for the stage id {0}. Moving to the next record.", pFoundStageID))
            End If
        Catch ex As Exception
            clsSharedMethod.GarnolioLog(String.Format("PrintCourseHeaderMessage: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' The message type is compared in lower case, so "InvalidStatus" and "EOT" both match. Any
    ''' other type logs nothing.
    ''' </summary>
    Private Sub PrintCourseStatusMessage(pMessageType As String,
                                          pPrimaryID As String,
                                          Optional pPatientStatus As clsCourse.eStageStatus = clsCourse.eStageStatus.StageStatusUndefined,
                                          Optional pEOTDate As Date = #12:00:00 AM#)
        Try
            Select Case pMessageType.ToLower
                Case "invalidstatus"
                    clsSharedMethod.GarnolioLog(
                        String.Format("This patient's current status is {0} and the center does not allow processing of treatments for patients that are not active. Please contact TELTEBEX support in order to change this setting.", pPatientStatus.ToString))
                Case "eot"
                    clsSharedMethod.GarnolioLog(
                        String.Format("This patient was marked EOT as of {0} and will not be processed.", pEOTDate))
            End Select
        Catch ex As Exception
            clsSharedMethod.GarnolioLog(String.Format("PrintCourseStatusMessage: {0} : {1}{2}", ex.Message, vbNewLine, pMessageType))
        End Try
    End Sub

    ''' <summary>
    ''' Has no Try block, so a failure inside GarnolioLog reaches the caller.
    ''' </summary>
    Private Sub PrintVarisFamilyChargePullHeader(pSessionSer As Long,
                                                 pCPT As String,
                                                 pTreatmentDate As DateTime)
        Dim strMessage As String = "{0}{1}|**********Processing Session: {2}     **********|{0}{1}**********CPT Code: {3} ON Date: {4}**********{0}"

        clsSharedMethod.GarnolioLog(String.Format(strMessage,
                                                    vbNewLine,
                                                    vbTab,
                                                    pSessionSer,
                                                    pCPT,
                                                    pTreatmentDate))
    End Sub

    ''' <summary>
    ''' For example, 3 and 10 log "|#########Record 3 of 10 Total#########|".
    ''' </summary>
    Private Sub PrintChargePullStatusMessage(pCurrentOfTotal As Integer,
                                             pTotalOfRecords As Integer)
        clsSharedMethod.GarnolioLog(String.Format("|#########Record {0} of {1} Total#########|", pCurrentOfTotal, pTotalOfRecords))
    End Sub

    ''' <summary>
    ''' Prints the fields, areas, energy and method used for a CPT calculation as indented log
    ''' lines.
    ''' </summary>
    Private Sub PrintCalculationParameters(pFields As Integer,
                                                  pAreas As Integer,
                                                  pEnergy As Integer,
                                                  pMethod As String)
        'PRIQ00024414
        'This method will print the information regarding the parameters in which are used to calculate the CPT code. 
        'This information is a nice touch in helping resolve diagnosing an incorrect CPT generation for a record and to be written to the log file.

        Dim slistBody As New List(Of String)
        Dim strResult As String = ""

        With slistBody
            .Add("{0}{0}{0}Calculation Parameters")
            .Add("{0}{0}{0}Fields : {1}")
            .Add("{0}{0}{0}Areas  : {2}")
            .Add("{0}{0}{0}Energy : {3}")
            .Add("{0}{0}{0}Method : {4}")
            .Add(" ")
        End With

        ' The lines are joined first so that a single Format call fills the placeholders across
        ' all of them. {0} is a tab repeated three times, so pFields = 2 yields a line of three
        ' tabs and "Fields : 2". The final " " entry ends the block with an almost blank line.
        strResult = String.Format(String.Join(vbNewLine, slistBody.ToArray),
                                  vbTab,
                                  pFields,
                                  pAreas,
                                  pEnergy,
                                  pMethod)

        clsSharedMethod.GarnolioLog(strResult)

    End Sub

#Region "Modality"

    ''' <summary>
    ''' Loads the treating center and logs its weekly management flag and two center options between
    ''' rows of 30 asterisks. Any failure, including one from loading the center, logs only "NO RUN"
    ''' under the name ShowCenterWTMSettingsTestingMessage and is not rethrown.
    ''' </summary>
    Private Sub PrintCenterWTMSettingsTestingMessage(pTreatingCenterID As Long)
        'PRIQ00030299
        'In order to produce the proper CPT codes, checks the center settings on the Weekly Treatment Management Module. 
        ''       These conditions were lastest updated with PRIQ00021387.

        Try

            Using objCenter As clsCenter = clsCenter.GetCenter(clsSharedMethod.CIntNull(pTreatingCenterID))

                ' The one-character string "*" is converted to a Char, giving a run of 30
                ' asterisks.
                clsSharedMethod.GarnolioLog(New String("*", 30))

                With objCenter
                    clsSharedMethod.GarnolioLog(String.Format("WeeklyManagement      :{0}", .WeeklyManagement))
                    clsSharedMethod.GarnolioLog(String.Format("WTMComments           :{0}", .ReadCenterOption("WTMComments")))
                    clsSharedMethod.GarnolioLog(String.Format("WTMUseFirstFXDate     :{0}", .ReadCenterOption("WTMUseFirstFXDate")))
                End With

                clsSharedMethod.GarnolioLog(New String("*", 30))

            End Using

        Catch ex As Exception
            clsSharedMethod.GarnolioLog("ShowCenterWTMSettingsTestingMessage:NO RUN")
        End Try

    End Sub

    ''' <summary>
    ''' Appends the UserReqCPTs INI value after the default list with one comma between them. For
    ''' example, a base ending in "'0073T'" and a user value "'77999'" give "...,'0073T','77999'".
    ''' </summary>
    Private Function GetFullCPTList() As String
        Try
            Dim strBase As String = GetDefaultCPTSelectList()
            Dim strUserIniValue As String = clsSharedMethod.CStrNull(GarnoLioReadINI_RV("UserReqCPTs"))
            Dim strResult As String = ""

            ' The user value is appended verbatim, with no quoting, trimming or removal of
            ' duplicates. To match the base entries it must already be written as single-quoted,
            ' comma-separated codes.
            If strUserIniValue <> "" Then
                Dim strBucket As New List(Of String)
                With strBucket
                    .Add(strBase)
                    .Add(strUserIniValue)
                End With
                strResult = clsSharedMethod.CStrNull(String.Join(",", strBucket.ToArray))
            Else
                strResult = strBase
            End If

            Return strResult

        Catch ex As Exception
            ' Errors are logged under the name GetCPTInStringList and then rethrown, so callers
            ' see the failure.
            LogError(ex, "modChargePull", "GetCPTInStringList")
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds the default CPT list: 15 fixed codes, then optional codes chosen by four Settings
    ''' flags. With every flag off the list has exactly 15 entries. With only AllowPort and
    ''' AllowSBRT on, it ends "...,'0073T','77417','G0339','G0340'", which is 18 entries.
    ''' </summary>
    Private Function GetDefaultCPTSelectList() As String

        Try
            'PRIQ00017386
            'center has UseVarisFamily,  /AllowPort center no /AllowBlock center no
            'previous sb cpts from ONCOLOG: 77401,77402,77407,77412,80022,77280,0073T         
            'USEALLVARIAN = FALSE :We're basically cutting off the codes that are at this point non-integral to our day to day billing. 
            '                      77402, 77407 & 77412  were missing in the CPT codes and 80022 which is the tomo tx code.
            '                      You should expect 77401,77403,77404,77406,77408,77409,77411,77413,77414,77416,77418,0073T  for this case.
            Dim slistBucket As New List(Of String)
            Dim strResult As String = ""
            Dim bAllowPort As Boolean = clsSharedMethod.CBoolNull(GarnoLio.GarnolioReadINI_RV_Setting("AllowPort", True))
            Dim bAllowBlock As Boolean = clsSharedMethod.CBoolNull(GarnoLio.GarnolioReadINI_RV_Setting("AllowBlock", True))

            With slistBucket
                ' Each code carries its own single quotes, so the joined string already reads as a
                ' list of SQL string literals.
                .Add("'77401'")
                .Add("'77402'")
                .Add("'77403'")
                .Add("'77404'")
                .Add("'77406'")
                .Add("'77407'")
                .Add("'77408'")
                .Add("'77409'")
                .Add("'77411'")
                .Add("'77412'")
                .Add("'77413'")
                .Add("'77414'")
                .Add("'77416'")
                .Add("'77418'")
                .Add("'0073T'")
            End With

            ' Optional codes are appended after the fixed ones, always in the order port, block,
            ' ISO dose, SBRT.
            If Settings.AllowPort Then
                slistBucket.Add("'77417'")
            End If

            If Settings.AllowBlock Then
                slistBucket.Add("'77280'")
            End If

            If Settings.AllowISODose Then
                slistBucket.Add("'77315'")
            End If

            If Settings.AllowSBRT Then
                slistBucket.AddRange(New String() {"'G0339'", "'G0340'"})
            End If

            strResult = String.Join(",", slistBucket.ToArray)
            Return strResult

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the modality to use for a course on a date and, when allowed, records it. The
    ''' candidate modality comes from the CPT. If no delivery row exists on or before pdteDate, that
    ''' candidate is returned. If rows exist and the candidate differs from pCourse.Modality, the
    ''' course's modality is returned and nothing is written. Only the presence of rows matters;
    ''' their columns are never read. For example, a Conventional course with CPT 77418 at a center
    ''' that is not TomoOnly returns Conventional when rows exist. When no rows exist it returns
    ''' IMRT and, if PullModality is on, inserts a row.
    ''' </summary>
    Public Function GetCurrentModality(pPat As clsPatient,
                                       pdteDate As DateTime,
                                       pCPT As String,
                                       pCourse As clsCourse) As clsCourse.eModality

        Try

            ' Patient ID, stage ID and pdteDate are formatted straight into the statement, and the
            ' date uses its default string conversion inside quotes.
            Dim strSQl As String = String.Format("SELECT * FROM tblTreatmentDelivery WHERE lngPatientID = {0} AND lngStageID = {1} AND dteEffective <= '{2}' ORDER BY dteEffective DESC",
                                 pPat.PatientID,
                                 pCourse.StageID,
                                 pdteDate)


            Using dt As DataTable = clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.ONCOLOG_DAT, strSQl)
                Dim bOK As Boolean = True
                Dim eMod As clsCourse.eModality = ParseModalityForGarnolio(pCPT, pPat, pCourse)

                If dt Is Nothing Then
                    clsSharedMethod.GarnolioLog(String.Format("There is no modality set for this patient and course with an effective date range less than {0}. GarnoLio will return the modality {1}", pdteDate, eMod))
                ElseIf dt.Rows.Count < 1 Then
                    clsSharedMethod.GarnolioLog(String.Format("There is no modality set for this patient and course with an effective date range less than {0}. GarnoLio will return the modality {1}", pdteDate, eMod))
                ElseIf eMod <> pCourse.Modality() Then
                    clsSharedMethod.GarnolioLog(String.Format("The patient's modality has already been set to {0}. GarnoLio will not update this value.", pCourse.Modality()))
                    eMod = pCourse.Modality()
                    bOK = False
                End If

                ' PullModality defaults to False, so without that INI setting nothing is ever
                ' written. bOK is False only in the mismatch branch.
                If GarnolioReadINI_RV_Setting("PullModality", False) AndAlso bOK Then
                    clsSharedMethod.GarnolioLog("This center has opted to have GarnoLio set the modality for patient their patients.")
                    SetModality(eMod, pCPT, pPat, pCourse)
                End If

                Return eMod

            End Using

        Catch ex As Exception
            ' On any error the course's current modality is returned, and SetModality may or may
            ' not have run.
            LogError(ex, "modChargePull", "GetCurrentModality")
            Return pCourse.Modality
        End Try

    End Function

    ''' <summary>
    ''' Maps a CPT to a modality, starting from the course's current modality. Codes not listed,
    ''' such as 77417 or 77280, return that modality unchanged. Lowercasing lets "0073T" match
    ''' "0073t". A Nothing pCPT makes ToLower throw, and the catch then returns the course modality.
    ''' </summary>
    Private Function ParseModalityForGarnolio(pCPT As String,
                                                pPat As clsPatient,
                                                pCourse As clsCourse) As clsCourse.eModality

        Try
            clsSharedMethod.GarnolioLog(String.Format("Determine the modality (if not already set) based on the CPT Code {0} ", pCPT))

            'Settings are not stored anywhere. We are now trying to emulate the same ONCOLOG functions with these settings. When the program starts/center has been chosen, it should read the db to see what settings there are.

            clsSharedMethod.GarnolioLog(String.Format("Modality Check CPT: {0}", pCPT))
            Dim eBase As clsCourse.eModality = pCourse.Modality

            Select Case pCPT.ToLower
                Case "77418"
                    ' 77418 is the only code whose modality depends on the center: Tomo when the
                    ' center is TomoOnly, otherwise IMRT.
                    If MyGlobals.Center.TomoOnly Then
                        clsSharedMethod.GarnolioLog("Determined: Tomo")
                        eBase = clsCourse.eModality.Tomo
                    Else
                        clsSharedMethod.GarnolioLog("Determined: IMRT")
                        eBase = clsCourse.eModality.IMRT
                    End If
                Case "0073t"
                    clsSharedMethod.GarnolioLog("Determined: IMRT")
                    eBase = clsCourse.eModality.IMRT
                Case "77520", "77522", "77523", "77525"
                    clsSharedMethod.GarnolioLog("Determined: Proton")
                    eBase = clsCourse.eModality.Proton
                Case "77401", "77402", "77403", "77404", "77406", "77407", "77408", "77409", "77411", "77412", "77413", "77414", "77416"
                    clsSharedMethod.GarnolioLog("Determined: Conventional")
                    eBase = clsCourse.eModality.Conventional
            End Select

            Return eBase

        Catch ex As Exception
            LogError(ex, "modChargePull", "ParseModalityForGarnolio")
            Return pCourse.Modality

        End Try

    End Function

    ''' <summary>
    ''' Sets the course's modality and inserts a tblTreatmentDelivery row with a complexity and
    ''' energy derived from the CPT. Errors are logged and swallowed, so GetCurrentModality still
    ''' returns its modality even if the insert fails.
    ''' </summary>
    Private Sub SetModality(pMod As clsCourse.eModality,
                            pCPT As String,
                            pPat As clsPatient,
                            pCourse As clsCourse)

        Dim strSQL As String = ""
        Dim eEnergy As clsCourse.eEnergy = clsCourse.eEnergy.eNA
        Dim eComplex As clsCourse.eComplexity = clsCourse.eComplexity.eC1
        Try

            ' Set before the insert, so the in-memory course already holds pMod even when the
            ' insert throws.
            pCourse.SetModality(pMod)

            'FIRST PASS AT EMULATING RADONLY BEHAVIOR

            'RadOnly determines energy and complexity before calculating CPT code
            'Modality >> complexity >> energy. Then complexity >> CPT code.

            'Here we have determined modality at present. Now we should calculate energy and complexity
            'Get Energy
            Select Case pCPT
                ' The four conventional groups form a grid. 77402–77406 are complexity C1,
                ' 77407–77411 are C2 and 77412–77416 are C3. Within each group the four codes map
                ' in turn to eNone, e40, e60 and e10, so 77409 gives eC2 and e60. The match is
                ' case-sensitive and exact, unlike ParseModalityForGarnolio. Any code outside
                ' these cases, 77401 included, keeps the defaults eC1 and eNA.
                Case "77402", "77403", "77404", "77406" 'Complexity
                    eComplex = clsCourse.eComplexity.eC1
                    If pCPT = "77402" Then
                        eEnergy = clsCourse.eEnergy.eNone
                    ElseIf pCPT = "77403" Then
                        eEnergy = clsCourse.eEnergy.e40
                    ElseIf pCPT = "77404" Then
                        eEnergy = clsCourse.eEnergy.e60
                    ElseIf pCPT = "77406" Then
                        eEnergy = clsCourse.eEnergy.e10
                    End If
                Case "77407", "77408", "77409", "77411"
                    eComplex = clsCourse.eComplexity.eC2
                    If pCPT = "77407" Then
                        eEnergy = clsCourse.eEnergy.eNone
                    ElseIf pCPT = "77408" Then
                        eEnergy = clsCourse.eEnergy.e40
                    ElseIf pCPT = "77409" Then
                        eEnergy = clsCourse.eEnergy.e60
                    ElseIf pCPT = "77411" Then
                        eEnergy = clsCourse.eEnergy.e10
                    End If
                Case "77412", "77413", "77414", "77416"
                    eComplex = clsCourse.eComplexity.eC3
                    If pCPT = "77412" Then
                        eEnergy = clsCourse.eEnergy.eNone
                    ElseIf pCPT = "77413" Then
                        eEnergy = clsCourse.eEnergy.e40
                    ElseIf pCPT = "77414" Then
                        eEnergy = clsCourse.eEnergy.e60
                    ElseIf pCPT = "77416" Then
                        eEnergy = clsCourse.eEnergy.e10
                    End If
                ' For 77418 only the complexity is set, and the energy stays eNA. The choice
                ' between eCTomo and e3Level3 follows the same TomoOnly switch that
                ' ParseModalityForGarnolio uses, so the two methods agree on that code.
                Case "77418" 'Treatment Radiology
                    'We already know that Tomo or IMRT/IViewGT would imply that the patient is only using one energy.
                    'We cannot mix energies (no 40 and 60).
                    If MyGlobals.Center.TomoOnly Then
                        eComplex = clsCourse.eComplexity.eCTomo
                    Else
                        eComplex = clsCourse.eComplexity.e3Level3
                    End If
            End Select

            clsSharedMethod.GarnolioLog(String.Format("Energy: {0}", clsSharedMethod.CStrNull(eEnergy.ToString)))
            clsSharedMethod.GarnolioLog(String.Format("Complexity: {0}", clsSharedMethod.CStrNull(eComplex.ToString)))

            ' Both dteEffective and dteSysLog take the current system time, so this row becomes
            ' the newest for CheckCurrentModality. It also becomes visible to GetCurrentModality
            ' queries dated at or after now. The enums are stored as their integer values, and
            ' single quotes in the CPT are doubled.
            strSQL = "INSERT INTO tblTreatmentDelivery (lngPatientID,lngStageID,dteEffective,strCPT,lngComplexity,lngEnergy,dteSysLog) " & _
                     vbNewLine & "VALUES ({0},{1},'{2}','{3}',{4},{5},'{6}')"
            strSQL = String.Format(strSQL,
                                   pPat.PatientID,
                                   pCourse.StageID,
                                   clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.DateTime),
                                   Replace(pCPT, "'", "''"),
                                   clsSharedMethod.CIntNull(eComplex),
                                   clsSharedMethod.CIntNull(eEnergy),
                                   clsSharedMethod.SysNow(clsSharedMethod.eSysDateType.DateTime))

            ShowSQL(strSQL)
            clsDataAccess.SQLExecCmd(clsDataAccess.enumDatabaseRef.ONCOLOG_DAT, strSQL)
            ' Sets the same modality a second time, after the insert has succeeded.
            pCourse.SetModality(pMod)

        Catch ex As Exception
            LogError(ex, "modChargePull", "SetModality")
        End Try
    End Sub

#End Region

#Region "SQL Utilities for Varis Family"


    ''' <summary>
    ''' Counts charges for a patient on one day whose code matches the CPT or the IMRT identifier.
    ''' Only the two RVSystem values listed build a query. For any other system slist stays empty,
    ''' so the statement text passed to GetRVDT is empty.
    ''' </summary>
    Private Function GetRVTreatmentCountOnDay(pPat_ID1 As Long,
                                              pDate As DateTime,
                                              pCPT As String,
                                              Optional pIMRTIdentifier As String = "") As Integer

        Try
            Dim strSQL As String = ""
            Dim slist As New List(Of String)
            Dim intResult As Integer = 0
            Dim strCalculatedCPT As String = ""
            Dim strIMRTIdentifier As String = clsSharedMethod.CStrNull(GarnoLioReadINI_RV("IMRTIdentifier", "IMRT Tx"))

            Select Case Settings.RVSystem
                Case clsSettings.eRVSystem.ARIA8, clsSettings.eRVSystem.ARIA10

                    With slist
                        .Add("SELECT    COUNT(*) AS TreatmentCount ")
                        .Add("FROM      Charge cg ")
                        .Add("LEFT JOIN CPT     c ON cg.HSP_Code=c.HSP_Code ") 'added 6.8 bill code support
                        .Add("WHERE     cg.Pat_ID1={0} ")
                        .Add("AND       cg.Proc_Date='{1}' ")

                        'need to support both kinds of billing by letting IMRT on since new code 77418 counts as IMRT
                        If pIMRTIdentifier.ToLower = "imrt tx" Or pCPT = "77418" Then
                            ' Chosen when the caller passes "IMRT Tx" in any case, or when the CPT
                            ' is 77418. The match is then on the lowercased HSP_Code against the
                            ' IMRTIdentifier INI value, which defaults to "IMRT Tx" and becomes
                            ' "imrt tx". The caller's identifier acts only as a switch; the
                            ' matched text always comes from the INI value.
                            .Add("AND        LOWER(c.HSP_Code)='{2}' ")
                            strCalculatedCPT = strIMRTIdentifier.ToLower
                        Else
                            ' Otherwise the charge's CPT_Code must equal pCPT with surrounding
                            ' spaces trimmed.
                            .Add("AND        c.CPT_Code='{2}' ")
                            strCalculatedCPT = pCPT.Trim
                        End If
                    End With

                Case Else
            End Select

            ' pDate is reduced to yyyy-MM-dd, so its time of day plays no part in the match.
            strSQL = String.Format(String.Join(vbNewLine, slist.ToArray),
                                   pPat_ID1,
                                   Format(pDate, "yyyy-MM-dd"),
                                   strCalculatedCPT.Replace("'", "''"))

            ShowSQL(strSQL)

            Using rdt As DataTable = GetRVDT(strSQL, Settings)
                If Not rdt Is Nothing Then
                    If rdt.Rows.Count > 0 Then
                        ' A missing table or missing row leaves the count at 0. Errors are logged
                        ' and rethrown.
                        intResult = clsSharedMethod.CIntNull(rdt.Rows(0)("TreatmentCount"))
                    End If
                End If
            End Using

            Return intResult

        Catch ex As Exception
            LogError(ex, "modChargePull", "GetRVTreatmentCountOnDay")
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Counts the treatment field history rows of one session, joined to Field on RadiationSer,
    ''' whose MUpGy is above 0 and ActualMU above 10. For example, three fields with positive MUpGy
    ''' and ActualMU of 5, 12 and 40 give 2. Errors are rethrown without logging.
    ''' </summary>
    Private Function GetFieldCount(pSessionSer As Long) As Integer
        Try
            Dim slist As New List(Of String)
            Dim strSQL As String = ""
            Dim intResult As Integer = 0

            With slist
                .Add("SELECT   COUNT(*) FieldCount ")
                .Add("FROM     TreatmentFieldHstry t ")
                .Add("JOIN     Field f ON f.RadiationSer=t.RadiationSer ")
                .Add("WHERE    t.SessionSer={0} ")
                .Add("AND      MUpGy>0 ")
                .Add("AND      ActualMU>10 ")
            End With

            strSQL = String.Format(String.Join(vbNewLine, slist.ToArray),
                                   pSessionSer)
            ShowSQL(strSQL)

            ' The value is read by the column alias FieldCount, so the alias in the SELECT must
            ' stay in step with this name.
            intResult = clsSharedMethod.CIntNull(GetFieldValue_RV("FieldCount", strSQL, Settings))

            Return intResult

        Catch ex As Exception
            Throw

        End Try

    End Function

#End Region

End Module
