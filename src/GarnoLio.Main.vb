Partial Module GarnoLio

    ''' <summary>
    ''' The start: the instance checks and globals, the sign-in, the RV databases of the INI, then the main window.
    ''' </summary>
    Public Sub Main()
        PreLaunch()
        Application.EnableVisualStyles()
        LaunchApplication()
        LoadBridgeSettings()
        Application.Run(MDIMain)
    End Sub

End Module
