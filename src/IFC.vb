Imports TORTERIO.BLL
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports System.Net.Http
Imports SecVB = Secure.Interface

Public Class IFC

    ''' <summary>
    ''' Returns a flag indicating the fact if the IFC viewer is enabled
    ''' </summary>
    <WebFunction("ifc", requestType:=WebFunction.RequestTypes.GET, exportType:=WebFunction.JSExportType.OBJECT)>
    Public Shared Function IsIfcEnabled(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase)
        Return FMWebLayer.GetWebConfigProperty(ds, "IFC_BetaEnabled", False)
    End Function

    ''' <summary>
    ''' IFC Tiles
    ''' </summary>
    <WebFunction("ifc", requestType:=WebFunction.RequestTypes.GET, exportType:=WebFunction.JSExportType.OBJECT)>
    Public Shared Function GetTile(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, tileId As String) As TORTERIOWebResponse
        ' A tile id is mapped to a file name. When the text after the last '-' is an integer and
        ' the id contains '.ifcbin', the name is the part before '.ifcbin' plus '-N.json':
        ' 'model.ifcbin-3' gives 'model-3.json'. Other ids containing '.ifcbin' or '.json' are
        ' used unchanged.
        Dim fileName As String = ""
        ' With no '-', LastIndexOf returns -1 and strNum becomes the whole id, which normally
        ' fails TryParse.
        Dim lastIndexOf As Integer = tileId.LastIndexOf("-", StringComparison.Ordinal)
        Dim strNum As String = tileId.Substring(lastIndexOf + 1)
        Dim tileNumber As Integer = 0

        If Integer.TryParse(strNum, tileNumber) AndAlso tileId.Contains(".ifcbin") Then
            fileName = tileId.Substring(0, tileId.IndexOf(".ifcbin", StringComparison.Ordinal)) & "-" & tileNumber & ".json"
        ElseIf (tileId.Contains(".ifcbin")) OrElse (tileId.Contains(".json")) Then
            fileName = tileId
        End If

        Dim file As Byte() = New Byte() {}
        Try
            ' An id matching neither rule leaves fileName empty. The path then resolves to the
            ' Streaming folder itself, ReadAllBytes throws, and the Catch answers 404.
            Dim tilePath As String = ResolveStreamingPath(fileName)
            ' Nothing means the name resolved outside the Streaming folder; this gets the same 404
            ' as a missing file.
            If tilePath Is Nothing Then
                Return New TORTERIOWebResponse(Net.HttpStatusCode.NotFound)
            End If
            file = System.IO.File.ReadAllBytes(tilePath)
        Catch ex As Exception
            Return New TORTERIOWebResponse(Net.HttpStatusCode.NotFound)
        End Try

        ' The bytes are always sent as application/json, whatever the file name ends in.
        Return New TORTERIOWebResponse("application/json", file, 200, True, Net.HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' IFC Upload
    ''' </summary>
    <WebFunction("ifc", requestType:=WebFunction.RequestTypes.POST, allowPlainTextPost:=True, exportType:=WebFunction.JSExportType.OBJECT)>
    Public Shared Function UploadTile(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, ifcModelId As StreamContent, filestream As StreamContent)
        ' The file name comes from the Content-Disposition header; Trim strips the double quotes
        ' that may surround it.
        Dim fileName As String = filestream.Headers.ContentDisposition.FileName.Trim("""")

        ' A name resolving outside Streaming is rejected with 400 before anything is written or
        ' inserted.
        Dim targetPath As String = ResolveStreamingPath(fileName)
        If targetPath Is Nothing Then
            Return New TORTERIOWebResponse(Net.HttpStatusCode.BadRequest)
        End If

        Dim paramList As List(Of Data.Common.DbParameter) = New List(Of Data.Common.DbParameter)

        Dim sqlInsertStatement As String = "insert into fmsProjectIfcModelFile (IFC_FILE_ID, IFC_MODEL_ID, FILE_NAME, FILE_PATH, CRUID, CRDAT, CHUID, CHDAT,END_DATE)
                    values (@FileGuid,@ModelID,@FileName,@FilePath,@CRUID,@CRDAT,@CHUID,@CHDAT,@EndDate);"

        paramList.Add(ds.GetNewParameter("@FileGuid", Guid.NewGuid()))
        paramList.Add(ds.GetNewParameter("@ModelID", ifcModelId.ReadAsStringAsync().Result))
        paramList.Add(ds.GetNewParameter("@FileName", fileName))
        ' FILE_PATH stores a relative '\Streaming\name' form, not the absolute targetPath the
        ' bytes go to.
        paramList.Add(ds.GetNewParameter("@FilePath", System.IO.Path.Combine("\Streaming", fileName)))
        paramList.Add(ds.GetNewParameter("@CRUID", security.CurrentUser.ID))
        paramList.Add(ds.GetNewParameter("@CRDAT", DateTime.Now))
        paramList.Add(ds.GetNewParameter("@CHUID", security.CurrentUser.ID))
        paramList.Add(ds.GetNewParameter("@CHDAT", DateTime.Now))
        paramList.Add(ds.GetNewParameter("@EndDate", DateTime.MaxValue))

        Dim file As Byte() = filestream.ReadAsByteArrayAsync().Result

        ' WriteAllBytes overwrites an existing file of the same name. The file is written before
        ' the row is inserted, so a failing insert leaves the file in place.
        System.IO.File.WriteAllBytes(targetPath, file)
        ds.RunQuery(sqlInsertStatement, paramList.ToArray())

        ' Success returns an empty string, whereas a rejected name returns a TORTERIOWebResponse.
        Return ""
    End Function

    Private Shared Function ResolveStreamingPath(fileName As String) As String
        ' The trailing separator matters for the prefix test below; without it, a sibling folder
        ' such as 'StreamingOld' would also pass.
        Dim baseDir As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(WebServerInteractions.WebServerPath, "Streaming" & System.IO.Path.DirectorySeparatorChar))
        ' GetFullPath collapses '..' segments, so '..\x.json' lands outside baseDir and fails the
        ' check. A rooted fileName replaces baseDir in Combine and also fails.
        Dim fullPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseDir, fileName))
        If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' IFC streaming models configured for a project
    ''' </summary>
    <WebFunction("ifc", requestType:=WebFunction.RequestTypes.GET, exportType:=WebFunction.JSExportType.OBJECT)>
    Public Shared Function GetIfcStreamingConfigForProjectId(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, projectId As Integer)
        ' Despite the left joins, the WHERE on ifcAssign.FMS_PROJECT_ID returns only models whose
        ' IFC project is assigned to projectId, with visible models first.
        Dim sql As String = "select ifcModel.NAME, ifcModel.DISPLAY_NAME, ifcModel.IS_VISIBLE from fmsProjectIfcModel ifcModel
                    left join fmsProjectIfcProject ifcProject on ifcProject.IFC_PROJECT_ID = ifcModel.IFC_PROJECT_ID
                    left join fmsProjectIfcProjectAssign ifcAssign on ifcAssign.IFC_PROJECT_ID = ifcModel.IFC_PROJECT_ID

                    where ifcAssign.FMS_PROJECT_ID = @projectId order by IS_VISIBLE desc"
        Return ds.RunQuery(sql, {ds.GetNewParameter("@projectId", projectId)})
    End Function

    <WebFunction("ifc", requestType:=WebFunction.RequestTypes.GET, exportType:=WebFunction.JSExportType.OBJECT)>
    Public Shared Function GetCadPointForWebPlanCoordinate(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, mangelCoordy As Double, mangelCoordx As Double, viewInfos As String)
        ' viewInfos must be a JSON ViewInfo; malformed JSON makes DeserializeObject throw.
        Dim planViewInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ViewInfo)(viewInfos)
        Return planViewInfo.GetReversePlanPoint(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(mangelCoordy, mangelCoordx))
    End Function

End Class
