' Stand-in for onco.data.clsScheduleManager: appointments in the chart's schedule (tblSchedule) (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    Public Class clsScheduleManager
        Public Shared Function FindAppointmentByID(p1 As Integer) As clsScheduleManager.clsAppointment : End Function
        Public Shared Function AddNew() As clsScheduleManager.clsAppointment : End Function
        Public Shared Function GetScheduleManager(p1 As String) As clsScheduleManager : End Function
        Public Class clsAppointment
            Public ReadOnly Property ScheduledProcedures As List(Of Object)
            Public Property Canceled As Boolean
            Public Property CanceledUserID As Integer
            Public Property CanceledDate As Date
            Public Property CancelReason As String
            Public Property StartDate As Date
            Public Property EndDate As Date
            Public Property Note As String
            Public Property EditedDate As Date
            Public Property EditedUserID As Integer
            Public Property ResourceID As Integer
            Public Sub AddAdditionalResource(p1 As Integer, p2 As Integer) : End Sub
            Public Function RecordChanges(p1 As Boolean, p2 As Boolean, p3 As Boolean, p4 As Object, p5 As List(Of KeyValuePair(Of clsScheduleManager.clsAppointment, DataRow)), p6 As Boolean) As Boolean : End Function
            Public Property PatientID As Long
            Public Property PatientName As Object
            Public Property StageID As Integer
            Public Property PhysicianID As Long
            Public Property PhysicianName As String
            Public Property CenterID As Long
            Public Property IsWaiting As Boolean
            Public Property PickedUp As Boolean
            Public Property Complete As Boolean
            Public Property CreatedUserID As Integer
            Public Property Specialty As Integer
            Public Property ScheduledActivitySer As Long
            Public Property ActivityInstanceSer As Long
            Public Property OutageID As Integer
            Public Sub CancelAppointment(p1 As String, p2 As Boolean) : End Sub
            Public Property CreatedDate As Date
            Public Property SubCategoryID As Integer
            Public Property Sch_Id As Integer
            Public Property Sch_Set_Id As Integer
            Public ReadOnly Property ScheduleID As Object
        End Class
    End Class
End Namespace
