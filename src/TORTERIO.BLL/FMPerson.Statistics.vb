Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMPerson

        ''' <summary>The name of the user with this ID; Nothing when there is none.</summary>
        Public Shared Function GetUserNameFromID(ds As TORTERIODataSource, id As Integer) As String
            Return ds.GetValue("select Name from ixUser where Id = @id", ds.GetNewParameter("@id", id))
        End Function
    End Class
End Namespace
