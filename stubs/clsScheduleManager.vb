' Stand-in for onco.data.clsScheduleManager and its clsAppointment: the chart's appointments (the vendor library cannot
' be had here). An appointment is one tblSchedule row; its resources, each with its procedure, are its tblSchedule_Resource
' rows. FindAppointmentByID reads them, RecordChanges writes them (a new appointment gets its lngScheduleID there).
Option Strict Off
Option Explicit On

Imports Mono.Data.Sqlite
Imports onco.business

Namespace onco.data
    Public Class clsScheduleManager
        Private Sub New()
        End Sub

        ''' <summary>The appointment with this lngScheduleID, Nothing when tblSchedule has none.</summary>
        Public Shared Function FindAppointmentByID(p1 As Integer) As clsScheduleManager.clsAppointment
            Dim dr As DataRow = ChartSql.FirstRow("SELECT * FROM tblSchedule WHERE lngScheduleID = @p0", p1)
            Return If(dr Is Nothing, Nothing, New clsAppointment(dr))
        End Function

        ''' <summary>A new appointment; it is written to tblSchedule by its RecordChanges.</summary>
        Public Shared Function AddNew() As clsScheduleManager.clsAppointment
            Return New clsAppointment(Nothing)
        End Function

        ''' <summary>The schedule manager of one resource's calendar; the program only fetches it (appointments are reached through the Shared members).</summary>
        Public Shared Function GetScheduleManager(p1 As String) As clsScheduleManager
            Return New clsScheduleManager
        End Function

        Public Class clsAppointment
            ' The tblSchedule columns an appointment writes, in the order of ColumnValues.
            Private Shared ReadOnly m_arrColumns() As String = {"lngPatientID", "lngStageID", "lngResourceID", "lngCenterID", "lngPhysicianID",
                "lngProcedureID", "dteStart", "dteEnd", "strNote", "lngScheduledActivitySer", "lngActivityInstanceSer", "lngSch_ID", "lngSch_Set_ID",
                "lngOutageID", "lngSubCategoryID", "lngSpecialty", "blnIsWaiting", "blnPickedUp", "blnComplete", "blnCanceled", "dteCanceled",
                "lngCanceledUserID", "strCancelReason", "lngCreatedUserID", "dteCreated", "lngEditedUserID", "dteEdited"}
            Private m_intScheduleID As Integer
            ''' <summary>The appointment's resources with their procedures: KeyValuePair(Of Integer, Integer) (resource, procedure).</summary>
            Private ReadOnly m_lstProcedures As New List(Of Object)

            Friend Sub New(pRow As DataRow)
                If pRow Is Nothing Then Return
                m_intScheduleID = CIntNull(pRow("lngScheduleID"), 0)
                PatientID = CLngNull(pRow("lngPatientID"), 0)
                StageID = CIntNull(pRow("lngStageID"), 0)
                ResourceID = CIntNull(pRow("lngResourceID"), 0)
                CenterID = CLngNull(pRow("lngCenterID"), 0)
                PhysicianID = CLngNull(pRow("lngPhysicianID"), 0)
                StartDate = CDateNull(pRow("dteStart"), Nothing)
                EndDate = CDateNull(pRow("dteEnd"), Nothing)
                Note = CStrNull(pRow("strNote"), "")
                ScheduledActivitySer = CLngNull(pRow("lngScheduledActivitySer"), 0)
                ActivityInstanceSer = CLngNull(pRow("lngActivityInstanceSer"), 0)
                Sch_Id = CIntNull(pRow("lngSch_ID"), 0)
                Sch_Set_Id = CIntNull(pRow("lngSch_Set_ID"), 0)
                OutageID = CIntNull(pRow("lngOutageID"), 0)
                SubCategoryID = CIntNull(pRow("lngSubCategoryID"), 0)
                Specialty = CIntNull(pRow("lngSpecialty"), 0)
                IsWaiting = CBoolNull(pRow("blnIsWaiting"), False)
                PickedUp = CBoolNull(pRow("blnPickedUp"), False)
                Complete = CBoolNull(pRow("blnComplete"), False)
                Canceled = CBoolNull(pRow("blnCanceled"), False)
                CanceledDate = CDateNull(pRow("dteCanceled"), Nothing)
                CanceledUserID = CIntNull(pRow("lngCanceledUserID"), 0)
                CancelReason = CStrNull(pRow("strCancelReason"), "")
                CreatedUserID = CIntNull(pRow("lngCreatedUserID"), 0)
                CreatedDate = CDateNull(pRow("dteCreated"), Nothing)
                EditedUserID = CIntNull(pRow("lngEditedUserID"), 0)
                EditedDate = CDateNull(pRow("dteEdited"), Nothing)
                For Each oRow As DataRow In ChartSql.Table("SELECT lngResourceID, lngProcedureID FROM tblSchedule_Resource WHERE lngScheduleID = @p0 ORDER BY lngScheduleResourceID", m_intScheduleID).Rows
                    m_lstProcedures.Add(New KeyValuePair(Of Integer, Integer)(CIntNull(oRow("lngResourceID"), 0), CIntNull(oRow("lngProcedureID"), 0)))
                Next
            End Sub

            ''' <summary>The appointment's resources, each with its procedure (see AddAdditionalResource).</summary>
            Public ReadOnly Property ScheduledProcedures As List(Of Object)
                Get
                    Return m_lstProcedures
                End Get
            End Property
            Public Property Canceled As Boolean
            Public Property CanceledUserID As Integer
            Public Property CanceledDate As Date
            Public Property CancelReason As String = ""
            Public Property StartDate As Date
            Public Property EndDate As Date
            Public Property Note As String = ""
            Public Property EditedDate As Date
            Public Property EditedUserID As Integer
            ''' <summary>The appointment's (primary) resource, tblResource.lngResourceID.</summary>
            Public Property ResourceID As Integer

            ''' <summary>Adds a resource with its procedure to the appointment (once per resource and procedure).</summary>
            Public Sub AddAdditionalResource(p1 As Integer, p2 As Integer)
                Dim kvp As New KeyValuePair(Of Integer, Integer)(p1, p2)
                If Not m_lstProcedures.Contains(kvp) Then m_lstProcedures.Add(kvp)
            End Sub

            ''' <summary>
            ''' Writes the appointment to tblSchedule (a new one gets its lngScheduleID) and its resources to tblSchedule_Resource,
            ''' in one transaction; the saved tblSchedule row is added to p5 with the appointment when p5 is given. False (and
            ''' the reason in the program's log) when it could not be written.
            ''' </summary>
            Public Function RecordChanges(p1 As Boolean, p2 As Boolean, p3 As Boolean, p4 As Object, p5 As List(Of KeyValuePair(Of clsScheduleManager.clsAppointment, DataRow)), p6 As Boolean) As Boolean
                Try
                    If m_intScheduleID <= 0 AndAlso CreatedDate = Nothing Then CreatedDate = Now
                    Dim arrValues() As Object = ColumnValues()
                    Using cn As SqliteConnection = ChartSql.Open(), tr As SqliteTransaction = cn.BeginTransaction
                        If m_intScheduleID <= 0 Then
                            m_intScheduleID = CInt(ChartSql.Insert(tr, String.Format("INSERT INTO tblSchedule ({0}) VALUES ({1})", String.Join(", ", m_arrColumns),
                                                                                     String.Join(", ", m_arrColumns.Select(Function(s, i) "@p" & i))), arrValues))
                        Else
                            ChartSql.Exec(tr, String.Format("UPDATE tblSchedule SET {0} WHERE lngScheduleID = @p{1}", String.Join(", ", m_arrColumns.Select(Function(s, i) s & " = @p" & i)), m_arrColumns.Length),
                                          arrValues.Concat({CObj(m_intScheduleID)}).ToArray)
                        End If
                        ChartSql.Exec(tr, "DELETE FROM tblSchedule_Resource WHERE lngScheduleID = @p0", m_intScheduleID)
                        For Each kvp As KeyValuePair(Of Integer, Integer) In m_lstProcedures
                            ChartSql.Exec(tr, "INSERT INTO tblSchedule_Resource (lngScheduleID, lngResourceID, lngProcedureID) VALUES (@p0, @p1, @p2)", m_intScheduleID, kvp.Key, kvp.Value)
                        Next
                        tr.Commit()
                    End Using
                    If p5 IsNot Nothing Then
                        Dim dr As DataRow = ChartSql.FirstRow("SELECT * FROM tblSchedule WHERE lngScheduleID = @p0", m_intScheduleID)
                        If dr IsNot Nothing Then p5.Add(New KeyValuePair(Of clsAppointment, DataRow)(Me, dr))
                    End If
                    Return True
                Catch ex As Exception
                    GarnolioLog(String.Format("clsAppointment.RecordChanges: the appointment [{0}] could not be saved. {1}", m_intScheduleID, ex.Message))
                    Return False
                End Try
            End Function

            ''' <summary>The values of m_arrColumns; a date not set is NULL; the procedure is the one of the primary resource.</summary>
            Private Function ColumnValues() As Object()
                Dim intProcedureID As Integer = 0
                For Each kvp As KeyValuePair(Of Integer, Integer) In m_lstProcedures
                    If kvp.Key = ResourceID AndAlso kvp.Value > 0 Then intProcedureID = kvp.Value : Exit For
                Next
                Return {PatientID, StageID, ResourceID, CenterID, PhysicianID, intProcedureID, DateOrNull(StartDate), DateOrNull(EndDate), Note,
                        ScheduledActivitySer, ActivityInstanceSer, Sch_Id, Sch_Set_Id, OutageID, SubCategoryID, Specialty, IsWaiting, PickedUp,
                        Complete, Canceled, DateOrNull(CanceledDate), CanceledUserID, CancelReason, CreatedUserID, DateOrNull(CreatedDate),
                        EditedUserID, DateOrNull(EditedDate)}
            End Function

            Private Shared Function DateOrNull(pDate As Date) As Object
                Return If(pDate = Nothing, DBNull.Value, CObj(pDate))
            End Function

            Public Property PatientID As Long
            ''' <summary>Shown in the calendar only; not a tblSchedule column.</summary>
            Public Property PatientName As Object
            Public Property StageID As Integer
            Public Property PhysicianID As Long
            ''' <summary>Shown in the calendar only; not a tblSchedule column.</summary>
            Public Property PhysicianName As String
            Public Property CenterID As Long
            Public Property IsWaiting As Boolean
            Public Property PickedUp As Boolean
            Public Property Complete As Boolean
            Public Property CreatedUserID As Integer
            Public Property Specialty As Integer
            Public Property ScheduledActivitySer As Long
            Public Property ActivityInstanceSer As Long
            Public Property OutageID As Integer

            ''' <summary>Marks the appointment cancelled now, by the signed-in user, for the reason p1; with p2 it is saved at once.</summary>
            Public Sub CancelAppointment(p1 As String, p2 As Boolean)
                Canceled = True
                CanceledDate = Now
                CanceledUserID = If(DllDeclarations.MyGlobals Is Nothing, 0, DllDeclarations.MyGlobals.UserID)
                CancelReason = If(p1, "")
                If p2 Then RecordChanges(False, False, False, Nothing, Nothing, False)
            End Sub

            Public Property CreatedDate As Date
            Public Property SubCategoryID As Integer
            Public Property Sch_Id As Integer
            Public Property Sch_Set_Id As Integer
            ''' <summary>The appointment's lngScheduleID; 0 until a new appointment is saved.</summary>
            Public ReadOnly Property ScheduleID As Object
                Get
                    Return m_intScheduleID
                End Get
            End Property
        End Class
    End Class
End Namespace
