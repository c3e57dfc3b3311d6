Imports System.IO.Compression
Imports Newtonsoft.Json.Linq

''' <summary>
''' Reports (baudoku/, web/, doxWI/): report tree and names, defect lists and reports, delivery note and order reports,
''' SAP release of defects, and the branches of every report (rights, no data, process manager, template folder).
''' </summary>
Public Class ReportsTests
    Implements IClassFixture(Of TestSite)

    ''' <summary>
    ''' Defect UIDs M1 to M3. Their orders 5, 6 and 7 have the numbers M-1, M-2 and M-3.
    ''' </summary>
    Private Const M1 As String = "11111111-0000-0000-0000-000000000001"
    Private Const M2 As String = "11111111-0000-0000-0000-000000000002"
    Private Const M3 As String = "11111111-0000-0000-0000-000000000003"
    ''' <summary>
    ''' The exact HTML a report returns instead of a file when its query finds no rows. The umlauts
    ''' are HTML entities.
    ''' </summary>
    Private Const NoData As String = "<html><body><h1>Der Bericht enth&auml;lt keine Daten, bitte &uuml;berpr&uuml;fen Sie die Filtereinstellungen!</h1></body></html>"
    Private ReadOnly m_Site As TestSite

    Public Sub New(site As TestSite)
        m_Site = site
        ' The seed runs once per shared site, and user 7 marks it as done.
        If site.Sql("select Id from ixUser where Id = 7").Rows.Count > 0 Then Return
        site.AddUser(7, "anna")
        site.AddUser(8, "bert")
        site.AddUser(9, "carl")
        ' anna (7) has read and write on Baudokumentation and read on the other areas. bert (8)
        ' has no rights at all. carl (9) has only read on Baudokumentation, which decides the 401
        ' and PM cases below.
        site.Sql("insert into T_FM_SEC_POLICY values (7, 'Baudokumentation', null, 1, 1, 100), (7, 'FMSBaum', null, 1, 0, 100), (7, 'Lieferscheine', null, 1, 0, 100),
            (7, 'DOX-APP-WI', null, 1, 0, 100), (7, 'Auftragsverwaltung', null, 1, 0, 100), (9, 'Baudokumentation', null, 1, 0, 100)")
        ' anna's address. The process-manager event is expected to carry it as Email, while carl
        ' has no such row.
        site.Sql("insert into T_telvz_vwMitarbeiterErw (Id, Email) values ('P7', 'anna@example.org')")
        ' Lieg A (2) holds EG (3). Lieg B (4) is a sibling under Root.
        site.Sql("insert into fmsProject (ID, ParentId, Name, RKV_KEY) values (1, 0, 'Root', ''), (2, 1, 'Lieg A', '100000'), (3, 2, 'EG', '100000-001-EG'), (4, 1, 'Lieg B', '200000')")
        ' The only web plan belongs to project 3. Defects positioned on C:\plans with eg.dwf match
        ' it, so projectId 3 selects M1 and M2 but not M3 on og.dwf.
        site.Sql("insert into fmsProjectWebPlan (PROJECT_ID, DWF_NAME) values (3, 'C:\plans\eg.dwf')")
        ' The defects M1 to M3 with their orders 5 to 7 and positions on eg.dwf (project 3) and og.dwf.
        site.Sql("insert into T_FM_BAUDOKU_MANGEL (MANGEL_UID, MANGEL_TEXT, MANGEL_ZUS, RKV_ID, BAUPROJEKT_ID, CRDAT) values (@p0, 'Riss in Wand', 'Nordseite', 'R-1', 1, '2024-01-05 10:00:00'),
            (@p1, 'Fliese lose', null, null, 2, '2024-02-05 10:00:00'), (@p2, 'Tür klemmt', null, null, null, '2024-02-06 10:00:00');
            insert into ATV_Auftrag_Zuw_Typed (AuftragID, ASSIGN_VALUE_UID) values (5, @p0), (6, @p1), (7, @p2);
            insert into T_FM_BAUDOKU_POSITION (MANGEL_UID, DWF_PATH, DWF_NAME) values (@p0, 'C:\plans', 'eg.dwf'), (@p1, 'C:\plans', 'eg.dwf'), (@p2, 'C:\plans', 'og.dwf')", M1, M2, M3)
        ' M-1 has an empty NummerIntern, a due date and firm Maler Huber. M-2 and M-3 carry SAP
        ' numbers. M-3 alone has status 10100 and no firm.
        site.Sql("insert into ATV_Auftrag (ID, Auftragsnummer, NummerIntern, Kurztitel, StatusNum, Endedatum, FIRMA_ID, FIRMA_NAME) values (5, 'M-1', '', 'Riss in Wand', 10360, '2024-03-31 00:00:00', 501, 'Maler Huber'),
            (6, 'M-2', 'SAP-2', 'Fliese lose', 10360, null, 502, 'Elektro Berger'), (7, 'M-3', 'SAP-3', 'Tür klemmt', 10100, null, null, null)")
        ' LIEGID 100000 with OBJID 001 matches the EG key 100000-001-EG. Area R-1 supplies RB-007
        ' for M1, whose RKV_ID is R-1.
        site.Sql("insert into T_OBJEKT (LIEGID, OBJID, Bez) values ('100000', '001', 'Haus 1'); insert into rkv.T_ITEMS_AREA (ID, RKV_ID, RAUMBUCHNUMMER, DWG_NAME) values (1, 'R-1', 'RB-007', 'x.dwg')")
        ' Construction projects 1 and 2 are filter targets for the defects. Project 1 also has a
        ' digital-site key.
        site.Sql("insert into T_FM_BAUPROJEKT values (1, 'Neubau Nord'), (2, 'Anbau'); insert into T_FM_DIGITALE_BAUSTELLE values (1, 'DIGIBA-77')")
        site.Sql("insert into TORTERIO_DOX.PIDX (UID, HID, NAME) values (@p0, '100000_P1', 'Pumpe 1'), (@p1, '100000_P2', 'Pumpe 2')", Guid.NewGuid(), Guid.NewGuid())
        ' L-1 has two positions for Kunde A, and L-2 has one for Kunde B.
        site.Sql("insert into Q_LFV_UNIVERSUM values ('L-1', 1, '2024-04-02', 'Stk', 'Schrauben', 12.5, 'Kunde A', 'Wien', 'Bau GmbH', 'R-9', 'A-3'),
            ('L-1', 2, '2024-04-02', 'm', 'Kabel', 3, 'Kunde A', 'Wien', 'Bau GmbH', 'R-9', 'A-3'), ('L-2', 1, '2024-04-03', 'Stk', 'Dübel', 100, 'Kunde B', 'Graz', 'X', 'R-10', 'A-4')")
    End Sub

    ''' <summary>
    ''' Prefixes "api/" and signs in as anna unless another user is given.
    ''' </summary>
    Private Function Fetch(url As String, Optional user As String = "anna") As HttpResponseMessage
        Return m_Site.Send(HttpMethod.Get, "api/" & url, Nothing, m_Site.SignIn(user))
    End Function

    Private Function Post(url As String, json As String, Optional user As String = "anna") As HttpResponseMessage
        Return m_Site.Send(HttpMethod.Post, "api/" & url, TestSite.Json(json), m_Site.SignIn(user))
    End Function

    Private Shared Function Text(response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Report parameters travel as JSON in the query string, so they must be escaped.
    ''' </summary>
    Private Shared Function Param(json As String) As String
        Return Uri.EscapeDataString(json)
    End Function

    ''' <summary>The file name, and the text of a .docx body or the first .xlsx sheet, or the PDF.</summary>
    Private Shared Function Document(response As HttpResponseMessage) As String
        ' Any refused report fails here, before a file name is read.
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        ' The header may quote the file name, so the quotes are trimmed before the extension
        ' checks.
        Dim name = response.Content.Headers.ContentDisposition.FileName.Trim(""""c)
        ' PDFs are returned as their raw text, so assertions can search the string literals inside
        ' them.
        If name.EndsWith(".pdf") Then Return name & " " & Text(response)
        ' .docx and .xlsx files are zip packages. The body or the first sheet is read as XML. Any
        ' name that is not .docx is treated as a workbook.
        Using zip As New ZipArchive(New MemoryStream(response.Content.ReadAsByteArrayAsync().Result)), r As New StreamReader(zip.GetEntry(If(name.EndsWith(".docx"), "word/document.xml", "xl/worksheets/sheet1.xml")).Open())
            Return name & " " & r.ReadToEnd()
        End Using
    End Function

    Private Function PMEvents() As String()
        ' Each event becomes "Bereich|SubBereich|EventKey|Data", in insertion order.
        Return m_Site.Sql("select Bereich, SubBereich, EventKey, Data from T_PM_EVENT order by ID").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    ''' <summary>
    ''' Turns process-manager reports on and clears old events, so assertions see only the action's
    ''' events. Finally switches them off again even when an assertion fails, because the setting
    ''' lives in the shared site.
    ''' </summary>
    Private Sub WithPMReports(action As Action)
        m_Site.SetConfig("RKVView_PMReports", "true")
        m_Site.Sql("delete from T_PM_EVENT")
        Try
            action()
        Finally
            m_Site.SetConfig("RKVView_PMReports", "false")
        End Try
    End Sub

    <Fact>
    Public Sub GetReportProjectTree_CutsTheTreeToTheProjectsBranchUnlessTheWholeTreeIsConfigured()
        Dim tree = Function() JObject.Parse(Text(Fetch("baudoku/GetReportProjectTree?projectId=3")))
        ' projectId 3 cuts the tree to its top branch, Lieg A.
        Assert.Equal("Lieg A", tree()("name").ToString())
        Assert.Equal({"EG"}, tree()("childnodes").Select(Function(n) n("name").ToString()))
        m_Site.SetConfig("Baudoku_ReportShowWholeFMSBaum", "true")
        ' With the whole tree configured, the answer is the root with both properties.
        Assert.Equal({"Lieg A", "Lieg B"}, tree()("childnodes").Select(Function(n) n("name").ToString()))
        m_Site.SetConfig("Baudoku_ReportShowWholeFMSBaum", "false")
    End Sub

    <Fact>
    Public Sub GetBaudokuReportNames_ListsTheBaudokuTemplatesWithTheirFolder()
        ' Key holds the folder and template name, and Text holds the name alone.
        Assert.Equal("[{""Key"":""Reports/baudoku_Mitteilungsbericht"",""Text"":""Mitteilungsbericht""}]", Text(Fetch("baudoku/GetBaudokuReportNames")))
    End Sub

    <Fact>
    Public Sub GetMitteilungsberichtPINListe_GivesOneRowPerDefectOfTheFiltersOrTheRowsWithTheSearchText_AndNeedsReadRight()
        Dim numbers = Function(query As String) JObject.Parse(Text(Fetch("baudoku/GetMitteilungsberichtPINListe?reportParam=" & Param(query))))("table").Select(Function(r) r("mangelnummer").ToString()).ToArray()
        ' Only defects on project 3's plan (eg.dwf) are selected.
        Assert.Equal({"M-1", "M-2"}, numbers("{""projectId"":[3]}"))
        ' vonDatum excludes M1, which was created earlier.
        Assert.Equal({"M-2"}, numbers("{""projectId"":[3],""vonDatum"":""2024-02-01""}"))
        ' A search string without projectId matches NummerIntern across all plans.
        Assert.Equal({"M-2", "M-3"}, numbers("{""searchString"":""SAP-""}"))
        Assert.Equal({"M-3"}, numbers("{""nummerIntern"":""3"",""atvStatus"":[10100]}"))
        Assert.Equal({"M-2"}, numbers("{""bauprojektFilterIDs"":[2]}"))
        Assert.Equal({"M-1"}, numbers("{""firmaText"":""Huber""}"))
        ' exactText needs the whole firm name, so "Huber" no longer matches "Maler Huber".
        Assert.Empty(numbers("{""firmaText"":""Huber"",""exactText"":true}"))
        ' bert has no read right, so the answer is 401 instead of a list.
        Assert.Equal(HttpStatusCode.Unauthorized, Fetch("baudoku/GetMitteilungsberichtPINListe?reportParam={}", "bert").StatusCode)
    End Sub

    <Fact>
    Public Sub GetMitteilungsberichtExcelListe_GivesThePinListWithFloorObjectRoomAndDueDate()
        Dim sheet = Document(Fetch("baudoku/GetMitteilungsberichtExcelListe?reportParam=" & Param($"{{""mangelUIDs"":[""{M1}""]}}")))
        Assert.StartsWith("GetPinListe.xlsx ", sheet)
        ' Besides the defect's own texts, the sheet shows the floor name, the object name, the
        ' room book number and the order's Endedatum in day.month.year form.
        For Each value In {"M-1", "Riss in Wand", "Nordseite", ">EG<", "Haus 1", "RB-007", "31.03.2024"}
            Assert.Contains(value, sheet)
        Next
    End Sub

    <Fact>
    Public Sub GetMitteilungsbericht_RendersTheTemplatesQueryWithTheDefectFilters_UnderItsTitleAndDescription()
        Dim query = $"{{""projectId"":[3],""reportName"":""Reports/baudoku_Mitteilungsbericht"",""mangelUIDs"":[""{M2}""],""titel"":""Abnahme EG"",""beschreibung"":""Stand Mai""}}"
        Dim pdf = Document(Fetch("baudoku/GetMitteilungsbericht?reportParams=" & Param(query)))
        ' The file is named after the template without its folder, and the PDF text follows the
        ' name.
        Assert.StartsWith("baudoku_Mitteilungsbericht.pdf %PDF-1.4", pdf)
        Assert.Contains("(Titel: Abnahme EG) '", pdf)
        Assert.Contains("(Beschreibung: Stand Mai) '", pdf)
        ' Columns in the rendered row are separated by three spaces.
        Assert.Contains("(M-2   Fliese lose   SAP-2", pdf)
        Assert.DoesNotContain("M-1", pdf)
        ' With a customer name configured, the file name gets an upper-case BAUDOKU_ prefix.
        m_Site.SetConfig("RKVView_CustomerName", "torlatia")
        Dim response = Fetch("baudoku/GetMitteilungsbericht?reportParams=" & Param("{""projectId"":[3],""reportName"":""Reports/baudoku_Mitteilungsbericht"",""bauprojektFilterIDs"":[1]}"))
        ' Reset before any assertion, so a failure cannot leave the name set for other tests.
        m_Site.SetConfig("RKVView_CustomerName", "")
        pdf = Document(response)
        Assert.StartsWith("BAUDOKU_Mitteilungsbericht.pdf %PDF-1.4", pdf)
        ' bauprojektFilterIDs [1] selects only M1, the defect of construction project 1.
        Assert.Contains("(M-1   Riss in Wand", pdf)
        Assert.Contains("Maler Huber", pdf)
        Assert.DoesNotContain("M-2", pdf)
    End Sub

    <Fact>
    Public Sub GetMitteilungsberichtFromList_GivesTheProcessManagerTheConstructionProjectsAndTheDigitalSitesKey()
        WithPMReports(Sub()
                          ' M2 is listed twice and two construction projects are given. The event
                          ' shows how both are merged.
                          Dim query = Param($"{{""projectId"":[3],""reportName"":""Reports/baudoku_Mitteilungsbericht"",""mangelUIDs"":[""{M2}"",""{M2}""],""bauprojektFilterIDs"":[1,2]}}")
                          ' In process-manager mode the endpoint answers with a success flag
                          ' instead of a file.
                          Assert.Equal("{""success"":true}", Text(Fetch("baudoku/GetMitteilungsberichtFromList?reportParams=" & query)))
                          ' Splitting into at most four parts keeps the Data JSON whole even if it
                          ' contains "|".
                          Dim ev = PMEvents().Single().Split({"|"c}, 4)
                          Assert.Equal({"Report", "Baudoku", "baudoku_Mitteilungsbericht"}, ev.Take(3))
                          Dim data = JObject.Parse(ev(3))
                          ' DocKey comes from project 1's digital site. BauProjNames joins both
                          ' names in the order shown. RkvID is the key of project 3, and the
                          ' duplicate M2 appears once.
                          Assert.Equal({"DIGIBA-77", "900", "anna@example.org", "Anbau, Neubau Nord", "100000-001-EG", M2},
                                       {data("DocKey"), data("DocCat"), data("Email"), data("ReportParameters")("BauProjNames"), data("RkvID"), data("SqlParameters")("@MangelUids")}.Select(Function(t) t.ToString()))
                          ' without a list of defects
                          Assert.Equal("{""success"":true}", Text(Fetch("baudoku/GetMitteilungsberichtFromList?reportParams=" & Param("{""reportName"":""Reports/baudoku_Mitteilungsbericht""}"))))
                      End Sub)
    End Sub

    <Fact>
    Public Sub GetBaudokuReport_FillsAWordTemplateWithTheDefectsAsText()
        ' The Word template receives each defect's text and its creation date as day.month.year.
        Dim doc = Document(Post("web/GetBaudokuReport", "{""templateName"":""Universum.docx""}"))
        Assert.StartsWith("GetBaudokuReport.docx ", doc)
        Assert.Contains("Riss in Wand", doc)
        Assert.Contains("05.01.2024", doc)
    End Sub

    <Fact>
    Public Sub GetLieferscheinUniversum_NamesTheSheetAfterTheCustomers_OrAnswersNoDataWithoutRows()
        ' scheinnr lists notes separated by ";". The file name joins their customers with "_".
        Dim sheet = Document(Post("web/GetLieferscheinUniversum", "{""scheinnr"":""L-1;L-2"",""templateName"":""Universum.xlsx""}"))
        Assert.StartsWith("Kunde A_Kunde B.xlsx ", sheet)
        ' Quantities land as numeric cells, not as text.
        Assert.Contains("<c><v>12.5</v></c>", sheet)
        ' An unknown note yields the NoData HTML instead of a file.
        Assert.Equal(NoData, Text(Post("web/GetLieferscheinUniversum", "{""scheinnr"":""L-7"",""templateName"":""Universum.xlsx""}")))
    End Sub

    <Fact>
    Public Sub GetLieferscheinUniversumKunde_GivesTheCustomersColumnsUnderTheirNames()
        Dim doc = Document(Post("web/GetLieferscheinUniversumKunde", "{""scheinnr"":[""L-1""],""templateName"":""Universum.docx""}"))
        Assert.StartsWith("Kunde A.docx ", doc)
        Assert.Contains(String.Join(vbTab, {"Kunde", "Ort", "AuftragVon", "ScheinNR", "RechnungNr", "Datum", "PosNR", "Verrechenbar_Anzahl", "Einheit", "Beschreibung", "AngebotNr"}), doc)
        ' L-1's rows are tab-separated. The shown row ends with PosNR 2.
        Assert.Contains(String.Join(vbTab, {"Kunde A", "Wien", "Bau GmbH", "L-1", "R-9", "02.04.2024", "2"}), doc)
        Assert.DoesNotContain("Kunde B", doc)
    End Sub

    <Fact>
    Public Sub PostFreigebenMangel_RaisesTheSapEventOfTheDefectsKindOrSaysWhyNot()
        ' Clears old events without enabling process-manager reports, since the release events do
        ' not depend on that setting.
        m_Site.Sql("delete from T_PM_EVENT")
        Dim release = Function(uids As String) JObject.Parse(Text(Fetch("baudoku/PostFreigebenMangel?mangelUIDs=" & uids)))("errorTxt").ToString()
        Assert.Equal("{""success"":true,""errorTxt"":""""}", Text(Fetch("baudoku/PostFreigebenMangel?mangelUIDs=" & M1)))
        Assert.Equal("", release(M2))
        ' M1 and M2 raise different SubBereich values. EventKey 7 is anna's user ID, and Data is
        ' the defect's UID as a JSON string.
        Assert.Equal({"Baudokumentation|MangelSAPExport_AL|7|""" & M1 & """", "Baudokumentation|MangelSAPExport_GW|7|""" & M2 & """"}, PMEvents())
        ' Defects whose events differ cannot be released together.
        Assert.Equal("Die Pins sind, für die Übertragungsart, nicht eindeutig." & vbCrLf, release(M1 & "," & M2))
        ' M-3, with status 10100, is refused and listed by its order number.
        Assert.Equal("Folgende Pins können nicht freigegeben werden: " & vbCrLf & "M-3", release(M2 & "," & M3))
        Assert.Equal("Es wurden keine Pins gefunden.", release(Guid.NewGuid().ToString()))
        Assert.Equal("Es wurden keine Pins angegeben.", release("[]"))
        ' carl has read but no write on Baudokumentation, so the release is refused.
        Assert.Equal(HttpStatusCode.Unauthorized, Post("baudoku/PostFreigebenMangel", $"{{""mangelUIDs"":[""{M1}""]}}", "carl").StatusCode)
        ' The refused calls added no events, so only the two from the successful releases remain.
        Assert.Equal(2, PMEvents().Length)
    End Sub

    <Fact>
    Public Sub GetAnlagenschild_RendersTheSelectedAssetsThroughTheTemplatesQuery()
        Dim pdf = Document(Post("doxWI/GetAnlagenschild", "{""hids"":[""100000_P2""]}"))
        Assert.StartsWith("Anlagenschild.pdf ", pdf)
        ' Only the asset given in hids is rendered.
        Assert.Contains("(100000_P2   Pumpe 2) '", pdf)
        Assert.DoesNotContain("Pumpe 1", pdf)
    End Sub

    <Fact>
    Public Sub GetBaBericht_IsNamedAfterTheOrderNumber()
        Dim pdf = Document(Post("baudoku/GetBaBericht", "{""atvIds"":[""5""]}"))
        ' The PDF is named after order 5's number, M-1.
        Assert.StartsWith("M-1.pdf ", pdf)
        Assert.Contains("(5   M-1   Riss in Wand) '", pdf)
    End Sub

    <Fact>
    Public Sub GetBaBericht_PrintsAnOrderThatSavingADefectMade()
        Dim uid = Guid.NewGuid()
        ' Saving a new defect creates an order and links it through ATV_Auftrag_Zuw_Typed, where
        ' its ID is looked up next.
        Post("baudoku/SynchronizeMaengel", New JObject From {{"maengelJSON", $"{{""Maengel"":{{""{uid}"":{{""UID"":""{uid}"",""Text"":""Delle""}}}}}}"}, {"maengelPOS", "{}"}}.ToString())
        Dim id = m_Site.Sql("select AuftragID from ATV_Auftrag_Zuw_Typed where ASSIGN_VALUE_UID = @p0", uid).Rows(0)(0)
        Dim pdf = Document(Post("baudoku/GetBaBericht", $"{{""atvIds"":[""{id}""]}}"))
        Assert.StartsWith($"{id}.pdf ", pdf)
        ' The expected text shows the new order's number equal to its ID.
        Assert.Contains($"({id}   {id}   Delle) '", pdf)
    End Sub

    <Fact>
    Public Sub GetWebConfigForAuftragBerichtButton_GivesTheSetting()
        ' Without the setting the answer is false.
        Assert.Equal("false", Text(Post("baudoku/GetWebConfigForAuftragBerichtButton", "{}")))
        m_Site.SetConfig("RKVView_AuftragShowBerichtButton", "true")
        Assert.Equal("true", Text(Post("baudoku/GetWebConfigForAuftragBerichtButton", "{}")))
    End Sub

    <Fact>
    Public Sub RdlxTest_RendersTheOrdersOfItsDefinitionsQuery_OrHandsTheReportToTheProcessManager()
        Dim sheet = Document(Post("baudoku/RdlxTest", "{}"))
        Assert.StartsWith("ATV_Standard.xlsx ", sheet)
        ' The sheet holds the header and order 5, with the due date in day.month.year
        ' hours:minutes form.
        For Each value In {">Auftragsnummer<", "<c><v>5</v></c>", ">M-1<", ">31.03.2024 00:00<"}
            Assert.Contains(value, sheet)
        Next
        WithPMReports(Sub()
                          Assert.Equal("{""success"":true}", Text(Post("baudoku/RdlxTest", "{}")))
                          ' In process-manager mode a single event is raised, with an empty
                          ' SubBereich.
                          Assert.StartsWith("Report||ATV_Standard|{", PMEvents().Single())
                      End Sub)
    End Sub

    <Fact>
    Public Sub GetBericht_RefusesWithoutReadRight_ATemplateFolderOutsideReports_AndProcessManagerReportsWithoutEmail()
        ' bert lacks read right, so the report is refused with 401.
        Assert.Equal(HttpStatusCode.Unauthorized, Post("baudoku/GetBaBericht", "{""atvIds"":[""5""]}", "bert").StatusCode)
        ' A reportName that leaves the Reports folder is refused with 400.
        Dim outside = Param("{""projectId"":[3],""reportName"":""../../x"",""mangelUIDs"":[]}")
        Assert.Equal(HttpStatusCode.BadRequest, Fetch("baudoku/GetMitteilungsbericht?reportParams=" & outside).StatusCode)
        WithPMReports(Sub()
                          Dim query = Param($"{{""projectId"":[3],""reportName"":""Reports/baudoku_Mitteilungsbericht"",""mangelUIDs"":[""{M1}""]}}")
                          ' carl has no e-mail row, so the process-manager report fails with type
                          ' 1 and raises no event.
                          Assert.Equal("{""success"":false,""type"":1}", Text(Fetch("baudoku/GetMitteilungsbericht?reportParams=" & query, "carl")))
                          Assert.Empty(PMEvents())
                      End Sub)
    End Sub
End Class
