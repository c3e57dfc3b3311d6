Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMAuftragsverwaltung
        ''' <summary>
        ''' The order, Nothing for an unknown id.
        ''' </summary>
        Public Shared Function GetAuftragFromID(ds As TORTERIODataSource, auftragId As Integer) As DataRowView
            Dim dt = ds.RunQuery("select * from ATV_Auftrag where ID = @id", ds.GetNewParameter("@id", auftragId))
            Return If(dt.Rows.Count > 0, dt.DefaultView(0), Nothing)
        End Function

        ''' <summary>
        ''' Writes the order's row back (every column but ID), changed by the user now.
        ''' </summary>
        Public Shared Sub SaveAuftrag(ds As TORTERIODataSource, row As DataRow, userId As Integer)
            Dim iu As New InsertUpateManager(ds, "ATV_Auftrag")
            For Each col As DataColumn In row.Table.Columns
                If Not {"ID", "CHUID", "CHDAT"}.Contains(col.ColumnName.ToUpperInvariant()) Then iu.AddDataParameter(col.ColumnName, row(col))
            Next
            iu.AddDataParameter("CHUID", userId)
            iu.AddDataParameter("CHDAT", Date.Now)
            iu.AddWhereParameter("ID", row("ID"))
            iu.PerformUpdate()
        End Sub
    End Class
End Namespace
