Imports System.IO.Compression
Imports Newtonsoft.Json.Linq

''' <summary>
''' cloud/, baudoku/ and websync/: cloud documents, defects and their documents, 360° cameras, the Baudoku web sync.
''' </summary>
Public Class CloudTests
    Implements IClassFixture(Of TestSite)

    ''' <summary>A 1x1 PNG.</summary>
    Private Shared ReadOnly Png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg==")
    Private Const AppSpace As String = "cccccccc-0000-0000-0000-000000000001"
    Private ReadOnly m_Site As TestSite

    Public Sub New(site As TestSite)
        m_Site = site
        If site.Sql("select Id from ixUser where Id = 7").Rows.Count = 0 Then
            site.AddUser(7, "anna")
            site.AddUser(8, "bert")
            site.Sql("insert into T_DOC_CAT (CategoryId, Category) values (99, 'Fotos')")
            site.Sql("insert into T_DOC_WORDTOCAT (CategoryId, WID, Word) values (99, 1, 'Innen'), (99, 2, 'Aussen')")
            site.Sql("insert into TORTERIO_DOX.APPSPACES values (@p0, 'Cloud', 'Die Cloud'), ('cccccccc-0000-0000-0000-000000000002', 'Andere', null)", AppSpace)
            site.Sql("insert into TORTERIO_DOX.SEC_ASSIGN values (3, @p0, 'G1'), (3, @p0, 'G2'), (3, 'cccccccc-0000-0000-0000-000000000002', 'G3'), (1, '7', 'G1'), (1, '7', 'G2'), (1, '7', 'G3'),
                (130, 'G1', 'C1-'), (130, 'G2', 'C1-A'), (130, 'G3', 'C9-'), (2, '1', 'G1'), (2, '2', 'G2')", AppSpace)
            site.Sql("insert into TORTERIO_DOX.COMMAND values (1, 'Documents_Show'), (2, 'Documents_Add')")
            site.Sql("insert into T_FM_SEC_POLICY values (7, 'Baudokumentation', null, 1, 1, 100)")
        End If
    End Sub

    ' a form field as browsers send it, without content type
    Private Shared Function Field(value As String) As HttpContent
        Dim content As New StringContent(value)
        content.Headers.ContentType = Nothing
        Return content
    End Function

    Private Shared Function Form(fields As Object(), Optional file As Byte() = Nothing, Optional fileName As String = "a.png") As MultipartFormDataContent
        Dim result As New MultipartFormDataContent
        For i = 0 To fields.Length - 1 Step 2
            result.Add(Field(fields(i + 1).ToString()), fields(i).ToString())
        Next
        If file IsNot Nothing Then
            Dim content As New ByteArrayContent(file)
            content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")
            result.Add(content, "file", fileName)
        End If
        Return result
    End Function

    Private Function Post(url As String, content As HttpContent, Optional user As String = "anna") As HttpResponseMessage
        Return m_Site.Send(HttpMethod.Post, "api/" & url, content, m_Site.SignIn(user))
    End Function

    Private Function Fetch(url As String, Optional user As String = "anna") As HttpResponseMessage
        Return m_Site.Send(HttpMethod.Get, "api/" & url, Nothing, m_Site.SignIn(user))
    End Function

    Private Function Text(response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Private Function Upload(xml As String, data As Byte()) As Integer
        Return CInt(Text(Post("cloud/Upload", Form({"doc", xml}, data))))
    End Function

    Private Shared Function DocXml(key As String, cat As Integer, word As Integer, name As String, ext As String, Optional keyword As String = "") As String
        Return $"<Document><Key>{key}</Key><KeyType>HID</KeyType><Category>{cat}</Category><Word>{word}</Word><Name>{name}</Name><Label>{name}</Label><Ext>{ext}</Ext><Schlagwoerter>{keyword}</Schlagwoerter></Document>"
    End Function

    <Fact>
    Public Sub Upload_StoresTheDocumentWithThumbnail_DocumentNoDataAndDownloadGiveItBack()
        Dim id = Upload(DocXml("C1-A-1", 99, 1, "bild", "png"), Png)
        Dim row = m_Site.Sql("select ix.HID, ix.Name, ext.CategoryId, ext.WID, bin.Data, bin.Thumbnail from ixDoc ix join T_DOC_EXT ext on ext.DocID = ix.ID join T_DOC_BIN bin on bin.DocID = ix.ID where ix.ID = @p0", id).Rows(0)
        Assert.Equal({"C1-A-1", "bild", "99", "1"}, row.ItemArray.Take(4).Select(Function(v) v.ToString()))
        Assert.Equal(Png, row("Data"))
        Assert.False(IsDBNull(row("Thumbnail")))
        Assert.Equal(0, m_Site.Sql("select count(*) from T_PM_EVENT where EventKey = @p0", id.ToString()).Rows(0)(0))
        Assert.Equal("Dokumentenaustausch", m_Site.Sql("select Word from T_DOC_WORDTOCAT where CategoryId = 4224 and WID = 1").Rows(0)(0))

        Dim doc = Xml.Linq.XElement.Parse(JToken.Parse(Text(Fetch("cloud/DocumentNoData?docId=" & id))).ToString())
        Assert.Equal({"C1-A-1", "HID", "bild", "png"}, {"Key", "KeyType", "Name", "Ext"}.Select(Function(n) doc.Element(n).Value))
        Assert.Null(doc.Element("Data"))
        Assert.Equal(Png, Fetch("cloud/Download?docId=" & id).Content.ReadAsByteArrayAsync().Result)
        Assert.Equal(HttpStatusCode.Forbidden, Fetch("cloud/Download?docId=" & id, "bert").StatusCode)
        Assert.Equal("-1", Text(Post("cloud/Upload", Form({"doc", "kein xml"}, Png))))
    End Sub

    <Fact>
    Public Sub Upload_Of360FotoDoku_UnpacksTheZipIntoAFolderNamedByTheKeyword_AndAnExportRaisesTheEvent()
        Dim zip As New MemoryStream()
        Using archive As New ZipArchive(zip, ZipArchiveMode.Create, True)
            Using w As New StreamWriter(archive.CreateEntry("tour/index.html").Open())
                w.Write("<html/>")
            End Using
        End Using
        Dim id = Upload(DocXml("C1-B", 4224, 11, "rundgang", "zip", "360FotoDoku"), zip.ToArray())
        Dim row = m_Site.Sql("select ext.Schlagwoerter2, bin.Data from T_DOC_EXT ext join T_DOC_BIN bin on bin.DocID = ext.DocID where ext.DocID = @p0", id).Rows(0)
        Assert.Equal("<html/>", File.ReadAllText(Path.Combine(m_Site.Root, "360FotoDoku", row(0).ToString(), "tour", "index.html")))
        Assert.Equal(New Byte() {0, 1, 2, 3, 4}, row(1))
        Dim pmEvent = m_Site.Sql("select Bereich, Status, CRUID, Data from T_PM_EVENT where SubBereich = 'CloudExport' and EventKey = @p0", id.ToString()).Rows(0)
        Assert.Equal({"AdminStudio", "0", "7"}, pmEvent.ItemArray.Take(3).Select(Function(v) v.ToString()))
        Assert.Equal("rundgang", JObject.Parse(pmEvent("Data").ToString())("Name").ToString())
    End Sub

    <Fact>
    Public Sub GetHIDs_GivesTheElementsUnderTheCloudAppSpacesHids_WithTheRightsOfAllGroupsMerged()
        m_Site.Sql("insert into TORTERIO_DOX.PIDX (UID, HID, NAME, INTEND) values (@p0, 'C1-A', 'Haus A', 2), (@p1, 'C1-B', 'Haus B', 2), (@p2, 'C1', 'Campus', 1), (@p3, 'C9-A', 'Fremd', 2)",
                   Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid())
        Dim rows = JArray.Parse(Text(Fetch("cloud/GetHIDs")))
        Assert.Equal({"C1-A:Haus A:1:1", "C1-B:Haus B:1:0"}, rows.Select(Function(r) $"{r("HID")}:{r("NAME")}:{r("DocShow")}:{r("DocAdd")}").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub GetCloudDokumente_GivesTheDocumentsOfTheHid_InCategoryAndWord()
        Dim first = Upload(DocXml("C1-D", 99, 1, "eins", "png"), Png)
        Dim second = Upload(DocXml("C1-D", 99, 2, "zwei", "png"), Png)
        Upload(DocXml("C1-D-1", 99, 1, "drei", "png"), Png)
        Dim ids = Function(query As String) JArray.Parse(Text(Fetch("cloud/GetCloudDokumente?hid=C1-D" & query))).Select(Function(r) CInt(r("ID"))).OrderBy(Function(i) i)
        Assert.Equal({first, second}, ids(""))
        Assert.Equal({second}, ids("&cat=99&wid=2"))
        Assert.Equal("User anna", JArray.Parse(Text(Fetch("cloud/GetCloudDokumente?hid=C1-D")))(0)("Erstellername").ToString())
    End Sub

    Private Function AddMangel(rkvId As String, Optional auftragId As Integer = 0) As Guid
        Dim uid = Guid.NewGuid()
        m_Site.Sql("insert into T_FM_BAUDOKU_MANGEL (MANGEL_UID, RKV_ID, MANGEL_TEXT, STATUS, CRUID, CRDAT) values (@p0, @p1, 'Riss', 0, 7, getdate())", uid, rkvId)
        If auftragId > 0 Then
            m_Site.Sql("insert into ATV_Auftrag (ID, StatusNum) values (@p0, 10)", auftragId)
            m_Site.Sql("insert into ATV_Auftrag_Zuw_Typed (AuftragID, ASSIGN_VALUE_UID) values (@p0, @p1)", auftragId, uid)
        End If
        Return uid
    End Function

    Private Shared Function Maengel(ParamArray defects As JObject()) As String
        Return New JObject From {{"Maengel", New JObject(defects.Select(Function(d) New JProperty(If(d("Key"), d("UID")).ToString(), d)))}}.ToString()
    End Function

    Private Shared Function Positions(posUid As Guid, mangelUid As Guid, x As Double, y As Double) As String
        Return New JObject From {{"Positions", New JObject From {{posUid.ToString(), New JObject From {{"MangelUID", mangelUid}, {"DwfPath", "D:\p"}, {"DwfName", "a.dwf"}, {"X", x}, {"Y", y}}}}}}.ToString()
    End Function

    Private Function Synchronize(defects As String, positionsJson As String, Optional dokuid As Guid? = Nothing, Optional functionName As String = "SynchronizeMaengel") As HttpResponseMessage
        Dim body As New JObject From {{"maengelJSON", defects}, {"maengelPOS", positionsJson}, {"viewInfo", "{""pixelWidth"":2,""viewWidth"":100,""viewHeight"":50,""centerX"":1000,""centerY"":500}"}}
        If dokuid.HasValue Then body("dokuid") = dokuid.Value
        Return Post("baudoku/" & functionName, TestSite.Json(body.ToString()))
    End Function

    <Fact>
    Public Sub SynchronizeMaengel_ImportsDefectsPositionsAndOrders_AndAClosedDefectSetsItsOrdersStatus()
        Dim known = Guid.NewGuid(), temp = Guid.NewGuid(), pos = Guid.NewGuid()
        Dim mapping = JObject.Parse(Text(Synchronize(Maengel(New JObject From {{"UID", known}, {"RkvId", "R-S"}, {"Text", "Riss"}, {"ATVStatus", 10}},
                                                            New JObject From {{"Key", temp}, {"UID", Guid.Empty}, {"Text", "Fleck"}}), Positions(pos, temp, 10, 20))))
        Dim created = CType(mapping(temp.ToString()), Guid)
        Assert.Equal(known, CType(mapping(known.ToString()), Guid))
        Assert.NotEqual(Guid.Empty, created)
        Dim orders = m_Site.Sql("select m.MANGEL_TEXT, a.Kurztitel, a.Bereich, a.StatusNum from T_FM_BAUDOKU_MANGEL m join ATV_Auftrag_Zuw_Typed z on z.ASSIGN_VALUE_UID = m.MANGEL_UID join ATV_Auftrag a on a.ID = z.AuftragID where m.MANGEL_UID in (@p0, @p1) order by m.MANGEL_TEXT", known, created)
        Assert.Equal({"Fleck:Fleck:10000:0", "Riss:Riss:10000:10"}, orders.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)))
        Dim position = m_Site.Sql("select MANGEL_UID, X, Y from T_FM_BAUDOKU_POSITION where POS_UID = @p0", pos).Rows(0)
        Assert.Equal(New Object() {created, 920.0, 490.0}, position.ItemArray)

        Synchronize(Maengel(New JObject From {{"UID", known}, {"Text", "Riss zu"}, {"State", 1}, {"ATVStatus", 30}, {"ATVBearbeiter", 8}}), "{}")
        Dim row = m_Site.Sql("select m.STATUS, a.StatusNum, a.Bearbeiter, a.CHUID, (select count(*) from ATV_Auftrag_Zuw_Typed where ASSIGN_VALUE_UID = m.MANGEL_UID) from T_FM_BAUDOKU_MANGEL m join ATV_Auftrag_Zuw_Typed z on z.ASSIGN_VALUE_UID = m.MANGEL_UID join ATV_Auftrag a on a.ID = z.AuftragID where m.MANGEL_UID = @p0", known).Rows(0)
        Assert.Equal("1:30:8:7:1", String.Join(":", row.ItemArray))
    End Sub

    <Fact>
    Public Sub WithoutOwnCloudMode_DefectsGoToThePhotoDocumentationsFolder_Set360MaengelMergesOne_AndWithoutTheFolder400()
        Dim doku = Guid.NewGuid(), first = Guid.NewGuid(), second = Guid.NewGuid()
        Dim folder = Path.Combine(m_Site.Root, "360FotoDoku", doku.ToString())
        Directory.CreateDirectory(folder)
        Dim defects = Maengel(New JObject From {{"UID", first}, {"Text", "eins"}}, New JObject From {{"UID", second}, {"Text", "zwei"}})
        Assert.Equal(HttpStatusCode.NoContent, Synchronize(defects, Positions(first, first, 1, 2), doku).StatusCode)
        Assert.Equal(defects, File.ReadAllText(Path.Combine(folder, "maengel.json")))

        Synchronize(Maengel(New JObject From {{"UID", second}, {"Text", "zwei neu"}}), Positions(second, second, 3, 4), doku, "Set360Maengel")
        Dim merged = JObject.Parse(File.ReadAllText(Path.Combine(folder, "maengel.json")))("Maengel")
        Assert.Equal({"eins", "zwei neu"}, {merged(first.ToString())("Text").ToString(), merged(second.ToString())("Text").ToString()})
        Assert.Equal(2, JObject.Parse(File.ReadAllText(Path.Combine(folder, "maengelPosition.json")))("Positions").Count())
        Assert.Equal(0, CInt(m_Site.Sql("select count(*) from T_FM_BAUDOKU_MANGEL where MANGEL_UID = @p0", first).Rows(0)(0)))

        Assert.Equal({HttpStatusCode.BadRequest, HttpStatusCode.BadRequest}, {Synchronize(defects, "{}", Guid.NewGuid()).StatusCode, Synchronize(defects, "{}", Guid.NewGuid(), "Set360Maengel").StatusCode})
    End Sub

    <Fact>
    Public Sub Set360Maengel_InOwnCloudMode_ImportsTheDefectAndItsFile()
        Dim uid = Guid.NewGuid()
        Dim content = Form({"maengelJSON", Maengel(New JObject From {{"UID", uid}, {"Text", "Loch"}}), "maengelPOS", "{}", "mangelUID", uid.ToString()}, Png, "loch.png")
        Assert.Equal(HttpStatusCode.OK, Post("baudoku/Set360Maengel", content).StatusCode)
        Assert.Equal("Loch:loch.png:png", String.Join(":", m_Site.Sql("select m.MANGEL_TEXT, ix.Name, ix.Ext from T_FM_BAUDOKU_MANGEL m join ixDoc ix on ix.RKVID = m.MANGEL_UID where m.MANGEL_UID = @p0", uid).Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub AddMangelDokument_KeysTheFileByTheDefect_CompressedInWasserbuch_AndCopiesItToTheOrder()
        Dim uid = AddMangel("R-D", 41)
        Assert.Equal(HttpStatusCode.OK, Post("baudoku/AddMangelDokument", Form({"mangelUID", uid.ToString()}, Png, "riss.png")).StatusCode)
        Dim docs = m_Site.Sql("select ix.RKVID, ix.Name, ix.Ext, ext.CategoryId, ext.WID, bin.Zipped, ix.CRUID from ixDoc ix join T_DOC_EXT ext on ext.DocID = ix.ID join T_DOC_BIN bin on bin.DocID = ix.ID where ix.RKVID in (@p0, '41') order by ext.CategoryId desc", uid.ToString())
        Assert.Equal({$"{uid}:riss.png:png:4000:1:True:7", "41:riss.png:png:2001:1:False:7"}, docs.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub AddMangelZuweisungen_AssignsTheDocumentsOfTheDefectAndOfItsRoomKeyToTheNewDefect()
        Dim old = AddMangel("100200-01"), target = Guid.NewGuid()
        For Each key In {old.ToString(), "100200_" & old.ToString(), "100200-01"}
            m_Site.Sql("insert into ixDoc (KeyType, RKVID, DataType, Name, CRUID, CRDAT) values (0, @p0, 1, 'f', 7, getdate()); insert into T_DOC_EXT (DocID, CategoryId, WID) values (@@identity, 99, 1)", key)
        Next
        Assert.Equal(HttpStatusCode.OK, Post("baudoku/AddMangelZuweisungen", TestSite.Json(New JObject From {{"uidChanges", New JObject From {{old.ToString(), target}}}}.ToString())).StatusCode)
        Dim keys = m_Site.Sql("select ix.RKVID from T_DOC_ASSIGN a join ixDoc ix on ix.ID = a.DocID where a.AssignType = 1 and a.AssignKeyUid = @p0", target)
        Assert.Equal({old.ToString(), "100200_" & old.ToString()}, keys.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).OrderBy(Function(k) k.Length))
    End Sub

    <Fact>
    Public Sub DoQuickaction_SetsTheOrdersTargetStatus_OrClosesADefectWithoutOrder_AndAnUnknownActionDoesNothing()
        m_Site.Sql("insert into ATV_Status (StatusNum, ClosedState) values (90, 1)")
        Dim action = CInt(m_Site.Sql("insert into T_FM_BAUDOKU_QUICKACTIONS (Name, TargetStatusNum) values ('Erledigt', 90); select @@identity").Rows(0)(0))
        Dim withOrder = AddMangel("R-Q", 51), alone = AddMangel("R-Q")
        Dim quick = Function(uid As Guid, id As Integer) Text(Post("baudoku/DoQuickaction", Form({"mangelUID", uid.ToString(), "quickAction", id, "erledigungsDatum", "2024-02-03"})))
        Assert.Equal({"true", "true", "false"}, {quick(withOrder, action), quick(alone, action), quick(alone, 999)})
        Dim order = m_Site.Sql("select StatusNum, Erledigungsdatum from ATV_Auftrag where ID = 51").Rows(0)
        Assert.Equal(New Object() {90, New Date(2024, 2, 3)}, order.ItemArray)
        Dim defects = m_Site.Sql("select STATUS, MASSNAHME_ERLEDIGTDT from T_FM_BAUDOKU_MANGEL where MANGEL_UID in (@p0, @p1) order by STATUS", withOrder, alone)
        Assert.Equal({"0:03.02.2024", "1:03.02.2024"}, defects.Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}:{CDate(r(1)):dd.MM.yyyy}"))
    End Sub

    ' A project (60) whose web plan shows D:/cad/eg.dwg at half scale around (1000, 500): plan (10, 20) is drawing (920, 490).
    Private Sub AddPlan()
        If m_Site.Sql("select ID from fmsProject where ID = 60").Rows.Count > 0 Then Return
        m_Site.Sql("insert into T_FM_SEC_POLICY values (7, 'FMSBaum', null, 1, 0, 100)")
        m_Site.Sql("insert into fmsProject (ID, Name) values (60, 'Bau')")
        m_Site.Sql("insert into fmsProjectWebPlan (PROJECT_ID, PLAN_ID, DWG_NAME, DWF_NAME, VIEW_INFO) values (60, @p0, 'D:/cad/eg.dwg', 'D:\p\a.dwf', '{""pixelWidth"":2,""viewWidth"":100,""viewHeight"":50,""centerX"":1000,""centerY"":500}')", Guid.NewGuid())
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        w.Write(CByte(1)) : w.Write(3) : w.Write(1) : w.Write(5)
        For Each v In {900.0, 400.0, 950.0, 400.0, 950.0, 600.0, 900.0, 600.0, 900.0, 400.0}
            w.Write(v)
        Next
        m_Site.Sql("insert into rkv.T_ITEMS_AREA (ID, RKV_ID, GEWERK_ID, DWG_NAME, ATTRIBUTES, GEOM_BIN) values (61, 'R-ROOM', 1, 'D:/cad/eg.dwg', 'TUERSCHILDNUMMER:0.12;RAUMNUTZUNG:Buero', @p0)", ms.ToArray())
    End Sub

    <Fact>
    Public Sub FotoPositions_AreSavedInTheRoomUnderThePoint_MovedAndRemovedWithTheirDocuments()
        AddPlan()
        Dim place = {"project", "60", "DWG_FULL_PATH", "D:/cad/eg.dwg", "DWF_FULL_PATH", "D:\p\a.dwf"}
        Post("baudoku/SaveFotoPosition", Form(place.Concat({"X", "10", "Y", "20", "floorID", "EG"}).ToArray()))
        Dim row = m_Site.Sql("select POS_UID, RKV_ID, GEWERK_ID, X, Y, EditableWeb, FLOOR_ID, CRUID from T_FM_BAUDOKU_FOTOPOSITION").Rows(0)
        Assert.Equal("R-ROOM:1:920:490:True:EG:7", String.Join(":", row.ItemArray.Skip(1)))
        Post("baudoku/UpdateFotoPosition", Form(place.Concat({"RKV_ID", "R-ROOM", "X", "15", "Y", "20"}).ToArray()))
        Assert.Equal(930.0, m_Site.Sql("select X from T_FM_BAUDOKU_FOTOPOSITION").Rows(0)(0))
        m_Site.Sql("insert into ixDoc (KeyType, RKVID, DataType, Name, CRUID, CRDAT) values (0, 'R-ROOM', 1, 'f', 7, getdate()); insert into T_DOC_EXT (DocID, CategoryId, WID) values (@@identity, 99, 1)")
        Post("baudoku/RemoveFotoPosition", Form(place.Concat({"RKV_ID", "R-ROOM", "POS_UID", row(0).ToString()}).ToArray()))
        Assert.Equal("0:0", String.Join(":", m_Site.Sql("select (select count(*) from T_FM_BAUDOKU_FOTOPOSITION), (select count(*) from ixDoc where RKVID = 'R-ROOM')").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub PlanJobs_GiveTheDefectThumbnailsOfTheProject_AndItsCameraStandpointsWithTitleAndPhotos()
        AddPlan()
        Dim uid = AddMangel("R-T")
        m_Site.Sql("insert into T_FM_BAUDOKU_POSITION (MANGEL_UID, DWF_PATH, DWF_NAME) values (@p0, 'D:\p', 'a.dwf')", uid)
        Dim id = Upload(DocXml("x", 99, 1, "riss", "png").Replace("HID", "RKV").Replace(">x<", $">100200_{uid}<"), Png)
        Dim thumbs = JObject.Parse(Text(Fetch("plan/GetMangelDocThumbnailsForProject?projectId=60")))("table")
        Assert.Equal($"{uid}:riss:{id}", String.Join(":", thumbs.Single().Values()))

        m_Site.Sql("insert into QRR_360CAMS (POS_UID, RKV_ID, GEWERK_ID, DWG_NAME, X, Y, BL_NAME, ATTRIBUTES, METADATA) values (@p0, 'R-ROOM', 1, 'D:/cad/eg.dwg', 920, 490, '360Kamera_1', 'ZU_RAUM_ID:R-ROOM', 'MARKUP_ELEMENTID:m1'),
            (@p1, 'R-ROOM', 1, 'D:/cad/eg.dwg', 1, 1, 'Tisch', null, null), (@p2, 'R-ROOM', 2, 'D:/cad/eg.dwg', 1, 1, '360Kamera_1', null, null)", Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid())
        Dim photo = Upload(DocXml("R-ROOM", 99, 1, "rundum", "png").Replace("HID", "RKV"), Png)
        Dim cam = JArray.Parse(Text(Fetch("plan/GetWebStandpunkte?projectId=60"))).Single()
        Assert.Equal("10:20:0.12 Buero:eg.dwg:R-ROOM:m1", String.Join(":", {"X", "Y", "titel", "DWG_File", "ZU_RAUM_ID", "MarkupID"}.Select(Function(k) cam(k))))
        Assert.Equal({photo}, cam("fotos").Select(Function(f) CInt(f("ID"))))
    End Sub

    Private Function Sync(session As Guid, name As String, ParamArray fields As Object()) As HttpResponseMessage
        Return Post("websync/" & name, Form(New Object() {"sessionUid", session}.Concat(fields).ToArray()))
    End Function

    Private Function State(session As Guid) As String
        Return JToken.Parse(Text(Sync(session, "SessionGetState"))).ToString()
    End Function

    Private Function ProcessSession(defects As String, comments As String, Optional file As Guid? = Nothing) As Guid
        Dim session = Guid.NewGuid()
        Sync(session, "SessionBegin", "sessionType", "BAUDOKU_SYNC")
        Sync(session, "UploadBaudokuMangel", "maengelJSON", defects, "maengelPOS", "{}", "comments", comments, "viewInfo", "")
        Assert.Equal("UPLOAD_COMPLETED", State(session))
        If file.HasValue Then Post("websync/UploadBaudokuDocument", Form({"sessionUid", session.ToString(), "maengelUid", file.ToString()}, Png, "spalt.png"))
        Assert.Equal(HttpStatusCode.OK, Sync(session, "SessionProcess").StatusCode)
        Assert.Equal("PROCESS_COMPLETED", State(session))
        Return session
    End Function

    <Fact>
    Public Sub WebSync_ProcessesTheDefectsCommentsAndFilesOfASession_AndKeepsItsResultOrError()
        Dim uid = Guid.NewGuid()
        Dim comments = $"{{""a"":{{""key"":""{uid}"",""msg"":""offen"",""assignType"":1,""cruid"":7,""crdat"":""2024-01-02T03:04:05""}}}}"
        Dim session = ProcessSession(Maengel(New JObject From {{"UID", uid}, {"Text", "Spalt"}}), comments, uid)
        Assert.Equal(uid.ToString(), JObject.Parse(JToken.Parse(Text(Sync(session, "SessionGetResult"))).ToString())(uid.ToString()).ToString())
        Dim row = m_Site.Sql("select m.MANGEL_TEXT, ix.Name, c.Msg from T_FM_BAUDOKU_MANGEL m join ixDoc ix on ix.RKVID = m.MANGEL_UID join T_DOC_COMMENT c on c.AssignKey = m.MANGEL_UID where m.MANGEL_UID = @p0", uid).Rows(0)
        Assert.Equal("Spalt:spalt.png:offen", String.Join(":", row.ItemArray))
        Assert.Equal(HttpStatusCode.Found, Sync(session, "SessionBegin", "sessionType", "BAUDOKU_SYNC").StatusCode)
        Sync(session, "SessionDispose")
        Assert.Equal("SESSION_DISPOSED", State(session))
        Assert.Equal("SESSION_NOT_AVAILABLE", State(Guid.NewGuid()))
        Assert.Equal(HttpStatusCode.Forbidden, Post("websync/SessionGetState", Form({"sessionUid", session.ToString()}), "bert").StatusCode)

        Assert.Equal(HttpStatusCode.NoContent, Sync(ProcessSession("{}", "{}"), "SessionGetResult").StatusCode)
        Assert.Contains("JsonReaderException", m_Site.Sql("select SESSION_ERROR from T_WEB_SYNC_SESSION where SESSION_UID = @p0", ProcessSession("{}", "kaputt")).Rows(0)(0).ToString())
    End Sub
End Class
