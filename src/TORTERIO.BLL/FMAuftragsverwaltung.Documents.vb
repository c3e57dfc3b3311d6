Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Orders (ATV_Auftrag): orders hang below a parent order through ParentID.
    ''' </summary>
    Partial Public Class FMAuftragsverwaltung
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
    End Class
End Namespace
