Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Process documents: the orders of the process manager (T_PM_DOC_AUFTRAG) whose documents are keyed "PMDoc-{id}".
    ''' </summary>
    Public Class FMProzessDokumente
        ''' <summary>
        ''' Whether the user may read (or write) the process order's documents: the "ProzessDokumente" right for the
        ''' order's RKV key. row: the order's row when the caller has it.
        ''' </summary>
        Public Shared Function IsAllowedPMDoc(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, auftragId As Integer, forWrite As Boolean, row As DataRow) As Boolean
            If row Is Nothing Then row = ds.GetFirstRow("select * from T_PM_DOC_AUFTRAG where ID = @id", ds.GetNewParameter("@id", auftragId))
            If row Is Nothing Then Return False
            Dim policy = security.GetInheritedSecPolicyProjectDependend("ProzessDokumente", row("RKV_KEY").ToString())
            Return If(forWrite, policy.AllowWrite, policy.AllowRead)
        End Function

        ''' <summary>
        ''' The contracts for a choice list: a first row with the empty choice's text and no AutoID, then the process
        ''' orders (rkvid: the key "PMDoc-{id}" of their documents, reportid: their report), of the HID in filters(6)
        ''' when one is given. The other filters (flags False, dates without their flag, ids 0) select nothing.
        ''' </summary>
        Public Shared Function GetVertraege(ds As TORTERIODataSource, emptyChoiceText As String, ParamArray filters As Object()) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("AutoID", GetType(Integer))
            dt.Columns.Add("Bezeichnung", GetType(String))
            dt.Columns.Add("rkvid", GetType(String))
            dt.Columns.Add("reportid", GetType(Integer))
            dt.Rows.Add(DBNull.Value, emptyChoiceText, DBNull.Value, DBNull.Value)
            For Each row As DataRow In ds.RunQuery("select ID, REPORT_ID from T_PM_DOC_AUFTRAG where @hid = '' or HID = @hid order by ID", ds.GetNewParameter("@hid", If(CStr(filters(6)), ""))).Rows
                dt.Rows.Add(row("ID"), DBNull.Value, "PMDoc-" & row("ID").ToString(), row("REPORT_ID"))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The documents of a process order's key in the category and word that belong to the report, with DocId.
        ''' </summary>
        Public Shared Function GetDokumente(ds As TORTERIODataSource, categoryId As Integer, rkvId As String, wordId As Integer, reportId As Object) As DataTable
            Return ds.RunQuery("select ext.*, ix.* from ixDoc ix inner join T_DOC_EXT ext on ext.DocID = ix.ID
where ix.RKVID = @key and ext.CategoryId = @cat and ext.WID = @wid and ext.ReportId = @report order by ix.ID",
                               ds.GetNewParameter("@key", rkvId), ds.GetNewParameter("@cat", categoryId), ds.GetNewParameter("@wid", wordId), ds.GetNewParameter("@report", reportId))
        End Function
    End Class
End Namespace
