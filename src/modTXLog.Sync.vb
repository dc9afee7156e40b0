Imports onco.data
Imports onco.business

Partial Module modTXLog

    Public Function GetTxLogSQL_ImpacFamily(pTable As String) As String
        Return ""
    End Function

    Public Function GetFormatteddateAndTimeString_ByTable(pTable As String) As String
        Return ""
    End Function

    Public Function GetOCTxLogInsertUpdateSQL_VarisFamily(pTable As String, pRow As DataRow) As String
        Return ""
    End Function

    Public Function GetOCTxLogInsertUpdateSQL_ImpacFamily(pTable As String, pRow As DataRow) As String
        Return ""
    End Function

End Module

Public Class RvOverlapContext
    Public Sub New()
    End Sub
    Public Sub New(pOther As RvOverlapContext)
    End Sub
    Public Property SharedWhere As String
    Public Property SharedColumn As String
    Public Property SharedValue As String
    Public Property LastUpdate As Integer
End Class

Public Class TxLogTableState
    Public Sub New()
    End Sub
    Public Sub New(pOther As TxLogTableState)
    End Sub
    Public Property SharedData As RvOverlapContext
    Public Property TableScope As String
End Class

Public Class TableSyncState
    Public Sub New()
    End Sub
    Public Sub New(pOther As TableSyncState)
    End Sub
    Public Sub ProcessPrescription(pReader As clsDataAccess.OCDataReader)
    End Sub
    Public Sub ProcessRadiationHstry(pReader As clsDataAccess.OCDataReader)
    End Sub
    Public Sub ProcessRadiationRefPoint(pReader As clsDataAccess.OCDataReader)
    End Sub
    Public Sub ProcessRefPoint(pReader As clsDataAccess.OCDataReader)
    End Sub
    Public Sub ProcessRefPointHstry(pReader As clsDataAccess.OCDataReader)
    End Sub
    Public Property TableState As TxLogTableState
    Public Property Query As String
    Public Property Clients As List(Of String)
    Public Property RadHistories As List(Of Integer)
    Public Property NewDate As Date
End Class
