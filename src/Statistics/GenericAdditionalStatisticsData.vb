Namespace Statistics
''' <summary>
''' Default implementation of the additional statistics information data structure
''' </summary>
Partial Public Class GenericAdditionalStatisticsData
    Implements IAdditionalStatisticsData

End Class
End Namespace
