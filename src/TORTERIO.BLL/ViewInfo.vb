Imports TORTERIO.TORTERIOGeometrics

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' How a drawing is shown as a web plan: the plan is viewWidth x viewHeight pixels, one pixel is pixelWidth drawing
    ''' units wide, and the plan's centre shows the drawing point (centerX, centerY). Stored and sent as JSON.
    ''' </summary>
    Public Class ViewInfo
        Public Property pixelWidth As Double
        Public Property viewWidth As Double
        Public Property viewHeight As Double
        Public Property centerX As Double
        Public Property centerY As Double

        ''' <summary>
        ''' The plan point of a drawing point.
        ''' </summary>
        Public Function GetPlanPoint(p As TORTERIOPoint) As TORTERIOPoint
            Return New TORTERIOPoint((p.X - centerX) / pixelWidth + viewWidth / 2, (p.Y - centerY) / pixelWidth + viewHeight / 2)
        End Function

        ''' <summary>
        ''' The drawing point of a plan point (the inverse of GetPlanPoint).
        ''' </summary>
        Public Function GetReversePlanPoint(p As TORTERIOPoint) As TORTERIOPoint
            Return New TORTERIOPoint((p.X - viewWidth / 2) * pixelWidth + centerX, (p.Y - viewHeight / 2) * pixelWidth + centerY)
        End Function
    End Class
End Namespace
