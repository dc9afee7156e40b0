Imports System.ComponentModel
Imports onco.data

''' <summary>
''' The main window: an MDI container listing the RV databases of the INI, showing GarnolioStatus, and running the
''' pull cycle once at start and then every Timer_Interval, on a BackgroundWorker.
''' </summary>
Public Class MDIMain
    Inherits Form

    Public oGlobalEvents As clsGlobalEvents
    Private WithEvents bgwCycle As New BackgroundWorker With {.WorkerSupportsCancellation = True}
    Private WithEvents tmrCycle As New Timer
    Private WithEvents tmrStatus As New Timer With {.Interval = 1000}
    Private ReadOnly lvwDatabases As New ListView With {.Dock = DockStyle.Top, .View = View.Details, .Height = 120, .FullRowSelect = True}
    Private ReadOnly lblStatus As New ToolStripStatusLabel
    Private Shared ReadOnly m_dctLastImport As New Dictionary(Of Integer, Date)

    Public Sub New()
        Text = "GARNOLIO"
        IsMdiContainer = True
        Size = New Drawing.Size(720, 420)
        For Each strColumn As String In {"RVID", "RV", "System", "Family", "Disabled"}
            lvwDatabases.Columns.Add(strColumn, 120)
        Next
        Dim stsMain As New StatusStrip
        stsMain.Items.Add(lblStatus)
        Controls.Add(lvwDatabases)
        Controls.Add(stsMain)
    End Sub

    Public ReadOnly Property MDIClient As MdiClient
        Get
            Return Controls.OfType(Of MdiClient)().FirstOrDefault
        End Get
    End Property

    Private Sub MDIMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        For Each oSet As clsSettings In GarnoLio.AllSettings
            lvwDatabases.Items.Add(New ListViewItem({oSet.RVID.ToString, oSet.RV, oSet.RVSystem.ToString, oSet.RVFamily.ToString, oSet.Disable.ToString}))
        Next
        If GarnoLio.Timer_Interval > 0 Then
            tmrCycle.Interval = GarnoLio.Timer_Interval
            tmrCycle.Start()
        End If
        tmrStatus.Start()
        If GarnoLio.AllSettings.Count > 0 Then bgwCycle.RunWorkerAsync()
    End Sub

    Private Sub tmrCycle_Tick(sender As Object, e As EventArgs) Handles tmrCycle.Tick
        If Not bgwCycle.IsBusy Then bgwCycle.RunWorkerAsync()
    End Sub

    Private Sub tmrStatus_Tick(sender As Object, e As EventArgs) Handles tmrStatus.Tick
        lblStatus.Text = GarnoLio.GarnolioStatus
    End Sub

    Private Sub bgwCycle_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgwCycle.DoWork
        RunCycle(bgwCycle)
    End Sub

    Private Sub MDIMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        bgwCycle.CancelAsync()
    End Sub

    ''' <summary>
    ''' One cycle: for each RV database that is not disabled, each job its settings switch on. An error of one job is
    ''' logged and the next job runs.
    ''' </summary>
    Public Shared Sub RunCycle(pWorker As BackgroundWorker)
        For Each oSet As clsSettings In GarnoLio.AllSettings
            If pWorker.CancellationPending Then Exit For
            oSet.ResetCachedSettings()
            GarnoLio.Settings = oSet
            clsDataAccess.CurrentRVID = oSet.RVID
            oSet.MyBackgroundWorker = pWorker
            If oSet.Disable Then Continue For

            If Not oSet.ImportOnly Then
                RunJob(oSet, "patient pull", oSet.GetpatientFromRV, AddressOf modPatientPull.PullPatients)
                RunJob(oSet, "charge pull", oSet.ProcessTXChargesFromRV, AddressOf modChargePull.PullCharges)
                RunJob(oSet, "schedule pull", oSet.GetScheduleFromRV, AddressOf modSchedulePull.PullSchedule)
                RunJob(oSet, "file pull", oSet.PullPatientFiles, AddressOf modFilePull.PullFiles)
                RunJob(oSet, "treatment-log synch", oSet.TransTXLogFromRV, Sub() modTXLog.SynchAria11TreatmentLog(modTXLog.GetTxLogTables()))
                ' Once a day, from the start time on; the routine stores its date when it found work.
                RunJob(oSet, "non-delivered procedures", oSet.NonDeliveredProcedures.Count > 0 _
                       AndAlso clsSettings.NonDeliveredProceduresStartTime <> clsSharedMethod.NULLDATE _
                       AndAlso clsSharedMethod.SysNow >= clsSettings.NonDeliveredProceduresStartTime _
                       AndAlso GarnoLio.GetPreviousCaptureDate(clsSettings.eCapturedDates.NonDeliveredProcedures).Date < Today,
                       AddressOf modChargePull.ProcessNonDeliveredProcedures)
            End If

            ' The Impac tables are cloned between the first and last import times, at most once per ImportTimeBuffer
            ' minutes; the first import of the day looks back a day (p_blnAMSynch).
            Dim tsNow As TimeSpan = clsSharedMethod.SysNow.TimeOfDay
            ' (An empty ImportTableNames is one "" entry; each RV database keeps its own last import time.)
            Dim dteLastImport As Date = If(m_dctLastImport.ContainsKey(oSet.RVID), m_dctLastImport(oSet.RVID), Date.MinValue)
            If oSet.ImportTableNames.Exists(Function(s) s.Trim <> "") AndAlso Not oSet.SuppressImport AndAlso tsNow >= oSet.FirstImportTimeStart _
                AndAlso tsNow <= oSet.LastImportTimeStart AndAlso clsSharedMethod.SysNow >= dteLastImport.AddMinutes(oSet.ImportTimeBuffer) Then
                Dim blnAMSynch As Boolean = dteLastImport.Date < Today
                m_dctLastImport(oSet.RVID) = clsSharedMethod.SysNow
                RunJob(oSet, "Impac table import", True, Sub() GarnoLio.StartImpacTableImport(blnAMSynch))
            End If
        Next
        GarnoLio.GarnolioStatus = "Cycle finished " & Now.ToString("g") & "; next in " & GarnoLio.Timer_Interval \ 60000 & " min."
    End Sub

    Private Shared Sub RunJob(pSet As clsSettings, pJob As String, pSwitch As Boolean, pRoutine As Action)
        If Not pSwitch OrElse pSet.MyBackgroundWorker.CancellationPending Then Return
        GarnoLio.GarnolioStatus = String.Format("RV database {0} ({1}): {2}", pSet.RVID, pSet.RV, pJob)
        clsSharedMethod.GarnolioLog("Begin " & pJob & " for RV database " & pSet.RVID & " (" & pSet.RV & ")")
        Try
            pRoutine()
        Catch ex As Exception
            GarnoLio.LogError(ex, "MDIMain", pJob)
        End Try
    End Sub

End Class
