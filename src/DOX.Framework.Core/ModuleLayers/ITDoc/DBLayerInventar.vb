Imports TORTERIO.XMLStructure

Namespace Global.DOX.Framework.Core.ModuleLayers.ITDoc
    ''' <summary>
    ''' Inventories (TORTERIO_DOX.PIDX_INVENTORY_HEADER, STATE 10 open, 20 closed, 30 cancelled), their elements and the
    ''' field changes recorded for them (PIDX_INVENTORY_ELEMENTS_DATA, KEY "table:column").
    ''' </summary>
    Public Class DBLayerInventar
        Private Shared ReadOnly ChangeTables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"pidx", "TORTERIO_DOX.PIDX"}, {"ot_inventar", "TORTERIO_DOX.OT_INVENTAR"}}

        Public Shared Function LoadInventurElements(ds As TORTERIODataSource, invUID As Guid) As DataTable
            Return ds.RunQuery("select * from TORTERIO_DOX.PIDX_INVENTORY_ELEMENTS where INVENTORY_UID = @inv", ds.GetNewParameter("@inv", invUID))
        End Function

        ''' <summary>
        ''' Writes the recorded changes of the inventory's elements, oldest first, into the elements the user's app spaces
        ''' hold: "pidx:column" into PIDX, "ot_inventar:column" into OT_INVENTAR (a column the table has, not UID or HID).
        ''' Other keys, and elements without a DOX element, stay in the inventory's data.
        ''' </summary>
        Public Shared Function ApplyInventoryScanDataChanges(ds As TORTERIODataSource, invUID As Guid, doxInfra As InfrastructureContainer) As Boolean
            Dim changes = ds.RunQuery("select d.[KEY], d.[VALUE], e.PIDX_UID, p.HID from TORTERIO_DOX.PIDX_INVENTORY_ELEMENTS_DATA d
inner join TORTERIO_DOX.PIDX_INVENTORY_ELEMENTS e on e.INVENTORY_ELEMENT_UID = d.INVENTORY_ELEMENT_UID
inner join TORTERIO_DOX.PIDX p on p.UID = e.PIDX_UID
where e.INVENTORY_UID = @inv order by d.VALUE_DATE", ds.GetNewParameter("@inv", invUID))
            For Each row As DataRow In changes.Rows
                Dim key = row("KEY").ToString().Split(":"c)
                If key.Length <> 2 OrElse Not ChangeTables.ContainsKey(key(0)) OrElse {"UID", "HID"}.Contains(key(1).ToUpperInvariant()) Then Continue For
                If Not doxInfra.AppSpaces.Values.Any(Function(a) a.SecurityProvider.IsHidAssigned(row("HID").ToString())) Then Continue For
                Dim columns = ds.RunQuery($"select top 0 * from {ChangeTables(key(0))}").Columns
                If columns.Contains(key(1)) Then
                    ds.ExcecuteNonQuery($"update {ChangeTables(key(0))} set [{columns(key(1)).ColumnName}] = @value where UID = @uid",
                                        ds.GetNewParameter("@value", row("VALUE")), ds.GetNewParameter("@uid", row("PIDX_UID")))
                End If
            Next
            Return True
        End Function

        Public Shared Sub CloseInventur(ds As TORTERIODataSource, invUID As Guid, userId As Integer)
            ds.ExcecuteNonQuery("update TORTERIO_DOX.PIDX_INVENTORY_HEADER set STATE = 20, DATE_END = @now, CHUID = @uid, CHDAT = @now where INVENTORY_UID = @inv",
                                ds.GetNewParameter("@now", Date.Now), ds.GetNewParameter("@uid", userId), ds.GetNewParameter("@inv", invUID))
        End Sub
    End Class
End Namespace
