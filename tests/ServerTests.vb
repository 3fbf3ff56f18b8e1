Imports TORTERIO.BLL
Imports Xunit

Public Class ServerTests
    Private ReadOnly ds As TORTERIO.XMLStructure.TORTERIODataSource = TestDb.Open()

    <Fact>
    Public Sub Job08_DriveAnEventFromTheServerSide()
        Dim area As String = TestDb.Unique("W")
        ' The map row supplies the workflow type and XOML that the server's list of Unhandled
        ' events carries with each event.
        TestDb.Rows(ds, "INSERT INTO T_PM_EVROOT_MAP (Bereich,SubBereich,WFTypeName,WFXOML) VALUES (@p0,'%','My.Workflow','<xoml/>')", area)
        Dim id As String = PMClient.CreateEvent(ds, area, "Sub", "S", Nothing, 1)
        Dim pending As DataRow = ServerInterfaceDBLayer.GetEvents(ds, WorkflowStates.Unhandled).AsEnumerable().Single(Function(r) r("EventId").ToString = id)
        Assert.Equal({"My.Workflow", "<xoml/>"}, {pending("WFTypeName").ToString, pending("WFXOML").ToString})

        Dim wf As Guid = Guid.NewGuid
        ServerInterfaceDBLayer.SetEventWorkflowID(ds, id, wf.ToString)
        ' Once bound, the workflow id finds the event again.
        Assert.Equal(id, ServerInterfaceDBLayer.GetEventId(ds, wf.ToString))
        ServerInterfaceDBLayer.SetEventWorkflowState(ds, id, WorkflowStates.Started)
        ' Completed is set twice through the workflow id; the expected history has no row for the
        ' second call.
        ServerInterfaceDBLayer.SetEventWorkflowState(ds, wf, WorkflowStates.Completed)
        ServerInterfaceDBLayer.SetEventWorkflowState(ds, wf, WorkflowStates.Completed)
        ServerInterfaceDBLayer.SetEventCriticalSection(ds, id, CriticalSections.CriticalSection2)
        Dim history As DataTable = TestDb.Rows(ds, "SELECT OldStatusNum, NewStatusNum, OldIsInCriticalSection, NewIsInCriticalSection, WFId FROM T_PM_EVHISTORY WHERE EventId=@p0 ORDER BY ID", id)
        ' Columns are old and new status, old and new critical section and workflow id: start 10
        ' to 20, completion 20 to 40, then the section change 0 to 20 with status unchanged.
        Assert.Equal({"10 20 0 0 " & wf.ToString, "20 40 0 0 " & wf.ToString, "40 40 0 20 " & wf.ToString},
                     history.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
        Dim ev As PMEvent = PMEvent.FromRow(PMClient.GetEventRow(ds, id))
        Assert.Equal({"Completed", "CriticalSection2", wf.ToString}, {ev.StatusNum.ToString, ev.IsInCriticalSection.ToString, ev.WFId.ToString})
    End Sub

    <Fact>
    Public Sub Job09_RunTheSchedules()
        Assert.True(ServerInterfaceDBLayer.ExistsScheduleTable(ds))
        Dim area As String = TestDb.Unique("P")
        ' FirstDate is three days back plus an hour: daily steps give now-2d+1h and now-1d+1h,
        ' both past, then now+1h, so the next date expected is FirstDate plus three days.
        Dim firstDate As String = FMCommon.ToX14Date(Now.AddDays(-3).AddHours(1))
        TestDb.Rows(ds, "INSERT INTO T_PM_SCHEDULE (Bereich,SubBereich,Intervall,IntervallTyp,FirstDate) VALUES (@p0,'Daily',1,'Tage',@p1)", area, firstDate)
        TestDb.Rows(ds, "INSERT INTO T_PM_SCHEDULE (Bereich,SubBereich) VALUES (@p0,'NoInterval')", area)
        TestDb.Rows(ds, "INSERT INTO T_PM_SCHEDULE (Bereich,SubBereich,Intervall,IntervallTyp,FirstDate) VALUES (@p0,'UnknownUnit',1,'Fortnights',@p1)", area, firstDate)
        ' All three rows of this area count as active before SetNextDate, including the one
        ' without interval and the one with an unknown unit.
        Dim mine = Function() ServerInterfaceDBLayer.GetActiveSchedules(ds).AsEnumerable().Where(Function(r) r("Bereich").ToString = area).ToList()
        Assert.Equal(3, mine().Count)
        For Each schedule As DataRow In mine()
            ' Each call runs in a task bounded by Wait(10000), so a call that does not return
            ' fails the test instead of blocking it; afterwards only the daily schedule is still
            ' active.
            Assert.True(Task.Run(Sub() ServerInterfaceDBLayer.SetNextDate(ds, schedule)).Wait(10000))
        Next
        Dim daily As DataRow = mine().Single()
        Dim nextDate As Date = FMCommon.FromX14Date(daily("NextDate"))
        Assert.Equal(FMCommon.FromX14Date(firstDate).AddDays(3), nextDate)
        Assert.True(nextDate > Now)
    End Sub
End Class
