Imports System.Net.Http.Headers
Imports System.Text

Namespace Global.TORTERIO.BLL.WebApiBase
    Public Class WebApiConst
        ''' <summary>
        ''' Shared by every response; TORTERIOWebResponse reads its MediaType, "application/json".
        ''' </summary>
        Public Shared ReadOnly JsonContentType As New MediaTypeHeaderValue("application/json")
        ''' <summary>
        ''' False means no byte order mark is written, so the bytes start directly with the text.
        ''' Its WebName is "utf-8".
        ''' </summary>
        Public Shared ReadOnly UTF8Encoding As Encoding = New UTF8Encoding(False)
    End Class

    ''' <summary>
    ''' Hands the runtime the injected parameters of one request.
    ''' </summary>
    Public Interface IDefaultParameterProvider
        ''' <summary>
        ''' Each method supplies one of the parameter kinds that IsParameterDefault treats as
        ''' injected.
        ''' </summary>
        Function GetUser() As RKVViewWebUser
        Function GetDataSource() As XMLStructure.TORTERIODataSource
        Function GetSecurity() As Secure.Interface.SecurityProviderBase
        Function GetDoxInfrastructureContainer() As Global.DOX.Framework.Core.InfrastructureContainer
    End Interface
End Namespace
