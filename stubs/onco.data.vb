' Stand-in for the rest of onco.data: globals, error log, modules, user settings (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    Public Class clsGlobals
        Public Sub New(pProgram As eProgram) : End Sub
        Public Property Parent As System.Windows.Forms.Form
        Public Property MDI_Client As Object
        Public ReadOnly Property Path As clsPath
        Public ReadOnly Property GlobalEvents As clsGlobalEvents
        Public ReadOnly Property Center As clsCenter
        Public ReadOnly Property UserID As Integer
        Public ReadOnly Property CenterAbbr As String
        Public ReadOnly Property CenterID As Integer
        Public Enum eProgram
            GARNOLIO
        End Enum
        Public Class clsPath
            Public ReadOnly Property Environment As String
        End Class
    End Class
    Public Module DllDeclarations
        Public Property MyGlobals As clsGlobals
    End Module
    Public Class clsErrorLog
        ''' <summary>Appends the exception to the error log, garnolio_errors.log beside the INI.</summary>
        Public Shared Sub WriteErrorLog(pEx As Exception, pShowMessage As Boolean)
            Try
                File.AppendAllText(Path.Combine(clsSharedMethod.IniFolder, "garnolio_errors.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & pEx.ToString & Environment.NewLine)
            Catch
            End Try
        End Sub
    End Class
    Public Class clsApp
    End Class
    Public Class clsObjectRetrieval
    End Class
    Public Class clsDatabaseUtilities
    End Class
    Public Class clsSpecialty
        Public Enum eSpecialtyFlag
            Onco
            Onc
            Oncology
        End Enum
    End Class
    Public Class clsModular
        Public Shared Function Expired(p1 As clsModular.eComponentType) As Boolean : End Function
        Public Enum eComponentType
            HybridCodeSetsEnabled
            ChargePullForSBRTCodes
            Brachy
        End Enum
    End Class
    Public Class clsUserSettings
        Public Shared Function ReadEnvSetting(Of T)(p1 As clsUserSettings.eUserSettings) As T : End Function
        Public Enum eUserSettings
            DefaultCPTCodeSet
        End Enum
    End Class
    Public Class clsDataStageSP
        Public Enum eSpecialty
            Radiation
        End Enum
    End Class
End Namespace
Namespace onco.data.components
    Public Class Placeholder_components
    End Class

End Namespace
Namespace onco.data.constants
    Public Class Placeholder_constants
    End Class

End Namespace
Namespace onco.data.businessobjects
    Public Class Placeholder_businessobjects
    End Class

End Namespace
