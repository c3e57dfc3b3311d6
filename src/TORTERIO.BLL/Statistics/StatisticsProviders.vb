Namespace Global.TORTERIO.BLL.Statistics

    ''' <summary>The data sets that the statistics providers log into t_fm_log (context Auftrag, AuftragPosition).</summary>
    Public Class AuftragStatisticsProvider
        Public Class AuftragStatistics
            Inherits StatisticsDataSet
        End Class
    End Class

    ''' <summary>Context Database.</summary>
    Public Class DatabaseStatisticsProvider
        Public Class DatabaseStatistics
            Inherits StatisticsDataSet
        End Class
    End Class

    ''' <summary>Context DataBasePerformance: the measured times of the database and file server.</summary>
    Public Class DatabasePerformanceStatisticsProvider
        Public Class DatabasePerformanceStatistics
            Inherits StatisticsDataSet

            Public Property ElapsedTimeFileUpload As TimeSpan
            Public Property BytesPerSecTransferRaw As Double
            Public Property ElapsedTimeIORaw As TimeSpan
            Public Property ElapsedTimeSingleRowQuery As TimeSpan
        End Class
    End Class

    ''' <summary>Context Dox.</summary>
    Public Class DoxStatisticsProvider
        Public Class DoxStatistics
            Inherits StatisticsDataSet
        End Class
    End Class

    ''' <summary>Context User and Objekt.</summary>
    Public Class UserStatisticsProvider
        Public Class UserStatistics
            Inherits StatisticsDataSet
        End Class
    End Class

    ''' <summary>Context Liegenschaft.</summary>
    Public Class LiegenschaftStatisticsProvider
        Public Class LiegenschaftCountStatistics
            Inherits StatisticsDataSet
        End Class
    End Class
End Namespace
