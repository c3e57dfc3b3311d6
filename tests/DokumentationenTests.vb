Imports Newtonsoft.Json.Linq

''' <summary>
''' dokumentationen/: the markdown files under Help/, and the sign-in rules of the request path they rest on.
''' </summary>
Public Class DokumentationenTests
    Implements IClassFixture(Of TestSite)

    ''' <summary>
    ''' The fixture is an IClassFixture, so this one TestSite and its database are shared by every
    ''' test of the class, while xUnit builds a new instance of this class for each test.
    ''' </summary>
    Private ReadOnly m_Site As TestSite
    Private ReadOnly m_Help As String

    Public Sub New(site As TestSite)
        m_Site = site
        ' The Help folder under the site root, which the dokumentationen functions list, read and
        ' write.
        m_Help = Path.Combine(site.Root, "Help")
        ' The folder's existence marks that seeding is done: the first test creates Help and
        ' Help/sub and adds the user anna, and later tests skip this so the user is not added
        ' twice.
        If Not Directory.Exists(m_Help) Then
            Directory.CreateDirectory(Path.Combine(m_Help, "sub"))
            site.AddUser(7, "anna")
        End If
        ' Both files are rewritten before every test, so "# Start" is back even after the PostFile
        ' test has overwritten start.md.
        File.WriteAllText(Path.Combine(m_Help, "start.md"), "# Start")
        File.WriteAllText(Path.Combine(m_Help, "sub", "more.md"), "# More")
        ' Each switch is reset to false because single tests turn it on, and the shared site would
        ' otherwise keep that setting for the tests that run after them.
        site.SetConfig("RKVView_DisableFormsLogin", "false")
        site.SetConfig("RKVView_DebugMode", "false")
        site.SetConfig("RKVView_CustomSessionEnabled", "false")
    End Sub

    <Fact>
    Public Sub FileList_DocAndPostFile_WorkOnHelpAndKeepABackup()
        Dim cookie = m_Site.SignIn("anna")
        ' The names are sorted here, so the test checks only which files come back: paths relative
        ' to Help, with a leading slash and forward slashes down into subfolders.
        Dim list = JObject.Parse(m_Site.GetText("api/dokumentationen/GetFileList", cookie))("markdowns").Select(Function(f) f.ToString()).OrderBy(Function(f) f)
        Assert.Equal({"/start.md", "/sub/more.md"}, list)
        Assert.Equal("# Start", JObject.Parse(m_Site.GetText("api/dokumentationen/GetDoc?file=start.md", cookie))("doc").ToString())

        ' The body is JSON with the path as GetFileList reports it ("/start.md") and the new text.
        Dim response = m_Site.Send(HttpMethod.Post, "api/dokumentationen/PostFile", TestSite.Json("{""filename"":""/start.md"",""filecontent"":""# New""}"), cookie)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("# New", File.ReadAllText(Path.Combine(m_Help, "start.md")))
        ' Before writing, the previous content is kept next to the file as start.md.bak, so one
        ' save leaves "# New" in start.md and "# Start" in the backup.
        Assert.Equal("# Start", File.ReadAllText(Path.Combine(m_Help, "start.md.bak")))
    End Sub

    <Fact>
    Public Sub PathsOutsideHelp_AreRefused()
        Dim cookie = m_Site.SignIn("anna")
        ' "/../web.config" climbs out of Help: PostFile answers 403, while GetDoc with the same
        ' escape ends in a 500, and web.config still holds its configuration afterwards rather
        ' than "x".
        Assert.Equal(HttpStatusCode.Forbidden, m_Site.Send(HttpMethod.Post, "api/dokumentationen/PostFile", TestSite.Json("{""filename"":""/../web.config"",""filecontent"":""x""}"), cookie).StatusCode)
        Assert.Equal(HttpStatusCode.InternalServerError, m_Site.Send(HttpMethod.Get, "api/dokumentationen/GetDoc?file=../web.config", Nothing, cookie).StatusCode)
        Assert.Contains("<configuration>", File.ReadAllText(Path.Combine(m_Site.Root, "web.config")))
    End Sub

    <Fact>
    Public Sub WithoutSignIn_FormsFunctionRedirectsToLogin_OrAnswersLogged401()
        ' With forms login on and no cookie, the answer is a redirect whose Location header points
        ' at login.ashx.
        Dim redirect = m_Site.Send(HttpMethod.Get, "api/dokumentationen/GetFileList")
        Assert.Contains("login.ashx", redirect.Headers.Location.ToString())

        ' With forms login off, the same anonymous call gets a 401 whose JSON names the failed
        ' check and carries a responseId. That id finds the logged request: CRUID 0 with no user,
        ' area and function in lower case, and status 401.
        m_Site.SetConfig("RKVView_DisableFormsLogin", "true")
        Dim response = m_Site.Send(HttpMethod.Get, "api/dokumentationen/GetDoc?file=start.md")
        Assert.Equal(HttpStatusCode.Unauthorized, response.StatusCode)
        Dim body = JObject.Parse(response.Content.ReadAsStringAsync().Result)
        Assert.Equal("IsRequestAllowed", body("responseReason").ToString())
        Dim log = m_Site.Sql("select RequestUID, CRUID, Bereich, WebFunction, ResponseStatusCode from T_FM_LOG_WEB_Request where RequestId = @p0", CInt(body("responseId"))).Rows(0)
        Assert.Equal({"0", "dokumentationen", "getdoc", "401"}, {log("CRUID").ToString(), log("Bereich").ToString(), log("WebFunction").ToString(), log("ResponseStatusCode").ToString()})
        ' The request's query is logged as separate name and value rows for the RequestUID, here
        ' "file" and "start.md".
        Dim param = m_Site.Sql("select ParamName, ParamValue from T_FM_LOG_WEB_Request_Params where RequestUID = @p0", log("RequestUID")).Rows(0)
        Assert.Equal("file=start.md", param("ParamName").ToString() & "=" & param("ParamValue").ToString())
    End Sub

    <Fact>
    Public Sub AnExceptionAnswers500_WithItsTextOnlyInDebugMode()
        Dim cookie = m_Site.SignIn("anna")
        ' A file that does not exist throws on the server. Outside debug mode the 500 has an empty
        ' body.
        Dim response = m_Site.Send(HttpMethod.Get, "api/dokumentationen/GetDoc?file=missing.md", Nothing, cookie)
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
        Assert.Equal("", response.Content.ReadAsStringAsync().Result)

        ' In debug mode the 500 carries the exception as JSON, whose Message names the missing
        ' file, and the error is also written to DefaultLog.txt.
        m_Site.SetConfig("RKVView_DebugMode", "true")
        response = m_Site.Send(HttpMethod.Get, "api/dokumentationen/GetDoc?file=missing.md", Nothing, cookie)
        Assert.Contains("missing.md", JObject.Parse(response.Content.ReadAsStringAsync().Result)("Message").ToString())
        Assert.Contains("Fehler in der WebApi", File.ReadAllText(Path.Combine(m_Site.Root, "DefaultLog.txt")))
    End Sub

    <Fact>
    Public Sub ASessionTokenSignsInWithoutTheFormsCookie_WhileItIsValid()
        m_Site.SetConfig("RKVView_CustomSessionEnabled", "true")
        ' SignIn returns a cookie header with several cookies joined by ";". Only the
        ' session-token part is sent, so the forms cookie cannot be what signs the request in.
        Dim token = m_Site.SignIn("anna").Split(";"c).Select(Function(c) c.Trim()).Single(Function(c) c.StartsWith("session-token="))
        Assert.Equal(HttpStatusCode.OK, m_Site.Send(HttpMethod.Get, "api/dokumentationen/GetFileList", Nothing, token).StatusCode)
        ' Setting Expires a minute into the past on every session row invalidates the token.
        ' NotEqual is used because the refusal is checked only as "not 200", without a fixed
        ' status.
        m_Site.Sql("update T_FM_WEB_SESSION set Expires = @p0", DateTime.Now.AddMinutes(-1))
        Assert.NotEqual(HttpStatusCode.OK, m_Site.Send(HttpMethod.Get, "api/dokumentationen/GetFileList", Nothing, token).StatusCode)
    End Sub
End Class
