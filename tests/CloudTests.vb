Imports System.IO.Compression
Imports Newtonsoft.Json.Linq

''' <summary>
''' cloud/, baudoku/ and websync/: cloud documents, defects and their files, 360° cameras, the Baudoku web sync.
''' </summary>
Public Class CloudTests
    Implements IClassFixture(Of TestSite)

    ''' <summary>
    ''' These are the bytes every test uploads as file content and compares on download.
    ''' </summary>
    Private Shared ReadOnly Png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg==")
    Private Shared ReadOnly Room As Byte() = Convert.FromBase64String("AQMAAAABAAAABQAAAAAAAAAAIIxAAAAAAAAAeUAAAAAAALCNQAAAAAAAAHlAAAAAAACwjUAAAAAAAMCCQAAAAAAAIIxAAAAAAADAgkAAAAAAACCMQAAAAAAAAHlA") ' (900, 400)-(950, 600)
    ''' <summary>
    ''' The plan's view data is also sent with every sync request. The expected positions fit
    ''' drawing = center − view × pixelWidth / 2 + screen × pixelWidth: X 10 gives 1000 − 100 + 20 =
    ''' 920, and Y 20 gives 500 − 50 + 40 = 490.
    ''' </summary>
    Private Const View As String = "{""pixelWidth"":2,""viewWidth"":100,""viewHeight"":50,""centerX"":1000,""centerY"":500}"
    ''' <summary>
    ''' This shared FROM clause joins a document to its extension and binary rows and ends in "where
    ''' ", so callers only append the condition.
    ''' </summary>
    Private Const Docs As String = "from ixDoc ix join T_DOC_EXT ext on ext.DocID = ix.ID join T_DOC_BIN bin on bin.DocID = ix.ID where "
    Private ReadOnly m_Site As TestSite

    ''' <summary>
    ''' User 7 marks a database that is already seeded. Each test creates a new instance, but the
    ''' fixture and its database are shared.
    ''' </summary>
    Public Sub New(site As TestSite)
        m_Site = site
        If site.Sql("select Id from ixUser where Id = 7").Rows.Count > 0 Then Return
        site.AddUser(7, "anna")
        site.AddUser(8, "bert")
        ' Category 99 has two words (1 and 2), which lets GetCloudDokumente filter by word.
        site.Sql("insert into T_DOC_CAT (CategoryId, Category) values (99, 'Fotos'); insert into T_DOC_WORDTOCAT (CategoryId, WID, Word) values (99, 1, 'Innen'), (99, 2, 'Aussen')")
        ' the cloud app space: G1 shows C1-, G2 adds to C1-A; another one: G3 C9-
        site.Sql("insert into TORTERIO_DOX.APPSPACES values (@p0, 'Cloud', 'Die Cloud'), (@p1, 'Andere', null); insert into TORTERIO_DOX.COMMAND values (1, 'Documents_Show'), (2, 'Documents_Add');
insert into TORTERIO_DOX.SEC_ASSIGN values (3, @p0, 'G1'), (3, @p0, 'G2'), (3, @p1, 'G3'), (1, '7', 'G1'), (1, '7', 'G2'), (1, '7', 'G3'), (130, 'G1', 'C1-'), (130, 'G2', 'C1-A'), (130, 'G3', 'C9-'), (2, '1', 'G1'), (2, '2', 'G2')", Guid.NewGuid(), Guid.NewGuid())
        ' Only user 7 gets these policy rows. Requests later sent as user 8 are expected to be
        ' refused.
        site.Sql("insert into T_FM_SEC_POLICY values (7, 'Baudokumentation', null, 1, 1, 100), (7, 'FMSBaum', null, 1, 0, 100)")
        ' The plan's DWG path matches the room's, which ties room R-ROOM to project 60 and to
        ' View's coordinate mapping.
        site.Sql("insert into fmsProject (ID, Name) values (60, 'Bau'); insert into fmsProjectWebPlan (PROJECT_ID, PLAN_ID, DWG_NAME, DWF_NAME, VIEW_INFO) values (60, newid(), 'D:\cad\eg.dwg', 'D:\p\a.dwf', @p0)", View)
        ' The room's attributes supply the camera title expected later as "0.12 Buero".
        site.Sql("insert into rkv.T_ITEMS_AREA (ID, RKV_ID, GEWERK_ID, DWG_NAME, ATTRIBUTES, GEOM_BIN) values (61, 'R-ROOM', 1, 'D:\cad\eg.dwg', 'TUERSCHILDNUMMER:0.12;RAUMNUTZUNG:Buero', @p0)", Room)
    End Sub

    ' fields as browsers send them (no content type), and the file
    Private Shared Function Form(fields As Object(), Optional file As Byte() = Nothing, Optional fileName As String = "a.png") As MultipartFormDataContent
        Dim result As New MultipartFormDataContent
        ' Fields alternate name, value, name, value. An odd-length array would fail when it reads
        ' fields(i + 1).
        For i = 0 To fields.Length - 1 Step 2
            result.Add(New StringContent(fields(i + 1).ToString()), fields(i).ToString())
            ' StringContent sets a text/plain header by default, and clearing it mimics a
            ' browser's plain form field.
            result.Last().Headers.ContentType = Nothing
        Next
        If file Is Nothing Then Return result
        result.Add(New ByteArrayContent(file), "file", fileName)
        ' The file part is always declared as image/png, whatever fileName says.
        result.Last().Headers.ContentType = New Headers.MediaTypeHeaderValue("image/png")
        Return result
    End Function

    Private Function Api(url As String, Optional content As HttpContent = Nothing, Optional user As String = "anna") As HttpResponseMessage
        ' Requests with a body are POSTed and all others are sent as GET, each signed in as user,
        ' which defaults to the user who holds the rights.
        Return m_Site.Send(If(content Is Nothing, HttpMethod.Get, HttpMethod.Post), "api/" & url, content, m_Site.SignIn(user))
    End Function

    Private Shared Function Text(r As HttpResponseMessage) As String
        Return r.Content.ReadAsStringAsync().Result
    End Function

    Private Function Rows(sql As String, ParamArray values As Object()) As IEnumerable(Of String)
        ' Each row becomes its values joined by ":"; DBNull turns into an empty string and bit
        ' columns into True/False, as in "Fleck:0:Fleck:10000:0:".
        Return m_Site.Sql(sql, values).Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray))
    End Function

    Private Function Upload(key As String, cat As Integer, word As Integer, name As String, data As Byte(), Optional keyword As String = "", Optional keyType As String = "HID") As Integer
        Dim xml = $"<Document><Key>{key}</Key><KeyType>{keyType}</KeyType><Category>{cat}</Category><Word>{word}</Word><Name>{name}</Name><Schlagwoerter>{keyword}</Schlagwoerter></Document>"
        ' The server answers with the new document id as plain text. Unparseable input gives "-1",
        ' which CInt turns into −1.
        Return CInt(Text(Api("cloud/Upload", Form({"doc", xml}, data))))
    End Function

    <Fact>
    Public Sub Upload_DocumentNoData_Download()
        Dim id = Upload("C1-A-1", 99, 1, "bild", Png)
        ' The subquery counts CloudExport events for this document; a plain upload is expected to
        ' raise none and to leave the thumbnail null.
        Dim row = m_Site.Sql("select ix.HID, ext.CategoryId, bin.Data, (select count(*) from T_PM_EVENT where SubBereich = 'CloudExport' and EventKey = @p1), bin.Thumbnail " & Docs & "ix.ID = @p0", id, id.ToString()).Rows(0)
        Assert.Equal(New Object() {"C1-A-1", 99, Png, 0L, False}, row.ItemArray.Take(4).Append(IsDBNull(row(4))))
        ' The response is a JSON string that holds the document XML. ToString on that token
        ' returns the raw text, which is then parsed as XML.
        Dim doc = Xml.Linq.XElement.Parse(JToken.Parse(Text(Api("cloud/DocumentNoData?docId=" & id))).ToString())
        Assert.Equal({"C1-A-1", "HID", "bild", ""}, {"Key", "KeyType", "Name", "Data"}.Select(Function(n) If(doc.Element(n)?.Value, "")))
        Assert.Equal(Png, Api("cloud/Download?docId=" & id).Content.ReadAsByteArrayAsync().Result)
        ' X1-A matches no HID prefix granted to the user, so access is forbidden. An id that does
        ' not exist gives 404.
        Assert.Equal({HttpStatusCode.Forbidden, HttpStatusCode.NotFound}, {Api("cloud/DocumentNoData?docId=" & Upload("X1-A", 99, 1, "fremd", Png)).StatusCode, Api("cloud/DocumentNoData?docId=999999").StatusCode})
        Assert.Equal("-1", Text(Api("cloud/Upload", Form({"doc", "kein xml"}, Png))))
    End Sub

    <Fact>
    Public Sub Upload_Unpacks360FotoDokuIntoTheKeywordsFolder_ExportRaisesEvent()
        Dim zip As New MemoryStream()
        ' Disposing the archive writes the zip's directory, and leaveOpen keeps the MemoryStream
        ' usable for ToArray afterwards.
        Using archive As New ZipArchive(zip, ZipArchiveMode.Create, True) : archive.CreateEntry("tour/index.html") : End Using
        ' The keyword 360FotoDoku is what makes the server unpack the archive instead of only
        ' storing it.
        Dim id = Upload("C1-B", 4224, 11, "rundgang", zip.ToArray(), "360FotoDoku")
        ' The join only matches a CloudExport event that is still pending (Status 0) for this
        ' document.
        Dim row = m_Site.Sql("select ext.Schlagwoerter2, bin.Data, ev.Bereich, ev.CRUID, ev.Data from T_DOC_EXT ext join T_DOC_BIN bin on bin.DocID = ext.DocID
join T_PM_EVENT ev on ev.SubBereich = 'CloudExport' and ev.EventKey = @p1 and ev.Status = 0 where ext.DocID = @p0", id, id.ToString()).Rows(0)
        ' The archive's folder tree is unpacked below Root/360FotoDoku, in a folder named by the
        ' document's Schlagwoerter2.
        Assert.True(File.Exists(Path.Combine(m_Site.Root, "360FotoDoku", row(0).ToString(), "tour", "index.html")))
        ' After unpacking, the stored data is expected to be the bytes 0 to 4. The event belongs
        ' to AdminStudio, was created by user 7, and names the document in its JSON data.
        Assert.Equal(New Object() {New Byte() {0, 1, 2, 3, 4}, "AdminStudio", 7, "rundgang"}, row.ItemArray.Skip(1).Take(3).Append(JObject.Parse(row(4).ToString())("Name").ToString()))
    End Sub

    <Fact>
    Public Sub GetHIDs_MergesGroupRights_GetCloudDokumente()
        m_Site.Sql("insert into TORTERIO_DOX.PIDX (UID, HID, NAME, INTEND) values (newid(), 'C1-A', 'Haus A', 2), (newid(), 'C1-B', 'Haus B', 2), (newid(), 'C1', 'Campus', 1), (newid(), 'C9-A', 'Fremd', 2)")
        ' Rights from both of user 7's cloud groups are merged per HID. G1 grants show through the
        ' prefix C1- and G2 grants add through C1-A, so C1-A gets 1:1 and C1-B 1:0. C1 (INTEND 1)
        ' and C9-A, which belongs to another app space, are not listed.
        Dim hids = JArray.Parse(Text(Api("cloud/GetHIDs"))).Select(Function(r) $"{r("HID")}:{r("Name")}:{r("DocShow")}:{r("DocAdd")}")
        Assert.Equal({"C1-A:Haus A:1:1", "C1-B:Haus B:1:0"}, hids.OrderBy(Function(s) s))

        Dim first = Upload("C1-A", 99, 1, "eins", Png), second = Upload("C1-A", 99, 2, "zwei", Png)
        Upload("C1-A-1", 99, 1, "drei", Png)
        Dim docs = Function(query As String) JArray.Parse(Text(Api("cloud/GetCloudDokumente?hid=C1-A" & query))).Select(Function(r) CInt(r("ID"))).OrderBy(Function(i) i)
        ' Only documents whose key is exactly C1-A are listed; the one keyed C1-A-1 is not.
        Assert.Equal({first, second}, docs(""))
        Assert.Equal({second}, docs("&cat=99&wid=2"))
        Upload("C9-A", 99, 1, "fremd", Png)
        ' HIDs outside the user's rights give an empty 204 instead of a list.
        Assert.Equal(HttpStatusCode.NoContent, Api("cloud/GetCloudDokumente?hid=C9-A").StatusCode)
    End Sub

    Private Function AddMangel(rkvId As String, Optional auftragId As Integer = 0) As Guid
        Dim uid = Guid.NewGuid()
        m_Site.Sql("insert into T_FM_BAUDOKU_MANGEL (MANGEL_UID, RKV_ID, STATUS, CRUID, CRDAT) values (@p0, @p1, 0, 7, getdate())", uid, rkvId)
        ' When an order id is given, the defect is linked to a new order with StatusNum 10 through
        ' ATV_Auftrag_Zuw_Typed.
        If auftragId > 0 Then m_Site.Sql("insert into ATV_Auftrag (ID, StatusNum) values (@p1, 10); insert into ATV_Auftrag_Zuw_Typed (AuftragID, ASSIGN_VALUE_UID) values (@p1, @p0)", uid, auftragId)
        Return uid
    End Function

    Private Sub AddDoc(key As String)
        ' @@identity takes the id of the ixDoc row inserted just before, in the same batch, for
        ' its extension row.
        m_Site.Sql("insert into ixDoc (KeyType, RKVID, DataType, CRUID, CRDAT) values (0, @p0, 1, 7, getdate()); insert into T_DOC_EXT (DocID, CategoryId, WID) values (@@identity, 99, 1)", key)
    End Sub

    ' a defect: UID, text, more name/value pairs ("Key": its key if not its UID)
    Private Shared Function D(uid As Guid, text As String, ParamArray more As Object()) As JObject
        Dim result As New JObject From {{"UID", uid}, {"Text", text}}
        For i = 0 To more.Length - 1 Step 2
            ' JToken.FromObject lets the extra values be numbers, strings or Guids.
            result(more(i).ToString()) = JToken.FromObject(more(i + 1))
        Next
        Return result
    End Function

    Private Shared Function Maengel(ParamArray defects As JObject()) As String
        ' Defects are keyed by "Key" when one is set, otherwise by their UID, so a new defect can
        ' be sent under a temporary key with an empty UID.
        Return New JObject From {{"Maengel", New JObject(defects.Select(Function(x) New JProperty(If(x("Key"), x("UID")).ToString(), x)))}}.ToString()
    End Function

    Private Shared Function Position(posUid As Guid, mangelUid As Guid) As String
        ' Every position lies at screen point (10, 20), which View maps to drawing point (920,
        ' 490).
        Return $"{{""Positions"":{{""{posUid}"":{{""MangelUID"":""{mangelUid}"",""DwgPath"":""D:\\cad"",""DwgName"":""eg.dwg"",""DwfPath"":""D:\\p"",""DwfName"":""a.dwf"",""X"":10,""Y"":20}}}}}}"
    End Function

    Private Function Synchronize(defects As String, positions As String, Optional dokuid As Guid? = Nothing, Optional name As String = "SynchronizeMaengel", Optional user As String = "anna") As HttpResponseMessage
        Dim body As New JObject From {{"maengelJSON", defects}, {"maengelPOS", positions}, {"viewInfo", View}}
        ' The dokuid is sent only when given, and its presence decides which of the two stores the
        ' defects go to.
        If dokuid.HasValue Then body("dokuid") = dokuid
        Return Api("baudoku/" & name, TestSite.Json(body.ToString()), user)
    End Function

    <Fact>
    Public Sub SynchronizeMaengel_ImportsWithOrders_ClosedSetsOrderStatus()
        Dim known = Guid.NewGuid(), temp = Guid.NewGuid(), pos = Guid.NewGuid()
        ' The known defect is returned mapped to its own UID. The one sent under a temporary key
        ' with an empty UID is mapped to a newly created UID.
        Dim mapping = JObject.Parse(Text(Synchronize(Maengel(D(known, "Riss", "ATVStatus", 10), D(Guid.Empty, "Fleck", "Key", temp)), Position(pos, temp))))
        Dim created = CType(mapping(temp.ToString()), Guid)
        Assert.Equal({known, created <> Guid.Empty}, {CType(mapping(known.ToString()), Guid), True})
        ' Sorting by defect text puts "Fleck" before "Riss" in every comparison.
        Const Orders = "select m.MANGEL_TEXT, m.STATUS, a.Kurztitel, a.Bereich, a.StatusNum, a.Bearbeiter from T_FM_BAUDOKU_MANGEL m join ATV_Auftrag_Zuw_Typed z on z.ASSIGN_VALUE_UID = m.MANGEL_UID join ATV_Auftrag a on a.ID = z.AuftragID where m.MANGEL_UID in (@p0, @p1) order by 1"
        ' Each defect gets an order titled with its text in area 10000. StatusNum comes from
        ' ATVStatus, or 0 when it is not set.
        Assert.Equal({"Fleck:0:Fleck:10000:0:", "Riss:0:Riss:10000:10:"}, Rows(Orders, known, created))
        ' The position sent for the temporary key is stored under the created UID, at View's
        ' drawing coordinates.
        Assert.Equal({$"{created}:920:490"}, Rows("select MANGEL_UID, X, Y from T_FM_BAUDOKU_POSITION where POS_UID = @p0", pos))

        ' The update changes the defect's text and state and the order's status and editor, but
        ' the order title stays "Riss".
        Synchronize(Maengel(D(known, "Riss zu", "State", 1, "ATVStatus", 30, "ATVBearbeiter", 8)), "{}")
        Assert.Equal({"Fleck:0:Fleck:10000:0:", "Riss zu:1:Riss:10000:30:8"}, Rows(Orders, known, created))
        Dim refused = Guid.NewGuid()
        ' User 8 lacks the policy rows, so the request fails with 400 and nothing is written.
        Assert.Equal(HttpStatusCode.BadRequest, Synchronize(Maengel(D(refused, "Ohne Recht")), "{}", user:="bert").StatusCode)
        Assert.Empty(Rows("select 1 from T_FM_BAUDOKU_MANGEL where MANGEL_UID = @p0", refused))
    End Sub

    <Fact>
    Public Sub WithoutOwnCloudMode_DefectsGoToTheDokusFolder_NoFolder400()
        Dim doku = Guid.NewGuid(), first = Guid.NewGuid(), second = Guid.NewGuid()
        ' Once a folder for the doku exists, defects and positions are written to JSON files there
        ' instead of the database.
        Dim folder = Directory.CreateDirectory(Path.Combine(m_Site.Root, "360FotoDoku", doku.ToString())).FullName
        ' The helper reads the value of the file's first top-level property.
        Dim read = Function(name As String) JObject.Parse(File.ReadAllText(Path.Combine(folder, name & ".json"))).First.First
        Dim defects = Maengel(D(first, "eins"), D(second, "zwei"))
        Assert.Equal(HttpStatusCode.NoContent, Synchronize(defects, Position(first, first), doku).StatusCode)
        ' A later call merges into the file: "zwei" is replaced by "neu" and "eins" is kept.
        Synchronize(Maengel(D(second, "neu")), Position(second, second), doku, "Set360Maengel")
        Assert.Equal({"eins", "neu"}, read("maengel").Select(Function(m) m.First("Text").ToString()))
        Assert.Equal(2, read("maengelPosition").Count())
        Assert.Empty(Rows("select 1 from T_FM_BAUDOKU_MANGEL where MANGEL_UID = @p0", first))
        ' A doku without a folder is rejected with 400.
        Assert.Equal(HttpStatusCode.BadRequest, Synchronize(defects, "{}", Guid.NewGuid()).StatusCode)
    End Sub

    <Fact>
    Public Sub AddMangelDokument_Set360Maengel_FileAtDefectAndOrder()
        Dim uid = AddMangel("R-D", 41), other = Guid.NewGuid()
        Api("baudoku/AddMangelDokument", Form({"mangelUID", uid}, Png, "riss.png"))
        ' the defect's file (M) and its copy at the defect's order (A)
        Const Files = "select case when ix.RKVID = @p0 then 'M' else 'A' end, ix.Name, ext.CategoryId, ext.WID, bin.Zipped, ix.CRUID " & Docs &
            "ix.RKVID = @p0 or ix.RKVID = (select convert(nvarchar(10), AuftragID) from ATV_Auftrag_Zuw_Typed where ASSIGN_VALUE_UID = @p0) order by 3 desc"
        ' The defect's file is stored zipped in category 4000. Its copy at the order is keyed by
        ' the order id as text and stored unzipped in category 2001. Sorting by category
        ' descending puts M first.
        Assert.Equal({"M:riss.png:4000:1:True:7", "A:riss.png:2001:1:False:7"}, Rows(Files, uid))
        ' Set360Maengel takes the file from the same form, so it is expected to store it the same
        ' way as AddMangelDokument.
        Api("baudoku/Set360Maengel", Form({"maengelJSON", Maengel(D(other, "Loch")), "maengelPOS", "{}", "mangelUID", other}, Png, "loch.png"))
        Assert.Equal({"M:loch.png:4000:1:True:7", "A:loch.png:2001:1:False:7"}, Rows(Files, other))
    End Sub

    <Fact>
    Public Sub AddMangelZuweisungen_AssignsTheDocumentsToTheNewDefect()
        Dim old = AddMangel("100200-01"), target = Guid.NewGuid()
        ' Three documents are created: one keyed by the bare UID, one by "100200_" plus the UID,
        ' and one by the defect's RKV id.
        Array.ForEach({old.ToString(), "100200_" & old.ToString(), "100200-01"}, AddressOf AddDoc)
        Api("baudoku/AddMangelZuweisungen", TestSite.Json($"{{""uidChanges"":{{""{old}"":""{target}""}}}}"))
        ' Only the first two are assigned to the new UID. The one keyed by the RKV id is not, and
        ' the length ordering fixes the expected order.
        Assert.Equal({old.ToString(), "100200_" & old.ToString()}, Rows("select ix.RKVID from T_DOC_ASSIGN a join ixDoc ix on ix.ID = a.DocID where a.AssignType = 1 and a.AssignKeyUid = @p0 order by length(ix.RKVID)", target))
    End Sub

    <Fact>
    Public Sub DoQuickaction_SetsOrderStatus_OrClosesDefect()
        ' Status 90 counts as closed, and quick action 5 targets it.
        m_Site.Sql("insert into ATV_Status (StatusNum, ClosedState) values (90, 1); insert into T_FM_BAUDOKU_QUICKACTIONS (AutoID, TargetStatusNum) values (5, 90)")
        Dim withOrder = AddMangel("R-Q", 51), alone = AddMangel("R-Q")
        Dim quick = Function(uid As Guid, id As Integer) Text(Api("baudoku/DoQuickaction", Form({"mangelUID", uid, "quickAction", id, "erledigungsDatum", "2024-02-03"})))
        ' An unknown quick action answers "false".
        Assert.Equal({"true", "true", "false"}, {quick(withOrder, 5), quick(alone, 5), quick(alone, 999)})
        ' The defect's order takes the target status and the completion date.
        Assert.Equal({"90:03.02.2024"}, Rows("select StatusNum, format(Erledigungsdatum, 'dd.MM.yyyy') from ATV_Auftrag where ID = 51"))
        ' A defect with an order keeps STATUS 0, while a defect without one is closed (1). Both
        ' get the date.
        Assert.Equal({"0:03.02.2024", "1:03.02.2024"}, Rows("select STATUS, format(MASSNAHME_ERLEDIGTDT, 'dd.MM.yyyy') from T_FM_BAUDOKU_MANGEL where MANGEL_UID in (@p0, @p1) order by 1", withOrder, alone))
    End Sub

    ' project 60's plan shows drawing point (920, 490) in room R-ROOM at (10, 20)
    <Fact>
    Public Sub FotoPositions_SavedInTheRoom_ListedMovedAndRemoved()
        ' The form sends RKV_ID, the drawing path and the project, from which the server is
        ' expected to find View and room R-ROOM.
        Dim place = {"project", "60", "DWG_FULL_PATH", "D:\cad\eg.dwg", "DWF_FULL_PATH", "D:\p.dwf", "RKV_ID", "R-ROOM"}
        Dim roomCams = Function() JObject.Parse(Text(Api("plan/Get360CamsByRkvId?rkvId=R-ROOM")))("table").Count()
        Dim webCam = Function() JArray.Parse(Text(Api("plan/GetWebStandpunkte?projectId=60"))).Single(Function(c) CBool(c("EditableWeb")))
        Dim before = roomCams()
        ' Screen point (10, 20) on floor EG is expected to be stored at drawing point (920, 490)
        ' in room R-ROOM, under trade 1.
        Api("baudoku/SaveFotoPosition", Form(place.Concat({"X", "10", "Y", "20", "floorID", "EG"}).ToArray()))
        Const Positions = "select RKV_ID, GEWERK_ID, X, Y, EditableWeb, FLOOR_ID from T_FM_BAUDOKU_FOTOPOSITION"
        Assert.Equal({"R-ROOM:1:920:490:True:EG"}, Rows(Positions))
        Assert.Equal({"10:20:R-ROOM", (before + 1).ToString()}, {String.Join(":", {"X", "Y", "ZU_RAUM_ID"}.Select(Function(k) webCam()(k))), roomCams().ToString()})
        ' Moving to X 15 gives 1000 − 100 + 30 = 930 in the drawing, while the web list keeps the
        ' screen value 15.
        Api("baudoku/UpdateFotoPosition", Form(place.Concat({"X", "15", "Y", "20"}).ToArray()))
        Assert.Equal({"R-ROOM:1:930:490:True:EG", "15"}, Rows(Positions).Append(webCam()("X").ToString()))
        ' A document keyed by the room is added so the removal can be checked to delete it as
        ' well.
        AddDoc("R-ROOM")
        Dim remove = Function(user As String) Api("baudoku/RemoveFotoPosition", Form(place.Concat({"POS_UID", webCam()("POS_UID").ToString()}).ToArray()), user).StatusCode
        ' User 8 is refused, and the position stays.
        Assert.Equal(HttpStatusCode.Forbidden, remove("bert"))
        Assert.Single(Rows(Positions))
        remove("anna")
        ' The union checks that both the position and the room's documents are gone.
        Assert.Empty(Rows(Positions & " union all select RKVID, 1, 1, 1, 1, 1 from ixDoc where RKVID = 'R-ROOM'"))
    End Sub

    <Fact>
    Public Sub SavedDefect_ListedInItsRoom_InThePinListWithItsOrderNumber_Released()
        Dim uid = Guid.NewGuid()
        Synchronize(Maengel(D(uid, "Kratzer")), Position(Guid.NewGuid(), uid))
        ' Synchronizing created exactly one order for the defect, and its id is the defect number
        ' in the pin list.
        Dim order = Rows("select AuftragID from ATV_Auftrag_Zuw_Typed where ASSIGN_VALUE_UID = @p0", uid).Single()
        Assert.Contains(uid.ToString(), JObject.Parse(Text(Api("plan/GetMangelByRkvId?rkvId=R-ROOM")))("table").Select(Function(m) m("MANGEL_UID").ToString()))
        Dim pins = JObject.Parse(Text(Api("baudoku/GetMitteilungsberichtPINListe?reportParam=" & Uri.EscapeDataString($"{{""mangelUIDs"":[""{uid}""]}}"))))("table")
        Assert.Equal({order & ":Kratzer"}, pins.Select(Function(m) $"{m("mangelnummer")}:{m("mangel_TEXT")}"))
        ' Releasing is expected to succeed with an empty error text.
        Assert.Equal("{""success"":true,""errorTxt"":""""}", Text(Api("baudoku/PostFreigebenMangel?mangelUIDs=" & uid.ToString())))
    End Sub

    <Fact>
    Public Sub DefectThumbnails_AndCameraStandpoints()
        Dim uid = AddMangel("R-T")
        ' The position's DWF path and name match project 60's plan, which places the defect in
        ' that project.
        m_Site.Sql("insert into T_FM_BAUDOKU_POSITION (MANGEL_UID, DWF_PATH, DWF_NAME) values (@p0, 'D:\p', 'a.dwf')", uid)
        ' The key "100200_" plus the defect UID, with key type RKV, ties the photo to the defect
        ' for the thumbnail list.
        Dim id = Upload($"100200_{uid}", 99, 1, "riss", Png, keyType:="RKV")
        Assert.Equal($"{uid}:riss:{id}", String.Join(":", JObject.Parse(Text(Api("plan/GetMangelDocThumbnailsForProject?projectId=60")))("table").Single().Values()))

        ' The camera at drawing point (920, 490) maps back to screen point (10, 20). The second
        ' item is not a 360 camera block and is expected to be left out, as .Single() shows.
        m_Site.Sql("insert into rkv.T_ITEMS_360CAMS (POS_UID, RKV_ID, GEWERK_ID, DWG_NAME, X, Y, BL_NAME, ATTRIBUTES, METADATA) values (newid(), 'R-ROOM', 1, 'D:\cad\eg.dwg', 920, 490, '360Kamera_1', 'ZU_RAUM_ID:R-ROOM', 'MARKUP_ELEMENTID:m1'),
            (newid(), 'R-ROOM', 1, 'D:\cad\eg.dwg', 1, 1, 'Tisch', null, null)")
        Dim photo = Upload("R-ROOM", 99, 1, "rundum", Png, keyType:="RKV")
        Dim cam = JArray.Parse(Text(Api("plan/GetWebStandpunkte?projectId=60"))).Single()
        ' The title joins the room's door number and use, and the camera's photos are the
        ' documents keyed by the room.
        Assert.Equal($"10:20:0.12 Buero:eg.dwg:R-ROOM:m1:{photo}", String.Join(":", {"X", "Y", "titel", "DWG_File", "ZU_RAUM_ID", "MarkupID"}.Select(Function(k) cam(k)).Concat(cam("fotos").Select(Function(f) f("ID")))))
    End Sub

    Private Function Sync(session As Guid, name As String, ParamArray fields As Object()) As HttpResponseMessage
        ' The session UID is always the first form field.
        Return Api("websync/" & name, Form(New Object() {"sessionUid", session}.Concat(fields).ToArray()))
    End Function

    Private Function State(session As Guid) As String
        ' The state arrives as a JSON string, which ToString returns unquoted.
        Return JToken.Parse(Text(Sync(session, "SessionGetState"))).ToString()
    End Function

    ''' <summary>
    ''' Steps in order: a fresh session reports SESSION_NOT_AVAILABLE; it then begins, receives the
    ''' defects and optionally a file, and is processed. Processing answers 200 on success and 500
    ''' otherwise, and its final state is checked.
    ''' </summary>
    Private Function ProcessSession(defects As String, comments As String, Optional file As Guid? = Nothing, Optional result As String = "PROCESS_COMPLETED") As Guid
        Dim session = Guid.NewGuid()
        Assert.Equal("SESSION_NOT_AVAILABLE", State(session))
        Sync(session, "SessionBegin", "sessionType", "BAUDOKU_SYNC")
        Sync(session, "UploadBaudokuMangel", "maengelJSON", defects, "maengelPOS", "{}", "comments", comments, "viewInfo", "")
        If file.HasValue Then Api("websync/UploadBaudokuDocument", Form({"sessionUid", session, "maengelUid", file}, Png, "spalt.png"))
        Assert.Equal(If(result = "PROCESS_COMPLETED", HttpStatusCode.OK, HttpStatusCode.InternalServerError), Sync(session, "SessionProcess").StatusCode)
        Assert.Equal(result, State(session))
        Return session
    End Function

    <Fact>
    Public Sub WebSync_ProcessesASession_KeepsResultOrError()
        Dim uid = Guid.NewGuid()
        ' The comment is attached to the defect by its key and is expected to end up in
        ' T_DOC_COMMENT.
        Dim comments = $"{{""a"":{{""key"":""{uid}"",""msg"":""offen"",""assignType"":1,""cruid"":7,""crdat"":""2024-01-02T03:04:05""}}}}"
        Dim session = ProcessSession(Maengel(D(uid, "Spalt")), comments, uid)
        ' The result maps each defect key to its stored UID; here both are the same.
        Assert.Equal($"{{""{uid}"":""{uid}""}}", JToken.Parse(Text(Sync(session, "SessionGetResult"))).ToString())
        Assert.Equal({"Spalt:spalt.png:offen"}, Rows("select m.MANGEL_TEXT, ix.Name, c.Msg from T_FM_BAUDOKU_MANGEL m join ixDoc ix on ix.RKVID = m.MANGEL_UID join T_DOC_COMMENT c on c.AssignKey = m.MANGEL_UID where m.MANGEL_UID = @p0", uid))
        ' Beginning a session that already exists answers 302 Found.
        Assert.Equal(HttpStatusCode.Found, Sync(session, "SessionBegin", "sessionType", "BAUDOKU_SYNC").StatusCode)
        Sync(session, "SessionDispose")
        Assert.Equal("SESSION_DISPOSED", State(session))

        ' With no defects there is no result, so the request answers 204.
        Assert.Equal(HttpStatusCode.NoContent, Sync(ProcessSession("{}", "{}"), "SessionGetResult").StatusCode)
        ' Comments that are not JSON fail the processing; the session keeps SESSION_ERROR, and the
        ' stored error names the JSON reader exception.
        Assert.Contains("JsonReaderException", Rows("select SESSION_ERROR from T_WEB_SYNC_SESSION where SESSION_UID = @p0", ProcessSession("{}", "kaputt", result:="SESSION_ERROR")).Single())
    End Sub
End Class
