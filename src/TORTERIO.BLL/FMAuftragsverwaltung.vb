Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Orders (ATV_Auftrag): orders hang below a parent order through ParentID.
    ''' </summary>
    Public Class FMAuftragsverwaltung
        Public Shared Function GetAuftragFromAuftragsnummer(ds As TORTERIODataSource, auftragsnummer As String) As DataRow
            Return ds.GetFirstRow("select * from ATV_Auftrag where Auftragsnummer = @nr", ds.GetNewParameter("@nr", auftragsnummer))
        End Function

        ''' <summary>
        ''' The top order above the order (the order itself when it has no parent or is unknown).
        ''' </summary>
        Public Shared Function GetAuftragGrandParentId(ds As TORTERIODataSource, auftragId As Integer) As Integer
            Dim parent = ds.GetValue("select ParentID from ATV_Auftrag where ID = @id", ds.GetNewParameter("@id", auftragId))
            Return If(parent Is Nothing OrElse IsDBNull(parent) OrElse CInt(parent) = auftragId, auftragId, GetAuftragGrandParentId(ds, CInt(parent)))
        End Function

        ''' <summary>
        ''' Whether the order exists and the user may read orders ("Auftragsverwaltung").
        ''' </summary>
        Public Shared Function IsAllowedAuftrag(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, auftragId As Integer) As Boolean
            Return ds.GetValue("select ID from ATV_Auftrag where ID = @id", ds.GetNewParameter("@id", auftragId)) IsNot Nothing AndAlso
                security.GetInheritedSecPolicy("Auftragsverwaltung").AllowRead
        End Function

        ''' <summary>
        ''' The order (ATV_Auftrag) with that ID, Nothing when there is none.
        ''' </summary>
        Public Shared Function GetAuftragFromID(ds As TORTERIODataSource, id As Integer) As DataRowView
            Dim view = ds.RunQuery("select * from ATV_Auftrag where ID = @id", ds.GetNewParameter("@id", id)).DefaultView
            Return If(view.Count > 0, view(0), Nothing)
        End Function

        ''' <summary>
        ''' Writes the order's row back, as changed by the user.
        ''' </summary>
        Public Shared Sub SaveAuftrag(ds As TORTERIODataSource, row As DataRow, userId As Integer)
            Dim im As New InsertUpateManager(ds, "ATV_Auftrag")
            For Each col As DataColumn In row.Table.Columns
                If Not {"ID", "CHUID", "CHDAT"}.Contains(col.ColumnName.ToUpperInvariant()) Then im.AddDataParameter(col.ColumnName, row(col))
            Next
            im.AddDataParameter("chuid", userId)
            im.AddDataParameter("chdat", Date.Now)
            im.AddWhereParameter("ID", row("ID"))
            im.PerformUpdate()
        End Sub

        ''' <summary>
        ''' A status number an order of the area gets when it is closed: the area's column closedStateName (StatusNum:
        ''' closed, StatusMitMangel: closed with a defect) of ATV_Bereich; -1 when the area sets none.
        ''' </summary>
        Public Shared Function GetBereichClosedState(ds As TORTERIODataSource, bereich As Integer, closedStateName As String) As Integer
            Dim status = ds.GetValue($"select [{closedStateName.Replace("]", "]]")}] from ATV_Bereich where ID = @id", ds.GetNewParameter("@id", bereich))
            Return If(status Is Nothing OrElse IsDBNull(status), -1, CInt(status))
        End Function

        Public Shared Sub UpdateAuftragStatus(ds As TORTERIODataSource, id As Integer, statusNum As Integer, userId As Integer)
            ds.ExcecuteNonQuery("update ATV_Auftrag set StatusNum = @status, chuid = @uid, chdat = @now where ID = @id",
                                ds.GetNewParameter("@status", statusNum), ds.GetNewParameter("@uid", userId), ds.GetNewParameter("@now", Date.Now), ds.GetNewParameter("@id", id))
        End Sub

        ''' <summary>
        ''' The order areas (ATV_Bereich: ID, NAME) the user may read: each area is guarded by the policy of its
        ''' ProvidedName.
        ''' </summary>
        Public Shared Function GetBereiche(ds As TORTERIODataSource, security As Secure.Interface.ISecurityProvider) As DataTable
            Dim dt = ds.RunQuery("select ID, NAME, ProvidedName from ATV_Bereich order by NAME")
            For Each row In dt.Select()
                If Not security.GetInheritedSecPolicy(row("ProvidedName").ToString()).AllowRead Then row.Delete()
            Next
            dt.AcceptChanges()
            Return dt
        End Function
    End Class
End Namespace
