' Stand-in for onco.presentation: shared globals, messages and sign-in (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.presentation
    Public Module DllDeclarations
        Public Property MyGlobals As clsGlobals
    End Module
    Public Class frmMain
        Inherits System.Windows.Forms.Form
    End Class
    Public Class ucMessageCompose
        ''' <summary>Sends a chart message: it is kept in tblMessage for each recipient user.</summary>
        Public Shared Sub SendONCOCHARTMessage(pSubject As String, pText As Object, pRecipients As List(Of Integer))
            For Each intUserID As Integer In pRecipients
                onco.business.ChartSql.Exec("INSERT INTO tblMessage (lngUserID, strSubject, strMessage) VALUES (@p0, @p1, @p2)", intUserID, pSubject, pText)
            Next
        End Sub
    End Class

End Namespace

Namespace onco.presentation
    ''' <summary>Stand-in for the sign-in: there is no user store here, so every start is let in.</summary>
    Public Module modLaunchApp
        Public Sub InitAppUserIniValues()
        End Sub

        Public Function ExecuteLogin(pShowDialog As Boolean, pAutoLogin As Boolean) As Boolean
            Return True
        End Function
    End Module
End Namespace
