Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMRKVLayer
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
