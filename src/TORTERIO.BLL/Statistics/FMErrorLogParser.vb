Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL.Statistics

    ''' <summary>
    ''' The errors that the program logs into T_FM_LOG_ERROR.
    ''' </summary>
    Public Class FMErrorLogParser

        ''' <summary>Each member names the property of LoggedError that groups.</summary>
        Public Enum ErrorGrouping
            BenutzerId
        End Enum

        Public Class LoggedError
            Public Property TimeStamp As Date
            Public Property BenutzerId As Integer
            Public Property Message As String
        End Class

        Public Class ErrorGroup
            Public Property Key As Object
            Public Property Count As Integer
        End Class

        Private ReadOnly m_Ds As TORTERIODataSource

        Public Sub New(ds As TORTERIODataSource)
            m_Ds = ds
        End Sub

        ''' <summary>The errors logged from fromDate to toDate.</summary>
        Public Function GetStatistics(fromDate As Date, toDate As Date) As List(Of LoggedError)
            Dim dt = m_Ds.RunQuery("select LOG_DATE, BENUTZER_ID, MSG from T_FM_LOG_ERROR where LOG_DATE between @from and @to",
                                   m_Ds.GetNewParameter("@from", fromDate), m_Ds.GetNewParameter("@to", toDate))
            Return dt.AsEnumerable().Select(Function(row) New LoggedError With {.TimeStamp = row("LOG_DATE"), .BenutzerId = row("BENUTZER_ID"), .Message = row("MSG").ToString()}).ToList()
        End Function

        ''' <summary>The count groups with the most errors from fromDate to toDate, most first.</summary>
        Public Function GetGroupedErrors(fromDate As Date, toDate As Date, grouping As ErrorGrouping, count As Integer) As List(Of ErrorGroup)
            Return GetStatistics(fromDate, toDate).GroupBy(Function(e) CallByName(e, grouping.ToString(), CallType.Get)).
                Select(Function(g) New ErrorGroup With {.Key = g.Key, .Count = g.Count()}).
                OrderByDescending(Function(g) g.Count).Take(count).ToList()
        End Function
    End Class
End Namespace
