Imports Newtonsoft.Json.Linq

''' <summary>
''' plan/, ifc/ and services/: the project tree, web plans with their geometry, rooms, defects, cameras and properties,
''' IFC tiles and the room list, and the read right on the tree they rest on.
''' </summary>
Public Class PlanTests
    Implements IClassFixture(Of TestSite)

    ''' <summary>
    ''' View info stored with every web plan and passed to GetCadPointForWebPlanCoordinate. The
    ''' expected plan coordinates in these tests fit x = (cadX − centerX) / pixelWidth + viewWidth /
    ''' 2 and y = (cadY − centerY) / pixelWidth + viewHeight / 2. For example, CAD (0, 0) gives (−10
    ''' + 50, −10 + 40) = (40, 30), and the point (5, 5) gives (50, 40).
    ''' </summary>
    Private Const ViewJson As String = "{""pixelWidth"":0.5,""viewWidth"":100,""viewHeight"":80,""centerX"":5,""centerY"":5}"
    ''' <summary>
    ''' Room keys below the EG floor (project 4, RKV_KEY LG01-GB01-EG01). GetProjectIdByRkvId
    ''' resolves R2 to 4, and both rooms have an outline on eg.dwg.
    ''' </summary>
    Private Const R1 As String = "LG01-GB01-EG01-R001"
    Private Const R2 As String = "LG01-GB01-EG01-R002"
    ''' <summary>
    ''' xUnit shares one TestSite across every test of the class, so database rows and config values
    ''' set by one test stay visible to the others.
    ''' </summary>
    Private ReadOnly m_Site As TestSite

    ''' <summary>
    ''' xUnit builds a new instance for each test, but the site is shared. The seed therefore runs
    ''' once, and user 50's row is the marker for it.
    ''' </summary>
    Public Sub New(site As TestSite)
        m_Site = site
        If site.Sql("select Id from ixUser where Id = 50").Rows.Count > 0 Then Return
        site.AddUser(50, "planer")
        site.AddUser(51, "gast")
        ' The columns are not named, so the values must follow the table's column order. The
        ' planer gets 1, 1 on the whole tree. The gast gets 0, 0 on the whole tree and 1, 0 only
        ' on LG01-GB01, so only the Haus A branch stays readable for 51.
        site.Sql("insert into T_FM_SEC_POLICY values (50, 'FMSBaum', null, 1, 1, 50), (51, 'FMSBaum', null, 0, 0, 200), (51, 'FMSBaum', 'LG01-GB01', 1, 0, 200)")
        ' NameSort, not ID, decides the order: Haus A ('1') comes before Haus B ('2'). OG has no
        ' plan row for its own ID, but its DWF column names P\og.dwf. EG B is the only floor under
        ' Haus B.
        site.Sql("insert into fmsProject (ID, ParentId, Name, NameSort, RKV_KEY, DWF) values (1, 0, 'Root', '0', 'R', null), (2, 1, 'Haus B', '2', 'LG01-GB02', null),
            (3, 1, 'Haus A', '1', 'LG01-GB01', null), (4, 3, 'EG', '1', 'LG01-GB01-EG01', null), (5, 3, 'OG', '2', 'LG01-GB01-OG01', 'P\og.dwf'), (6, 2, 'EG B', '1', 'LG01-GB02-EG01', null)")
        Dim plan = "insert into fmsProjectWebPlan (PLAN_ID, PROJECT_ID, DWF_NAME, DWG_NAME, VIEW_INFO, CRDAT, END_DATE) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6)"
        ' Project 4 (EG) gets a current plan, since END_DATE is null. Its DWG_NAME links it to the
        ' room and geometry rows on D:\cad\eg.dwg.
        site.Sql(plan, Guid.NewGuid(), 4, "P\eg.dwf", "D:\cad\eg.dwg", ViewJson, New Date(2024, 3, 1), DBNull.Value)
        ' Project 99 is not in the tree. OG still shows as having a plan because this row's
        ' DWF_NAME equals OG's DWF column.
        site.Sql(plan, Guid.NewGuid(), 99, "P\og.dwf", "D:\cad\og.dwg", ViewJson, New Date(2024, 3, 2), DBNull.Value)
        site.Sql(plan, Guid.NewGuid(), 6, "P\b.dwf", "D:\cad\b.dwg", ViewJson, New Date(2024, 3, 3), DBNull.Value)
        ' Haus A's plan has an END_DATE, so Haus A is not marked and asking for its features
        ' answers 404.
        site.Sql(plan, Guid.NewGuid(), 3, "P\a.dwf", "D:\cad\a.dwg", ViewJson, New Date(2024, 3, 4), New Date(2024, 4, 1))
        ' R001 is an L: its bounding box holds (7, 7), the room does not.
        site.Sql("insert into rkv.T_ITEMS_AREA (ID, RKV_ID, DWG_NAME, GEOM_BIN, END_DATE) values (11, @p0, 'D:\cad\eg.dwg', @p1, null), (12, @p2, 'D:\cad\eg.dwg', @p3, null)",
                 R1, Wkb(3, 0, 0, 10, 0, 10, 4, 4, 4, 4, 10, 0, 10, 0, 0), R2, Wkb(3, 10, 0, 20, 0, 20, 10, 10, 10, 10, 0))
        ' Seeds geometry for trades (GEWERK_ID) 1 and 2 on the EG drawing. Only the first two rows
        ' are expected among trade 1's current features.
        Dim geom = "insert into rkv.qrr_geom (ID, RKV_ID, GEWERK_ID, DWG_NAME, GEOM_TYPE, GEOM_BIN, END_DATE) values (@p0, @p1, @p2, 'D:\cad\eg.dwg', @p3, @p4, @p5)"
        ' This is the 10 × 10 square of R1 as a full area. It becomes the plan ring
        ' [40,30]…[60,50] through the ViewJson mapping.
        site.Sql(geom, Guid.NewGuid(), R1, 1, "A", Wkb(3, 0, 0, 10, 0, 10, 10, 0, 10, 0, 0), DBNull.Value)
        ' The fixed GUID lets the test check the Key of a geometry with no room. The point is
        ' written big-endian so that byte order gets read as well.
        site.Sql(geom, New Guid("A1D1A1D1-0000-0000-0000-000000000002"), DBNull.Value, 1, "P", BigEndianPoint(5, 5), DBNull.Value)
        ' Belongs to trade 2, so a request for gewerkId=1 leaves it out.
        site.Sql(geom, Guid.NewGuid(), R2, 2, "P", Wkb(1, 1, 1), DBNull.Value)
        ' Belongs to trade 1 but has an END_DATE, so it is no longer current.
        site.Sql(geom, Guid.NewGuid(), R2, 1, "P", Wkb(1, 1, 1), New Date(2024, 1, 1))
        ' A current trade-1 line. The test still expects only two features, so it does not appear.
        site.Sql(geom, Guid.NewGuid(), DBNull.Value, 1, "L", Wkb(2, 0, 0, 1, 1), DBNull.Value)
    End Sub

    ''' <summary>
    ''' Builds little-endian WKB: the byte-order flag is 1, matching BinaryWriter's own
    ''' little-endian output, followed by the type number. Polygons (type 3) get a ring count of 1
    ''' and a point count of xy.Length \ 2, so a closed ring must repeat its first point. Other
    ''' types follow the type directly with the coordinates. For example, Wkb(1, 1, 1) is 1 + 4 + 16
    ''' = 21 bytes.
    ''' </summary>
    Private Shared Function Wkb(type As Integer, ParamArray xy As Double()) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(1))
        w.Write(type)
        If type = 3 Then
            w.Write(1)
            w.Write(xy.Length \ 2)
        End If
        For Each v In xy
            w.Write(v)
        Next
        Return ms.ToArray()
    End Function

    Private Shared Function BigEndianPoint(x As Double, y As Double) As Byte()
        ' Byte-order flag 0 marks big-endian. Reversing the output of BitConverter.GetBytes turns
        ' a little-endian host's bytes into big-endian for both the type and each coordinate,
        ' giving the same 21-byte layout as Wkb(1, x, y).
        Return {CByte(0)}.Concat(BitConverter.GetBytes(1).Reverse()).Concat(BitConverter.GetBytes(x).Reverse()).Concat(BitConverter.GetBytes(y).Reverse()).ToArray()
    End Function

    ''' <summary>
    ''' Sends a signed-in GET and asserts 200 before returning the body, so a refused call fails
    ''' here rather than inside JSON parsing.
    ''' </summary>
    Private Function Read(url As String, Optional user As String = "planer") As String
        Dim response = m_Site.Send(HttpMethod.Get, url, Nothing, m_Site.SignIn(user))
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Renders a tree node as its name, a "*" when treeitemtype is true, and its children in
    ''' parentheses, recursively. Children keep the order the server sent, so one string checks
    ''' membership, plan marks and sorting together.
    ''' </summary>
    Private Shared Function Names(node As JToken) As String
        Return node("name").ToString() & If(node("treeitemtype").Value(Of Boolean), "*", "") &
            If(node("childnodes").Any(), "(" & String.Join(",", node("childnodes").Select(AddressOf Names)) & ")", "")
    End Function

    <Fact>
    Public Sub ProjectTree_SortedWithWebPlanByIdOrDwf_AndSubtreeOfAKey()
        Dim tree = JObject.Parse(Read("api/plan/GetProjectTree"))
        Assert.Equal("Root(Haus A(EG*,OG*),Haus B(EG B*))", Names(tree("fmsBaum")))
        ' EG's webplandate is the CRDAT of project 4's plan row.
        Assert.Equal(New Date(2024, 3, 1), tree("fmsBaum")("childnodes")(0)("childnodes")(0)("webplandate").Value(Of Date))
        ' The subtree for a key is still wrapped in fmsBaum, with Haus A as its single child.
        Dim subtree = JObject.Parse(Read("api/plan/GetProjectTreeForRkvId?rkvId=LG01-GB01"))
        Assert.Equal("Haus A(EG*,OG*)", Names(subtree("fmsBaum")("childnodes").Single()))
    End Sub

    <Fact>
    Public Sub AboveGroupLevel100_ProjectsWithoutReadRightDropOut_AndTheirPlansAnswer403()
        ' Root remains as the ancestor of gast's readable branch, but Haus B and EG B drop out.
        Assert.Equal("Root(Haus A(EG*,OG*))", Names(JObject.Parse(Read("api/plan/GetProjectTree", "gast"))("fmsBaum")))
        ' Read asserts 200, because project 4 lies under LG01-GB01.
        Read("api/plan/GetWebFeaturesGeoJSON?projectId=4&gewerkId=1", "gast")
        Dim response = m_Site.Send(HttpMethod.Get, "api/plan/GetWebFeaturesGeoJSON?projectId=6&gewerkId=1", Nothing, m_Site.SignIn("gast"))
        Assert.Equal(HttpStatusCode.Forbidden, response.StatusCode)
        Dim body = JObject.Parse(response.Content.ReadAsStringAsync().Result)
        ' The 403 body carries responseId, which is the RequestId of the logged request. The log
        ' row records user 51, the function name in lower case, and the check that refused the
        ' request.
        Dim log = m_Site.Sql("select CRUID, WebFunction, ResponseReason from T_FM_LOG_WEB_Request where RequestId = @p0", CInt(body("responseId"))).Rows(0)
        Assert.Equal({"51", "getwebfeaturesgeojson", "IsUserAllowed"}, {log(0).ToString(), log(1).ToString(), log(2).ToString()})
    End Sub

    <Fact>
    Public Sub WebFeatures_AreTheCurrentGeometryOfTheTradeInPlanCoordinates_Or404WithoutCurrentPlan()
        ' Feature 0 is R1's area and feature 1 is the point. Coordinates are in plan units, not
        ' CAD units.
        Dim features = JObject.Parse(Read("api/plan/GetWebFeaturesGeoJSON?projectId=4&gewerkId=1"))("features")
        Assert.Equal("[[[40,30],[60,30],[60,50],[40,50],[40,30]]]", features(0)("geometry")("coordinates").ToString(Newtonsoft.Json.Formatting.None))
        Assert.Equal(R1, features(0)("properties")("Key").ToString())
        Assert.Equal("[50,40]", features(1)("geometry")("coordinates").ToString(Newtonsoft.Json.Formatting.None))
        ' A geometry without RKV_ID is keyed by its own GUID, in lower case.
        Assert.Equal("a1d1a1d1-0000-0000-0000-000000000002", features(1)("properties")("Key").ToString())
        ' Exactly two features: trade 2, the ended row and the line are all absent.
        Assert.Equal(2, features.Count())
        ' Project 3 has only an ended plan, so the answer is 404 rather than an empty list.
        Assert.Equal(HttpStatusCode.NotFound, m_Site.Send(HttpMethod.Get, "api/plan/GetWebFeaturesGeoJSON?projectId=3&gewerkId=1", Nothing, m_Site.SignIn("planer")).StatusCode)
    End Sub

    <Fact>
    Public Sub Floors_ProjectOfARoom_AndFotoOffsetInsertedThenUpdatedByUid()
        Dim floors = JObject.Parse(Read("api/plan/GetAlleStockWerkeById?projectId=4"))("table")
        ' Asking with EG's project ID gives the floors of its building, Haus A: EG and OG, in that
        ' order.
        Assert.Equal({"EG", "OG"}, floors.Select(Function(f) f("Name").ToString()))
        Assert.Equal("4", Read("api/plan/GetProjectIdByRkvId?rkvId=" & R2))
        ' Without a UID the call inserts a new offset row for DocId 77.
        Assert.Equal("true", Read("api/plan/SetFotoOffset?DocId=77&X=1.5&Y=2&Z=3"))
        Dim uid = m_Site.Sql("select UID from T_FM_BAUDOKU_OFFSET where DocId = 77").Rows(0)(0).ToString()
        ' With the UID of that row, the same call updates it instead of inserting.
        Read($"api/plan/SetFotoOffset?UID={uid}&DocId=77&X=4&Y=5&Z=6")
        ' Single() proves that the update added no second row.
        Dim row = m_Site.Sql("select X_OFFSET, Y_OFFSET, Z_OFFSET from T_FM_BAUDOKU_OFFSET where DocId = 77").Rows.Cast(Of DataRow).Single()
        Assert.Equal({4.0, 5.0, 6.0}, row.ItemArray.Select(Function(v) CDbl(v)))
    End Sub

    <Fact>
    Public Sub Properties_OfTheProvidersGroupedByCategory_WithEmptyDefaultsOnlyWhenAsked()
        ' Only rows of version 1 count, as the result shows: 'Berta' appears, while 'Alt' from
        ' version 2 does not.
        m_Site.Sql("insert into T_FM_VERSION values (1, 1), (2, 0)")
        m_Site.Sql("insert into T_FM_BELEGUNG values (@p0, 1, 'Berta'), (@p0, 2, 'Alt')", R1)
        m_Site.Sql("insert into T_FM_BELEGKOSTEN values (@p0, 1, 'K4711', 60), (@p0, 1, 'K4712', 40)", R1)
        m_Site.Sql("insert into Q_WEB_ROOMLIST values (@p0, 'Büro 1', 'Büro', 12.5), (@p1, 'Archiv 2', 'Archiv', 30)", R1, R2)
        m_Site.SetConfig("Baudoku_Eigenschaften", "false")
        ' With Baudoku_Eigenschaften off, the answer is an empty object even though data exists.
        Assert.Equal("{}", Read("api/plan/GetPropertiesTest?projectID=4"))

        m_Site.SetConfig("Baudoku_Eigenschaften", "true")
        m_Site.SetConfig("Eigenschaften_ShowEmpty", "false")
        Dim list = JArray.Parse(Read("api/plan/GetPropertiesInList?rkvID=" & R1))
        ' Categories arrive in the order Belegung, Kostenstellen, Fläche, and each value carries
        ' its Name and Value.
        Assert.Equal("Belegung: Person=Berta; Kostenstellen: K4711=60 K4712=40; Fläche: Nutzung=Büro Fläche=12.5",
                     String.Join("; ", list.Select(Function(c) c("Header").ToString() & ": " & String.Join(" ", c("Value").Select(Function(v) v("Name").ToString() & "=" & v("Value").ToString())))))
        ' R2 has only room-list data, so with ShowEmpty off it gets just the two Fläche entries.
        Assert.Equal(2, JObject.Parse(Read("api/plan/GetPropertiesTest?projectID=4"))(R2).Count())

        m_Site.SetConfig("Eigenschaften_ShowEmpty", "true")
        Dim room2 = JObject.Parse(Read("api/plan/GetPropertiesTest?projectID=4&rkvID=" & R2))(R2)
        ' ShowEmpty adds the missing Belegung and Kostenstellen categories as entries, after the
        ' Fläche ones.
        Assert.Equal({"Fläche", "Fläche", "Belegung", "Kostenstellen"}, room2.Select(Function(v) v("Category").ToString()))
        ' Those added entries carry a JSON null Value, not an empty string.
        Assert.Equal(JTokenType.Null, room2(2)("Value").Type)
    End Sub

    <Fact>
    Public Sub DefectsAndCameras_AreThoseInsideTheRoomsOutline()
        ' Defects at (2, 2), inside R1's L; at (7, 7), inside its bounding box but outside the L;
        ' and at (15, 5), inside R2. Only the first must count for R1.
        m_Site.Sql("insert into T_FM_BAUDOKU_MANGEL (MANGEL_UID) values (@p0), (@p1), (@p2); insert into T_FM_BAUDOKU_POSITION (MANGEL_UID, DWG_PATH, DWG_NAME, DWF_PATH, DWF_NAME, X, Y) values
            (@p0, 'D:\cad', 'eg.dwg', 'P', 'eg.dwf', 2, 2), (@p1, 'D:\cad', 'eg.dwg', 'P', 'eg.dwf', 7, 7), (@p2, 'D:\cad', 'eg.dwg', 'P', 'eg.dwf', 15, 5)", Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid())
        ' C1 at (2, 8) lies in the L's upright arm. C2 at (7, 7) lies in the cut-out corner. C3 is
        ' on another drawing, at a point that would otherwise be inside.
        m_Site.Sql("insert into rkv.T_ITEMS_360CAMS (RKV_ID, DWG_NAME, X, Y) values ('C1', 'D:\cad\eg.dwg', 2, 8), ('C2', 'D:\cad\eg.dwg', 7, 7), ('C3', 'D:\cad\og.dwg', 2, 2)")
        Dim defects = JObject.Parse(Read("api/plan/GetMangelByRkvId?rkvId=" & R1))("table")
        Assert.Equal({2.0}, defects.Select(Function(d) d("position_X").Value(Of Double)))
        Dim cams = JObject.Parse(Read("api/plan/Get360CamsByRkvId?rkvId=" & R1))("table")
        ' Each camera row also names the room it was matched to.
        Assert.Equal({"C1:" & R1}, cams.Select(Function(c) c("RKV_ID").ToString() & ":" & c("zu_raum_id").ToString()))
    End Sub

    <Fact>
    Public Sub Ifc_TilesUploadsModelsAndTheCadPointOfAPlanPoint()
        Dim streaming = Path.Combine(m_Site.Root, "Streaming")
        Directory.CreateDirectory(streaming)
        ' The tile for tileId "house.ifcbin-3" is read from Streaming\house-3.json under the site
        ' root, as the next assertions show.
        File.WriteAllText(Path.Combine(streaming, "house-3.json"), "{""t"":3}")
        m_Site.SetConfig("IFC_BetaEnabled", "true")
        ' The setting comes back as a JSON string, quotes included.
        Assert.Equal("""true""", Read("api/ifc/IsIfcEnabled"))
        Assert.Equal("{""t"":3}", Read("api/ifc/GetTile?tileId=house.ifcbin-3"))
        ' No house-4.json exists, so the answer is 404.
        Assert.Equal(HttpStatusCode.NotFound, m_Site.Send(HttpMethod.Get, "api/ifc/GetTile?tileId=house.ifcbin-4", Nothing, m_Site.SignIn("planer")).StatusCode)

        Dim modelId = Guid.NewGuid()
        ' Posts a multipart form with the model ID and a two-byte file whose bytes 65, 66 read as
        ' "AB".
        Dim upload = Function(name As String)
                         Dim tile As New ByteArrayContent({65, 66})
                         tile.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")
                         Dim content As New MultipartFormDataContent From {{New StringContent(modelId.ToString()), "ifcModelId"}, {tile, "filestream", name}}
                         Return m_Site.Send(HttpMethod.Post, "api/ifc/UploadTile", content, m_Site.SignIn("planer")).StatusCode
                     End Function
        Assert.Equal(HttpStatusCode.OK, upload("up-1.json"))
        Assert.Equal("AB", File.ReadAllText(Path.Combine(streaming, "up-1.json")))
        ' A name that climbs out of the Streaming folder is refused with 400.
        Assert.Equal(HttpStatusCode.BadRequest, upload("../up-2.json"))
        ' No file is written outside that folder either.
        Assert.False(File.Exists(Path.Combine(m_Site.Root, "up-2.json")))
        ' Only the accepted upload is registered for the model.
        Assert.Equal({"up-1.json"}, m_Site.Sql("select FILE_NAME from fmsProjectIfcModelFile where IFC_MODEL_ID = @p0", modelId).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))

        Dim ifcProject = Guid.NewGuid()
        ' Assigns the new IFC project to project 4, so models are found through the EG's ID.
        m_Site.Sql("insert into fmsProjectIfcProject values (@p0, 'P'); insert into fmsProjectIfcProjectAssign values (@p0, 4)", ifcProject)
        m_Site.Sql("insert into fmsProjectIfcModel values (@p0, @p2, 'arch', 'Architektur', 0), (@p1, @p2, 'tga', 'TGA', 1)", Guid.NewGuid(), Guid.NewGuid(), ifcProject)
        Dim models = JObject.Parse(Read("api/ifc/GetIfcStreamingConfigForProjectId?projectId=4"))("table")
        ' 'tga' comes before 'arch', the reverse of insertion order.
        Assert.Equal({"tga", "arch"}, models.Select(Function(m) m("NAME").ToString()))

        ' (10, 10) is the plan point [60, 50] of GetWebFeaturesGeoJSON.
        Dim point = JObject.Parse(Read("api/ifc/GetCadPointForWebPlanCoordinate?mangelCoordy=60&mangelCoordx=50&viewInfos=" & Uri.EscapeDataString(ViewJson)))
        Assert.Equal({10.0, 10.0}, {point("X").Value(Of Double), point("Y").Value(Of Double)})
    End Sub

    <Fact>
    Public Sub RoomsByFilter_WithItComponentsByTypeAndCostCentres_OnlyReadableRooms()
        ' PIDX_ASSIGNS rows using this GUID and the ...0051 one both tie each component to R005.
        ' Each component still appears only once in the result.
        Dim assign = "00000000-0000-0000-0004-000000000050"
        m_Site.Sql("insert into Q_WEB_ROOMLIST values ('LG01-GB01-EG01-R005', 'Lager 5', 'Lager', 8), ('LG01-GB02-EG01-R009', 'Lager 9', 'Lager', 9)")
        m_Site.Sql("insert into T_FM_VERSION values (3, 1), (4, 0)")
        ' K3 belongs to version 4, which is not active, so only K1 and K2 are expected.
        m_Site.Sql("insert into T_FM_BELEGKOSTEN values ('LG01-GB01-EG01-R005', 3, 'K1', 70), ('LG01-GB01-EG01-R005', 3, 'K2', 30), ('LG01-GB01-EG01-R005', 4, 'K3', 100)")
        For Each c In {"IT-Telefon-0815", "IT-Kriesenraeume-01", "IT-Telefon-0816"}
            Dim uid = Guid.NewGuid()
            ' The HID is written as both HID and NAME. The result shows it under Bezeichnung,
            ' grouped by a type taken from the HID.
            m_Site.Sql("insert into TORTERIO_DOX.PIDX (UID, HID, NAME) values (@p0, @p1, @p1); insert into TORTERIO_DOX.OT_IT_KOMPONENTE (UID, HID) values (@p0, @p1)", uid, c)
            m_Site.Sql("insert into TORTERIO_DOX.PIDX_ASSIGNS values (@p0, @p1, 'LG01-GB01-EG01-R005'), ('00000000-0000-0000-0004-000000000051', @p1, 'LG01-GB01-EG01-R005')", assign, c)
        Next
        Dim rooms = JArray.Parse(Read("api/services/SelectRoomsByFilter?liegID=LG01-GB01-EG01-R005&kategorie=Lager&bezeichnung=Lager 5"))
        Dim room = rooms.Single()
        Assert.Equal({"Krisenraeume:IT-Kriesenraeume-01", "Telefon:IT-Telefon-0815,IT-Telefon-0816"},
                     room("properties").Cast(Of JProperty).Select(Function(p) p.Name & ":" & String.Join(",", p.Value.Select(Function(k) k("Bezeichnung").ToString()))).OrderBy(Function(s) s))
        ' Percentages come back as doubles, so 70 is written 70.0.
        Assert.Equal("[{""kostenId"":""K1"",""prozent"":70.0},{""kostenId"":""K2"",""prozent"":30.0}]", room("kostenstellen").ToString(Newtonsoft.Json.Formatting.None))

        ' Empty liegID and bezeichnung leave those filters open, so only the category Lager
        ' restricts the rooms.
        Dim roomIds = Function(user As String) JArray.Parse(Read("api/services/SelectRoomsByFilter?liegID=&kategorie=Lager&bezeichnung=", user)).Select(Function(r) r("raumID").ToString()).OrderBy(Function(s) s)
        Assert.Equal({"LG01-GB01-EG01-R005", "LG01-GB02-EG01-R009"}, roomIds("planer"))
        ' The gast can read only LG01-GB01, so R009 under GB02 drops out.
        Assert.Equal({"LG01-GB01-EG01-R005"}, roomIds("gast"))
    End Sub
End Class
