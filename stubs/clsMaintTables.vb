' Stand-in for onco.data.clsMaintTables: the chart's maintenance tables (users, resources, insurance, hospitals, centres) (the vendor library cannot be had here).
Option Strict Off
Option Explicit On

Namespace onco.data
    ''' <summary>
    ''' The chart's maintenance tables. Tables the program adds rows to and saves (tblPhysicianReferring,
    ''' tblResource_Procedure) are read once and kept until refreshed; the look-up tables are read on each use.
    ''' </summary>
    Public Class clsMaintTables
        Private Shared Function ReadTable(pTable As String) As DataTable
            Dim dt As DataTable = onco.business.ChartSql.Table("SELECT * FROM " & pTable)
            dt.TableName = pTable
            Return dt
        End Function
        Private Shared Function KeptTable(pTable As String) As DataTable
            Return onco.business.ChartSql.Kept(pTable, Function() onco.business.ChartSql.TableToEdit(pTable, "SELECT * FROM " & pTable))
        End Function

        Public Shared ReadOnly Property tblResource_Procedure As DataTable
            Get
                Return KeptTable("tblResource_Procedure")
            End Get
        End Property
        Public Shared ReadOnly Property tblInpatientHospital As DataTable
            Get
                Return ReadTable("tblInpatientHospital")
            End Get
        End Property
        Public Shared ReadOnly Property tblInsurance As DataTable
            Get
                Return ReadTable("tblInsurance")
            End Get
        End Property
        ''' <summary>Kept: the program adds new physicians to it and saves it with DataTable_RecordChanges.</summary>
        Public Shared ReadOnly Property tblPhysicianReferring As DataTable
            Get
                Return KeptTable("tblPhysicianReferring")
            End Get
        End Property
        ''' <summary>The user's name from tblUser: "First Last" whatever the name type (the chart keeps no middle name for users).</summary>
        Public Shared Function tblUser_GetName(pUserID As Long, pNameType As clsSharedMethod.eNameType) As String
            Dim dr As DataRow = onco.business.ChartSql.FirstRow("SELECT * FROM tblUser WHERE lngUserID = @p0", pUserID)
            If dr Is Nothing Then Return ""
            Return (CStrNull(dr("strFirst"), "") & " " & CStrNull(dr("strLast"), "")).Trim
        End Function
        ''' <summary>The tblCenter row of the centre with this abbreviation (strCenterAbbr), Nothing when there is none.</summary>
        Public Shared Function tblCenter_Row(pCenterKey As String) As DataRow
            Return onco.business.ChartSql.FirstRow("SELECT * FROM tblCenter WHERE strCenterAbbr = @p0", pCenterKey)
        End Function
        Public Shared Sub tblResource_Procedure_RecordChanges()
            clsDataAccess.DataTable_RecordChanges(tblResource_Procedure, "tblResource_Procedure", "lngProcedureID", True, Nothing)
        End Sub
        ''' <summary>Reads tblResource_Procedure again at its next use.</summary>
        Public Shared Sub tblResource_Procedure_Refresh()
            onco.business.ChartSql.Forget("tblResource_Procedure")
        End Sub
        Public Shared Sub tblSchedule_Clean() : End Sub
    End Class
End Namespace
