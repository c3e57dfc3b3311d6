Namespace Global.TORTERIO.TORTERIOGeometrics
    ''' <summary>
    ''' A point of a drawing (CAD coordinates) or of a web plan.
    ''' </summary>
    Partial Public Class TORTERIOPoint
        Public Property X As Double
        Public Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Class
End Namespace
