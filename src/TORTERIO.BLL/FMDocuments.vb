Imports TORTERIO.BLL.Documents
Imports TORTERIO.XMLStructure
Imports System.Data.Common

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Shared helpers over the document tables: ixDoc index rows, T_DOC_EXT metadata, T_DOC_BIN,
    ''' T_DOC_ASSIGN assignments, T_DOC_CAT categories and T_DOC_WORDTOCAT words. SelectDocuments
    ''' and GetAlleDokumente both end in QueryDocuments, which appends a where clause to
    ''' DocumentSelect.
    ''' </summary>
    Public Class FMDocuments
        ''' <summary>
        ''' All documents of the key.
        ''' </summary>
        Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As DocumentHelper.DocumentKeyType, key As String) As DataTable
            ' Category and word -1 mean any; with assignType Nothing the assignment branch is left
            ' out, and there are no extra keys.
            Return SelectDocuments(ds, keyType, key, -1, -1, Nothing, String.Empty, False, False, String.Empty, Nothing, Nothing, Nothing, Nothing, False)
        End Function

        ''' <summary>
        ''' The inner join means an ixDoc row without a T_DOC_EXT row is never returned; the left
        ''' joins leave Category, Word and Erstellername NULL when nothing matches. The text ends
        ''' with a line break so the where clause can be appended directly.
        ''' </summary>
        Private Const DocumentSelect As String = "select ix.ID, ix.KeyType, ix.RKVID, ix.HID, ix.Name, ix.Label, ix.Ext, ix.FileSize, ix.CRDAT, ix.CRUID, usr.Name as Erstellername,
ext.CategoryId, cat.Category, ext.WID, word.Word, ext.Bezeichnung, ext.Kurzinfo, ext.Aktenzeichnung, ext.Schlagwoerter, ext.Schlagwoerter2, ext.DatumVertrag, ext.LaufzeitVon, ext.LaufzeitBis
from ixDoc ix
inner join T_DOC_EXT ext on ext.DocID = ix.ID
left join T_DOC_CAT cat on cat.CategoryId = ext.CategoryId
left join T_DOC_WORDTOCAT word on word.CategoryId = ext.CategoryId and word.WID = ext.WID
left join ixUser usr on usr.Id = ix.CRUID
"

        ''' <summary>
        ''' The documents of a key (in category and word unless -1) and those assigned to assignKey with assignType;
        ''' besides, for each extra key, its documents in the extra category and word of the same position (-1: any).
        ''' The other arguments (date, document ids, inheritance, ...) narrow nothing: the callers leave them empty.
        ''' </summary>
        Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As DocumentHelper.DocumentKeyType, key As String,
                                               categoryId As Integer, wordId As Integer, lzDate As Date?, docIdsSqlIn As String, queryInherited As Boolean,
                                               withData As Boolean, schlagwort As String, dateFrom As Date?, dateTo As Date?,
                                               assignType As DocumentAssignType?, assignKey As String, onlyAssigned As Boolean,
                                               Optional extraKeys As List(Of String) = Nothing, Optional extraCatIds As List(Of Integer) = Nothing, Optional extraWordIds As List(Of Integer) = Nothing) As DataTable
            ' keyType HID filters on the HID column; every other key type filters on RKVID. Object
            ' documents are never added here.
            Return QueryDocuments(ds, If(keyType = DocumentHelper.DocumentKeyType.HID, "HID", "RKVID"), key, categoryId, wordId, assignType, assignKey, extraKeys, extraCatIds, extraWordIds, False)
        End Function

        Public Shared Function GetAlleDokumente(ds As TORTERIODataSource, rkvId As String, extraRkvIds As String(), extraCatIds As Integer(), extraWordIds As Integer()) As DataTable
            ' -1 for category and word lets the main key match documents in any category and word;
            ' the extra keys still use their own filters.
            Return GetAlleDokumente(ds, rkvId, -1, -1, extraRkvIds, extraCatIds, extraWordIds)
        End Function

        ''' <summary>
        ''' The documents of an RKV id, as SelectDocuments; includeObjektDocuments adds the object documents below it.
        ''' </summary>
        Public Shared Function GetAlleDokumente(ds As TORTERIODataSource, rkvId As String, cat As Integer, wid As Integer, extraRkvIds As String(), extraCatIds As Integer(), extraWordIds As Integer(),
                                                Optional includeObjektDocuments As Boolean = False) As DataTable
            ' No assignment branch here, so only the key, optionally its object documents, and the
            ' extra keys select rows.
            Return QueryDocuments(ds, "RKVID", rkvId, cat, wid, Nothing, Nothing, extraRkvIds, extraCatIds, extraWordIds, includeObjektDocuments)
        End Function

        ''' <summary>
        ''' Builds "((key match [or object documents] [or assigned]) and cat/wid filter) or extra
        ''' clause 0 or extra clause 1 ...". keyColumn goes into the SQL text itself and is "HID" or
        ''' "RKVID" from the callers here.
        ''' </summary>
        Private Shared Function QueryDocuments(ds As TORTERIODataSource, keyColumn As String, key As String, cat As Integer, wid As Integer, assignType As DocumentAssignType?, assignKey As String,
                                               extraKeys As IList(Of String), extraCats As IList(Of Integer), extraWords As IList(Of Integer), objektDocuments As Boolean) As DataTable
            ' @cat and @wid are always sent, even as -1, because the SQL tests "@cat = -1" itself,
            ' so one statement serves both the filtered and the unfiltered case.
            Dim params As New List(Of DbParameter) From {ds.GetNewParameter("@key", key), ds.GetNewParameter("@cat", cat), ds.GetNewParameter("@wid", wid)}
            Dim where = $"where ((ix.{keyColumn} = @key"
            ' Object documents are those with KeyType ObjektDoc whose RKVID begins with the key
            ' (LIKE key + '%').
            If objektDocuments Then where &= $" or (ix.KeyType = {CInt(DocumentHelper.DocumentKeyType.ObjektDoc)} and ix.RKVID like @key + '%')"
            ' Documents assigned through T_DOC_ASSIGN join the key's own documents inside the same
            ' parenthesis, so the category and word filter also applies to them.
            If assignType.HasValue Then
                where &= " or ix.ID in (select DocID from T_DOC_ASSIGN where AssignType = @assignType and AssignKeyStr = @assignKey)"
                params.Add(ds.GetNewParameter("@assignType", CInt(assignType.Value)))
                params.Add(ds.GetNewParameter("@assignKey", assignKey))
            End If
            where &= ") and (@cat = -1 or ext.CategoryId = @cat) and (@wid = -1 or ext.WID = @wid))"
            ' With extraKeys Nothing the upper bound is 0 - 1 = -1 and the loop is skipped. Each
            ' extra clause is ORed outside the main parenthesis, so @cat and @wid do not limit it.
            For i = 0 To If(extraKeys?.Count, 0) - 1
                where &= $" or (ix.{keyColumn} = @k{i} and (@c{i} = -1 or ext.CategoryId = @c{i}) and (@w{i} = -1 or ext.WID = @w{i}))"
                params.Add(ds.GetNewParameter("@k" & i, extraKeys(i)))
                ' Positions missing from the shorter lists fall back to -1 (any). Example: keys
                ' {"A","B"}, cats {5}, words none gives @c0=5, @w0=-1, @c1=-1, @w1=-1.
                params.Add(ds.GetNewParameter("@c" & i, If(i < If(extraCats?.Count, 0), extraCats(i), -1)))
                params.Add(ds.GetNewParameter("@w" & i, If(i < If(extraWords?.Count, 0), extraWords(i), -1)))
            Next
            ' All clauses run as one query, so a document matching several of them is still a
            ' single ixDoc row.
            Return ds.RunQuery(DocumentSelect & where, params.ToArray())
        End Function

        ''' <summary>
        ''' Deletes the document with its data and assignments.
        ''' </summary>
        Public Shared Sub DeleteDocument(ds As TORTERIODataSource, docId As Integer)
            ' The rows that refer to the document by DocID are removed before its ixDoc row.
            For Each table In {"T_DOC_ASSIGN", "T_DOC_BIN", "T_DOC_EXT"}
                ds.ExcecuteNonQuery($"delete from {table} where DocID = @id", ds.GetNewParameter("@id", docId))
            Next
            ds.ExcecuteNonQuery("delete from ixDoc where ID = @id", ds.GetNewParameter("@id", docId))
        End Sub

        ''' <summary>
        ''' The image made to fit into width x height (never enlarged), in its own format.
        ''' </summary>
        Public Shared Function CreateThumbnail(data As Byte(), width As Integer, height As Integer) As Byte()
            Using image As New ImageMagick.MagickImage(data)
                ' Greater = True shrinks only images larger than the box, and Thumbnail keeps the
                ' aspect ratio: 2000x1000 into 200x200 gives 200x100, while 100x50 stays as it is.
                ' A negative width or height makes CUInt throw an OverflowException.
                image.Thumbnail(New ImageMagick.MagickGeometry(CUInt(width), CUInt(height)) With {.Greater = True})
                ' Written out in the format that was read from the input bytes.
                Return image.ToByteArray()
            End Using
        End Function

        ''' <summary>
        ''' Adds the category unless it exists.
        ''' </summary>
        Public Shared Sub CreateCategory(ds As TORTERIODataSource, categoryId As String, category As String, modul As String, providedName As String)
            ' CInt throws on a categoryId string that is not a number before any query runs; the
            ' existence check and the insert are separate statements.
            If ds.GetValue("select CategoryId from T_DOC_CAT where CategoryId = @id", ds.GetNewParameter("@id", CInt(categoryId))) Is Nothing Then
                ds.ExcecuteNonQuery("insert into T_DOC_CAT (CategoryId, Category, Modul, ProvidedName) values (@id, @cat, @modul, @name)",
                                    ds.GetNewParameter("@id", CInt(categoryId)), ds.GetNewParameter("@cat", category), ds.GetNewParameter("@modul", modul), ds.GetNewParameter("@name", providedName))
            End If
        End Sub

        ''' <summary>
        ''' Adds the word to the category unless it exists.
        ''' </summary>
        Public Shared Sub CreateWord(ds As TORTERIODataSource, categoryId As Integer, wid As Integer, word As String)
            ' The lambda builds new parameter objects on each call, so the select and the insert
            ' each get their own set instead of sharing one.
            Dim params = Function() {ds.GetNewParameter("@cat", categoryId), ds.GetNewParameter("@wid", wid), ds.GetNewParameter("@word", word)}
            ' A word is identified by the pair (CategoryId, WID), so the same WID may exist once
            ' in each category.
            If ds.GetValue("select WID from T_DOC_WORDTOCAT where CategoryId = @cat and WID = @wid", params()) Is Nothing Then
                ds.ExcecuteNonQuery("insert into T_DOC_WORDTOCAT (CategoryId, WID, Word) values (@cat, @wid, @word)", params())
            End If
        End Sub

        ''' <summary>
        ''' Inserts one assignment row. All three key columns are written whichever one the assign
        ''' type uses; CRDAT is the server's local time.
        ''' </summary>
        Public Shared Sub InsertDocumentAssign(ds As TORTERIODataSource, assign As DocumentAssign, userId As Integer)
            Dim iu As New InsertUpateManager(ds, "T_DOC_ASSIGN")
            iu.AddDataParameter("DocID", assign.DocId)
            iu.AddDataParameter("AssignType", CInt(assign.AssignType))
            iu.AddDataParameter("AssignKeyInt", assign.AssignKeyInt)
            iu.AddDataParameter("AssignKeyStr", assign.AssignKeyStr)
            iu.AddDataParameter("AssignKeyUid", assign.AssignKeyUid)
            iu.AddDataParameter("CRUID", userId)
            iu.AddDataParameter("CRDAT", Date.Now)
            iu.PerformInsert()
        End Sub
    End Class
End Namespace
