' Stand-in for SQL Server (SQLite-backed): the rkv schema's scalar functions on the outlines of rooms (areas), kept in
' rkv.T_ITEMS_AREA.GEOM_BIN as OGC well-known binary polygons: rkv.IsPointInArea(areaId, x, y) (1 when the point lies in
' the area's outline, else 0) and rkv.GetRoomAreaIdFromPoint(drawing, x, y) (the current area of that drawing whose
' outline holds the point, NULL when none does). They read the areas through the connection running the statement.

Namespace SqlServerStandIn

    ''' <summary>The connection whose statement runs on this thread (set when a command's statement is made).</summary>
    Friend Class FunctionContext
        <ThreadStatic> Friend Shared Connection As SqlServerStandInConnection

        ''' <summary>ID and GEOM_BIN of the current areas matching a condition on @p0.</summary>
        Friend Shared Function Areas(condition As String, value As Object) As List(Of Object())
            Dim result As New List(Of Object())
            Using c As New SqliteCommand("SELECT ID, GEOM_BIN FROM rkv.T_ITEMS_AREA WHERE END_DATE IS NULL AND " & condition, Connection.Inner)
                c.Parameters.Add(New SqliteParameter("@p0", value))
                Using r = c.ExecuteReader()
                    While r.Read()
                        result.Add({r.GetValue(0), r.GetValue(1)})
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>Whether (x, y) lies in the first ring of a WKB polygon (even-odd rule).</summary>
        Friend Shared Function Contains(wkb As Byte(), x As Double, y As Double) As Boolean
            Dim little = wkb(0) = 1
            Dim read = Function(offset As Integer, size As Integer) As Byte()
                           Dim b = wkb.Skip(offset).Take(size).ToArray()
                           If little <> BitConverter.IsLittleEndian Then Array.Reverse(b)
                           Return b
                       End Function
            Dim n = BitConverter.ToInt32(read(9, 4), 0)
            Dim px = Function(i As Integer) BitConverter.ToDouble(read(13 + 16 * (i Mod n), 8), 0)
            Dim py = Function(i As Integer) BitConverter.ToDouble(read(21 + 16 * (i Mod n), 8), 0)
            Dim inside = False
            For i = 0 To n - 1
                If (py(i) > y) <> (py(i + 1) > y) AndAlso x < px(i) + (y - py(i)) * (px(i + 1) - px(i)) / (py(i + 1) - py(i)) Then inside = Not inside
            Next
            Return inside
        End Function
    End Class

    <SqliteFunction(Name:="IsPointInArea", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class IsPointInAreaFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If args.Any(Function(a) TSql.IsNull(a)) Then Return 0L
            Return If(FunctionContext.Areas("ID = @p0", args(0)).Any(Function(a) FunctionContext.Contains(CType(a(1), Byte()), CDbl(args(1)), CDbl(args(2)))), 1L, 0L)
        End Function
    End Class

    <SqliteFunction(Name:="GetRoomAreaIdFromPoint", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class GetRoomAreaIdFromPointFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If args.Any(Function(a) TSql.IsNull(a)) Then Return DBNull.Value
            Dim area = FunctionContext.Areas("DWG_NAME = @p0 ORDER BY ID", args(0)).FirstOrDefault(Function(a) FunctionContext.Contains(CType(a(1), Byte()), CDbl(args(1)), CDbl(args(2))))
            Return If(area Is Nothing, DBNull.Value, area(0))
        End Function
    End Class

End Namespace
