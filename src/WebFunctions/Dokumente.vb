Imports System.Net
Imports System.Net.Http
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure

Namespace WebFunctions
    ''' <summary>
    ''' Web endpoints for the document store. Most endpoints handle ordinary documents keyed by an
    ''' RKV or HID key; the rest handle ticket uploads kept in the ticket upload table. Read access
    ''' to ordinary documents goes through the IsDocumentAllowed overloads, which pick a check by
    ''' key type and then by category. List results carry an EditToken that DeleteDocument later
    ''' checks before it deletes anything.
    ''' </summary>
    Public Class Dokumente

#Region "Client_Dokument"
        ''' <summary>
        ''' Metadata the client sends with an upload. UploadDocument copies it field by field onto a
        ''' Document, and the binary content comes separately as a StreamContent.
        ''' </summary>
        <WebDataType>
        Public Class Client_Dokument
            ''' <summary>
            ''' Becomes Document.Key. An empty or whitespace value makes UploadDocument return -1
            ''' without storing anything.
            ''' </summary>
            Public Property rkvId As String

            ''' <summary>
            ''' Copied to Document.Category, the value IsDocumentAllowed_RKV_CatId later branches on
            ''' for RKV-keyed documents.
            ''' </summary>
            Public Property Cat As Integer

            ''' <summary>
            ''' Copied to Document.Word, which some categories (2001, 2065, 4400) also test during
            ''' the access check.
            ''' </summary>
            Public Property Wid As Integer

            ''' <summary>
            ''' Stored as Document.DatumVertrag, not under a matching name.
            ''' </summary>
            Public Property DatumDokument As Nullable(Of Date)

            Public Property DatumBeginn As Nullable(Of Date)

            Public Property DatumEnde As Nullable(Of Date)

            Public Property DatumErinnerung As Nullable(Of Date)

            Public Property Email1 As String

            Public Property Email2 As String

            Public Property Email3 As String

            Public Property Person1 As String

            Public Property LaufzeitVon As Nullable(Of Date)

            Public Property LaufzeitBis As Nullable(Of Date)

            Public Property Schlagworte As String

            Public Property Schlagworte2 As String

            Public Property Bezeichnung As String

            Public Property Kurzinfo As String

            Public Property AktenZeichen As String

            ''' <summary>
            ''' Nullable, so no company is stored when the client leaves it out.
            ''' </summary>
            Public Property Firma As Nullable(Of Integer)

        End Class
#End Region

        ''' <summary>
        ''' Builds a DokumenteHinzufuegen object, fills it from the data source through LoadData,
        ''' and returns it as the response body.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.GET)>
        Public Shared Function GetDokumenteHinzufuegenDaten(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Object
            Dim res As New DokumenteHinzufuegen
            res.LoadData(ds)
            Return res
        End Function

        ''' <summary>
        ''' Variant of UploadDocument for clients that send the change date as text. The date is
        ''' parsed only when the string has exactly 14 characters; any other length, or a blank
        ''' value, leaves it Nothing. UploadDocument may then fall back to the file's Last-Modified
        ''' header.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.POST)>
        Public Shared Function UploadBaudoku(
                                  ds As TORTERIODataSource,
                                  security As Secure.Interface.SecurityProviderBase,
                                  doc As Client_Dokument,
                                  file As StreamContent,
                                  isHid As Boolean,
                                  Optional changedate As String = Nothing) As Integer

            Dim chd As Nullable(Of Date) = Nothing
            If Not String.IsNullOrWhiteSpace(changedate) AndAlso changedate.Length = 14 Then
                ' Parsing is left to FMCommon.FromX14Date; a 14-character string it cannot parse
                ' fails there, before any upload work starts.
                chd = TORTERIO.BLL.FMCommon.FromX14Date(changedate)
            End If

            ' Shares the whole upload path, so both endpoints store documents in the same way.
            Return UploadDocument(ds, security, doc, file, isHid, chd)
        End Function

        ''' <summary>
        ''' Stores one uploaded file as a web document and returns the result of
        ''' DocumentHelper.AddDocument, or -1 when no key is given. isHid chooses whether the key is
        ''' treated as a HID or an RKV id, and that choice later decides which access check applies.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.POST, allowPlainTextPost:=True)>
        Public Shared Function UploadDocument(
                                  ds As TORTERIODataSource,
                                  security As Secure.Interface.SecurityProviderBase,
                                  doc As Client_Dokument,
                                  file As StreamContent,
                                  isHid As Boolean,
                                  Optional changedate As Date? = Nothing) As Integer

            If Not String.IsNullOrWhiteSpace(doc.rkvId) Then
                ' Blocks on the asynchronous read so the full byte array is available for the
                ' size, the EXIF read and the stored data.
                Dim d = file.ReadAsByteArrayAsync().Result
                Dim dc As New TORTERIO.BLL.Documents.Document()

                ' The Content-Disposition file name can arrive in quotes. For example, a header
                ' value of "plan.pdf" with quotes gives fn = plan.pdf, Ext = .pdf and Label =
                ' plan.
                Dim fn = file.Headers.ContentDisposition.FileName.Trim(""""c)

                dc.Key = doc.rkvId
                If isHid Then
                    dc.KeyType = TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.HID
                Else
                    dc.KeyType = TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.RKV
                End If
                dc.Category = doc.Cat
                dc.Word = doc.Wid

                dc.Ext = System.IO.Path.GetExtension(fn)
                dc.Label = System.IO.Path.GetFileNameWithoutExtension(fn)
                dc.FileSize = d.Length
                dc.SourceFile = fn
                dc.Name = System.IO.Path.GetFileNameWithoutExtension(fn)
                ' This value is replaced a few lines below by the client's Bezeichnung, even when
                ' the client sends none.
                dc.Bezeichnung = System.IO.Path.GetFileName(fn)

                dc.DataType = TORTERIO.BLL.Documents.DocumentHelper.DocumentDataType.Web

                ' An explicit change date from the caller takes priority; the header fallback
                ' below applies only when this is empty.
                dc.FileChangeDate = changedate
                dc.Aktenzeichnung = doc.AktenZeichen
                dc.Bezeichnung = doc.Bezeichnung
                dc.EMail1 = doc.Email1
                dc.EMail2 = doc.Email2
                dc.EMail3 = doc.Email3
                dc.DatumBegin = doc.DatumBeginn
                dc.DatumEnde = doc.DatumEnde
                dc.DatumErinnerung = doc.DatumErinnerung
                dc.LaufzeitVon = doc.LaufzeitVon
                dc.LaufzeitBis = doc.LaufzeitBis
                dc.DatumVertrag = doc.DatumDokument
                dc.Schlagwoerter = doc.Schlagworte
                dc.Schlagwoerter2 = doc.Schlagworte2
                dc.Firma = doc.Firma
                dc.Person1 = doc.Person1
                dc.Kurzinfo = doc.Kurzinfo

                ' If the caller gave no change date, the HTTP Last-Modified header supplies it. If
                ' neither is present, FileChangeDate stays empty.
                If Not dc.FileChangeDate.HasValue Then
                    If file.Headers.LastModified.HasValue Then
                        ' Takes the DateTime part of the DateTimeOffset, so the offset is not
                        ' kept.
                        dc.FileChangeDate = file.Headers.LastModified.Value.DateTime
                    End If
                End If

                ' JPEG uploads also get a creation date from their EXIF data, read from a separate
                ' MemoryStream over the same bytes so the array itself is left as it is. They are
                ' then stored through the three-argument overload of SetNewDocumentData.
                If file.Headers.ContentType.MediaType.ToLower() = "image/jpeg" Then
                    Using ms As New System.IO.MemoryStream(d)
                        dc.FileCreateDate = TORTERIO.ExifLib.ExifReader.GetImageDate(ms)
                    End Using
                    dc.SetNewDocumentData(d, False, False)
                Else
                    dc.SetNewDocumentData(d, False)
                End If

                ' The current user's id is passed as the creating user, and AddDocument's return
                ' value becomes the endpoint's result.
                Return TORTERIO.BLL.Documents.DocumentHelper.AddDocument(dc, ds, Nothing, security.CurrentUser.ID)
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Serves a stored document's thumbnail bytes. Not-found comes first only for a missing
        ''' document. A document that fails IsDocumentAllowed is still served when T_DOC_COMMENT has
        ''' a row for its id, so Forbidden needs both a failed check and no comment row. A document
        ''' without a thumbnail gives NotFound.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.GET, exportType:=WebFunction.JSExportType.DONT_GENERATE_CLIENT_EXPORT)>
        Public Shared Function GetThumbnail(
            ds As TORTERIODataSource,
            secure As Secure.Interface.SecurityProviderBase,
            doxInv As Global.DOX.Framework.Core.InfrastructureContainer,
            docId As Integer) As TORTERIOWebResponse

            Dim doc = TORTERIO.BLL.Documents.DocumentHelper.LoadDocumentWithoutData(docId, ds)
            If doc IsNot Nothing AndAlso Not IsDocumentAllowed(ds, secure, doxInv, doc) AndAlso ds.GetValue("select DocID from T_DOC_COMMENT where DocID = @docId", ds.GetNewParameter("@docId", docId)) Is Nothing Then
                Return New TORTERIOWebResponse(HttpStatusCode.Forbidden)
            ElseIf doc IsNot Nothing AndAlso doc.Thumbnail IsNot Nothing Then
                ' The download name is built from Label and Ext, and the MIME type of the full
                ' document is reused for the thumbnail bytes.
                Return New TORTERIOWebResponse(doc.MimeType, doc.Thumbnail, $"{doc.Label}.{doc.Ext}", True, HttpStatusCode.OK)
            Else
                Return New TORTERIOWebResponse(System.Net.HttpStatusCode.NotFound)
            End If
        End Function

        ''' <summary>
        ''' Registers the same thumbnail lookup under the liegenschaftsuebersicht area; all checks
        ''' and responses come from GetThumbnail.
        ''' </summary>
        <WebFunction("liegenschaftsuebersicht", requestType:=WebFunction.RequestTypes.GET, exportType:=WebFunction.JSExportType.DONT_GENERATE_CLIENT_EXPORT)>
        Public Shared Function GetAllgemeinThumbnail(
            ds As TORTERIODataSource,
            secure As Secure.Interface.SecurityProviderBase,
            doxInv As Global.DOX.Framework.Core.InfrastructureContainer,
            docId As Integer) As TORTERIOWebResponse
            Return GetThumbnail(ds, secure, doxInv, docId)
        End Function

        ''' <summary>
        ''' Returns the Document object without its binary data. It answers Forbidden when the
        ''' access check fails and NotFound when the id does not exist.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.GET)>
        Public Shared Function GetDokumentMetadata(ds As TORTERIODataSource, secure As Secure.Interface.SecurityProviderBase, doxInv As Global.DOX.Framework.Core.InfrastructureContainer, docId As Integer) As TORTERIOWebResponse
            Dim doc = TORTERIO.BLL.Documents.DocumentHelper.LoadDocumentWithoutData(docId, ds)
            If doc IsNot Nothing AndAlso Not IsDocumentAllowed(ds, secure, doxInv, doc) Then
                Return New TORTERIOWebResponse(HttpStatusCode.Forbidden)
            ElseIf doc IsNot Nothing Then
                Return New TORTERIOWebResponse(doc, HttpStatusCode.OK)
            Else
                Return New TORTERIOWebResponse(System.Net.HttpStatusCode.NotFound)
            End If
        End Function

        ''' <summary>
        ''' Downloads the full document content. The route uses ManualSecurity, so the
        ''' IsDocumentAllowed call inside is the only access check on this path.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.GET, exportType:=WebFunction.JSExportType.DONT_GENERATE_CLIENT_EXPORT, securityType:=WebFunction.WebSecurityType.ManualSecurity)>
        Public Shared Function GetDokument(
                                        ds As TORTERIODataSource,
                                        secure As Secure.Interface.SecurityProviderBase,
                                        doxInv As Global.DOX.Framework.Core.InfrastructureContainer,
                                        docId As Integer,
                                        Optional qualityLevel As Integer = 0) As TORTERIOWebResponse

            ' Unlike the metadata and thumbnail endpoints, this loads the document with its data,
            ' since the bytes are returned.
            Dim doc = TORTERIO.BLL.Documents.DocumentHelper.GetDocumentWeb(docId, ds, True)

            If doc IsNot Nothing Then
                If IsDocumentAllowed(ds, secure, doxInv, doc) Then
                    ' A positive qualityLevel re-encodes JPEG files at that quality before
                    ' sending. The default of 0, and every other extension, returns the stored
                    ' bytes unchanged.
                    If qualityLevel > 0 AndAlso (doc.Ext.ToLower() = "jpg" OrElse doc.Ext.ToLower() = "jpeg") Then
                        Using image As New ImageMagick.MagickImage(doc.Data)
                            image.Quality = qualityLevel
                            Using ms As New IO.MemoryStream()
                                image.Write(ms)
                                ' Replaces the data only on the in-memory document object that is
                                ' about to be returned.
                                doc.Data = ms.ToArray()
                            End Using
                        End Using
                    End If
                    Return New TORTERIOWebResponse(doc.MimeType, doc.Data, $"{doc.Label}.{doc.Ext}", True, HttpStatusCode.OK)
                Else
                    Return New TORTERIOWebResponse(HttpStatusCode.Forbidden)
                End If
            Else
                Return New TORTERIOWebResponse(HttpStatusCode.NotFound)
            End If
        End Function

        ''' <summary>
        ''' Same listing as GetAllDocuments_Base with no keyword filter, so every row the selection
        ''' returns is kept.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.GET)>
        Public Shared Function GetAllDocuments(
                                    ds As TORTERIODataSource,
                                    security As Secure.Interface.SecurityProviderBase,
                                    rkvId As String, cat As Integer, wid As Integer, isHID As Boolean,
                                    extraRkvIds As List(Of String),
                                    extraCatIds As List(Of Integer),
                                    extraWordIds As List(Of Integer)) As DataTable
            Return GetAllDocuments_Base(ds, security, rkvId, cat, wid, isHID, extraRkvIds, extraCatIds, extraWordIds, Nothing)
        End Function

        ''' <summary>
        ''' Passes straight through to FMDocuments.GetAlleDokumente. It adds none of the MimeType,
        ''' HasThumbnail or EditToken columns that GetAllDocuments_Base adds, and no access check
        ''' runs here.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.GET)>
        Public Shared Function GetAlleLiegDokumente(
                                    ds As TORTERIODataSource,
                                    security As Secure.Interface.SecurityProviderBase,
                                    rkvId As String, cat As Integer, wid As Integer, includeObjektDocuments As Boolean)
            Return TORTERIO.BLL.FMDocuments.GetAlleDokumente(ds, rkvId, cat, wid, Nothing, Nothing, Nothing, includeObjektDocuments)
        End Function

        ''' <summary>
        ''' Lists documents for a key and enriches each row for the client. HID keys go through
        ''' SelectDocuments. RKV keys go through GetAlleDokumente, where cat = -1 together with wid
        ''' = -1 selects the overload without a category and word. Rows can then be filtered by
        ''' keyword, get MimeType, HasThumbnail and EditToken, and are sorted by keywords, then
        ''' Bezeichnung.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.GET)>
        Public Shared Function GetAllDocuments_Base(
                                    ds As TORTERIODataSource,
                                    security As Secure.Interface.SecurityProviderBase,
                                    rkvId As String, cat As Integer, wid As Integer, isHID As Boolean,
                                    extraRkvIds As List(Of String),
                                    extraCatIds As List(Of Integer),
                                    extraWordIds As List(Of Integer),
                                    schlagwort As List(Of String)) As DataTable

            Dim dt As DataTable

            If isHID Then
                dt = TORTERIO.BLL.FMDocuments.SelectDocuments(ds, TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.HID, rkvId, cat, wid, Nothing, String.Empty, False, False, String.Empty, Nothing, Nothing, TORTERIO.BLL.Documents.DocumentAssignType._2_wordId, rkvId, False, extraRkvIds, extraCatIds, extraWordIds)
                ' Renames ID to DocID so both branches hand the client the same column name, which
                ' the EditToken code below also reads.
                dt.Columns("ID").ColumnName = "DocID"
            Else
                If cat = -1 AndAlso wid = -1 Then
                    ' In the RKV branch the three extra lists are turned into arrays, so the
                    ' caller must supply them as lists here, even empty ones.
                    dt = TORTERIO.BLL.FMDocuments.GetAlleDokumente(ds, rkvId, extraRkvIds.ToArray(), extraCatIds.ToArray(), extraWordIds.ToArray())
                Else
                    dt = TORTERIO.BLL.FMDocuments.GetAlleDokumente(ds, rkvId, cat, wid, extraRkvIds.ToArray(), extraCatIds.ToArray(), extraWordIds.ToArray())
                End If

                dt.Columns("ID").ColumnName = "DocID"
            End If

            dt.Columns.Add("MimeType")
            dt.Columns.Add("HasThumbnail", GetType(Boolean))
            dt.Columns.Add("EditToken")

            If dt?.Rows?.Count > 0 Then
                For Each dr As DataRow In dt.Rows

                    ' With a keyword list, a row stays when any searched keyword equals any entry
                    ' of its semicolon-separated Schlagwoerter field. For example, searching for
                    ' Dach keeps a row holding Dach;Fenster and deletes one holding Fenster. An
                    ' empty or Nothing list skips filtering.
                    If schlagwort?.Count > 0 Then
                        Dim SchlagwortIstVorhanden As Boolean = False
                        For Each gesuchtesSchlagwort In schlagwort
                            Dim alleSchlagworte As String() = dr("Schlagwoerter").ToString.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                            For Each vorhandenesSchlagwort In alleSchlagworte
                                If gesuchtesSchlagwort = vorhandenesSchlagwort.ToString Then
                                    SchlagwortIstVorhanden = True
                                    ' Leaves only the inner loop. The flag is already set, so
                                    ' later searched keywords cannot undo the match.
                                    Exit For
                                End If
                            Next
                        Next

                        If SchlagwortIstVorhanden = False Then
                            dr.Delete()
                        End If
                    End If

                    ' Rows marked deleted by the filter are skipped, because their values can no
                    ' longer be read or written.
                    If dr.RowState <> DataRowState.Deleted Then
                        Dim mimeType As String = ""
                        Try
                            ' An extension MimeMappings cannot resolve leaves the MIME type empty,
                            ' which also makes HasThumbnail False.
                            mimeType = TORTERIO.BLL.Documents.MimeMappings.GetMimeType(dr("Ext"))
                        Catch ex As Exception
                        End Try
                        dr("MimeType") = mimeType
                        dr("HasThumbnail") = (mimeType = "image/jpeg" OrElse mimeType = "image/png")
                        ' The token encrypts "docId;userId" for the current user. For doc 42 and
                        ' user 7 the plaintext is 42;7, which DeleteDocument later requires to
                        ' match exactly.
                        dr("EditToken") = TORTERIO.BLL.FMWebLayer.EncryptForUser(ds, dr("DocID") & ";" & security.CurrentUser.ID, security.CurrentUser.ID)

                        If dr("Bezeichnung").ToString() = String.Empty Then
                            ' Rows without a Bezeichnung show their Name instead, so the sort and
                            ' display always have a label.
                            dr("Bezeichnung") = dr("Name")
                        End If

                    End If
                Next
                ' Makes the row deletions final, so the filtered rows are left out of the sorted
                ' copy.
                dt.AcceptChanges()

                ' The sort goes through a DataView and ToTable, which returns a new table in
                ' Schlagwoerter, Bezeichnung order.
                dt = New DataView(dt) With {
                    .Sort = "Schlagwoerter, Bezeichnung"
                }.ToTable
            End If
            Return dt
        End Function

        ''' <summary>
        ''' Deletes a document only when the edit token decrypts, for this user, to exactly two
        ''' integers: the requested docId and the user's own id. A missing document, a token that
        ''' cannot be decrypted, a wrong part count or any mismatch returns False and deletes
        ''' nothing.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.POST)>
        Public Shared Function DeleteDocument(ds As TORTERIODataSource, user As TORTERIO.BLL.RKVViewWebUser, docId As Integer, edittoken As String) As Boolean
            Dim doc = TORTERIO.BLL.Documents.DocumentHelper.LoadDocumentWithoutData(docId, ds)
            If doc IsNot Nothing Then
                Dim decripted = TORTERIO.BLL.FMWebLayer.DecryptForUser(ds, edittoken, user.ID)
                If Not String.IsNullOrWhiteSpace(decripted) AndAlso decripted.Contains(";") Then
                    Dim parts = decripted.Split(";"c)
                    Dim docPart As Integer
                    Dim userPart As Integer
                    ' Splitting on ';' must give exactly two numeric parts. For example, 42;7
                    ' passes for docId 42 and user 7, while 42;7;1 or 42;x is rejected.
                    If parts IsNot Nothing AndAlso parts.Count() = 2 AndAlso Integer.TryParse(parts(0), docPart) AndAlso Integer.TryParse(parts(1), userPart) Then
                        If docPart = docId AndAlso userPart = user.ID Then
                            TORTERIO.BLL.FMDocuments.DeleteDocument(ds, doc.Id)
                            Return True
                        End If
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns a ticket attachment's bytes. Access to the ticket is checked by
        ''' FMTicketLayer.CanUserAccessTicket through the attribute before this method runs.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.GET, securityType:=WebFunction.WebSecurityType.Securable, securityFuncType:=GetType(TORTERIO.BLL.FMTicketLayer), securityFuncName:="CanUserAccessTicket", exportType:=WebFunction.JSExportType.DONT_GENERATE_CLIENT_EXPORT)>
        Public Shared Function GetTicketDokument(
                                        ds As TORTERIODataSource,
                                        docId As Integer,
                                        <SecurableTicketUID> ticketUID As Guid) As TORTERIOWebResponse

            ' The extension is the text after the last dot. For example, plan.pdf reversed is
            ' fdp.nalp with the dot at position 4, and SUBSTRING from 0 for 4 yields fdp, reversed
            ' back to pdf. A name without a dot gives an empty extension.
            Dim query = "SELECT Datei, REVERSE(SUBSTRING(REVERSE(Filename),0,CHARINDEX('.',REVERSE(Filename)))) as ext, Filename from ISH_DOX.OT_FILE_UPLOAD" & vbNewLine
            ' The ticket GUID is part of the WHERE clause, so a docId that belongs to another
            ' ticket finds no row and gets NotFound.
            query &= "where ID = @docId and TicketID in (select ID from ISH_DOX.OT_TICKETS where GUID = @ticketUID)" & vbNewLine

            Dim dt = ds.RunQuery(query, {ds.GetNewParameter("@docId", docId), ds.GetNewParameter("@ticketUID", ticketUID)})

            ' A missing row and a NULL Datei value both end in NotFound.
            If dt?.Rows?.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("Datei")) Then
                Dim mimeType = ""
                Dim daten As Byte() = dt.Rows(0)("Datei")

                Try
                    ' DataTable column lookup ignores case, so "Ext" finds the query's ext column.
                    ' Unknown extensions leave the MIME type empty.
                    mimeType = TORTERIO.BLL.Documents.MimeMappings.GetMimeType(dt.Rows(0)("Ext"))
                Catch ex As Exception
                End Try

                Return New TORTERIOWebResponse(mimeType, daten, System.IO.Path.GetFileName(dt.Rows(0)("Filename")), True, HttpStatusCode.OK)
            End If
            Return New TORTERIOWebResponse(HttpStatusCode.NotFound)

        End Function

        ''' <summary>
        ''' Lists the attachments of one ticket with MIME type and an EditToken per row, in the same
        ''' token format as the ordinary document list. Ticket access is checked through the
        ''' attribute.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.GET, securityType:=WebFunction.WebSecurityType.Securable, securityFuncType:=GetType(TORTERIO.BLL.FMTicketLayer), securityFuncName:="CanUserAccessTicket")>
        Public Shared Function GetAllTicketDocuments(
                                    ds As TORTERIODataSource,
                                    security As Secure.Interface.SecurityProviderBase,
                                    <SecurableTicketUID> ticketUID As Guid) As DataTable

            Dim query = "SELECT fil.ID as docid, TicketID, Bezeichnung, CAST(fil.CRDAT as smalldatetime) as uploaddate, fil.CRUID," & vbNewLine
            ' Label is everything before the last dot. For plan.pdf the reversed name fdp.nalp is
            ' taken from position 5, giving nalp, reversed back to plan. Without a dot it starts
            ' at 1 and keeps the whole file name.
            query &= "REVERSE(SUBSTRING(REVERSE(Filename),CHARINDEX('.',REVERSE(Filename)) + 1, LEN(Filename))) as label," & vbNewLine
            query &= "REVERSE(SUBSTRING(REVERSE(Filename),0,CHARINDEX('.',REVERSE(Filename)))) as ext" & vbNewLine
            query &= "FROM ISH_DOX.OT_FILE_UPLOAD as fil" & vbNewLine
            query &= "INNER JOIN ISH_DOX.OT_TICKETS as tick on fil.TicketID = tick.ID and tick.GUID = @ticketUID" & vbNewLine

            Dim dt = ds.RunQuery(query, {ds.GetNewParameter("@ticketUID", ticketUID)})
            dt.Columns.Add("MimeType")
            dt.Columns.Add("EditToken")

            If dt?.Rows?.Count > 0 Then
                For Each row In dt.Rows
                    Dim mimeType = ""
                    Try
                        mimeType = TORTERIO.BLL.Documents.MimeMappings.GetMimeType(row("Ext"))
                    Catch ex As Exception
                    End Try
                    row("MimeType") = mimeType
                    ' Reads the lowercase docid column through the case-insensitive lookup, so
                    ' tokens use the attachment id.
                    row("EditToken") = TORTERIO.BLL.FMWebLayer.EncryptForUser(ds, row("DocID") & ";" & security.CurrentUser.ID, security.CurrentUser.ID)
                Next
            End If

            Return dt
        End Function

        ''' <summary>
        ''' Stores an uploaded file on a ticket and returns the new document id, or -1 when the
        ''' ticket is not found or its type does not allow uploads. fileChangeDate is accepted but
        ''' not passed to the store.
        ''' </summary>
        <WebFunction("dokumente", requestType:=WebFunction.RequestTypes.POST, securityType:=WebFunction.WebSecurityType.Securable, securityFuncType:=GetType(TORTERIO.BLL.FMTicketLayer), securityFuncName:="CanUserAccessTicket", allowPlainTextPost:=True)>
        Public Shared Function UploadTicketDocument(
                                  ds As TORTERIODataSource,
                                  security As Secure.Interface.SecurityProviderBase,
                                  <SecurableTicketUID> ticketUID As Guid,
                                  file As StreamContent,
                                  Optional fileChangeDate As Date? = Nothing) As Integer

            Dim ticket = TORTERIO.BLL.FMTicketLayer.GetTicketByGUID(ds, ticketUID)
            If ticket IsNot Nothing Then

                ' The ticket's TYPE_UID decides both the upload permission and which
                ' Ticket_Schlagwort setting is applied to the file.
                Dim TicketTypeUID As New Guid(ticket("TYPE_UID").ToString)
                If TORTERIO.BLL.FMTicketLayer.CanUploadTicketDokument(ds, TicketTypeUID, ticketUID) Then
                    Dim TicketID = ticket("ID")

                    Dim filename = file.Headers.ContentDisposition.FileName.Trim(""""c)
                    Dim data = file.ReadAsByteArrayAsync().Result
                    Dim Schlagwort As String = TORTERIO.BLL.FMTicketLayer.TicketSettings.GetString(ds, TicketTypeUID, "Ticket_Schlagwort", Nothing)

                    ' The keyword read from the ticket type settings, possibly Nothing, is handed
                    ' to the store together with the file name and bytes.
                    Dim docid = TORTERIO.BLL.FMTicketLayer.UploadDocument(ds, TicketID, "", data, security.CurrentUser.ID, ticketUID, filename, Schlagwort)

                    ' Runs after the upload because the event needs the new docid. The event name
                    ' ends in the ticket type UID, so each ticket type has its own document event.
                    PMClient.CreateEventAbortExsisting(ds, "Ticketing", "Ticket_Document_" & TicketTypeUID.ToString, docid, Nothing, security.CurrentUser.ID)

                    Return docid
                End If
            End If

            Return -1

        End Function

        ''' <summary>
        ''' Convenience overload: loads the document without its data and applies the object-based
        ''' check. A missing id returns False.
        ''' </summary>
        Public Shared Function IsDocumentAllowed(ds As TORTERIODataSource, secure As Secure.Interface.SecurityProviderBase, doxInv As Global.DOX.Framework.Core.InfrastructureContainer, docId As Integer) As Boolean
            Dim doc = TORTERIO.BLL.Documents.DocumentHelper.LoadDocumentWithoutData(docId, ds)
            If doc IsNot Nothing Then
                Return IsDocumentAllowed(ds, secure, doxInv, doc)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Chooses the check by key type. RKV keys use category rules, HID keys need an assignment
        ''' in some AppSpace, and ObjektDoc keys are always allowed. Any other key type is denied.
        ''' </summary>
        Public Shared Function IsDocumentAllowed(ds As TORTERIODataSource, secure As Secure.Interface.SecurityProviderBase, doxInv As Global.DOX.Framework.Core.InfrastructureContainer, doc As TORTERIO.BLL.Documents.Document) As Boolean

            Select Case doc.KeyType
                Case TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.RKV
                    Return IsDocumentAllowed_RKV_CatId(ds, secure, doxInv, doc)
                Case TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.HID
                    Return IsDocumentAllowed_HIDAssigned(ds, secure, doxInv, doc)
                Case TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.ObjektDoc
                    Return True
                Case Else
                    Return False
            End Select

        End Function

        ''' <summary>
        ''' Maps each known category to its read rule and denies every category not listed. 701 and
        ''' 1460 test fixed policy names instead of the document's ProvidedName. 5, 900 and 4000
        ''' allow everyone, and 4400 allows only word 1.
        ''' </summary>
        Private Shared Function IsDocumentAllowed_RKV_CatId(ds As TORTERIODataSource, secure As Secure.Interface.SecurityProviderBase, doxInv As Global.DOX.Framework.Core.InfrastructureContainer, doc As TORTERIO.BLL.Documents.Document) As Boolean

            Select Case doc.Category
                Case 5 'FM-Projekt in Bearbeitung
                    Return True
                Case 100 'Liegenschaftsgruppe
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, doc.ProvidedName, secure)
                Case 701 'Brandschutz
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, "Brandschutz", secure)
                Case 801 'Ablage Projekt
                    Return Nothing
                Case 900 'Auftrag bedarfsfinanziert
                    Return True
                Case 1001 'FM-Strang
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, doc.ProvidedName, secure)
                Case 1100 'Objektgruppe
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, doc.ProvidedName, secure)
                Case 1201 'Betriebstechnische Anlage
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, doc.ProvidedName, secure)
                Case 1350 'PMDoc-Auftrag
                    Return CheckPMDoc(ds, doc.Key, doc.ProvidedName, secure)
                Case 1351 'PMDoc-Auftrag Entwurf
                    Return CheckPMDoc(ds, doc.Key, doc.ProvidedName, secure)
                Case 1352 'PMDoc-Auftrag Fehler
                    Return CheckPMDoc(ds, doc.Key, doc.ProvidedName, secure)
                Case 1360 'PMDoc-Auftrag Prüfung
                    Return CheckPMDoc(ds, doc.Key, doc.ProvidedName, secure)
                Case 1460 ' Brandschutzbuch
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, "BrandschutzBuch", secure)
                Case 1755 'BrandschutzForm
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, doc.ProvidedName, secure)
                Case 1775 'Wirtschaftsdaten
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, doc.ProvidedName, secure)
                Case 1850 'Übergabeprotokollsystem
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, doc.ProvidedName, secure)
                Case 2001 'Auftrag
                    ' For category 2001, only words 1 and 3 try to resolve an order id; every
                    ' other word, or an id that cannot be resolved, ends in False.
                    Dim auftragId As Integer? = Nothing
                    Select Case doc.Word
                        Case 1, 3
                            Dim b As String
                            ' Key forms are tried in order. ABC_123 gives 123 from the text after
                            ' the first underscore. A key with a hyphen is looked up as an order
                            ' number. A plain 123 is used directly. An underscore wins over a
                            ' hyphen, and ABC_12x gives no id.
                            If doc.Key.Contains("_") Then
                                b = doc.Key.Substring(doc.Key.IndexOf("_") + 1)
                                If Integer.TryParse(b, 0) Then
                                    auftragId = CInt(b)
                                End If
                            ElseIf doc.Key.Contains("-") Then
                                Dim dr = TORTERIO.BLL.FMAuftragsverwaltung.GetAuftragFromAuftragsnummer(ds, doc.Key)
                                If dr IsNot Nothing Then
                                    auftragId = dr("ID")
                                End If
                            ElseIf Integer.TryParse(doc.Key, 0) Then
                                auftragId = CInt(doc.Key)
                            End If

                            If auftragId.HasValue Then
                                ' Permission is checked on the order's top ancestor from
                                ' GetAuftragGrandParentId, not on the order named in the key.
                                auftragId = TORTERIO.BLL.FMAuftragsverwaltung.GetAuftragGrandParentId(ds, auftragId.Value)
                            End If
                    End Select

                    If auftragId.HasValue Then
                        Return TORTERIO.BLL.FMAuftragsverwaltung.IsAllowedAuftrag(ds, secure, auftragId.Value)
                    End If
                Case 2065
                    If doc.Word = 10 Then
                        ' Category 2065 is readable only for word 10, and then only by users whose
                        ' inherited DokumentenmanagementNorm policy allows reading.
                        Return secure.GetInheritedSecPolicy("DokumentenmanagementNorm").AllowRead
                    End If
                Case 2080 'Umbau / Kernsanierung Cursor
                    Return CheckRkvIdProvidedNameLiegId(doc.Key, doc.ProvidedName, secure)
                Case 4000 'Wasserbuch
                    Return True
                Case 4400 'Vertragswesen
                    If doc.Word = 1 Then
                        Return True
                    End If
            End Select


            Return False

        End Function

        ''' <summary>
        ''' Allowed as soon as any AppSpace security provider reports the document's key as an
        ''' assigned HID; with no AppSpaces, or no match, the result is False.
        ''' </summary>
        Private Shared Function IsDocumentAllowed_HIDAssigned(ds As TORTERIODataSource, secure As Secure.Interface.SecurityProviderBase, doxInv As Global.DOX.Framework.Core.InfrastructureContainer, doc As TORTERIO.BLL.Documents.Document) As Boolean

            For Each Appspace In doxInv.AppSpaces.Values
                If Appspace.SecurityProvider.IsHidAssigned(doc.Key) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The first six characters of the key scope a project-dependent policy lookup. For
        ''' example, rkvId 123456789 is checked as 123456 under the given policy name. Keys shorter
        ''' than six characters are denied.
        ''' </summary>
        Private Shared Function CheckRkvIdProvidedNameLiegId(rkvId As String, providedName As String, secure As Secure.Interface.SecurityProviderBase) As Boolean
            If rkvId <> String.Empty AndAlso rkvId.Length >= 6 Then
                Return secure.GetInheritedSecPolicyProjectDependend(providedName, rkvId.Substring(0, 6)).AllowRead
            Else
                Return False
            End If
        End Function

        Private Shared Function CheckPMDoc(ds As TORTERIODataSource, docKey As String, providedName As String, secure As Secure.Interface.SecurityProviderBase) As Boolean
            ' Keys starting with pmdoc- in any case must be followed by a numeric order id. For
            ' example, PMDoc-315 checks order 315, while PMDoc-x is denied. Other keys are checked
            ' against the ProzessDokumente policy with the full key as the project.
            If docKey <> String.Empty AndAlso docKey.ToLower().StartsWith("pmdoc-") Then
                Dim auftragID As Integer = 0
                If Integer.TryParse(docKey.Substring(6), auftragID) Then
                    Return TORTERIO.BLL.FMProzessDokumente.IsAllowedPMDoc(ds, secure, auftragID, False, Nothing)
                Else
                    Return False
                End If
            Else
                Return secure.GetInheritedSecPolicyProjectDependend("ProzessDokumente", docKey).AllowRead
            End If
        End Function

        ''' <summary>
        ''' Checks access to book documents. Keys starting with bnr- are passed whole to
        ''' CanAccessBuchByInv. For keys starting with buecher-, the literal text Buecher- is
        ''' removed first, so Buecher-17 is checked as 17. Every other key is denied.
        ''' </summary>
        Private Shared Function CheckBookDoc(ds As TORTERIODataSource, docKey As String, secure As Secure.Interface.SecurityProviderBase) As Boolean
            If docKey <> String.Empty AndAlso docKey.ToLower().StartsWith("bnr-") Then
                Return TORTERIO.BLL.FMBuecher.CanAccessBuchByInv(ds, secure, docKey)
            ElseIf docKey <> String.Empty AndAlso docKey.ToLower().StartsWith("buecher-") Then
                Dim x = docKey.Replace("Buecher-", "")

                Return TORTERIO.BLL.FMBuecher.CanAccessBuchByInv(ds, secure, x)
            Else
                Return False
            End If
        End Function
    End Class
End Namespace
