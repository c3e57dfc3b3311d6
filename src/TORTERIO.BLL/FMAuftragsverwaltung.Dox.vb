Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMAuftragsverwaltung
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
    End Class
End Namespace
