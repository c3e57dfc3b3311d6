' Turns an incoming web request into a call of a reflected API method and wraps the outcome as a
' TORTERIOWebResponse. ExecuteRequest merges query and body values, checks the method's security
' type against the current user, then binds each method parameter: injected runtime objects, named
' request values, or declared defaults. Bound values tagged with security types are handed to
' IsUserAllowed, which feeds them to the method's optional security function before the call.
' Denials are written to two log tables by CreateAndLogResponse, and the log row id is returned to
' the client. GetPostBody and GetPostBodyAsync produce the dictionary that callers pass in as
' params.
Imports System.Threading.Tasks
Imports TORTERIO.BLL
Imports TORTERIO.SecurableID
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.WebApi
Imports TORTERIO.BLL.WebApiBase
Imports Newtonsoft.Json
Imports TORTERIO.BLL.WebApiBase.WebApiConst
Imports System.Net
Imports System.Web.Security
Imports System.Net.Http
Imports System.Net.Http.Formatting

Public Class WebApiRuntime
    Public Shared Function ExecuteRequest(request As TORTERIOWebRequest, params As Dictionary(Of String, Object), defaultParamProvider As IDefaultParameterProvider) As TORTERIOWebResponse
        ' Query values are merged into the same dictionary as the body values, so from here on
        ' both are matched by name alike.
        request.AddQueryParamsToDict(params)
        If IsRequestAllowed(request.ApiMethod.Attribute, defaultParamProvider.GetUser) Then
            Dim defaultParams As New Dictionary(Of String, Object)
            Dim securityParams As New Dictionary(Of Type, Object)
            Dim neededParamsNotSupplied As New List(Of Tuple(Of Reflection.ParameterInfo, String, Boolean))
            ' Every method parameter adds exactly one entry to defaultParams, in MethodParameters
            ' order, unless a binding failure returns early; the positional Invoke below depends
            ' on this.
            For Each methodParam In request.ApiMethod.MethodParameters
                If methodParam.IsDefaultParameter Then
                    defaultParams.Add(methodParam.ParamInfo.Name, GetDefaultParameter(methodParam.ParamInfo, request, defaultParamProvider))
                Else
                    Dim param_value As Object = ""
                    Dim parameter_defined As Boolean = False
                    ' Names are matched case-insensitively and the first matching key wins, so
                    ' "UserId" in the request binds a parameter named userid.
                    For Each param In params
                        If param.Key.ToLower() = methodParam.ParamInfo.Name.ToLower() Then
                            param_value = param.Value
                            parameter_defined = True
                            Exit For
                        End If
                    Next
                    Dim final_value As Object = Nothing
                    Dim parse_successful As Boolean = False
                    ' A missing value uses the declared default first, then Nothing for nullable
                    ' parameters; a missing value that has neither becomes a binding failure.
                    If parameter_defined = False AndAlso methodParam.ParamInfo.HasDefaultValue Then
                        final_value = methodParam.ParamInfo.DefaultValue
                        parse_successful = True
                    ElseIf parameter_defined = False AndAlso methodParam.IsNullable Then
                        final_value = Nothing
                        parse_successful = True
                    ElseIf parameter_defined AndAlso param_value IsNot Nothing AndAlso param_value.GetType() Is methodParam.ParamInfo.ParameterType Then
                        final_value = param_value
                        parse_successful = True
                    ElseIf parameter_defined Then
                        Dim deserializationSource As Object = param_value
                        ' Non-string values are parsed from their ToString text, and Nothing is
                        ' parsed as an empty string, so Deserialize always gets a string source.
                        If Not TypeOf param_value Is String AndAlso param_value IsNot Nothing Then
                            deserializationSource = If(param_value.ToString(), "")
                        ElseIf param_value Is Nothing Then
                            deserializationSource = ""
                        End If
                        parse_successful = ParameterParsing.Deserialize(final_value, deserializationSource, methodParam, request.RequestType)
                    End If
                    If parse_successful Then
                        defaultParams.Add(methodParam.ParamInfo.Name, final_value)
                        ' The bound value is stored once per security type of the parameter;
                        ' IsUserAllowed later looks it up by that type.
                        If methodParam.SecurityParameters.Count > 0 Then
                            For Each securityParam In methodParam.SecurityParameters
                                securityParams.Add(securityParam, final_value)
                            Next
                        End If
                    Else
                        ' Item3 records whether the value was present, so the message below can
                        ' tell a parse failure from a missing value.
                        neededParamsNotSupplied.Add(New Tuple(Of Reflection.ParameterInfo, String, Boolean)(methodParam.ParamInfo, param_value, parameter_defined))
                    End If
                End If
            Next
            ' All binding failures are reported together as a JSON string array with status 400,
            ' and the method is not invoked.
            If neededParamsNotSupplied.Count > 0 Then
                Dim failedParameters As New List(Of String)()
                For Each failedParameter In neededParamsNotSupplied
                    If failedParameter.Item3 Then
                        failedParameters.Add($"Der Parameter {failedParameter.Item1.Name} mit dem Wert {failedParameter.Item2} konnte nicht in den Typ {failedParameter.Item1.ParameterType.FullName} umgewandelt werden")
                    Else
                        failedParameters.Add($"Der Parameter {failedParameter.Item1.Name} wurde nicht angegeben.")
                    End If
                Next
                Return New TORTERIOWebResponse(JsonContentType.MediaType, JsonConvert.SerializeObject(failedParameters.ToArray), Net.HttpStatusCode.BadRequest)
            End If
            If IsUserAllowed(request, securityParams, defaultParamProvider) Then
                Dim result As Object
                Try
                    ' Exceptions from the method are turned into a 500 response; the session is
                    ' then not extended.
                    result = request.ApiMethod.Invoke(defaultParams.Values.ToArray)
                Catch ex As Exception
                    Return CreateErrorResponse(defaultParamProvider.GetDataSource(), ex)
                End Try
                If request.ApiMethod.Attribute.extendsSession Then
                    ExtendSession(defaultParamProvider.GetDataSource(), request)
                End If
                Return GetResponseForObject(result)
            End If
            ' The security parameters are not passed to the log here, so only the request values
            ' are recorded for a 403.
            Return CreateAndLogResponse(Net.HttpStatusCode.Forbidden, "IsUserAllowed", request, params, Nothing, defaultParamProvider)
        End If
        ' Reached only when IsRequestAllowed refused. Forms-secured methods redirect to the login
        ' page with 307 unless the setting disables forms login; every other case gets a logged
        ' 401.
        If request.ApiMethod.Attribute.securityType = WebFunction.WebSecurityType.FormsAuthentication AndAlso
                Not FMWebLayer.GetWebConfigBoolean(defaultParamProvider.GetDataSource(), "RKVView_DisableFormsLogin", False) Then
            FormsAuthentication.RedirectToLoginPage()
            Return New TORTERIOWebResponse(HttpStatusCode.TemporaryRedirect)
        End If
        Return CreateAndLogResponse(Net.HttpStatusCode.Unauthorized, "IsRequestAllowed", request, params, Nothing, defaultParamProvider)
    End Function

    ''' <summary>
    ''' AllowAll always passes; FormsAuthentication and Token only require a user to be present; any
    ''' other security type is refused.
    ''' </summary>
    Private Shared Function IsRequestAllowed(attribute As WebFunction, user As RKVViewWebUser) As Boolean
        Select Case attribute.securityType
            Case WebFunction.WebSecurityType.AllowAll
                Return True
            Case WebFunction.WebSecurityType.FormsAuthentication, WebFunction.WebSecurityType.Token
                Return user IsNot Nothing
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Builds the argument list of the method's security function positionally and returns its
    ''' verdict; without a security function every request passes.
    ''' </summary>
    Private Shared Function IsUserAllowed(request As TORTERIOWebRequest, securityParams As Dictionary(Of Type, Object), defaultParamProvider As IDefaultParameterProvider) As Boolean
        If request.ApiMethod.SecurityFunction Is Nothing Then
            Return True
        End If
        Dim securityMethodParams As New List(Of Object)
        Dim parameterResult As New List(Of Tuple(Of Reflection.ParameterInfo, String, Boolean))

        For Each param In request.ApiMethod.SecurityFunction.GetParameters()
            ' Injected runtime objects are resolved the same way as for the API method itself.
            If ApiMethodParameter.IsParameterDefault(param) Then
                securityMethodParams.Add(GetDefaultParameter(param, request, defaultParamProvider))
                Continue For
            End If
            Dim defaultParamVerwendet As Boolean = False
            ' GetCustomAttributes with inherit True returns SecurableID and derived attributes;
            ' the first one whose type was stored from the bound API parameters supplies the
            ' value. For example, if projectId is tagged with a SecurableID type and bound to 42,
            ' a security parameter tagged with that type receives 42.
            Dim secAttribs = param.GetCustomAttributes(GetType(SecurableID), True)
            If secAttribs IsNot Nothing AndAlso secAttribs.Length > 0 Then
                For Each secAttrib As Attribute In secAttribs
                    If securityParams.ContainsKey(secAttrib.GetType()) Then
                        securityMethodParams.Add(securityParams(secAttrib.GetType()))
                        defaultParamVerwendet = True
                        Exit For
                    End If
                Next
            End If
            ' With no matching security value, the declared default is used, otherwise Nothing, so
            ' the argument count always equals the security function's parameter count.
            If Not defaultParamVerwendet Then
                If param.HasDefaultValue Then
                    securityMethodParams.Add(param.DefaultValue)
                    Continue For
                End If
                securityMethodParams.Add(Nothing)
            End If
        Next
        Return request.ApiMethod.InvokeSecureFunction(securityMethodParams.ToArray)
    End Function

    ''' <summary>
    ''' Only one level of InnerException is unwrapped for logging and output. The response body
    ''' stays empty unless the debug setting is on, in which case the serialized exception is
    ''' returned.
    ''' </summary>
    Private Shared Function CreateErrorResponse(ds As TORTERIODataSource, ex As Exception) As TORTERIOWebResponse
        Dim result = New TORTERIOWebResponse(Net.HttpStatusCode.InternalServerError)
        Dim sendException As Exception = ex
        If ex.InnerException IsNot Nothing Then
            sendException = ex.InnerException
        End If
        TORTERIO.LogHandler.LogError(GetType(WebApiRuntime), "Fehler in der WebApi", sendException)
        If FMWebLayer.GetWebConfigBoolean(ds, "RKVView_DebugMode") Then
            result.SetContentAsString(JsonConvert.SerializeObject(sendException), JsonContentType.MediaType, TORTERIO.BLL.WebApiBase.WebApiConst.UTF8Encoding)
        End If
        Return result
    End Function
    Private Shared Function GetResponseForObject(result As Object) As TORTERIOWebResponse
        ' Both Nothing and DBNull produce 204. A TORTERIOWebResponse returned by the function is
        ' passed through unchanged.
        If Not IsNothing(result) AndAlso Not IsDBNull(result) Then
            If TypeOf result Is TORTERIOWebResponse Then
                Return CType(result, TORTERIOWebResponse)
            End If
            Return New TORTERIOWebResponse(result, Net.HttpStatusCode.OK)
        End If
        Return New TORTERIOWebResponse(Net.HttpStatusCode.NoContent)
    End Function
    ''' <summary>
    ''' Writes one header row, then one row per request value ("param") and per security value
    ''' ("secureparam"), all tied by a fresh GUID. The database row id is read back by that GUID and
    ''' returned as responseId so the client can quote it.
    ''' </summary>
    Private Shared Function CreateAndLogResponse(responseStatusCode As HttpStatusCode, responseReason As String, request As TORTERIOWebRequest, params As Dictionary(Of String, Object),
                                                 securityParameterList As Dictionary(Of String, Object),
                                                 defaultParamProvider As IDefaultParameterProvider) As TORTERIOWebResponse
        Dim u = defaultParamProvider.GetUser
        Dim ds = defaultParamProvider.GetDataSource
        Dim requestUid = Guid.NewGuid()
        Dim functionName = request.ApiMethod.Attribute.functionName.ToLower()
        ' A blank function name in the attribute falls back to the CLR method name, in lower case.
        If String.IsNullOrWhiteSpace(functionName) Then
            functionName = request.ApiMethod.Method.Name.ToLower()
        End If

        Dim logWriter As New InsertUpateManager(ds, "T_FM_LOG_WEB_Request")
        logWriter.AddDataParameter("RequestUID", requestUid)
        ' Anonymous requests are logged with user id 0.
        logWriter.AddDataParameter("CRUID", If(u Is Nothing, 0, u.ID))
        logWriter.AddDataParameter("CRDAT", DateTime.Now)
        logWriter.AddDataParameter("Bereich", request.ApiMethod.Attribute.bereich)
        logWriter.AddDataParameter("WebFunction", functionName)
        logWriter.AddDataParameter("RequestType", request.RequestType.ToString())
        logWriter.AddDataParameter("ResponseStatusCode", responseStatusCode)
        logWriter.AddDataParameter("ResponseReason", responseReason)
        logWriter.PerformInsert()

        If params IsNot Nothing AndAlso params.Count > 0 Then
            For Each param In params.Keys
                Dim paramWriter As New InsertUpateManager(ds, "T_FM_LOG_WEB_Request_Params")
                paramWriter.AddDataParameter("RequestUID", requestUid)
                paramWriter.AddDataParameter("ParamType", "param")
                paramWriter.AddDataParameter("ParamName", param)
                ' Null values are stored as DBNull; others as their ToString text.
                paramWriter.AddDataParameter("ParamValue", If(params(param) IsNot Nothing, params(param).ToString(), DBNull.Value))
                paramWriter.PerformInsert()
            Next
        End If
        If securityParameterList IsNot Nothing AndAlso securityParameterList.Count > 0 Then
            For Each secParam In securityParameterList.Keys
                Dim paramWriter As New InsertUpateManager(ds, "T_FM_LOG_WEB_Request_Params")
                paramWriter.AddDataParameter("RequestUID", requestUid)
                paramWriter.AddDataParameter("ParamType", "secureparam")
                paramWriter.AddDataParameter("ParamName", secParam)
                paramWriter.AddDataParameter("ParamValue", If(securityParameterList(secParam) IsNot Nothing, securityParameterList(secParam).ToString(), DBNull.Value))
                paramWriter.PerformInsert()
            Next
        End If
        Dim logEintrag = ds.GetValue("select RequestId from T_FM_LOG_WEB_Request where requestuid=@requid", ds.GetNewParameter("@requid", requestUid))
        Dim obj As New Dictionary(Of String, String)
        obj.Add("responseReason", responseReason)
        ' The same resource key is sent for both 401 and 403; only responseReason tells them
        ' apart.
        obj.Add("resourceKey", "WEB.common.Text$ErrorUnauthortized")
        obj.Add("responseId", logEintrag.ToString())
        Return New TORTERIOWebResponse(JsonContentType.MediaType, JsonConvert.SerializeObject(obj), responseStatusCode)
    End Function

    ''' <summary>
    ''' Running the async read through Task.Run keeps its continuations off the caller's
    ''' synchronization context, so the blocking Wait cannot wait on itself.
    ''' </summary>
    Public Shared Function GetPostBody(request As TORTERIOWebRequest, content As HttpContent) As Dictionary(Of String, Object)
        Dim readTask = Task.Run(Async Function() As Task(Of Dictionary(Of String, Object))
                                    Return Await GetPostBodyAsync(request, content)
                                End Function)
        ' Waits at most 60000 ms; on timeout an exception is thrown while the read keeps running,
        ' and a faulted read surfaces from Wait as an AggregateException.
        If readTask.Wait(60000) Then
            Return readTask.Result
        End If
        Throw New Exception("CefSharp POST-Body parsing took longer than 1 minute!")
    End Function
    ''' <summary>
    ''' Checks run in a fixed order and the first match wins; a parameter type matching none of them
    ''' receives Nothing.
    ''' </summary>
    Private Shared Function GetDefaultParameter(paramInfo As Reflection.ParameterInfo, request As TORTERIOWebRequest, defaultParamProvider As IDefaultParameterProvider) As Object
        If paramInfo.ParameterType Is GetType(TORTERIODataSource) Then
            Return defaultParamProvider.GetDataSource()
        End If
        If paramInfo.ParameterType Is GetType(TORTERIOWebRequest) Then
            Return request
        End If
        If ApiMethodParameter.IsTypeInterface(Of Secure.Interface.IUser)(paramInfo.ParameterType) Then
            Return defaultParamProvider.GetUser
        End If
        If ApiMethodParameter.IsTypeInterface(Of Secure.Interface.ISecurityProvider)(paramInfo.ParameterType) Then
            Return defaultParamProvider.GetSecurity
        End If
        If ApiMethodParameter.IsTypeInterface(Of Secure.Interface.IDoxInfrastructureContainer)(paramInfo.ParameterType) Then
            Return defaultParamProvider.GetDoxInfrastructureContainer
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The session is extended only when the custom session setting is on and the session-token
    ''' cookie parses as a GUID; otherwise nothing happens.
    ''' </summary>
    Public Shared Sub ExtendSession(ds As TORTERIODataSource, request As TORTERIOWebRequest)
        If FMWebLayer.GetWebConfigBoolean(ds, "RKVView_CustomSessionEnabled") Then
            Dim token As Guid
            If Guid.TryParse(request.GetCookie("session-token"), token) Then
                FMWebLayer.ExtendSession(ds, token)
            End If
        End If
    End Sub

    Public Shared Async Function GetPostBodyAsync(request As TORTERIOWebRequest, content As HttpContent) As Task(Of Dictionary(Of String, Object))
        Dim result As New Dictionary(Of String, Object)
        ' Media types are compared case-insensitively. A body without content type or neither
        ' JSON nor multipart yields an empty dictionary.
        If content.Headers.ContentType?.MediaType.ToLower() = JsonContentType.MediaType.ToLower() Then
            Dim contents = Await content.ReadAsStringAsync()
            If Not String.IsNullOrWhiteSpace(contents) Then
                ' Only top-level JSON keys become entries; nested objects and arrays stay as
                ' Newtonsoft JObject and JArray values and are parsed later from their text.
                result = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(contents)
            End If
        ElseIf content.IsMimeMultipartContent Then
            Dim provider As MultipartMemoryStreamProvider = Await content.ReadAsMultipartAsync()
            ' Parts with a content type other than text/plain, or text/plain when the method
            ' allows plain-text posts, are kept as stream content; all other parts are read as
            ' strings. The quotes around part names are trimmed, and a repeated part name makes
            ' Add throw.
            For Each filecontent As StreamContent In provider.Contents
                If filecontent.Headers.ContentType IsNot Nothing AndAlso (filecontent.Headers.ContentType.MediaType <> "text/plain" OrElse (request.ApiMethod IsNot Nothing AndAlso request.ApiMethod.Attribute.allowPlainTextPost)) Then
                    result.Add(filecontent.Headers.ContentDisposition.Name.Trim(""""), filecontent)
                Else
                    result.Add(filecontent.Headers.ContentDisposition.Name.Trim(""""), Await filecontent.ReadAsStringAsync())
                End If
            Next
        End If
        Return result
    End Function
End Class
