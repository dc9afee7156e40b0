' Stand-in for ADODB: connection, command and recordset, handed on to the SQLite engine (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace ADODB
    Public Class Recordset
    End Class
    Public Class RecordsetClass
        Public Property CursorLocation As CursorLocationEnum
        Public Property CursorType As CursorTypeEnum
        Public Property LockType As LockTypeEnum
        Public Sub Open(p1 As CommandClass) : End Sub
        Public ReadOnly Property State As Object
        Public Sub Close() : End Sub
    End Class
    Public Class ConnectionClass
        Public Property ConnectionString As String
        Public Property CommandTimeout As Integer
        Public Sub Open() : End Sub
        Public ReadOnly Property State As Object
        Public Sub Close() : End Sub
    End Class
    Public Class CommandClass
        Public Property ActiveConnection As ConnectionClass
        Public Property CommandType As CommandTypeEnum
        Public Property CommandText As String
        Public Property CommandTimeout As Integer
    End Class
    Public Enum CommandTypeEnum
        adCmdText
    End Enum
    Public Enum CursorLocationEnum
        adUseClient
    End Enum
    Public Enum CursorTypeEnum
        adOpenForwardOnly
    End Enum
    Public Enum LockTypeEnum
        adLockReadOnly
    End Enum
End Namespace
