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
End Class
