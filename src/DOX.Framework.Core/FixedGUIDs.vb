Namespace Global.DOX.Framework.Core
    ''' <summary>
    ''' Ids the DOX framework fixes.
    ''' </summary>
    Public Class FixedGUIDs
        ''' <summary>
        ''' The symbol representation plans show elements in when the user chose none for the app space.
        ''' </summary>
        Public Shared ReadOnly SymbolRepresentation As New Guid("00000000-0000-0000-0003-000000000001")
    End Class
End Namespace
