' Stand-in for onco.presentation.EMR: EMR nodes and document assignment (the vendor library cannot be had here).
' The nodes are the chart's tblEMR_Node; an assigned document is copied into the chart's document folder (EMR\<patient ID>
' beside the INI) and recorded in tblEMR_Document.
Option Strict Off
Option Explicit On

Namespace onco.presentation.EMR
    Public Class clsEMRNodes
        ''' <summary>The chart's EMR nodes (tblEMR_Node), read once per chart database and kept: rows the program adds to it stay in it.</summary>
        Public Shared ReadOnly Property DataTable_EMR_Nodes As DataTable
            Get
                Return onco.business.ChartSql.Kept("tblEMR_Node", Function() clsDataAccess.GetDT(clsDataAccess.enumDatabaseRef.Oncochart, "SELECT * FROM tblEMR_Node"))
            End Get
        End Property
    End Class

    Public Class clsEMR
        ''' <summary>
        ''' Assigns the file pFile to the patient's EMR node pNodeID: the file is copied into the patient's document folder and
        ''' a tblEMR_Document row records it. Returns the document's ID; the ID already given when this file was assigned to
        ''' this node of the patient before (nothing is assigned twice); 0 when the file, the patient or the node is missing.
        ''' The two flags and the two -1 numbers the program passes mean nothing to the stand-in.
        ''' </summary>
        Public Shared Function Apply_Assign(pFile As String, pPatient As clsPatientView, pNodeID As Integer, pDocDate As Date, pTitle As String, pNodeIDType As clsSharedMethod.eEMRNodeIDType, p7 As Boolean, p8 As Boolean, p9 As Integer, p10 As Integer, pPhysicianID As Long) As Integer
            If pPatient Is Nothing OrElse String.IsNullOrEmpty(pFile) OrElse Not File.Exists(pFile) Then Return 0
            Dim lngPatientID As Long = CLng(clsSharedMethod.CIntNull(pPatient.PatientID, 0))
            If lngPatientID <= 0 Then Return 0
            If onco.business.ChartSql.Scalar("SELECT lngNodeID FROM tblEMR_Node WHERE blnDeleted = 0 AND lngNodeID = @p0", pNodeID) Is Nothing Then Return 0

            Dim objDocID As Object = onco.business.ChartSql.Scalar("SELECT lngDocumentID FROM tblEMR_Document WHERE lngPatientID = @p0 AND lngNodeID = @p1 AND strSourcePath = @p2",
                                                                   lngPatientID, pNodeID, pFile)
            If objDocID IsNot Nothing Then Return CInt(objDocID)

            ' The copy keeps the file's name; a name already in the folder gets " (n)" added.
            Dim strFolder As String = Path.Combine(clsSharedMethod.IniFolder, "EMR", lngPatientID.ToString)
            Directory.CreateDirectory(strFolder)
            Dim strName As String = pFile.Substring(pFile.LastIndexOfAny({"\"c, "/"c}) + 1)
            Dim strTarget As String = Path.Combine(strFolder, strName)
            Dim intCopy As Integer = 0
            While File.Exists(strTarget)
                intCopy += 1
                strTarget = Path.Combine(strFolder, String.Format("{0} ({1}){2}", Path.GetFileNameWithoutExtension(strName), intCopy, Path.GetExtension(strName)))
            End While
            File.Copy(pFile, strTarget)

            Try
                Return CInt(onco.business.ChartSql.Insert("INSERT INTO tblEMR_Document (lngPatientID, lngNodeID, strTitle, dteDocument, strSourcePath, strFilePath, lngPhysicianID, dteSysLog) " &
                                                          "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", lngPatientID, pNodeID, If(pTitle, ""), pDocDate, pFile, strTarget, pPhysicianID, Now))
            Catch
                File.Delete(strTarget)
                Throw
            End Try
        End Function
    End Class

End Namespace
