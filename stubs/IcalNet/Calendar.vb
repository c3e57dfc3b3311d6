' Stand-in for Ical.Net (5.x can't be restored for net48): the calendar, its events and date-times, with the members
' the web layer calls. CalendarSerializer.vb writes them as RFC 5545 text.

Namespace Ical.Net

    Public Class Calendar
        ''' <summary>The calendar's own properties (name, value), written in the order added.</summary>
        Friend ReadOnly Properties As New List(Of KeyValuePair(Of String, String))
        Public ReadOnly Property Events As New List(Of CalendarComponents.CalendarEvent)

        Public Sub AddProperty(name As String, value As String)
            Properties.Add(New KeyValuePair(Of String, String)(name, value))
        End Sub
    End Class

End Namespace

Namespace Ical.Net.CalendarComponents

    Public Class CalendarEvent
        Friend ReadOnly Uid As String = Guid.NewGuid().ToString()
        Friend ReadOnly DtStamp As Date = Date.UtcNow
        Public Property Summary As String
        Public Property Description As String
        Public Property Location As String
        Public Property Categories As IList(Of String) = New List(Of String)
        Public Property DtStart As DataTypes.CalDateTime
        Public Property DtEnd As DataTypes.CalDateTime
    End Class

End Namespace

Namespace Ical.Net.DataTypes

    ''' <summary>A local date and time in a time zone of the system's time zone database ("Europe/Vienna", "UTC").</summary>
    Public Class CalDateTime
        Public ReadOnly Property Value As Date
        Public ReadOnly Property TzId As String

        Public Sub New(value As Date, tzId As String)
            Me.Value = value
            Me.TzId = tzId
        End Sub

        ''' <summary>
        ''' The time in UTC. A local time skipped by the change to summer time counts one hour later, as in Ical.Net.
        ''' </summary>
        Public ReadOnly Property AsUtc As Date
            Get
                Dim tz = If(TzId = "UTC", TimeZoneInfo.Utc, TimeZoneInfo.FindSystemTimeZoneById(TzId))
                Dim local = Date.SpecifyKind(Value, DateTimeKind.Unspecified)
                If tz.IsInvalidTime(local) Then local = local.AddHours(1)
                Return TimeZoneInfo.ConvertTimeToUtc(local, tz)
            End Get
        End Property
    End Class

End Namespace
