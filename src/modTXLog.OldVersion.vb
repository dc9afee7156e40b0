' Hands a table row to whichever SQL builder matches the configured RV family, returning its
' insert or update statement.
Partial Module modTXLog

#Region "SQL functions"
    Private Function GetOCTxLogInsertUpdateSQL(pTable As String, pdr As DataRow) As String
        Try
            ' Preset so a family other than the two handled below yields an empty string.
            GetOCTxLogInsertUpdateSQL = ""

            Select Case Settings.RVFamily
                Case clsSettings.eRVFamily.Varis
                    GetOCTxLogInsertUpdateSQL = GetOCTxLogInsertUpdateSQL_VarisFamily(pTable, pdr)
                Case clsSettings.eRVFamily.Impac
                    GetOCTxLogInsertUpdateSQL = GetOCTxLogInsertUpdateSQL_ImpacFamily(pTable, pdr)
            End Select
        Catch ex As Exception
            ' A bare Throw keeps the original stack trace from the family builder.
            Throw
        End Try
    End Function
#End Region

End Module
