' Builds iCalendar feeds from appointment records. GetCalenderForProcedure runs a stored
' procedure, turns each row that has a start date into a CalenderTermin and passes the list to
' GetCalender. GetCalender creates one event for a single appointment, or one per day across its
' start-to-end range, and delegates each event to GetICalTermin. GetICalTermin fixes every event
' at eight hours and converts its Vienna local time to UTC.
Imports Ical.Net
Imports Ical.Net.CalendarComponents
Imports Ical.Net.DataTypes
Imports TORTERIO.XMLStructure
Imports System.Data.Common

Public Class CalenderTermin
    Public Property Summary As String = ""
    Public Property Description As String = ""
    Public Property Location As String = ""
    Public Property Categories As New List(Of String)
    Public Property StartDate As Date = Date.MinValue ' ab
    Public Property EndDate As Date = Date.MinValue 'bis
    Public Property SingleTermin As Boolean = False

    Public Sub New(summary As String, desc As String, location As String, cats As List(Of String), start As Date, endD As Date, singleTermin As Boolean)
        Me.Summary = summary
        Me.Description = desc
        Me.Location = location
        Me.Categories = cats
        Me.StartDate = start
        Me.EndDate = endD
        Me.SingleTermin = singleTermin
    End Sub

    Public Shared Function GetCalender(name As String, termine As List(Of CalenderTermin)) As Calendar
        Dim cal As New Ical.Net.Calendar()
        cal.AddProperty("NAME", name)
        cal.AddProperty("X-WR-CALNAME", name)
        ' Publishes a 30-minute refresh hint, written as an ISO 8601 duration, for subscribing
        ' clients.
        cal.AddProperty("X-PUBLISHED-TTL", "PT30M")
        For Each termin In termine
            If termin.SingleTermin Then
                cal.Events.Add(GetICalTermin(termin, termin.StartDate))
            Else
                Dim i As Date = termin.StartDate
                ' Repeats the same time of day daily until EndDate is passed, e.g. Mon 08:00 to
                ' Wed 12:00 gives Mon, Tue and Wed at 08:00; an EndDate before StartDate yields no
                ' events.
                While i <= termin.EndDate
                    cal.Events.Add(GetICalTermin(termin, i))
                    i = i.AddDays(1)
                End While
            End If
        Next
        Return cal
    End Function

    Public Shared Function GetICalTermin(termin As CalenderTermin, tDate As Date) As CalendarEvent
        Dim ev As New CalendarEvent
        ev.Summary = termin.Summary
        ev.Description = termin.Description
        ev.Location = termin.Location
        ev.Categories = termin.Categories
        ' Reads tDate as Europe/Vienna wall-clock time and stores it as UTC, so 08:00 in winter
        ' (UTC+1) becomes 07:00Z.
        ev.DtStart = New CalDateTime(New CalDateTime(tDate, "Europe/Vienna").AsUtc, "UTC")
        ev.DtEnd = New CalDateTime(New CalDateTime(tDate.AddHours(8), "Europe/Vienna").AsUtc, "UTC")
        Return ev
    End Function

    Public Shared Function GetCalenderForProcedure(ds As TORTERIODataSource, calenderName As String, procName As String, ParamArray params As DbParameter()) As Calendar
        Dim table As DataTable = ds.ExcecuteProcedureQuery(procName, params)
        Dim termine As New List(Of CalenderTermin)
        ' A null table or null Rows makes the comparison Nothing, which If treats as False, so the
        ' calendar is returned without events.
        If table?.Rows?.Count > 0 Then
            For Each r In table.Rows
                If Not IsDBNull(r("StartDate")) Then
                    ' Without an EndDate the range ends eight hours after the start, so a
                    ' multi-day row produces only its first day.
                    Dim enddate As Date = CDate(r("StartDate")).AddHours(8)
                    If Not IsDBNull(r("EndDate")) Then
                        enddate = CDate(r("EndDate"))
                    End If
                    termine.Add(New CalenderTermin(
                                r("Summary").ToString(),
                                r("Description").ToString(),
                                r("Location").ToString(),
                                r("Categories").ToString.Split(";"c).ToList,
                                CDate(r("StartDate")),
                                enddate,
                                CBool(r("SingleTermin"))
                            ))
                End If
            Next
        End If

        Return GetCalender(calenderName, termine)
    End Function
End Class
