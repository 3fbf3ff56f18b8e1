Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure

''' <summary>The small parameter object that the example's event carries.</summary>
Public Class OrderParam
    Public Property OrderNo As String
    Public Property Amount As Integer
End Class

''' <summary>
''' A short run through the library: raise an event, read its parameter back, drive it as the
''' runtime server would, store a mail for it and list the overview.
''' </summary>
Module Program
    Sub Main()
        ' Takes the connection string from PM_CONNECTION_STRING and falls back to a local
        ' PostgreSQL database when it is unset; the data source opens a connection for each call
        ' unless one is already open.
        Dim ds As New TORTERIODataSource(If(Environment.GetEnvironmentVariable("PM_CONNECTION_STRING"),
                                            "Host=localhost;Username=postgres;Password=postgres;Database=pm_runtime"))
        ' The runtime server's map of areas to workflows; the overview lists its entries.
        ds.ExcecuteNonQuery("INSERT INTO T_PM_EVROOT_MAP (Bereich,SubBereich,WFTypeName) SELECT @bereich,'%','Example.OrderWorkflow' " &
                            "WHERE NOT EXISTS (SELECT 1 FROM T_PM_EVROOT_MAP WHERE Bereich=@bereich)", {ds.GetNewParameter("@bereich", "Orders")})

        ' The returned id is the key for every later step; the tests expect it as area, sub area
        ' and a 36-character GUID joined by double underscores.
        Dim eventId As String = PMClient.CreateEvent(ds, "Orders", "Created", "Shop", New OrderParam With {.OrderNo = "A-17", .Amount = 3}, 1)
        Console.WriteLine("Raised event " & eventId)
        ' The typed read needs the event to carry a parameter; the tests expect TypeLoadException
        ' for an event raised with Nothing.
        Dim param As OrderParam = PMClient.GetEventParam(Of OrderParam)(ds, eventId)
        Console.WriteLine($"Parameter read back: order {param.OrderNo}, amount {param.Amount}")

        ' The example plays the runtime server, so it makes up the workflow id and binds it to the
        ' event before moving the event's state.
        Dim workflowId As Guid = Guid.NewGuid
        ServerInterfaceDBLayer.SetEventWorkflowID(ds, eventId, workflowId.ToString)
        ServerInterfaceDBLayer.SetEventWorkflowState(ds, eventId, WorkflowStates.Started)
        Console.WriteLine($"Workflow {workflowId} started: {PMClient.GetEventRow(ds, eventId)("StatusText")}")
        ' This overload reaches the event through the workflow Guid, so it only works after
        ' SetEventWorkflowID has bound that id.
        ServerInterfaceDBLayer.SetEventWorkflowState(ds, workflowId, WorkflowStates.Completed)
        ' The state is already Completed, so the wait ends at once; on timeout the tests expect
        ' the current state back, not an exception.
        Console.WriteLine("Workflow ended: " & PMClient.WaitForEventCompleted(ds, eventId, 1000).ToString)

        ' Passing the event id in both id positions ties the mail to the event; an empty template
        ' with body text is stored as one parameter named text.
        PMEMail.CreateEmail(ds, "customer@example.org", "", "", "shop@example.org", "localhost", "25", "", "", Nothing, Nothing, Nothing,
                            eventId, eventId, False, "Order A-17", "", "Your order has been processed.")
        Console.WriteLine("Mail stored: " & PMEMail.EmailExists(ds, eventId))

        ' Each level is filled only on demand: events per entry, mails per event and parameters
        ' per mail, each by its own Load call.
        For Each entry As PMEntry In PMClient.GetPMEntries(ds)
            entry.LoadEvents(ds)
            Console.WriteLine($"{entry.Bereich}/{entry.SubBereich}: {entry.Events.Count} event(s), last state {entry.LastState}")
            For Each ev As PMEvent In entry.Events
                ev.LoadMails(ds)
                Console.WriteLine($"  {ev.EventId}: {ev.StatusNum}, {ev.Mails.Count} mail(s)")
                For Each mail As PMEmailEntry In ev.Mails
                    mail.LoadParams(ds)
                    For Each p As DataRow In mail.Params.Rows
                        Console.WriteLine($"    mail {mail.ID}: {p("Name")} = {p("Value")}")
                    Next
                Next
            Next
        Next
    End Sub
End Module
