' Static data-access helpers over the T_PM_* tables for creating, finding, aborting and waiting on
' events, reading their XML-serialized parameters, and keeping task rows. Every method takes the
' data source and runs parameterized SQL through RunQuery or ExcecuteNonQuery. Single values go
' through GetScalar, which turns "no row" and database NULL into Nothing; callers then rely on VB
' treating a Nothing string as equal to String.Empty. Event creation and aborting are coupled:
' CreateEventAbortExsisting first aborts the active event with the same Bereich, SubBereich and
' sender. It only inserts the new row once that abort has been confirmed.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.IO
Imports System.Xml.Serialization
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime
Imports System.Threading
Imports System.Linq


''' <summary>
''' Holds no instance state; all members are Shared and each call works only through the data source
''' passed in.
''' </summary>
Public Class PMClient

#Region "Const"
    ''' <summary>
    ''' Bounds the polling in AbortEvent. The loop exits once its counter exceeds this value, so it
    ''' waits at most six times 600 ms, about 3.6 seconds.
    ''' </summary>
    Friend Const MAX_RETRIES As Integer = 5
#End Region


#Region "Create"

    ''' <summary>
    ''' Convenience overload that stores an empty second sender id.
    ''' </summary>
    Public Shared Function CreateEvent(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String, ByVal SenderId As String, ByVal Param As Object, ByVal UID As Integer) As String
        Return CreateEvent(ds, Bereich, SubBereich, SenderId, String.Empty, Param, UID)
    End Function


    ''' <summary>
    ''' Inserts one event row in its initial workflow and critical-section state and returns the
    ''' generated EventId, which the other methods use to look the row up.
    ''' </summary>
    Public Shared Function CreateEvent(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String, ByVal SenderId As String, ByVal SenderId2 As String, ByVal Param As Object, ByVal UID As Integer) As String
        Dim sql As String = "INSERT INTO [T_PM_EVROOT]" & vbNewLine
        sql &= "([Bereich],[SubBereich],[EventSenderId],[EventSenderId2],[EventId],[StatusNum],[StatusText],[IsInCriticalSection],[IsInCriticalSectionText],[Params],[ParamType],[CRDAT]" & vbNewLine
        sql &= ",[CRUID],[CHDAT],[CHUID]) VALUES " & vbNewLine
        ' @uid is bound once but fills both CRUID and CHUID. Both timestamps come from the
        ' database clock through GetDate(), not from this machine.
        sql &= "(@bereich,@subbereich,@senderid,@senderid2,@eventid,@status,@statustext,@crit,@crittext,@param,@paramtype,GetDate(),@uid,GetDate(),@uid )"

        ' Example: Bereich "A" and SubBereich "B" give "A__B__" followed by a fresh GUID, so the
        ' id is unique even for repeated senders.
        Dim EventId As String = Bereich & "__" & SubBereich & "__" & System.Guid.NewGuid.ToString
        Dim StrParam As String = ""
        Dim ParamType As String = ""
        ' A Nothing Param leaves both Params and ParamType empty, and GetEventParam then returns
        ' Nothing for this event.
        If Not Param Is Nothing Then
            Dim SW As New StringWriter
            Dim xs As New XmlSerializer(Param.GetType)
            xs.Serialize(SW, Param)
            StrParam = SW.ToString
            ' Stores "Namespace.Type, AssemblyName" so that Type.GetType in GetEventParam can find
            ' the type again outside this assembly.
            ParamType = Param.GetType.ToString & ", " & Param.GetType.Assembly.GetName.Name
        End If

        Dim PA As New List(Of DbParameter)
        PA.Add(ds.GetNewParameter("@bereich", Bereich))
        PA.Add(ds.GetNewParameter("@subbereich", SubBereich))
        PA.Add(ds.GetNewParameter("@senderid", SenderId))
        PA.Add(ds.GetNewParameter("@senderid2", SenderId2))
        PA.Add(ds.GetNewParameter("@eventid", EventId))
        PA.Add(ds.GetNewParameter("@status", WorkflowStates.Unhandled))
        PA.Add(ds.GetNewParameter("@statustext", WorkflowStates.Unhandled.ToString))
        PA.Add(ds.GetNewParameter("@crit", CriticalSections.NonCriticalSection))
        PA.Add(ds.GetNewParameter("@crittext", CriticalSections.NonCriticalSection.ToString))
        PA.Add(ds.GetNewParameter("@param", StrParam))
        PA.Add(ds.GetNewParameter("@paramtype", ParamType))
        PA.Add(ds.GetNewParameter("@uid", UID))

        ds.ExcecuteNonQuery(sql, PA.ToArray)
        Return EventId
    End Function

    ''' <summary>
    ''' Returns String.Empty without inserting when the running workflow did not confirm the abort
    ''' in time, so callers must check the result before using it as an EventId.
    ''' </summary>
    Public Shared Function CreateEventAbortExsisting(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String, ByVal SenderId As String, ByVal Param As Object, ByVal UID As Integer) As String
        If AbortEvent(ds, Bereich, SubBereich, SenderId) Then
            Return CreateEvent(ds, Bereich, SubBereich, SenderId, Param, UID)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Records an exception as an event with Bereich "Error", the exception type name as
    ''' SubBereich, rkvid as sender and UID 0; any previous active error event for that sender is
    ''' aborted first.
    ''' </summary>
    Public Shared Sub CreateErrorEvent(ByVal ds As TORTERIODataSource, ByVal ex As Exception, ByVal rkvid As String, ByVal bereich As String, ByVal subbereich As String)

        Try
            Dim PMErr As New BLL.PMError(ex.GetType.Name, ex.ToString, rkvid, bereich, subbereich)
            CreateEventAbortExsisting(ds, "Error", ex.GetType.Name, rkvid, PMErr, 0)
        Catch ex2 As SqlException
            ds.CloseConnection()
            ds.OpenConnection()
            ds.CloseConnection()

            Dim PMErr As New BLL.PMError(ex.GetType.Name, ex.ToString, rkvid, bereich, subbereich)
            CreateEventAbortExsisting(ds, "Error", ex.GetType.Name, rkvid, PMErr, 0)

        Catch ex3 As Exception
            Throw ex3
        End Try
    End Sub

#End Region

#Region "Read"

    ''' <summary>
    ''' Returns the first row for the EventId, skipping rows with StatusNum 900, or Nothing when
    ''' none match.
    ''' </summary>
    Public Shared Function GetEventRow(ByVal ds As TORTERIODataSource, ByVal EventID As String) As DataRow
        Dim sqlt As String = "SELECT * FROM T_PM_EVROOT WHERE EventId=@eventid AND StatusNum<>900"
        Dim res As DataTable = ds.RunQuery(sqlt, ds.GetNewParameter("@eventid", EventID))
        If res.Rows.Count > 0 Then Return res.Rows(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Only rows whose StatusNum is 10, 20, 30 or 60 count. With no ORDER BY, several matches yield
    ''' whichever row the query returns first. No match gives Nothing.
    ''' </summary>
    Public Shared Function GetEventId(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String, ByVal EventSenderId As String) As String
        Dim sql As String = "SELECT EventId FROM T_PM_EVROOT WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid"
        sql &= " AND StatusNum in (10,20,30,60)"
        Return GetScalar(ds, sql, ds.GetNewParameter("@bereich", Bereich), ds.GetNewParameter("@subbereich", SubBereich), ds.GetNewParameter("@senderid", EventSenderId))
    End Function

    ''' <summary>
    ''' The Object from GetScalar is converted to Integer, so "no matching row" comes back as 0
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function GetEventRowId(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String, ByVal EventSenderId As String) As Integer
        Dim sql As String = "SELECT ID FROM T_PM_EVROOT WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid"
        sql &= " AND StatusNum in (10,20,30,60)"
        Return GetScalar(ds, sql, ds.GetNewParameter("@bereich", Bereich), ds.GetNewParameter("@subbereich", SubBereich), ds.GetNewParameter("@senderid", EventSenderId))
    End Function
    ''' <summary>
    ''' No status filter here, so finished events are found too. A missing EventId yields 0.
    ''' </summary>
    Public Shared Function GetEventRowIdByEventId(ByVal ds As TORTERIODataSource, ByVal eventId As String) As Integer
        Dim sql As String = "SELECT ID FROM T_PM_EVROOT WHERE EventId=@eventid"
        Return GetScalar(ds, sql, ds.GetNewParameter("@eventid", eventId))
    End Function


    ''' <summary>
    ''' Bereich is fixed to 'Rechte' and StatusNum must be at most 50. Sorting by CRDAT descending
    ''' makes the newest matching event the one returned.
    ''' </summary>
    Public Shared Function GetRechteEventId(ByVal ds As TORTERIODataSource, ByVal SubBereich As String, ByVal EventSenderId As String) As String
        Dim sql As String = "SELECT EventId FROM T_PM_EVROOT WHERE Bereich='Rechte' AND SubBereich=@subbereich AND EventSenderId=@senderid" & vbNewLine
        sql &= "AND StatusNum <= 50 order by CRDAT desc"
        Return GetScalar(ds, sql, ds.GetNewParameter("@subbereich", SubBereich), ds.GetNewParameter("@senderid", EventSenderId))
    End Function

    ''' <summary>
    ''' Reads the first column of the first row. A null table, zero rows, zero columns or a DBNull
    ''' cell all give Nothing, which the typed callers then convert implicitly.
    ''' </summary>
    Private Shared Function GetScalar(ByVal ds As TORTERIODataSource, ByVal sql As String, ByVal ParamArray pa() As DbParameter) As Object
        Dim res As DataTable = ds.RunQuery(sql, pa)
        If Not res Is Nothing AndAlso res.Rows.Count > 0 AndAlso res.Columns.Count > 0 Then
            Dim v As Object = res.Rows(0)(0)
            If Not v Is DBNull.Value Then Return v
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same filter and order as GetRechteEventId but returns every matching EventId, newest first.
    ''' </summary>
    Public Shared Function GetRechteEventIds(ByVal ds As TORTERIODataSource, ByVal SubBereich As String, ByVal EventSenderId As String) As DataTable
        Dim sql As String = "SELECT EventId FROM T_PM_EVROOT WHERE Bereich='Rechte' AND SubBereich=@subbereich AND EventSenderId=@senderid" & vbNewLine
        sql &= "AND StatusNum <= 50 order by CRDAT desc"
        Return ds.RunQuery(sql, ds.GetNewParameter("@subbereich", SubBereich), ds.GetNewParameter("@senderid", EventSenderId))
    End Function

    ''' <summary>
    ''' Yields the WFID only while StatusNum is 20 or 30. A NULL WFID also gives Nothing, so
    ''' AbortEvent treats such an event as not running.
    ''' </summary>
    Private Shared Function GetWorkflowIdIfRunning(ByVal ds As TORTERIODataSource, ByVal EventId As String) As String
        Dim Result As Object = GetScalar(ds, "SELECT WFID FROM T_PM_EVROOT WHERE EventId=@eventid AND StatusNum in (20,30)", ds.GetNewParameter("@eventid", EventId))
        If Not Result Is Nothing Then Return Result.ToString
        Return Nothing
    End Function

#End Region


#Region "ReadList"

    ''' <summary>
    ''' Queries each of four states separately and merges them in the order Unhandled, Started,
    ''' Persisted, Suspended. The result is never Nothing, only possibly empty.
    ''' </summary>
    Public Shared Function GetEvents(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String, ByVal SenderId As String) As Dictionary(Of String, PMEvent)
        Dim ret As New Dictionary(Of String, PMEvent)
        JoinDict(GetEvents(ds, Bereich, SubBereich, SenderId, WorkflowStates.Unhandled), ret)
        JoinDict(GetEvents(ds, Bereich, SubBereich, SenderId, WorkflowStates.Started), ret)
        JoinDict(GetEvents(ds, Bereich, SubBereich, SenderId, WorkflowStates.Persisted), ret)
        JoinDict(GetEvents(ds, Bereich, SubBereich, SenderId, WorkflowStates.Suspended), ret)
        Return ret
    End Function

    ''' <summary>
    ''' Copies entries missing from dest and never overwrites, so the first state query that
    ''' returned a key wins. A Nothing src, as the per-state GetEvents returns for no rows, is
    ''' skipped.
    ''' </summary>
    Private Shared Sub JoinDict(ByVal src As IDictionary(Of String, PMEvent), ByRef dest As IDictionary(Of String, PMEvent))
        If Not src Is Nothing AndAlso Not dest Is Nothing Then
            For Each k As String In src.Keys
                If Not dest.ContainsKey(k) Then
                    dest.Add(k, src(k))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Get all Events by senderid and state
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="Bereich"></param>
    ''' <param name="SubBereich"></param>
    ''' <param name="SenderId"></param>
    ''' <param name="State"></param>
    ''' <returns></returns>
    Public Shared Function GetEvents(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String, ByVal SenderId As String, ByVal State As WorkflowStates?) As Dictionary(Of String, PMEvent)
        ' Passes no dates, so the time-period filter is left out.
        Return GetEvents(ds, Bereich, SubBereich, SenderId, State, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Get all events by senderid, state and time period
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="Bereich"></param>
    ''' <param name="SubBereich"></param>
    ''' <param name="SenderId"></param>
    ''' <param name="State"></param>
    ''' <param name="startdate"></param>
    ''' <param name="enddate"></param>
    ''' <returns></returns>
    Public Shared Function GetEvents(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String, ByVal SenderId As String, ByVal State As WorkflowStates?, ByVal startdate As DateTime?, ByVal enddate As DateTime?) As Dictionary(Of String, PMEvent)
        ' Bereich and SubBereich are matched with LIKE, so callers may pass SQL wildcards such as
        ' "%" to widen the search.
        Dim sql As String = "SELECT * FROM T_PM_EVROOT WHERE Bereich like @bereich AND SubBereich like @subbereich"
        Dim pa As New List(Of DbParameter)({ds.GetNewParameter("bereich", Bereich), ds.GetNewParameter("subbereich", SubBereich)})
        ' A Nothing SenderId or State drops that condition entirely instead of matching NULL.
        If Not SenderId Is Nothing Then
            sql &= " AND EventSenderId = @senderid"
            pa.Add(ds.GetNewParameter("senderid", SenderId))
        End If
        If State.HasValue Then
            sql &= " And StatusNum = @statusnum"
            pa.Add(ds.GetNewParameter("statusnum", State))
        End If
        ' The period filter is applied only when both dates are given. It tests CHDAT, the
        ' last-change time, with BETWEEN, which includes both ends.
        If startdate.HasValue AndAlso enddate.HasValue Then
            sql &= " and chdat between @startdate and @enddate "
            pa.Add(ds.GetNewParameter("startdate", startdate.Value))
            pa.Add(ds.GetNewParameter("enddate", enddate.Value))
        End If

        Dim at As DataTable = ds.RunQuery(sql, pa.ToArray)
        ' Returns Nothing, not an empty dictionary, when no row matches. Dictionary.Add throws if
        ' two rows share one EventId.
        If Not at Is Nothing AndAlso at.Rows.Count > 0 Then
            Dim ret As New Dictionary(Of String, PMEvent)
            For Each r As DataRow In at.Rows
                Dim ev As PMEvent = PMEvent.FromRow(r)
                ret.Add(ev.EventId, ev)
            Next
            Return ret
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetEvents(ByVal ds As TORTERIODataSource, ByVal bereich As String, ByVal subBereich As String) As IEnumerable(Of PMEvent)
        ' Passes Nothing for sender and state, so every event of the area in any state is
        ' returned. The If(...) turns a Nothing result into an empty sequence.
        Return If(GetEvents(ds, bereich, subBereich, Nothing, Nothing)?.Values?.AsEnumerable(), Enumerable.Empty(Of PMEvent)())
    End Function

    Public Shared Function GetPMEntries(ByVal ds As TORTERIODataSource) As IEnumerable(Of PMEntry)

        ' Every map row is kept. Schedule rows join when their Bereich and SubBereich match the
        ' map's values used as LIKE patterns, and coalesce prefers the schedule's names. Intervall
        ' is built as lower-case Intervall, a space, then IntervallTyp with its first letter
        ' upper-cased: "2" and "days" become "2 Days". Map rows without a schedule get NULL
        ' schedule columns.
        Dim sql = "
					SELECT coalesce(sched.[Bereich], map.bereich) Bereich
						, coalesce(sched.[Subbereich], map.Subbereich) Subbereich
						, map.bereich
						, map.SubBereich
						, sched.bereich
						, sched.Subbereich
						, map.[WFXOML]
						, map.[AutoSend]
						, map.[GroupEmails]
						, dbo.FromX14Date(sched.NextDate) NextDate
						, lower(sched.Intervall) + ' ' + upper(left(sched.IntervallTyp, 1)) + SUBSTRING(sched.IntervallTyp, 2, 999) Intervall
						, sched.Active
					FROM T_PM_EVROOT_MAP map
					LEFT JOIN T_PM_SCHEDULE sched ON sched.Bereich LIKE map.Bereich
						AND sched.SubBereich LIKE map.SubBereich
			"

        Dim result = ds.RunQuery(sql).AsEnumerable()


        ' The query has already run, but each PMEntry is built only when the sequence is
        ' enumerated, and again on every enumeration.
        Return From row In result
               Select New PMEntry(row)

    End Function
    ''' <summary>
    ''' eventRowId is the numeric ID of the event row, as returned by GetEventRowId, not the string
    ''' EventId. Rows are mapped lazily to PMEmailEntry.
    ''' </summary>
    Public Shared Function GetEventMails(ByVal ds As TORTERIODataSource, ByVal eventRowId As Integer) As IEnumerable(Of PMEmailEntry)
        Dim sql = "
						SELECT [ID]
					, [EventRowId]
					, [EventId]
					, [WFId]
					, [EMailTo]
					, [EMailCC]
					, [EMailBCC]
					, [EMailFrom]
					, [EMailReply]
					, [Subject]
					, [Template]
					, [SMTPServer]
					, [SMTPPort]
					, [ignoreMail]
					, [sendMail]
					, [CRDATE]
					, [ignoreDATE]
					, [sendDATE]
					, [Errormessage]
				FROM T_PM_EMAIL	
				WHERE eventrowid = @eventrowid
				"

        Dim result = ds.RunQuery(sql, ds.GetNewParameter("eventrowid", eventRowId)).AsEnumerable()
        Return From row In result Select New PMEmailEntry(row)

    End Function
    ''' <summary>
    ''' Returns the Name/Value rows attached to one mail row from GetEventMails, as a plain
    ''' DataTable.
    ''' </summary>
    Public Shared Function GetMailParams(ByVal ds As TORTERIODataSource, ByVal mailRowId As Integer) As DataTable
        Dim sql As String = "
						SELECT [ID]
							, [EmailRowId]
							, [Name]
							, [Value]
						FROM T_PM_EMAIL_PARAM
						WHERE EmailRowId = @mailrowid
						"
        Return ds.RunQuery(sql, ds.GetNewParameter("mailrowid", mailRowId))

    End Function
#End Region

#Region "Wait"

    ''' <summary>
    ''' Polls the event's StatusNum every 200 ms until it is Aborted, Completed or LoaderException,
    ''' or until Timeout milliseconds pass. For example, 1000 ms gives about five reads.
    ''' </summary>
    Public Shared Function WaitForEventCompleted(ByVal ds As TORTERIODataSource, ByVal EventId As String, ByVal Timeout As Integer) As WorkflowStates
        Dim StateNum As WorkflowStates
        Dim start As DateTime = Now
        While (Now - start).TotalMilliseconds < Timeout
            ' A missing row gives Nothing, which converts to the enum's zero value. A Timeout of 0
            ' or less skips the loop and returns that zero value.
            StateNum = GetScalar(ds, "SELECT StatusNum FROM T_PM_EVROOT WHERE EventId=@eventid", ds.GetNewParameter("@eventid", EventId))
            If StateNum = WorkflowStates.Aborted Or StateNum = WorkflowStates.Completed Or StateNum = WorkflowStates.LoaderException Then Return StateNum
            Thread.Sleep(200)
        End While
        ' On timeout the last state read is returned, so callers must test it rather than assume
        ' completion.
        Return StateNum
    End Function

#End Region

#Region "Event Params"


    ''' <summary>
    ''' Rebuilds the object stored by CreateEvent. The stored type name is resolved with
    ''' Type.GetType, with errors suppressed and case ignored. A stored type name that cannot be
    ''' resolved raises TypeLoadException.
    ''' </summary>
    Public Shared Function GetEventParam(ByVal ds As TORTERIODataSource, ByVal EventId As String) As Object
        Dim typestring As String = GetScalar(ds, "SELECT ParamType FROM T_PM_EVROOT WHERE EventId=@eventid", ds.GetNewParameter("@eventid", EventId))
        ' A Nothing type string, from a missing row or NULL column, compares equal to String.Empty
        ' here, so such events also return Nothing.
        If typestring <> String.Empty Then
            Dim ReturnType As Type
            ReturnType = Type.GetType(typestring, False, True)
            If Not ReturnType Is Nothing Then
                Dim StrParam As String = GetScalar(ds, "SELECT Params FROM T_PM_EVROOT WHERE EventId=@eventid", ds.GetNewParameter("@eventid", EventId))
                Dim ReturnObject As Object = Nothing
                Using sr As New StringReader(StrParam)
                    Dim xs As New XmlSerializer(ReturnType)
                    ReturnObject = xs.Deserialize(sr)
                End Using
                Return ReturnObject
            Else
                Throw New TypeLoadException("Type " & typestring & " could not be loaded.")
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Deserializes Params as T. The stored ParamType is only tested for emptiness and is never
    ''' compared with T, so T must match the stored XML.
    ''' </summary>
    Public Shared Function GetEventParam(Of T)(ByVal ds As TORTERIODataSource, ByVal EventId As String) As T
        Dim typestring As String = GetScalar(ds, "SELECT ParamType FROM T_PM_EVROOT WHERE EventId=@eventid", ds.GetNewParameter("@eventid", EventId))
        ' Unlike the untyped overload, an event without a stored type raises TypeLoadException
        ' instead of returning Nothing.
        If typestring <> String.Empty Then
            Dim StrParam As String = GetScalar(ds, "SELECT Params FROM T_PM_EVROOT WHERE EventId=@eventid", ds.GetNewParameter("@eventid", EventId))
            Dim ReturnObject As T
            ReturnObject = Nothing
            Using sr As New StringReader(StrParam)
                Dim xs As New XmlSerializer(GetType(T))
                ReturnObject = CType(xs.Deserialize(sr), T)
            End Using
            Return ReturnObject
        Else
            Throw New TypeLoadException("Type " & typestring & " could not be loaded.")
        End If
    End Function

    Public Shared Function GetEventParamString(ByVal ds As TORTERIODataSource, ByVal EventId As String) As String
        Dim param As Object
        ' isnull turns a NULL Params into an empty string, so Nothing is returned only when no row
        ' has this EventId.
        param = GetScalar(ds, "SELECT isnull(Params,'') FROM T_PM_EVROOT WHERE EventId=@eventid", ds.GetNewParameter("@eventid", EventId))
        If Not param Is Nothing Then Return param.ToString
        Return Nothing
    End Function


    Public Shared Function AutoSend(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String) As Boolean
        ' The LIKE is reversed: the arguments are tested against the map's Bereich and SubBereich
        ' as patterns, so a stored "A%" matches the argument "AB". No matching row converts to
        ' False.
        Dim ss As String = "SELECT AutoSend FROM T_PM_EVROOT_MAP WHERE @bereich like Bereich AND @subbereich like SubBereich"
        Return GetScalar(ds, ss, ds.GetNewParameter("@bereich", Bereich), ds.GetNewParameter("@subbereich", SubBereich))
    End Function
#End Region

#Region "Exsists"

    Public Shared Function EventAlreadyExists(ByVal ds As TORTERIODataSource, ByVal EventID As String, ByVal bereich As String, ByVal subbereich As String, ByVal eventsenderid As String) As Boolean
        ' True when some other event, with a different EventId, for the same Bereich, SubBereich
        ' and sender has StatusNum below 50.
        Dim sqlt As String = "SELECT * FROM T_PM_EVROOT WHERE Bereich=@bereich AND SubBereich=@subbereich AND EventSenderId=@senderid AND EventId<>@eventid AND StatusNum<50"
        If ds.RunQuery(sqlt, ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@subbereich", subbereich), ds.GetNewParameter("@senderid", eventsenderid), ds.GetNewParameter("@eventid", EventID)).Rows.Count > 0 Then Return True
        Return False
    End Function

#End Region

#Region "Delete"
#Region "Abort"
    ''' <summary>
    ''' A running event, one with a WFID, gets RequestAbort, and the method then waits for the
    ''' workflow to leave the running states. Any other event is set to Aborted directly. False
    ''' means the workflow was still running after the retries.
    ''' </summary>
    Public Shared Function AbortEvent(ByVal ds As TORTERIODataSource, ByVal EventId As String) As Boolean
        Dim WFID As String = GetWorkflowIdIfRunning(ds, EventId)
        Dim sent As Boolean = True
        If WFID <> String.Empty Then
            ServerInterfaceDBLayer.SetEventWorkflowState(ds, EventId, WorkflowStates.RequestAbort)
            Dim cnt As Integer = 0
            ' Trace: counter 0 through 5 each sleep 600 ms. At the seventh check the counter is 6,
            ' exceeds MAX_RETRIES, and the loop ends with False.
            While GetWorkflowIdIfRunning(ds, EventId) <> String.Empty
                If cnt > MAX_RETRIES Then
                    sent = False
                    Exit While
                End If
                System.Threading.Thread.Sleep(600)
                cnt += 1
            End While
        Else
            ServerInterfaceDBLayer.SetEventWorkflowState(ds, EventId, WorkflowStates.Aborted)
        End If

        Return sent
    End Function


    ''' <summary>
    ''' An empty or Nothing EventId means no active event matched, which counts as a successful
    ''' abort and returns True.
    ''' </summary>
    Public Shared Function AbortEvent(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal SubBereich As String, ByVal SenderId As String) As Boolean
        Dim EventId As String = GetEventId(ds, Bereich, SubBereich, SenderId)
        If EventId <> String.Empty Then
            Return AbortEvent(ds, EventId)
        Else
            Return True
        End If
    End Function
#End Region
#End Region

#Region "Tasks"
    ''' <summary>
    ''' Returns the task row ID for this RKVId and Range, or Nothing when none exists. If several
    ''' Task values share the pair, the first returned row's ID is used.
    ''' </summary>
    Public Shared Function TaskExists(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Range As String) As Integer?
        Return GetScalar(ds, "SELECT ID FROM T_PM_TASK WHERE RKV_ID=@rkvid AND Range=@range", ds.GetNewParameter("@rkvid", RKVId), ds.GetNewParameter("@range", Range))
    End Function

    ''' <summary>
    ''' Adds Task to the key; this is the lookup SaveTask uses to choose between UPDATE and INSERT.
    ''' </summary>
    Public Shared Function TaskExists(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Range As String, ByVal Task As String) As Integer?
        Return GetScalar(ds, "SELECT ID FROM T_PM_TASK WHERE RKV_ID=@rkvid AND Range=@range AND TASK=@task", ds.GetNewParameter("@rkvid", RKVId), ds.GetNewParameter("@range", Range), ds.GetNewParameter("@task", Task))
    End Function
    ''' <summary>
    ''' Returns every task row with the given Task and Range, across all RKVIds.
    ''' </summary>
    Public Shared Function GetTasks(ByVal ds As TORTERIODataSource, ByVal Range As String, ByVal Task As String) As DataTable
        Return ds.RunQuery("SELECT * FROM T_PM_TASK WHERE TASK=@task AND Range=@range", ds.GetNewParameter("@task", Task), ds.GetNewParameter("@range", Range))
    End Function
    ''' <summary>
    ''' Returns the first row for RKVId and Range, whatever its Task, as a PMTask, or Nothing.
    ''' </summary>
    Public Shared Function GetTask(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Range As String) As PMTask
        Dim at As DataTable = ds.RunQuery("SELECT * FROM T_PM_TASK WHERE RKV_ID=@rkvid AND Range=@range", ds.GetNewParameter("@rkvid", RKVId), ds.GetNewParameter("@range", Range))
        If Not at Is Nothing AndAlso at.Rows.Count > 0 Then
            Return PMTask.FromRow(at.Rows(0))
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetTask(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Range As String, ByVal Task As String) As PMTask
        Dim at As DataTable = ds.RunQuery("SELECT * FROM T_PM_TASK WHERE RKV_ID=@rkvid AND Range=@range AND TASK=@task", ds.GetNewParameter("@rkvid", RKVId), ds.GetNewParameter("@range", Range), ds.GetNewParameter("@task", Task))
        If Not at Is Nothing AndAlso at.Rows.Count > 0 Then
            Return PMTask.FromRow(at.Rows(0))
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Looks a task up by its row ID; Nothing when absent.
    ''' </summary>
    Public Shared Function GetTask(ByVal ds As TORTERIODataSource, ByVal ID As Integer) As PMTask
        Dim at As DataTable = ds.RunQuery("SELECT * FROM T_PM_TASK WHERE ID=" & ID)
        If Not at Is Nothing AndAlso at.Rows.Count > 0 Then
            Return PMTask.FromRow(at.Rows(0))
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Builds a PMTask from the key fields only, so the optional columns are left out of the save.
    ''' </summary>
    Public Shared Function SaveTask(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Range As String, ByVal Task As String, ByVal UID As Integer) As PMTask
        Dim NewTask As New PMTask(Range, RKVId, Task)
        Return SaveTask(ds, NewTask, UID)

    End Function

    ''' <summary>
    ''' Inserts or updates by RKVId, Range and Task, then reads the row back. Optional columns are
    ''' written only when non-empty or set, so an update never clears a column that is stored.
    ''' </summary>
    Public Shared Function SaveTask(ByVal ds As TORTERIODataSource, ByVal Task As PMTask, ByVal UID As Integer) As PMTask
        Dim PL As New List(Of DbParameter)
        If Task.Value <> String.Empty Then
            PL.Add(ds.GetNewParameter("@value", Task.Value))
        End If
        If Task.ValueXML <> String.Empty Then
            PL.Add(ds.GetNewParameter("@valuexml", Task.ValueXML))
        End If
        If Task.UID.HasValue Then
            PL.Add(ds.GetNewParameter("@uid", Task.UID.Value))
        End If
        If Task.PNR <> String.Empty Then
            PL.Add(ds.GetNewParameter("@pnr", Task.PNR))
        End If
        If Task.PNRSub <> String.Empty Then
            PL.Add(ds.GetNewParameter("@pnrsub", Task.PNRSub))
        End If

        ' Column names come from the parameter names with "@" removed. For example, only Value set
        ' on existing row 7 gives "UPDATE T_PM_TASK SET CHDAT=@chdat,CHUID=@chuid,value=@value
        ' WHERE ID=7".
        Dim ID As Integer? = TaskExists(ds, Task.RKVId, Task.Range, Task.Task)
        Dim Sql As String
        If ID.HasValue Then
            Sql = "UPDATE T_PM_TASK SET CHDAT=@chdat,CHUID=@chuid,"
            For Each p As DbParameter In PL
                Sql &= p.ParameterName.Replace("@", "") & "=@" & p.ParameterName.ToLower.Replace("@", "") & ","
            Next
            ' Removes the comma left after the last column, which is also needed when no optional
            ' parameter was added.
            Sql = Sql.TrimEnd(",")
            Sql &= " WHERE ID=" & ID.Value
        Else
            Sql = "INSERT INTO T_PM_TASK (RANGE,RKV_ID,TASK,CRDAT,CRUID,CHDAT,CHUID,"
            Dim pp As String = " VALUES (@range,@rkv_id,@task,@crdat,@cruid,@chdat,@chuid,"
            For Each p As DbParameter In PL
                Sql &= p.ParameterName.Replace("@", "") & ","
                pp &= "@" & p.ParameterName.ToLower.Replace("@", "") & ","
            Next
            Sql = Sql.TrimEnd(",")
            pp = pp.TrimEnd(",")
            Sql &= ") " & pp & ")"
        End If
        ' The key and audit parameters are added only after the SQL text is built, so the loops
        ' above never turn them into extra columns; the UPDATE simply leaves some of them
        ' unreferenced.
        PL.Add(ds.GetNewParameter("@range", Task.Range))
        PL.Add(ds.GetNewParameter("@rkv_id", Task.RKVId))
        PL.Add(ds.GetNewParameter("@task", Task.Task))
        PL.Add(ds.GetNewParameter("@crdat", Now))
        PL.Add(ds.GetNewParameter("@cruid", UID))
        PL.Add(ds.GetNewParameter("@chdat", Now))
        PL.Add(ds.GetNewParameter("@chuid", UID))
        ds.ExcecuteNonQuery(Sql, PL.ToArray)
        ' Reads the saved row back by its key, so the returned PMTask reflects the database,
        ' including the assigned ID.
        Return GetTask(ds, Task.RKVId, Task.Range, Task.Task)
    End Function

    ''' <summary>
    ''' Deletes every task of this RKVId and Range, whatever its Task value.
    ''' </summary>
    Public Shared Sub DeleteTask(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Range As String)
        ds.ExcecuteNonQuery("DELETE FROM T_PM_TASK WHERE RKV_ID=@rkvid AND Range=@range", {ds.GetNewParameter("@rkvid", RKVId), ds.GetNewParameter("@range", Range)})
    End Sub
    Public Shared Sub DeleteTask(ByVal ds As TORTERIODataSource, ByVal RKVId As String, ByVal Range As String, ByVal Task As String)
        ds.ExcecuteNonQuery("DELETE FROM T_PM_TASK WHERE RKV_ID=@rkvid AND Range=@range AND TASK=@task", {ds.GetNewParameter("@rkvid", RKVId), ds.GetNewParameter("@range", Range), ds.GetNewParameter("@task", Task)})
    End Sub

    ''' <summary>
    ''' Deletes one task row by its numeric ID; nothing is deleted when no row has it.
    ''' </summary>
    Public Shared Sub DeleteTask(ByVal ds As TORTERIODataSource, ByVal Id As Integer)
        ds.ExcecuteNonQuery("DELETE FROM T_PM_TASK WHERE ID=" & Id)
    End Sub
#End Region

End Class
