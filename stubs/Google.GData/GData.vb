' Stand-in for Google's GData client library and for the Google Calendar server and
' sign-in behind it: each user's calendar lives in memory for the life of the process.
' No network, no files. Only the members that GoogleConnector calls.
Namespace Client
    Public Class TextConstruct
        Public Property Text As String
    End Class
End Namespace

Namespace Extensions
    Public Class [When]
        Public Property StartTime As Date
        Public Property EndTime As Date

        Public Sub New(startTime As Date, endTime As Date)
            Me.StartTime = startTime
            Me.EndTime = endTime
        End Sub
    End Class
End Namespace

Namespace Calendar
    Public Class CalendarService
        Private Shared ReadOnly Calendars As New Dictionary(Of String, List(Of EventEntry))
        Private _user As String
        Private _password As String

        Public Sub New(applicationName As String)
        End Sub

        Public Sub setUserCredentials(user As String, password As String)
            _user = user
            _password = password
        End Sub

        ' Refuses an empty user name or password; else the user's events in the period (all without one),
        ' one page of 25 unless NumberToRetrieve asks for more.
        Public Function Query(request As EventQuery) As EventFeed
            If String.IsNullOrEmpty(_user) OrElse String.IsNullOrEmpty(_password) Then
                Throw New UnauthorizedAccessException("Sign-in refused")
            End If
            If Not Calendars.ContainsKey(_user) Then Calendars(_user) = New List(Of EventEntry)
            Dim calendar = Calendars(_user)
            Dim feed As New EventFeed(calendar)
            feed.Entries.AddRange(calendar.Where(Function(e) request.EndDate = Nothing OrElse
                e.Times.Any(Function(t) t.StartTime < request.EndDate AndAlso t.EndTime > request.StartDate)).Take(If(request.NumberToRetrieve > 0, request.NumberToRetrieve, 25)))
            Return feed
        End Function
    End Class

    Public Class EventQuery
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property NumberToRetrieve As Integer

        Public Sub New(uri As String)
        End Sub
    End Class

    Public Class EventFeed
        Private ReadOnly _calendar As List(Of EventEntry)
        Public ReadOnly Property Entries As New List(Of EventEntry)

        Friend Sub New(calendar As List(Of EventEntry))
            _calendar = calendar
        End Sub

        ' Stores the entries added since the query, each with a new EventId.
        Public Sub Publish()
            For Each entry In Entries.Where(Function(e) Not _calendar.Contains(e)).ToList()
                entry.EventId = Guid.NewGuid().ToString("N")
                _calendar.Add(entry)
            Next
        End Sub
    End Class

    Public Class EventEntry
        Public Property EventId As String
        Public ReadOnly Property Title As New Client.TextConstruct
        Public ReadOnly Property Status As New EventStatus
        Public ReadOnly Property Times As New List(Of Extensions.When)

        Public Sub New(title As String, content As String)
            Me.Title.Text = title
        End Sub

        Public Class EventStatus
            Public Property Value As String
        End Class
    End Class
End Namespace
