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
        ''' The contracts for a choice list, filtered (flags, HID, dates, ids): a first row with the empty choice's text
        ''' and no AutoID, then the contracts. No contracts are kept here: the list holds the empty choice alone.
        ''' </summary>
        Public Shared Function GetVertraege(ds As TORTERIODataSource, emptyChoiceText As String, ParamArray filters As Object()) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("AutoID", GetType(Integer))
            dt.Columns.Add("Bezeichnung", GetType(String))
            dt.Columns.Add("rkvid", GetType(String))
            dt.Columns.Add("reportid", GetType(Integer))
            dt.Rows.Add(DBNull.Value, emptyChoiceText, DBNull.Value, DBNull.Value)
            Return dt
        End Function

        ''' <summary>
        ''' The documents of a process document (module, RKV id, key type, report). No document store is kept here: the
        ''' list is empty.
        ''' </summary>
        Public Shared Function GetDokumente(ds As TORTERIODataSource, moduleId As Integer, rkvId As String, keyType As Integer, reportId As Object) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("DocId", GetType(Integer))
            Return dt
        End Function
    End Class
End Namespace
