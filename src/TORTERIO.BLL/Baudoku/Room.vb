Imports TORTERIO.TORTERIOGeometrics

Namespace Global.TORTERIO.BLL.Baudoku
    ''' <summary>
    ''' A room of a plan: its RKV id and its outline in drawing coordinates.
    ''' </summary>
    Public Class Room
        Public ReadOnly Property RkvId As String
        Public ReadOnly Property Outline As TORTERIOPoint()

        Public Sub New(rkvId As String, outline As TORTERIOPoint())
            Me.RkvId = rkvId
            Me.Outline = outline
        End Sub
    End Class
End Namespace
