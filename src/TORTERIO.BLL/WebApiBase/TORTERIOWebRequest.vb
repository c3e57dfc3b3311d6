Imports System.Web

Namespace Global.TORTERIO.BLL.WebApiBase
    ''' <summary>
    ''' One call of a web function: the method it reaches and the HTTP request it came with.
    ''' </summary>
    Public Class TORTERIOWebRequest
        Private ReadOnly m_Request As HttpRequest

        Public ReadOnly Property ApiMethod As ApiMethod
        Public ReadOnly Property RequestType As WebFunction.RequestTypes

        Public Sub New(apiMethod As ApiMethod, request As HttpRequest)
            Me.ApiMethod = apiMethod
            m_Request = request
            RequestType = If(request.HttpMethod = "GET", WebFunction.RequestTypes.GET, WebFunction.RequestTypes.POST)
        End Sub

        ''' <summary>
        ''' Adds the query parameters whose names the body did not give already.
        ''' </summary>
        Public Sub AddQueryParamsToDict(params As Dictionary(Of String, Object))
            For Each key As String In m_Request.QueryString.AllKeys
                If key IsNot Nothing AndAlso Not params.Keys.Any(Function(k) String.Equals(k, key, StringComparison.OrdinalIgnoreCase)) Then
                    params.Add(key, m_Request.QueryString(key))
                End If
            Next
        End Sub

        Public Function GetCookie(name As String) As String
            Return m_Request.Cookies(name)?.Value
        End Function

        Public Function GetUserAgent() As String
            Return m_Request.UserAgent
        End Function
    End Class
End Namespace
