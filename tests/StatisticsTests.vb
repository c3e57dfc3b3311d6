Imports Newtonsoft.Json.Linq

''' <summary>
''' statistik/: the statistics series logged as XML in t_fm_log, the plan load times and the errors per user.
''' </summary>
Public Class StatisticsTests
    Implements IClassFixture(Of TestSite)

    Private ReadOnly m_Site As TestSite
    Private ReadOnly m_Cookie As String

    ''' <summary>
    ''' The six users are added once per fixture, guarded by user 1; each test instance signs in as
    ''' u1 and sends that cookie with every statistics request.
    ''' </summary>
    Public Sub New(site As TestSite)
        m_Site = site
        If site.Sql("select Id from ixUser where Id = 1").Rows.Count = 0 Then
            For id = 1 To 6
                site.AddUser(id, "u" & id)
            Next
        End If
        m_Cookie = site.SignIn("u1")
    End Sub

    ''' <summary>
    ''' Writes one row as the statistics log does: DATE holds timeStamp, and MSG is a Stat element
    ''' whose TimeStamp uses the sortable "s" format, followed by the caller's xml.
    ''' </summary>
    Private Sub Log(context As String, timeStamp As Date, xml As String)
        m_Site.Sql("insert into t_fm_log (DATE, APP_NAME, SUBAPP_NAME, CONTEXT, MSG) values (@p0, 'Prozessmanagement', 'Statistik', @p1, @p2)",
                   timeStamp, context, $"<Stat><TimeStamp>{timeStamp:s}</TimeStamp>{xml}</Stat>")
    End Sub

    ''' <summary>
    ''' For uploadSeconds = 2 the row holds ElapsedTimeFileUpload 00:00:02 and
    ''' BytesPerSecTransferRaw 2000; the IO and single-row times stay fixed at 1 s and 0.5 s.
    ''' </summary>
    Private Sub LogPerformance(timeStamp As Date, uploadSeconds As Integer)
        Log("DataBasePerformance", timeStamp, $"<ElapsedTimeFileUpload>00:00:{uploadSeconds:00}</ElapsedTimeFileUpload><BytesPerSecTransferRaw>{uploadSeconds * 1000}</BytesPerSecTransferRaw>" &
            "<ElapsedTimeIORaw>00:00:01</ElapsedTimeIORaw><ElapsedTimeSingleRowQuery>00:00:00.5</ElapsedTimeSingleRowQuery>")
    End Sub

    Private Function GetJson(url As String) As JToken
        Return JToken.Parse(m_Site.GetText("api/statistik/" & url, m_Cookie))
    End Function

    <Fact>
    Public Sub StoredSeries_GiveTheRowsOfTheirContext_OldestFirst()
        ' All tests of this class share one database, so each clears the log before writing its
        ' own rows.
        m_Site.Sql("delete from t_fm_log")
        ' Each entry pairs an endpoint with the CONTEXT it reads; GetDatabaseStatistik and
        ' GetDatabaseSizeStatistik both read Database, so Distinct leaves nine contexts.
        Dim series = {"GetAuftragStatistik Auftrag", "GetAuftragPositionStatistik AuftragPosition", "GetDatabaseStatistik Database",
                      "GetDatabaseSizeStatistik Database", "GetDataBasePerformanceStatistik DataBasePerformance", "GetDocumentStatistik Dokument",
                      "GetDoxStatistik Dox", "GetUserStatistik User", "GetObjektStatistik Objekt", "GetLiegenschaftStatistik Liegenschaft"}
        Dim contexts = series.Select(Function(s) s.Split(" "c)(1)).Distinct().ToList()
        For i = 0 To contexts.Count - 1
            ' Context i gets i*10+2 on 6 March and i*10+1 on 5 March, written newest first, so
            ' Dokument (index 4) holds 42 and 41; the expected 41, 42 shows that the endpoint
            ' sorts oldest first and leaves the other contexts out.
            Log(contexts(i), #3/6/2024 10:00:00 AM#, $"<Metric>{i * 10 + 2}</Metric>")
            Log(contexts(i), #3/5/2024 10:00:00 AM#, $"<Metric>{i * 10 + 1}</Metric>")
        Next
        For Each s In series
            Dim data = GetJson(s.Split(" "c)(0))
            Dim i = contexts.IndexOf(s.Split(" "c)(1))
            Assert.Equal({i * 10 + 1, i * 10 + 2}, data.Select(Function(d) CInt(d("Metric"))))
            Assert.Equal({#3/5/2024 10:00:00 AM#, #3/6/2024 10:00:00 AM#}, data.Select(Function(d) CDate(d("TimeStamp"))))
        Next
    End Sub

    <Fact>
    Public Sub StoredXml_IsReadIntoTheTypedProperties_AndARowThatIsNoXmlFailsTheRequest()
        m_Site.Sql("delete from t_fm_log")
        LogPerformance(#3/5/2024 10:00:00 AM#, 2)
        Log("Dokument", #3/5/2024 10:00:00 AM#, "<Scope>Project</Scope><QueryDuration>00:00:00.25</QueryDuration><AdditionalData><Metric>7</Metric></AdditionalData>")
        Dim performance = GetJson("GetDataBasePerformanceStatistik")(0)
        ' The JSON string quotes are trimmed; BytesPerSecTransferRaw comes back as the number
        ' 2000.0, and the TimeSpan values come back with seven fractional digits.
        Assert.Equal({"00:00:02", "2000.0", "00:00:01", "00:00:00.5000000"},
                     {"ElapsedTimeFileUpload", "BytesPerSecTransferRaw", "ElapsedTimeIORaw", "ElapsedTimeSingleRowQuery"}.Select(Function(n) performance(n).ToString(Newtonsoft.Json.Formatting.None).Trim(""""c)))
        Dim document = GetJson("GetDocumentStatistik")(0)
        ' Scope Project comes back as 1, its numeric value, and the nested AdditionalData keeps
        ' its Metric.
        Assert.Equal({"1", "00:00:00.2500000", "7"}, {document("Scope").ToString(), document("QueryDuration").ToString(), document("AdditionalData")("Metric").ToString()})

        ' A single Dokument row whose MSG is not XML makes the whole request fail with 500 instead
        ' of being skipped.
        m_Site.Sql("insert into t_fm_log (DATE, APP_NAME, SUBAPP_NAME, CONTEXT, MSG) values (@p0, 'Prozessmanagement', 'Statistik', 'Dokument', 'no xml')", Date.Now)
        Assert.Equal(HttpStatusCode.InternalServerError, m_Site.Send(HttpMethod.Get, "api/statistik/GetDocumentStatistik", Nothing, m_Cookie).StatusCode)
    End Sub

    <Fact>
    Public Sub PerformanceAll_GivesMinMaxAndAveragePerWeekday_OfTheDaysInTheRange()
        m_Site.Sql("delete from t_fm_log")
        ' 5 and 12 March are Tuesdays, 6 and 13 March Wednesdays; the 23:00 row on 12 March falls
        ' inside the range, so dateTo covers its whole day, while 13 March falls outside.
        LogPerformance(#3/5/2024 10:00:00 AM#, 2)
        LogPerformance(#3/6/2024 10:00:00 AM#, 1)
        LogPerformance(#3/12/2024 11:00:00 PM#, 4)
        LogPerformance(#3/13/2024 10:00:00 AM#, 9)
        ' The dates are given as day.month.year, with or without leading zeros.
        Dim result = GetJson("GetDatabasePerformanceAllStatistik?datefrom=5.3.2024&dateTo=12.03.2024")
        Assert.Equal({"ElapsedTimeFileUpload", "BytesPerSecTransferRaw", "TimeIORawselector", "ElapsedTimeSingleRowQuery"}, result.Select(Function(r) r("Name").ToString()))
        Dim upload = result(0)("Stats").Select(Function(s) $"{s("Day")}:{s("Min")}/{s("Max")}/{s("Avg")}")
        ' Tuesday has 2 and 4 seconds, giving 2/4/3, and Wednesday has only 1; Day is the
        ' DayOfWeek number, and weekdays without rows are absent.
        Assert.Equal({$"{CInt(DayOfWeek.Tuesday)}:2/4/3", $"{CInt(DayOfWeek.Wednesday)}:1/1/1"}, upload)
    End Sub

    <Fact>
    Public Sub PerformanceWeekAndHours_GiveTheRowsFromDateFromUpToDateTo_AndThoseOfDateTo()
        m_Site.Sql("delete from t_fm_log")
        LogPerformance(#3/4/2024 10:00:00 AM#, 1)
        LogPerformance(#3/6/2024 11:00:00 AM#, 3)
        LogPerformance(#3/5/2024 9:00:00 AM#, 2)
        LogPerformance(#3/5/2024 10:00:00 PM#, 4)
        LogPerformance(#3/7/2024 10:00:00 AM#, 5)
        ' Between 05.03 and 06.03 lie the rows of 5 March 09:00, 5 March 22:00 and 6 March 11:00,
        ' while 4 and 7 March fall outside.
        Dim result = GetJson("GetDatabasePerformanceWeekandHoursStatistik?datefrom=05.03.2024&dateTo=06.03.2024")
        Dim uploads = Function(name As String) result(name).Select(Function(s) s("ElapsedTimeFileUpload").ToString())
        ' Tage lists those rows by time, not by insertion order, giving 2, 4, 3; Stunden holds
        ' only the 6 March row, the day of dateTo.
        Assert.Equal({"00:00:02", "00:00:04", "00:00:03"}, uploads("Tage"))
        Assert.Equal({"00:00:03"}, uploads("Stunden"))
    End Sub

    <Fact>
    Public Sub PlanLoadTimes_OfTheLast30Days_SlowestFivePcsAndReports_AndTheStartPlans()
        m_Site.Sql("delete from T_FM_LOG_DWF")
        Dim add = Sub(daysAgo As Integer, pc As String, report As String, dwf As String, seconds As Double)
                      m_Site.Sql("insert into T_FM_LOG_DWF (LOG_DATE, PC_NAME, REPORT_NAME, DWF, LOAD_TIME) values (@p0, @p1, @p2, @p3, @p4)",
                                 Date.Now.AddDays(-daysAgo), pc, report, dwf, seconds)
                  End Sub
        ' At 40 days old this row falls outside the 30 days and drops out of all three results
        ' despite its 99 seconds.
        add(40, "PC9", "Old", "plans\Startplan.dwf", 99)
        add(2, "PC1", "A", "plans\STARTPLAN.dwf", 1)
        add(3, "PC1", "A", "plans\Startplan.dwf", 3)
        ' PC2 and PC3 report B with 4 and 6 seconds; PC4 to PC6 report C with 8, 10 and 12.
        For pc = 2 To 6
            add(1, "PC" & pc, If(pc < 4, "B", "C"), "plans\other.dwf", pc * 2)
        Next
        Dim keys = Function(url As String) GetJson(url).Select(Function(g) $"{g("Key")}:{g("AverageTime")}")
        ' The list runs slowest first and is cut to five, so PC1, averaging 2 from 1 and 3, is the
        ' sixth and is dropped.
        Assert.Equal({"PC6:12", "PC5:10", "PC4:8", "PC3:6", "PC2:4"}, keys("GetbadPcStatistik"))
        ' Reports are listed by average ascending: A (1, 3) gives 2, B (4, 6) gives 5 and C (8,
        ' 10, 12) gives 10, and all three appear because there are fewer than five.
        Assert.Equal({"A:2", "B:5", "C:10"}, keys("GetbadDwfsStatistik"))
        ' Both the STARTPLAN and Startplan rows count, so the plan file name is matched regardless
        ' of case.
        Assert.Equal({"3", "1"}, GetJson("GetStartplanStatistik").Select(Function(l) l("LoadTime").ToString()))
    End Sub

    <Fact>
    Public Sub ErrorsOfTheLast30Days_FiveUsersWithTheMost_FewestFirst_ByName()
        m_Site.Sql("delete from T_FM_LOG_ERROR")
        ' User n gets n errors dated yesterday.
        For id = 1 To 6
            For n = 1 To id
                m_Site.Sql("insert into T_FM_LOG_ERROR (LOG_DATE, BENUTZER_ID, MSG) values (@p0, @p1, 'Fehler')", Date.Now.AddDays(-1), id)
            Next
        Next
        ' These nine errors would raise u1 to ten if they were counted; because they lie 31 days
        ' back, u1 keeps one and, as the sixth user, is left out.
        For n = 1 To 9
            m_Site.Sql("insert into T_FM_LOG_ERROR (LOG_DATE, BENUTZER_ID, MSG) values (@p0, 1, 'Fehler')", Date.Now.AddDays(-31))
        Next
        ' Key is the user's Name as AddUser writes it, and the five are ordered fewest first.
        Dim expected = {"User u2:2", "User u3:3", "User u4:4", "User u5:5", "User u6:6"}
        For Each url In {"GetbadUsersStatistik", "GetLastBadUsersStatistik"}
            Assert.Equal(expected, GetJson(url).Select(Function(g) $"{g("Key")}:{g("Count")}"))
        Next
    End Sub
End Class
