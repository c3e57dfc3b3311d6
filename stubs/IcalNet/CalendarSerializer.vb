' Stand-in for Ical.Net (5.x can't be restored for net48): the serializer. Writes a Calendar as RFC 5545 text: CRLF
' line ends, lines folded at 75 octets of UTF-8, TEXT values escaped, times in UTC.

Namespace Ical.Net.Serialization

    Public Class SerializationContext
    End Class

    Public Class CalendarSerializer

        Public Sub New(context As SerializationContext)
        End Sub

        Public Function SerializeToString(cal As Calendar) As String
            Dim sb As New StringBuilder
            Dim add = Sub(name As String, value As String) sb.Append(Fold(name & ":" & value)).Append(vbCrLf)
            Dim addText = Sub(name As String, value As String) If Not String.IsNullOrEmpty(value) Then add(name, Escape(value))
            add("BEGIN", "VCALENDAR")
            add("VERSION", "2.0")
            add("PRODID", "-//WebApi//Ical.Net stand-in//EN")
            For Each p In cal.Properties
                add(p.Key, Escape(p.Value))
            Next
            For Each ev In cal.Events
                add("BEGIN", "VEVENT")
                add("UID", ev.Uid)
                add("DTSTAMP", Utc(ev.DtStamp))
                add("DTSTART", Utc(ev.DtStart.AsUtc))
                add("DTEND", Utc(ev.DtEnd.AsUtc))
                addText("SUMMARY", ev.Summary)
                addText("DESCRIPTION", ev.Description)
                addText("LOCATION", ev.Location)
                Dim categories = ev.Categories.Where(Function(c) c <> "").Select(AddressOf Escape).ToList()
                If categories.Count > 0 Then add("CATEGORIES", String.Join(",", categories))
                add("END", "VEVENT")
            Next
            add("END", "VCALENDAR")
            Return sb.ToString()
        End Function

        Private Shared Function Utc(d As Date) As String
            Return d.ToString("yyyyMMdd\THHmmss\Z", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>TEXT escaping: backslash, semicolon and comma get a backslash, every line break becomes \n.</summary>
        Private Shared Function Escape(s As String) As String
            Return Regex.Replace(If(s, "").Replace("\", "\\").Replace(";", "\;").Replace(",", "\,"), "\r\n|\r|\n", "\n")
        End Function

        ''' <summary>Breaks a content line before it passes 75 octets; each continuation starts with a space.</summary>
        Private Shared Function Fold(line As String) As String
            Dim sb As New StringBuilder
            Dim octets = 0
            Dim i = 0
            While i < line.Length
                Dim n = If(Char.IsHighSurrogate(line(i)) AndAlso i + 1 < line.Length, 2, 1)
                Dim size = Encoding.UTF8.GetByteCount(line.ToCharArray(i, n))
                If octets + size > 75 Then
                    sb.Append(vbCrLf & " ")
                    octets = 1
                End If
                sb.Append(line, i, n)
                octets += size
                i += n
            End While
            Return sb.ToString()
        End Function
    End Class

End Namespace
