Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL.Documents
    ''' <summary>
    ''' Comments (T_DOC_COMMENT) on a key of an assign type, each optionally with a document, and the users' pictures.
    ''' </summary>
    Public Class Comments
        ''' <summary>
        ''' The comments on the key, oldest first; with fromDate those written from then on.
        ''' </summary>
        Public Shared Function GetCommentsForUID(ds As TORTERIODataSource, assignType As DocumentAssignType, key As String, fromDate As Date?) As DataTable
            Return ds.RunQuery("select c.ID, c.AssignKey as [key], c.Msg as msg, c.AssignType as assignType, c.DocID as docId, c.CRUID as cruid, usr.Name as username, c.CRDAT as crdat
from T_DOC_COMMENT c
left join ixUser usr on usr.Id = c.CRUID
where c.AssignType = @type and c.AssignKey = @key and (@from is null or c.CRDAT >= @from)
order by c.CRDAT", ds.GetNewParameter("@type", CInt(assignType)), ds.GetNewParameter("@key", key), ds.GetNewParameter("@from", fromDate))
        End Function

        ''' <summary>
        ''' Saves a comment, written at creationDate (now when Nothing); a document with data is saved first, keyed
        ''' and assigned like the comment.
        ''' </summary>
        Public Shared Sub SaveComment(ds As TORTERIODataSource, userId As Integer, assignType As DocumentAssignType, key As String, msg As String, doc As Document, creationDate As Date?)
            Dim docId As Integer? = Nothing
            If doc?.Data IsNot Nothing Then
                doc.Key = key
                doc.DataType = DocumentHelper.DocumentDataType.Web
                doc.Name = IO.Path.GetFileNameWithoutExtension(doc.SourceFile)
                doc.Label = doc.Name
                doc.SetNewDocumentData(doc.Data, True)
                docId = DocumentHelper.AddDocument(doc, ds, New DocumentAssign With {.AssignType = assignType, .AssignKeyStr = key}, userId)
            End If
            Dim iu As New InsertUpateManager(ds, "T_DOC_COMMENT")
            iu.AddDataParameter("AssignType", CInt(assignType))
            iu.AddDataParameter("AssignKey", key)
            iu.AddDataParameter("Msg", msg)
            iu.AddDataParameter("DocID", docId)
            iu.AddDataParameter("CRUID", userId)
            iu.AddDataParameter("CRDAT", If(creationDate, Date.Now))
            iu.PerformInsert()
        End Sub

        ''' <summary>
        ''' The user's picture, Nothing when there is none.
        ''' </summary>
        Public Shared Function GetImageBytesFromUID(ds As TORTERIODataSource, userId As Integer) As Byte()
            Dim image = ds.GetValue("select Image from T_USER_IMAGE where UserId = @id", ds.GetNewParameter("@id", userId))
            Return If(image Is Nothing OrElse IsDBNull(image), Nothing, CType(image, Byte()))
        End Function
    End Class
End Namespace
