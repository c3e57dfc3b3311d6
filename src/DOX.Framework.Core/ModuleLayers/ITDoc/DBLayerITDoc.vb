Imports TORTERIO.XMLStructure

Namespace Global.DOX.Framework.Core.ModuleLayers.ITDoc
    ''' <summary>
    ''' IT documentation: the confirmations persons give for the devices (IT components) they hold.
    ''' </summary>
    Public Class DBLayerITDoc
        ''' <summary>
        ''' The active devices a person is asked to confirm, each with its latest request
        ''' (TORTERIO_DOX.OT_IT_Geraete_Bestaetigung_Log).
        ''' </summary>
        Public Shared Function SelectComponentConfirmations(ds As TORTERIODataSource, pnr As String) As DataTable
            Return ds.RunQuery("select a.* from (
select bestLog.id, bestLog.batchid, bestLog.pidx_hid, p.NAME, p.SERIALNR, p.SERIALNR2 as Barcode, kom.Abteilung, bestLog.bestaetigt_status, bestLog.Bestaetigt_am,
ROW_NUMBER() over (partition by bestLog.pidx_hid order by bestLog.CRDAT desc) as rownum
from TORTERIO_DOX.OT_IT_Geraete_Bestaetigung_Log bestLog
inner join TORTERIO_DOX.PIDX p on p.HID = bestLog.pidx_hid
left join TORTERIO_DOX.OT_IT_KOMPONENTE kom on kom.UID = p.UID
where REPLACE(bestLog.bestaetigt_von_pnr, ';', '') = @pnr and p.STATE = 10
) a where a.rownum = 1 order by a.NAME", ds.GetNewParameter("@pnr", pnr))
        End Function
    End Class
End Namespace
