' Passes the table name and data row to the SQL-building helper chosen by Settings.RVFamily and
' returns that helper's text.
Option Explicit On

Imports System
Imports System.Data
Imports System.Math
Imports System.Enum

Imports onco.business
Imports onco.presentation

Partial Module modTXLog

    Private Function GetOCTxLogInsertUpdateSQL(ByVal pTable As String, ByVal pdr As DataRow) As String
        Try
            Dim res As String = ""

            Select Case Settings.RVFamily
                Case clsSettings.eRVFamily.VarisFamily
                    res = GetOCTxLogInsertUpdateSQL_VarisFamily(pTable, pdr)
                Case clsSettings.eRVFamily.ImpacFamily
                    res = GetOCTxLogInsertUpdateSQL_ImpacFamily(pTable, pdr)
            End Select

            ' Any other RVFamily value matches no case, so an empty string is returned.
            Return res
        Catch ex As Exception
            ' A bare Throw keeps the original stack trace.
            Throw
        End Try
    End Function

End Module
