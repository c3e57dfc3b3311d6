''' <summary>
''' The calendar feeds auftrag/GetCalender (orders) and web/GetCalenderForGroup (course dates), and the iCalendar
''' text they are written in.
''' </summary>
Public Class CalendarTests
    Implements IClassFixture(Of TestSite)

    Private ReadOnly m_Site As TestSite
    ''' <summary>Course dates lie in next year, inside the feed's window of the last six months and later.</summary>
    Private Shared ReadOnly Y As Integer = Date.Today.Year + 1

    ''' <summary>
    ''' xUnit builds a new instance of this class for every test while the TestSite fixture is
    ''' shared, so the existence check on user 51 keeps the seed rows from being inserted more than
    ''' once into the same database.
    ''' </summary>
    Public Sub New(site As TestSite)
        m_Site = site
        If site.Sql("select Id from ixUser where Id = 51").Rows.Count = 0 Then
            site.AddUser(51, "feed", "key-51")
            Dim order = "insert into ATV_Auftrag (Auftragsnummer, Kurztitel, Langtitel, Bereich, Startdatum, Endedatum) values (@p0, @p1, @p2, @p3, @p4, @p5)"
            ' Order A-1 spans three calendar days, but the first test expects events for only its
            ' first two days. Each event keeps the start's clock time and lasts eight hours: 09:30
            ' local is expected as 083000Z to 163000Z, which assumes a zone one hour ahead of UTC
            ' in winter.
            site.Sql(order, "A-1", "Fahrt Graz", "Hin und zurück", 3, #2025-01-14 09:30#, #2025-01-16 08:00#)
            ' A missing end date yields a single event. The summer start of 06:00 is expected as
            ' 040000Z to 120000Z, which is two hours ahead of UTC.
            site.Sql(order, "A-2", "Fahrt Linz", DBNull.Value, 3, #2025-07-01 06:00#, DBNull.Value)
            ' This order is in area 4, so it must not appear in the area-3 feed.
            site.Sql(order, "B-1", "Andere", DBNull.Value, 4, #2025-07-01 06:00#, DBNull.Value)
            ' The only order in area 9 is built to exercise escaping and folding. Its description
            ' holds a comma, a semicolon, a backslash and a CRLF, and its 80 "ä" take two UTF-8
            ' bytes each, so folding is needed. The start is expected one hour earlier in UTC
            ' (013000Z), matching the skipped hour in the test's name.
            site.Sql(order, "C-1", "Text", "Preis: 5,50 €; Weg C:\Daten" & vbCrLf & "Zweite Zeile " & New String("ä"c, 80), 9, #2025-03-30 02:30#, DBNull.Value)

            ' The status names reappear as the per-status counts in the course descriptions.
            site.Sql("insert into EM_Status (StatusID, Statusbez) values (1, 'angemeldet'), (2, 'storniert'), (3, 'bestätigt')")
            site.Sql("insert into EM_Kurs (AutoID, Kurzbez) values (1, 'EH'), (2, 'BS')")
            Dim termin = "insert into EM_Termin (AutoID, KursID, Terminbeschreibung, TerminVon, TerminBis, Zeitangabe, Seminarort, TeilnehmerMin) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)"
            ' The course events ignore these clock times: each day is expected to run eight hours
            ' from 07:00Z in winter. The title is built as "short name: description (Zeitangabe)".
            site.Sql(termin, 1, 1, "Grundkurs", New Date(Y, 1, 14, 14, 30, 0), New Date(Y, 1, 15, 17, 0, 0), "9-17", "Wien", 2)
            ' This course has no EM_Termin_Tage rows, yet it is expected to give one event for
            ' each day from TerminVon to TerminBis (three events, from 06:00Z in summer). Its
            ' missing Seminarort leaves LOCATION out.
            site.Sql(termin, 2, 2, "Brandschutz", New Date(Y, 7, 6, 10, 0, 0), New Date(Y, 7, 8, 12, 0, 0), "10-12", DBNull.Value, 3)
            ' This course lies eight months back, outside the feed's six-month window, so no test
            ' expects it.
            site.Sql(termin, 3, 1, "Alt", Date.Today.AddMonths(-8), Date.Today.AddMonths(-7), "9-12", DBNull.Value, 1)
            site.Sql("insert into EM_Termin_Tage (TerminID, Datum) values (1, @p0), (1, @p1)", New Date(Y, 1, 14), New Date(Y, 1, 15))
            ' Course 1 has one registered, one confirmed and one cancelled participant; only the
            ' first two count, so 2 reaches its minimum of 2. Course 2 has 1 against a minimum of
            ' 3, which gives "Zu wenig Teilnehmer".
            site.Sql("insert into EM_Teilnehmer (TerminID, PersonID, StatusID) values (1, 1, 1), (1, 2, 3), (1, 3, 2), (2, 1, 1), (3, 1, 1)")
        End If
    End Sub

    ''' <summary>The events of a feed, each as its unfolded properties (name -> value as written).</summary>
    Private Shared Function Events(ics As String) As List(Of Dictionary(Of String, String))
        Dim list As New List(Of Dictionary(Of String, String))
        ' Removing CRLF followed by a space undoes RFC 5545 line folding before the text is split
        ' into logical lines.
        For Each line In ics.Replace(vbCrLf & " ", "").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Lines before the first BEGIN:VEVENT, such as the calendar header, are skipped
            ' because the list is still empty.
            If line = "BEGIN:VEVENT" Then
                list.Add(New Dictionary(Of String, String))
            ElseIf list.Count > 0 Then
                ' The line is split at its first colon, so values that contain colons stay whole.
                ' A property with parameters would keep them in its key, so lookups like "DTSTART"
                ' assume none are present. END:VEVENT is also stored, as key END.
                list.Last()(line.Substring(0, line.IndexOf(":"c))) = line.Substring(line.IndexOf(":"c) + 1)
            End If
        Next
        Return list
    End Function

    <Fact>
    Public Sub GetCalender_GivesTheAreasOrdersAsEightHourEventsPerDayInUtc_AndNoFeedForAnUnknownToken()
        Dim response = m_Site.Send(HttpMethod.Get, "api/auftrag/GetCalender?atvBereich=3&token=key-51")
        Assert.Equal("text/calendar", response.Content.Headers.ContentType.MediaType)
        Dim ics = response.Content.ReadAsStringAsync().Result
        ' The surrounding CRLFs make this match whole lines. The name line is paired with a
        ' 30-minute refresh hint.
        Assert.Contains(vbCrLf & "X-WR-CALNAME:Fahrtaufträge" & vbCrLf & "X-PUBLISHED-TTL:PT30M" & vbCrLf, ics)
        Assert.Equal({"A-1 Fahrt Graz 20250114T083000Z 20250114T163000Z", "A-1 Fahrt Graz 20250115T083000Z 20250115T163000Z",
                      "A-2 Fahrt Linz 20250701T040000Z 20250701T120000Z"},
                     Events(ics).Select(Function(e) $"{e("SUMMARY")} {e("DTSTART")} {e("DTEND")}"))

        ' An unknown token gives an empty 204 response instead of an error.
        Assert.Equal(HttpStatusCode.NoContent, m_Site.Send(HttpMethod.Get, "api/auftrag/GetCalender?atvBereich=3&token=wrong").StatusCode)
    End Sub

    <Fact>
    Public Sub GetCalenderForGroup_AllCourses_TitlesWithShortNameAndCount_DescriptionPerStatus_Category()
        Dim ics = m_Site.GetText("api/web/GetCalenderForGroup?kursId=0&token=key-51")
        Assert.Contains(vbCrLf & "NAME:Alle" & vbCrLf, ics)
        Dim evs = Events(ics)
        ' The participant count excludes cancelled registrations, and CATEGORIES tells whether the
        ' minimum is reached.
        Assert.Equal({$"EH: Grundkurs (9-17)(2 Teilnehmer) {Y}0114T070000Z {Y}0114T150000Z Teilnehmerminimum erreicht",
                      $"EH: Grundkurs (9-17)(2 Teilnehmer) {Y}0115T070000Z {Y}0115T150000Z Teilnehmerminimum erreicht",
                      $"BS: Brandschutz (10-12)(1 Teilnehmer) {Y}0706T060000Z {Y}0706T140000Z Zu wenig Teilnehmer",
                      $"BS: Brandschutz (10-12)(1 Teilnehmer) {Y}0707T060000Z {Y}0707T140000Z Zu wenig Teilnehmer",
                      $"BS: Brandschutz (10-12)(1 Teilnehmer) {Y}0708T060000Z {Y}0708T140000Z Zu wenig Teilnehmer"},
                     evs.Select(Function(e) $"{e("SUMMARY")} {e("DTSTART")} {e("DTEND")} {e("CATEGORIES")}"))
        ' VB string literals have no escape sequences, so "\n" here is a backslash followed by n,
        ' as written in the escaped DESCRIPTION value.
        Assert.EndsWith("\n\n\nAnmerkung: \nTeilnehmer angemeldet: 1\nTeilnehmer storniert: 1\nTeilnehmer bestätigt: 1\n", evs(0)("DESCRIPTION"))
        Assert.Equal("Wien", evs(0)("LOCATION"))
    End Sub

    <Fact>
    Public Sub GetCalenderForGroup_OneCourse_NamedByShortNameWithoutPrefix_NoFeedForAnUnknownToken()
        ' For a single course, the calendar is named by the course's short name and the summaries
        ' drop the "EH: " prefix.
        Dim ics = m_Site.GetText("api/web/GetCalenderForGroup?kursId=1&token=key-51")
        Assert.Contains(vbCrLf & "X-WR-CALNAME:EH" & vbCrLf, ics)
        Assert.Equal({"Grundkurs (9-17)(2 Teilnehmer)", "Grundkurs (9-17)(2 Teilnehmer)"}, Events(ics).Select(Function(e) e("SUMMARY")))
        Assert.Equal(HttpStatusCode.NoContent, m_Site.Send(HttpMethod.Get, "api/web/GetCalenderForGroup?kursId=1&token=wrong").StatusCode)
    End Sub

    <Fact>
    Public Sub FeedText_IsRfc5545_CrlfLinesFoldedAt75Octets_TextEscaped_UniqueUids_SkippedHourCountsLater()
        Dim ics = m_Site.GetText("api/auftrag/GetCalender?atvBereich=9&token=key-51")
        Assert.StartsWith("BEGIN:VCALENDAR" & vbCrLf & "VERSION:2.0" & vbCrLf & "PRODID:", ics)
        Assert.EndsWith(vbCrLf & "END:VCALENDAR" & vbCrLf, ics)
        ' After every CRLF pair is removed, no bare LF may remain, so every line ends in CRLF.
        Assert.DoesNotContain(vbLf, ics.Replace(vbCrLf, ""))
        Dim lines = ics.Split({vbCrLf}, StringSplitOptions.None)
        ' The limit is counted in UTF-8 bytes, not characters, so a line of "ä" may hold at most
        ' 37 of them.
        Assert.All(lines, Sub(l) Assert.InRange(Text.Encoding.UTF8.GetByteCount(l), 0, 75))
        Assert.Contains(lines, Function(l) l.StartsWith(" "))

        Dim ev = Events(ics).Single()
        ' The expected value is the escaped text: "\," "\;" "\\" and "\n" each appear literally.
        Assert.Equal("Preis: 5\,50 €\; Weg C:\\Daten\nZweite Zeile " & New String("ä"c, 80), ev("DESCRIPTION"))
        Assert.Equal("20250330T013000Z", ev("DTSTART"))
        Assert.Matches("^\d{8}T\d{6}Z$", ev("DTSTAMP"))
        ' The three area-3 events must have distinct UIDs, including the two events that come from
        ' the same order on different days.
        Dim uids = Events(m_Site.GetText("api/auftrag/GetCalender?atvBereich=3&token=key-51")).Select(Function(e) e("UID")).ToList()
        Assert.Equal(3, uids.Distinct().Count())
    End Sub
End Class
