Namespace Statistics
    Partial Public Class GenericAdditionalStatisticsData

        Public Property Metric As Integer

        ''' <summary>
        ''' Hands the settable Metric back unchanged, so the interface sees exactly the value last
        ''' assigned.
        ''' </summary>
        Public Function GetMetric() As Integer Implements IAdditionalStatisticsData.GetMetric
            Return Metric
        End Function
    End Class
End Namespace
