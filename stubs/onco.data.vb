' Stand-in for the rest of onco.data: globals, error log, modules, user settings (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    Public Class clsGlobals
        Public Sub New(pProgram As eProgram) : End Sub
        Public Property Parent As System.Windows.Forms.Form
        Public Property MDI_Client As Object
        ''' <summary>The program's folders.</summary>
        Public ReadOnly Property Path As New clsPath
        ''' <summary>The program's one global-events object.</summary>
        Public ReadOnly Property GlobalEvents As clsGlobalEvents
            Get
                Return clsGlobalEvents.GetGlobalEvents
            End Get
        End Property
        ''' <summary>The signed-in centre (the sign-in stand-in signs in to the chart's first centre).</summary>
        Public ReadOnly Property Center As clsCenter
            Get
                Return clsCenter.GetCenter(CenterID)
            End Get
        End Property
        ''' <summary>The signed-in user; the sign-in stand-in has no user store, so 0.</summary>
        Public ReadOnly Property UserID As Integer
        Public ReadOnly Property CenterAbbr As String
            Get
                Return CStrNull(Center.CenterAbbr, "")
            End Get
        End Property
        Public ReadOnly Property CenterID As Integer
            Get
                Return DefaultCenterID()
            End Get
        End Property
        ''' <summary>Stand-in only: the chart's first centre (tblCenter), 0 when there is none.</summary>
        Friend Shared Function DefaultCenterID() As Integer
            Return CIntNull(onco.business.ChartSql.Scalar("SELECT MIN(lngCenterID) FROM tblCenter"), 0)
        End Function
        Public Enum eProgram
            GARNOLIO
        End Enum
        Public Class clsPath
            ''' <summary>The folder of the program's environment: the INI's folder, where its logs are written.</summary>
            Public ReadOnly Property Environment As String
                Get
                    Return clsSharedMethod.IniFolder
                End Get
            End Property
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
        ''' <summary>Stand-in only: the paid components; none unless a test licenses one.</summary>
        Public Shared ReadOnly Property Licensed As New HashSet(Of eComponentType)
        ''' <summary>A component not paid for counts as expired.</summary>
        Public Shared Function Expired(p1 As clsModular.eComponentType) As Boolean
            Return Not Licensed.Contains(p1)
        End Function
        Public Enum eComponentType
            HybridCodeSetsEnabled
            ChargePullForSBRTCodes
            Brachy
        End Enum
    End Class
    Public Class clsUserSettings
        ''' <summary>The user's environment setting, read from the INI's [Settings] section under its name.</summary>
        Public Shared Function ReadEnvSetting(Of T)(p1 As clsUserSettings.eUserSettings) As T
            Return CTNull(Of T)(ReadIniValue("Settings", p1.ToString, "", ""), Nothing)
        End Function
        Public Enum eUserSettings
            DefaultCPTCodeSet
        End Enum
    End Class
    Public Class clsDataStageSP
        Public Enum eSpecialty
            ' A stage kind of its own that the program's course query (COALESCE(lngSpecialty, 0) <> Radiation) passes over;
            ' courses written here carry their clsSpecialty.eSpecialtyFlag (0-2) in tblStage.lngSpecialty.
            Radiation = 3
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
