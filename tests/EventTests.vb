Imports System.Threading
Imports Xunit

''' <summary>
''' Its serialized form is what GetEventParamString returns, which is why the test looks for an
''' element like &lt;Name&gt;n&lt;/Name&gt;.
''' </summary>
Public Class SampleParam
    Public Property Name As String
    Public Property Count As Integer
End Class

Public Class EventTests
    ''' <summary>
    ''' Each test gets its own data source; tests keep apart by Unique area names rather than by
    ''' deleting rows.
    ''' </summary>
    Private ReadOnly ds As TORTERIO.XMLStructure.TORTERIODataSource = TestDb.Open()

    ''' <summary>
    ''' Reads StatusNum straight from the stored row and casts it, so checks see the database state
    ''' rather than any object loaded earlier.
    ''' </summary>
    Private Function State(ByVal id As String) As WorkflowStates
        Return CType(PMClient.GetEventRow(ds, id)("StatusNum"), WorkflowStates)
    End Function

    <Fact>
    Public Sub Job01_RaiseAnEventAndReadItBack()
        Dim area As String = TestDb.Unique("A")
        Dim id As String = PMClient.CreateEvent(ds, area, "Sub", "S1", New SampleParam With {.Name = "n", .Count = 3}, 7)
        Assert.Matches("^" & area & "__Sub__[0-9a-f-]{36}$", id)
        Dim row As DataRow = PMClient.GetEventRow(ds, id)
        Assert.Equal(CInt(WorkflowStates.Unhandled), CInt(row("StatusNum")))
        Assert.Equal(id, PMClient.GetEventId(ds, area, "Sub", "S1"))
        Assert.Equal(CInt(row("ID")), PMClient.GetEventRowId(ds, area, "Sub", "S1"))
        Assert.Equal(CInt(row("ID")), PMClient.GetEventRowIdByEventId(ds, id))
        ' The untyped read finds the type from the stored row, while the typed one is told it;
        ' both must yield the same Name and Count.
        Dim loose As SampleParam = PMClient.GetEventParam(ds, id)
        Dim typed As SampleParam = PMClient.GetEventParam(Of SampleParam)(ds, id)
        Assert.Equal({"n", "3"}, {loose.Name, loose.Count.ToString})
        Assert.Equal({"n", "3"}, {typed.Name, typed.Count.ToString})
        Assert.Contains("<Name>n</Name>", PMClient.GetEventParamString(ds, id))

        ' This overload takes a second sender id before the parameter; with Nothing as the
        ' parameter the untyped read gives Nothing.
        Dim second As String = PMClient.CreateEvent(ds, area, "Sub", "S2", "second", Nothing, 7)
        Assert.Equal("second", PMClient.GetEventRow(ds, second)("EventSenderId2").ToString)
        Assert.Null(PMClient.GetEventParam(ds, second))
    End Sub

    <Fact>
    Public Sub Job02_AbortAnEventOrReplaceTheOpenOne()
        Dim area As String = TestDb.Unique("A")
        Dim first As String = PMClient.CreateEvent(ds, area, "Sub", "S", Nothing, 1)
        ' Creating with abort of the existing event aborts the open first event and leaves the new
        ' one Unhandled; the first event's history gets a row from 10 to 50.
        Dim second As String = PMClient.CreateEventAbortExsisting(ds, area, "Sub", "S", Nothing, 1)
        Assert.Equal({WorkflowStates.Aborted, WorkflowStates.Unhandled}, {State(first), State(second)})
        Dim history As DataTable = TestDb.Rows(ds, "SELECT OldStatusNum, NewStatusNum FROM T_PM_EVHISTORY WHERE EventId=@p0", first)
        Assert.Equal({10, 50}, history.Rows(0).ItemArray.Select(Function(v) CInt(v)))
        ' Aborting by area, sub area and sender hits the second event, the only one still open for
        ' those keys.
        Assert.True(PMClient.AbortEvent(ds, area, "Sub", "S"))
        Assert.Equal(WorkflowStates.Aborted, State(second))
        Dim third As String = PMClient.CreateEvent(ds, area, "Sub", "S", Nothing, 1)
        Assert.True(PMClient.AbortEvent(ds, third))
        Assert.Equal(WorkflowStates.Aborted, State(third))
    End Sub

    <Fact>
    Public Sub AbortEvent_OfARunningWorkflow_RequestsTheAbortFromTheServer()
        Dim id As String = PMClient.CreateEvent(ds, TestDb.Unique("A"), "Sub", "S", Nothing, 1)
        ServerInterfaceDBLayer.SetEventWorkflowID(ds, id, Guid.NewGuid.ToString)
        ServerInterfaceDBLayer.SetEventWorkflowState(ds, id, WorkflowStates.Started)
        ' After the server has started a workflow, abort does not set Aborted but RequestAbort.
        Assert.True(PMClient.AbortEvent(ds, id))
        Assert.Equal(WorkflowStates.RequestAbort, State(id))
    End Sub

    <Fact>
    Public Sub GetEventParam_FailsWhereTheTypeIsUnknownOrMissing()
        Dim id As String = PMClient.CreateEvent(ds, TestDb.Unique("A"), "Sub", "S", Nothing, 1)
        ' An event raised without a parameter makes the typed read throw TypeLoadException; once
        ' ParamType names a type that cannot load, the untyped read throws the same.
        Assert.Throws(Of TypeLoadException)(Function() PMClient.GetEventParam(Of SampleParam)(ds, id))
        TestDb.Rows(ds, "UPDATE T_PM_EVROOT SET ParamType='No.Such.Type, Nowhere' WHERE EventId=@p0", id)
        Assert.Throws(Of TypeLoadException)(Function() PMClient.GetEventParam(ds, id))
    End Sub

    <Fact>
    Public Sub Job03_RecordAnErrorAsAnErrorEvent()
        Dim rkv As String = TestDb.Unique("R")
        ' The error event is stored under area Error, with the exception's type name as sub area
        ' and the rkv id as sender, which is how it is found again.
        PMClient.CreateErrorEvent(ds, New InvalidOperationException("boom"), rkv, "B", "SB")
        Dim id As String = PMClient.GetEventId(ds, "Error", "InvalidOperationException", rkv)
        Dim err As TORTERIO.BLL.PMError = PMClient.GetEventParam(ds, id)
        Assert.Equal({rkv, "B", "SB", "InvalidOperationException"}, {err.RKVId, err.Bereich, err.SubBereich, err.ErrorType})
        Assert.Contains("boom", PMClient.GetEventParam(Of TORTERIO.BLL.PMError)(ds, id).ErrorText)
    End Sub

    <Fact>
    Public Sub Job04_ListEvents()
        Dim area As String = TestDb.Unique("L")
        Dim a As String = PMClient.CreateEvent(ds, area, "X1", "S1", Nothing, 1)
        Dim b As String = PMClient.CreateEvent(ds, area, "X2", "S2", Nothing, 1)
        ServerInterfaceDBLayer.SetEventWorkflowState(ds, b, WorkflowStates.Started)
        Dim c As String = PMClient.CreateEvent(ds, area, "X1", "S1", Nothing, 1)
        PMClient.AbortEvent(ds, c)

        ' c also has sender S1 but was aborted, and only a comes back; b differs in sender. Keys
        ' are the event ids.
        Assert.Equal({a}, PMClient.GetEvents(ds, area, "%", "S1").Keys)
        ' Area and sub area are LIKE patterns, so area% and X% match, and the state filter leaves
        ' only the started b.
        Assert.Equal({b}, PMClient.GetEvents(ds, area & "%", "X%", Nothing, WorkflowStates.Started).Keys)
        ' With a time window around now all three come back, the aborted c included, since X_
        ' matches both X1 and X2.
        Assert.Equal(3, PMClient.GetEvents(ds, area, "X_", Nothing, Nothing, Now.AddMinutes(-1), Now.AddMinutes(1)).Count)
        ' A window holding no events gives Nothing, whereas the overload without dates gives an
        ' empty result for an unknown area.
        Assert.Null(PMClient.GetEvents(ds, area, "%", Nothing, Nothing, Now.AddDays(1), Now.AddDays(2)))
        Assert.Equal({a, b, c}.OrderBy(Function(e) e), PMClient.GetEvents(ds, area, "%").Select(Function(e) e.EventId).OrderBy(Function(e) e))
        Assert.Empty(PMClient.GetEvents(ds, TestDb.Unique("none"), "%"))

        ' True when another event has these keys; asked from a's own id it is False, although the
        ' aborted c shares them.
        Assert.True(PMClient.EventAlreadyExists(ds, "other", area, "X1", "S1"))
        Assert.False(PMClient.EventAlreadyExists(ds, a, area, "X1", "S1"))
    End Sub

    <Fact>
    Public Sub Job05_FindARightsEvent()
        Dim sender As String = TestDb.Unique("S")
        Dim older As String = PMClient.CreateEvent(ds, "Rechte", "Sub", sender, Nothing, 1)
        Dim newer As String = PMClient.CreateEvent(ds, "Rechte", "Sub", sender, Nothing, 1)
        ' The newest rights event wins; once it is Suspended the older one is returned instead.
        Assert.Equal(newer, PMClient.GetRechteEventId(ds, "Sub", sender))
        Assert.Equal({newer, older}, PMClient.GetRechteEventIds(ds, "Sub", sender).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        ServerInterfaceDBLayer.SetEventWorkflowState(ds, newer, WorkflowStates.Suspended)
        Assert.Equal(older, PMClient.GetRechteEventId(ds, "Sub", sender))
    End Sub

    <Fact>
    Public Sub Job06_WaitForAnEventToFinish()
        Dim id As String = PMClient.CreateEvent(ds, TestDb.Unique("A"), "Sub", "S", Nothing, 1)
        ' A second data source plays the server and completes the event after a delay, while the
        ' test waits on its own connection.
        Dim server As Tasks.Task = Tasks.Task.Run(Sub()
                                                      Thread.Sleep(300)
                                                      ServerInterfaceDBLayer.SetEventWorkflowState(TestDb.Open(), id, WorkflowStates.Completed)
                                                  End Sub)
        Assert.Equal(WorkflowStates.Completed, PMClient.WaitForEventCompleted(ds, id, 10000))
        server.Wait()
        Dim open As String = PMClient.CreateEvent(ds, TestDb.Unique("A"), "Sub", "S", Nothing, 1)
        ' When the timeout runs out, the wait returns the current state, here Unhandled, instead
        ' of failing.
        Assert.Equal(WorkflowStates.Unhandled, PMClient.WaitForEventCompleted(ds, open, 300))
    End Sub

    <Fact>
    Public Sub Job07_AskWhetherAnAreaSendsMailsByItself()
        Dim area As String = TestDb.Unique("M")
        ' Both map columns are LIKE patterns: area% with Mail% matches areax/MailA, Quiet is
        ' mapped with AutoSend false, and an unmapped sub area gives False as well.
        TestDb.Rows(ds, "INSERT INTO T_PM_EVROOT_MAP (Bereich,SubBereich,AutoSend) VALUES (@p0,'Mail%',true)", area & "%")
        TestDb.Rows(ds, "INSERT INTO T_PM_EVROOT_MAP (Bereich,SubBereich,AutoSend) VALUES (@p0,'Quiet',false)", area)
        Assert.True(PMClient.AutoSend(ds, area & "x", "MailA"))
        Assert.False(PMClient.AutoSend(ds, area, "Quiet"))
        Assert.False(PMClient.AutoSend(ds, area, "Other"))
    End Sub
End Class
