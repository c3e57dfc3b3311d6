Imports TORTERIO.BLL.Documents
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMDocuments
        ''' <summary>
        ''' The documents of a key and those assigned to it. No document store is kept here: the list is empty.
        ''' </summary>
        Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As DocumentHelper.DocumentKeyType, key As String,
                                               categoryId As Integer, wordId As Integer, lzDate As Date?, docIdsSqlIn As String, queryInherited As Boolean,
                                               withData As Boolean, schlagwort As String, dateFrom As Date?, dateTo As Date?,
                                               assignType As DocumentAssignType?, assignKey As String, onlyAssigned As Boolean) As DataTable
            Return New DataTable
        End Function
    End Class
End Namespace

Namespace Global.TORTERIO.BLL.Documents
    Public Class DocumentHelper
        ''' <summary>
        ''' What the key of a document is.
        ''' </summary>
        Public Enum DocumentKeyType
            Hid_Key = 1
        End Enum
    End Class

    ''' <summary>
    ''' What a document is assigned to besides its key.
    ''' </summary>
    Public Enum DocumentAssignType
        Hid = 3
    End Enum
End Namespace
