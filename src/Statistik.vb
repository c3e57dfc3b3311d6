' Serves stored statistics to web callers. Most methods read rows from t_fm_log for the
' Prozessmanagement application and the Statistik subapplication, filtered by one context value.
' Each row's msg XML is turned into a typed record through ParseStatsXML, and the records are
' returned sorted by TimeStamp. The database performance methods also filter by a date range
' passed as dd.mm.yyyy strings, and one of them folds the records into per-weekday minimum,
' maximum and average figures. The remaining methods ask DWFLogParser and FMErrorLogParser for the
' last 30 days, counted back from the current local time, and return the slowest PCs or reports,
' the users grouped by error count, or Startplan load times.
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Statistics
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json

Public Class Statistik
    ''' <summary>
    ''' Reads the same Auftrag rows as GetAuftragStatistik but deserializes them as
    ''' StatisticsDataSet, and carries no WebFunction attribute, unlike the methods below.
    ''' </summary>
    Public Shared Function GetTestAuftragStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As StatisticsDataSet()

        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'Auftrag'"
        Dim dt As DataTable = ds.RunQuery(query)
        ' A missing table yields Nothing rather than an empty array, so callers must handle
        ' Nothing; a table with zero rows yields an empty array.
        If dt Is Nothing Then
            Return Nothing
        End If
        ' The query is deferred and only runs at ToArray; if one row's msg is not well-formed XML,
        ' XDocument.Parse throws there and the whole call fails.
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of StatisticsDataSet)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetAuftragStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As AuftragStatisticsProvider.AuftragStatistics()

        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'Auftrag'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        ' Auftrag rows are mapped onto AuftragStatistics, so only XML elements whose names match
        ' that type's members are filled.
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of AuftragStatisticsProvider.AuftragStatistics)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetDatabaseStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As DatabaseStatisticsProvider.DatabaseStatistics()

        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'Database'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        ' Database rows are deserialized as DatabaseStatistics and sorted by TimeStamp, oldest
        ' first.
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of DatabaseStatisticsProvider.DatabaseStatistics)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetAuftragPositionStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As AuftragStatisticsProvider.AuftragStatistics()

        ' AuftragPosition rows reuse the AuftragStatistics type, so their XML must share its
        ' element names.
        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'AuftragPosition'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of AuftragStatisticsProvider.AuftragStatistics)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetDataBasePerformanceStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics()

        ' DataBasePerformance rows are returned here without a date filter, unlike the two
        ' date-range methods further down.
        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'DataBasePerformance'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetDatabaseSizeStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As DatabaseStatisticsProvider.DatabaseStatistics()

        ' Uses the same context and target type as GetDatabaseStatistik, so both return the same
        ' records.
        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'Database'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of DatabaseStatisticsProvider.DatabaseStatistics)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetDocumentStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As StatisticsDataSet()

        ' Dokument rows are read into the general StatisticsDataSet type.
        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'Dokument'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of StatisticsDataSet)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function


    <WebFunction("statistik")>
    Public Shared Function GetDoxStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As DoxStatisticsProvider.DoxStatistics()

        ' Dox rows are parsed into DoxStatistics records.
        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'Dox'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of DoxStatisticsProvider.DoxStatistics)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetUserStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As UserStatisticsProvider.UserStatistics()

        ' User rows are parsed into UserStatistics records.
        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'User'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of UserStatisticsProvider.UserStatistics)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetObjektStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As UserStatisticsProvider.UserStatistics()

        ' Objekt rows are deserialized with the UserStatistics type, so the Objekt XML has to
        ' match that type's members.
        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'Objekt'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of UserStatisticsProvider.UserStatistics)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetLiegenschaftStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As LiegenschaftStatisticsProvider.LiegenschaftCountStatistics()

        ' Liegenschaft rows are parsed into LiegenschaftCountStatistics records.
        Dim query As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'Liegenschaft'"
        Dim dt As DataTable = ds.RunQuery(query)
        If dt Is Nothing Then
            Return Nothing
        End If
        Dim stats = From stat In dt Select parsedStat = ParseStatsXML(Of LiegenschaftStatisticsProvider.LiegenschaftCountStatistics)(stat) Order By parsedStat.TimeStamp
        Return stats.ToArray
    End Function

    ''' <summary>
    ''' Converts XML to JSON with omitRootObject set to True, so the root element is dropped and its
    ''' children become top-level JSON properties matched against T. For example, a root containing
    ''' a TimeStamp element becomes {"TimeStamp":"..."}. XML text arrives as JSON strings that
    ''' Json.NET converts on deserialization, and repeated sibling elements become a JSON array.
    ''' </summary>
    Private Shared Function ParseStatsXML(Of T)(datarow As DataRow) As T
        ' The XML text comes from the msg column of the row.
        Dim xml = XDocument.Parse(datarow("msg").ToString)
        Dim json = JsonConvert.SerializeXNode(xml, Formatting.None, True)
        Return JsonConvert.DeserializeObject(Of T)(json)
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetbadPcStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As IEnumerable(Of Object)
        Dim parser As New DWFLogParser(ds)
        ' The window runs from 30 days before now up to now; the log is grouped by PC, and the
        ' argument 5 is passed on to GetSlowestEntries.
        Return DWFLogParser.GetSlowestEntries(parser.GetStatistics(Now - New TimeSpan(30, 0, 0, 0), Now), DWFLogParser.LoadTimeGrouping.PC, 5)
    End Function
    <WebFunction("statistik")>
    Public Shared Function GetDatabasePerformanceAllStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, datefrom As String, dateTo As String) As Object
        ' Style 104 reads the strings as dd.mm.yyyy. Comparing only the date part of the date
        ' column makes BETWEEN include both the whole first day and the whole last day.
        Dim query As String =
            "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'DataBasePerformance' and convert(DATE,date) between convert(date,@datefrom,104) and convert(date,@dateto,104)"

        ' The parameters are bound by name, so the caller's strings never become part of the SQL
        ' text.
        Dim dbStats = From stat In ds.RunQuery(query, ds.GetNewParameter("@datefrom", datefrom), ds.GetNewParameter("@dateto", dateTo)).AsEnumerable
                      Select parsedStat = ParseStatsXML(Of DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics)(stat) Order By parsedStat.TimeStamp
        ' Grouping by DayOfWeek merges every occurrence of the same weekday in the range into one
        ' group, so two Mondays in different weeks fall together.
        Dim tageDBStats = dbStats.GroupBy(Function(stat) stat.TimeStamp.DayOfWeek, Function(stat) stat)
        Dim stundenDBStats = dbStats.GroupBy(Function(stat) stat.TimeStamp.Hour)
        ' Each selector pulls one Double per record; TimeSpan metrics become seconds so that Min,
        ' Max and Average work on plain numbers.
        Dim selectors As New Dictionary(Of String, Func(Of DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics, Double))

        selectors.Add("ElapsedTimeFileUpload", Function(g As DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics) g.ElapsedTimeFileUpload.TotalSeconds)
        selectors.Add("BytesPerSecTransferRaw", Function(g As DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics) g.BytesPerSecTransferRaw)
        selectors.Add("TimeIORawselector", Function(g As DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics) g.ElapsedTimeIORaw.TotalSeconds)
        selectors.Add("ElapsedTimeSingleRowQuery", Function(g As DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics) g.ElapsedTimeSingleRowQuery.TotalSeconds)
        ' Produces one entry per metric name, each holding one item per weekday that has records.
        ' For example, two Monday records with ElapsedTimeSingleRowQuery of 1 and 3 seconds give
        ' Day Monday, Min 1, Max 3, Avg 2. Weekdays without records are absent. Because
        ' tageDBStats is lazy, each of the four metrics enumerates it again, which reruns the SQL
        ' query and the parsing.
        Return selectors.Select(Function(pair) New With {.Name = pair.Key, .Stats = tageDBStats.Select(Function(grouping) New With {.Day = grouping.Key, .Min = grouping.Min(pair.Value), .Max = grouping.Max(pair.Value), .Avg = grouping.Average(pair.Value)}).ToList}).ToList
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetDatabasePerformanceWeekandHoursStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, datefrom As String, dateTo As String) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        ' The first query covers the whole datefrom to dateTo range.
        Dim query As String =
            "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'DataBasePerformance' and convert(DATE,date) between convert(date,@datefrom,104) and convert(date,@dateto,104)"

        Dim dbStats = From stat In ds.RunQuery(query, ds.GetNewParameter("@datefrom", datefrom), ds.GetNewParameter("@dateto", dateTo)).AsEnumerable
                      Select parsedStat = ParseStatsXML(Of DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics)(stat) Order By parsedStat.TimeStamp
        ' The second query keeps only the single day given by dateTo, for the hourly view.
        Dim stundenQuery As String =
            "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = 'DataBasePerformance' and convert(DATE,date) = convert(date,@dateto,104)"

        Dim stundenDBStats = From stat In ds.RunQuery(stundenQuery, ds.GetNewParameter("@dateto", dateTo)).AsEnumerable
                             Select parsedStat = ParseStatsXML(Of DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics)(stat) Order By parsedStat.TimeStamp
        ' Both values are stored as unexecuted queries, so the SQL runs only when the caller
        ' enumerates or serializes them, and ds has to remain usable until then.
        result.Add("Tage", dbStats)
        result.Add("Stunden", stundenDBStats)

        Return result
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetbadUsersStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As IEnumerable(Of Object)
        Dim parser As New FMErrorLogParser(ds)
        Dim errors = parser.GetStatistics(Now - New TimeSpan(30, 0, 0, 0), Now)
        'wie hoch ist die wahrscheinlichkeit dass das uh die größte Fehlerquelle ist.
        Dim GroupedUserErrors = parser.GetGroupedErrors(Now - New TimeSpan(30, 0, 0, 0), Now, FMErrorLogParser.ErrorGrouping.BenutzerId, 5)
        ' Ascending order puts the group with the smallest Count first.
        Dim topuser = From userError In GroupedUserErrors Order By userError.Count Ascending
        For Each errorObject In topuser
            ' Replaces each group's key, a user id, with the name that FMPerson.GetUserNameFromID
            ' returns.
            errorObject.Key = FMPerson.GetUserNameFromID(ds, errorObject.Key)
        Next
        Return topuser
    End Function
    <WebFunction("statistik")>
    Public Shared Function GetbadDwfsStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As IEnumerable(Of Object)
        Dim parser As New DWFLogParser(ds)
        Dim logStats = parser.GetStatistics(Now - New TimeSpan(30, 0, 0, 0), Now)
        ' Groups the last 30 days of load times by report name and passes 5 to GetSlowestEntries.
        Dim topReports = DWFLogParser.GetSlowestEntries(logStats, DWFLogParser.LoadTimeGrouping.Reportname, 5)
        ' The selected reports are re-sorted by AverageTime with the fastest first, so the slowest
        ' one comes last.
        Return From report In topReports Order By report.AverageTime Ascending
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetStartplanStatistik(ds As TORTERIODataSource) As List(Of DWFLogParser.DWFLogStatistics.LoadTimesStatistics)

        Dim parser As New DWFLogParser(ds)
        Dim stats = parser.GetStatistics(Now - New TimeSpan(30, 0, 0, 0), Now)
        ' Lowercasing before EndsWith makes the suffix match case-insensitive, so any file name
        ' ending in startplan.dwf is kept, whatever comes before that suffix.
        Return (From loadTime In stats.LoadTimes Where loadTime.DWF.ToLower().EndsWith("startplan.dwf") Order By loadTime.TimeStamp).ToList()
    End Function

    <WebFunction("statistik")>
    Public Shared Function GetLastBadUsersStatistik(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As IEnumerable(Of Object)
        Dim parser As New FMErrorLogParser(ds)
        Dim errors = parser.GetStatistics(Now - New TimeSpan(30, 0, 0, 0), Now)
        'wie hoch ist die wahrscheinlichkeit dass das uh die größte Fehlerquelle ist.
        Dim GroupedUserErrors = parser.GetGroupedErrors(Now - New TimeSpan(30, 0, 0, 0), Now, FMErrorLogParser.ErrorGrouping.BenutzerId, 5)
        Dim topuser = From userError In GroupedUserErrors Order By userError.Count Ascending
        For Each errorObject In topuser
            errorObject.Key = FMPerson.GetUserNameFromID(ds, errorObject.Key)
        Next
        Return topuser
    End Function
End Class
