Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.BLL.CloudBll
Imports System.Net.Http
Imports SecVB = Secure.Interface

Namespace WebFunctions
''' <summary>
''' Keeps a sync session in T_WEB_SYNC_SESSION keyed by SESSION_UID. A client begins a session,
''' uploads defect data and documents under that uid, triggers SessionProcess, then polls the state
''' and result. Each endpoint is gated by the security function named in its attribute.
''' </summary>
Public Class WebSync

    ''' <summary>
    ''' SESSION_TYPE values. SessionProcess dispatches on these, and any other value ends in 500.
    ''' </summary>
    Public Structure SessionType
        Public Const BAUDOKU_SYNC As String = "BAUDOKU_SYNC"
    End Structure

    ''' <summary>
    ''' SESSION_STATE values. Along the call path they are written as BEGIN, UPLOAD_DATA,
    ''' UPLOAD_COMPLETED, PROCESS_STARTED, then PROCESS_COMPLETED or SESSION_ERROR, with
    ''' SESSION_DISPOSED set on request. SESSION_NOT_AVAILABLE is never stored; it only reports a
    ''' missing row.
    ''' </summary>
    Public Structure SessionState

        Public Const BEGIN As String = "BEGIN"
        Public Const UPLOAD_DATA As String = "UPLOAD_DATA"
        Public Const UPLOAD_COMPLETED As String = "UPLOAD_COMPLETED"

        Public Const PROCESS_STARTED As String = "PROCESS_STARTED"
        Public Const PROCESS_COMPLETED As String = "PROCESS_COMPLETED"

        Public Const SESSION_ERROR As String = "SESSION_ERROR"
        Public Const SESSION_DISPOSED As String = "SESSION_DISPOSED"
        Public Const SESSION_NOT_AVAILABLE As String = "SESSION_NOT_AVAILABLE"
    End Structure

    <WebFunction("websync", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsAllowedSessionHandling", securityFuncType:=GetType(WebSync))>
    Public Shared Function SessionBegin(ds As TORTERIODataSource, Security As SecVB.SecurityProviderBase, sessionUid As Guid, sessionType As String) As TORTERIOWebResponse
        ' A row is inserted only when none exists for sessionUid. An existing uid, in any state,
        ' is answered with 302 Found and left untouched.
        Dim sesionState = SessionGetState(ds, Security, sessionUid)
        If sesionState = SessionState.SESSION_NOT_AVAILABLE Then

            Dim DAL As InsertUpateManager = New InsertUpateManager(ds, "T_WEB_SYNC_SESSION")
            DAL.AddDataParameter("SESSION_UID", sessionUid)
            DAL.AddDataParameter("SESSION_STATE", SessionState.BEGIN)
            DAL.AddDataParameter("SESSION_TYPE", sessionType)
            DAL.AddDataParameter("CHUID", Security.CurrentUser.ID)
            DAL.AddDataParameter("CHDAT", Now)
            DAL.AddDataParameter("CRUID", Security.CurrentUser.ID)
            DAL.AddDataParameter("CRDAT", Now)
            DAL.PerformInsert()

            Return New TORTERIOWebResponse(Net.HttpStatusCode.OK)
        End If

        Return New TORTERIOWebResponse(Net.HttpStatusCode.Found)
    End Function

    <WebFunction("websync", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsAllowedSessionHandling", securityFuncType:=GetType(WebSync))>
    Public Shared Function SessionGetState(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, sessionUid As Guid) As String
        Dim resultJSON = ds.GetValue($"select ISNULL(SESSION_STATE,{SessionState.SESSION_ERROR}) from T_WEB_SYNC_SESSION where SESSION_UID = @suid", {ds.GetNewParameter("@suid", sessionUid)})

        ' A Nothing lookup becomes SESSION_NOT_AVAILABLE, which SessionBegin takes as the signal
        ' to insert.
        If resultJSON Is Nothing Then _
            resultJSON = SessionState.SESSION_NOT_AVAILABLE

        Return resultJSON
    End Function

    <WebFunction("websync", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsAllowedSessionHandling", securityFuncType:=GetType(WebSync))>
    Public Shared Function SessionGetResult(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, sessionUid As Guid) As TORTERIOWebResponse
        Dim resultJSON = ds.GetValue($"select SESSION_RESULT from T_WEB_SYNC_SESSION where SESSION_UID = @suid", {ds.GetNewParameter("@suid", sessionUid)})

        ' SESSION_RESULT holds the serialized map from ProcessBaudokuSync. An empty map serializes
        ' to '{}', so a run that mapped nothing answers 204 just like a missing value.
        If resultJSON Is Nothing OrElse resultJSON.ToString.Trim = "{}" Then
            Return New TORTERIOWebResponse(Nothing, Net.HttpStatusCode.NoContent)
        End If

        Return New TORTERIOWebResponse(resultJSON, Net.HttpStatusCode.OK)
    End Function

    <WebFunction("websync", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsAllowedSessionHandling", securityFuncType:=GetType(WebSync))>
    Public Shared Function SessionDispose(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, sessionUid As Guid) As TORTERIOWebResponse
        ' Disposal only changes the state; the session's uploaded mangel and document rows stay in
        ' their tables.
        SetSessionState(ds, sessionUid, SessionState.SESSION_DISPOSED, security.CurrentUser.ID)

        Return New TORTERIOWebResponse(Net.HttpStatusCode.OK)
    End Function

    <WebFunction("websync", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsAllowedSessionHandling", securityFuncType:=GetType(WebSync))>
    Public Shared Function SessionProcess(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, sessionUid As Guid) As TORTERIOWebResponse
        ' PROCESS_STARTED is written before the type lookup, so a session with an unsupported type
        ' stays in that state while the caller receives 500.
        SetSessionState(ds, sessionUid, SessionState.PROCESS_STARTED, security.CurrentUser.ID)

        Dim currentSessionType = SelectSessionType(ds, sessionUid)

        Select Case currentSessionType
            Case SessionType.BAUDOKU_SYNC

                ' ProcessBaudokuSync records PROCESS_COMPLETED or SESSION_ERROR itself; here its
                ' Boolean is only mapped to 200 or 500.
                If ProcessBaudokuSync(ds, security, sessionUid) Then
                    Return New TORTERIOWebResponse(Net.HttpStatusCode.OK)
                Else
                    Return New TORTERIOWebResponse(Net.HttpStatusCode.InternalServerError)
                End If

            Case Else
                ' session type not supported
                Return New TORTERIOWebResponse(Net.HttpStatusCode.InternalServerError)
        End Select

    End Function

    <WebFunction("websync", exportType:=WebFunction.JSExportType.BINARY, requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsAllowedWebSyncBaudoku", securityFuncType:=GetType(WebSync))>
    Public Shared Function UploadBaudokuMangel(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, sessionUid As Guid, maengelJSON As String, maengelPOS As String, comments As String, viewInfo As String) As TORTERIOWebResponse
        ' The state is UPLOAD_DATA before the insert and UPLOAD_COMPLETED after it, so an insert
        ' that throws leaves the session at UPLOAD_DATA.
        SetSessionState(ds, sessionUid, SessionState.UPLOAD_DATA, security.CurrentUser.ID)

        ' Each call adds a new row, but ProcessBaudokuSync reads only the first row returned for a
        ' session, so additional uploads under the same uid are not applied.
        Dim DAL As InsertUpateManager = New InsertUpateManager(ds, "T_WEB_SYNC_BAUDOKU_MANGEL")
        DAL.AddDataParameter("SESSION_UID", sessionUid)
        DAL.AddDataParameter("MANGEL_JSON", maengelJSON)
        DAL.AddDataParameter("MANGEL_POS", maengelPOS)
        DAL.AddDataParameter("COMMENT_JSON", comments)
        DAL.AddDataParameter("VIEWINFO", viewInfo)
        DAL.AddDataParameter("CRUID", security.CurrentUser.ID)
        DAL.AddDataParameter("CRDAT", DateTime.Now)
        DAL.PerformInsert()

        SetSessionState(ds, sessionUid, SessionState.UPLOAD_COMPLETED, security.CurrentUser.ID)

        Return New TORTERIOWebResponse(Net.HttpStatusCode.OK)
    End Function

    <WebFunction("websync", exportType:=WebFunction.JSExportType.BINARY, requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsAllowedWebSyncBaudoku", securityFuncType:=GetType(WebSync))>
    Public Shared Function UploadBaudokuDocument(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, sessionUid As Guid, maengelUid As Guid, file As StreamContent) As TORTERIOWebResponse
        ' Document uploads set UPLOAD_DATA and never UPLOAD_COMPLETED, so after one the state
        ' reads UPLOAD_DATA until processing starts.
        SetSessionState(ds, sessionUid, SessionState.UPLOAD_DATA, security.CurrentUser.ID)

        Dim dataFile() As Byte = file.ReadAsByteArrayAsync().Result
        ' Unlike the IFC upload, this file name is stored as received, including any surrounding
        ' quotes.
        Dim dataFileName As String = file.Headers.ContentDisposition.FileName

        Dim DAL As InsertUpateManager = New InsertUpateManager(ds, "T_WEB_SYNC_BAUDOKU_DOCUMENTS")
        DAL.AddDataParameter("SESSION_UID", sessionUid)
        ' maengelUid links the document to a defect; processing turns it back into a Guid with New
        ' Guid.
        DAL.AddDataParameter("MANGEL_UID", maengelUid)
        DAL.AddDataParameter("FILENAME", dataFileName)
        DAL.AddDataParameter("FILEDATA", dataFile)
        DAL.AddDataParameter("CRUID", security.CurrentUser.ID)
        DAL.AddDataParameter("CRDAT", DateTime.Now)
        DAL.PerformInsert()

        Return New TORTERIOWebResponse(Net.HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' Gate for the session endpoints: write permission on the 'Baudokumentation' policy is
    ''' required, and a missing policy denies access.
    ''' </summary>
    Public Shared Function IsAllowedSessionHandling(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase) As Boolean
        Dim sp = security.GetInheritedSecPolicy("Baudokumentation")

        If sp Is Nothing OrElse Not sp.AllowWrite Then
            Return False
        End If

        Return True
    End Function

    <WebFunction("websync", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsAllowedWebSyncBaudoku", securityFuncType:=GetType(WebSync))>
    Public Shared Function SyncBaudokuMangel(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, sessionUid As Guid) As String
        Return "New TORTERIOWebResponse(Net.HttpStatusCode.OK)"
    End Function

    <WebFunction("websync", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsAllowedWebSyncBaudoku", securityFuncType:=GetType(WebSync))>
    Public Shared Function SyncBaudokuDocument(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, sessionUid As Guid) As String
        Return "New TORTERIOWebResponse(Net.HttpStatusCode.OK)"
    End Function

    ''' <summary>
    ''' Gate for the upload endpoints; it applies the same 'Baudokumentation' write check as
    ''' IsAllowedSessionHandling.
    ''' </summary>
    Public Shared Function IsAllowedWebSyncBaudoku(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase) As Boolean
        Dim sp = security.GetInheritedSecPolicy("Baudokumentation")

        If sp Is Nothing OrElse Not sp.AllowWrite Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies a session's uploads in order. The first mangel row is synchronized, giving a
    ''' Guid-to-Guid map. Assignments for that map, the comments and the documents are then saved,
    ''' and the map is stored as SESSION_RESULT. Any exception ends in SESSION_ERROR and False;
    ''' otherwise the state becomes PROCESS_COMPLETED.
    ''' </summary>
    Public Shared Function ProcessBaudokuSync(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, sessionUid As Guid) As Boolean

        Try
            Dim sessionData = ds.RunQuery("select * from T_WEB_SYNC_BAUDOKU_MANGEL where SESSION_UID=@sessionuid", {ds.GetNewParameter("@sessionuid", sessionUid)})
            ' With no mangel row, nothing is synchronized and no SESSION_RESULT is written, yet
            ' the session is still marked PROCESS_COMPLETED.
            If sessionData IsNot Nothing AndAlso sessionData.Rows.Count > 0 Then
                Dim maengelJSON As String = sessionData.Rows(0).Item("MANGEL_JSON").ToString()
                Dim maengelPOS As String = sessionData.Rows(0).Item("MANGEL_POS").ToString()
                Dim sessionCommentsJSON As String = sessionData.Rows(0).Item("COMMENT_JSON").ToString()
                Dim viewInfo As String = sessionData.Rows(0).Item("VIEWINFO").ToString()

                Dim result As Dictionary(Of Guid, Guid) = Cloud.SynchronizeMaengel(ds, security, Nothing, maengelJSON, maengelPOS, viewInfo)
                ' AddMangelZuweisungen consumes the map from SynchronizeMaengel, so it has to run
                ' after it.
                Cloud.AddMangelZuweisungen(ds, security, result)

                ' COMMENT_JSON must deserialize to a JSON object; otherwise the exception sends
                ' the run to SESSION_ERROR.
                Comments.SaveCommentsBulk(ds, security, Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(sessionCommentsJSON))

                Dim dokumente = ds.RunQuery("select * from T_WEB_SYNC_BAUDOKU_DOCUMENTS where SESSION_UID=@sessionuid", {ds.GetNewParameter("@sessionuid", sessionUid)})

                If dokumente?.Rows.Count > 0 Then
                    For Each drDoc As DataRow In dokumente.Rows
                        Dim dokumentMangelUid = drDoc.Item("MANGEL_UID").ToString()
                        Dim dokumentFileName = drDoc.Item("FILENAME").ToString
                        Dim dokumentFileData = drDoc.Item("FILEDATA")
                        ' MANGEL_UID must be a valid Guid string. If it is not, New Guid throws,
                        ' which skips the remaining documents and fails the session.
                        Dim mng = New System.Guid(dokumentMangelUid)
                        Cloud.AddMangelDokumentInternal(ds, security, mng, dokumentFileName, dokumentFileData)
                    Next
                End If

                ds.ExcecuteNonQuery("update T_WEB_SYNC_SESSION set SESSION_RESULT=@result where SESSION_UID=@sessionuid", {ds.GetNewParameter("@result", Newtonsoft.Json.JsonConvert.SerializeObject(result)), ds.GetNewParameter("@sessionuid", sessionUid)})
            End If
        Catch ex As Exception
            ' The whole exception is serialized into SESSION_ERROR. If that serialization or
            ' update throws, the inner Catch stores only the message.
            Try
                ds.ExcecuteNonQuery("update T_WEB_SYNC_SESSION set SESSION_ERROR=@result where SESSION_UID=@sessionuid", {ds.GetNewParameter("@result", Newtonsoft.Json.JsonConvert.SerializeObject(ex)), ds.GetNewParameter("@sessionuid", sessionUid)})
            Catch ex2 As Exception
                ds.ExcecuteNonQuery("update T_WEB_SYNC_SESSION set SESSION_ERROR=@result where SESSION_UID=@sessionuid", {ds.GetNewParameter("@result", ex.Message), ds.GetNewParameter("@sessionuid", sessionUid)})
            End Try
            ' The error text is written before the state, so a poller that sees SESSION_ERROR can
            ' already read the cause.
            SetSessionState(ds, sessionUid, SessionState.SESSION_ERROR, security.CurrentUser.ID)
            Return False
        End Try

        SetSessionState(ds, sessionUid, SessionState.PROCESS_COMPLETED, security.CurrentUser.ID)
        Return True
    End Function

    ''' <summary>
    ''' Updates only the row matching sessionUid and stamps CHDAT and CHUID on each change. It
    ''' performs no insert, so SessionBegin must have created the row.
    ''' </summary>
    Private Shared Sub SetSessionState(ds As TORTERIODataSource, sessionUid As Guid, state As String, chuid As Integer)
        Dim DAL As InsertUpateManager = New InsertUpateManager(ds, "T_WEB_SYNC_SESSION")
        DAL.AddDataParameter("CHDAT", Now)
        DAL.AddDataParameter("CHUID", chuid)
        DAL.AddDataParameter("SESSION_STATE", state)
        DAL.AddWhereParameter("SESSION_UID", sessionUid)
        DAL.PerformUpdate()
    End Sub

    Private Shared Function SelectSessionType(ds As TORTERIODataSource, sessionUid As Guid) As String
        ' ISNULL turns a null SESSION_TYPE into '', which matches no SessionType constant.
        Return ds.GetValue($"Select isnull(SESSION_TYPE,'') from T_WEB_SYNC_SESSION where SESSION_UID = @suid", {ds.GetNewParameter("@suid", sessionUid)})
    End Function

End Class
End Namespace
