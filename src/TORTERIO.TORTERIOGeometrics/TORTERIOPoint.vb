Namespace Global.TORTERIO.TORTERIOGeometrics
    Public Class TORTERIOPoint
        ''' <summary>
        ''' The height (of a placed element: above its storey).
        ''' </summary>
        Public Property Z As Double
        Public Property Rotation As Double

        ''' <summary>
        ''' Sets X and Y through the 2D constructor, then Z. Rotation defaults to 0.
        ''' </summary>
        Public Sub New(x As Double, y As Double, z As Double, Optional rotation As Double = 0)
            Me.New(x, y)
            Me.Z = z
            Me.Rotation = rotation
        End Sub

        Public Property X As Double
        Public Property Y As Double

        ''' <summary>
        ''' Z and Rotation keep their default of 0.
        ''' </summary>
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Class
End Namespace
