Imports System.Text

Namespace Global.TORTERIO.BLL.WebApiBase
    ''' <summary>
    ''' What a web function answers: status, content type, body and, for files, the file name.
    ''' </summary>
    Public Class TORTERIOWebResponse
        Public Property StatusCode As HttpStatusCode
        Public Property ContentType As String
        Public Property Content As Byte()
        Public Property FileName As String
        Public Property Inline As Boolean

        ''' <summary>
        ''' Leaves ContentType and Content as Nothing, so the response has a status but no body.
        ''' </summary>
        Public Sub New(statusCode As HttpStatusCode)
            Me.StatusCode = statusCode
        End Sub

        ''' <summary>
        ''' The data is written as JSON.
        ''' </summary>
        Public Sub New(data As Object, statusCode As HttpStatusCode)
            Me.New(statusCode)
            ' Nothing data gives a body-less response instead of the JSON text of a null value.
            If data IsNot Nothing Then
                SetContentAsString(Global.WebApi.ParameterParsing.Serialize(data), WebApiConst.JsonContentType.MediaType, WebApiConst.UTF8Encoding)
            End If
        End Sub

        Public Sub New(mediaType As String, content As String, statusCode As HttpStatusCode)
            ' The encoding defaults to UTF-8 without a byte order mark.
            Me.New(mediaType, WebApiConst.UTF8Encoding, content, statusCode)
        End Sub

        Public Sub New(mediaType As String, encoding As Encoding, content As String, statusCode As HttpStatusCode)
            Me.New(statusCode)
            SetContentAsString(content, mediaType, encoding)
        End Sub

        ''' <summary>
        ''' The bytes are sent as given, and ContentType is mimeType without a charset.
        ''' </summary>
        Public Sub New(mimeType As String, data As Byte(), fileName As String, inline As Boolean, statusCode As HttpStatusCode)
            Me.New(statusCode)
            ContentType = mimeType
            Content = data
            Me.FileName = fileName
            Me.Inline = inline
        End Sub

        Public Sub SetContentAsString(content As String, mediaType As String, encoding As Encoding)
            ' Example: "text/plain" with the UTF-8 encoding gives "text/plain; charset=utf-8". A
            ' Nothing content makes GetBytes throw ArgumentNullException.
            ContentType = mediaType & "; charset=" & encoding.WebName
            Me.Content = encoding.GetBytes(content)
        End Sub
    End Class
End Namespace
