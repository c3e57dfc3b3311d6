Imports System.Reflection
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL.Documents
    ''' <summary>
    ''' Stores and loads documents: ixDoc (key, file), T_DOC_EXT (category, word, fields), T_DOC_BIN (data, thumbnail).
    ''' </summary>
    Public Class DocumentHelper
        ''' <summary>
        ''' What the key of a document is: an RKV id (column RKVID), a DOX HID (column HID), or the RKV id of an object.
        ''' </summary>
        Public Enum DocumentKeyType
            RKV = 0
            RKVID = 0
            HID = 1
            Hid_Key = 1
            ObjektDoc = 2
        End Enum

        ''' <summary>
        ''' Where a document came from: a master document, or the web.
        ''' </summary>
        Public Enum DocumentDataType
            Masterdocument = 0
            Web = 1
        End Enum

        ''' <summary>
        ''' Saves a new document (with a thumbnail of a JPEG or PNG that has none) and, when given, its assignment;
        ''' returns its id.
        ''' </summary>
        Public Shared Function AddDocument(doc As Document, ds As TORTERIODataSource, assign As DocumentAssign, userId As Integer) As Integer
            If doc.Thumbnail Is Nothing AndAlso doc.Data IsNot Nothing AndAlso (doc.MimeType = "image/jpeg" OrElse doc.MimeType = "image/png") Then
                Try
                    doc.Thumbnail = FMDocuments.CreateThumbnail(doc.Data, 400, 400)
                Catch ex As ImageMagick.MagickException ' not a readable image: saved without thumbnail
                End Try
            End If
            ds.BeginTransaction()
            Try
                Dim ix As New InsertUpateManager(ds, "ixDoc")
                ix.AddDataParameter("KeyType", CInt(doc.KeyType))
                ix.AddDataParameter(If(doc.KeyType = DocumentKeyType.HID, "HID", "RKVID"), doc.Key)
                ix.AddDataParameter("DataType", CInt(doc.DataType))
                ix.AddDataParameter("Name", doc.Name)
                ix.AddDataParameter("Label", doc.Label)
                ix.AddDataParameter("Ext", doc.Ext)
                ix.AddDataParameter("FileSize", doc.FileSize)
                ix.AddDataParameter("SourceFile", doc.SourceFile)
                ix.AddDataParameter("FileCreateDate", doc.FileCreateDate)
                ix.AddDataParameter("FileChangeDate", doc.FileChangeDate)
                ix.AddDataParameter("CRUID", userId)
                ix.AddDataParameter("CRDAT", Date.Now)
                ix.PerformInsert()
                doc.Id = CInt(ds.GetValue("select @@identity"))

                Dim ext As New InsertUpateManager(ds, "T_DOC_EXT")
                For Each field In {"Bezeichnung", "Kurzinfo", "Aktenzeichnung", "EMail1", "EMail2", "EMail3", "Person1", "Firma", "Schlagwoerter", "Schlagwoerter2",
                                   "DatumVertrag", "DatumBegin", "DatumEnde", "DatumErinnerung", "LaufzeitVon", "LaufzeitBis"}
                    ext.AddDataParameter(field, GetType(Document).GetProperty(field).GetValue(doc))
                Next
                ext.AddDataParameter("DocID", doc.Id)
                ext.AddDataParameter("CategoryId", doc.Category)
                ext.AddDataParameter("WID", doc.Word)
                ext.PerformInsert()

                Dim bin As New InsertUpateManager(ds, "T_DOC_BIN")
                bin.AddDataParameter("DocID", doc.Id)
                bin.AddDataParameter("Zipped", doc.Compress AndAlso doc.Data IsNot Nothing)
                If doc.Data IsNot Nothing Then bin.AddDataParameter("Data", If(doc.Compress, Document.Zip(doc.Data), doc.Data))
                If doc.Thumbnail IsNot Nothing Then bin.AddDataParameter("Thumbnail", doc.Thumbnail)
                bin.PerformInsert()

                If assign IsNot Nothing Then
                    assign.DocId = doc.Id
                    FMDocuments.InsertDocumentAssign(ds, assign, userId)
                End If
                ds.CommitTransaction()
            Catch
                ds.RollbackTransaction()
                Throw
            End Try
            Return doc.Id
        End Function

        ''' <summary>
        ''' The document with its thumbnail but without its data; Nothing for an unknown id.
        ''' </summary>
        Public Shared Function LoadDocumentWithoutData(docId As Integer, ds As TORTERIODataSource) As Document
            Dim row = ds.GetFirstRow("select ix.*, ext.*, ext.CategoryId as Category, ext.WID as Word, isnull(ix.HID, ix.RKVID) as [Key], cat.ProvidedName, bin.Thumbnail
from ixDoc ix
left join T_DOC_EXT ext on ext.DocID = ix.ID
left join T_DOC_CAT cat on cat.CategoryId = ext.CategoryId
left join T_DOC_BIN bin on bin.DocID = ix.ID
where ix.ID = @id", ds.GetNewParameter("@id", docId))
            If row Is Nothing Then Return Nothing
            Dim doc As New Document
            For Each col As DataColumn In row.Table.Columns
                Dim p = GetType(Document).GetProperty(col.ColumnName, BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)
                If p IsNot Nothing AndAlso p.CanWrite AndAlso Not IsDBNull(row(col)) Then
                    Dim t = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                    p.SetValue(doc, If(t.IsEnum, [Enum].ToObject(t, row(col)), Convert.ChangeType(row(col), t)))
                End If
            Next
            Return doc
        End Function

        ''' <summary>
        ''' The document with its data, decompressed when decompress is set; Nothing for an unknown id.
        ''' </summary>
        Public Shared Function GetDocumentWeb(docId As Integer, ds As TORTERIODataSource, decompress As Boolean) As Document
            Dim doc = LoadDocumentWithoutData(docId, ds)
            Dim bin = ds.GetFirstRow("select Data, Zipped from T_DOC_BIN where DocID = @id", ds.GetNewParameter("@id", docId))
            If doc IsNot Nothing AndAlso bin IsNot Nothing AndAlso Not IsDBNull(bin("Data")) Then
                doc.Compress = CBool(bin("Zipped")) AndAlso Not decompress
                doc.Data = If(CBool(bin("Zipped")) AndAlso decompress, Document.Unzip(bin("Data")), bin("Data"))
            End If
            Return doc
        End Function
    End Class
End Namespace
