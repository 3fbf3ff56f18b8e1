Imports System.Collections.Specialized
Imports TORTERIO.BLL.Attributes
Imports Xunit

''' <summary>
''' The LiegId and ObjektId marks make CreateEmail add liegbez and objbez, the object being looked
''' up under the key Liegenschaft-Objekt.
''' </summary>
Public Class MailParamObject
    <LiegId()> Public Property Liegenschaft As String
    <ObjektId()> Public Property Objekt As String
End Class

''' <summary>
''' One RKVId property is enough: for an rkv id L-789X the test expects the descriptions stored
''' under L and L-789.
''' </summary>
Public Class RKVParamObject
    <RKVId()> Public Property RKV As String
End Class

Public Class MailTests
    Private ReadOnly ds As TORTERIO.XMLStructure.TORTERIODataSource = TestDb.Open()

    ''' <summary>
    ''' Plain text mail: empty template with body text, tied to the event by passing id as both
    ''' event ids.
    ''' </summary>
    Private Sub TextMail(ByVal id As String, ByVal emailTo As String, ByVal text As String)
        PMEMail.CreateEmail(ds, emailTo, "", "", "from@x", "smtp", "25", "", "", Nothing, Nothing, Nothing, id, id, False, "Betreff", "", text)
    End Sub

    ''' <summary>
    ''' Sorted name=value pairs let a whole parameter set be compared as one string regardless of
    ''' row order.
    ''' </summary>
    Private Function Params(ByVal mailId As Object) As String
        Return String.Join(";", PMClient.GetMailParams(ds, mailId).AsEnumerable().Select(Function(r) r("Name") & "=" & r("Value")).OrderBy(Function(p) p))
    End Function

    <Fact>
    Public Sub Job11_StoreAMailForAnEvent()
        Dim id As String = PMClient.CreateEvent(ds, TestDb.Unique("E"), "Sub", "S", Nothing, 1)
        ' The To list is split on ';', empty entries and duplicates are dropped, and the rest is
        ' stored joined by ',': a@x;b@x;;a@x becomes a@x,b@x.
        TextMail(id, "a@x;b@x;;a@x", "Hallo")
        Assert.True(PMEMail.EmailExists(ds, id))
        Dim mail As DataRow = TestDb.Rows(ds, "SELECT * FROM T_PM_EMAIL WHERE EventId=@p0", id).Rows(0)
        Assert.Equal("a@x,b@x", mail("EMailTo").ToString)
        Assert.Equal("text=Hallo", Params(mail("ID")))

        Dim lieg As String = TestDb.Unique("L")
        TestDb.Rows(ds, "INSERT INTO T_FM_LIEGENSCHAFT VALUES (@p0,'Haus')", lieg)
        TestDb.Rows(ds, "INSERT INTO T_FM_OBJEKT VALUES (@p0,'Raum')", lieg & "-789")
        Dim templated As String = PMClient.CreateEvent(ds, TestDb.Unique("E"), "Sub", "S", Nothing, 1)
        ' ' v1, ' is expected back as v1, and CreateEmail writes a uid into this same collection,
        ' which the expected string then reads.
        Dim tags As New NameValueCollection From {{"key", " v1, "}}
        PMEMail.CreateEmail(ds, "to@x", "", "", "from@x", "smtp", "25", "", "", New NameValueCollection From {{"p", "1"}},
                            New MailParamObject With {.Liegenschaft = lieg, .Objekt = "789"}, tags, templated, templated, False, "B", "Info.htm", "")
        mail = TestDb.Rows(ds, "SELECT * FROM T_PM_EMAIL WHERE EventId=@p0", templated).Rows(0)
        ' The stored template is a longer value that ends in the given name, hence EndsWith.
        Assert.EndsWith("Info.htm", mail("Template").ToString)
        ' Expected set: eventid for the templated mail, key from the tags, liegbez and objbez from
        ' the marked object, p from the parameter collection, and uid.
        Assert.Equal($"eventid={templated};key=v1;liegbez=Haus;objbez=Raum;p=1;uid={tags("uid")}", Params(mail("ID")))

        Dim unaddressed As String = PMClient.CreateEvent(ds, TestDb.Unique("E"), "Sub", "S", Nothing, 1)
        TextMail(unaddressed, "", "Hallo")
        ' With no address at all no mail row is stored.
        Assert.False(PMEMail.EmailExists(ds, unaddressed))
    End Sub

    <Fact>
    Public Sub Job12_BrowseTheOverview()
        Dim area As String = TestDb.Unique("O")
        ' The map row makes the entry appear in the overview; the schedule row's interval 2 with
        ' unit wochen is shown as 2 Wochen.
        TestDb.Rows(ds, "INSERT INTO T_PM_EVROOT_MAP (Bereich,SubBereich) VALUES (@p0,'Sub%')", area)
        TestDb.Rows(ds, "INSERT INTO T_PM_SCHEDULE (Bereich,SubBereich,Intervall,IntervallTyp) VALUES (@p0,'Sub1',2,'wochen')", area)
        Dim older As String = PMClient.CreateEvent(ds, area, "Sub1", "S", Nothing, 1)
        Dim newer As String = PMClient.CreateEvent(ds, area, "Sub1", "S", Nothing, 1)
        ServerInterfaceDBLayer.SetEventWorkflowState(ds, newer, WorkflowStates.Started)
        TextMail(newer, "a@x", "Hallo")

        Dim entry As PMEntry = PMClient.GetPMEntries(ds).Single(Function(e) e.Bereich = area)
        Assert.Equal({"Sub1", "2 Wochen"}, {entry.SubBereich, entry.OriginDataRow("Intervall").ToString})
        entry.LoadEvents(ds)
        ' Events come newest first, and the entry's last state and last date are taken from the
        ' newest event.
        Assert.Equal({newer, older}, entry.Events.Select(Function(e) e.EventId))
        Assert.Equal("Started", entry.LastState)
        Assert.Equal(entry.Events.First.CHDat, entry.LastEvent.Value)
        Dim ev As PMEvent = entry.Events.First
        ' A subscriber is attached before serializing, so the round trip is checked on an event
        ' with a live PropertyChanged handler and must still keep EventId.
        AddHandler ev.PropertyChanged, Sub(sender, e) Return
        Dim copy As New IO.MemoryStream
        Dim serializer As New System.Runtime.Serialization.DataContractSerializer(GetType(PMEvent))
        serializer.WriteObject(copy, ev)
        copy.Position = 0
        Assert.Equal(newer, CType(serializer.ReadObject(copy), PMEvent).EventId)
        ev.LoadMails(ds)
        Dim mail As PMEmailEntry = ev.Mails.Single
        mail.LoadParams(ds)
        Assert.Equal("Hallo", mail.Params.Rows.Cast(Of DataRow).Single()("Value").ToString)
    End Sub

    <Fact>
    Public Sub CreateEmail_WithoutTo_SendsToCcAndBcc()
        Dim id As String = PMClient.CreateEvent(ds, TestDb.Unique("E"), "Sub", "S", Nothing, 1)
        ' With only BCC given, that address is stored as EMailTo.
        PMEMail.CreateEmail(ds, "", "", "b@x", "from@x", "smtp", "25", "", "", Nothing, Nothing, Nothing, id, id, False, "Betreff", "", "Hallo")
        Assert.Equal("b@x", TestDb.Rows(ds, "SELECT EMailTo FROM T_PM_EMAIL WHERE EventId=@p0", id).Rows(0)(0).ToString)
    End Sub

    <Fact>
    Public Sub CreateEmail_TakesPropertyAndObjectFromTheRKVId()
        ' A random six-digit id may repeat across runs, so both inserts ignore conflicts and the
        ' descriptions Haus and Raum are still found.
        Dim lieg As String = New Random().Next(100000, 999999).ToString
        TestDb.Rows(ds, "INSERT INTO T_FM_LIEGENSCHAFT VALUES (@p0,'Haus') ON CONFLICT DO NOTHING", lieg)
        TestDb.Rows(ds, "INSERT INTO T_FM_OBJEKT VALUES (@p0,'Raum') ON CONFLICT DO NOTHING", lieg & "-789")
        Dim id As String = PMClient.CreateEvent(ds, TestDb.Unique("E"), "Sub", "S", Nothing, 1)
        PMEMail.CreateEmail(ds, "to@x", "", "", "from@x", "smtp", "25", "", "", Nothing,
                            New RKVParamObject With {.RKV = lieg & "-789X"}, Nothing, id, id, False, "B", "Info.htm", "")
        Dim mailId As Object = TestDb.Rows(ds, "SELECT ID FROM T_PM_EMAIL WHERE EventId=@p0", id).Rows(0)(0)
        Assert.Contains("liegbez=Haus;objbez=Raum", Params(mailId))
    End Sub
End Class
