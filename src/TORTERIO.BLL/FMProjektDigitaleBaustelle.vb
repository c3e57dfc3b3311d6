Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Public Class FMProjektDigitaleBaustelle
        ''' <summary>The document key of the construction project's digital site (one row, none when it has none).</summary>
        Public Shared Function GetProjektDocId(ds As TORTERIODataSource, bauprojektId As Integer) As DataTable
            Return ds.RunQuery("select DOC_ID from T_FM_DIGITALE_BAUSTELLE where BAUPROJEKT_ID = @id", ds.GetNewParameter("@id", bauprojektId))
        End Function
    End Class
End Namespace
