Imports System.IO
Imports System.Net.Http
Imports System.Web
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Secure.Interface


Namespace WebFunctions
Public Class Comments

    <WebFunction("comments", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function GetCommentsBulk(ds As TORTERIODataSource, security As SecurityProviderBase, assignType As DocumentAssignType, keys As List(Of String)) As Object
        Dim result As New Dictionary(Of String, DataTable)

        ' A key that appears twice in the list makes Dictionary.Add throw, so each key may appear
        ' only once.
        For Each key As String In keys
            ' Passes Nothing as the start date, so each key gets whatever the single-key lookup
            ' returns without a date limit, keyed in the result by the key that was sent.
            Dim dt As DataTable = GetCommentsForUID(ds, security, assignType, key, Nothing)
            result.Add(key, TORTERIO.BLL.FMWebLayer.PrepareDataTable(dt))
        Next

        Return result
    End Function

    <WebFunction("comments", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetCommentsForUID(ds As TORTERIODataSource, security As SecurityProviderBase, assignType As DocumentAssignType, key As String, fromDate As Date?) As DataTable
        Return TORTERIO.BLL.Documents.Comments.GetCommentsForUID(ds, assignType, key, fromDate)
    End Function

    <WebFunction("comments", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetImageFromUID(ds As TORTERIODataSource, security As SecurityProviderBase, userId As Integer) As TORTERIOWebResponse
        Dim imagebytes As Byte() = TORTERIO.BLL.Documents.Comments.GetImageBytesFromUID(ds, userId)
        Dim result As TORTERIOWebResponse
        ' A missing image gives 404; any byte array is sent back with content type image/jpeg,
        ' whatever its real format.
        If Not imagebytes Is Nothing Then
            result = New TORTERIOWebResponse("image/jpeg", imagebytes, 200, True, Net.HttpStatusCode.OK)
        Else
            result = New TORTERIOWebResponse(Net.HttpStatusCode.NotFound)
        End If

        Return result
    End Function

    <WebFunction("comments", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function SaveCommentsBulk(ds As TORTERIODataSource, security As SecurityProviderBase, comments As Dictionary(Of String, Object)) As TORTERIOWebResponse
        ' The outer dictionary's keys are ignored; each value must carry "key", "msg",
        ' "assignType" and "crdat" entries.
        For Each comment In comments.Values.ToArray
            Dim key As Object = comment("key")
            Dim msg As Object = comment("msg")
            Dim assignType As Object = comment("assignType")
            ' RoundtripKind keeps the kind of an ISO 8601 string: for example
            ' "2020-01-01T10:00:00Z" parses as UTC. A string that cannot be parsed throws after
            ' the comments before it have already been passed to SaveComment.
            Dim creationdate As Date = Date.Parse(comment("crdat"), Nothing, System.Globalization.DateTimeStyles.RoundtripKind)

            ' The author is always the signed-in user rather than a value from the request, and
            ' assignType arrives as a number that is cast to the enum.
            TORTERIO.BLL.Documents.Comments.SaveComment(ds, security.CurrentUser.ID, CType(CInt(assignType), DocumentAssignType), CStr(key), CStr(msg), Nothing, creationdate)
        Next

        Return New TORTERIOWebResponse(Net.HttpStatusCode.OK)
    End Function

    <WebFunction("comments", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function SaveComment(ds As TORTERIODataSource, security As SecurityProviderBase, assignType As DocumentAssignType, key As String, msg As String, Optional file As StreamContent = Nothing) As TORTERIOWebResponse
        ' Always yields a Document, which is empty when no file was uploaded, so the business
        ' layer never receives Nothing here.
        Dim doc As Documents.Document = ConvertStreamToDocument(file)

        ' Passes Nothing as the creation date, unlike the bulk save, which forwards the date the
        ' client sent.
        TORTERIO.BLL.Documents.Comments.SaveComment(ds, security.CurrentUser.ID, assignType, key, msg, doc, Nothing)
        Return New TORTERIOWebResponse(Net.HttpStatusCode.OK)
    End Function

    Private Shared Function ConvertStreamToDocument(file As StreamContent) As Documents.Document
        Dim newdocument As New Documents.Document
        If Not file Is Nothing Then
            ' Blocks on the async read until the whole upload is in memory.
            newdocument.Data = file.ReadAsByteArrayAsync.Result
            ' Quoted filenames such as "\"report.pdf\"" lose their quotes; the extension then
            ' becomes ".pdf", including the dot.
            newdocument.SourceFile = file.Headers.ContentDisposition.FileName.Trim(Chr(34))
            newdocument.Ext = Path.GetExtension(newdocument.SourceFile)
        End If

        Return newdocument
    End Function


End Class

End Namespace
