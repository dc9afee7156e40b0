' Copies scanned patient documents from a file share into patient EMR records. PullFiles
' dispatches on the configured system family. Either the follow-up schedule or an encounter date
' range then picks distinct source patient IDs. For each patient, GetPatientsFiles queries the
' document objects, BuildPatientPath finds the folder on disk, and DropFIleInPatientsEMR attaches
' each existing file. Each file goes under a child node named after its document type, below a
' parent node taken from the system setting. Node lookups and new nodes both use the shared
' clsEMRNodes.DataTable_EMR_Nodes table, so new rows are appended to the same table that later
' lookups search.
Imports onco.data
Imports onco.data.clsSharedMethod
Imports onco.data.clsDataAccess
Imports onco.presentation


Module modFilePull

	''' <summary>
	''' Entry point for the pull. Only the Impac family is handled; any other family falls through
	''' the Select and does nothing.
	''' </summary>
	Public Sub PullFiles()
		Try
			Select Case Settings.RVFamily
				Case clsSettings.eRVFamily.ImpacFamily
					PullPatientFiles_ImpacFamily()
			End Select

		Catch ex As Exception
			' Errors are logged and then rethrown, so the caller still sees the failure.
			LogError(ex, "modFilePull", "PullFiles", "", "")
			Throw
		End Try
	End Sub

	''' <summary>
	''' The follow-up setting wins when both flags are on; if neither is set, no files are pulled.
	''' </summary>
	Private Sub PullPatientFiles_ImpacFamily()
		If Settings.FilePullFollowUp Then
			PullPatients_ScheduledFollowUp_ImpacFamily()
		ElseIf Settings.FilePullEncounter Then
			PullPatients_ByEncounterDate()
		End If
	End Sub

    ''' <summary>
    ''' Runs GetPatientsFiles over a list of source ID and patient pairs, showing any exception in a
    ''' message box instead of logging it.
    ''' </summary>
    Public Sub Test()
        Try
            Dim pat_list As New List(Of KeyValuePair(Of Long, onco.presentation.clsPatient))

            For Each item In pat_list
                GetPatientsFiles(item.Key, item.Value)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.ToString)

        End Try
    End Sub

	''' <summary>
	''' Pulls files for every patient who has an object whose encounter date lies in the configured
	''' range.
	''' </summary>
	Private Sub PullPatients_ByEncounterDate()
		Try
			If Settings.EncounterDateRange = "" Then
				GarnolioLog("No encounter date range was specified for the patient file pull.", "", "")
				Exit Sub
			End If
			'Split the results in case needed
			Dim dateras() As String = Settings.EncounterDateRange.Split("|")

			' Split always yields at least one element, so the Case 1 and Case 2 arms cover the
			' usual inputs. "A|B" becomes the range A to B.
			Select Case dateras.Length
				Case 1
					' A single date is the start of a range with no end.
					dateras = {dateras(0), "9999-12-31"}
				Case 2
					GarnolioLog($"Importing files for the encounter date range: {dateras(0)} to {dateras(1)}", "", "")

				Case Else
					If dateras.Length < 1 Then
						GarnolioLog("There is no date range specified in the INI. The routine will exit.", "", "")
						Exit Sub
					End If
					If dateras.Length > 2 Then
						GarnolioLog("There are too many dates specified in the INI. The routine will exit.", "", "")
						Exit Sub
					End If
			End Select

			' Both bounds are inclusive here, unlike the follow-up query. Single quotes in the
			' configured dates are doubled so the literals stay intact inside the SQL string.
			Dim sqlString As String = String.Format("SELECT DISTINCT Pat_ID1 {0}" &
					   "FROM           [Object] o {0}" &
					   "WHERE           Encounter_DtTm>='{1}' {0}" &
					   "AND             Encounter_DtTm<='{2}' {0}" &
					   "AND             Version = 0",
					   vbCrLf, dateras(0).Replace("'", "''"), dateras(1).Replace("'", "''"))

			Using rvdt As DataTable = GetRVDT(sqlString, Settings, 0, 120, False)
				If rvdt IsNot Nothing Then
					For Each dr As DataRow In rvdt.Rows
						' The source patient ID is mapped in two steps, first to a mapping ID and
						' then to the local patient ID, before the patient is loaded. A null
						' Pat_ID1 is passed on as 0.
						Dim PatMid As String = GetMappingIDFromSer(CLngNull(dr.Item("Pat_ID1"), 0L), clsSettings.eRVFamily.ImpacFamily, Settings.RVIDField, False)
						Dim pOncochartID As Integer = GetPatientIDFromMappingID(PatMid, Settings.OncochartIDField, settings.OncochartIDFieldBU)
						Dim pat As clsPatient = clsPatient.GetPatient(pOncochartID, False)
						If GetPatientsFiles(CLngNull(dr.Item("Pat_ID1"), 0L), pat) Then
							GarnolioLog("Successfully pulled files for the patient {0}", CStrNull(dr.Item("Pat_ID1"), ""), "")
						Else
							GarnolioLog("Failed pulling files for the patient {0}", CStrNull(dr.Item("Pat_ID1"), ""), "")
						End If
					Next
				End If
			End Using

		Catch ex As Exception
			' Errors here are logged and swallowed rather than rethrown, so PullFiles returns
			' normally even when this pull fails.
			LogError(ex, "modFilePull", "PullPatients_ByEncounterDate", "", "")
		End Try
	End Sub

	''' <summary>
	''' Same flow as the encounter pull, but patients are chosen by appointment date in the Schedule
	''' table.
	''' </summary>
	Private Sub PullPatients_ScheduledFollowUp_ImpacFamily()
		Try
			Dim daterange As String = settings.FUDaterange
			If daterange = "" Then
				GarnolioLog("No date range was specified for the Follow Up Patient file pull.", "", "")
				Exit Sub
			End If
			'Split the results in case needed
			Dim dateras() As String = daterange.Split("|")

			Select Case dateras.Length
				Case 1
					' A single date is the start of a range with no end.
					dateras = {dateras(0), "9999-12-31"}
				Case 2
					GarnolioLog($"Importing files for followup patients for the date range: {dateras(0)} to {dateras(1)}", "", "")

				' Unlike the encounter pull, this branch only logs and does not exit, so execution
				' continues to the query below.
				Case Else
					If dateras.Length < 1 Then
						GarnolioLog("There is no date range specified in the INI", "", "")
					ElseIf dateras.Length > 2 Then
						GarnolioLog("There are too many dates specified in the INI", "", "")
					End If
			End Select

			' The start bound is exclusive (>) and the end bound is inclusive (<=), so
			' appointments exactly at the start date are left out.
			Dim sqlString As String = $"SELECT DISTINCT Pat_ID1 {vbCrLf}" &
					   $"FROM   Schedule s {vbCrLf}" &
					   $"WHERE  App_DtTm > '{dateras(0).Replace("'", "''")}' AND App_DtTm <= '{dateras(1).Replace("'", "''")}' {vbCrLf}" &
					   $"AND    Version = 0 "

			Using rvdt As DataTable = GetRVDT(sqlString, Settings, 0, 120, False)
				If rvdt IsNot Nothing Then
					For Each dr As DataRow In rvdt.Rows
						Dim PatMid As String = GetMappingIDFromSer(CLngNull(dr.Item("Pat_ID1"), 0L), clsSettings.eRVFamily.ImpacFamily, Settings.RVIDField, False)
						Dim pOncochartID As Integer = GetPatientIDFromMappingID(PatMid, Settings.OncochartIDField, settings.OncochartIDFieldBU)
						Dim pat As clsPatient = clsPatient.GetPatient(pOncochartID, False)
						If GetPatientsFiles(CLngNull(dr.Item("Pat_ID1"), 0L), pat) Then
							GarnolioLog("Successfully pulled files for the patient {0}", CStrNull(dr.Item("Pat_ID1"), ""), "")
						Else
							GarnolioLog("Failed pulling files for the patient {0}", CStrNull(dr.Item("Pat_ID1"), ""), "")
						End If
					Next
				End If
			End Using
		Catch ex As Exception
			LogError(ex, "modFilePull", "PullPatients_ScheduledFollowUp_ImpacFamily", "", "")
			' Rethrows, so the error also reaches PullFiles, which logs it a second time and
			' rethrows.
			Throw
		End Try

	End Sub

	''' <summary>
	''' Returns True once the query completes, even when files or folders are missing; it returns
	''' False only when an exception escapes. Rows come newest object first.
	''' </summary>
	Private Function GetPatientsFiles(ByVal pPat_ID1 As Long, pPat As clsPatient) As Boolean
		Try
			' A null scan file name falls back to Settings.GenericFileName, and a null DocType
			' falls back to 44. The inner join to Prompt keeps only document types listed in the
			' esc7 group.
			Dim sqlString As String = $"SELECT    c.Pat_ID1,d.IDA,(CONVERT(VARBINARY(4),c.Pat_ID1)) AS HexedPatID,b.Filenum AS SequenceFolder,{vbCrLf}" &
					   $"          a.OFN_ID,a.OBJ_ID,a.PageNumber,COALESCE(a.eSCANFilename,'{Settings.GenericFileName.Replace("'", "''")}') AS FileName,b.Plan_Name,b.Plan_Description,e.[Text],{vbCrLf}" &
					   $"          COALESCE(b.DocType,44) AS DocType,COALESCE(TotalLines,-1) AS TotalLines,b.Encounter_DtTm AS EncounterDate {vbCrLf}" &
					   $"FROM      [Object]     b {vbCrLf}" &
					   $"LEFT JOIN ObjFilenames a ON a.OBJ_ID=b.OBJ_ID {vbCrLf}" &
					   $"JOIN      Patient      c ON b.Pat_ID1=c.Pat_ID1 {vbCrLf}" &
					   $"JOIN      Ident        d ON d.Pat_ID1=c.Pat_ID1 {vbCrLf}" &
					   $"JOIN      Prompt       e ON b.Doctype=e.Enum {vbCrLf}" &
					   $"WHERE     e.PGroup = 'esc7' {vbCrLf}" &
		       $"AND       b.Pat_ID1={pPat_ID1} {vbCrLf}" &
		       $"ORDER BY  b.OBJ_ID DESC "

			Using rvdt As DataTable = GetRVDT(sqlString, Settings, 0, 120, False)
				If rvdt IsNot Nothing Then
					For Each dr As DataRow In rvdt.Rows
						' The folder comes from the numeric ID and the sequence number. An empty
						' result means no candidate folder existed, and that row is skipped with a
						' log entry.
						Dim fpath As String = BuildPatientPath(CLngNull(dr.Item("Pat_ID1"), 0L), dr.Item("HexedPatID"), CIntNull(dr.Item("SequenceFolder"), 0))
						Dim cpath As String = $"{fpath}\{CStrNull(dr.Item("FileName"), "")}"
						If fpath <> "" Then
							Dim title As String = ""
							'Test of the file exists
							If IO.File.Exists(cpath) Then
								' A null encounter date maps to 1/1/1900, which is then treated as
								' missing and replaced by the server's current date.
								Dim cenc_dt As Date = CDateNull(dr.Item("EncounterDate"), #1/1/1900#)
								'Check is the date is empty
								If cenc_dt = #1/1/1900# Then
									cenc_dt = SysNow(clsSharedMethod.eSysDateType.ServerDate)

									GarnolioLog($"There is no value for the encounter date of this file. The date will be set to today's date: {cenc_dt.ToShortDateString}", "", "")
								Else
									GarnolioLog($"The encounter date for the file: {cenc_dt}", "", "")

								End If
								' The title is the trimmed document type text plus the short date,
								' for example "Lab - 3/4/2021". With no text, the title is just "
								' - " followed by the date.
								If CStrNull(dr.Item("Text"), "") = "" Then
									title = $"{""} - {cenc_dt.ToShortDateString}"
								Else
									title = $"{CStrNull(dr.Item("Text"), "").Trim} - {cenc_dt.ToShortDateString}"
								End If
								' DropFIleInPatientsEMR rethrows its errors. One failing file
								' therefore ends this patient's loop through the catch below, and
								' the rest of the patient's files are not attempted.
								DropFIleInPatientsEMR(pPat, cpath, cenc_dt, title, CStrNull(dr.Item("Text"), ""))
							Else
								GarnolioLog($"Could not find the file specified: {cpath}", "", "")
							End If
						Else
							GarnolioLog($"No path found for the patient with the ID:{pPat_ID1} [Hexed ID {pPat_ID1.ToString("X").PadLeft(8, "0")}]", "", "")
						End If
					Next
				Else
					GarnolioLog($"No files were found for the patient: {pPat_ID1}.", "", "")
				End If
				Return True
			End Using

		Catch ex As Exception
			LogError(ex, "modFilePull", "GetPatientsFiles", "", "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Attaches one file to the patient's EMR under the child node named pNodeName. The parent node
	''' is looked up again on every call, and a result of 0 ends the call silently.
	''' </summary>
	Private Sub DropFIleInPatientsEMR(pPat As clsPatient, ByVal pFilePath As String, ByVal pDocDate As Date, ByVal pTitle As String, ByVal pNodeName As String)
		Try
			Dim ppn As Integer = GetRVFilePullParentNode()
			Dim rf As Integer = 0
			Dim cpn As Integer = 0
			If ppn = 0 Then Exit Sub
			If IO.File.Exists(pFilePath) Then
				cpn = GetRVChildNodeID(pNodeName.Trim, ppn)
				' Apply_Assign takes the child node ID together with the document date, the title
				' and the current course's physician ID. A return value above zero is treated as
				' success.
				rf = onco.presentation.EMR.clsEMR.Apply_Assign(CleanPath(pFilePath), pPat.PatientView, cpn, pDocDate, pTitle, clsSharedMethod.eEMRNodeIDType.ChildNodeID, False, False, -1, -1, pPat.CurrentCourse.PhysicianID)
				If rf > 0 Then
					GarnolioLog($"Successfuly added the file {CStrNull(pTitle, "")} the EMR. Returned ID {rf.ToString}.", "", "")
				Else
					GarnolioLog($"There was a problem adding the file {CStrNull(pTitle, "")} the EMR.", "", "")
				End If
			Else
				GarnolioLog($"Could not find the file {pFilePath}.", "", "")
			End If
		Catch ex As Exception
			LogError(ex, "modFilePull", "DropFIleInPatientsEMR", "", "")
			Throw
		End Try
	End Sub

	''' <summary>
	''' Builds the parent node text from the RVSystem setting by removing "RV_" and appending "
	''' Documents". RV_X, for example, becomes "X Documents". The method returns 0 when no matching
	''' parent row exists, and callers take 0 to mean no parent.
	''' </summary>
	Private Function GetRVFilePullParentNode() As Integer
		Try
			Dim retId As Integer = 0
			Dim nodeText As String = $"{Settings.RVSystem.ToString.Replace("RV_", "")} Documents"
			If onco.presentation.EMR.clsEMRNodes.DataTable_EMR_Nodes.Select($"strText='{nodeText}' AND blnIsParent=1 ") IsNot Nothing Then
				Dim r() As DataRow = onco.presentation.EMR.clsEMRNodes.DataTable_EMR_Nodes.Select($"strText='{nodeText}' AND blnIsParent=1 ")
				If r.Length > 0 Then
					retId = CIntNull(r(0).Item("lngNodeID"))
				Else
					GarnolioLog($"The parent node {nodeText} has not been created. Please create the parent node {nodeText} before continuing.")
				End If
			End If
			Return retId
		Catch ex As Exception
			LogError(ex, "modFilePull", "GetRVFilePullParentNode")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Finds the child node with this text under the parent, or creates one if none exists. Quotes
	''' in the text are doubled for the DataTable filter expression.
	''' </summary>
	Private Function GetRVChildNodeID(ByVal pNodeText As String, ByVal pParentNodeID As Integer) As Integer
		Try
			Dim retId As Integer = 0
			Dim r() As DataRow = onco.presentation.EMR.clsEMRNodes.DataTable_EMR_Nodes.Select($"strText='{pNodeText.Replace("'", "''")}' AND lngParentID={pParentNodeID}")
			If r.Length > 0 Then
				retId = CIntNull(r(0).Item("lngNodeID"))
			Else
				retId = AddNewChildNode(pNodeText, pParentNodeID)
				' Comparing with Nothing tests against 0 for an Integer, so the log entry is
				' written only for a nonzero ID.
				If retId <> Nothing Then
					GarnolioLog($"Added the node {pNodeText} [ID:{retId}] to the parent node [ID:{pParentNodeID}]")
				End If
			End If
			Return retId
		Catch ex As Exception
			LogError(ex, "modFilePull", "GetRVChildNodeID")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Builds a node row with lngParentID 0 and persists it the same way AddNewChildNode does.
	''' </summary>
	Private Function AddParentNode(ByVal pNodeText As String) As Integer
		Try
			Dim retid As Integer = 0
			Dim table As DataTable = onco.presentation.EMR.clsEMRNodes.DataTable_EMR_Nodes
			Dim row As DataRow = table.NewRow
			row("strText") = pNodeText
			row("blnIsParent") = 0
			row("blnHasImages") = 1
			row("blnHasImageReports") = 1
			row("lngParentID") = 0
			row("strReport") = ""
			row("blnMale") = 1
			row("blnFemale") = 1
			row("blnDeleted") = 0
			row("lngParentNodeIDType") = clsSharedMethod.eEMRNodeIDType.NodeID
			row("lngSpecialty") = 3
			row("blnHideNode") = 0
			row.Table.Rows.Add(row)
			Dim ret_str As String = DataRow_RecordChanges(row, clsDataAccess.DatabaseName_Oncochart & ".dbo.tblEMR_Node", "lngNodeID", True,
				{"strNarrType", "strNarrForm", "strNodeType", "IsUser", "blnChecked"})
			retid = CIntNull(ret_str.Split("=")(1), 0)
			table = Nothing
			Return retid
		Catch ex As Exception
			LogError(ex, "modFilePull", "AddNewParentNode")
		End Try
	End Function

	''' <summary>
	''' Appends a visible child row to the shared node table and saves it to tblEMR_Node, leaving
	''' out the listed columns. The new ID is read from the text after the first "=" in the returned
	''' string, with 0 as the fallback.
	''' </summary>
	Private Function AddNewChildNode(ByVal pNodeText As String, ByVal pParentNodeID As Integer) As Integer
		Try
			Dim retid As Integer = 0
			Dim table As DataTable = onco.presentation.EMR.clsEMRNodes.DataTable_EMR_Nodes
			Dim row As DataRow = table.NewRow
			row("strText") = pNodeText
			row("blnIsParent") = 0
			row("blnHasImages") = 1
			row("blnHasImageReports") = 1
			row("lngParentID") = pParentNodeID
			row("strReport") = ""
			row("blnMale") = 1
			row("blnFemale") = 1
			row("blnDeleted") = 0
			row("lngParentNodeIDType") = clsSharedMethod.eEMRNodeIDType.NodeID
			row("lngSpecialty") = 3
			row("blnHideNode") = 0
			row.Table.Rows.Add(row)
			Dim ret_str As String = DataRow_RecordChanges(row, clsDataAccess.DatabaseName_Oncochart & ".dbo.tblEMR_Node", "lngNodeID", True,
				{"strNarrType", "strNarrForm", "strNodeType", "IsUser", "blnChecked"})
			retid = CIntNull(ret_str.Split("=")(1), 0)
			table = Nothing
			Return retid
		Catch ex As Exception
			LogError(ex, "modFilePull", "AddNewChildNode")
		End Try
	End Function

	''' <summary>
	''' Candidate folders are laid out as root\{i}{last decimal digit of ID}\{8-digit hex
	''' ID}.{3-digit sequence}. For ID 1234 and sequence 7, the method tries root\04\000004D2.007
	''' and then root\14\000004D2.007. The first folder that exists wins; if neither exists, it
	''' returns "".
	''' </summary>
	Private Function BuildPatientPath(ByVal pPatRVID As Long, pHexedPatID() As Byte, ByVal pSequenceFolder As Integer) As String
		Try
			Dim hex_str As String = ""
			Dim path_str As String = ""
			hex_str = pPatRVID.ToString("X").PadLeft(8, "0")
			'Loop through the path 
			If Settings.FilePullRootPath <> "" Then
				For i As Integer = 0 To 1
					' When a server name is set, the root is reached as a UNC share,
					' \\server\root. Otherwise the root path is used as given.
					If Settings.FilePullServerName <> "" Then
						If IO.Directory.Exists($"\\{Settings.FilePullServerName}\{Settings.FilePullRootPath}\{i}{pPatRVID.ToString.Substring(pPatRVID.ToString.Length - 1)}\{hex_str}.{pSequenceFolder.ToString.PadLeft(3, "0")}") Then
							path_str = $"\\{Settings.FilePullServerName}\{Settings.FilePullRootPath}\{i}{pPatRVID.ToString.Substring(pPatRVID.ToString.Length - 1)}\{hex_str}.{pSequenceFolder.ToString.PadLeft(3, "0")}"
							GarnolioLog($"Formatted file path for the patient {pPatRVID}:{path_str}", "", "")
							Exit For
						End If
					Else
						If IO.Directory.Exists($"{Settings.FilePullRootPath}\{i}{pPatRVID.ToString.Substring(pPatRVID.ToString.Length - 1)}\{hex_str}.{pSequenceFolder.ToString.PadLeft(3, "0")}") Then
							path_str = $"{Settings.FilePullRootPath}\{i}{pPatRVID.ToString.Substring(pPatRVID.ToString.Length - 1)}\{hex_str}.{pSequenceFolder.ToString.PadLeft(3, "0")}"
							GarnolioLog($"Formatted file path for the patient {pPatRVID}:{path_str}", "", "")
							Exit For
						End If
					End If
				Next
			Else
				GarnolioLog("There is no root path specified in the INI file.", "", "")
			End If
			If path_str = "" Then GarnolioLog("Could not find the specified patient in the root file path.", "", "")

			Return path_str
		Catch ex As Exception
			LogError(ex, "modFilePull", "BuildPatientPath", "", "")
			Return ""
		End Try

	End Function

End Module
