Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Public Class FMBuecher
        ''' <summary>
        ''' Whether the user may read the book of an inventory number: the "Büchermanagement" read right.
        ''' </summary>
        Public Shared Function CanAccessBuchByInv(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, invNr As String) As Boolean
            Return security.GetInheritedSecPolicy("Büchermanagement").AllowRead
        End Function
    End Class
End Namespace
