' Stand-in for Sybase.Data.AseClient: the ASE client, handed on to the SQLite engine (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace Sybase.Data.AseClient
    Public Class AseConnection
        Public Sub New(pConnectionString As String) : End Sub
        Public Sub Open() : End Sub
        Public Sub Close() : End Sub
        Public ReadOnly Property State As ConnectionState
    End Class
    Public Class AseCommand
        Public Sub New(pCommandText As String, pConnection As AseConnection) : End Sub
        Public Property CommandTimeout As Integer
    End Class
    Public Class AseDataAdapter
        Public Sub New(pSelectCommand As AseCommand) : End Sub
        Public Function Fill(pTable As DataTable) As Integer : End Function
    End Class
End Namespace
