' Holds a serializable record type for task rows, two enums of workflow states and
' critical-section levels, and shared helpers that read and update event rows in T_PM_EVROOT and
' schedule rows in T_PM_SCHEDULE through a TORTERIODataSource. Each state or critical-section
' setter first calls SetEventHistory. That call reads the event's current row and, only if the
' state or section really changes, appends a before-and-after snapshot to T_PM_EVHISTORY. It must
' run before the UPDATE, or the old values would already be gone. For schedules, SetNextDate asks
' GetNextDate for the next run time and either stores it or deactivates the schedule when no later
' time can be computed.
Imports TORTERIO.XMLStructure
Imports System.Data.SqlClient
Imports System.Data.Common

#Region "PM Task class"
''' <summary>
''' Plain data holder marked Serializable so instances can go through .NET serialization; FromRow is
''' the only code shown that fills it from the database.
''' </summary>
<Serializable()>
Public Class PMTask
    Private m_ID As Integer
    Private m_RKVId As String
    Private m_Range As String
    Private m_Task As String
    Private m_Value As String
    Private m_ValueXML As String
    ''' <summary>
    ''' UID is nullable so a database NULL survives FromRow, while CRUid and CHUid are plain
    ''' integers and get 0 for NULL.
    ''' </summary>
    Private m_UID As Integer?
    Private m_PNR As String
    Private m_PNRSub As String
    Private m_CRDat As Date?
    Private m_CRUid As Integer
    Private m_CHDat As Date?
    Private m_CHUid As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Leaves ID at 0, UID and both dates at Nothing, and the text fields other than these three at
    ''' Nothing.
    ''' </summary>
    Public Sub New(Range As String, RKVId As String, Task As String)
        m_Range = Range
        m_RKVId = RKVId
        m_Task = Task
    End Sub

    ''' <summary>
    ''' UID comes in as a plain Integer, so a task built here always has a UID value.
    ''' </summary>
    Public Sub New(Range As String, RKVId As String, Task As String, Value As String, ValueXML As String, UID As Integer, PNR As String, PNRSub As String)
        m_Range = Range
        m_RKVId = RKVId
        m_Task = Task
        m_Value = Value
        m_ValueXML = ValueXML
        m_UID = UID
        m_PNR = PNR
        m_PNRSub = PNRSub
    End Sub

    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(value As Integer)
            m_ID = value
        End Set
    End Property
    Public Property RKVId() As String
        Get
            Return m_RKVId
        End Get
        Set(value As String)
            m_RKVId = value
        End Set
    End Property
    ''' <summary>
    ''' This property is deprecated, use RKVID instead.
    ''' </summary>
    Public Property Range() As String
        Get
            Return m_Range
        End Get
        Set(value As String)
            m_Range = value
        End Set
    End Property
    Public Property Task() As String
        Get
            Return m_Task
        End Get
        Set(value As String)
            m_Task = value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(value As String)
            m_Value = value
        End Set
    End Property
    Public Property ValueXML() As String
        Get
            Return m_ValueXML
        End Get
        Set(value As String)
            m_ValueXML = value
        End Set
    End Property
    Public Property UID() As Integer?
        Get
            Return m_UID
        End Get
        Set(value As Integer?)
            m_UID = value
        End Set
    End Property
    Public Property PNR() As String
        Get
            Return m_PNR
        End Get
        Set(value As String)
            m_PNR = value
        End Set
    End Property
    Public Property PNRSub() As String
        Get
            Return m_PNRSub
        End Get
        Set(value As String)
            m_PNRSub = value
        End Set
    End Property
    Public Property CRDat() As Date?
        Get
            Return m_CRDat
        End Get
        Set(value As Date?)
            m_CRDat = value
        End Set
    End Property
    Public Property CRUid() As Integer
        Get
            Return m_CRUid
        End Get
        Set(value As Integer)
            m_CRUid = value
        End Set
    End Property
    Public Property CHDat() As Date?
        Get
            Return m_CHDat
        End Get
        Set(value As Date?)
            m_CHDat = value
        End Set
    End Property
    Public Property CHUid() As Integer
        Get
            Return m_CHUid
        End Get
        Set(value As Integer)
            m_CHUid = value
        End Set
    End Property

    ''' <summary>
    ''' Columns are read by name, so a missing column makes the DataRow indexer throw. Text columns
    ''' use ToString, which turns DBNull into an empty string. ID is cast directly, so a NULL ID
    ''' throws instead of becoming 0.
    ''' </summary>
    Public Shared Function FromRow(dr As DataRow) As PMTask
        Return New PMTask With {.ID = CType(dr("ID"), Integer), _
                               .RKVId = dr("RKV_ID").ToString(), _
                                .Range = dr("Range").ToString(), _
                                .Task = dr("Task").ToString(), _
                                .Value = dr("Value").ToString(), _
                                .ValueXML = dr("ValueXML").ToString(), _
                                .UID = If(IsDBNull(dr("UID")), CType(Nothing, Integer?), dr("UID")), _
                               .PNR = dr("PNR").ToString(), _
                               .PNRSub = dr("PNRSub").ToString(), _
                               .CRDat = If(IsDBNull(dr("CRDAT")), CType(Nothing, Date?), dr("CRDAT")), _
                               .CRUid = If(IsDBNull(dr("CRUid")), 0, dr("CRUid")), _
                               .CHDat = If(IsDBNull(dr("CHDat")), CType(Nothing, Date?), dr("CHDat")), _
                               .CHUid = If(IsDBNull(dr("CHUid")), 0, dr("CHUid"))}
    End Function
End Class

#End Region

''' <summary>
''' StatusNum stores these numbers and StatusText stores the names. No member is 0, which
''' SetEventHistory relies on to treat Nothing as "keep the current state".
''' </summary>
Public Enum WorkflowStates
    Unhandled = 10
    Started = 20
    Persisted = 30
    Completed = 40
    Aborted = 50
    Suspended = 60
    Terminated = 70
    RequestAbort = 200
    RequestSuspend = 210
    RequestResume = 220
    LoaderException = 300
    Ignore = 900
End Enum

''' <summary>
''' NonCriticalSection is 0, the same value as Nothing, which affects how SetEventHistory picks the
''' new section.
''' </summary>
Public Enum CriticalSections
    NonCriticalSection = 0
    CriticalSection1 = 10
    CriticalSection2 = 20
    CriticalSection3 = 30
End Enum

Public Class ServerInterfaceDBLayer

#Region "Events"

    ''' <summary>
    ''' Map rows are matched with LIKE, so their Bereich and SubBereich can hold wildcard patterns.
    ''' An event that matches several map rows comes back once per match.
    ''' </summary>
    Public Shared Function GetEvents(ds As TORTERIODataSource, State As WorkflowStates) As DataTable
        Dim sqlGetEvents As String = "SELECT EVR.*, EVMAP.WFTypeName, EVMAP.WFXOML FROM T_PM_EVROOT AS EVR" & vbCrLf
        sqlGetEvents &= "INNER JOIN T_PM_EVROOT_MAP AS EVMAP ON EVR.Bereich like EVMap.Bereich AND EVR.SubBereich like EVMAP.SubBereich" & vbCrLf
        sqlGetEvents &= "WHERE EVR.StatusNum = " & CType(State, Integer)
        Return ds.RunQuery(sqlGetEvents)
    End Function

    ''' <summary>
    ''' Single quotes are doubled so the id stays inside the SQL string literal. The result is
    ''' whatever GetValue returns for the first matching row.
    ''' </summary>
    Public Shared Function GetEventId(ds As TORTERIODataSource, WorkflowId As String) As String
        Return ds.GetValue("SELECT EventId FROM T_PM_EVROOT WHERE WFId='" & Replace(WorkflowId, "'", "''") & "'")
    End Function

    ''' <summary>
    ''' Storing WFId here is what lets the Guid overload of SetEventWorkflowState and
    ''' SetEventHistory find the event later.
    ''' </summary>
    Public Shared Sub SetEventWorkflowID(ds As TORTERIODataSource, EventId As String, WorkflowId As String)
        ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT Set WFId='" & Replace(WorkflowId, "'", "''") & "' WHERE EventId='" & Replace(EventId, "'", "''") & "'")
    End Sub

    ''' <summary>
    ''' History is written first, because it reads the row before this UPDATE changes it. CHDAT
    ''' takes the server clock and CHUID is always set to 0.
    ''' </summary>
    Public Shared Sub SetEventWorkflowState(ds As TORTERIODataSource, EventId As String, State As WorkflowStates)
        SetEventHistory(ds, EventId, State)
        ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT Set StatusNum='" & CType(State, Integer) & "', StatusText='" & State.ToString() & "', CHDAT = GETDATE(), CHUID = 0 WHERE EventId='" & Replace(EventId, "'", "''") & "'")
    End Sub

    ''' <summary>
    ''' Guid.ToString gives the hyphenated form, so WFId must be stored that way for the WHERE
    ''' clause to match.
    ''' </summary>
    Public Shared Sub SetEventWorkflowState(ds As TORTERIODataSource, WorkflowId As Guid, State As WorkflowStates)
        SetEventHistory(ds, WorkflowId, State)
        ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT Set StatusNum='" & CType(State, Integer) & "', StatusText='" & State.ToString() & "', CHDAT = GETDATE(), CHUID = 0 WHERE WFId='" & WorkflowId.ToString() & "'")
    End Sub

    ''' <summary>
    ''' Passes Nothing as the state, so the history row keeps the current state. Unlike the state
    ''' setters, this UPDATE leaves CHDAT and CHUID alone.
    ''' </summary>
    Public Shared Sub SetEventCriticalSection(ds As TORTERIODataSource, EventId As String, CritSection As CriticalSections)
        SetEventHistory(ds, EventId, Nothing, CritSection)
        ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT Set IsInCriticalSection='" & CType(CritSection, Integer) & "', IsInCriticalSectionText='" & CritSection.ToString() & "' WHERE EventId='" & Replace(EventId, "'", "''") & "'")
    End Sub

    ''' <summary>
    ''' A Guid Id looks the event up by WFId and a String Id by EventId; any other type leaves the
    ''' query empty. Nothing is written unless exactly one row matches.
    ''' </summary>
    Public Shared Sub SetEventHistory(ds As TORTERIODataSource, Id As Object, Optional NewWorkflowState As WorkflowStates = Nothing, Optional NewCriticalSection As CriticalSections = CriticalSections.NonCriticalSection)
        Dim sql As String = ""
        If TypeOf Id Is Guid Then
            sql = "SELECT * FROM T_PM_EVROOT WHERE WFId='" & CType(Id, Guid).ToString & "'"
        ElseIf TypeOf Id Is String Then
            sql = "SELECT * FROM T_PM_EVROOT WHERE EventId='" & Replace(CType(Id, String), "'", "''") & "'"
        End If
        Dim _dt As DataTable = ds.RunQuery(sql)
        If _dt.Rows.Count = 1 Then
            Dim dr As DataRow = _dt.Rows(0)
            ' A null StatusNum counts as Unhandled.
            Dim oldWFState As WorkflowStates = CType(IIf(dr("StatusNum") Is DBNull.Value, WorkflowStates.Unhandled, dr("StatusNum")), WorkflowStates)
            ' An omitted state is 0, so the stored state is kept. Example: the row has StatusNum
            ' 20 and the caller passes Completed, so old is Started, new is Completed, and a
            ' history row is written.
            Dim newWFState As WorkflowStates = CType(IIf(NewWorkflowState = Nothing, oldWFState, NewWorkflowState), WorkflowStates)
            ' A null IsInCriticalSection counts as NonCriticalSection.
            Dim oldCriticalSection As CriticalSections = CType(IIf(dr("IsInCriticalSection") Is DBNull.Value, CriticalSections.NonCriticalSection, dr("IsInCriticalSection")), CriticalSections)
            ' Because NonCriticalSection equals Nothing, passing it also keeps the stored section.
            ' Example: the row is at CriticalSection2 (20) and the caller passes
            ' NonCriticalSection, so the new section stays 20 and this check finds no section
            ' change.
            Dim newCritSection As CriticalSections = CType(IIf(NewCriticalSection = Nothing, oldCriticalSection, NewCriticalSection), CriticalSections)
            ' Setting the same state or section again adds no history row.
            If oldWFState <> newWFState OrElse oldCriticalSection <> newCritSection Then
                sql = "INSERT INTO [T_PM_EVHISTORY]" & vbCrLf
                sql &= "([Bereich],[SubBereich],[EventSenderId],[EventId],[WFId],[Params],[ParamType],[CRDAT],[CRUID],[CHDAT],[CHUID],[OldStatusNum],[OldStatusText],"
                sql &= "[NewStatusNum],[NewStatusText],[OldIsInCriticalSection],[OldIsInCriticalSectionText],[NewIsInCriticalSection],"
                sql &= "[NewIsInCriticalSectionText],[EntryDate]) VALUES" & vbCrLf
                sql &= "(@bereich,@subbereich,@senderid,@eventid,@wfid,@params,@paramtype,@crdat,@cruid,@chdat,@chuid,@oldstate,@oldstatetext,@newstate,@newstatetext,"
                sql &= "@oldcrit,@oldcrittext,@newcrit,@newcrittext,GetDate())"
                ' Every event column is copied from the row read above, so the history shows the
                ' event as it was before the caller's UPDATE. EntryDate comes from GetDate() on
                ' the server.
                Dim dbp As New List(Of DbParameter)
                dbp.Add(ds.GetNewParameter("@bereich", dr("Bereich")))
                dbp.Add(ds.GetNewParameter("@subbereich", dr("SubBereich")))
                dbp.Add(ds.GetNewParameter("@senderid", dr("EventSenderId")))
                dbp.Add(ds.GetNewParameter("@eventid", dr("EventId")))
                dbp.Add(ds.GetNewParameter("@wfid", dr("WFId")))
                dbp.Add(ds.GetNewParameter("@params", dr("Params")))
                dbp.Add(ds.GetNewParameter("@paramtype", dr("ParamType")))
                dbp.Add(ds.GetNewParameter("@crdat", dr("CRDAT")))
                dbp.Add(ds.GetNewParameter("@cruid", dr("CRUID")))
                dbp.Add(ds.GetNewParameter("@chdat", dr("CHDAT")))
                dbp.Add(ds.GetNewParameter("@chuid", dr("CHUID")))
                dbp.Add(ds.GetNewParameter("@oldstate", oldWFState))
                dbp.Add(ds.GetNewParameter("@oldstatetext", oldWFState.ToString))
                dbp.Add(ds.GetNewParameter("@newstate", newWFState))
                dbp.Add(ds.GetNewParameter("@newstatetext", newWFState.ToString))
                dbp.Add(ds.GetNewParameter("@oldcrit", oldCriticalSection))
                dbp.Add(ds.GetNewParameter("@oldcrittext", oldCriticalSection.ToString))
                dbp.Add(ds.GetNewParameter("@newcrit", newCritSection))
                dbp.Add(ds.GetNewParameter("@newcrittext", newCritSection.ToString))
                ds.ExcecuteNonQuery(sql, dbp.ToArray())
            End If
        End If
    End Sub

#End Region

#Region "PM Scheduler related"

    ''' <summary>
    ''' Looks in the SQL Server catalog, so callers can skip scheduling when the table is absent. A
    ''' Nothing result counts as absent.
    ''' </summary>
    Public Shared Function ExistsScheduleTable(ds As TORTERIODataSource) As Boolean
        Dim dt As DataTable = ds.RunQuery("select * from sys.tables where name='T_PM_SCHEDULE'")
        Return (dt IsNot Nothing AndAlso dt.Rows.Count > 0)
    End Function

    ''' <summary>
    ''' Rows whose Active is NULL are excluded, because a comparison with NULL is not true.
    ''' </summary>
    Public Shared Function GetActiveSchedules(ds As TORTERIODataSource) As DataTable
        Dim sql As String = "SELECT * FROM T_PM_SCHEDULE WHERE Active<>0"
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' An empty next date turns the schedule off instead of storing a time. The string 'False' is
    ''' written into Active, and the row ID is concatenated from the DataRow.
    ''' </summary>
    Public Shared Sub SetNextDate(ds As TORTERIODataSource, dr As DataRow)
        Dim sql As String = ""
        Dim strNextDate As String = GetNextDate(dr)
        If strNextDate <> String.Empty Then
            sql = "UPDATE T_PM_SCHEDULE SET NextDate='" & strNextDate & "' WHERE ID=" & dr("ID")
        Else
            sql = "UPDATE T_PM_SCHEDULE SET Active='False' WHERE ID=" & dr("ID")
        End If
        ds.ExcecuteNonQuery(sql)
    End Sub

    ''' <summary>
    ''' Starts from NextDate, else FirstDate, else now, and adds the interval until the date is no
    ''' longer before now. A start already in the future comes back unchanged. Example: NextDate
    ''' yesterday 08:00, Intervall 6, IntervallTyp "Stunden", now 09:30 gives 14:00, 20:00, 02:00,
    ''' 08:00, then today 14:00.
    ''' </summary>
    Private Shared Function GetNextDate(dr As DataRow) As String
        Dim NextDate As String = ""
        ' Both Intervall and a non-empty IntervallTyp are needed, and a past start must move
        ' forward by them. Otherwise the result is empty.
        If Not IsDBNull(dr("Intervall")) AndAlso _
            Not IsDBNull(dr("IntervallTyp")) AndAlso _
            dr("IntervallTyp") <> String.Empty Then
            Dim value As Integer = dr("Intervall")
            Dim intervallTyp As String = dr("IntervallTyp")
            ' Now is captured once, so the loop compares against a fixed moment and stops
            ' reliably.
            Dim jetzt As Date = Date.Now
            Dim NextDateDT As Date = jetzt
            ' DBNull.ToString is empty, so a NULL NextDate falls through to FirstDate.
            If dr("NextDate").ToString() <> String.Empty Then
                NextDateDT = TORTERIO.BLL.FMCommon.FromX14Date(dr("NextDate"))
            ElseIf dr("NextDate").ToString = String.Empty AndAlso dr("FirstDate").ToString <> String.Empty Then
                NextDateDT = TORTERIO.BLL.FMCommon.FromX14Date(dr("FirstDate"))
            End If


            'Kein Plan gefunden -- nächsten Plan bestimmen
            Do While NextDateDT < jetzt
                Dim previousDT As Date = NextDateDT
                ' Unit names are matched without regard to case, so "Tage" and "tage" are treated
                ' the same.
                Select Case intervallTyp.ToLower()
                    Case "sekunden"
                        NextDateDT = NextDateDT.AddSeconds(value)
                    Case "minuten"
                        NextDateDT = NextDateDT.AddMinutes(value)
                    Case "stunden"
                        NextDateDT = NextDateDT.AddHours(value)
                    Case "tage"
                        NextDateDT = NextDateDT.AddDays(value)
                    Case "wochen"
                        ' A week is handled as seven days.
                        NextDateDT = NextDateDT.AddDays(value * 7)
                    Case "monate"
                        ' AddMonths clamps to the end of the month. For example, January 31 plus
                        ' one month gives the last day of February, and later steps continue from
                        ' that clamped day.
                        NextDateDT = NextDateDT.AddMonths(value)
                    Case "jahre"
                        NextDateDT = NextDateDT.AddYears(value)
                End Select
                ' An unknown unit or an Intervall of 0 or less does not move the date forward.
                If NextDateDT <= previousDT Then Return String.Empty
            Loop
            ' The result goes back out in the same X14 string format that NextDate and FirstDate
            ' were read in.
            NextDate = TORTERIO.BLL.FMCommon.ToX14Date(NextDateDT)
        End If
        Return NextDate
    End Function

#End Region

End Class
