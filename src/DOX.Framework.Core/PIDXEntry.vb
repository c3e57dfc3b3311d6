Namespace Global.DOX.Framework.Core
    ''' <summary>
    ''' One DOX element of TORTERIO_DOX.PIDX.
    ''' </summary>
    Public Class PIDXEntry
        Public ReadOnly Property Name As String

        Public Sub New(row As DataRow)
            Name = row("NAME").ToString()
        End Sub
    End Class
End Namespace
