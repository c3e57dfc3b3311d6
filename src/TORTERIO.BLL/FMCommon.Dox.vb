Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMCommon
        ''' <summary>
        ''' Whether the database holds a table, view or other object of that name ("[schema].[name]" or "name").
        ''' </summary>
        Public Shared Function ExistsDbObject(ds As TORTERIODataSource, name As String) As Boolean
            Dim id = ds.GetValue("select OBJECT_ID(@name)", ds.GetNewParameter("@name", name))
            Return id IsNot Nothing AndAlso Not IsDBNull(id)
        End Function
    End Class
End Namespace
