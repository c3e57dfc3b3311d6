Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Process documents: the orders of the process manager (T_PM_DOC_AUFTRAG) whose documents are keyed "PMDoc-{id}".
    ''' </summary>
    Partial Public Class FMProzessDokumente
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
    End Class
End Namespace
