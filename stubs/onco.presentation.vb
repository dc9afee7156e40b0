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
        Public Shared Sub SendONCOCHARTMessage(p1 As String, p2 As Object, p3 As List(Of Integer)) : End Sub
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
