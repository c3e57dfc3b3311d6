Imports System.IO.Compression
Imports System.Net.Http
Imports System.Web
Imports TORTERIO.BLL
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure

''' <summary>
''' The start: answers /api/{bereich}/{function} with the web function of that name, through WebApiRuntime.
''' </summary>
Public Class WebApiHandler
    Implements IHttpHandler

    ''' <summary>
    ''' Keys are "bereich/FunctionName", compared case-insensitively. ToDictionary throws on a
    ''' duplicate key, so two web functions with the same bereich and name make the shared
    ''' constructor fail, and every use of the handler after that fails too.
    ''' </summary>
    Private Shared ReadOnly m_Methods As Dictionary(Of String, ApiMethod)

    Shared Sub New()
        ' Set before any request is served: LogHandler combines this path with the log file name.
        WebServerInteractions.WebServerPath = HttpRuntime.AppDomainAppPath
        AddHandler WebServerInteractions.UserForToken, AddressOf OnUserForToken
        AddHandler WebServerInteractions.UnzipData, AddressOf OnUnzipData
        m_Methods = ApiMethod.GetAll().ToDictionary(Function(m) m.Attribute.bereich & "/" & m.FunctionName, StringComparer.OrdinalIgnoreCase)
    End Sub

    Private Shared Sub OnUserForToken(sender As Object, args As WebServerInteractions.UserForTokenArgs)
        ' When no user row matches the token, args.User stays as the caller left it.
        Dim row = FMWebLayer.GetUserRowFromKey(New TORTERIODataSource(), args.Token)
        If row IsNot Nothing Then args.User = New RKVViewWebUser(row)
    End Sub

    Private Shared Sub OnUnzipData(sender As Object, args As WebServerInteractions.Unzip360DataEventArgs)
        ' A fresh GUID folder per upload keeps extractions apart, since ExtractToDirectory throws
        ' when a file already exists. PathGuid is set first so the caller learns the folder name.
        args.PathGuid = Guid.NewGuid().ToString()
        Using zip As New ZipArchive(New MemoryStream(args.Document.Data))
            zip.ExtractToDirectory(Path.Combine(args.TargetPath, args.PathGuid))
        End Using
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            ' One instance serves many requests. Its only shared state, m_Methods, is only read
            ' after the shared constructor.
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Example: "~/api/Termine/List" splits into "~", "api", "Termine", "List", giving the key
        ' "Termine/List". A trailing slash gives five segments and a 404.
        Dim segments = context.Request.AppRelativeCurrentExecutionFilePath.Split("/"c)
        Dim apiMethod As ApiMethod = Nothing
        If segments.Length <> 4 OrElse Not m_Methods.TryGetValue(segments(2) & "/" & segments(3), apiMethod) Then
            context.Response.StatusCode = HttpStatusCode.NotFound
            Return
        End If
        Dim request As New TORTERIOWebRequest(apiMethod, context.Request)
        Dim params As New Dictionary(Of String, Object)
        ' The body is parsed only when the request names a Content-Type; otherwise the function
        ' gets an empty parameter dictionary.
        If Not String.IsNullOrEmpty(context.Request.ContentType) Then
            Dim content As New StreamContent(context.Request.InputStream)
            content.Headers.TryAddWithoutValidation("Content-Type", context.Request.ContentType)
            params = WebApiRuntime.GetPostBody(request, content)
        End If
        ' A new provider per request resolves the user and opens one data source for this request
        ' only.
        Dim response = WebApiRuntime.ExecuteRequest(request, params, New RequestParameterProvider(context))
        ' Stops forms authentication from turning a 401 into a redirect to the login page, so API
        ' clients see the status itself.
        context.Response.SuppressFormsAuthenticationRedirect = True
        context.Response.StatusCode = response.StatusCode
        If response.Content IsNot Nothing Then
            context.Response.ContentType = response.ContentType
            If response.FileName IsNot Nothing Then
                ' ContentDisposition formats the file name for the header. Inline chooses between
                ' showing the content in the browser and offering it as a download.
                context.Response.AddHeader("Content-Disposition", New Mime.ContentDisposition With {.FileName = response.FileName, .Inline = response.Inline}.ToString())
            End If
            context.Response.BinaryWrite(response.Content)
        End If
    End Sub

    ''' <summary>
    ''' The injected parameters of one request: the user from the forms sign-in or a valid session-token cookie,
    ''' the user's rights and DOX app spaces (none without a user).
    ''' </summary>
    Private Class RequestParameterProvider
        Implements IDefaultParameterProvider

        ''' <summary>
        ''' One data source per request, shared by the security provider and the DOX container built
        ''' from this instance.
        ''' </summary>
        Private ReadOnly m_DataSource As New TORTERIODataSource()
        Private ReadOnly m_User As RKVViewWebUser

        Public Sub New(context As HttpContext)
            Dim row As DataRow = Nothing
            Dim token As Guid
            ' A forms sign-in takes precedence; the session-token cookie is read only when no
            ' authenticated identity exists.
            If context.User IsNot Nothing AndAlso context.User.Identity.IsAuthenticated Then
                row = FMWebLayer.GetUserRowFromLogonName(m_DataSource, context.User.Identity.Name)
            ElseIf Guid.TryParse(context.Request.Cookies("session-token")?.Value, token) Then
                row = FMWebLayer.GetUserRowFromSession(m_DataSource, token)
            End If
            If row IsNot Nothing Then m_User = New RKVViewWebUser(row)
        End Sub

        Public Function GetUser() As RKVViewWebUser Implements IDefaultParameterProvider.GetUser
            Return m_User
        End Function

        Public Function GetDataSource() As TORTERIODataSource Implements IDefaultParameterProvider.GetDataSource
            Return m_DataSource
        End Function

        Public Function GetSecurity() As Secure.Interface.SecurityProviderBase Implements IDefaultParameterProvider.GetSecurity
            Return New Secure.Interface.SecurityProviderBase(m_DataSource, m_User)
        End Function

        Public Function GetDoxInfrastructureContainer() As Global.DOX.Framework.Core.InfrastructureContainer Implements IDefaultParameterProvider.GetDoxInfrastructureContainer
            ' Without a user, the container is built with no data source or user ID.
            Return If(m_User Is Nothing, New Global.DOX.Framework.Core.InfrastructureContainer(), New Global.DOX.Framework.Core.InfrastructureContainer(m_DataSource, m_User.ID))
        End Function
    End Class
End Class
