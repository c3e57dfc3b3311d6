Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMWebLayer
        ''' <summary>
        ''' The German text of an i18n key (e.g. "WEB.common.Navigation$Home") from T_FM_WEB_TRANSLATION, Nothing when
        ''' the key has none.
        ''' </summary>
        Public Shared Function TranslateTextToGerman(ds As TORTERIODataSource, key As String) As String
            Return CStr(ds.GetValue("select Text from T_FM_WEB_TRANSLATION where TextKey = @key and Language = 'de'", ds.GetNewParameter("@key", key)))
        End Function

        ''' <summary>
        ''' The address the web client is served at (setting RKVView_WebURL).
        ''' </summary>
        Public Shared Function GetRKVViewWebURL(ds As TORTERIODataSource) As String
            Return GetWebConfigProperty(ds, "RKVView_WebURL", "")
        End Function
    End Class
End Namespace
