Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Turns construction project ids into display text.
    ''' </summary>
    Public Class FMProjektLayer
        ''' <summary>The names of the construction projects (T_FM_BAUPROJEKT), joined with ", " in name order.</summary>
        Public Shared Function BauProjectIdsToNames(ds As TORTERIODataSource, ids As List(Of Integer)) As String
            ' The ids travel as one ';'-separated parameter, e.g. {3, 7} as "3;7", and are split
            ' by dbo.spSplitString. Unknown ids add no name, and an empty list gives an empty
            ' string.
            Return String.Join(", ", ds.RunQuery("select NAME from T_FM_BAUPROJEKT where ID in (select * from dbo.spSplitString(@ids, ';')) order by NAME",
                                                 ds.GetNewParameter("@ids", String.Join(";", ids))).Rows.Cast(Of DataRow).Select(Function(r) r("NAME").ToString()))
        End Function
    End Class
End Namespace
