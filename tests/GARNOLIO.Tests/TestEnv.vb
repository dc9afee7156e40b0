Imports System.ComponentModel
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A test's own folder: an INI written by the test, its chart database (made by the stand-in from ChartSchema.sql)
''' and RV databases made from the shipped sample scripts or the test's own SQL.
''' </summary>
Public Class TestEnv
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "garnolio-test-" & Guid.NewGuid.ToString("N"))

    ''' <summary>Writes the INI; "{dir}" in it stands for the test's folder. Then loads the RV databases and sets the globals as the start does.</summary>
    Public Sub New(pIni As String)
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "ONCOchart.ini"), pIni.Replace("{dir}", Folder))
        clsSharedMethod.IniFile = Path.Combine(Folder, "ONCOchart.ini")
        GarnoLio.LoadBridgeSettings()
        ' The program's globals, shared with the data library, as PreLaunch sets them.
        GarnoLio.MyGlobals = New clsGlobals(clsGlobals.eProgram.GARNOLIO)
        onco.data.DllDeclarations.MyGlobals = GarnoLio.MyGlobals
    End Sub

    ''' <summary>An RV database file in the folder, from a shipped script (e.g. "SampleAria.sql") and/or SQL of the test.</summary>
    Public Function MakeRV(pFile As String, ParamArray pScripts() As String) As String
        Dim strConn As String = "Data Source=" & Path.Combine(Folder, pFile)
        Using oConn As New SqliteConnection(strConn)
            oConn.Open()
            For Each strScript As String In pScripts
                Dim strShipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strScript)
                Using oCmd As New SqliteCommand(If(File.Exists(strShipped), File.ReadAllText(strShipped), strScript), oConn)
                    oCmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return strConn
    End Function

    ''' <summary>Runs the program's cycle once, as the main window's worker does.</summary>
    Public Sub RunCycle()
        MDIMain.RunCycle(New BackgroundWorker With {.WorkerSupportsCancellation = True})
    End Sub

    ''' <summary>Runs the cycle once under the culture named pCulture, then restores the thread's own.</summary>
    Public Sub RunCycle(pCulture As String)
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(pCulture)
        Try
            RunCycle()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

    Public Function Chart(pSQL As String) As DataTable
        Return clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.Oncochart, pSQL)
    End Function

    ''' <summary>The first column of a chart query's rows, joined by ",".</summary>
    Public Function ChartList(pSQL As String) As String
        Return String.Join(",", Chart(pSQL).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Function

    Public Function Log() As String
        Return If(File.Exists(clsSharedMethod.LogFile), File.ReadAllText(clsSharedMethod.LogFile), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
