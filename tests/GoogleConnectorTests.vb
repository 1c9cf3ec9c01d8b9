Imports Google.GData.Calendar
Imports Google.GData.Extensions

Public Class GoogleConnectorTests
    ''' <summary>
    ''' Od is a Monday and Doo the next Monday. CalendarService keeps each user's events in a shared
    ''' dictionary for the life of the process, so each test uses its own user name, and later
    ''' blocks read what earlier ones wrote.
    ''' </summary>
    Private Shared ReadOnly Od As New Date(2026, 3, 2), Doo As New Date(2026, 3, 9)

    ' Rows as a caller hands them to DodajRedove: Tekst, DatumOd, DatumDo.
    Private Shared Function Redovi(ParamArray polja()() As String) As DataRow()
        Dim t As New DataTable()
        t.Columns.Add("Tekst") : t.Columns.Add("DatumOd") : t.Columns.Add("DatumDo")
        For Each p In polja
            ' A String() passes as the Object ParamArray, so each element fills one column in
            ' order.
            t.Rows.Add(p)
        Next
        Return t.Select()
    End Function

    <Fact>
    Public Sub LoadsTheRowsAddedInThePeriod()
        Using c As New GoogleConnector("load", "pw", Od, Doo)
            Assert.True(c.Alive)
            ' C ends before Od, so Query's overlap test (start before Doo, end after Od) drops it,
            ' and only A and B load back.
            Assert.True(c.DodajRedove(Redovi({"A", "2026-03-03 09:00", "2026-03-03 10:00"},
                {"B", "2026-03-05 12:00", "2026-03-05 13:00"}, {"C", "2026-03-01 09:00", "2026-03-01 10:00"})))
        End Using
        Using c As New GoogleConnector("load", "pw", Od, Doo)
            Assert.True(c.Alive)
            Dim rows = c.Planer.Select("", "DatumOd")
            Assert.Equal({"A", "B"}, rows.Select(Function(r) r("Tekst").ToString()))
            Assert.Equal(New Date(2026, 3, 3, 9, 0, 0), rows(0)("DatumOd"))
            Assert.Equal(New Date(2026, 3, 5, 13, 0, 0), rows(1)("DatumDo"))
            ' Publish gives each stored event a new EventId, and every loaded row is expected to
            ' carry a non-empty ID.
            Assert.All(rows, Sub(r) Assert.NotEmpty(r("ID").ToString()))
        End Using
        Using c As New GoogleConnector("page", "pw", Od, Doo)
            ' 26 events are one more than the 25 Query returns by default, so the reload count
            ' needs more than one default page.
            Assert.True(c.DodajRedove(Redovi(Enumerable.Range(1, 26).Select(Function(i) {"E" & i, "2026-03-03 09:00", "2026-03-03 10:00"}).ToArray())))
        End Using
        Using c As New GoogleConnector("page", "pw", Od, Doo)
            Assert.Equal(26, c.Planer.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub BadRowSendsNoneOfTheRows()
        Using c As New GoogleConnector("bad", "pw", Od, Doo)
            ' B's start is not a date; the False result and the empty reload expect A not to be
            ' stored either.
            Assert.False(c.DodajRedove(Redovi({"A", "2026-03-03 09:00", "2026-03-03 10:00"},
                {"B", "no date", "2026-03-05 13:00"})))
        End Using
        Using c As New GoogleConnector("bad", "pw", Od, Doo)
            Assert.Equal(0, c.Planer.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SkipsCanceledAndUntitledAndKeepsFirstTime()
        Dim service As New CalendarService("test")
        service.setUserCredentials("rules", "pw")
        Dim feed = service.Query(New EventQuery(""))
        ' These entries go to the calendar directly; the reload should drop the canceled and
        ' untitled ones and keep only Twice's first time.
        Dim canceled As New EventEntry("Canceled", "")
        canceled.Status.Value = "http://schemas.google.com/g/2005#event.canceled"
        Dim untitled As New EventEntry(Nothing, "")
        Dim twice As New EventEntry("Twice", "")
        twice.Times.Add(New [When](Od.AddDays(1), Od.AddDays(1).AddHours(1)))
        twice.Times.Add(New [When](Od.AddDays(2), Od.AddDays(2).AddHours(1)))
        canceled.Times.Add(New [When](Od.AddDays(3), Od.AddDays(3).AddHours(1)))
        untitled.Times.Add(New [When](Od.AddDays(3), Od.AddDays(3).AddHours(1)))
        feed.Entries.AddRange({canceled, untitled, twice})
        feed.Publish()
        Using c As New GoogleConnector("rules", "pw", Od, Doo)
            Dim row = Assert.Single(c.Planer.Select())
            Assert.Equal("Twice", CStr(row("Tekst")))
            Assert.Equal(Od.AddDays(1), row("DatumOd"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedSignIn()
        ' An empty password makes Query throw; the connector is expected to report that through
        ' Alive and keep an empty four-column Planer.
        Using c As New GoogleConnector("refused", "", Od, Doo)
            Assert.False(c.Alive)
            Assert.Equal(0, c.Planer.Rows.Count)
            Assert.Equal(4, c.Planer.Columns.Count)
            Assert.False(c.DodajRedove(Redovi({"A", "2026-03-03 09:00", "2026-03-03 10:00"})))
        End Using
    End Sub

    <Fact>
    Public Sub DisposesTheTablesOnce()
        Dim c As New GoogleConnector("dispose", "pw", Od, Doo)
        Dim count = 0
        ' Counts Disposed on the Planer table; the second Dispose must not raise it again.
        AddHandler c.Planer.Disposed, Sub() count += 1
        c.Dispose()
        c.Dispose()
        Assert.Equal(1, count)
    End Sub
End Class
