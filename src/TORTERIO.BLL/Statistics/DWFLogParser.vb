Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL.Statistics

    ''' <summary>
    ''' The plan (DWF) load times that the plan viewer logs into T_FM_LOG_DWF.
    ''' </summary>
    Public Class DWFLogParser

        ''' <summary>
        ''' Picks the key GetSlowestEntries groups by: PC groups by PC_NAME, and any other value
        ''' groups by REPORT_NAME.
        ''' </summary>
        Public Enum LoadTimeGrouping
            PC
            Reportname
        End Enum

        Public Class DWFLogStatistics
            Public Property LoadTimes As New List(Of LoadTimesStatistics)

            Public Class LoadTimesStatistics
                Public Property TimeStamp As Date
                Public Property PC As String
                Public Property Reportname As String
                Public Property DWF As String
                ''' <summary>Seconds.</summary>
                Public Property LoadTime As Double
            End Class
        End Class

        ''' <summary>The load times of one PC or report.</summary>
        Public Class LoadTimeGroup
            Public Property Key As String
            Public Property AverageTime As Double
        End Class

        ''' <summary>
        ''' Every query of GetStatistics runs on this data source.
        ''' </summary>
        Private ReadOnly m_Ds As TORTERIODataSource

        Public Sub New(ds As TORTERIODataSource)
            m_Ds = ds
        End Sub

        ''' <summary>The load times logged from fromDate to toDate.</summary>
        Public Function GetStatistics(fromDate As Date, toDate As Date) As DWFLogStatistics
            Dim stats As New DWFLogStatistics
            ' "between" includes both ends, so rows logged exactly at fromDate or toDate are
            ' counted. The dates go in as parameters, not as SQL text.
            Dim dt = m_Ds.RunQuery("select LOG_DATE, PC_NAME, REPORT_NAME, DWF, LOAD_TIME from T_FM_LOG_DWF where LOG_DATE between @from and @to",
                                   m_Ds.GetNewParameter("@from", fromDate), m_Ds.GetNewParameter("@to", toDate))
            For Each row As DataRow In dt.Rows
                ' The text columns go through ToString, so a DBNull becomes an empty string.
                ' LOG_DATE and LOAD_TIME are converted implicitly, so a DBNull there cannot
                ' convert to Date or Double.
                stats.LoadTimes.Add(New DWFLogStatistics.LoadTimesStatistics With {.TimeStamp = row("LOG_DATE"), .PC = row("PC_NAME").ToString(),
                                    .Reportname = row("REPORT_NAME").ToString(), .DWF = row("DWF").ToString(), .LoadTime = row("LOAD_TIME")})
            Next
            Return stats
        End Function

        ''' <summary>The count PCs or reports with the highest average load time, slowest first.</summary>
        Public Shared Function GetSlowestEntries(stats As DWFLogStatistics, grouping As LoadTimeGrouping, count As Integer) As List(Of LoadTimeGroup)
            ' Example: PC "A" logged 2 s and 4 s (average 3) and PC "B" logged 5 s, so count 1
            ' returns only B with 5. A count above the number of groups returns all of them, and a
            ' count of 0 or less returns an empty list. Rows with an empty name form one group
            ' with the key "".
            Return stats.LoadTimes.GroupBy(Function(l) If(grouping = LoadTimeGrouping.PC, l.PC, l.Reportname)).
                Select(Function(g) New LoadTimeGroup With {.Key = g.Key, .AverageTime = g.Average(Function(l) l.LoadTime)}).
                OrderByDescending(Function(g) g.AverageTime).Take(count).ToList()
        End Function
    End Class
End Namespace
