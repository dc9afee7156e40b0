' Stand-in for onco.data.clsGlobalEvents: messages between the program's parts (the vendor library cannot be had here).
' The program has one global-events object (GetGlobalEvents); SendMessage hands a message to every handler of its
' GlobalMessage event (a calendar window, a test), in the sender's thread.
Option Strict Off
Option Explicit On

Namespace onco.data
    Public Class clsGlobalEvents
        Private Shared ReadOnly m_oGlobalEvents As New clsGlobalEvents

        ''' <summary>Stand-in only: raised by SendMessage with the object the message is about and the message.</summary>
        Public Event GlobalMessage(pSender As Object, e As MessageEventArgs.GlobalTableMessageEventArgs)

        Public Shared Function GetGlobalEvents() As clsGlobalEvents
            Return m_oGlobalEvents
        End Function

        Public Sub SendMessage(p1 As clsScheduleManager.clsAppointment, p2 As MessageEventArgs.GlobalTableMessageEventArgs)
            RaiseEvent GlobalMessage(p1, p2)
        End Sub

        Public Enum eMessageType
            GlobalScheduleUpdated
        End Enum
    End Class
    Public Class MessageEventArgs
        ''' <summary>A message of one type about the rows of a table (for GlobalScheduleUpdated: the tblSchedule rows saved).</summary>
        Public Class GlobalTableMessageEventArgs
            Inherits System.EventArgs
            Public ReadOnly Property MessageType As clsGlobalEvents.eMessageType
            Public ReadOnly Property Table As DataTable
            Public Sub New(pMessageType As clsGlobalEvents.eMessageType, pTable As DataTable)
                MessageType = pMessageType
                Table = pTable
            End Sub
        End Class
    End Class
End Namespace
