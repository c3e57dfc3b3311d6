Namespace Global.TORTERIO.BLL.Statistics.Helpers

    ''' <summary>
    ''' What a statistics data set covers.
    ''' </summary>
    Public Enum StatisticsScope
        All
        Project
    End Enum
End Namespace
