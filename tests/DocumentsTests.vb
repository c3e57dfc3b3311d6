Imports Newtonsoft.Json.Linq

''' <summary>
''' dokumente/, liegenschaftsuebersicht/ and comments/: documents, their rights and edit tokens, ticket files, comments.
''' </summary>
Public Class DocumentsTests
    Implements IClassFixture(Of TestSite)

    ''' <summary>An 8x8 JPEG (quality 95) whose EXIF DateTimeOriginal is 2021:03:04 05:06:07.</summary>
    Private Shared ReadOnly Photo As Byte() = Convert.FromBase64String("/9j/4AAQSkZJRgABAQAAAQABAAD/4QBQRXhpZgAASUkqAAgAAAABAGmHBAABAAAAHgAAAAAAAAAAAAAAAQADkAIAFAAAADQAAAAAAAAAAAAAADIwMjE6MDM6MDQgMDU6MDY6MDcA/9sAQwACAQEBAQECAQEBAgICAgIEAwICAgIFBAQDBAYFBgYGBQYGBgcJCAYHCQcGBggLCAkKCgoKCgYICwwLCgwJCgoK/9sAQwECAgICAgIFAwMFCgcGBwoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoK/8AAEQgACAAIAwERAAIRAQMRAf/EABQAAQAAAAAAAAAAAAAAAAAAAAj/xAAfEAACAgEEAwAAAAAAAAAAAAABAgMFBAYHCBIRFCL/xAAVAQEBAAAAAAAAAAAAAAAAAAAFCP/EACARAAIBAwUBAQAAAAAAAAAAAAECAwQHEQUGCBITFCL/2gAMAwEAAhEDEQA/AFNtbtLw0tOGKW1vi1BkxKhprzUDyj3MHMCM8iQP27IQwYRwnysvySrCQs8h3LuVyioOUTaRpks6hZ1WlpVDfPLTlwiM69fJ1ZTmac58T2RJE81RCtp7YtvPbxqirjjIkUmVwf2sr4DKGOSGDjCqjYYgFS/oSf/Z")
    Private Const TicketType As String = "aaaaaaaa-0000-0000-0000-000000000001"
    Private Const NoExtras As String = "&extraRkvIds=[]&extraCatIds=[]&extraWordIds=[]"
    Private ReadOnly m_Site As TestSite

    ''' <summary>
    ''' The fixture is shared by every test in this class, so the seed data is inserted only when
    ''' user 7 is missing; without this guard a second instance would insert duplicate rows. User 8
    ''' gets no policy row and so serves as the user without rights in the tests below.
    ''' </summary>
    Public Sub New(site As TestSite)
        m_Site = site
        If site.Sql("select Id from ixUser where Id = 7").Rows.Count = 0 Then
            site.AddUser(7, "anna")
            site.AddUser(8, "bert")
            ' The Sortierung values 1, 2, 3 give the order 100, 99, 2001 that
            ' GetDokumenteHinzufuegenDaten_GivesCategoriesWithSysFlagAndWordsPerCategory expects.
            site.Sql("insert into T_DOC_CAT (CategoryId, Category, ProvidedName, Sortierung) values (99, 'Fotos', null, 2), (100, 'Liegenschaft', 'Liegenschaften', 1), (2001, 'Auftrag', null, 3)")
            ' Category 100's words are inserted with WID 2 before WID 1, so the expected order
            ' Gutachten, Pläne shows that the endpoint sorts them and does not return insertion
            ' order.
            site.Sql("insert into T_DOC_WORDTOCAT (CategoryId, WID, Word) values (100, 2, 'Pläne'), (100, 1, 'Gutachten'), (99, 1, 'Innen')")
            ' This grant lets user 7 read the RKV documents keyed 100000-… in category 100, whose
            ' ProvidedName is 'Liegenschaften'.
            site.Sql("insert into T_FM_SEC_POLICY values (7, 'Liegenschaften', '100000', 1, 0, 100)")
        End If
    End Sub

    ' a form field as browsers send it, without content type
    Private Shared Function Field(value As String) As HttpContent
        ' StringContent sets a text/plain content type by default; clearing it makes the part look
        ' like a plain browser form field.
        Dim content As New StringContent(value)
        content.Headers.ContentType = Nothing
        Return content
    End Function

    Private Shared Function FilePart(data As Byte(), mediaType As String) As HttpContent
        Dim content As New ByteArrayContent(data)
        ' The given media type is sent as is, so a text file can arrive as
        ' application/octet-stream.
        content.Headers.ContentType = New Headers.MediaTypeHeaderValue(mediaType)
        Return content
    End Function

    Private Function Post(url As String, content As HttpContent, Optional user As String = "anna") As HttpResponseMessage
        ' Every call signs in again as the given user, default user 7, and prefixes the route with
        ' api/.
        Return m_Site.Send(HttpMethod.Post, "api/" & url, content, m_Site.SignIn(user))
    End Function

    Private Function Upload(functionName As String, doc As String, data As Byte(), fileName As String, mediaType As String, Optional changedate As String = "") As String
        ' Besides the file, the form carries the document JSON, isHid as false and changedate,
        ' which is empty unless a value is given. The body is returned as text: the new document
        ' id, or "-1".
        Dim form As New MultipartFormDataContent From {{Field(doc), "doc"}, {FilePart(data, mediaType), "file", fileName}, {Field("false"), "isHid"}, {Field(changedate), "changedate"}}
        Return Post("dokumente/" & functionName, form).Content.ReadAsStringAsync().Result
    End Function

    Private Function Fetch(url As String, Optional user As String = "anna") As HttpResponseMessage
        Return m_Site.Send(HttpMethod.Get, "api/" & url, Nothing, m_Site.SignIn(user))
    End Function

    Private Function Bytes(url As String) As Byte()
        Return Fetch(url).Content.ReadAsByteArrayAsync().Result
    End Function

    Private Function Table(url As String) As JToken
        Return JObject.Parse(Fetch(url).Content.ReadAsStringAsync().Result)("table")
    End Function

    ' keyType 0 RKV, 1 HID, 2 object
    Private Function AddDoc(key As String, keyType As Integer, cat As Integer, wid As Integer, name As String, ext As String, Optional bezeichnung As String = Nothing, Optional words As String = Nothing, Optional data As Byte() = Nothing) As Integer
        ' Rows go straight into the tables, without the upload endpoint. With keyType 1 the key
        ' goes into HID and RKVID stays null; otherwise the key goes into RKVID. The name is used
        ' for both Name and Label, the creator is user 7, and @@identity gives the new ID.
        Dim id = CInt(m_Site.Sql("insert into ixDoc (KeyType, RKVID, HID, DataType, Name, Label, Ext, CRUID, CRDAT) values (@p0, @p1, @p2, 1, @p3, @p3, @p4, 7, getdate()); select @@identity",
                                 keyType, If(keyType = 1, Nothing, key), If(keyType = 1, key, Nothing), name, ext).Rows(0)(0))
        m_Site.Sql("insert into T_DOC_EXT (DocID, CategoryId, WID, Bezeichnung, Schlagwoerter) values (@p0, @p1, @p2, @p3, @p4)", id, cat, wid, bezeichnung, words)
        ' Without data the stored content is three bytes and unzipped;
        ' GetDokumentMetadata_GivesTheFieldsOrAnswers404 expects GetThumbnail to answer 404 for
        ' such a document.
        m_Site.Sql("insert into T_DOC_BIN (DocID, Data, Zipped) values (@p0, @p1, 0)", id, If(data, New Byte() {1, 2, 3}))
        Return id
    End Function

    <Fact>
    Public Sub GetDokumenteHinzufuegenDaten_GivesCategoriesWithSysFlagAndWordsPerCategory()
        Dim result = JObject.Parse(Fetch("dokumente/GetDokumenteHinzufuegenDaten").Content.ReadAsStringAsync().Result)
        ' Each category is reduced to "id:IsSysCat", so both the sort order and the flag are
        ' checked together.
        Assert.Equal({"100:True", "99:False", "2001:True"}, result("Categories").Select(Function(c) c("CategoryID").ToString() & ":" & c("IsSysCat").ToString()))
        Assert.Equal({"Gutachten", "Pläne"}, result("Words")("100").Select(Function(w) w("Word").ToString()))
    End Sub

    <Fact>
    Public Sub UploadDocument_StoresTheFileWithItsExifDateAndAThumbnail()
        ' rkvId in the doc JSON sets the key; Firma 3 is expected back in T_DOC_EXT.
        Dim id = CInt(Upload("UploadDocument", "{""rkvId"":""100000-UP"",""Cat"":100,""Wid"":2,""Bezeichnung"":""Nord"",""Firma"":3}", Photo, "photo.jpg", "image/jpeg"))
        Dim row = m_Site.Sql("select ix.RKVID, ix.Name, ix.Ext, ix.FileSize, ext.Bezeichnung, ext.Firma, bin.Zipped, ix.FileCreateDate from ixDoc ix join T_DOC_EXT ext on ext.DocID = ix.ID join T_DOC_BIN bin on bin.DocID = ix.ID where ix.ID = @p0", id).Rows(0)
        ' "photo.jpg" is split into Name photo and Ext jpg, FileSize equals the byte count, and a
        ' JPEG is stored unzipped.
        Assert.Equal({"100000-UP", "photo", "jpg", CStr(Photo.Length), "Nord", "3", "False"}, row.ItemArray.Take(7).Select(Function(v) v.ToString()))
        ' The create date comes from the picture's EXIF data, not from the time of the upload.
        Assert.Equal(New DateTime(2021, 3, 4, 5, 6, 7), row("FileCreateDate"))

        Dim jpeg = Bytes("dokumente/GetThumbnail?docId=" & id)
        ' FF D8 is the JPEG start-of-image marker, so the thumbnail is a JPEG.
        Assert.Equal({&HFF, &HD8}, jpeg.Take(2).Select(Function(b) CInt(b)))
        Assert.Equal(jpeg, Bytes("liegenschaftsuebersicht/GetAllgemeinThumbnail?docId=" & id))
        ' Without rkvId the upload is refused with "-1" instead of an id.
        Assert.Equal("-1", Upload("UploadDocument", "{""Cat"":100,""Wid"":2,""Firma"":3}", Photo, "photo.jpg", "image/jpeg"))
        ' An upload without Bezeichnung is still accepted, and its id is greater than the first
        ' one's.
        Assert.True(CInt(Upload("UploadDocument", "{""rkvId"":""100000-UP"",""Cat"":100,""Wid"":2}", Photo, "ohne.jpg", "image/jpeg")) > id)
    End Sub

    <Fact>
    Public Sub UploadBaudoku_TakesTheChangeDate_StoresCompressedAndGivesTheFileBack()
        ' The text "Baudoku " is repeated 50 times, giving 400 bytes that compress well.
        Dim text = System.Text.Encoding.UTF8.GetBytes(String.Concat(Enumerable.Repeat("Baudoku ", 50)))
        ' The change date is given as yyyyMMddHHmmss: 20200102030405 becomes 2020-01-02 03:04:05.
        Dim id = Upload("UploadBaudoku", "{""rkvId"":""100000-BD"",""Cat"":100,""Wid"":1,""Firma"":1}", text, "notes.txt", "application/octet-stream", "20200102030405")
        Dim row = m_Site.Sql("select ix.FileChangeDate, ix.FileCreateDate, bin.Zipped, length(bin.Data) from ixDoc ix join T_DOC_BIN bin on bin.DocID = ix.ID where ix.ID = @p0", CInt(id)).Rows(0)
        ' A text file gets no create date, and this upload is stored zipped.
        Assert.Equal({New DateTime(2020, 1, 2, 3, 4, 5), DBNull.Value, True}, row.ItemArray.Take(3))
        ' The stored data must be shorter than the 400 source bytes, and GetDokument must unzip it
        ' back to the original bytes.
        Assert.True(CInt(row(3)) < text.Length)
        Assert.Equal(text, Bytes("dokumente/GetDokument?docId=" & id))
    End Sub

    <Fact>
    Public Sub GetDokumentMetadata_GivesTheFieldsOrAnswers404()
        Dim id = AddDoc("100000-MD", 0, 100, 2, "plan", "pdf", "Grundriss", "a;b")
        Dim doc = JObject.Parse(Fetch("dokumente/GetDokumentMetadata?docId=" & id).Content.ReadAsStringAsync().Result)
        ' ProvidedName comes from category 100 and MimeType from the extension pdf.
        Assert.Equal({"100000-MD", "100", "2", "Liegenschaften", "Grundriss", "application/pdf"}, {"Key", "Category", "Word", "ProvidedName", "Bezeichnung", "MimeType"}.Select(Function(p) doc(p).ToString()))
        Assert.Equal(HttpStatusCode.NotFound, Fetch("dokumente/GetDokumentMetadata?docId=999999").StatusCode)
        Assert.Equal(HttpStatusCode.NotFound, Fetch("dokumente/GetThumbnail?docId=" & id).StatusCode)
        ' User 8 has no policy row, so metadata and thumbnail are both refused.
        Assert.Equal({HttpStatusCode.Forbidden, HttpStatusCode.Forbidden}, {Fetch("dokumente/GetDokumentMetadata?docId=" & id, "bert").StatusCode, Fetch("dokumente/GetThumbnail?docId=" & id, "bert").StatusCode})
    End Sub

    <Fact>
    Public Sub GetDokument_FollowsTheRulesOfKeyTypeAndCategory()
        Dim status = Function(id As Integer, user As String) CInt(Fetch("dokumente/GetDokument?docId=" & id, user).StatusCode)
        Dim rkv = AddDoc("654321-01", 0, 100, 1, "r", "pdf")
        Dim hid = AddDoc("H9-A-1", 1, 99, 1, "h", "pdf")
        ' Before the grants below, neither document is readable: key 654321 lies outside the
        ' 100000 grant, and the HID document has no grant at all.
        Assert.Equal({403, 403}, {status(rkv, "anna"), status(hid, "anna")})
        ' These grants cover RKV 654321, orders (Auftragsverwaltung) with no key, and
        ' ProzessDokumente with key 7777.
        m_Site.Sql("insert into T_FM_SEC_POLICY values (7, 'Liegenschaften', '654321', 1, 0, 100), (7, 'Auftragsverwaltung', null, 1, 0, 100), (7, 'ProzessDokumente', '7777', 1, 0, 100)")
        m_Site.Sql("insert into TORTERIO_DOX.APPSPACES values ('bbbbbbbb-0000-0000-0000-000000000009', 'A', null)")
        ' These rows put the appspace, user 7 and the HID prefix 'H9-' under the same value G9;
        ' afterwards H9-A-1 is readable for user 7 but not for user 8.
        m_Site.Sql("insert into TORTERIO_DOX.SEC_ASSIGN values (3, 'bbbbbbbb-0000-0000-0000-000000000009', 'G9'), (1, '7', 'G9'), (130, 'G9', 'H9-')")
        ' Order 17 has order 16 as its parent.
        m_Site.Sql("insert into ATV_Auftrag (ID, Auftragsnummer, ParentID) values (16, '2024-16', null), (17, '2024-17', 16)")
        m_Site.Sql("insert into T_PM_DOC_AUFTRAG (ID, RKV_KEY) values (5, '777777')")
        Assert.Equal({200, 403, 200, 403}, {status(rkv, "anna"), status(rkv, "bert"), status(hid, "anna"), status(hid, "bert")})

        ' Allowed: an object key in an unknown category, order number 2024-17 in category 2001,
        ' ATV_17 with word 3, and PMDoc-5, which matches the T_PM_DOC_AUFTRAG row with ID 5.
        Dim allowed = {AddDoc("O-1", 2, 12345, 1, "o", "pdf"), AddDoc("2024-17", 0, 2001, 1, "a", "pdf"), AddDoc("ATV_17", 0, 2001, 3, "a", "pdf"), AddDoc("PMDoc-5", 0, 1350, 1, "p", "pdf")}
        Assert.All(allowed, Sub(id) Assert.Equal(200, status(id, "anna")))
        ' Refused: the 100000 grant does not cover category 12345, ATV_99 names no order, ATV_17
        ' with word 2 is refused although word 3 is allowed, and PMDoc-6 has no row.
        Dim refused = {AddDoc("100000-X", 0, 12345, 1, "x", "pdf"), AddDoc("ATV_99", 0, 2001, 1, "a", "pdf"), AddDoc("ATV_17", 0, 2001, 2, "a", "pdf"), AddDoc("PMDoc-6", 0, 1350, 1, "p", "pdf")}
        Assert.All(refused, Sub(id) Assert.Equal(403, status(id, "anna")))
        Assert.Equal(404, status(999999, "anna"))
    End Sub

    <Fact>
    Public Sub GetDokument_ReencodesAJpegAtTheQualityLevel_AndWithoutItGivesTheFileAsStored()
        ' Without qualityLevel, the stored bytes come back unchanged.
        Dim id = AddDoc("O-Q", 2, 99, 1, "q", "jpg", data:=Photo)
        Assert.Equal(Photo, Bytes("dokumente/GetDokument?docId=" & id))
        ' At quality 10 the picture is encoded again as a JPEG, smaller than the original.
        Dim low = Bytes("dokumente/GetDokument?docId=" & id & "&qualityLevel=10")
        Assert.Equal({&HFF, &HD8}, low.Take(2).Select(Function(b) CInt(b)))
        Assert.True(low.Length < Photo.Length)
    End Sub

    <Fact>
    Public Sub GetAllDocuments_AddsExtraKeys_FiltersByKeyword_FillsAndSorts()
        Dim a = AddDoc("R-LIST-01", 0, 100, 1, "a-name", "pdf", Nothing, "x;y")
        AddDoc("R-LIST-01", 0, 100, 2, "b", "png", "B", "y")
        AddDoc("R-LIST-01", 0, 99, 1, "c", "jpg", "C", "x")
        AddDoc("R-LIST-02", 0, 100, 1, "d", "jpg", "D", "x")
        Dim e = AddDoc("R-LIST-02", 0, 99, 1, "e", "jpg", "E", "x")
        AddDoc("R-LIST-01-OBJ", 2, 99, 1, "o", "pdf")
        AddDoc("H-LIST", 1, 99, 1, "h", "pdf")
        ' R-LIST-02 is added as an extra key, limited to category 99 with any word (-1).
        Dim query = "rkvId=R-LIST-01&wid=-1&extraRkvIds=[""R-LIST-02""]&extraCatIds=[99]&extraWordIds=[-1]"
        ' Only a and e match: b lacks keyword x, c is in category 99 while the main key asks for
        ' 100, and d is in category 100 while the extra key is limited to 99. a has no
        ' Bezeichnung, so its name a-name fills it; the jpg gets a thumbnail flag, the pdf does
        ' not.
        Dim rows = Table("dokumente/GetAllDocuments_Base?cat=100&isHID=false&schlagwort=x&" & query)
        Assert.Equal({$"{e}:E:image/jpeg:True", $"{a}:a-name:application/pdf:False"}, rows.Select(Function(r) $"{r("DocID")}:{r("Bezeichnung")}:{r("MimeType")}:{r("HasThumbnail")}"))
        ' Without category or keyword filters, this gives a, b and c plus e; d, the object
        ' document and the HID document stay out.
        Assert.Equal(4, Table("dokumente/GetAllDocuments?cat=-1&isHID=false&" & query).Count())
        ' isHID=true searches the HID column, where AddDoc stored H-LIST.
        Assert.Equal("h", Table("dokumente/GetAllDocuments?rkvId=H-LIST&cat=-1&wid=-1&isHID=true" & NoExtras).Single()("Name").ToString())

        ' Only c matches the key, category 99 and word 1; including object documents adds o, keyed
        ' R-LIST-01-OBJ.
        Dim lieg = Function(include As String) Table("dokumente/GetAlleLiegDokumente?rkvId=R-LIST-01&cat=99&wid=1&includeObjektDocuments=" & include).Select(Function(r) r("Name").ToString()).OrderBy(Function(n) n)
        Assert.Equal({"c"}, lieg("false"))
        Assert.Equal({"c", "o"}, lieg("true"))
    End Sub

    <Fact>
    Public Sub DeleteDocument_OnlyWithTheEditTokenGivenToTheSameUserForThatDocument()
        Dim first = AddDoc("R-DEL", 0, 99, 1, "one", "pdf")
        Dim second = AddDoc("R-DEL", 0, 99, 1, "two", "pdf")
        ' The edit token is taken from the listing row of the first document only.
        Dim token = Table("dokumente/GetAllDocuments?rkvId=R-DEL&cat=-1&wid=-1&isHID=false" & NoExtras).Single(Function(r) CInt(r("DocID")) = first)("EditToken").ToString()
        Dim delete = Function(id As Integer, user As String) Post("dokumente/DeleteDocument", TestSite.Json(New JObject From {{"docId", id}, {"edittoken", token}}.ToString()), user).Content.ReadAsStringAsync().Result
        ' The token fails on the other document and for user 8, and works only for user 7 on its
        ' own document. The successful call comes last so that the earlier calls still find the
        ' document.
        Assert.Equal({"false", "false", "true"}, {delete(second, "anna"), delete(first, "bert"), delete(first, "anna")})
        Assert.Equal({second}, m_Site.Sql("select ID from ixDoc where RKVID = 'R-DEL'").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
    End Sub

    <Fact>
    Public Sub TicketDocuments_UploadListAndGet_ForTheTicketsTheUserMayAccess()
        Dim own = Guid.NewGuid(), other = Guid.NewGuid()
        ' The own ticket is created by user 7 and the other by user 8, both with the same ticket
        ' type.
        m_Site.Sql("insert into TORTERIO_DOX.OT_TICKETS (GUID, TYPE_UID, CRUID, CRDAT) values (@p0, @p2, 7, getdate()), (@p1, @p2, 8, getdate())", own, other, New Guid(TicketType))
        ' This setting sets the keyword that uploads to tickets of this type receive.
        m_Site.Sql("insert into TORTERIO_DOX.OT_TICKET_SETTINGS values (@p0, 'Ticket_Schlagwort', 'Schaden')", New Guid(TicketType))
        Dim upload = Function(ticket As Guid) Post("dokumente/UploadTicketDocument", New MultipartFormDataContent From {{Field(ticket.ToString()), "ticketUID"}, {FilePart(Photo, "image/jpeg"), "file", "photo.jpg"}})

        Dim docId = CInt(upload(own).Content.ReadAsStringAsync().Result)
        Assert.Equal("Schaden", m_Site.Sql("select Schlagwort from TORTERIO_DOX.OT_FILE_UPLOAD where ID = @p0", docId).Rows(0)(0))
        ' The event is found by "Ticket_Document_" plus the type GUID and by the new doc id as
        ' text.
        Dim pmEvent = m_Site.Sql("select Bereich, Status, CRUID from T_PM_EVENT where SubBereich = @p0 and EventKey = @p1", "Ticket_Document_" & TicketType, docId.ToString()).Rows(0)
        Assert.Equal({"Ticketing", "0", "7"}, pmEvent.ItemArray.Select(Function(v) v.ToString()))
        Dim row = Table("dokumente/GetAllTicketDocuments?ticketUID=" & own.ToString()).Single()
        ' Label and extension are split from the uploaded file name photo.jpg.
        Assert.Equal($"{docId}:photo:jpg:image/jpeg", $"{row("docid")}:{row("label")}:{row("ext")}:{row("MimeType")}")
        Assert.Equal(Photo, Bytes($"dokumente/GetTicketDokument?docId={docId}&ticketUID={own}"))
        ' A file is inserted directly on the other user's ticket.
        Dim otherFile = m_Site.Sql("insert into TORTERIO_DOX.OT_FILE_UPLOAD (TicketID, Filename, Datei, CRUID, CRDAT) select ID, 'b.jpg', @p1, 8, getdate() from TORTERIO_DOX.OT_TICKETS where GUID = @p0; select @@identity", other, Photo).Rows(0)(0)
        ' Asking for that file under the own ticket's UID gives 404, so a file must belong to the
        ' ticket that is named.
        Assert.Equal(HttpStatusCode.NotFound, Fetch($"dokumente/GetTicketDokument?docId={otherFile}&ticketUID={own}").StatusCode)

        Dim refused = upload(other)
        ' The refused response carries a responseId, which leads to the request log row with the
        ' function name in lower case, the status and the reason.
        Dim log = m_Site.Sql("select WebFunction, ResponseStatusCode, ResponseReason from T_FM_LOG_WEB_Request where RequestId = @p0", CInt(JObject.Parse(refused.Content.ReadAsStringAsync().Result)("responseId"))).Rows(0)
        Assert.Equal({"Forbidden", "uploadticketdocument", "403", "IsUserAllowed"}, {refused.StatusCode.ToString()}.Concat(log.ItemArray.Select(Function(v) v.ToString())))
    End Sub

    <Fact>
    Public Sub Comments_AreSavedWithAnOptionalFile_AndReadPerKeyFromADate()
        Dim save = Function(msg As String, file As HttpContent)
                       ' Assignment type 1 and key M-7 are fixed, so all comments in this test
                       ' share one key.
                       Dim form As New MultipartFormDataContent From {{Field("1"), "assignType"}, {Field("M-7"), "key"}, {Field(msg), "msg"}}
                       If file IsNot Nothing Then form.Add(file, "file", "bild.jpg")
                       Return Post("comments/SaveComment", form).StatusCode
                   End Function
        ' The bulk comment names creator 8 and a 2023 date.
        Dim bulk = "{""comments"":{""a"":{""key"":""M-7"",""msg"":""offline"",""assignType"":1,""cruid"":8,""crdat"":""2023-05-06T07:08:09""}}}"
        Assert.Equal({HttpStatusCode.OK, HttpStatusCode.OK, HttpStatusCode.OK}, {save("Hallo", Nothing), save("Mit Bild", FilePart(Photo, "image/jpeg")), Post("comments/SaveCommentsBulk", TestSite.Json(bulk)).StatusCode})

        Dim rows = Table("comments/GetCommentsForUID?assignType=1&key=M-7")
        ' The offline comment comes first by its earlier date. Every row, even the bulk one sent
        ' with cruid 8, is expected with creator 7 and user 7's name.
        Assert.Equal({"offline:7:User anna", "Hallo:7:User anna", "Mit Bild:7:User anna"}, rows.Select(Function(r) $"{r("msg")}:{r("cruid")}:{r("username")}"))
        ' A comment with a file creates a document keyed M-7, with name and extension split from
        ' bild.jpg.
        Assert.Equal("M-7:bild:jpg", String.Join(":", m_Site.Sql("select RKVID, Name, Ext from ixDoc where ID = @p0", CInt(rows(2)("docId"))).Rows(0).ItemArray))
        ' User 8 may fetch the thumbnail of the comment's picture, although he has no document
        ' policy.
        Assert.Equal(HttpStatusCode.OK, Fetch("dokumente/GetThumbnail?docId=" & CInt(rows(2)("docId")), "bert").StatusCode)
        ' fromDate 2024-01-01 leaves out the 2023 comment, so two remain.
        Assert.Equal(2, Table("comments/GetCommentsForUID?assignType=1&key=M-7&fromDate=2024-01-01").Count())

        Dim perKey = JObject.Parse(Post("comments/GetCommentsBulk", TestSite.Json("{""assignType"":1,""keys"":[""M-7"",""M-none""]}")).Content.ReadAsStringAsync().Result)
        ' A key without comments still appears in the answer, as an empty list.
        Assert.Equal({3, 0}, {perKey("M-7").Count(), perKey("M-none").Count()})
    End Sub

    <Fact>
    Public Sub GetImageFromUID_GivesTheUsersPictureOr404()
        m_Site.Sql("insert into T_USER_IMAGE (UserId, Image) values (8, @p0)", Photo)
        Dim response = Fetch("comments/GetImageFromUID?userId=8")
        Assert.Equal("image/jpeg", response.Content.Headers.ContentType.MediaType)
        Assert.Equal(Photo, response.Content.ReadAsByteArrayAsync().Result)
        ' User 7 has no stored picture, so the answer is 404.
        Assert.Equal(HttpStatusCode.NotFound, Fetch("comments/GetImageFromUID?userId=7").StatusCode)
    End Sub
End Class
