Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMWebPlan
        ''' <summary>
        ''' The documents of the RKV ids (in the categories, all when Nothing), newest first: ID, RKVID, Name, Ext, CRDAT.
        ''' </summary>
        Public Shared Function GetDokumente(ds As TORTERIODataSource, rkvIds As List(Of String), categoryIds As List(Of Integer)) As DataTable
            Return ds.RunQuery("select ix.ID, ix.RKVID, ix.Name, ix.Ext, ix.CRDAT from ixDoc ix inner join T_DOC_EXT ext on ext.DocID = ix.ID
where ix.RKVID in (select * from dbo.spSplitString(@keys, ';')) and (@cats is null or ext.CategoryId in (select * from dbo.spSplitString(@cats, ';')))
order by ix.CRDAT desc", ds.GetNewParameter("@keys", String.Join(";", rkvIds)), ds.GetNewParameter("@cats", If(categoryIds Is Nothing, Nothing, String.Join(";", categoryIds))))
        End Function
    End Class
End Namespace
