Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMCommon
        ''' <summary>
        ''' The texts an installation sets for a module (T_FM_MODUL_TEXT), by text name, e.g. "HeaderUeberschrift".
        ''' </summary>
        Public Shared Function GetIndividuelleModulText(ds As TORTERIODataSource, modul As String) As Dictionary(Of String, String)
            Return ds.RunQuery("select Name, Text from T_FM_MODUL_TEXT where Modul = @modul", ds.GetNewParameter("@modul", modul)).Rows.Cast(Of DataRow).
                ToDictionary(Function(r) r("Name").ToString(), Function(r) r("Text").ToString())
        End Function
    End Class
End Namespace
