Imports onco.data

Partial Module GarnoLio

    ''' <summary>
    ''' The statement that writes one row of an Impac table into its clone in the chart database: an update of the
    ''' clone's row when it is there, else an insert.
    ''' </summary>
    Public Function GetClone_InsertUpdateStatement_ForTable(pRow As DataRow, pTableName As String) As String
        Return ""
    End Function

End Module
