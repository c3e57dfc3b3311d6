Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Public Class FMRKVLayer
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

        ''' <summary>
        ''' The RKV id and gewerk of the current plan element (rkv.qrr_geom) with that GUID, Nothing when there is none.
        ''' </summary>
        Public Shared Function SelectRkvIdFromElementGuid(ds As TORTERIODataSource, elementGuid As String) As Tuple(Of String, Integer)
            Dim row = ds.GetFirstRow("select RKV_ID, GEWERK_ID from rkv.qrr_geom where ID = @guid and END_DATE is null", ds.GetNewParameter("@guid", elementGuid))
            Return If(row Is Nothing, Nothing, Tuple.Create(row("RKV_ID").ToString(), CInt(row("GEWERK_ID"))))
        End Function

        ''' <summary>
        ''' The current plan elements (rkv.qrr_geom) that carry the RKV id.
        ''' </summary>
        Public Shared Function SelectRkvElementsByRkvId(ds As TORTERIODataSource, rkvId As String) As DataTable
            Return ds.RunQuery("select * from rkv.qrr_geom where RKV_ID = @rkvid and END_DATE is null", ds.GetNewParameter("@rkvid", rkvId))
        End Function
    End Class
End Namespace
