Imports Newtonsoft.Json.Linq

''' <summary>
''' The request path: handler, WebApiRuntime and parameter parsing, through ar/ and dokumentationen/.
''' </summary>
Public Class RuntimeTests
    Implements IClassFixture(Of TestSite)

    Private ReadOnly m_Site As TestSite

    ''' <summary>
    ''' xUnit builds a new instance for every test but shares the fixture across the class, so the
    ''' check on user 1033 keeps the users from being inserted twice; 1033 holds key-1033, which the
    ''' upload tests send as token, and 1034 holds a key of its own.
    ''' </summary>
    Public Sub New(site As TestSite)
        m_Site = site
        If site.Sql("select Id from ixUser where Id = 1033").Rows.Count = 0 Then
            site.AddUser(1033, "scenes", "key-1033")
            site.AddUser(1034, "other", "key-1034")
            Directory.CreateDirectory(Path.Combine(site.Root, "AssetBundles", "PresetScenes"))
        End If
    End Sub

    <Fact>
    Public Sub GetBundleVersions_GivesHighestNumberedFolderPerFile()
        Dim bundles = Path.Combine(m_Site.Root, "AssetBundles", "Bundles")
        ' Only folders named by a number count: house lies in 3 and 7 and gives 7, tree lies in 3
        ' and old and gives 3, car lies only in old and gives no key, and 7/house.manifest adds no
        ' key of its own.
        For Each f In {"3/house", "7/house", "7/house.manifest", "3/tree", "old/tree", "old/car"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(bundles, f)))
            File.WriteAllText(Path.Combine(bundles, f), "x")
        Next
        Dim result = JObject.Parse(m_Site.GetText("api/ar/GetBundleVersions"))
        ' The properties are sorted by name before comparing, so the order in which the endpoint
        ' writes them does not matter.
        Assert.Equal(New JObject From {{"house", 7}, {"tree", 3}}.ToString(), New JObject(result.Properties.OrderBy(Function(p) p.Name)).ToString())
    End Sub

    <Fact>
    Public Sub UploadPresetScene_OnlyUser1033WritesAndNeverOverwrites()
        Dim scenes = Path.Combine(m_Site.Root, "AssetBundles", "PresetScenes")
        ' A new id per run keeps the target file from existing before the first upload.
        Dim id = Guid.NewGuid()
        Dim upload = Function(token As String, content As String) m_Site.Send(HttpMethod.Post, "api/ar/UploadPresetScene", TestSite.Json($"{{""token"":""{token}"",""id"":""{id}"",""content"":""{content}""}}")).Content.ReadAsStringAsync().Result

        ' A valid key that belongs to another user is refused with false and leaves no file
        ' behind.
        Assert.Equal("false", upload("key-1034", "<a/>"))
        Assert.False(File.Exists(Path.Combine(scenes, id.ToString() & ".xml")))
        Assert.Equal("true", upload("key-1033", "<a/>"))
        ' A second upload to the same id by the allowed user is refused, and the file keeps the
        ' first content.
        Assert.Equal("false", upload("key-1033", "<b/>"))
        Assert.Equal("<a/>", File.ReadAllText(Path.Combine(scenes, id.ToString() & ".xml")))
    End Sub

    <Fact>
    Public Sub Parameters_ComeFromQueryAndMultipartWithNamesInAnyCase()
        ' TOKEN, Content and, in the query, ID differ in case from the names token, content and
        ' id, and the values arrive from two sources in one request.
        Dim multipart As New MultipartFormDataContent From {{New StringContent("key-1033"), "TOKEN"}, {New StringContent("<m/>"), "Content"}}
        Dim id = Guid.NewGuid()
        Dim response = m_Site.Send(HttpMethod.Post, "api/ar/UploadPresetScene?ID=" & id.ToString(), multipart)
        Assert.Equal("true", response.Content.ReadAsStringAsync().Result)
        Assert.Equal("<m/>", File.ReadAllText(Path.Combine(m_Site.Root, "AssetBundles", "PresetScenes", id.ToString() & ".xml")))
    End Sub

    <Fact>
    Public Sub Parameters_MissingAndUnparsableAreListedInOne400()
        ' Only id is sent, and not as a Guid, so all three parameter problems come back together
        ' in one JSON array, in the order token, id, content.
        Dim response = m_Site.Send(HttpMethod.Post, "api/ar/UploadPresetScene", TestSite.Json("{""id"":""not-a-guid""}"))
        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode)
        Dim messages = JArray.Parse(response.Content.ReadAsStringAsync().Result).Select(Function(m) m.ToString()).ToList()
        Assert.Equal({"Der Parameter token wurde nicht angegeben.",
                      "Der Parameter id mit dem Wert not-a-guid konnte nicht in den Typ System.Guid umgewandelt werden",
                      "Der Parameter content wurde nicht angegeben."}, messages)
    End Sub

    <Fact>
    Public Sub PostBody_WithoutContentType_IsEmpty()
        ' ByteArrayContent carries no Content-Type header, and without one the body comes back
        ' empty.
        Assert.Empty(WebApiRuntime.GetPostBody(Nothing, New ByteArrayContent({})))
    End Sub
End Class
