' Stand-in for onco.data.clsGlobalEvents: messages between the program's parts (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    Public Class clsGlobalEvents
        Public Shared Function GetGlobalEvents() As clsGlobalEvents : End Function
        Public Sub SendMessage(p1 As clsScheduleManager.clsAppointment, p2 As MessageEventArgs.GlobalTableMessageEventArgs) : End Sub
        Public Enum eMessageType
            GlobalScheduleUpdated
        End Enum
    End Class
    Public Class MessageEventArgs
        Public Class GlobalTableMessageEventArgs
            Inherits System.EventArgs
            Public Sub New(pMessageType As clsGlobalEvents.eMessageType, pTable As DataTable) : End Sub
        End Class
    End Class
End Namespace
