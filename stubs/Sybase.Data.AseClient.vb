' Stand-in for Sybase.Data.AseClient (the vendor library cannot be had here): the ASE client, handed on to the SQLite
' database stand-in; the connection string it is given must name a SQLite database (Data Source=<file>).
Option Strict Off
Option Explicit On

Namespace Sybase.Data.AseClient
    Public Class AseConnection
        Friend ReadOnly ConnectionString As String
        Private m_eState As ConnectionState = ConnectionState.Closed
        Public Sub New(pConnectionString As String)
            ConnectionString = pConnectionString
        End Sub
        Public Sub Open()
            onco.data.clsDataAccess.CheckConnectionString(ConnectionString)
            m_eState = ConnectionState.Open
        End Sub
        Public Sub Close()
            m_eState = ConnectionState.Closed
        End Sub
        Public ReadOnly Property State As ConnectionState
            Get
                Return m_eState
            End Get
        End Property
    End Class
    Public Class AseCommand
        Friend ReadOnly CommandText As String
        Friend ReadOnly Connection As AseConnection
        Public Sub New(pCommandText As String, pConnection As AseConnection)
            CommandText = pCommandText
            Connection = pConnection
        End Sub
        Public Property CommandTimeout As Integer
    End Class
    Public Class AseDataAdapter
        Private ReadOnly m_oCommand As AseCommand
        Public Sub New(pSelectCommand As AseCommand)
            m_oCommand = pSelectCommand
        End Sub
        ''' <summary>Runs the command's SQL and adds its rows to pTable; returns the number of rows.</summary>
        Public Function Fill(pTable As DataTable) As Integer
            If m_oCommand.Connection Is Nothing OrElse m_oCommand.Connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("The connection is not open.")
            Using dt As DataTable = onco.data.clsDataAccess.GetDT_ByConnectionString(m_oCommand.Connection.ConnectionString, m_oCommand.CommandText, m_oCommand.CommandTimeout)
                pTable.Merge(dt, False, MissingSchemaAction.Add)
                Return dt.Rows.Count
            End Using
        End Function
    End Class
End Namespace
