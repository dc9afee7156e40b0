' Stand-in for ADODB (the COM library cannot be had here): connection, command and recordset, handed on to the SQLite
' database stand-in; the connection string must name a SQLite database (Data Source=<file>). Note: the program fills its
' DataTable from the recordset with OleDbDataAdapter.Fill(DataTable, recordset), which Mono does not implement.
Option Strict Off
Option Explicit On

Namespace ADODB
    Public Class Recordset
    End Class
    Public Class RecordsetClass
        Public Property CursorLocation As CursorLocationEnum
        Public Property CursorType As CursorTypeEnum
        Public Property LockType As LockTypeEnum
        Private m_dtRows As DataTable
        ''' <summary>Runs the command on its connection's database.</summary>
        Public Sub Open(p1 As CommandClass)
            If p1.ActiveConnection Is Nothing OrElse p1.ActiveConnection.State <> 1 Then Throw New InvalidOperationException("The connection is not open.")
            m_dtRows = onco.data.clsDataAccess.GetDT_ByConnectionString(p1.ActiveConnection.ConnectionString, p1.CommandText, p1.CommandTimeout)
        End Sub
        ''' <summary>0 closed, 1 open (adStateClosed/adStateOpen).</summary>
        Public ReadOnly Property State As Object
            Get
                Return If(m_dtRows Is Nothing, 0, 1)
            End Get
        End Property
        Public Sub Close()
            m_dtRows = Nothing
        End Sub
    End Class
    Public Class ConnectionClass
        Private m_intState As Integer = 0
        Public Property ConnectionString As String
        Public Property CommandTimeout As Integer
        Public Sub Open()
            onco.data.clsDataAccess.CheckConnectionString(ConnectionString)
            m_intState = 1
        End Sub
        ''' <summary>0 closed, 1 open (adStateClosed/adStateOpen).</summary>
        Public ReadOnly Property State As Object
            Get
                Return m_intState
            End Get
        End Property
        Public Sub Close()
            m_intState = 0
        End Sub
    End Class
    Public Class CommandClass
        Public Property ActiveConnection As ConnectionClass
        Public Property CommandType As CommandTypeEnum
        Public Property CommandText As String
        Public Property CommandTimeout As Integer
    End Class
    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum
    Public Enum CursorLocationEnum
        adUseClient = 3
    End Enum
    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
    End Enum
    Public Enum LockTypeEnum
        adLockReadOnly = 1
    End Enum
End Namespace
