' Stand-in for onco.business.clsCourse and clsCourseManager: a patient's courses, one tblStage row each (the vendor library
' cannot be had here). ChartSql below is the stand-ins' own helper: parameterised SQL on the chart database.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace onco.business

    ''' <summary>
    ''' Stand-in only: parameterised statements (@p0, @p1, …) on the chart database for the stand-ins, and the chart tables
    ''' they hand the program to edit (TableToEdit, SaveOwnedRows) or keep (Kept).
    ''' </summary>
    Friend Module ChartSql
        Friend Function Open() As SqliteConnection
            ' The data access stand-in's chart connection: relative to the INI, made from its script when missing.
            Dim cn As New SqliteConnection(clsDataAccess.ConnectionFor(clsDataAccess.enumDatabaseRef.Oncochart))
            cn.Open()
            Return cn
        End Function

        Private Function Command(pConnection As SqliteConnection, pSQL As String, pArgs() As Object) As SqliteCommand
            Dim cmd As SqliteCommand = pConnection.CreateCommand()
            cmd.CommandText = pSQL
            For i As Integer = 0 To pArgs.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, clsDataAccess.DbValue(pArgs(i)))
            Next
            Return cmd
        End Function

        ''' <summary>A command inside pTransaction, on its connection.</summary>
        Private Function Command(pTransaction As SqliteTransaction, pSQL As String, pArgs() As Object) As SqliteCommand
            Dim cmd As SqliteCommand = Command(pTransaction.Connection, pSQL, pArgs)
            cmd.Transaction = pTransaction
            Return cmd
        End Function

        Friend Function Table(pSQL As String, ParamArray pArgs() As Object) As DataTable
            Using cn As SqliteConnection = Open(), cmd As SqliteCommand = Command(cn, pSQL, pArgs), da As New SqliteDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                Return dt
            End Using
        End Function

        Private ReadOnly m_dctKept As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The kept table pName of the chart database in use (whose connection string may be relative to the INI).</summary>
        Private Function KeptKey(pName As String) As String
            Return clsSharedMethod.IniFile & "|" & clsDataAccess.GetConnStr(clsDataAccess.enumDatabaseRef.Oncochart) & "|" & pName
        End Function

        ''' <summary>A table read by pRead once per chart database and kept (rows the program adds to it stay in it) until Forget.</summary>
        Friend Function Kept(pName As String, pRead As Func(Of DataTable)) As DataTable
            SyncLock m_dctKept
                Dim dt As DataTable = Nothing
                If Not m_dctKept.TryGetValue(KeptKey(pName), dt) Then
                    dt = pRead()
                    m_dctKept(KeptKey(pName)) = dt
                End If
                Return dt
            End SyncLock
        End Function

        ''' <summary>The kept table pName is read again at its next use.</summary>
        Friend Sub Forget(pName As String)
            SyncLock m_dctKept
                m_dctKept.Remove(KeptKey(pName))
            End SyncLock
        End Sub

        ''' <summary>The first row pSQL reads, Nothing when it reads none.</summary>
        Friend Function FirstRow(pSQL As String, ParamArray pArgs() As Object) As DataRow
            Dim dt As DataTable = Table(pSQL, pArgs)
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
        End Function

        ''' <summary>
        ''' Rows of the chart table pTableName read by pSQL, to be edited and saved with DataTable_RecordChanges: the DataTable
        ''' bears the table's name and its new rows start with the chart's DEFAULT values.
        ''' </summary>
        Friend Function TableToEdit(pTableName As String, pSQL As String, ParamArray pArgs() As Object) As DataTable
            Dim dt As DataTable = Table(pSQL, pArgs)
            dt.TableName = pTableName
            For Each dr As DataRow In Table("SELECT name, dflt_value FROM pragma_table_info(@p0) WHERE dflt_value IS NOT NULL", pTableName).Rows
                Dim oColumn As DataColumn = dt.Columns(CStr(dr("name")))
                If oColumn Is Nothing Then Continue For
                Dim strValue As String = CStr(dr("dflt_value")).Trim("'"c)
                Try
                    oColumn.DefaultValue = If(oColumn.DataType Is GetType(Boolean), CObj(strValue <> "0"), Convert.ChangeType(strValue, oColumn.DataType, CultureInfo.InvariantCulture))
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                    ' A default the column's type cannot hold (e.g. an expression) is left to the database.
                End Try
            Next
            Return dt
        End Function

        ''' <summary>
        ''' Writes the added and changed rows of a TableToEdit table back to the chart. An added row with no owner in
        ''' pOwnerColumn first gets the owner's key pOwnerID, which the owner must have by then (else pNoOwnerMessage is thrown).
        ''' </summary>
        Friend Sub SaveOwnedRows(pTable As DataTable, pKeyColumn As String, pOwnerColumn As String, pOwnerID As Func(Of Long), pNoOwnerMessage As String)
            For Each dr As DataRow In pTable.Rows
                If dr.RowState <> DataRowState.Added OrElse CLngNull(dr(pOwnerColumn), 0) > 0 Then Continue For
                Dim lngOwner As Long = pOwnerID()
                If lngOwner <= 0 Then Throw New InvalidOperationException(pNoOwnerMessage)
                dr(pOwnerColumn) = lngOwner
            Next
            clsDataAccess.DataTable_RecordChanges(pTable, pTable.TableName, pKeyColumn, True, Nothing)
        End Sub

        Friend Function Scalar(pSQL As String, ParamArray pArgs() As Object) As Object
            Using cn As SqliteConnection = Open(), cmd As SqliteCommand = Command(cn, pSQL, pArgs)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Friend Function Exec(pSQL As String, ParamArray pArgs() As Object) As Integer
            Using cn As SqliteConnection = Open(), cmd As SqliteCommand = Command(cn, pSQL, pArgs)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Exec(pTransaction As SqliteTransaction, pSQL As String, ParamArray pArgs() As Object) As Integer
            Using cmd As SqliteCommand = Command(pTransaction, pSQL, pArgs)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Runs an INSERT and returns the new row's key.</summary>
        Friend Function Insert(pSQL As String, ParamArray pArgs() As Object) As Long
            Using cn As SqliteConnection = Open(), cmd As SqliteCommand = Command(cn, pSQL, pArgs)
                Return InsertedKey(cmd)
            End Using
        End Function

        Friend Function Insert(pTransaction As SqliteTransaction, pSQL As String, ParamArray pArgs() As Object) As Long
            Using cmd As SqliteCommand = Command(pTransaction, pSQL, pArgs)
                Return InsertedKey(cmd)
            End Using
        End Function

        Private Function InsertedKey(pInsert As SqliteCommand) As Long
            pInsert.ExecuteNonQuery()
            pInsert.CommandText = "SELECT last_insert_rowid()"
            pInsert.Parameters.Clear()
            Return CLng(pInsert.ExecuteScalar())
        End Function

    End Module

    Public Class clsCourse
        ' tblStage.strStatus codes of eStageStatus.
        Private Shared ReadOnly m_arrStatusCodes() As String = {"", "I", "A", "C", "D", "E", "X"}

        Private ReadOnly m_oManager As clsCourseManager
        Private m_oProcedures As clsProcedures
        Private m_intStageID As Integer
        Private m_eStatus As eStageStatus = eStageStatus.Active
        Private m_objStageDate As Object
        Private m_dteEOT As Date
        Private m_objCourseNumber As Object
        Private m_lngStagingPhysician As Long
        Private m_objDiagnosisID As Object
        Private m_objFollowUpCode As Object
        Private m_eModality As eModality = eModality.Conventional

        Friend Sub New(pManager As clsCourseManager, pRow As DataRow)
            m_oManager = pManager
            PatientID = pManager.PatientID
            StartDate = Today
            SysLogDate = Now
            If pRow Is Nothing Then Return
            m_intStageID = CInt(pRow("lngStageID"))
            PatientID = CIntNull(pRow("lngPatientID"), 0)
            Dim intStatus As Integer = Array.IndexOf(m_arrStatusCodes, CStrNull(pRow("strStatus"), ""))
            m_eStatus = CType(Math.Max(intStatus, 0), eStageStatus)
            Specialty = CType(CIntNull(pRow("lngSpecialty"), 0), clsSpecialty.eSpecialtyFlag)
            CenterID = CLngNull(pRow("lngCenterID"), 0)
            PhysicianID = CLngNull(pRow("lngPhysicianID"), 0)
            m_lngStagingPhysician = CLngNull(pRow("lngStagingPhysicianID"), 0)
            RefPhysicianID = CLngNull(pRow("lngRefPhysicianID"), 0)
            m_eModality = CType(CIntNull(pRow("lngModality"), CInt(eModality.Conventional)), eModality)
            m_objDiagnosisID = pRow("lngDiagnosisID")
            m_objFollowUpCode = pRow("strFollowUpCode")
            m_objCourseNumber = pRow("intCourseNumber")
            m_objStageDate = pRow("dteStage")
            StartDate = CDateNull(pRow("dteStart"), Nothing)
            m_dteEOT = CDateNull(pRow("dteEOT"), Nothing)
            SysLogDate = CDateNull(pRow("dteSysLog"), Nothing)
        End Sub

        Public ReadOnly Property Procedures As clsProcedures
            Get
                If m_oProcedures Is Nothing Then m_oProcedures = New clsProcedures(Me)
                Return m_oProcedures
            End Get
        End Property
        Public ReadOnly Property Center As clsCenter
            Get
                Return clsCenter.GetCenter(If(CenterID > 0, CenterID, clsGlobals.DefaultCenterID))
            End Get
        End Property
        ''' <summary>The demographics of the patient whose course manager holds this course.</summary>
        Public ReadOnly Property Patient As clsPatientView
            Get
                Return m_oManager.PatientView
            End Get
        End Property
        ''' <summary>The course's modality (tblStage.lngModality); the stand-in keeps one modality per course, whatever pDate.</summary>
        Public Property Modality(Optional pDate As Object = Nothing) As eModality
            Get
                Return m_eModality
            End Get
            Set(value As eModality)
                m_eModality = value
                If m_intStageID > 0 Then ChartSql.Exec("UPDATE tblStage SET lngModality = @p0 WHERE lngStageID = @p1", value, m_intStageID)
            End Set
        End Property
        Public ReadOnly Property StageID As Integer
            Get
                Return m_intStageID
            End Get
        End Property
        Public Property PatientID As Object
        Public ReadOnly Property Status As clsCourse.eStageStatus
            Get
                Return m_eStatus
            End Get
        End Property
        Public ReadOnly Property StageDate As Object
            Get
                Return m_objStageDate
            End Get
        End Property
        ''' <summary>The course has been marked end of treatment (tblStage.dteEOT).</summary>
        Public ReadOnly Property EOTDaily As Boolean
            Get
                Return m_dteEOT > NULLDATE
            End Get
        End Property
        Public Property PhysicianID As Long
        Public ReadOnly Property EOTDate As Date
            Get
                Return m_dteEOT
            End Get
        End Property
        ''' <summary>The course's diagnosis (tblStage.lngDiagnosisID), 0 when none is recorded.</summary>
        Public ReadOnly Property GetDiagnosisID As Object
            Get
                Return CIntNull(m_objDiagnosisID, 0)
            End Get
        End Property
        Public Property CenterID As Long
        Public ReadOnly Property CourseNumber As Object
            Get
                Return m_objCourseNumber
            End Get
        End Property
        ''' <summary>The physician who staged the course; the course physician when none is recorded.</summary>
        Public ReadOnly Property StagingPhysician As Long
            Get
                Return If(m_lngStagingPhysician > 0, m_lngStagingPhysician, PhysicianID)
            End Get
        End Property
        Public Property Specialty As clsSpecialty.eSpecialtyFlag
        Public Property RefPhysicianID As Long
        Public Property SysLogDate As Date
        Public Property StartDate As Date

        ''' <summary>Saves the course: a new one is added to tblStage (active, next course number), a known one updated.</summary>
        Public Sub RecordChanges()
            Dim dteSysLog As Date = If(SysLogDate > NULLDATE, SysLogDate, Now)
            Dim dteStart As Object = If(StartDate > NULLDATE, CObj(StartDate), Nothing)
            If m_intStageID = 0 Then
                m_objCourseNumber = CIntNull(ChartSql.Scalar("SELECT COALESCE(MAX(intCourseNumber), 0) + 1 FROM tblStage WHERE lngPatientID = @p0", PatientID), 1)
                m_objStageDate = dteSysLog
                m_intStageID = CInt(ChartSql.Insert("INSERT INTO tblStage (lngPatientID, intCourseNumber, strStatus, lngSpecialty, lngCenterID, lngPhysicianID, lngRefPhysicianID, lngModality, dteStage, dteStart, dteSysLog) " &
                                                    "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
                                                    PatientID, m_objCourseNumber, m_arrStatusCodes(m_eStatus), Specialty, CenterID, PhysicianID, RefPhysicianID, m_eModality, m_objStageDate, dteStart, dteSysLog))
            Else
                ChartSql.Exec("UPDATE tblStage SET lngPatientID = @p0, lngSpecialty = @p1, lngCenterID = @p2, lngPhysicianID = @p3, lngRefPhysicianID = @p4, lngModality = @p5, dteStart = @p6, dteSysLog = @p7 WHERE lngStageID = @p8",
                              PatientID, Specialty, CenterID, PhysicianID, RefPhysicianID, m_eModality, dteStart, dteSysLog, m_intStageID)
            End If
        End Sub

        Public Sub SetModality(p1 As clsCourse.eModality)
            Modality(Nothing) = p1
        End Sub
        Public ReadOnly Property FollowUpCode As Object
            Get
                Return m_objFollowUpCode
            End Get
        End Property
        Public Enum eModality
            Tomo
            IMRT
            Proton
            Conventional
            SBRT
            SRS
        End Enum
        Public Enum eEnergy
            none
            eNA
            eNone
            e40
            e60
            e10
        End Enum
        Public Enum eComplexity
            Basic
            eC1
            eC2
            eC3
            eCTomo
            e3Level3
        End Enum
        Public Enum eStageStatus
            StageStatusUndefined
            Inactive
            Active
            Cancelled
            Discontinued
            StoppedInError
            Complete
        End Enum
    End Class

    ''' <summary>A patient's courses (tblStage rows of one lngPatientID), read when made and on Refresh.</summary>
    Public Class clsCourseManager
        Private m_lstCourses As New List(Of clsCourse)

        ''' <summary>Stand-in only: the owner (clsPatient) gives its patient ID and demographics.</summary>
        Public Sub New(pPatientID As Integer, Optional pPatientView As clsPatientView = Nothing)
            m_intPatientID = pPatientID
            PatientView = pPatientView
            Refresh(True)
        End Sub

        Private ReadOnly m_intPatientID As Integer
        ''' <summary>The patient's ID; that of its demographics once a new patient has been saved.</summary>
        Friend ReadOnly Property PatientID As Integer
            Get
                If PatientView IsNot Nothing AndAlso CIntNull(PatientView.PatientID, 0) > 0 Then Return CIntNull(PatientView.PatientID, 0)
                Return m_intPatientID
            End Get
        End Property
        Friend ReadOnly Property PatientView As clsPatientView

        Public ReadOnly Property Courses As List(Of clsCourse)
            Get
                Return m_lstCourses
            End Get
        End Property
        ''' <summary>The course with this stage ID, or Nothing when the patient has none such.</summary>
        Public Function Course(p1 As Integer) As clsCourse
            Return m_lstCourses.FirstOrDefault(Function(c) c.StageID = p1)
        End Function
        ''' <summary>Stand-in only (for clsPatient.CurrentCourse): the latest active course, else the latest course.</summary>
        Public ReadOnly Property Current As clsCourse
            Get
                Return If(m_lstCourses.LastOrDefault(Function(c) c.Status = clsCourse.eStageStatus.Active), m_lstCourses.LastOrDefault)
            End Get
        End Property
        Public Sub Refresh(p1 As Boolean)
            Dim lstUnsaved As List(Of clsCourse) = m_lstCourses.Where(Function(c) c.StageID = 0).ToList
            m_lstCourses = New List(Of clsCourse)
            If PatientID > 0 Then
                For Each dr As DataRow In ChartSql.Table("SELECT * FROM tblStage WHERE lngPatientID = @p0 ORDER BY lngStageID", PatientID).Rows
                    m_lstCourses.Add(New clsCourse(Me, dr))
                Next
            End If
            m_lstCourses.AddRange(lstUnsaved)
        End Sub
        ''' <summary>A new, unsaved course of this patient; RecordChanges adds it to tblStage.</summary>
        Public ReadOnly Property AddNew As clsCourse
            Get
                Dim oCourse As New clsCourse(Me, Nothing)
                m_lstCourses.Add(oCourse)
                Return oCourse
            End Get
        End Property
    End Class

End Namespace
