Imports TORTERIO.BLL.Documents
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMDocuments
        ''' <summary>
        ''' All documents of the key.
        ''' </summary>
        Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As DocumentHelper.DocumentKeyType, key As String) As DataTable
            Return SelectDocuments(ds, keyType, key, -1, -1, Nothing, String.Empty, False, False, String.Empty, Nothing, Nothing, Nothing, Nothing, False)
        End Function
    End Class
End Namespace
