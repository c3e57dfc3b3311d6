Imports TORTERIO.BLL
Imports TORTERIO.TORTERIOGeometrics

Namespace Global.Baudokumentation.Core
    Public Class Base
        ''' <summary>
        ''' The RKV id of the first room whose outline holds the point (even-odd rule), Nothing when none does; the rooms
        ''' searched are the given ones, or without them the plan's. options: further lookup options, which plan
        ''' positions leave unset.
        ''' </summary>
        Public Shared Function GetRoomRkvIdByPoint(info As Doku360Info, point As TORTERIOPoint, rooms As IEnumerable(Of TORTERIO.BLL.Baudoku.Room), ParamArray options As Boolean()) As String
            For Each room In If(rooms, info.Rooms.Values)
                Dim inside = False
                Dim ring = room.Outline
                For i = 0 To ring.Length - 1
                    Dim a = ring(i), b = ring((i + 1) Mod ring.Length)
                    If (a.Y > point.Y) <> (b.Y > point.Y) AndAlso point.X < a.X + (point.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
                Next
                If inside Then Return room.RkvId
            Next
            Return Nothing
        End Function
    End Class
End Namespace
