Imports TORTERIO.XMLStructure

Namespace Global.DOX.Framework.Core
    Public Class DataSettings
        Public Class SpecialFunctions
            ''' <summary>
            ''' The symbol representation the user chose for the app space (TORTERIO_DOX.USER_SYMB_REPRESENTATION),
            ''' Guid.Empty when none.
            ''' </summary>
            Public Shared Function GetSymbRepresentation(ds As TORTERIODataSource, appSpaceId As Guid, userId As Integer) As Guid
                ' The choice is kept per app space and per user, so the same user may pick a
                ' different representation in each app space.
                Dim id = ds.GetValue("select REPRESENTATION_UID from TORTERIO_DOX.USER_SYMB_REPRESENTATION where APPSPACE_UID = @appSpace and USER_ID = @uid",
                                     ds.GetNewParameter("@appSpace", appSpaceId), ds.GetNewParameter("@uid", userId))
                ' No row yields Nothing and a NULL column yields DBNull; both become Guid.Empty,
                ' so the cast only ever sees a stored Guid.
                Return If(id Is Nothing OrElse IsDBNull(id), Guid.Empty, CType(id, Guid))
            End Function
        End Class
    End Class
End Namespace
