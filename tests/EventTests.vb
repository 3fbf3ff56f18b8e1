Imports Xunit

Public Class SampleParam
    Public Property Name As String
    Public Property Count As Integer
End Class

Public Class EventTests
    Private ReadOnly ds As TORTERIO.XMLStructure.TORTERIODataSource = TestDb.Open()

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
        Dim loose As SampleParam = PMClient.GetEventParam(ds, id)
        Dim typed As SampleParam = PMClient.GetEventParam(Of SampleParam)(ds, id)
        Assert.Equal({"n", "3"}, {loose.Name, loose.Count.ToString})
        Assert.Equal({"n", "3"}, {typed.Name, typed.Count.ToString})
        Assert.Contains("<Name>n</Name>", PMClient.GetEventParamString(ds, id))

        Dim second As String = PMClient.CreateEvent(ds, area, "Sub", "S2", "second", Nothing, 7)
        Assert.Equal("second", PMClient.GetEventRow(ds, second)("EventSenderId2").ToString)
        Assert.Null(PMClient.GetEventParam(ds, second))
    End Sub
End Class
