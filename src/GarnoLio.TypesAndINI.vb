' Reads program settings from several INI sections through the clsSharedMethod readers, and
' declares the enum and structures used with them. Each reader catches any exception, logs it
' through LogError and returns a fixed fallback instead of throwing. The Boolean RV reader builds
' on the string RV reader, so per-database section selection is handled in one place.
Imports ONCOBusiness = ONCO.BUSINESS
Imports ADODB
Imports Sybase.Data.AseClient
Imports ONCO.DATA

Partial Module GarnoLio
    Enum ePullIdentifier
        RV
        OC
    End Enum

    Structure OBErrors
        Dim strEx As String
        Dim strStackTrace As String
        Dim strModuleName As String
        Dim strRoutine As String
        Dim strErl As String
        Dim strMessage As String
    End Structure

    Structure structAdditionalCPTProcedure
        Public Property Procedure As ONCO.BUSINESS.clsProcedures.eProcedureLookupID
        Public Property UserDefinedProcedureID As Integer
    End Structure


#Region "Run-once Keys"
    ''' <summary>
    ''' Reads from the "garnolio" section; if an exception occurs it returns False even when
    ''' pDefault is True.
    ''' </summary>
    Public Function GarnolioReadINI_Boolean(ByVal pKey As String, Optional ByVal pDefault As Boolean = False) As Boolean
        Try
            Dim iniVal As Boolean = False
            iniVal = clsSharedMethod.ReadIniValueBln("garnolio", pKey, pDefault, "")

            Return iniVal
        Catch ex As Exception
            LogError(ex, "GARNOLIO", "GarnolioReadINI_Setting", "", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' pDBID selects the section: 0 reads "garnolio-rv", 1 reads "garnolio-rv1", and 3 reads
    ''' "garnolio-rv3". A negative pDBID skips both branches and returns pDefault unchanged. An
    ''' exception returns Nothing instead.
    ''' </summary>
    Public Function GarnolioReadINI_RV(ByVal pKey As String, Optional ByVal pDefault As String = "", Optional ByVal pDBID As Integer = 0) As String
        Try
            Dim iniVal As String
            iniVal = pDefault

            If pDBID = 0 Then
                iniVal = clsSharedMethod.ReadIniValue("garnolio-rv", pKey, pDefault, "")
            ElseIf pDBID > 0 Then
                If pDBID = 1 Then
                    ' An empty default is passed here so a missing key shows up as "" and the
                    ' fallback chain below can run.
                    iniVal = clsSharedMethod.ReadIniValue("garnolio-rv1", pKey, "", "")
                    ' Only database 1 falls back to the shared "garnolio-rv" section, then to
                    ' pDefault; database IDs above 1 read their own section with pDefault and
                    ' never consult the shared one.
                    If iniVal = "" Then iniVal = clsSharedMethod.ReadIniValue("garnolio-rv", pKey, "", "")
                    If iniVal = "" Then iniVal = pDefault
                Else
                    iniVal = clsSharedMethod.ReadIniValue("garnolio-rv" & pDBID, pKey, pDefault, "")
                End If
            End If

            Return iniVal
        Catch ex As Exception
            LogError(ex, "GARNOLIO", "GarnolioReadINI_RV", "", "")
            Return Nothing
        End Try
    End Function


    Public Function GarnolioReadINI_RV_Boolean(ByVal pKey As String, Optional ByVal pDefault As Boolean = False, Optional ByVal pDBID As Integer = 0) As Boolean
        Try
            Dim iniVal As Boolean = False
            ' pDefault is passed as the text "True" or "False", so a missing key comes back as
            ' that text. CBoolNull then turns it into the Boolean result, with False given as its
            ' fallback argument.
            iniVal = clsSharedMethod.CBoolNull(GarnolioReadINI_RV(pKey, pDefault.ToString, pDBID), False)

            Return iniVal
        Catch ex As Exception
            LogError(ex, "GARNOLIO", "GarnolioReadINI_RV_Setting", "", "Returning False")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing key returns "", while an exception returns Nothing, so callers may see either
    ''' value.
    ''' </summary>
    Public Function GarnolioReadINI_Runonce(ByVal pKey As String) As String
        Try
            Return clsSharedMethod.ReadIniValue("garnolio_runonce", pKey, "", "")
        Catch ex As Exception
            LogError(ex, "GarnoLio", "GarnolioReadINI_Runonce", "", "")
            Return Nothing
        End Try

    End Function
    Public Function GarnolioReadINI_Runonce_Setting(ByVal pKey As String) As Boolean
        Try
            Return clsSharedMethod.CBoolNull(clsSharedMethod.ReadIniValueBln("garnolio_runonce", pKey, False, ""), False)
        Catch ex As Exception
            LogError(ex, "GarnoLio", "GarnolioReadINI_Runonce_Setting", "", "")
            Return False
        End Try
    End Function

    Public Function GarnolioReadINI_RVImport(Of T)(ByVal pKey As String, Optional ByVal pDefault As T = Nothing) As T
        Try
            Dim iniVal As String = clsSharedMethod.ReadIniValue("garnolio_rvimport", pKey, "", "")

            If iniVal = "" Then
                Return pDefault
            End If
            ' An empty value never reaches CTNull. For example, asking for Integer with pDefault 5
            ' and no key returns 5.
            Return clsSharedMethod.CTNull(Of T)(iniVal, pDefault)
        Catch ex As Exception
            ' No Return follows, so after logging the caller receives the default of T, not
            ' pDefault.
            LogError(ex, "GarnoLio", "GarnolioReadINI_RVImport", "", "")
        End Try
    End Function

#End Region

End Module
