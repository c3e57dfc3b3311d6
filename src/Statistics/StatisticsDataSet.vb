' Carries one statistics result: an integer metric with its scope, timestamp, query duration and
' typed extra data.
Imports TORTERIO.BLL.Statistics.Helpers

Namespace Statistics

    ''' <summary>
    ''' TStats must implement IAdditionalStatisticsData and sets the type of AdditionalData.
    ''' </summary>
    Public Class StatisticsDataSet(Of TStats As IAdditionalStatisticsData)

        Public Property AdditionalData As TStats

        Public Property Metric As Integer

        Public Property QueryDuration As TimeSpan

        Public Property Scope As StatisticsScope

        Public Property TimeStamp As Date

    End Class

End Namespace
