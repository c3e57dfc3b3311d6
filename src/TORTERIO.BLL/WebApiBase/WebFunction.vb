Namespace Global.TORTERIO.BLL.WebApiBase
    ''' <summary>
    ''' Marks a Public Shared Function as a web function, called as /api/{bereich}/{functionName}.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class WebFunction
        Inherits Attribute

        Public Enum RequestTypes
            [GET]
            POST
        End Enum

        ''' <summary>
        ''' None, Custom, ManualSecurity and Securable are other names of AllowAll: the function or its
        ''' security function decides.
        ''' </summary>
        Public Enum WebSecurityType
            AllowAll = 0
            None = 0
            Custom = 0
            ManualSecurity = 0
            Securable = 0
            FormsAuthentication = 1
            Token = 2
        End Enum

        Public Enum JSExportType
            [OBJECT]
            [GLOBAL]
            Route
            BINARY
            None
            DONT_GENERATE_CLIENT_EXPORT
        End Enum

        ''' <summary>
        ''' Text that is already JSON and is written to the response as it is.
        ''' </summary>
        Public Class JsonString
            Private ReadOnly m_Json As String
            Public Sub New(json As String)
                m_Json = json
            End Sub
            Public Overrides Function ToString() As String
                Return m_Json
            End Function
        End Class

        Public bereich As String
        Public requestType As RequestTypes = RequestTypes.GET
        Public securityType As WebSecurityType = WebSecurityType.FormsAuthentication
        Public exportType As JSExportType = JSExportType.OBJECT
        Public securityFuncName As String = ""
        Public securityFuncType As Type
        Public allowPlainTextPost As Boolean
        Public sessionWrite As Boolean
        Public returnsBlob As Boolean
        Public extendsSession As Boolean
        Public functionName As String = ""

        Public Sub New(bereich As String)
            Me.bereich = bereich
        End Sub
    End Class

    ''' <summary>
    ''' Marks a class that web functions take or return as data.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class WebDataType
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Marks a parameter whose value the security function receives in its parameter with the same attribute.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Parameter)>
    Public Class SecurableID
        Inherits Attribute
    End Class

    Public Class SecurableProjectID
        Inherits SecurableID
    End Class

    Public Class SecurableHID
        Inherits SecurableID
    End Class

    Public Class SecurableTicketUID
        Inherits SecurableID
    End Class
End Namespace
