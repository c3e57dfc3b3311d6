' Defines a contract whose implementers each supply one integer value through GetMetric.
Namespace Statistics

    Public Interface IAdditionalStatisticsData
        Function GetMetric() As Integer
    End Interface
End Namespace
