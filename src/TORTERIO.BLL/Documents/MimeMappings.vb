Namespace Global.TORTERIO.BLL.Documents
    Public Class MimeMappings
        ''' <summary>
        ''' The MIME type of a file extension (with or without its dot); application/octet-stream when unknown.
        ''' </summary>
        Public Shared Function GetMimeType(ext As String) As String
            Return System.Web.MimeMapping.GetMimeMapping("file." & If(ext, "").TrimStart("."c))
        End Function
    End Class
End Namespace
