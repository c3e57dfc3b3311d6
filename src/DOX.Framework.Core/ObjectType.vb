Namespace Global.DOX.Framework.Core
    ''' <summary>
    ''' A type of DOX elements (TORTERIO_DOX.TYPES); the fields of its elements are kept in TORTERIO_DOX.[TableName].
    ''' </summary>
    Public Class ObjectType
        Public ReadOnly Property TypeUid As Guid
        Public ReadOnly Property Name As String
        Public ReadOnly Property TableName As String

        Public Sub New(row As DataRow)
            TypeUid = CType(row("TYPE_UID"), Guid)
            Name = row("NAME").ToString()
            TableName = row("TABLENAME").ToString()
        End Sub
    End Class
End Namespace
