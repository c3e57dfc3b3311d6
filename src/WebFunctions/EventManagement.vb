' Publishes a course's scheduled dates as an iCalendar feed. GetCalenderForGroup resolves the
' caller from a token, picks a calendar name and asks GetKursTermine for the events.
' GetKursTermine reads each date row and its participant list, counts participants per status, and
' hands everything to GetEventData. GetEventData builds one CalenderTermin with a title,
' description text and a category. The list is turned into a calendar by
' CalenderTermin.GetCalender and serialized to text with Ical.Net.
Imports System.Net
Imports System.Text
Imports System.Web.UI
Imports TORTERIO.BLL
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.Framework.ISHUI
Imports TORTERIO.XMLStructure


Namespace WebFunctions
    Public Class EventManagement
        ''' <summary>
        ''' Carries no web security, so access depends only on the token lookup below; an unknown
        ''' token yields Nothing rather than an error response.
        ''' </summary>
        <TORTERIO.BLL.WebApiBase.WebFunction("web", securityType:=WebFunction.WebSecurityType.None)>
        Public Shared Function GetCalenderForGroup(ds As TORTERIODataSource, request As TORTERIOWebRequest, kursId As Integer, token As String) As TORTERIOWebResponse
            Dim args As New TORTERIO.BLL.WebServerInteractions.UserForTokenArgs(token)
            ' The user is resolved by raising an event that fills args.User; when User is still
            ' Nothing afterwards, the request ends in the Else branch.
            Call TORTERIO.BLL.WebServerInteractions.RaiseUserForToken(Nothing, args)
            If Not args.User Is Nothing Then
                TORTERIO.LogHandler.LogInfo(GetType(EventManagement), "Eventkalender für Kurs " & kursId & " abgerufen " & request.GetUserAgent)
                Dim kursname = ""
                ' Any kursId of zero or below names the calendar "Alle"; a positive id whose
                ' course is not found leaves the name empty.
                If kursId > 0 Then
                    Dim kurs = FMEventmanagement.GetKursByKursAutoid(ds, kursId)
                    If Not kurs Is Nothing Then
                        kursname = CStr(DataUtils.DBNullToDefault(kurs("Kurzbez"), ""))
                    End If
                Else
                    kursname = "Alle"
                End If
                Dim termine As List(Of CalenderTermin) = GetKursTermine(ds, kursId)
                Dim result = New Ical.Net.Serialization.CalendarSerializer(New Ical.Net.Serialization.SerializationContext()).SerializeToString(CalenderTermin.GetCalender(kursname, termine))
                Return New TORTERIOWebResponse("text/calendar", Encoding.UTF8, result, HttpStatusCode.OK)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Builds one CalenderTermin per date row that has both TerminVon and TerminBis, silently
        ''' skipping rows missing either bound, and returns Nothing when the date query yields no
        ''' table.
        ''' </summary>
        Public Shared Function GetKursTermine(ds As TORTERIODataSource, kursId As Integer) As List(Of CalenderTermin)
            ' Participants whose status is one of these ids count as positive, feeding the title
            ' count and the minimum check in GetEventData.
            Dim goodStatus As New List(Of Integer)({1, 3, 4, 5})
            Dim t = FMEventmanagement.GetTermineByKursIDTage(ds, kursId, True, 6)
            Dim status = FMEventmanagement.GetStatusAlle(ds, String.Empty)
            Dim ergebnis As New List(Of CalenderTermin)
            If Not t Is Nothing Then
                For Each row In t.Rows
                    If Not IsDBNull(row("TerminVon")) AndAlso Not IsDBNull(row("TerminBis")) Then
                        Dim beginn As Date = CDate(row("TerminVon"))
                        Dim ende As Date = CDate(row("TerminBis"))

                        Dim kt As String = ""
                        Dim tb = DataUtils.DBNullToDefault(row("Terminbeschreibung"), "")

                        Dim dauer = DataUtils.DBNullToDefault(row("Dauer"), "")
                        Dim teilnehmerMin = DataUtils.DBNullToDefault(row("TeilnehmerMin"), -1)
                        Dim teilnehmerMax = DataUtils.DBNullToDefault(row("TeilnehmerMax"), -1)
                        Dim za = DataUtils.DBNullToDefault(row("Zeitangabe"), "")
                        Dim so = DataUtils.DBNullToDefault(row("Seminarort"), "")
                        Dim tr = DataUtils.DBNullToDefault(row("Trainer"), "")

                        'Teilnehmer am termin:
                        Dim usr = FMEventmanagement.GetTeilnehmerAlle(ds, row("AutoID"), 0)
                        Dim teilnehmerNachStatus As New Dictionary(Of Integer, Integer)
                        Dim teilnehmerPositiv = 0

                        Dim anmerkung As Object = DataUtils.DBNullToDefault(row("Anmerkung"), "")

                        Dim tag_id As String = row("tage_AutoID").ToString
                        ' A missing day date falls back to 1 January of year 1, and all times are
                        ' then forced to 08:00, so each event starts at a fixed hour whatever time
                        ' is stored; for example 14:30 on some day becomes 08:00 that same day.
                        Dim tag_datum As Date = CDate(DataUtils.DBNullToDefault(row("tage_Datum"), New Date(1, 1, 1, 8, 0, 0)))
                        tag_datum = New Date(tag_datum.Year, tag_datum.Month, tag_datum.Day, 8, 0, 0)
                        beginn = New Date(beginn.Year, beginn.Month, beginn.Day, 8, 0, 0)
                        ende = New Date(ende.Year, ende.Month, ende.Day, 8, 0, 0)
                        ' Only when all courses are requested (kursId 0) is each title prefixed
                        ' with the date row's own course short name and a colon, so events from
                        ' different courses can be told apart.
                        If kursId = 0 Then
                            Dim termin_kursid As Integer = CInt(DataUtils.DBNullToDefault(row("KursID"), 0))
                            If termin_kursid > 0 Then
                                'Kursname
                                'Ursprünglicher Kursname in kt
                                Dim kurs = FMEventmanagement.GetKursByKursAutoid(ds, termin_kursid)
                                If Not kurs Is Nothing Then
                                    kt = kurs("Kurzbez") & ": "
                                End If
                            End If
                        End If

                        If Not usr Is Nothing Then
                            For Each rrow In usr.Rows
                                ' A null status becomes -1 and is not counted at all, so such
                                ' participants neither appear in the per-status totals nor prevent
                                ' the "Keine Teilnehmer" text. For example, statuses 1, 1, 2 and
                                ' null give counts {1:2, 2:1} and a positive count of 2.
                                Dim status_teilnehmer As Object = DataUtils.DBNullToDefault(rrow("StatusID"), -1)
                                If status_teilnehmer > -1 Then
                                    If Not teilnehmerNachStatus.ContainsKey(status_teilnehmer) Then
                                        teilnehmerNachStatus.Add(status_teilnehmer, 1)
                                    Else
                                        teilnehmerNachStatus(status_teilnehmer) += 1
                                    End If

                                    'positive teilnehmer zählen
                                    If goodStatus.Contains(status_teilnehmer) Then
                                        teilnehmerPositiv += 1
                                    End If
                                End If
                            Next
                        End If
                        ' DBNull.ToString yields an empty string, so rows without a linked day
                        ' record take the Else branch and span beginn to ende; rows with a day
                        ' become single-day events at tag_datum with no end date.
                        If tag_id <> "" Then
                            ergebnis.Add(GetEventData(kt, tb, za, teilnehmerPositiv, so, dauer, teilnehmerMin, teilnehmerMax, tr, anmerkung, status, teilnehmerNachStatus, tag_datum, Nothing, True))
                        Else
                            ergebnis.Add(GetEventData(kt, tb, za, teilnehmerPositiv, so, dauer, teilnehmerMin, teilnehmerMax, tr, anmerkung, status, teilnehmerNachStatus, beginn, ende, False))
                        End If
                    End If
                Next
                Return ergebnis
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' kursname is the prefix supplied by GetKursTermine and is empty except in the all-courses
        ''' view.
        ''' </summary>
        Public Shared Function GetEventData(kursname As String, terminbeschreibung As Object, zeitangabe As Object, teilnehmerPositiv As Integer, seminarort As Object, dauer As Object, teilnehmerMin As Object, teilnehmerMax As Object, trainer As Object, anmerkung As Object, status As DataTable, teilnehmerStatus As Dictionary(Of Integer, Integer), start As Date, ende As Date, singleTermin As Boolean) As CalenderTermin
            Dim title = kursname & terminbeschreibung & " (" & zeitangabe & ")" & "(" & teilnehmerPositiv & " Teilnehmer)"

            Dim bezeichnung = "Terminbeschreibung: " & terminbeschreibung & vbNewLine
            bezeichnung &= "Seminarort: " & seminarort & vbNewLine
            bezeichnung &= "Zeitangabe: " & zeitangabe & vbNewLine
            bezeichnung &= "Dauer: " & dauer & vbNewLine
            bezeichnung &= "TeilnehmerMin: " & teilnehmerMin & vbNewLine
            bezeichnung &= "TeilnehmerMax: " & teilnehmerMax & vbNewLine
            bezeichnung &= "Trainer: " & trainer & vbNewLine
            bezeichnung &= vbNewLine & vbNewLine & "Anmerkung: " & anmerkung & vbNewLine


            ' Per-status lines follow the order of the status table and use its Statusbez labels;
            ' counted ids missing from that table are not listed.
            If status.Rows.Count > 0 Then
                For Each row In status.Rows
                    Dim sid = row("statusid")
                    If teilnehmerStatus.ContainsKey(sid) Then
                        bezeichnung &= "Teilnehmer " & row("Statusbez") & ": " & teilnehmerStatus(sid) & vbNewLine
                    End If
                Next
            End If
            ' Checks the dictionary rather than teilnehmerPositiv, so a date with only
            ' non-positive statuses still lists them and omits this text.
            If Not teilnehmerStatus.Count > 0 Then
                bezeichnung &= "Keine Teilnehmer"
            End If

            Dim categories As New List(Of String)
            ' teilnehmerMin defaults to -1 when null, so 0 positive participants against a missing
            ' minimum still counts as reached; with a minimum of 5 and 3 positive participants,
            ' the category is "Zu wenig Teilnehmer".
            If teilnehmerPositiv >= teilnehmerMin Then
                categories.Add("Teilnehmerminimum erreicht")
            Else
                categories.Add("Zu wenig Teilnehmer")
            End If

            Return New CalenderTermin(title, bezeichnung, seminarort, categories, start, ende, singleTermin)
        End Function
    End Class
End Namespace
