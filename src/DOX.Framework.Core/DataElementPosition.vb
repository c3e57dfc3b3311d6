Imports TORTERIO.XMLStructure

Namespace Global.DOX.Framework.Core
    ''' <summary>
    ''' Where DOX elements are placed on drawings (TORTERIO_DOX.PIDX_POSITION).
    ''' </summary>
    Public Class DataElementPosition
        ''' <summary>
        ''' The positions a handler placed on a DWF (by file name) of the active elements whose type has a symbol in the
        ''' representation, with the element's HID and type and the symbol's name and scales.
        ''' </summary>
        Public Shared Function SelectPositionsByDwfName(ds As TORTERIODataSource, dwfName As String, handlerName As String, representationId As Guid) As DataTable
            Return ds.RunQuery("select pos.*, p.HID, p.TYPE_UID, s.SYMBOL_NAME, s.SCALE, s.TEXTSCALE from TORTERIO_DOX.PIDX_POSITION pos
inner join TORTERIO_DOX.PIDX p on p.UID = pos.PIDX_UID
inner join TORTERIO_DOX.TYPE_SYMBOLS s on s.TYPE_UID = p.TYPE_UID and s.REPRESENTATION_UID = @representation
where pos.DWF_NAME = @dwf and pos.HANDLER = @handler and p.STATE = 10",
                               ds.GetNewParameter("@dwf", dwfName), ds.GetNewParameter("@handler", handlerName), ds.GetNewParameter("@representation", representationId))
        End Function
    End Class
End Namespace
