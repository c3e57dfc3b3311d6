Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMRKVLayer
        ''' <summary>
        ''' The gewerk of architecture (rooms and what is drawn with them, such as the 360° cameras).
        ''' </summary>
        Public Const GEWERKE_ARCHITEKTUR As Integer = 1

        ''' <summary>
        ''' The current room (rkv.T_ITEMS_AREA) of the drawing whose outline holds the point, Nothing when none does.
        ''' </summary>
        Public Shared Function GetAreaRowByPoint(ds As TORTERIODataSource, x As Double, y As Double, dwgName As String) As DataRow
            Return ds.GetFirstRow("select * from rkv.T_ITEMS_AREA where ID = rkv.GetRoomAreaIdFromPoint(@dwg, @x, @y)",
                                  ds.GetNewParameter("@dwg", dwgName), ds.GetNewParameter("@x", x), ds.GetNewParameter("@y", y))
        End Function
    End Class
End Namespace
