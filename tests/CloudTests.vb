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
End Class
