Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMAuftragsverwaltung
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
