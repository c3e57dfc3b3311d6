Imports System.Net.Sockets

''' <summary>
''' A copy of the web application (web.config, schema, report templates, bin) in a fresh temporary folder with its own
''' stand-in database, served by the host stand-in on a free port of 127.0.0.1.
''' </summary>
Public Class TestSite
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets a new folder, so each test class works on its own copy of the site and
    ''' its database.
    ''' </summary>
    Public ReadOnly Property Root As String = Path.Combine(Path.GetTempPath(), "webapi-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Property Client As HttpClient
    Private ReadOnly m_Host As IDisposable

    Public Sub New()
        ' src lies four levels above the folder that the test binaries run from.
        Dim src = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src"))
        ' CopyFolder copies only the files lying directly in a folder, not its subfolders.
        CopyFolder(Path.Combine(src, "App_Data", "Schema"), Path.Combine(Root, "App_Data", "Schema"))
        CopyFolder(Path.Combine(src, "Reports"), Path.Combine(Root, "Reports"))
        CopyFolder(Path.Combine(src, "bin"), Path.Combine(Root, "bin"))
        ' One copy of a native library per process: a second copy (another path) of Magick.Native initialises its GLib again.
        Dim magickConfig = Path.Combine(Root, "bin", "Magick.NET-Q8-AnyCPU.dll.config")
        ' Each target starting with lib is made absolute under the source bin, so every TestSite
        ' loads the native library from the same path.
        File.WriteAllText(magickConfig, File.ReadAllText(magickConfig).Replace("target=""lib", $"target=""{Path.Combine(src, "bin")}/lib"))
        File.Copy(Path.Combine(src, "web.config"), Path.Combine(Root, "web.config"))
        ' Port 0 lets the system pick a free port; the port is read and the listener stopped so
        ' that the host can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        m_Host = AspNetHost.Server.Start(Root, port)
        ' No redirects are followed and no cookies are kept, so tests see redirect responses and
        ' Set-Cookie headers themselves and pass cookies explicitly through Send.
        Client = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False}) With {.BaseAddress = New Uri($"http://127.0.0.1:{port}/")}
    End Sub

    Private Shared Sub CopyFolder(from As String, target As String)
        Directory.CreateDirectory(target)
        For Each f In Directory.GetFiles(from)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
    End Sub

    ''' <summary>
    ''' Runs SQL on the site's database, the values as @p0, @p1, ...
    ''' </summary>
    Public Function Sql(text As String, ParamArray values As Object()) As DataTable
        ' Each call opens its own connection to torterio.db in the copied App_Data, together with
        ' the copied schema folder.
        Using con = SqlServerStandIn.SqlServerStandInFactory.Instance.CreateConnection()
            con.ConnectionString = $"Data Source={Path.Combine(Root, "App_Data", "torterio.db")};Schema={Path.Combine(Root, "App_Data", "Schema")}"
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = text
                ' values(i) is bound as @p{i}, so the order of values decides the names: Sql("...
                ' @p0, @p1", a, b) binds a to @p0 and b to @p1.
                For i = 0 To values.Length - 1
                    Dim p = cmd.CreateParameter()
                    p.ParameterName = "@p" & i
                    p.Value = values(i)
                    cmd.Parameters.Add(p)
                Next
                ' A statement without result rows, such as an insert or delete, gives back an
                ' empty table.
                Dim dt As New DataTable
                Using reader = cmd.ExecuteReader()
                    dt.Load(reader)
                End Using
                Return dt
            End Using
        End Using
    End Function

    Public Sub SetConfig(name As String, value As String)
        ' Delete then insert, so each name ends up with exactly one row whatever was stored
        ' before.
        Sql("delete from T_FM_WEB_CONFIG where Name = @p0", name)
        Sql("insert into T_FM_WEB_CONFIG (Name, Value) values (@p0, @p1)", name, value)
    End Sub

    Public Sub AddUser(id As Integer, logonName As String, Optional apiKey As String = Nothing)
        ' A missing key is written as DBNull.Value so that ApiKey is NULL; Name is "User " plus
        ' the logon name, which the statistics endpoints return as Key.
        Sql("insert into ixUser (Id, Name, LogonName, PNR, ApiKey) values (@p0, @p1, @p2, @p3, @p4)", id, "User " & logonName, logonName, "P" & id, If(apiKey, DBNull.Value))
    End Sub

    ''' <summary>
    ''' Signs in through the sign-in stand-in and gives back the cookies it set, as a Cookie header.
    ''' </summary>
    Public Function SignIn(logonName As String) As String
        ' The client keeps no cookies, so the Set-Cookie headers of this response are read here
        ' directly.
        Dim response = Client.GetAsync("login.ashx?user=" & logonName).Result
        ' Only the name=value part before the first semicolon of each cookie is kept, and the
        ' pairs are joined with "; " to form a Cookie header; GetValues throws if the response set
        ' no cookie.
        Return String.Join("; ", response.Headers.GetValues("Set-Cookie").Select(Function(c) c.Split(";"c)(0)))
    End Function

    Public Function Send(method As HttpMethod, url As String, Optional content As HttpContent = Nothing, Optional cookie As String = Nothing) As HttpResponseMessage
        Dim message As New HttpRequestMessage(method, url) With {.Content = content}
        ' The Cookie header is added per message because the client itself stores no cookies.
        If cookie IsNot Nothing Then message.Headers.Add("Cookie", cookie)
        ' .Result blocks until the response has arrived, so tests stay synchronous.
        Return Client.SendAsync(message).Result
    End Function

    Public Function GetText(url As String, Optional cookie As String = Nothing) As String
        Return Send(HttpMethod.Get, url, Nothing, cookie).Content.ReadAsStringAsync().Result
    End Function

    Public Shared Function Json(body As String) As HttpContent
        Return New StringContent(body, System.Text.Encoding.UTF8, "application/json")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
        Client.Dispose()
    End Sub
End Class
