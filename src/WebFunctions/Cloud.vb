#If NETFRAMEWORK Then
Imports System.Data.Common
Imports System.Net.Http
Imports DOX.Framework.Core
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure
Imports Markup.Core
Imports Newtonsoft.Json
Imports Secure.Interface

Namespace WebFunctions
    ''' <summary>
    ''' Shared web functions in two groups. The first handles cloud document exchange: uploading and
    ''' downloading documents and listing documents for HIDs that a user reaches through cloud
    ''' appspaces. The second handles "baudoku" defects, 360° photo positions and their documents.
    ''' Every member takes the data source and security provider as its first two arguments and
    ''' keeps no state of its own.
    ''' </summary>
    Public Class Cloud

#Region "Document"
        ''' <summary>
        ''' Parses the document metadata from the posted XML and buffers the whole uploaded stream
        ''' into Data. It then stores the document through AddDocumentFromWeb and returns the new
        ''' document id, or -1 when the XML yields no document.
        ''' </summary>
        <WebFunction("cloud", requestType:=WebFunction.RequestTypes.Post, exportType:=WebFunction.JSExportType.None)>
        Public Shared Function Upload(ds As TORTERIODataSource, security As SecurityProviderBase, doc As String, file As StreamContent) As Integer
            Dim tDoc = Document.FromXmlString(doc)
            If tDoc IsNot Nothing Then
                tDoc.Data = file.ReadAsByteArrayAsync().Result
                Return AddDocumentFromWeb(ds, security, tDoc)
            End If
            Return -1
        End Function
        ''' <summary>
        ''' Stores a prepared document and is used by both Upload and AddMangelDokumentInternal. The
        ''' steps run in this order: create a thumbnail if missing, handle 360 photo archives,
        ''' ensure the exchange category and word exist, insert the document, then raise the export
        ''' event. The result is the id returned by DocumentHelper.AddDocument.
        ''' </summary>
        Private Shared Function AddDocumentFromWeb(ds As TORTERIODataSource, security As SecurityProviderBase, tDoc As Document) As Integer
            Dim newId As Integer
            ' A thumbnail is only generated when the caller supplied none; documents built by
            ' ToTORTERIODoc already carry one. A thumbnail failure is swallowed, so the document
            ' is still stored without a thumbnail.
            If tDoc.Thumbnail Is Nothing Then
                Try
                    tDoc.Thumbnail = FMDocuments.CreateThumbnail(tDoc.Data, 400, 400)
                Catch ex As Exception

                End Try
            End If
            ' HID-keyed documents tagged "360FotoDoku" go through the unzip event. The target
            ' folder under the web server path is the same 360FotoDoku folder that
            ' SynchronizeMaengel and Set360Maengel write their JSON files into.
            If tDoc.KeyType = DocumentHelper.DocumentKeyType.HID AndAlso tDoc.Schlagwoerter = "360FotoDoku" Then
                'Zip vom WebBrowser verwenden
                Dim args = New WebServerInteractions.Unzip360DataEventArgs(security, IO.Path.Combine(WebServerInteractions.WebServerPath, "360FotoDoku"), tDoc)
                WebServerInteractions.RaiseUnzipDataEvent(Nothing, args)
                ' The PathGuid chosen during the event is kept in Schlagwoerter2, so the stored
                ' document records where the archive was unpacked.
                tDoc.Schlagwoerter2 = args.PathGuid
                ' Data is overwritten only after the event has run, so the event args still hold
                ' the document with its uploaded bytes while handlers execute; the stored record
                ' does not keep the archive bytes.
                tDoc.Data = New Byte() {0, 1, 2, 3, 4}
            End If

            'Dokumentenaustausch Category-Word-Eintrag
            FMDocuments.CreateCategory(ds, "4224", "Dokumentenaustausch", "CLOUD", "Dokumentenaustausch")
            ' Runs before every insert, whatever category the document itself carries.
            FMDocuments.CreateWord(ds, 4224, 1, "Dokumentenaustausch")

            ' The current user's id is recorded as creator; the returned id is both the method
            ' result and the key passed to the export event.
            newId = DocumentHelper.AddDocument(tDoc, ds, Nothing, security.CurrentUser.ID)

            'Dokumentenaustausch - Falls es einen neure Aufnahme gibt, die noch offen oder deren Status noch nicht abgesetzt ist, soll eine Meldung abgesetzt werden
            If tDoc.Category = 4224 AndAlso tDoc.Word = 11 Then
                ' Only documents in category 4224 with word 11 reach this call; the new id is
                ' passed as a string.
                TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(ds, "AdminStudio", "CloudExport", CStr(newId), tDoc, security.CurrentUser.ID)
            End If
            Return newId
        End Function

        ''' <summary>
        ''' Returns document metadata without binary data: 404 when the id loads nothing, 403 when
        ''' IsDocumentAllowed rejects it, otherwise the document as an XML string. The return type
        ''' is Object because responses and strings are mixed.
        ''' </summary>
        <WebFunction("cloud", exportType:=WebFunction.JSExportType.None)>
        Public Shared Function DocumentNoData(ds As TORTERIODataSource, security As SecurityProviderBase, doxInv As InfrastructureContainer, docId As Integer) As Object
            Dim ret = DocumentHelper.LoadDocumentWithoutData(docId, ds)
            If ret Is Nothing Then Return New TORTERIOWebResponse(Net.HttpStatusCode.NotFound)
            If Not Dokumente.IsDocumentAllowed(ds, security, doxInv, ret) Then Return New TORTERIOWebResponse(Net.HttpStatusCode.Forbidden)
            Return ret.ToXmlString
        End Function
        ''' <summary>
        ''' Delegates entirely to Dokumente.GetDokument, including its permission handling, passing
        ''' 0 as the final argument.
        ''' </summary>
        <WebFunction("cloud", exportType:=WebFunction.JSExportType.None)>
        Public Shared Function Download(ds As TORTERIODataSource, security As SecurityProviderBase, doxInv As InfrastructureContainer, docId As Integer) As TORTERIOWebResponse
            Return Dokumente.GetDokument(ds, security, doxInv, docId, 0)
        End Function
        ''' <summary>
        ''' Returns the JSON list of HIDs with merged show/add rights for the user's first cloud
        ''' appspace. It returns Nothing when there is no user, no cloud appspace, or no
        ''' APPSPACE_UID column.
        ''' </summary>
        <WebFunction("cloud", exportType:=WebFunction.JSExportType.None)>
        Public Shared Function GetHIDs(ds As TORTERIODataSource, security As SecurityProviderBase) As WebFunction.JsonString
            Dim cloudAppTable = GetCloudAppspace(ds, security)
            If cloudAppTable IsNot Nothing AndAlso cloudAppTable.Rows.Count > 0 AndAlso cloudAppTable.Columns.Contains("APPSPACE_UID") Then
                ' Only the first appspace row is used when the user reaches several; the cell
                ' value is passed to the Guid parameter.
                Return CloudDataTableResult(GetHIDsForAppspace(ds, security, cloudAppTable.Rows(0).Item("APPSPACE_UID")))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Finds appspaces assigned (XID=3) to any group the current user belongs to (XID=1) whose
        ''' comment contains "cloud". DISTINCT collapses an appspace reached through several groups
        ''' into one row. It returns Nothing when there is no current user.
        ''' </summary>
        Public Shared Function GetCloudAppspace(ds As TORTERIODataSource, security As SecurityProviderBase) As DataTable
            If security IsNot Nothing AndAlso security.CurrentUser IsNot Nothing Then
                Dim strSQL As String = "SELECT DISTINCT APPS.* FROM TORTERIO_DOX.APPSPACES AS APPS" & vbNewLine
                strSQL &= "INNER JOIN TORTERIO_DOX.SEC_ASSIGN AS ASSIGN ON APPS.APPSPACE_UID=ASSIGN.Id1" & vbNewLine
                strSQL &= "INNER JOIN (SELECT ID1 AS USERID, ID2 as GROUPID FROM TORTERIO_DOX.SEC_ASSIGN WHERE XID=1) AS GROUPS ON GROUPS.GROUPID=ASSIGN.Id2" & vbNewLine
                strSQL &= "WHERE GROUPS.USERID=@uid AND COMMENT like '%cloud%' AND ASSIGN.XID=3" & vbNewLine
                Return ds.RunQuery(strSQL, ds.GetNewParameter("@uid", security.CurrentUser.ID))
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Lists HIDs the user may see in one appspace. The query takes the user's groups that are
        ''' also assigned to the appspace, then the HIDs assigned to those groups (XID=130). Each
        ''' HID gets flags DocShow and DocAdd, set to 1 when the group has the Documents_Show or
        ''' Documents_Add command (XID=2). PIDX rows match by prefix, so an assigned HID also yields
        ''' every INTEND = 2 row whose HID begins with it.
        ''' </summary>
        Public Shared Function GetHIDsForAppspace(ds As TORTERIODataSource, security As SecurityProviderBase, pAppspaceUID As Guid) As DataTable
            If security IsNot Nothing AndAlso security.CurrentUser IsNot Nothing Then
                Dim strSQL As String = "SELECT distinct poid.HID, poid.Name, poid.Description, poid.Comment, hids.DocShow, hids.DocAdd FROM TORTERIO_DOX.PIDX AS poid
INNER JOIN (
    SELECT hidassign.Id2 as HID, groupassign.GroupID,
	case WHEN (
		Select TOP 1 cmd.[NAME] from TORTERIO_DOX.SEC_ASSIGN as cmdAssign
		INNER JOIN TORTERIO_DOX.COMMAND as cmd on cmd.NAME = 'Documents_Show' and cmd.ID = cmdAssign.Id1
		where cmdAssign.XID = 2 and cmdAssign.Id2 = groupassign.GroupID
	) is null THEN 0 else 1 end as DocShow,
	case WHEN (
		Select TOP 1 cmd.[NAME] from TORTERIO_DOX.SEC_ASSIGN as cmdAssign
		INNER JOIN TORTERIO_DOX.COMMAND as cmd on cmd.NAME = 'Documents_Add' and cmd.ID = cmdAssign.Id1
		where cmdAssign.XID = 2 and cmdAssign.Id2 = groupassign.GroupID
	) is null THEN 0 else 1 end as DocAdd
	FROM TORTERIO_DOX.SEC_ASSIGN as hidassign
    INNER JOIN (
        SELECT usergroupassign.Id2 as GroupID from TORTERIO_DOX.SEC_ASSIGN as usergroupassign
        INNER JOIN (
            Select Id2 from TORTERIO_DOX.SEC_ASSIGN WHERE ID1 = @appspaceUID AND XID=3
        ) as appgroupassign on usergroupassign.Id2 = appgroupassign.Id2
        WHERE usergroupassign.XID=1 AND usergroupassign.Id1=@uid
    ) As groupassign  On hidassign.Id1=groupassign.GroupID where hidassign.XID=130
) As hids
ON poid.HID LIKE hids.HID + '%'
WHERE INTEND = 2"
                Dim params As New List(Of DbParameter)
                ' The appspace UID is bound as its string form; the user id is bound as the
                ' integer.
                params.Add(ds.GetNewParameter("@appspaceUID", pAppspaceUID.ToString()))
                params.Add(ds.GetNewParameter("@uid", security.CurrentUser.ID))

                Dim dt As DataTable = ds.RunQuery(strSQL, params.ToArray)
                ' Without rows the method falls through to Nothing; CloudDataTableResult then
                ' serialises that as JSON null.
                If dt?.Rows?.Count > 0 Then
                    ' Remove duplicates and merge the rights of all groups
                    Dim dtRes = dt.Clone()
                    ' Maps each HID string to the result row already created for it, so later
                    ' duplicates update that row instead of adding one.
                    Dim hids As New Dictionary(Of String, DataRow)
                    For Each dr In dt.Rows
                        Dim hid As String = dr("HID").ToString()
                        If hids.ContainsKey(hid) Then
                            Dim newDr = hids(hid)
                            newDr("DocShow") = CBool(newDr("DocShow")) OrElse CBool(dr("DocShow"))
                            newDr("DocAdd") = CBool(newDr("DocAdd")) OrElse CBool(dr("DocAdd"))
                        Else
                            Dim newDr As DataRow = dtRes.NewRow
                            For Each c As DataColumn In dtRes.Columns
                                ' Copies by column name, which works because dtRes is a schema
                                ' clone of dt.
                                newDr(c) = dr(c.ColumnName)
                            Next
                            dtRes.Rows.Add(newDr)
                            hids.Add(hid, newDr)
                        End If
                    Next

                    ' Marks the merged rows as unchanged so consumers see a plain result table.
                    dtRes.AcceptChanges()
                    Return dtRes
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the documents stored directly on one HID, newest first, optionally narrowed by
        ''' category and word (-1 means no filter). It returns Nothing unless the HID is among the
        ''' user's cloud HIDs with DocShow set.
        ''' </summary>
        <WebFunction("cloud", exportType:=WebFunction.JSExportType.None)>
        Public Shared Function GetCloudDokumente(ds As TORTERIODataSource, security As SecurityProviderBase, hid As String, Optional cat As Integer = -1, Optional wid As Integer = -1) As WebFunction.JsonString
            Dim cloudAppTable = GetCloudAppspace(ds, security)
            Dim hids = If(cloudAppTable.Rows.Count > 0, GetHIDsForAppspace(ds, security, cloudAppTable.Rows(0).Item("APPSPACE_UID")), Nothing)
            ' The match is an exact string comparison against the prefix-expanded list. A child
            ' HID is accepted only when GetHIDsForAppspace returned it as its own row.
            If hids Is Nothing OrElse Not hids.Rows.Cast(Of DataRow).Any(Function(r) r("HID").ToString() = hid AndAlso CBool(r("DocShow"))) Then Return Nothing
            ' No date, no id list and no inheritance, so the key is compared with ix.HID exactly.
            Return CloudDataTableResult(SelectCloudDokumente(ds, DocumentHelper.DocumentKeyType.HID, hid, cat, wid, Nothing, String.Empty, False))
        End Function
        ''' <summary>
        ''' Builds and runs the document list query. Inner joins to extension, category,
        ''' word-to-category and creator rows mean a document missing any of these is not returned.
        ''' </summary>
        Private Shared Function SelectCloudDokumente(ds As TORTERIODataSource,
                                           keyType As DocumentHelper.DocumentKeyType,
                                           key As String,
                                           CategoryId As Integer,
                                           WordId As Integer,
                                           LZDate As DateTime?,
                                           DocIDsSQLIN As String,
                                           queryInherited As Boolean) As DataTable
            Dim strSQL As String = ""
            If keyType = DocumentHelper.DocumentKeyType.HID Then
                'bei HID immer mit Backslash abschliessen
                If Not strSQL.EndsWith("\") Then strSQL &= "\"

            End If
            strSQL = "Select ix.ID,ix.Name,ix.Tooltip, usr.Name As Erstellername, ix.CRDAT, ext.Schlagwoerter, ext.Schlagwoerter2 FROM ixDoc As ix" & vbNewLine
            strSQL &= "inner join T_DOC_EXT As ext On ix.id=ext.docid" & vbNewLine
            strSQL &= "inner join T_DOC_CAT As cat On ext.CategoryId=cat.CategoryId" & vbNewLine
            strSQL &= "inner join T_DOC_WORDTOCAT As word On ext.CategoryId=word.CategoryId And ext.wid=word.wid" & vbNewLine
            strSQL &= "inner join ixUser As usr On ix.CRUID = usr.Id" & vbNewLine

            If keyType = DocumentHelper.DocumentKeyType.HID Then
                ' Without inheritance, only documents attached to exactly this HID qualify.
                If Not queryInherited Then
                    strSQL &= "WHERE ix.HID=@key"
                Else
                    ' With inheritance, the list also includes ancestor documents. An ancestor
                    ' counts when its HID plus '-' is a prefix of the key and its keywords hold a
                    ' "Vererben Ebene N" entry, found by splitting Schlagwoerter on ';'.
                    strSQL &= "WHERE ix.ID In (" & vbNewLine
                    strSQL &= "Select docschlag.ID" & vbNewLine
                    strSQL &= "from " & vbNewLine
                    strSQL &= "(" & vbNewLine
                    strSQL &= "	Select doc.id,ext.Schlagwoerter,doc.HID from ixDoc As doc" & vbNewLine
                    strSQL &= "	inner join T_DOC_EXT As ext On doc.id = ext.DocID" & vbNewLine
                    strSQL &= "	where len(ext.Schlagwoerter)>0 And Not doc.hid Is null And charindex('Vererben Ebene ',ext.Schlagwoerter)>0" & vbNewLine
                    strSQL &= "		and @key like doc.HID + '-%'" & vbNewLine
                    strSQL &= ") as docschlag" & vbNewLine
                    strSQL &= "cross apply dbo.spSplitString(Schlagwoerter,';')" & vbNewLine
                    strSQL &= "where PNR like 'Vererben Ebene %'" & vbNewLine
                    strSQL &= "and " & vbNewLine
                    'Anzahl Segmente Auftrag ist größer gleich Anzahl Hierarchieebenen
                    strSQL &= "convert(int,replace(pnr,'Vererben Ebene ','')) >= (len(@key) - LEN(replace(@key,'-',''))) - TORTERIO_DOX.GetElementIntend(docschlag.HID)" & vbNewLine
                    strSQL &= ")"
                    ' The outer query additionally requires each returned document's own HID to be
                    ' a prefix of the key.
                    strSQL &= "and @key like ix.HID + '%'"
                End If
            Else
                ' Every key type other than HID filters on RKVID instead.
                strSQL &= "WHERE ix.RKVID=@key"
            End If

            'Category und Word
            If CategoryId <> -1 Then
                strSQL &= " and ext.CategoryId=" & CategoryId
            End If
            If WordId <> -1 Then
                strSQL &= " and ext.WID=" & WordId
            End If

            'wenn LZ ungleich null
            If LZDate IsNot Nothing Then
                strSQL &= " and (ext.LaufzeitVon <= @lzdate or ext.LaufzeitVon is NULL) and (ext.LaufzeitBis >= @lzdate or ext.LaufzeitBis is NULL)"
            End If
            ' The value is inserted verbatim as the body of an IN list, so callers must pass a
            ' ready comma-separated id list.
            If DocIDsSQLIN <> String.Empty Then
                strSQL &= " and ix.ID in (" & DocIDsSQLIN & ")"
            End If

            strSQL &= " order by ix.CRDAT desc"

            ' @lzdate is only bound when the date filter was appended, and only the date part is
            ' used.
            If LZDate IsNot Nothing Then
                Return ds.RunQuery(strSQL, ds.GetNewParameter("@key", key), ds.GetNewParameter("@lzdate", LZDate.Value.Date))
            End If
            Return ds.RunQuery(strSQL, ds.GetNewParameter("@key", key))
        End Function

        ''' <summary>
        ''' Newtonsoft serialises a DataTable as an array of row objects keyed by column name and
        ''' serialises Nothing as null.
        ''' </summary>
        Private Shared Function CloudDataTableResult(dt As DataTable) As WebFunction.JsonString
            Return New WebFunction.JsonString(JsonConvert.SerializeObject(dt))
        End Function
#End Region

#Region "Mängel"
        ''' <summary>
        ''' Saves defects in one of two modes. Database mode needs write rights on Baudokumentation
        ''' plus either the OwnCloudMode setting or no dokuid; it imports the defects and returns
        ''' the UID mapping from ImportMaengelFromDoku. Otherwise both JSON payloads are written
        ''' into the 360FotoDoku folder named by dokuid, and the method returns Nothing, or 400 when
        ''' there is no dokuid or folder.
        ''' </summary>
        <WebFunction("baudoku", exportType:=WebFunction.JSExportType.None, requestType:=WebFunction.RequestTypes.Post)>
        Public Shared Function SynchronizeMaengel(ds As TORTERIODataSource, security As SecurityProviderBase, dokuid As Guid?, maengelJSON As String, maengelPOS As String, Optional viewInfo As String = Nothing) As Object
            Dim mapping As Dictionary(Of Guid, Guid) = Nothing
            ' Example: write right, OwnCloudMode false and a dokuid selects file mode. Without the
            ' write right, a missing dokuid gives 400.
            If security.GetInheritedSecPolicy("Baudokumentation").AllowWrite AndAlso (FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_OwnCloudMode", False) OrElse Not dokuid.HasValue) Then
                Dim createdBy As Integer = security.CurrentUser.ID
                Dim Maengel As JsonMaengel = JsonConvert.DeserializeObject(Of JsonMaengel)(maengelJSON)
                Dim mangelPositions As JsonMaengelPosition = JsonConvert.DeserializeObject(Of JsonMaengelPosition)(maengelPOS)
                Dim info As ViewInfo = Nothing
                If viewInfo IsNot Nothing Then
                    info = JsonConvert.DeserializeObject(Of ViewInfo)(viewInfo)
                End If
                ' The view info is passed under the empty key; it is Nothing when the request
                ' carried none.
                mapping = FMBauDoku.ImportMaengelFromDoku(ds, Maengel, mangelPositions, createdBy, New Dictionary(Of String, ViewInfo) From {{"", info}}, True, True)

                'set ATV Status
                If FMWebLayer.GetWebConfigInteger(ds, "Baudoku_DokuATVBereichMaengel", 10000) > -1 Then
                    SetMaengelATVStatus(ds, Maengel, createdBy)
                End If
            Else
                If dokuid.HasValue Then
                    'create a json file and save
                    Dim articlePath = IO.Path.Combine(WebServerInteractions.WebServerPath, "360FotoDoku", dokuid.ToString() + "/")
                    If IO.Directory.Exists(articlePath) Then
                        Dim maengelFilePath = System.IO.Path.Combine(articlePath, "maengel.json")
                        Dim maengelPosFilePath = System.IO.Path.Combine(articlePath, "maengelPosition.json")
                        ' Both files are replaced as a whole, unlike Set360Maengel, which merges
                        ' by key.
                        System.IO.File.WriteAllText(maengelFilePath, maengelJSON)
                        System.IO.File.WriteAllText(maengelPosFilePath, maengelPOS)
                    Else
                        Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.BadRequest)
                    End If
                Else
                    Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.BadRequest)
                End If
            End If
            Return mapping
        End Function


        ''' <summary>
        ''' Reads an uploaded file and attaches it to a defect. It answers 200 even when no file was
        ''' sent or no defect matched, because the internal result is not checked.
        ''' </summary>
        <WebFunction("baudoku", exportType:=WebFunction.JSExportType.None, requestType:=WebFunction.RequestTypes.Post, sessionWrite:=True)>
        Public Shared Function AddMangelDokument(ds As TORTERIODataSource, security As SecurityProviderBase, mangelUID As Guid, file As StreamContent) As Object
            If file IsNot Nothing Then
                Dim fileData = file.ReadAsByteArrayAsync.Result
                ' The Content-Disposition filename may be quoted; the quotes are stripped in
                ' AddMangelDokumentInternal.
                Dim fileName As String = file.Headers.ContentDisposition.FileName
                AddMangelDokumentInternal(ds, security, mangelUID, fileName, fileData)
            End If


            Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.OK)
        End Function


        ''' <summary>
        ''' Looks up the defect by UID and stores the file as a compressed category 4000, word 1
        ''' document keyed by the defect UID. When an id comes back, it copies the document to the
        ''' linked order. It returns True whenever the defect exists, even if the copy step was
        ''' skipped, and False when it does not.
        ''' </summary>
        Public Shared Function AddMangelDokumentInternal(ds As TORTERIODataSource, security As SecurityProviderBase, mangelUID As Guid, fileName As String, fileData As Byte()) As Boolean
            'push data to mangel
            'select
            Dim sqlRes As DataTable = FMBauDoku.SelectMaengel(ds, mangelUID.ToString, False)
            Dim createdBy As Integer = security.CurrentUser.ID

            If sqlRes IsNot Nothing AndAlso sqlRes.Rows.Count > 0 Then
                Dim dr As DataRow = sqlRes.Rows(0)

                Dim RKVID = dr("MANGEL_UID").ToString()
                'create document and add to mangel
                Dim bsp As Document = ToTORTERIODoc(fileData, RKVID, 4000, 1, True)
                If Not String.IsNullOrWhiteSpace(fileName) Then
                    ' Example: a header value "\"plan.pdf\"" becomes plan.pdf, giving Ext ".pdf".
                    fileName = fileName.Replace("""", "")
                End If
                bsp.Name = fileName
                bsp.Label = fileName
                bsp.Bezeichnung = fileName
                bsp.Ext = IO.Path.GetExtension(fileName)
                bsp.FileSize = fileData.Length
                bsp.SourceFile = fileName
                bsp.KeyType = DocumentHelper.DocumentKeyType.RKVID

                ' RKVID key type and category 4000 mean neither the 360 unzip branch nor the
                ' export event in AddDocumentFromWeb applies here.
                Dim docId As Integer = AddDocumentFromWeb(ds, security, bsp)
                If docId > -1 Then
                    FMBauDoku.CopyMangelDocumentToAuftrag(ds, dr("MANGEL_UID"), docId)
                End If
                Return True
            End If
            Return False

        End Function

        ''' <summary>
        ''' Takes a map from old to new defect UID and links existing documents to the new defect.
        ''' For each defect found under a map key, documents under two RKVIDs each get a Mangel
        ''' assignment pointing at the mapped UID. The first RKVID is the plain UID; the second is
        ''' the prefixed form. A null or empty map just returns 200.
        ''' </summary>
        <WebFunction("baudoku", exportType:=WebFunction.JSExportType.None, requestType:=WebFunction.RequestTypes.Post)>
        Public Shared Function AddMangelZuweisungen(ds As TORTERIODataSource, security As SecurityProviderBase, uidChanges As Dictionary(Of Guid, Guid)) As Object

            If uidChanges?.Count > 0 Then
                Dim maengelList As List(Of String) = New List(Of String)
                For Each uid As Guid In uidChanges.Keys
                    maengelList.Add(uid.ToString())
                Next
                Dim sqlRes As DataTable = FMBauDoku.SelectMaengel(ds, maengelList, False)

                For Each dr As DataRow In sqlRes.Rows
                    Dim mangelUID = dr("MANGEL_UID")
                    ' Only defects that both exist in the database and appear as map keys are
                    ' processed.
                    If uidChanges.ContainsKey(mangelUID) Then
                        Dim hids = New List(Of String) 'hids suche
                        hids.Add(mangelUID.ToString())
                        ' Example: RKV_ID "ABCDEF123" with UID g gives the extra key "ABCDEF_g".
                        ' An RKV_ID shorter than 6 characters adds no extra key, which also keeps
                        ' Substring in range.
                        If Not IsDBNull(dr("RKV_ID")) AndAlso dr("RKV_ID") <> String.Empty AndAlso dr("RKV_ID").ToString().Length >= 6 Then
                            hids.Add(dr("RKV_ID").ToString().Substring(0, 6) & "_" & dr("MANGEL_UID").ToString())
                        End If

                        For Each hid In hids
                            Dim dtDocs As DataTable = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.RKVID, hid)
                            For Each drDoc In dtDocs?.Rows
                                ' The typed key's runtime type decides which assign column is
                                ' filled; any other type leaves all three unset.
                                Dim assignId = DocumentAssign.GetKeyValueTyped(DocumentAssignType.Mangel, uidChanges(mangelUID))
                                Dim daNew As New DocumentAssign

                                daNew.AssignType = DocumentAssignType.Mangel
                                daNew.DocId = drDoc("ID")

                                Select Case assignId.GetType
                                    Case GetType(Integer)
                                        daNew.AssignKeyInt = assignId
                                    Case GetType(String)
                                        daNew.AssignKeyStr = assignId
                                    Case GetType(Guid)
                                        daNew.AssignKeyUid = assignId
                                End Select

                                FMDocuments.InsertDocumentAssign(ds, daNew, security.CurrentUser.ID)

                            Next
                        Next
                    End If
                Next
            End If
            Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.OK)
        End Function


        ''' <summary>
        ''' Applies a quick action to a defect and returns False when the action id is unknown. It
        ''' always stores the completion date on the defect. With a linked order it sets the order's
        ''' status and completion date; otherwise it closes the defect only when the action's target
        ''' status is a closed state.
        ''' </summary>
        <WebFunction("baudoku", exportType:=WebFunction.JSExportType.None, requestType:=WebFunction.RequestTypes.Post)>
        Public Shared Function DoQuickaction(ds As TORTERIODataSource, security As SecurityProviderBase, mangelUID As Guid, quickAction As Integer, Optional erledigungsDatum As Date? = Nothing) As Boolean
            Dim drAction As DataRow = ds.GetFirstRow("select * from T_FM_BAUDOKU_QUICKACTIONS where AutoID = " & quickAction)
            ' The default of now is set before the lookup, so the same date reaches both the
            ' defect and the order.
            If Not erledigungsDatum.HasValue Then
                erledigungsDatum = Date.Now
            End If
            If drAction IsNot Nothing Then

                'update Auftrag
                Dim auftragID As Integer = FMBauDoku.GetAuftragIdZuMangel(ds, mangelUID.ToString())
                ' Looked up in both branches but only used for defects without an order; it is
                ' Nothing when the status number has no ATV_Status row.
                Dim isClosedStatus = ds.GetValue("select ClosedState from ATV_Status where StatusNum = @status", ds.GetNewParameter("@status", drAction("TargetStatusNum")))


                Dim sql As String = "update T_FM_BAUDOKU_MANGEL set MASSNAHME_ERLEDIGTDT = @datum where MANGEL_UID = @mangelUID"
                ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@datum", erledigungsDatum), ds.GetNewParameter("@mangelUID", mangelUID))
                If auftragID > 0 Then
                    'aktualisiere ATV Status

                    Dim drAufVw = FMAuftragsverwaltung.GetAuftragFromID(ds, auftragID)
                    If drAufVw IsNot Nothing Then
                        Dim rowAufVw As DataRow = drAufVw.Row()
                        rowAufVw("StatusNum") = drAction("TargetStatusNum")
                        rowAufVw("Erledigungsdatum") = erledigungsDatum.Value
                        FMAuftragsverwaltung.SaveAuftrag(ds, rowAufVw, security.CurrentUser.ID)

                    End If
                Else
                    'update Mangel
                    If (isClosedStatus IsNot Nothing AndAlso isClosedStatus) Then
                        sql = "update T_FM_BAUDOKU_MANGEL set STATUS = @status where MANGEL_UID = @mangelUID"
                        ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@status", FMBauDoku.MangelStatus.Geschlossen), ds.GetNewParameter("@mangelUID", mangelUID))
                    End If
                End If
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Converts the clicked plan point to drawing coordinates through the project's view info,
        ''' then records a camera position. When no plan or view info exists, the raw X/Y are
        ''' stored. The position carries the room's RKV_ID and trade id when an area in the drawing
        ''' contains the point, and the method always answers 200.
        ''' </summary>
        <WebFunction("baudoku", exportType:=WebFunction.JSExportType.None, requestType:=WebFunction.RequestTypes.Post)>
        Public Shared Function SaveFotoPosition(ds As TORTERIODataSource, security As SecurityProviderBase, DWG_FULL_PATH As String, DWF_FULL_PATH As String, X As Double, Y As Double, project As Integer, floorID As String) As WebApiBase.TORTERIOWebResponse
            Dim pPoint As New TORTERIOPoint(X, Y)
            'calulate to wcs
            Dim projectRow As DataRow = FMWebPlan.SelectWebPlanByProjectId(ds, project)
            If projectRow IsNot Nothing Then
                Dim vi As ViewInfo = FMWebPlan.GetViewInfo(ds, projectRow("PLAN_ID"))
                If vi IsNot Nothing Then
                    ' GetReversePlanPoint goes from plan to drawing; GetWebStandpunkte applies
                    ' GetPlanPoint to go back when reading.
                    pPoint = vi.GetReversePlanPoint(pPoint)
                End If
            End If

            Dim rkvNr As String = String.Empty
            Dim gewerkId As Integer? = Nothing
            Dim drArea As DataRow = FMRKVLayer.GetAreaRowByPoint(ds, pPoint.X, pPoint.Y, DWG_FULL_PATH)

            ' With no area at the point, the position is stored with an empty RKV number and no
            ' trade id.
            If Not drArea Is Nothing Then
                rkvNr = drArea("RKV_ID").ToString
                gewerkId = DirectCast(drArea("GEWERK_ID"), Integer?)
            End If

            FMBauDoku.InsertKameraPositionWeb(ds, pPoint.X, pPoint.Y, 0, 1, True, rkvNr, gewerkId, DWG_FULL_PATH, DWF_FULL_PATH, floorID, security.CurrentUser.ID)

            Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.OK)
        End Function

        ''' <summary>
        ''' Moves existing photo positions: the point goes through the same plan-to-drawing
        ''' conversion, and X/Y are updated on every row with the given RKV_ID.
        ''' </summary>
        <WebFunction("baudoku", exportType:=WebFunction.JSExportType.None, requestType:=WebFunction.RequestTypes.Post)>
        Public Shared Function UpdateFotoPosition(ds As TORTERIODataSource, security As SecurityProviderBase, RKV_ID As String, project As Integer, DWG_FULL_PATH As String, DWF_FULL_PATH As String, X As Double, Y As Double) As WebApiBase.TORTERIOWebResponse
            Dim pPoint As New TORTERIOPoint(X, Y)
            'calulate to wcs
            Dim projectRow As DataRow = FMWebPlan.SelectWebPlanByProjectId(ds, project)
            If projectRow IsNot Nothing Then
                Dim vi As ViewInfo = FMWebPlan.GetViewInfo(ds, projectRow("PLAN_ID"))
                If vi IsNot Nothing Then
                    pPoint = vi.GetReversePlanPoint(pPoint)
                End If
            End If

            Dim iup As New InsertUpateManager(ds, "T_FM_BAUDOKU_FOTOPOSITION")
            iup.AddWhereParameter("RKV_ID", RKV_ID)
            iup.AddDataParameter("X", pPoint.X)
            iup.AddDataParameter("Y", pPoint.Y)
            iup.PerformUpdate()
            Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.OK)
        End Function


        ''' <summary>
        ''' Requires write rights on Baudokumentation, else 403. It deletes every document keyed by
        ''' RKV_ID, then the single position row with POS_UID. Both keys are used independently, so
        ''' all documents of that RKV_ID go even if other positions share it.
        ''' </summary>
        <WebFunction("baudoku", exportType:=WebFunction.JSExportType.None, requestType:=WebFunction.RequestTypes.Post)>
        Public Shared Function RemoveFotoPosition(ds As TORTERIODataSource, security As SecurityProviderBase, RKV_ID As String, POS_UID As Guid, project As Integer, DWG_FULL_PATH As String, DWF_FULL_PATH As String) As WebApiBase.TORTERIOWebResponse
            If Not security.GetInheritedSecPolicy("Baudokumentation").AllowWrite Then Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.Forbidden)
            Dim dt = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.RKVID, RKV_ID)
            If dt?.Rows.Count > 0 Then
                'delete all my former docs (documentassign will be deleted too)
                For Each dr In dt.Rows
                    FMDocuments.DeleteDocument(ds, dr("ID"))
                Next
            End If

            Dim sql = "DELETE FROM T_FM_BAUDOKU_FOTOPOSITION where POS_UID = @POS_UID"
            ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@POS_UID", POS_UID))

            Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.OK)
        End Function

        ''' <summary>
        ''' Same two modes as SynchronizeMaengel, with three differences. Company-restricted read
        ''' also grants database mode, and the import flag is False. File mode merges into the
        ''' existing JSON files instead of replacing them. When both a file and mangelUID are given,
        ''' the file is attached through AddMangelDokument, and success answers 200 in either mode.
        ''' </summary>
        <WebFunction("baudoku", exportType:=WebFunction.JSExportType.None, requestType:=WebFunction.RequestTypes.Post)>
        Public Shared Function Set360Maengel(ds As TORTERIODataSource, security As SecurityProviderBase, dokuid As Guid?, maengelJSON As String, maengelPOS As String, Optional viewInfo As String = Nothing, Optional mangelUID As Guid? = Nothing, Optional file As StreamContent = Nothing) As WebApiBase.TORTERIOWebResponse
            Dim role As ISecurityPolicy = security.GetInheritedSecPolicy("Baudokumentation")
            Dim readCompany As Boolean = security.GetInheritedSecPolicy("Baudokumentation_RestrictToCompany").AllowRead
            If (role.AllowWrite OrElse readCompany) AndAlso (FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_OwnCloudMode", False) OrElse Not dokuid.HasValue) Then
                Dim createdBy As Integer = security.CurrentUser.ID
                Dim Maengel As JsonMaengel = JsonConvert.DeserializeObject(Of JsonMaengel)(maengelJSON)
                Dim mangelPositions As JsonMaengelPosition = JsonConvert.DeserializeObject(Of JsonMaengelPosition)(maengelPOS)
                Dim info As ViewInfo = Nothing
                If viewInfo IsNot Nothing Then
                    info = JsonConvert.DeserializeObject(Of ViewInfo)(viewInfo)
                End If
                ' The UID mapping returned by the import is discarded here.
                FMBauDoku.ImportMaengelFromDoku(ds, Maengel, mangelPositions, createdBy, New Dictionary(Of String, ViewInfo) From {{"", info}}, True, False)

                If file IsNot Nothing AndAlso mangelUID.HasValue Then
                    AddMangelDokument(ds, security, mangelUID.Value, file)
                End If
            Else
                If dokuid.HasValue Then
                    'create a json file and save
                    Dim articlePath = IO.Path.Combine(WebServerInteractions.WebServerPath, "360FotoDoku", dokuid.ToString() + "/")
                    If IO.Directory.Exists(articlePath) Then
                        Dim maengelFilePath = System.IO.Path.Combine(articlePath, "maengel.json")
                        Dim maengelPosFilePath = System.IO.Path.Combine(articlePath, "maengelPosition.json")

                        'only update the one element
                        Dim newMaengel As JsonMaengel = JsonConvert.DeserializeObject(Of JsonMaengel)(maengelJSON)
                        Dim newMaengelPos As JsonMaengelPosition = JsonConvert.DeserializeObject(Of JsonMaengelPosition)(maengelPOS)

                        ' When a file is absent, the merge starts from a newly constructed object.
                        Dim oldMaengel As New JsonMaengel
                        Dim oldMaengelPos As New JsonMaengelPosition
                        If IO.File.Exists(maengelFilePath) Then
                            oldMaengel = JsonConvert.DeserializeObject(Of JsonMaengel)(IO.File.ReadAllText(maengelFilePath))
                        End If
                        If IO.File.Exists(maengelPosFilePath) Then
                            oldMaengelPos = JsonConvert.DeserializeObject(Of JsonMaengelPosition)(IO.File.ReadAllText(maengelPosFilePath))
                        End If

                        'update the information
                        For Each item In newMaengel.Maengel
                            ' Remove then Add replaces by key. Example: old {a, b} merged with new
                            ' {b', c} gives {a, b', c}.
                            If oldMaengel.Maengel.ContainsKey(item.Key) Then
                                oldMaengel.Maengel.Remove(item.Key)
                            End If
                            oldMaengel.Maengel.Add(item.Key, item.Value)
                        Next

                        For Each item In newMaengelPos.Positions
                            If oldMaengelPos.Positions.ContainsKey(item.Key) Then
                                oldMaengelPos.Positions.Remove(item.Key)
                            End If
                            oldMaengelPos.Positions.Add(item.Key, item.Value)
                        Next


                        ' The merged objects are serialised back and overwrite both files.
                        System.IO.File.WriteAllText(maengelFilePath, JsonConvert.SerializeObject(oldMaengel))
                        System.IO.File.WriteAllText(maengelPosFilePath, JsonConvert.SerializeObject(oldMaengelPos))
                    Else
                        Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.BadRequest)
                    End If
                Else
                    Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.BadRequest)
                End If
            End If
            Return New WebApiBase.TORTERIOWebResponse(Net.HttpStatusCode.OK)
        End Function
#End Region

        ''' <summary>
        ''' Builds a new master document for the given key, category and word. Text fields are empty
        ''' strings and dates are Nothing, with DestFile "Web" and KeyType HID. The bytes go through
        ''' SetNewDocumentData, optionally zip-compressed, and a 400×400 thumbnail is attempted;
        ''' failures leave Thumbnail Nothing.
        ''' </summary>
        Private Shared Function ToTORTERIODoc(tDatei() As Byte, tHID As String, tCat As Integer, tWord As Integer, Optional doZipCompress As Boolean = False) As Document
            Dim newDoc As New Document

            newDoc.Category = tCat
            newDoc.Word = tWord
            newDoc.Firma = -1
            newDoc.Aktenzeichnung = ""
            newDoc.Bezeichnung = ""
            newDoc.DatumBegin = Nothing
            newDoc.DatumEnde = Nothing
            newDoc.DatumErinnerung = Nothing
            newDoc.DatumVertrag = Nothing
            newDoc.EMail1 = ""
            newDoc.EMail2 = ""
            newDoc.EMail3 = ""
            newDoc.Kurzinfo = ""
            newDoc.LaufzeitBis = Nothing
            newDoc.LaufzeitVon = Nothing
            newDoc.Name = ""
            newDoc.SourceFile = ""
            newDoc.Key = tHID
            newDoc.FileChangeDate = Nothing
            newDoc.FileCreateDate = Nothing
            newDoc.Thumbnail = Nothing
            newDoc.DestFile = "Web"
            newDoc.Schlagwoerter = ""
            newDoc.Schlagwoerter2 = ""
            newDoc.Sub_Key_Type = ""
            newDoc.Sub_Key_Value = ""
            newDoc.KeyType = DocumentHelper.DocumentKeyType.HID
            newDoc.DataType = DocumentHelper.DocumentDataType.Masterdocument
            newDoc.Ext = ""
            newDoc.Label = ""

            newDoc.SetNewDocumentData(tDatei, True, doZipCompress)

            'create Thumbnail
            If tDatei IsNot Nothing Then
                Try
                    newDoc.Thumbnail = FMDocuments.CreateThumbnail(tDatei, 400, 400)
                Catch ex As Exception

                End Try
            End If

            ' These checks guarantee the five text fields are non-Nothing in the returned
            ' document, whatever SetNewDocumentData did to them.
            If newDoc.Schlagwoerter Is Nothing Then
                newDoc.Schlagwoerter = ""
            End If
            If newDoc.Schlagwoerter2 Is Nothing Then
                newDoc.Schlagwoerter2 = ""
            End If
            If newDoc.Sub_Key_Type Is Nothing Then
                newDoc.Sub_Key_Type = ""
            End If
            If newDoc.Sub_Key_Value Is Nothing Then
                newDoc.Sub_Key_Value = ""
            End If
            If newDoc.Aktenzeichnung Is Nothing Then
                newDoc.Aktenzeichnung = ""
            End If


            Return newDoc
        End Function

        ''' <summary>
        ''' For each closed defect with a linked order, copies the defect's ATV status and editor
        ''' onto the order row and saves it as the given user. A null or empty defect set does
        ''' nothing. Unlike DoQuickaction, the completion date is not touched.
        ''' </summary>
        Private Shared Sub SetMaengelATVStatus(ds As TORTERIODataSource, tMaengel As JsonMaengel, userId As Integer)
            If tMaengel?.Maengel?.Count > 0 Then
                For Each mangel In tMaengel.Maengel.Values
                    If mangel IsNot Nothing AndAlso mangel.State = MangelState.Geschlossen Then
                        Dim auftragID As Integer = FMBauDoku.GetAuftragIdZuMangel(ds, mangel.UID.ToString())


                        If auftragID > 0 Then
                            'aktualisiere ATV Status

                            Dim drAufVw = FMAuftragsverwaltung.GetAuftragFromID(ds, auftragID)
                            If drAufVw IsNot Nothing Then
                                Dim rowAufVw As DataRow = drAufVw.Row()
                                rowAufVw("StatusNum") = mangel.ATVStatus
                                rowAufVw("Bearbeiter") = mangel.ATVBearbeiter
                                FMAuftragsverwaltung.SaveAuftrag(ds, rowAufVw, userId)

                            End If
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns the documents with thumbnails of the defects in a specific project.
        ''' </summary>
        <WebFunction("plan", securityFuncName:="IsAllowedProject", securityFuncType:=GetType(FMWebPlan))>
        Public Shared Function GetMangelDocThumbnailsForProject(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableProjectID> projectId As Integer) As Object
            ' Requires read on Baudokumentation, else Nothing. Documents match when their RKVID
            ' ends with the defect UID, compared in lower case, which covers both the plain UID
            ' and the prefixed keys created by AddMangelZuweisungen. The WHERE conditions on plan
            ' and document discard unmatched left-join rows, and only documents with a stored
            ' thumbnail are returned.
            If security.GetInheritedSecPolicy("Baudokumentation").AllowRead Then
                Dim sqlSelect = "select mangel.MANGEL_UID, doc.Name, doc.ID from T_FM_BAUDOKU_MANGEL mangel
					left join T_FM_BAUDOKU_POSITION pos on mangel.MANGEL_UID=pos.MANGEL_UID
					left join fmsProjectWebPlan fmsPlan on pos.DWF_PATH + '\' + pos.DWF_NAME = fmsPlan.DWF_NAME and fmsPlan.END_DATE is null
					left join ixDoc doc on right(RKVID,len(lower(mangel.MANGEL_UID)))=lower(mangel.MANGEL_UID)
					left join T_DOC_BIN docbin on doc.ID = docbin.DocID
					where fmsPlan.PROJECT_ID = @projectID and doc.ID is not null and docbin.Thumbnail is not null"


                Return ds.RunQuery(sqlSelect, ds.GetNewParameter("@projectID", projectId))
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns 360 camera standpoints for a project with coordinates in plan space and a
        ''' "fotos" list per point. Access needs read on BaudokumentationFotos or a Baudokumentation
        ''' group level of 100 or less. Without rights, plan, view info or rows, the result is an
        ''' empty list rather than Nothing.
        ''' </summary>
        <WebFunction("plan", securityFuncName:="IsAllowedProject", securityFuncType:=GetType(FMWebPlan))>
        Public Shared Function GetWebStandpunkte(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableProjectID> projectId As Integer) As List(Of Dictionary(Of String, Object))
            Dim role As ISecurityPolicy = security.GetInheritedSecPolicy("Baudokumentation")
            Dim roleFotos As ISecurityPolicy = security.GetInheritedSecPolicy("BaudokumentationFotos")

            Dim result As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))

            If roleFotos.AllowRead OrElse role.GroupLevel <= 100 Then
                Dim projectRow As DataRow = FMWebPlan.SelectWebPlanByProjectId(ds, projectId)

                If projectRow IsNot Nothing Then
                    Dim vi As ViewInfo = FMWebPlan.GetViewInfo(ds, projectRow("PLAN_ID"))
                    If vi IsNot Nothing Then
                        Dim dt = GetStandpunkte(ds, projectId)
                        If dt?.Rows?.Count > 0 Then
                            For Each dr In dt.Rows
                                ' Points without an RKV_ID are skipped, since photos are looked up
                                ' by it.
                                If Not dr("RKV_ID").ToString() = String.Empty Then
                                    'convert X/Y to Plan
                                    Dim p As New TORTERIOPoint(CDbl(dr("x")), CDbl(dr("y")))
                                    Dim pLocal = vi.GetPlanPoint(p)
                                    dr("x") = pLocal.X
                                    dr("y") = pLocal.Y
                                    Dim drs = FMWebLayer.PrepareDataRow(dr)
                                    'get thumbnails
                                    drs.Add("fotos", FMWebLayer.PrepareDataTable(FMWebPlan.GetDokumente(ds, New List(Of String) From {dr("RKV_ID")}, Nothing)))
                                    result.Add(drs)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Loads active camera points of the architecture trade on the project's active web plan,
        ''' with room attributes. It keeps only rows whose block name passes
        ''' Check360KameraBlockName, adds a title and split DWG/DWF path and file columns, and drops
        ''' the raw helper columns.
        ''' </summary>
        Private Shared Function GetStandpunkte(ds As TORTERIODataSource, projectId As Integer) As DataTable
            ' The trade constant is formatted into the SQL text; the project id is bound as a
            ' parameter.
            Dim strSelect = String.Format("select p.RKV_ID, p.POS_UID, p.X,p.Y, fpwp.DWG_NAME, fpwp.DWF_NAME, RKV.GetAttValue(p.ATTRIBUTES, 'ZU_RAUM_ID:') as ZU_RAUM_ID, 
			RKV.GetAttValue(a.ATTRIBUTES, 'TUERSCHILDNUMMER:')  AS TUERSCHILDNUMMER, RKV.GetAttValue(a.ATTRIBUTES, 'RAUMNUTZUNG:')  AS RAUMNUTZUNG
			,REPLACE(p.metadata,'MARKUP_ELEMENTID:','') MarkupID, EditableWeb,BL_NAME
			from QRR_360CAMS as p
			inner join Q_fmsProjectWebPlan as fpwp on fpwp.DWG_NAME = p.DWG_NAME  and fpwp.END_DATE is null
			left join T_ITEMS_AREA as a on a.RKV_ID = p.RKV_ID
			where fpwp.ID = @projectId and p.GEWERK_ID = {0} and p.END_DATE is null", FMRKVLayer.GEWERKE_ARCHITEKTUR)


            Dim dt = ds.RunQuery(strSelect, ds.GetNewParameter("@projectId", projectId))
            If dt?.Rows?.Count > 0 Then
                ' The extra columns are only added when rows exist, so an empty result keeps the
                ' plain query schema.
                dt.Columns.Add("DWG_Path")
                dt.Columns.Add("DWG_File")
                dt.Columns.Add("DWF_Path")
                dt.Columns.Add("DWF_File")
                dt.Columns.Add("titel")
                DBLayer.CleanCamPoints(ds, projectId, dt)

                For Each dr As DataRow In dt.Rows
                    'only 360Dokumente vom RKV Platz werden als Standpunkt interpretiert
                    If Baudoku.Base.Check360KameraBlockName(dr("BL_NAME").ToString()) Then

                        Dim titel As String = ""
                        If dr("TUERSCHILDNUMMER").ToString() <> String.Empty Then
                            titel &= dr("TUERSCHILDNUMMER").ToString()
                        End If

                        If dr("RAUMNUTZUNG").ToString() <> String.Empty Then
                            ' Example: door sign "A.101" and usage "Büro" give "A.101 Büro"; with
                            ' only the usage present, the title is "Büro".
                            titel &= If(String.IsNullOrWhiteSpace(titel), "", " ") & dr("RAUMNUTZUNG").ToString()
                        End If

                        ' Backslashes become slashes before splitting, then the directory is
                        ' turned back to backslashes. Example: "plans/a\b.dwg" gives path
                        ' "plans\a" and file "b.dwg".
                        dr("DWG_Path") = IO.Path.GetDirectoryName(dr("DWG_NAME").ToString.Replace("\"c, "/"c))?.Replace("/"c, "\"c)
                        dr("DWG_File") = IO.Path.GetFileName(dr("DWG_NAME").ToString.Replace("\"c, "/"c))
                        dr("DWF_Path") = IO.Path.GetDirectoryName(dr("DWF_NAME").ToString.Replace("\"c, "/"c))?.Replace("/"c, "\"c)
                        dr("DWF_File") = IO.Path.GetFileName(dr("DWF_NAME").ToString.Replace("\"c, "/"c))

                        dr("titel") = titel
                    Else
                        dr.Delete()
                    End If
                Next
                ' These columns are removed only after the loop because the title and paths are
                ' read from them.
                dt.Columns.Remove("TUERSCHILDNUMMER")
                dt.Columns.Remove("RAUMNUTZUNG")

                dt.Columns.Remove("DWG_NAME")
                dt.Columns.Remove("DWF_NAME")
                dt.AcceptChanges()
            End If
            Return dt
        End Function
    End Class
End Namespace
#End If
