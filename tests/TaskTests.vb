Imports Xunit

Public Class TaskTests
    Private ReadOnly ds As TORTERIO.XMLStructure.TORTERIODataSource = TestDb.Open()

    <Fact>
    Public Sub Job10_KeepTasks()
        Dim rkv As String = TestDb.Unique("K")
        Dim range As String = TestDb.Unique("R")
        ' A task is keyed by rkv id, range and task name; the other constructor values come back
        ' as Value, ValueXML, UID, PNR and PNRSub.
        Dim saved As PMTask = PMClient.SaveTask(ds, New PMTask(range, rkv, "T1", "v", "<x/>", 5, "P1", "P2"), 9)
        Assert.Equal({"T1", "v", "<x/>", "5", "P1", "P2"}, {saved.Task, saved.Value, saved.ValueXML, saved.UID.ToString, saved.PNR, saved.PNRSub})
        ' Saving again updates the same row; values left empty keep the stored ones.
        Dim again As PMTask = PMClient.SaveTask(ds, New PMTask(range, rkv, "T1") With {.Value = "w"}, 9)
        Assert.Equal({saved.ID.ToString, "w", "P1"}, {again.ID.ToString, again.Value, again.PNR})
        Assert.Equal(saved.ID, PMClient.TaskExists(ds, rkv, range, "T1"))
        ' Without a task name the lookup matches any task of the rkv id and range; with only T1
        ' present that is T1's ID.
        Assert.Equal(saved.ID, PMClient.TaskExists(ds, rkv, range))
        Assert.Equal("w", PMClient.GetTask(ds, saved.ID).Value)
        Assert.Equal("T1", PMClient.GetTask(ds, rkv, range).Task)

        Dim second As PMTask = PMClient.SaveTask(ds, rkv, range, "T2", 9)
        Assert.Equal(second.ID, PMClient.GetTask(ds, rkv, range, "T2").ID)
        Assert.Equal(rkv, PMTask.FromRow(PMClient.GetTasks(ds, range, "T2").Rows(0)).RKVId)
        ' Deleting by name removes only T2; deleting by ID and then by rkv id and range alone
        ' follow, the last clearing the remaining T3.
        PMClient.DeleteTask(ds, rkv, range, "T2")
        Assert.Null(PMClient.TaskExists(ds, rkv, range, "T2"))
        PMClient.DeleteTask(ds, saved.ID)
        Assert.Null(PMClient.GetTask(ds, saved.ID))
        PMClient.SaveTask(ds, rkv, range, "T3", 9)
        PMClient.DeleteTask(ds, rkv, range)
        Assert.Null(PMClient.TaskExists(ds, rkv, range))
    End Sub
End Class
