Namespace Global.TORTERIO.BLL.Statistics

    ''' <summary>
    ''' A statistics data set whose additional data is the generic one (a single metric).
    ''' </summary>
    Public Class StatisticsDataSet
        Inherits Global.WebApi.Statistics.StatisticsDataSet(Of Global.WebApi.Statistics.GenericAdditionalStatisticsData)
    End Class
End Namespace
