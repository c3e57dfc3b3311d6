Imports Newtonsoft.Json.Linq

''' <summary>
''' dox/, doxWI/ and doxInv/: DOX elements on web plans, their details and maintenance, inventories, stock-taking and
''' device confirmations, on the app spaces (groups, commands, HIDs) and rights they rest on.
''' </summary>
Public Class DoxTests
    Implements IClassFixture(Of TestSite)

    Private Const Wi As String = "5e1a0000-0000-0000-0000-000000000001"
    Private Const Inv As String = "32796d50-26bc-4308-a3c6-0fca33df33d9"
    Private Const TypeWi As String = "7e000000-0000-0000-0000-000000000001"
    Private Const E1 As String = "e1000000-0000-0000-0000-000000000001"
    Private Const I1 As String = "e1000000-0000-0000-0000-000000000005"
    Private Const P1 As String = "LG01-GB01-EG01-P1"
    Private Const R1 As String = "LG01-GB01-EG01-R001"
    Private Const Stuhl As String = "LG01-GB01-EG01-I1"
    Private Const View As String = "{""pixelWidth"":0.5,""viewWidth"":100,""viewHeight"":80,""centerX"":5,""centerY"":5}"
    Private Const Doku As String = "doku360Info=%7B%7D"
    Private ReadOnly m_Site As TestSite

    Public Sub New(site As TestSite)
        m_Site = site
        If site.Sql("select Id from ixUser where Id = 70").Rows.Count > 0 Then Return
        site.AddUser(70, "dox")
        site.AddUser(71, "fremd")
        site.Sql("insert into TORTERIO_DOX.APPSPACES (APPSPACE_UID, NAME) values (@p0, 'Wartung'), (@p1, 'Inventar')", Wi, Inv)
        site.Sql("insert into TORTERIO_DOX.SEC_ASSIGN values (1, '70', 'gw'), (3, @p0, 'gw'), (130, 'gw', 'LG01-'), (1, '70', 'gi'), (3, @p1, 'gi'), (130, 'gi', 'LG01-'),
            (1, '71', 'gf'), (3, @p1, 'gf'), (2, '1', 'gi'), (2, '2', 'gi'), (2, '3', 'gi'), (2, '4', 'gi')", Wi, Inv)
        site.Sql("insert into TORTERIO_DOX.COMMAND values (1, 'INV_ShowInventory'), (2, 'INV_EditInventory'), (3, 'INV_CreateShortInventory'), (4, 'INV_ShowAPILogs'), (5, 'INV_ShowAllInventory')")
        site.Sql("insert into TORTERIO_DOX.TYPES values (@p0, 'Pumpe', 'OT_WI_COMMON', @p1)", TypeWi, Wi)
        site.Sql("insert into TORTERIO_DOX.PIDX (UID, HID, NAME, TYPE_UID, REF_TEMPLATE_UID, RKV_ID, SERIALNR) values (@p0, @p1, 'Pumpe', @p2, @p3, null, 'S1'),
            (@p4, 'LG02-GB01-EG01-P2', 'Fremd', @p2, @p3, null, null), (@p3, '@INV-PUMPE', 'Vorlage', null, null, null, null),
            (@p5, 'LG01', 'Liegenschaft', null, null, 'LG0001-GB01', null), (@p6, 'LG01-GB01-EG01-I1', 'Stuhl', null, null, null, null)",
                 E1, P1, TypeWi, Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid(), I1)
        site.Sql("insert into TORTERIO_DOX.OT_WI_COMMON values (@p0, 'P-7', 'KP 20', 'Grundfos', 'P70', '2020-05-04')", E1)
        site.Sql("insert into TORTERIO_DOX.PIDX_POSITION (PIDX_UID, HANDLER, DWF_PATH, DWF_NAME, X, Y) select UID, 'DOX_GENERIC', 'P', 'eg.dwf', 5, 5 from TORTERIO_DOX.PIDX where TYPE_UID = @p0", TypeWi)
        site.Sql("insert into TORTERIO_DOX.TYPE_SYMBOLS values ('00000000-0000-0000-0003-000000000001', @p0, 'pump', 2, 1)", TypeWi)
        site.Sql("insert into fmsProject (ID, ParentId, Name, RKV_KEY) values (1, 0, 'EG', 'LG01-GB01-EG01'), (2, 0, 'EG alt', 'LG01-GB01-EG02')")
        site.Sql("insert into fmsProjectWebPlan (PLAN_ID, PROJECT_ID, DWF_NAME, DWG_NAME, VIEW_INFO) values (@p0, 1, 'eg.dwf', 'eg.dwg', @p2), (@p1, 2, 'P\eg.dwf', 'eg2.dwg', @p2)", Guid.NewGuid(), Guid.NewGuid(), View)
        Dim square = {CByte(1)}.Concat(BitConverter.GetBytes(3)).Concat(BitConverter.GetBytes(1)).Concat(BitConverter.GetBytes(5)).
            Concat({0, 0, 10, 0, 10, 10, 0, 10, 0, 0}.SelectMany(Function(v) BitConverter.GetBytes(CDbl(v)))).ToArray()
        site.Sql("insert into rkv.T_ITEMS_AREA (ID, RKV_ID, DWG_NAME, GEOM_BIN, NUTZUNG, TUERSNR) values (1, @p0, 'eg.dwg', @p1, 'Büro', '0.01'), (2, 'LG02-GB01-EG01-R9', 'x.dwg', null, 'Lager', '0.01')", R1, square)
        site.Sql("insert into T_FMS_Person values ('P70', 'Anna Alt', @p0, null), ('P71', 'Bert Bau', @p1, '2020-01-01')", Guid.NewGuid(), Guid.NewGuid())
    End Sub

    Private Function Call_(url As String, Optional user As String = "dox", Optional body As String = Nothing) As HttpResponseMessage
        Return m_Site.Send(If(body Is Nothing, HttpMethod.Get, HttpMethod.Post), "api/" & url, If(body Is Nothing, Nothing, TestSite.Json(body)), If(user Is Nothing, Nothing, m_Site.SignIn(user)))
    End Function

    Private Function Read(url As String, Optional user As String = "dox", Optional body As String = Nothing) As JToken
        Dim response = Call_(url, user, body)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return JToken.Parse(response.Content.ReadAsStringAsync().Result)
    End Function

    <Fact>
    Public Sub WebPlanAnlagen_AssignedElementsInPlanPointsWithSymbolTestNumberAndRoomOfTheirPoint()
        Dim elements = CType(Read($"dox/GetWebPlanAnlagen?projectId=1&{Doku}"), JObject)
        Assert.Equal({P1}, elements.Properties.Select(Function(p) p.Name))
        Dim pump = elements(P1)
        Assert.Equal({"50", "40", "Pumpe (P-7)", "pump", R1, "2"}, {"x", "y", "name", "symbol", "raumID", "scale"}.Select(Function(k) pump(k).ToString()))
    End Sub

    <Fact>
    Public Sub FeatureLayer_ElementsOfTheTemplatesInTheFilter_WithPropertyAddress_UntransformedWhenAsked()
        Dim layer = Guid.NewGuid()
        m_Site.Sql("insert into T_LIEGENSCHAFT values ('LG0001', 'WK Nord', '12345', 'Stadt', 'Weg', '1')")
        m_Site.Sql("insert into fmsProjectWebPlanLayerAdditional values (@p0, 'Pumpen')", layer)
        m_Site.Sql("insert into fmsProjectWebPlanLayerAdditionalParams values (@p1, @p0, 'HidFilter', '@INV-PUMPE;@INV-X'), (@p2, @p0, 'TransformViewInfo', 'False')", layer, Guid.NewGuid(), Guid.NewGuid())
        Dim result = CType(Read($"dox/GetWebPlanFeatureLayerDOX?projectId=1&{Doku}&layerGuids={layer}"), JObject)
        Dim pump = result(layer.ToString())(P1)
        Assert.Equal({"5", "5", "WK Nord", "12345 Stadt Weg 1", ""}, {pump("x"), pump("y"), pump("AdditionlData")("Wirtschaftskoerper"), pump("AdditionlData")("Adresse"), pump("raumID")}.Select(Function(v) v.ToString()))
        Assert.Single(result(layer.ToString()))
    End Sub
    <Fact>
    Public Sub FullName_OfTheHid_Or204()
        m_Site.Sql("insert into TORTERIO_DOX.PIDX_FULLNAMES values (@p0, 'EG / Pumpe', 2)", P1)
        Assert.Equal("EG / Pumpe", Read("dox/GetPIDXFullName?hid=" & P1)("FULLNAME").ToString())
        Assert.Equal(HttpStatusCode.NoContent, Call_("dox/GetPIDXFullName?hid=X").StatusCode)
    End Sub

    <Fact>
    Public Sub Buttons_ActiveAssignmentsOfTheHidInTheRange_PendingFirst_WithTheClosedOrder()
        Dim range = Guid.NewGuid().ToString()
        m_Site.Sql("insert into TORTERIO_DOX.MT_ASSIGN (ASSIGN_UID, PIDX_UID, NAME, MA_RANGES_IDS) values (@p0, @p3, 'Wartung', null), (@p1, @p3, 'Prüfung', @p4), (@p2, @p3, 'Alt', null)",
                   Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid(), E1, range)
        m_Site.Sql("insert into TORTERIO_DOX.OT_MT_ASSIGN_DEACT select PIDX_UID, ASSIGN_UID from TORTERIO_DOX.MT_ASSIGN where NAME = 'Alt'")
        m_Site.Sql("insert into TORTERIO_DOX.MT_INSTANCES (ASSIGN_UID, PIDX_HID, ATV_AUFTRAGSNUMMER, STATE, CRUID, CRDAT) select ASSIGN_UID, @p0, 'A-1', 0, 70, '2024-01-01' from TORTERIO_DOX.MT_ASSIGN where NAME = 'Prüfung'", P1)
        m_Site.Sql("insert into ATV_Status (StatusNum, ClosedState) values (90, 1); insert into ATV_Auftrag (Auftragsnummer, StatusNum, chuid, chdat) values ('A-1', 90, 70, '2024-03-05 08:30:00')")
        Dim all = Read("dox/GetButtonsForHID?hid=" & P1 & "&range=" & Guid.Empty.ToString())("table")
        Assert.Equal({"Prüfung:1", "Wartung:0"}, all.Select(Function(b) b("NAME").ToString() & ":" & b("ATV_IS_CLOSED").ToString()))
        Assert.Equal("Der Auftrag A-1 wurde am 05.03.2024 08:30:00 von User dox auf einen abgeschlossenen Status gesetzt.", all(0)("ATV_INFO_TEXT").ToString())
        Assert.Equal("Prüfung", Read($"dox/GetButtonsForHID?hid={P1}&range={range}")("table").Single()("NAME").ToString())
        Assert.Equal("Wartung", Read($"dox/GetButtonsForHID?hid={P1}&range=00000000-0000-0000-0000-000000009999")("table").Single()("NAME").ToString())
    End Sub

    <Fact>
    Public Sub Details_FixedFieldsConvertedAndLinked_DynamicFieldsWhenSet_403ForHidsOfNoAppSpace()
        m_Site.Sql("insert into TORTERIO_DOX.TYPE_TABLE_FIELDS values ('OT_WI_COMMON', 'GeraeteVerantwortlicher_PNR', 'Verantwortlich', 'TORTERIO.BLL.PersonNameConverter')")
        m_Site.Sql("insert into TORTERIO_DOX.PIDX_ASSIGN_TYPES values ('00000000-0000-0000-0004-000000000001', 'HID2ROOM'); insert into TORTERIO_DOX.PIDX_ASSIGNS values ('00000000-0000-0000-0004-000000000001', @p0, @p1)", P1, R1)
        m_Site.SetConfig("RKVView_WebURL", "https://fm/")
        Dim details = Read($"dox/GetDetailsForHID?hid={P1}@1")
        Assert.Equal({"Pumpe", "S1", "P-7", "Grundfos", "Anna Alt", New Date(2020, 5, 4).ToShortDateString(), "Büro (0.01)", "https://fm/PlanView?project=1&selectId=" & R1, "https://fm/PlanView?project=2&selectId=" & P1},
                     {"NAME", "SERIALNR", "PRUEFNUMMER", "Hersteller", "GeraeteVerantwortlicher_PNR", "Inbetriebname", "HID2ROOM", "HID2ROOM_LINK", "VERORTUNG_LINK"}.Select(Function(k) details("data")(k).ToString()))
        Assert.Equal("Prüf- und Wartungsnummer", details("display")("PRUEFNUMMER").ToString())
        Assert.Null(details("data")("HID"))
        Assert.Equal("{}", details("docs").ToString())
        m_Site.SetConfig("DOX_GetDetailsForHID_Dynamic", "true")
        Assert.Equal(P1, Read("dox/GetDetailsForHID?hid=" & P1)("data")("HID").ToString())
        m_Site.SetConfig("DOX_GetDetailsForHID_Dynamic", "false")
        Assert.Equal(HttpStatusCode.Forbidden, Call_("dox/GetDetailsForHID?hid=LG02-GB01-EG01-P2").StatusCode)
    End Sub

    <Fact>
    Public Sub SetAtvAbgeschlossen_AddsTheCommentAndSetsTheAreasClosedState_FalseWithoutOrder()
        m_Site.Sql("insert into ATV_Bereich values (2, 'Wartung', 'Wartung', 80, 85); insert into ATV_Auftrag (ID, Auftragsnummer, Bereich, TechBemerkung) values (50, 'A-50', 2, 'alt')")
        m_Site.Sql("insert into ATV_Auftrag_Zuw values (50, 'MTID', '5')")
        Assert.Equal("true", Read("dox/SetAtvAbgeschlossen", body:="{""insId"":5,""kommentar"":""erledigt"",""hasMangel"":true}").ToString().ToLower())
        Dim order = m_Site.Sql("select TechBemerkung, StatusNum, chuid from ATV_Auftrag where ID = 50").Rows(0)
        Assert.Equal({"alt" & vbCrLf & "erledigt", "85", "70"}, order.ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal("false", Read("dox/SetAtvAbgeschlossen", body:="{""insId"":6,""kommentar"":"""",""hasMangel"":false}").ToString().ToLower())
    End Sub

    <Fact>
    Public Sub Maintenance_RangesWithAllAndNone_ClosingOnlyWithoutOrder_AndTheOrdersPositions()
        Dim assign = Guid.NewGuid()
        m_Site.Sql("insert into TORTERIO_DOX.MT_RANGES values (@p0, 'Halle')", Guid.NewGuid())
        Dim ranges = Read("dox/GetWartungsRanges")("table")
        Assert.Equal({"Alle anzeigen", "Ohne Bereichszuweisung", "Halle"}, ranges.Select(Function(r) r("NAME").ToString()))
        Assert.Equal("00000000-0000-0000-0000-000000009999", ranges(1)("ID").ToString())
        Assert.Equal("true", Read("dox/GetDoAbschliessenWartung?assignUID=" & assign.ToString()).ToString().ToLower())
        m_Site.Sql("insert into ATV_Auftrag_Zuw values (60, 'MTASSIGNUID', @p0); insert into ATV_Auftrag (ID, Auftragsnummer, Kurztitel, ParentID) values (61, 'A-61', 'Filter', 60)", assign)
        m_Site.Sql("insert into ATV_Einheit values (1, 'h'); insert into ATV_Aufwand_Typ values (1, 'Arbeit'); insert into ATV_Aufwand (AuftragID, EinheitID, Typ) values (61, 1, 1)")
        Assert.Equal("false", Read("dox/GetDoAbschliessenWartung?assignUID=" & assign.ToString()).ToString().ToLower())
        Dim position = Read("dox/GetWartungsAuftragsPositionen?assignUID=" & assign.ToString())("table").Single()
        Assert.Equal({"A-61", "Filter", "h", "Arbeit"}, {"Auftragsnummer", "Kurztitel", "Einheit", "Typbezeichnung"}.Select(Function(k) position(k).ToString()))
    End Sub

    <Fact>
    Public Sub Anlagen_PositionsOfAssignedElementsOnly()
        Assert.Equal({P1}, Read("dox/GetAnlagen?viewInfoJSON=x")("table").Select(Function(r) r("HID").ToString()))
    End Sub

    <Fact>
    Public Sub InventarListe_ScanStatusByRoom_RoomsWithoutPropertyRightDropOut()
        Dim scan = Guid.NewGuid()
        m_Site.Sql("insert into TORTERIO_DOX.OT_INVENTAR (UID, HID, Inventarnummer) values (@p0, 'LG01-GB01-EG01-I1', 'INV-1'), (@p1, 'LG01-GB01-EG01-I2', 'INV-2'), (@p2, 'LG02-GB01-EG01-I3', 'INV-3')", I1, Guid.NewGuid(), Guid.NewGuid())
        m_Site.Sql("insert into TORTERIO_DOX.PIDX_ASSIGNS values ('BA1843A6-66B5-42FA-B232-005B224181C7', 'LG01-GB01-EG01-I1', @p0), ('BA1843A6-66B5-42FA-B232-005B224181C7', 'LG01-GB01-EG01-I2', @p0),
            ('BA1843A6-66B5-42FA-B232-005B224181C7', 'LG02-GB01-EG01-I3', 'LG02-GB01-EG01-R9')", R1)
        m_Site.Sql("insert into TORTERIO_DOX.PIDX_SCANS values (@p0, 'LG01-GB01-EG01-I1', @p1); insert into T_FM_SEC_POLICY values (70, 'Liegenschaftsmanagement', 'LG01-G', 1, 0, 200)", scan, R1)
        Dim list = Read($"dox/GetInventarListe?standort={R1}&scanUID={scan}")("table")
        Assert.Equal({"INV-1:2", "INV-2:0"}, list.Select(Function(r) r("Inventarnummer").ToString() & ":" & r("ScanStatus").ToString()).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub TuerSNR_FirstRoomOfTheDoorNumberTheUserMayReadInInventories()
        Assert.Equal("""""", Call_("dox/GetTuerSNR?tuersnr=0.01").Content.ReadAsStringAsync().Result)
        m_Site.Sql("insert into T_FM_SEC_POLICY values (70, 'Inventarmanagement', 'LG02', 1, 0, 200)")
        Assert.Equal("LG02-GB01-EG01-R9", Read("dox/GetTuerSNR?tuersnr=0.01").ToString())
    End Sub
    Private Function AddInventory(comment As String, userId As Integer) As Guid
        Dim id = Guid.NewGuid()
        m_Site.Sql("insert into TORTERIO_DOX.PIDX_INVENTORY_HEADER (INVENTORY_UID, APPSPACE_UID, STATE, COMMENT, CRUID, CRDAT) values (@p0, @p1, 10, @p2, @p3, '2024-01-01')", id, Inv, comment, userId)
        Return id
    End Function

    <Fact>
    Public Sub Inventory_OwnListed_CheckedOutUploadedAndClosed_ChangesWrittenIntoTheElement()
        Dim inventory = AddInventory("Haus A", 70), element = Guid.NewGuid()
        AddInventory("Fremd", 71)
        m_Site.Sql("insert into TORTERIO_DOX.PIDX_INVENTORY_ELEMENTS (INVENTORY_ELEMENT_UID, INVENTORY_UID, PIDX_UID, CRUID, CRDAT) values (@p0, @p1, @p2, 70, '2024-01-01')", element, inventory, I1)
        Dim listed = Read("dox/GetAvailableInventuren")("table").Select(Function(r) r("COMMENT").ToString())
        Assert.Contains("Haus A", listed)
        Assert.DoesNotContain("Fremd", listed)
        Assert.Equal("{""logView"":true,""editInvs"":true,""createKurz"":true}", Read("dox/GetInventurViews").ToString(Newtonsoft.Json.Formatting.None))
        Dim checkout = Read("dox/GetInventurCheckout?invUID=" & inventory.ToString())
        Dim checkoutId = checkout("checkoutId").Value(Of Integer)
        Assert.Equal("Stuhl", checkout("data")("pidx_inventory_elements")(0)("PIDX_NAME").ToString())
        Assert.True(Read("dox/GetInventarCheckInPossible?checkoutId=" & checkoutId).Value(Of Boolean))
        Assert.Equal("User dox", Read("dox/GetInventurCheckedOutUsers?invUID=" & inventory.ToString())("table").Single()("Name").ToString())
        Dim change = $"{{""inventory_element_uid"":""{element}"",""key"":""pidx:name"",""row_id"":""{Guid.NewGuid()}"",""value"":""Sessel"",""value_date"":""2024-02-01T10:00:00"",""isChange"":true}}"
        Assert.Equal("Erfolg!", Read("dox/UploadInventarChanges", body:=$"{{""checkoutId"":{checkoutId},""changes"":[{change}]}}").ToString())
        Dim log = Read("dox/GetInventurLog")
        Assert.False(log("isAdmin").Value(Of Boolean))
        Assert.NotEqual(JTokenType.Null, log("logs").Single(Function(l) l("INVENTORY_UID").ToString() = inventory.ToString())("End_Date").Type)
        Assert.True(Read("dox/CloseInventur?invUID=" & inventory.ToString()).Value(Of Boolean))
        Assert.Equal("Sessel", m_Site.Sql("select NAME from TORTERIO_DOX.PIDX where UID = @p0", I1).Rows(0)(0))
        Assert.Equal(20, CInt(m_Site.Sql("select STATE from TORTERIO_DOX.PIDX_INVENTORY_HEADER where INVENTORY_UID = @p0", inventory).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Inventory_EachRefusedWithoutTheAppSpacesCommands()
        Dim inventory = AddInventory("Gesperrt", 71).ToString()
        Assert.Equal(HttpStatusCode.NoContent, Call_("dox/GetAvailableInventuren", "fremd").StatusCode)
        Assert.Equal("{""logView"":false,""editInvs"":false,""createKurz"":false}", Read("dox/GetInventurViews", "fremd").ToString(Newtonsoft.Json.Formatting.None))
        Assert.Equal("{}", Read("dox/GetInventurLog", "fremd").ToString())
        Assert.Equal("{}", Read("dox/GetInventarAuswahlDaten", "fremd").ToString())
        Assert.Equal(-1, Read("dox/GetInventurCheckout?invUID=" & inventory, "fremd")("checkoutId").Value(Of Integer))
        Assert.False(Read("dox/CloseInventur?invUID=" & inventory, "fremd").Value(Of Boolean))
        Assert.False(Read("dox/CancelInventur?invUID=" & inventory, "fremd").Value(Of Boolean))
        Assert.Equal(HttpStatusCode.InternalServerError, Call_("dox/GetInventurCheckedOutUsers?invUID=" & inventory, "fremd").StatusCode)
        Assert.Equal(HttpStatusCode.InternalServerError, Call_("dox/UploadInventarChanges", "fremd", "{""checkoutId"":1,""changes"":[]}").StatusCode)
        Assert.Equal(HttpStatusCode.InternalServerError, Call_("dox/UploadKurzInventur", "fremd", "{""header"":{},""elements"":[],""data"":[]}").StatusCode)
        Assert.Equal(10, CInt(m_Site.Sql("select STATE from TORTERIO_DOX.PIDX_INVENTORY_HEADER where INVENTORY_UID = @p0", inventory).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ShortInventoryUploadedClosed_InventoryCancelled_CheckoutCancelled_DefaultsKept_ChoicesListed()
        Dim kurz = Guid.NewGuid(), element = Guid.NewGuid()
        Dim body = $"{{""header"":{{""inventory_uid"":""{kurz}"",""comment"":""Kurz"",""date_beginn"":""2024-03-01T00:00:00""}},""elements"":[{{""inventory_element_uid"":""{element}"",""inventory_uid"":""{kurz}"",""crdat"":""2024-03-01T00:00:00"",""scanned_date"":""20240301120000""}}],""data"":[]}}"
        Assert.Equal("Erfolg!", Read("dox/UploadKurzInventur", body:=body).ToString())
        Assert.Equal("20 " & Inv, String.Join(" ", m_Site.Sql("select STATE, APPSPACE_UID from TORTERIO_DOX.PIDX_INVENTORY_HEADER where INVENTORY_UID = @p0", kurz).Rows(0).ItemArray))
        Assert.Equal(New Date(2024, 3, 1, 12, 0, 0), m_Site.Sql("select SCANNED_DATE from TORTERIO_DOX.PIDX_INVENTORY_ELEMENTS where INVENTORY_ELEMENT_UID = @p0", element).Rows(0)(0))
        Dim cancelled = AddInventory("Abbruch", 70)
        Assert.True(Read("dox/CancelInventur?invUID=" & cancelled.ToString()).Value(Of Boolean))
        Assert.Equal(30, CInt(m_Site.Sql("select STATE from TORTERIO_DOX.PIDX_INVENTORY_HEADER where INVENTORY_UID = @p0", cancelled).Rows(0)(0)))
        m_Site.Sql("insert into TORTERIO_DOX.PIDX_INVENTORY_CHECKOUT (INVENTORY_UID, UID, DATE_CHECKOUT) values (@p0, 70, '2024-01-01')", cancelled)
        Dim checkoutId = CInt(m_Site.Sql("select max(AutoID) from TORTERIO_DOX.PIDX_INVENTORY_CHECKOUT").Rows(0)(0))
        Assert.True(Read("dox/CancelInventarCheckout?checkoutId=" & checkoutId).Value(Of Boolean))
        Assert.False(Read("dox/CancelInventarCheckout?checkoutId=0").Value(Of Boolean))
        Assert.False(Read("dox/GetInventarCheckInPossible?checkoutId=" & checkoutId).Value(Of Boolean))
        Assert.True(Read("dox/SetInventarDefaults?kostenstelle=K1&raumzuweisung=" & R1 & "&standort=S&overwrite=false").Value(Of Boolean))
        Assert.Equal("{""kostenstelle"":""K1"",""raumzuweisung"":""" & R1 & """,""standort"":""S"",""overwrite"":false}", Read("dox/GetInventarDefaults").ToString(Newtonsoft.Json.Formatting.None))
        m_Site.Sql("insert into T_KOSTEN values ('K1', 'Bau', '2999-01-01'), ('K0', 'Alt', '2000-01-01')")
        Dim choices = Read("dox/GetInventarAuswahlDaten")
        Assert.Equal({"", "K1 - Bau"}, choices("t_kosten").Select(Function(k) k("NAME").ToString()))
        Assert.Equal({"@INV-PUMPE"}, choices("pidx_inv_templates").Select(Function(k) k("HID").ToString()))
        Assert.Contains(R1, choices("qrr_raum").Select(Function(k) k("RKV_ID").ToString()))
    End Sub
    <Fact>
    Public Sub StockTaking_QuantitiesEnteredThenChanged_FilteredByEntry_ClosedHeadersHidden_NothingWithoutRight()
        Dim header = Guid.NewGuid(), item = Guid.NewGuid()
        m_Site.Sql("insert into T_FM_SEC_POLICY values (70, 'InventarmanagementLagerInventur', null, 1, 1, 200)")
        m_Site.Sql("insert into DI.API_In_PVA_FINVHeader values (@p0, 'I-1', '2024-02-01', 10); insert into DI.API_In_PVA_FINVItem values (@p1, @p0, 'M1', ' 5 '), (@p2, @p0, 'M2', '3')", header, item, Guid.NewGuid())
        Assert.True(Read("dox/GetLagerInventurRechte").Value(Of Boolean))
        Assert.True(Read("dox/GetShowLagerinventur").Value(Of Boolean))
        Assert.Equal({"I-1"}, Read("dox/GetLagerInventurHeader?showClosed=false")("table").Select(Function(h) h("IBLNR").ToString()))
        Assert.Equal(1, Read($"dox/SaveLagerInventurMenge?itemUID={item}&menge=4.5").Value(Of Integer))
        Assert.Equal(1, Read($"dox/SaveLagerInventurMenge?itemUID={item}&menge=6.5").Value(Of Integer))
        Dim entered = Read($"dox/GetLagerInventurDaten?headerUID={header}&filterEingegebene=true")("table").Single()
        Assert.Equal({"M1", "6.5", "5"}, {"MATNR", "ERFMG_NEU", "ERFMG"}.Select(Function(k) entered(k).ToString()))
        Assert.Equal({"M2"}, Read($"dox/GetLagerInventurDaten?headerUID={header}&filterEingegebene=false")("table").Select(Function(r) r("MATNR").ToString()))
        Assert.Equal(2, Read($"dox/GetLagerInventurDaten?headerUID={header}")("table").Count())
        Assert.Equal(1, Read("dox/CloseLagerinventur?headerUID=" & header.ToString()).Value(Of Integer))
        Assert.Empty(Read("dox/GetLagerInventurHeader?showClosed=false")("table"))
        Assert.Single(Read("dox/GetLagerInventurHeader?showClosed=true")("table"))
        Assert.False(Read("dox/GetShowLagerinventur", "fremd").Value(Of Boolean))
        Assert.Equal(HttpStatusCode.NoContent, Call_("dox/GetLagerInventurHeader?showClosed=true", "fremd").StatusCode)
        Assert.Equal(HttpStatusCode.InternalServerError, Call_($"dox/SaveLagerInventurMenge?itemUID={item}&menge=1", "fremd").StatusCode)
    End Sub

    <Fact>
    Public Sub StartMaintain_AddsAPendingInstanceOnAnAssignedHid_NotASecond_NotOnOthers()
        Dim assign = Guid.NewGuid()
        m_Site.Sql("insert into TORTERIO_DOX.MT_ASSIGN (ASSIGN_UID, PIDX_UID, NAME) values (@p0, @p1, 'Start')", assign, I1)
        Dim start = Function(hid As String) Call_($"doxWI/StartMaintain?pidxHID={hid}&assignUid={assign}&dateRemind=2024-05-01&dateMaintain=2024-06-01")
        Dim insId = CInt(start(Stuhl).Content.ReadAsStringAsync().Result)
        Dim instance = m_Site.Sql("select PIDX_HID, STATE, SOURCE, CRUID, DATE_MAINTAIN from TORTERIO_DOX.MT_INSTANCES where INS_ID = @p0", insId).Rows(0)
        Assert.Equal({Stuhl, "0", "MAN", "70", New Date(2024, 6, 1).ToString()}, instance.ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal(HttpStatusCode.NoContent, start(Stuhl).StatusCode)
        Assert.Equal(HttpStatusCode.NoContent, start("LG02-GB01-EG01-P2").StatusCode)
        Assert.Equal(insId, Read($"dox/GetButtonsForHID?hid={Stuhl}&range=" & Guid.Empty.ToString())("table").Single()("INS_ID").Value(Of Integer))
    End Sub

    Private Const Laptop As String = "LG01-GB01-EG01-C1"
    Private Const Batch As String = "ba000000-0000-0000-0000-000000000001"

    Private Sub AddDevice()
        If m_Site.Sql("select id from TORTERIO_DOX.OT_IT_Geraete_Bestaetigung_Log").Rows.Count > 0 Then Return
        Dim uid = Guid.NewGuid()
        m_Site.Sql("insert into TORTERIO_DOX.PIDX (UID, HID, NAME, SERIALNR) values (@p0, @p1, 'Laptop', 'SN9'); insert into TORTERIO_DOX.OT_IT_KOMPONENTE (UID, HID, Abteilung) values (@p0, @p1, 'IT')", uid, Laptop)
        m_Site.Sql("insert into TORTERIO_DOX.OT_IT_Geraete_Bestaetigung_Log (pidx_hid, batchid, bestaetigt_von_pnr, bestaetigt_status, CRDAT) values (@p0, @p1, 'P70', 0, '2024-01-01'), (@p0, null, 'P70', 1, '2023-01-01')", Laptop, Batch)
        m_Site.Sql("insert into TORTERIO_DOX.OT_IT_Geraete_Bestaetigung_Massenaussendung_Log values (@p0, '2024-01-02', '<p><Abteilungen>IT</Abteilungen><Personalbereich>B1</Personalbereich><Personalteilbereich>T1</Personalteilbereich></p>')", Batch)
        m_Site.Sql("insert into T_telvz_vwMitarbeiterErw values ('P70', 'anna@fm.de', null, '0170'); insert into T_FM_SEC_POLICY values (70, 'DOXInventar_GeräteBestätigung', null, 1, 1, 50)")
    End Sub

    <Fact>
    Public Sub GeraeteWeb_OfTheUserOrTheWebLinksPerson_CheckedByTheConfiguredProcedure_ExpiredPersonsFlagged()
        AddDevice()
        Dim token = Function(pnr As String) m_Site.Sql("select UID from T_FMS_Person where PNR = @p0", pnr).Rows(0)(0).ToString()
        Dim devices = Function(url As String, user As String) Read("doxInv/GeraeteWeb" & url, user)("table")
        Assert.Equal({"Laptop:" & Batch & ":0"}, devices("", "dox").Select(Function(d) d("NAME").ToString() & ":" & d("batchid").ToString() & ":" & d("bestaetigt_status").ToString()))
        Assert.Equal("Laptop", devices($"?userToken={token("P70")}&batchId={Batch}", Nothing).Single()("NAME").ToString())
        Assert.Equal(HttpStatusCode.NoContent, Call_("doxInv/GeraeteWeb", Nothing).StatusCode)
        Assert.True(devices($"?userToken={token("P71")}&batchId={Batch}", "dox").Single()("Expired").Value(Of Boolean))
        m_Site.SetConfig("DOXInv_WinAuthProcedure", "dbo.spDOXInv_WinAuth")
        Assert.Equal("Laptop", devices("", "dox").Single()("NAME").ToString())
        Assert.Equal(HttpStatusCode.NoContent, Call_($"doxInv/GeraeteWeb?userToken={token("P70")}&batchId={Batch}", Nothing).StatusCode)
        m_Site.SetConfig("DOXInv_WinAuthProcedure", "")
    End Sub

    <Fact>
    Public Sub DeviceConfirmation_ConfirmedByUserOrLink_InHistory_ListsForAdminsOnly_MailingsAndPersonInfo()
        AddDevice()
        Assert.False(Read($"doxInv/ConfirmGeraetWeb?batchId={Batch}&device_status=2&hid={Laptop}", Nothing).Value(Of Boolean))
        Assert.True(Read($"doxInv/ConfirmGeraetWeb?batchId={Batch}&device_status=2&hid={Laptop}").Value(Of Boolean))
        Dim history = Read("doxInv/GetDeviceHistory?hid=" & Laptop, Nothing)("table")
        Assert.Equal({"2:Anna Alt:Laptop", "1:Anna Alt:Laptop"}, history.Select(Function(h) h("bestaetigt_status").ToString() & ":" & h("IDENT").ToString() & ":" & h("NAME").ToString()))
        Assert.NotEqual("", history(0)("Bestaetigt_am_formatted").ToString())
        Dim device = Read("doxInv/GetIndividualDevices")("table").Single()
        Assert.Equal({"Laptop", "Anna Alt", "IT", "2", Batch}, {"NAME", "IDENT", "Abteilung", "bestaetigt_status", "batchid"}.Select(Function(k) device(k).ToString()))
        Assert.Equal(HttpStatusCode.Forbidden, Call_("doxInv/GetIndividualDevices", "fremd").StatusCode)
        Assert.Equal({"Alle", "02.01.2024 - ITB1T1"}, Read("doxInv/GetComponentConfirmationBroadcast")("table").Select(Function(b) b("beschr").ToString()))
        Assert.Equal("anna@fm.de", Read("doxInv/PersonenInformation?pnr=P70")("table").Single()("Email").ToString())
    End Sub
End Class
