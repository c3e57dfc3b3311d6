' Stands in for the product's login page (outside this code): signs in a user of the user table by logon name.
' No password is asked. Mapped in web.config to the forms loginUrl (login.ashx).

Public Class SignInHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim rq = context.Request, rs = context.Response
        Dim logonName = If(rq.QueryString("user"), rq.Form("user"))
        Dim userId = If(String.IsNullOrEmpty(logonName), Nothing, Db("select Id from ixUser where LogonName = @name", "@name", logonName))
        rs.ContentType = "text/plain"
        If userId Is Nothing OrElse userId Is DBNull.Value Then
            rs.StatusCode = 403
            rs.Write("unknown user")
            Return
        End If
        FormsAuthentication.SetAuthCookie(logonName, False)
        Dim setting = Convert.ToString(Db("select Value from T_FM_WEB_CONFIG where Name = @name", "@name", "RKVView_CustomSessionEnabled"))
        If setting.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse setting = "1" Then
            Dim token = Guid.NewGuid()
            Db("insert into T_FM_WEB_SESSION (SessionToken, UserId, Expires) values (@token, @userId, @expires)",
               "@token", token, "@userId", userId, "@expires", Date.Now.Add(FormsAuthentication.Timeout))
            rs.Cookies.Add(New HttpCookie("session-token", token.ToString()) With {.HttpOnly = True, .Path = "/"})
        End If
        If Not String.IsNullOrEmpty(rq.QueryString("ReturnUrl")) Then
            rs.Redirect(FormsAuthentication.GetRedirectUrl(logonName, False), False)
        Else
            rs.Write("signed in")
        End If
    End Sub

    ' Runs one statement on the connection string of TORTERIODataSource; a select gives its first value (Nothing when no row).
    Private Shared Function Db(sql As String, ParamArray nameValues As Object()) As Object
        Dim cs = ConfigurationManager.ConnectionStrings(TORTERIO.XMLStructure.TORTERIODataSource.ConnectionStringName)
        Using con = DbProviderFactories.GetFactory(cs.ProviderName).CreateConnection()
            con.ConnectionString = cs.ConnectionString
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = sql
                For i = 0 To nameValues.Length - 1 Step 2
                    Dim p = cmd.CreateParameter()
                    p.ParameterName = CStr(nameValues(i))
                    p.Value = nameValues(i + 1)
                    cmd.Parameters.Add(p)
                Next
                Return If(sql.StartsWith("select"), cmd.ExecuteScalar(), cmd.ExecuteNonQuery())
            End Using
        End Using
    End Function
End Class
