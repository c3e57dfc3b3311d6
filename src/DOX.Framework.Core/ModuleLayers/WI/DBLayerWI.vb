Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

Namespace Global.DOX.Framework.Core.ModuleLayers.WI
    ''' <summary>
    ''' States of a maintenance instance.
    ''' </summary>
    Public Enum MTStates
        Pending = 0
    End Enum

    ''' <summary>
    ''' Maintenance (WI): maintenance assignments of elements (TORTERIO_DOX.MT_ASSIGN), their instances
    ''' (TORTERIO_DOX.MT_INSTANCES) and the ranges assignments belong to (TORTERIO_DOX.MT_RANGES).
    ''' </summary>
    Public Class DBLayerWI
        Public Shared Function SelectAllRanges(ds As TORTERIODataSource) As DataTable
            Return ds.RunQuery("select ID, NAME from TORTERIO_DOX.MT_RANGES order by NAME")
        End Function

        ''' <summary>
        ''' The instances of an assignment on an element (with the elements below it) in a state; only those due for
        ''' reminding, only those with an order, when asked.
        ''' </summary>
        Public Shared Function SelectMaintainInstances(ds As TORTERIODataSource, pidxHid As String, assignUid As Guid, state As MTStates, withSubElements As Boolean, onlyDue As Boolean, onlyWithOrder As Boolean) As DataTable
            Dim query = "select * from TORTERIO_DOX.MT_INSTANCES where ASSIGN_UID = @assign and STATE = @state and (PIDX_HID = @hid" &
                If(withSubElements, " or PIDX_HID like @hid + '-%')", ")") &
                If(onlyDue, " and DATE_REMIND <= getdate()", "") &
                If(onlyWithOrder, " and ATV_AUFTRAGSNUMMER is not null", "")
            Return ds.RunQuery(query, ds.GetNewParameter("@assign", assignUid), ds.GetNewParameter("@state", CInt(state)), ds.GetNewParameter("@hid", pidxHid))
        End Function

        ''' <summary>
        ''' Adds an instance of an assignment on an element and returns its INS_ID.
        ''' </summary>
        Public Shared Function InsertMaintainInstance(ds As TORTERIODataSource, assignUid As Guid, pidxHid As String, parentInsId As Integer?, dateMaintain As Date, dateRemind As Date,
                                                      comment As String, result As String, atvAuftragsnummer As String, state As MTStates, source As String, costs As Decimal, userId As Integer) As Integer
            Dim im As New InsertUpateManager(ds, "TORTERIO_DOX.MT_INSTANCES")
            im.AddDataParameter("ASSIGN_UID", assignUid)
            im.AddDataParameter("PIDX_HID", pidxHid)
            im.AddDataParameter("PARENT_INS_ID", parentInsId)
            im.AddDataParameter("DATE_MAINTAIN", dateMaintain)
            im.AddDataParameter("DATE_REMIND", dateRemind)
            im.AddDataParameter("COMMENT", comment)
            im.AddDataParameter("RESULT", result)
            im.AddDataParameter("ATV_AUFTRAGSNUMMER", If(String.IsNullOrEmpty(atvAuftragsnummer), Nothing, atvAuftragsnummer))
            im.AddDataParameter("STATE", CInt(state))
            im.AddDataParameter("SOURCE", source)
            im.AddDataParameter("COSTS", costs)
            im.AddDataParameter("CRUID", userId)
            im.AddDataParameter("CRDAT", Date.Now)
            im.PerformInsert()
            Return im.SelectMaxId("INS_ID")
        End Function
    End Class
End Namespace
