Imports onco.data
Imports onco.business
Imports onco.presentation

''' <summary>
''' Dosimetry: reads the delivered dose of a patient's course from the RV database and records it in the chart.
''' </summary>
Public Module modDosage

    Public Sub GetCurrentDosage(pPatientID As Integer, pCourse As clsCourse, pRVPatientID As Long, pSite As String, pDate As Date)
    End Sub

    Public Sub ProcessDoses(pRVPatientID As Long, pPat As clsPatient, pCourse As clsCourse, Optional pSettings As clsSettings = Nothing)
    End Sub

End Module
