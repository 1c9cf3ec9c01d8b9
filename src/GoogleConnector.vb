' Reads calendar events from the Google Calendar data API into an in-memory table and publishes
' new events to it, using stored credentials. The constructor builds the tables, saves the date
' range and credentials, and then fills Planer right away through Popuni, so the data is ready
' when construction returns. Alive reports whether that fill query produced a feed. DodajRedove
' opens its own authenticated service and appends rows to the remote calendar without touching
' Planer.
Imports Google.GData.Client
Imports Google.GData.Extensions
Imports Google.GData.Calendar


Public Class GoogleConnector
    Implements IDisposable

    Private _Kontakti As DataTable
    Private _Planer As DataTable
    Private imaGoogle As Boolean
    Private _JePlaner As Boolean
    Private _DatumOd As Date
    Private _DatumDo As Date
    ''' <summary>
    ''' This is the signed-in user's private full-detail event feed, and both Popuni and DodajRedove
    ''' query it.
    ''' </summary>
    Private _CalendarUri As String = "https://www.google.com/calendar/feeds/default/private/full"
    Private _ContactsUri As String = "https://www.google.com/m8/feeds/"
    Private _UserName As String = String.Empty
    Private _Password As String = String.Empty

    ''' <summary>
    ''' The tables and fields must be set before Popuni runs, because it reads the date range and
    ''' credentials and adds rows to Planer.
    ''' </summary>
    Public Sub New(ByVal mUser As String, ByVal mPass As String, ByVal mDatumOd As DateTime, ByVal mDatumDo As DateTime, Optional ByVal mJePlaner As Boolean = True)

        Try
            Call InicijalizirajTablice()
            _DatumOd = mDatumOd
            _DatumDo = mDatumDo
            _JePlaner = mJePlaner
            _UserName = mUser
            _Password = mPass

            Popuni()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub InicijalizirajTablice()
        _Planer = New DataTable("Planer")
        With _Planer.Columns
            .Add("ID", GetType(String))
            .Add("DatumOd", GetType(DateTime))
            .Add("DatumDo", GetType(DateTime))
            .Add("Tekst", GetType(String))
        End With

        ' Kontakti gets no columns here, and the class only exposes and disposes it.
        _Kontakti = New DataTable("Kontakti")

    End Sub

    ''' <summary>
    ''' Each row needs Tekst, DatumOd and DatumDo, and Tekst becomes both the event's title and its
    ''' content. A null date makes CDate throw, and any failure, including the publish, returns
    ''' False. Planer is not updated.
    ''' </summary>
    Public Function DodajRedove(ByVal redovi() As DataRow) As Boolean
        Try
            Dim mCalendarService As New CalendarService("inFarkturiranje")
            Dim mQuery As New EventQuery(_CalendarUri)
            mCalendarService.setUserCredentials(_UserName, _Password)
            Dim entry As EventEntry = Nothing
            ' The queried feed is the container: new entries are appended to it and sent together
            ' by the single Publish call.
            Dim mFeed As EventFeed = mCalendarService.Query(mQuery)
            For i = 0 To redovi.Length - 1
                entry = New EventEntry(redovi(i)("Tekst").ToString(), redovi(i)("Tekst").ToString())
                Dim eventTime As New Google.GData.Extensions.When(CDate(redovi(i)("DatumOd")), CDate(redovi(i)("DatumDo")))
                entry.Times.Add(eventTime)
                mFeed.Entries.Add(entry)
            Next

            mFeed.Publish()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub Popuni()
        Try
            Dim mCalendarService As New CalendarService("inFarkturiranje")
            Dim mQuery As New EventQuery(_CalendarUri)
            mCalendarService.setUserCredentials(_UserName, _Password)
            mQuery.StartDate = _DatumOd
            mQuery.EndDate = _DatumDo
            ' Integer.MaxValue asks for every event in the date range in one response.
            mQuery.NumberToRetrieve = Integer.MaxValue
            Dim mFeed As EventFeed = mCalendarService.Query(mQuery)
            If Not mFeed Is Nothing Then
                If mFeed.Entries.Count > 0 Then
                    Dim sr As DataRow = Nothing
                    For Each entry As EventEntry In mFeed.Entries
                        ' An event can carry several When values. The inner loop stores the first
                        ' one that passes the filter, and Exit For stops there, so each event adds
                        ' at most one row. Canceled events and events whose Tekst is DBNull add
                        ' none.
                        If entry.Times.Count > 0 Then
                            For Each etime As [When] In entry.Times
                                sr = _Planer.NewRow
                                sr("ID") = entry.EventId
                                sr("DatumOd") = etime.StartTime
                                sr("DatumDo") = etime.EndTime
                                sr("Tekst") = entry.Title.Text
                                If Not entry.Status.Value = "http://schemas.google.com/g/2005#event.canceled" AndAlso Not sr("Tekst").Equals(DBNull.Value) Then
                                    _Planer.Rows.Add(sr)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
                ' Set once the query succeeds, even for an empty period.
                imaGoogle = True
            End If
        Catch ex As Exception
            ' Alive is False after any failure, and it also stays False when the query returns
            ' Nothing.
            imaGoogle = False
        End Try
    End Sub

    Public Property Alive() As Boolean
        Get
            ' The setters of these properties ignore the value, so callers can read the fields but
            ' not replace them.
            Return imaGoogle
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property


    Public Property Kontakti() As DataTable
        Get
            Return _Kontakti
        End Get
        Set(ByVal Value As DataTable)

        End Set
    End Property

    Public Property Planer() As DataTable
        Get
            Return _Planer
        End Get
        Set(ByVal Value As DataTable)

        End Set
    End Property

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            _Planer.Dispose()
            _Kontakti.Dispose()
        End If
        ' disposedValue is set after the first call, so a second Dispose does not dispose the
        ' tables again.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
