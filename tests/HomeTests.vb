Imports Newtonsoft.Json.Linq

''' <summary>
''' web/: the home page's modules, the navigation, QR links, yesterday's errors of the log, and the plan view's tables.
''' </summary>
Public Class HomeTests
    Implements IClassFixture(Of TestSite)

    ''' <summary>
    ''' The APPSPACE_UID under which the 'Inventar' appspace is inserted; group membership there
    ''' brings the inventar module onto the home page.
    ''' </summary>
    Private Const InventarSpace As String = "32796d50-26bc-4308-a3c6-0fca33df33d9"
    Private ReadOnly m_Site As TestSite

    Public Sub New(site As TestSite)
        m_Site = site
        ' User 21 marks that seeding is done. admin (22) gets SGAdmin, which Debug_PlanView
        ' requires.
        If site.Sql("select Id from ixUser where Id = 21").Rows.Count = 0 Then
            site.AddUser(21, "hanna")
            site.AddUser(22, "admin")
            site.Sql("update ixUser set SGAdmin = 1 where Id = 22")
            ' The module list keeps the German titles of its first build, so they are there before any request.
            For Each t In {"WEB.auftrag.Text$WebTitle=Aufträge", "WEB.brandschutz.Text$WebTitle=Brandschutz", "WEB.inventar.Text$WebTitle=Inventar",
                           "WEB.ticketing.Text$WebTitle=Tickets", "WEB.buch.Text$WebTitle=Bücher", "WEB.common.Navigation$Home=Startseite"}
                ' Each entry is "TextKey=Text" split on "=". The keys use "$" and never "=", so
                ' part 0 is the key and part 1 the German text.
                site.Sql("insert into T_FM_WEB_TRANSLATION (TextKey, Language, Text) values (@p0, 'de', @p1)", t.Split("="c)(0), t.Split("="c)(1))
            Next
            ' Icon URLs and external links of the home page start with this base.
            site.SetConfig("RKVView_WebURL", "http://127.0.0.1/rkv/")
        End If
    End Sub

    ''' <summary>
    ''' Always a POST, with "{}" as the body unless one is given, and anonymous unless a cookie is
    ''' passed.
    ''' </summary>
    Private Function Post(url As String, Optional body As String = "{}", Optional cookie As String = Nothing) As HttpResponseMessage
        Return m_Site.Send(HttpMethod.Post, url, TestSite.Json(body), cookie)
    End Function

    Private Function Link(value As String) As JObject
        ' Posts {"link": value} and returns the parsed answer whatever the status.
        Return JObject.Parse(Post("api/web/GetLinkData", New JObject From {{"link", value}}.ToString()).Content.ReadAsStringAsync().Result)
    End Function

    <Fact>
    Public Sub GetHomeApps_PublicPolicyAndDoxModules_LessDisabled_SortedByGermanTitle()
        m_Site.SetConfig("RKVView_Apps", "Auftragsverwaltung;Eventmanagement;CheckARES")
        ' The disabled list is written in upper case, and Eventmanagement is absent from the
        ' expected keys.
        m_Site.SetConfig("RKVView_AppsDisabled", "EVENTMANAGEMENT")
        m_Site.Sql("delete from T_FM_SEC_POLICY")
        ' hanna reads Brandschutz and Fahrten and may only write Statistik. The expected modules
        ' still include statistik.
        m_Site.Sql("insert into T_FM_SEC_POLICY (UserId, ProvidedName, AllowRead, AllowWrite, GroupLevel) values (21, 'Brandschutz', 1, 0, 100), (21, 'Statistik', 0, 1, 100), (21, 'Fahrten', 1, 0, 100)")
        m_Site.Sql("delete from ATV_Bereich")
        m_Site.Sql("insert into ATV_Bereich (ID, NAME, ProvidedName) values (1, 'Fahrten', 'Fahrten'), (2, 'Intern', 'Intern')")
        m_Site.Sql("insert into TORTERIO_DOX.APPSPACES (APPSPACE_UID, NAME) values (@p0, 'Inventar')", New Guid(InventarSpace))
        m_Site.Sql("insert into TORTERIO_DOX.SEC_ASSIGN (XID, Id1, Id2) values (1, '21', 'g1'), (3, @p0, 'g1')", InventarSpace)

        Dim apps = JArray.Parse(Post("api/web/GetHomeApps", cookie:=m_Site.SignIn("hanna")).Content.ReadAsStringAsync().Result)
        Assert.Equal({"nav://auftrag", "nav://mvc/Brandschutz", "nav://inventar", "nav://statistik", "link_blank://http://127.0.0.1/rkv/WI/WI/UebersichtWartungsDef"},
                     apps.Select(Function(a) a("key").ToString()))
        ' The icon is the web URL plus "Icons/", the app name and ".svg". The title is the i18n
        ' binding, not the translated text.
        Assert.Equal("http://127.0.0.1/rkv/Icons/Auftragsverwaltung.svg", apps(0)("icon").ToString())
        Assert.Equal("{i18n>WEB.auftrag.Text$WebTitle}", apps(0)("title").ToString())
        Assert.Equal({"Fahrten=nav://auftragliste?bereich=1"}, apps(0)("items").Select(Function(i) i("title").ToString() & "=" & i("key").ToString()))
    End Sub

    <Fact>
    Public Sub GetHomeApps_WithoutSignIn_OnlyTicketingAndBooks_EachByItsPublicEntry()
        m_Site.SetConfig("RKVView_Apps", "Ticketing_Public;Büchermanagement_Public;Brandschutz;Auftragsverwaltung")
        ' Without sign-in, only the _Public entries of ticketing and books count, and books come
        ' first. Brandschutz and Auftragsverwaltung are dropped.
        Dim keys = Function() JArray.Parse(Post("api/web/GetHomeApps").Content.ReadAsStringAsync().Result).Select(Function(a) a("key").ToString()).ToList()
        Assert.Equal({"nav://buch", "nav://mvc/Ticketing"}, keys())

        ' Without the _Public suffix even the book module gives an anonymous caller nothing.
        m_Site.SetConfig("RKVView_Apps", "Büchermanagement")
        Assert.Empty(keys())
    End Sub

    <Fact>
    Public Sub GetRoutingData_HomeFirst_RoutesAndVersionWithBuildDate()
        m_Site.SetConfig("RKVView_Apps", "Brandschutz")
        Dim data = JObject.Parse(Post("api/web/GetRoutingData", cookie:=m_Site.SignIn("hanna")).Content.ReadAsStringAsync().Result)
        ' Home comes first, with the German "Startseite" as sortTitle, taken from the seeded
        ' translation.
        Assert.Equal("nav://home=Startseite", data("navigation")(0)("key").ToString() & "=" & data("navigation")(0)("sortTitle").ToString())
        Assert.Equal("sap-icon://torterio/Modulicons_Brandschutz_Wei", data("navigation").Single(Function(n) n("key").ToString() = "nav://mvc/Brandschutz")("icon").ToString())
        Assert.Equal("ar.AR", data("routing")("ar").ToString())
        Dim version = GetType(TORTERIO.BLL.WebServerInteractions).Assembly.GetName().Version
        ' The third fixed entry shows the BLL assembly's Major.Minor.Build. Its first item shows
        ' the last write date of bin/WebApi.dll as dd.MM.yyyy.
        Dim versionItem = data("fixednavigation")(2)
        Assert.Equal($"Version: {version.Major}.{version.Minor}.{version.Build}", versionItem("title").ToString())
        Assert.Equal("Datum: " & File.GetLastWriteTime(Path.Combine(m_Site.Root, "bin", "WebApi.dll")).ToString("dd.MM.yyyy"), versionItem("items")(0)("title").ToString())
    End Sub

    <Fact>
    Public Sub GetRoutingData_WithoutSignIn_SameRoutesAllNotAllowed()
        Dim routes = Function(cookie As String) CType(JObject.Parse(Post("api/web/GetRoutingData", cookie:=cookie).Content.ReadAsStringAsync().Result)("routing"), JObject).Properties().ToList()
        Dim anonymous = routes(Nothing)
        ' An anonymous caller gets the same route names as a signed-in user, in the same order,
        ' but every route points to core.views.NotAllowed.
        Assert.Equal(routes(m_Site.SignIn("hanna")).Select(Function(p) p.Name), anonymous.Select(Function(p) p.Name))
        Assert.All(anonymous, Sub(p) Assert.Equal("core.views.NotAllowed", p.Value.ToString()))
    End Sub

    <Fact>
    Public Sub GetLinkData_ElementGuidUrl_GivesRkvElementRoute()
        Dim id = Guid.NewGuid()
        m_Site.Sql("insert into rkv.qrr_geom (ID, RKV_ID, GEWERK_ID, DWG_NAME) values (@p0, '0001.01.007', 4, 'a.dwg')", id)
        ' The GUID is written in upper case and followed by ".html", and it still finds the
        ' qrr_geom row.
        Dim result = Link("https://127.0.0.1/rkv/" & id.ToString().ToUpper() & ".html")
        Assert.Equal("detailViews/rkvElement", result("route").ToString())
        ' Both route parameters are strings, GEWERK_ID 4 included.
        Assert.Equal(New JObject From {{"rkvid", "0001.01.007"}, {"gewerkid", "4"}}.ToString(), result("routeParams").ToString())
        Assert.Null(result("error"))
    End Sub

    <Fact>
    Public Sub GetLinkData_GotoAndIshLinks_FindBooksByIdOrInvNr_AndMeters()
        m_Site.Sql("delete from T_BU_INVENTAR")
        m_Site.Sql("insert into T_BU_INVENTAR (ID, InvNr, Titel) values (12, 'B-77', 'Faust')")
        m_Site.Sql("insert into T_EM_ZAEHLER (ZAEHLER_ID, ZAEHLER_NAME) values (5, 'Strom Haus A')")
        ' Book 99 does not exist, so the second "buch" value, 12, is the one resolved.
        Dim byId = Link("https://127.0.0.1/app#/goto?buch=99&buch=12")
        Assert.Equal({"Faust", "buch/details", "12"}, {byId("displayName").ToString(), byId("route").ToString(), byId("routeParams")("buchid").ToString()})
        ' An inventory number finds the book too, and buchid then comes back as a JSON integer.
        Assert.Equal(JTokenType.Integer, Link("#/goto?buch=B-77")("routeParams")("buchid").Type)
        Dim meter = Link("ish://energie=5")
        Assert.Equal({"Strom Haus A", "energie/ZaehlerDetails", "5"}, {meter("displayName").ToString(), meter("route").ToString(), meter("routeParams")("zaehlerID").ToString()})
    End Sub

    <Fact>
    Public Sub GetLinkData_BareValue_IsRkvIdFirst_ThenHid_ThenHidWithFallbackPrefix()
        m_Site.SetConfig("DOX_QRLinkFallbackPrefix", "ortowner::")
        m_Site.Sql("insert into rkv.qrr_geom (ID, RKV_ID, GEWERK_ID, DWG_NAME) values (@p0, 'HID.9', 2, 'a.dwg')", Guid.NewGuid())
        m_Site.Sql("insert into TORTERIO_DOX.PIDX (UID, HID, NAME) values (@p0, 'HID.9', 'Doppelt'), (@p1, 'HID.2', 'Lüfter'), (@p2, 'ortowner::HID.1', 'Pumpe')", Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid())
        ' 'HID.9' is both an RKV id and a HID, and the RKV element wins.
        Assert.Equal("detailViews/rkvElement", Link("HID.9")("route").ToString())
        Dim plain = Link("HID.2")
        Assert.Equal({"Lüfter", "dox/anlage", "HID.2"}, {plain("displayName").ToString(), plain("route").ToString(), plain("routeParams")("hid").ToString()})
        ' 'HID.1' exists only with the fallback prefix, and the answer carries the prefixed HID,
        ' also when asked through "#/goto?dox=".
        Assert.Equal("ortowner::HID.1", Link("HID.1")("routeParams")("hid").ToString())
        Assert.Equal("ortowner::HID.1", Link("#/goto?dox=HID.1")("routeParams")("hid").ToString())
    End Sub

    <Fact>
    Public Sub GetLinkData_UnknownLink_IsInvalid()
        Dim result = Link("#/goto?buch=4711")
        ' An unresolved link gives error "invalid" with its German text, empty route and display
        ' name, and no route parameters.
        Assert.Equal({"invalid", "Der angegebene QR code ist ungültig!", "", ""}, {result("error").ToString(), result("errorText").ToString(), result("route").ToString(), result("displayName").ToString()})
        Assert.Empty(result("routeParams"))
    End Sub

    <Fact>
    Public Sub DefaultLogJavaScript_GivesTheErrorsOfTheDaysAskedForWithTheirFollowingLines()
        Dim yesterday = Date.Now.AddDays(-1).ToString("yyyy-MM-dd")
        ' The file mixes days and levels. Only ERROR lines from dateFrom to dateTo count, so the
        ' line from two days ago and both INFO lines are left out.
        File.WriteAllLines(Path.Combine(m_Site.Root, "DefaultLog.txt"), {
            Date.Now.AddDays(-2).ToString("yyyy-MM-dd") & " 08:00:00,000, ERROR, vorgestern (X)",
            Date.Now.ToString("yyyy-MM-dd") & " 08:00:00,000, ERROR, heute (X)",
            yesterday & " 09:00:00,000, INFO, Start (X)",
            yesterday & " 10:15:30,123, ERROR, Fehler eins (X)",
            "   at Stack.Line()",
            yesterday & " 11:00:00,000, ERROR, Fehler zwei, Rest (X)",
            yesterday & " 12:00:00,000, INFO, Ende (X)"})
        Dim entries = JArray.Parse(m_Site.GetText($"api/web/DefaultLogJavaScript?dateFrom={yesterday}&dateTo={Date.Now:yyyy-MM-dd}&isWeb=true", m_Site.SignIn("hanna")))
        ' The milliseconds are dropped, a comma inside the message is kept, the indented stack
        ' line is trimmed and attached with a newline, and today's entry comes first.
        Assert.Equal({$"{Date.Now:yyyy-MM-dd} 08:00:00|ERROR|heute (X)", yesterday & " 10:15:30|ERROR|Fehler eins (X)" & Environment.NewLine & "at Stack.Line()", yesterday & " 11:00:00|ERROR|Fehler zwei, Rest (X)"},
                     entries.Select(Function(e) e("Date").ToString() & "|" & e("LogLevel").ToString() & "|" & e("ErrorMessage").ToString()))
    End Sub

    <Fact>
    Public Sub DebugPlanView_SGAdminGetsTheEightLabelledTables()
        m_Site.Sql("insert into fmsProject (Id, Name) values (3, 'Haus A')")
        ' The plan and 360 camera rows use full Windows paths. The camera row's 'R-360' and the
        ' Mangel UID must both show up in the HTML.
        m_Site.Sql("insert into fmsProjectWebPlan (PROJECT_ID, DWG_NAME, DWF_NAME) values (3, 'I:\p\a.dwg', 'I:\p\a.dwf')")
        m_Site.Sql("insert into rkv.T_ITEMS_360CAMS (POS_UID, RKV_ID, GEWERK_ID, DWG_NAME, X, Y) values (@p0, 'R-360', 1, 'I:\p\a.dwg', 1, 2)", Guid.NewGuid())
        m_Site.Sql("insert into T_FM_BAUDOKU_POSITION (MANGEL_UID, DWF_PATH, DWF_NAME) values (@p0, 'I:\p', 'a.dwf')", New Guid("c1c1c1c1-0000-0000-0000-000000000001"))
        Dim response = m_Site.Send(HttpMethod.Get, "api/web/Debug_PlanView?project=3", Nothing, m_Site.SignIn("admin"))
        Assert.Equal("text/html", response.Content.Headers.ContentType.MediaType)
        Dim html = response.Content.ReadAsStringAsync().Result
        Dim labels = {"FmsProject", "Webplan", "Areas", "Geoms", "UebernahmeBeschreib", "UebernahmeDefinition", "Kameras", "Pins"}
        ' The regex takes the word written right before each "<table border>". The eight labels
        ' must appear in exactly this order.
        Assert.Equal(labels.Select(Function(l) "Debug_PlanView_" & l), System.Text.RegularExpressions.Regex.Matches(html, "(\w+)<table border>").Cast(Of System.Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
        Assert.Contains("<td>Haus A</td>", html)
        Assert.Contains("<td>R-360</td>", html)
        Assert.Contains("<td>c1c1c1c1-0000-0000-0000-000000000001</td>", html)
    End Sub

    <Fact>
    Public Sub DebugPlanView_OthersGet401()
        ' hanna lacks SGAdmin, so the debug view answers 401.
        Assert.Equal(HttpStatusCode.Unauthorized, m_Site.Send(HttpMethod.Get, "api/web/Debug_PlanView?project=3", Nothing, m_Site.SignIn("hanna")).StatusCode)
    End Sub
End Class
