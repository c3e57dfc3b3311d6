Imports System.Data.Common
Imports System.Globalization
Imports TORTERIO.BLL
Imports TORTERIO.BLL.FMCommon
Imports System.Net.Http
Imports TORTERIO.BLL.DataProvider
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Secure.Interface

Namespace WebFunctions
''' <summary>
''' Webclass for ProjektListe Features
''' </summary>
Public Class Plan
   ''' <summary>
   ''' The attribute names FMWebPlan's IsAllowedProject as the access check for this call. The
   ''' plan's GeoJSON is built with no collected property data, and a blank result becomes a
   ''' NotFound response.
   ''' </summary>
   <WebApiBase.WebFunction("plan", securityFuncName:="IsAllowedProject", securityFuncType:=GetType(FMWebPlan))>
   Public Shared Function GetWebFeaturesGeoJSON(ByVal ds As TORTERIODataSource, <SecurableProjectID> ByVal projectId As Integer, ByVal gewerkId As Integer, secProc As Secure.Interface.ISecurityProvider) As Object
      Dim json = SelectPlanElementsAsGeoJson(ds, projectId, gewerkId, Nothing, secProc)
      ' A blank string only comes back when the project has no web plan or the plan has no view
      ' info. A plan with no matching geometry still yields an empty FeatureCollection, which is
      ' returned as JSON rather than NotFound.
      If Not String.IsNullOrWhiteSpace(json) Then
         Return New WebApiBase.WebFunction.JsonString(json)
      End If
      Return New TORTERIOWebResponse(Net.HttpStatusCode.NotFound)
   End Function

   ''' <summary>
   ''' Prüft berechtigung auf ProjektId
   ''' </summary>
   ''' <param name="ds"></param>
   ''' <param name="projectId"></param>
   ''' <returns></returns>
   <WebApiBase.WebFunction("plan", securityFuncName:="IsAllowedProject", securityFuncType:=GetType(FMWebPlan))>
   Public Shared Function GetAlleStockWerkeById(ByVal ds As TORTERIODataSource, <SecurableProjectID> ByVal projectId As Integer) As DataTable
      ' Returns every web-plan project that shares the given project's ParentId, including the
      ' project itself, sorted by NameSORT. If ParentId is NULL, the equality never matches under
      ' standard SQL NULL rules, so the table comes back empty.
      Return ds.RunQuery("select Id,Name,NameSORT,RKV_KEY from Q_fmsProjectWebPlan where ParentId = (select ParentId from fmsProject where Id = @projectId) order by NameSORT", ds.GetNewParameter("@projectId", projectId))
   End Function

   ''' <summary>
   ''' Writes the X/Y/Z offsets of a document into T_FM_BAUDOKU_OFFSET. The return type is not
   ''' declared, so it is Object.
   ''' </summary>
   <WebApiBase.WebFunction("plan", securityFuncName:="IsAllowedProject", securityFuncType:=GetType(FMWebPlan))>
   Public Shared Function SetFotoOffset(ByVal ds As TORTERIODataSource, ByVal UID As Guid?, ByVal DocId As Int32, ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
      ' All column values are added before the branch, so the update and the insert both write
      ' DocId and the three offsets.
      Dim offset = New TORTERIO.BLL.InsertUpateManager(ds, "T_FM_BAUDOKU_OFFSET")
      offset.AddDataParameter("DocId", DocId)
      offset.AddDataParameter("X_OFFSET", X)
      offset.AddDataParameter("Y_OFFSET", Y)
      offset.AddDataParameter("Z_OFFSET", Z)

      ' With a UID, the where parameter limits the update to the row with that UID. Without one, a
      ' new row is inserted.
      If UID.HasValue Then
         offset.AddWhereParameter("UID", UID.Value)
         offset.PerformUpdate()
      Else
         offset.PerformInsert()
      End If

      ' True is returned after either branch, and no affected-row count is checked here.
      Return True

   End Function

   ''' <summary>
   ''' Looks up the project's web plan (plan id and drawing name) and the view info for that plan.
   ''' It then reads the current geometries for that drawing and trade, maps every coordinate into
   ''' view space with viewinfo.GetPlanPoint, and writes the GeoJSON text by hand.
   ''' </summary>
   Public Shared Function SelectPlanElementsAsGeoJson(ByVal ds As TORTERIODataSource, ByVal projectId As Int32, ByVal gewerkId As Int32,
                                                      ByVal collectedData As Dictionary(Of String, Dictionary(Of String, DataProvider.PropertyValue)), ByVal secProv As ISecurityProvider) As String

      ' 1. lese dwg name und planid aus
      Dim drWebPlan = FMWebPlan.SelectWebPlanByProjectId(ds, projectId)
      ' If the project has no web plan, an empty string is returned, which GetWebFeaturesGeoJSON
      ' turns into NotFound.
      If drWebPlan Is Nothing Then
         Return String.Empty
      End If

      ' PLAN_ID must convert to a Guid. DWG_NAME stays an Object and is passed unchanged as the
      ' @dwgname query parameter.
      Dim PlanId As Guid = drWebPlan("PLAN_ID")
      Dim dwgname = drWebPlan("DWG_NAME")

      Dim viewinfo = FMWebPlan.GetViewInfo(ds, PlanId)
      If viewinfo Is Nothing Then
         Return String.Empty
      End If

#Region " Pläne "

      '   	RKV_ID
      '	QRR_GEOM
      '   ID , GEWERK_ID, DWG_NAME, DWG_PATH, Name, GEOM_TYPE, GEOM_BIN, GEOM_TEXT		
      '   4		, 25			, I:\\Bauliste\\Pläne	Raum mit Polygon	A	NULL	POLYGON ((49244.0646360884 -123286.574758101, 52444.4788063913 -132135.830166656, 63107.6349111919 -128154.321831176, 59907.22074089 -119304.7350682, 49244.0646360884 -123286.574758101) 

      Dim sQuery = "select COALESCE(case when isnull(RKV_ID,'') = '' then NULL else RKV_ID end, lower(ID)) RKV_KEY,GEOM_TYPE,GEOM_BIN,RKV_ID" &
            " from RKV.qrr_geom WHERE DWG_NAME=@dwgname and GEWERK_ID=@gwid and END_DATE is null"
      ' END_DATE is null keeps only current geometry rows. RKV_KEY falls back to the lower-cased
      ' ID when RKV_ID is NULL or empty, so RKV_ID '' with ID 'AB12' gives 'ab12'.
      Dim JsonTable = ds.RunQuery(sQuery, ds.GetNewParameter("@dwgname", dwgname), ds.GetNewParameter("@gwid", gewerkId))


#Region " GeoJSON generieren "

      Dim sb = New System.Text.StringBuilder
      ' The decimal separator is forced to "." so coordinates stay valid JSON numbers under
      ' cultures such as German, where "," would split one number into two.
      Dim nfi As New Globalization.NumberFormatInfo()
      nfi.NumberDecimalSeparator = "."

      Dim pixelWidth As Single = viewinfo.pixelWidth
      Dim viewImgWidth As Single = viewinfo.viewWidth
      Dim viewImgHeight As Single = viewinfo.viewHeight

      ' The JSON is built as a string, so every bracket, brace and comma opened below must be
      ' closed in the same order.
      sb.Append("{ ""type"": ""FeatureCollection"",""features"": [")

      Dim lastItem = JsonTable.Rows.Count - 1
      For i As Int32 = 0 To lastItem
         Dim row = JsonTable.Rows(i)
         ' Only "A" (polygon) and "P" (point) rows are written. Any other type jumps to the next
         ' row before anything, including a separating comma, is appended.
         Dim geomtyp = row("GEOM_TYPE").ToString()
         Select Case geomtyp
            Case "A" ' Polygon
               ' The polygon comes back as one flat point array, so it is written as a single ring
               ' inside "[[ ... ]]".
               Dim points = FMWebPlan.PolygonFromOGC_WellKnownBinary(row("GEOM_BIN"))
               sb.Append("{""type"": ""Feature"", ""geometry"": { ""type"": ""Polygon"", ""coordinates"": [[ ")
               Dim lastPointItem As Integer = points.Length - 1
               For j = 0 To lastPointItem
                  ' tuple (x,y) for each point
                  Dim point = points(j)
                  Dim viewPoint = viewinfo.GetPlanPoint(point)
                  ' A comma follows every point except the last: with 5 points, commas are written
                  ' after j = 0 to 3.
                  sb.Append(String.Format("[{0}, {1}]{2}", viewPoint.X.ToString(nfi), viewPoint.Y.ToString(nfi), If(j < points.Length - 1, ",", "")))
               Next
               ' The properties object is left open here and closed by the "}}" after the key is
               ' written.
               sb.Append("]]}, ""properties"": {")
            Case "P" ' Point
               Dim point = FMWebPlan.PointFromOGC_WellKnownBinary(row("GEOM_BIN"))
               ' The point is replaced by its view-space position before it is written.
               point = viewinfo.GetPlanPoint(point)
               sb.Append("{""type"": ""Feature"", ""geometry"": { ""type"": ""Point"", ""coordinates"": ")
               sb.Append(String.Format("[{0}, {1}]", point.X.ToString(nfi), point.Y.ToString(nfi)))
               sb.Append("}, ""properties"": { ")
            Case Else ' other geometry types are not drawn
               Continue For
         End Select

         ' Each feature carries a single property, "Key", taken from the row's RKV_KEY.
         sb.Append(String.Format(" ""{0}"" : ""{1}"" ", JsonHelper.SerializeObject("Key"), JsonHelper.SerializeObject(row("RKV_KEY"))))
         sb.Append(","c)
         sb.Remove(sb.Length - 1, 1)

         ' Closes both the properties object and the feature object.
         sb.Append("}}")
         ' A comma is written after every row except the last one in the table.
         If (i < JsonTable.Rows.Count - 1) Then
            sb.Append(",")
         End If
      Next

      ' A row left out last leaves the comma written before it.
      If sb(sb.Length - 1) = ","c Then sb.Remove(sb.Length - 1, 1)
      ' With no rows, or only skipped rows, the result is an empty FeatureCollection: { "type":
      ' "FeatureCollection","features": []}.
      sb.Append("]}")

      Return sb.ToString()

#End Region

#End Region


   End Function

   ''' <summary>
   ''' Gathers property values keyed by RKV key for a project, then merges in the session's default
   ''' properties. When rkvID is given, only that key is returned.
   ''' </summary>
   <WebFunction("plan", securityFuncName:="IsAllowedProject", securityFuncType:=GetType(FMWebPlan))>
   Public Shared Function GetPropertiesTest(ds As TORTERIODataSource, secProv As Secure.Interface.ISecurityProvider, ByVal projectID As Int32, Optional ByVal rkvID As String = Nothing) As Dictionary(Of String, List(Of DataProvider.PropertyValue))

      Dim PropertyDataSink As New PropertyDataDataSink()

      ' Check if properties are enabled in web config parameter
      If FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_Eigenschaften", False) Then
         ' Add all required property data provider
         PropertyDataSink.AddProvider(New BELDataProvider())
         ' Providers are registered only when Baudoku_Eigenschaften is true. Otherwise the sink
         ' has no providers to publish from.
         PropertyDataSink.AddProvider(New KOSTDataProvider())
         PropertyDataSink.AddProvider(New FLDataProvider())
      End If

      ' Publish settings
      Dim PropertyPublishSessions As New DataProvider.PropertyPublishSessionOptions(ds, secProv, projectID)

      ' The session is created after the providers are registered. Publish runs first, and
      ' GetDefaultProperties second, honouring the Eigenschaften_ShowEmpty flag.
      Dim session = PropertyDataSink.CreateSession()

      ' first step: publish all existing data. props is the resulting dictionary containing the "early binding" properties
      Dim baseProps = session.Publish(PropertyPublishSessions)
      ' second step: publish the dynamically added properties to provide extendable property data
      Dim dynamicProps = session.GetDefaultProperties(FMWebLayer.GetWebConfigBoolean(ds, "Eigenschaften_ShowEmpty", False))

      ' combine base and dynamic properties in one dictionary source
      If dynamicProps?.Count > 0 Then
         ' A Nothing or empty dynamicProps makes the test above false, and empty or Nothing lists
         ' are skipped. The remaining lists are appended in place to baseProps' lists, so base
         ' {"r1":[a]} with dynamic {"r1":[b],"r2":[]} becomes {"r1":[a,b]}.
         For Each kvProp As KeyValuePair(Of String, List(Of DataProvider.PropertyValue)) In dynamicProps
            If kvProp.Value?.Count > 0 Then
               If Not baseProps.ContainsKey(kvProp.Key) Then
                  baseProps.Add(kvProp.Key, New List(Of PropertyValue))
               End If
               baseProps(kvProp.Key).AddRange(kvProp.Value)
            End If
         Next

      End If

      ' With rkvID set, the result holds at most that one key. An unknown key gives an empty
      ' dictionary, not Nothing.
      If Not rkvID Is Nothing Then
         Dim retdata As New Dictionary(Of String, List(Of PropertyValue))

         If baseProps.ContainsKey(rkvID) Then
            retdata.Add(rkvID, baseProps(rkvID))
         End If

         Return retdata
      End If

      Return baseProps

   End Function

   ''' <summary>
   ''' Resolves the project of an RKV id, loads that id's properties, and groups them by Category
   ''' into header/value pairs. An unresolved project gives an empty list.
   ''' </summary>
   <WebFunction("plan", securityFuncName:="IsAllowedRkvId", securityFuncType:=GetType(FMWebPlan))>
   Public Shared Function GetPropertiesInList(ds As TORTERIODataSource, secProv As Secure.Interface.ISecurityProvider, rkvID As String) As List(Of EigenschaftenTyp)

      Dim projectId = FMWebPlan.GetProjectIdByRkvId(ds, secProv, rkvID)
      If Not projectId.HasValue Then
         Return New List(Of EigenschaftenTyp)
      End If
      Dim list As New List(Of EigenschaftenTyp)

      Dim baseProps = GetPropertiesTest(ds, secProv, projectId.Value, rkvID)

      Dim categories As New Dictionary(Of String, List(Of PropertyValue))
      Dim properties As New List(Of PropertyValue)
      ' baseProps was filtered to rkvID, so a non-zero count means that key is present.
      If baseProps.Count > 0 Then
         properties = baseProps(rkvID)
      End If

      For Each prop In properties
         Dim category = prop.Category
         ' Each distinct Category gets one list, filled in the order the properties arrive. A
         ' Nothing Category would make ContainsKey throw.
         If Not categories.ContainsKey(category) Then
            categories.Add(category, New List(Of PropertyValue))
            categories(category).Add(prop)
         Else
            categories(category).Add(prop)
         End If

      Next

      For Each cat In categories
         ' One EigenschaftenTyp is built per category, holding the category name and its property
         ' list.
         list.Add(New EigenschaftenTyp With {.Header = cat.Key, .Value = cat.Value})
      Next

      Return list

   End Function

   ''' <summary>
   ''' Exposes FMWebPlan.GetProjectIdByRkvId as a web function, guarded by IsAllowedRkvId.
   ''' </summary>
   <WebApiBase.WebFunction("plan", securityFuncName:="IsAllowedRkvId", securityFuncType:=GetType(FMWebPlan))>
   Public Shared Function GetProjectIdByRkvId(ByVal ds As TORTERIODataSource, secProv As Secure.Interface.ISecurityProvider, ByVal rkvId As String) As Int32?
      Return FMWebPlan.GetProjectIdByRkvId(ds, secProv, rkvId)
   End Function

   ''' <summary>
   ''' Prüft berechtigung auf RKVId, gibt Mangel zurück
   ''' </summary>
   ''' <param name="ds"></param>
   ''' <param name="rkvId"></param>
   ''' <returns></returns>
   <WebApiBase.WebFunction("plan", securityFuncName:="IsAllowedRkvId", securityFuncType:=GetType(FMWebPlan))>
   Public Shared Function GetMangelByRkvId(ByVal ds As TORTERIODataSource, secProv As Secure.Interface.ISecurityProvider, ByVal rkvId As String) As DataTable
      Dim projectId = FMWebPlan.GetProjectIdByRkvId(ds, secProv, rkvId)

      ' Picks defects whose DWG position lies in the room area with the given RKV_ID, located by
      ' rkv.GetRoomAreaIdFromPoint. It also requires the defect's DWF path\name to equal the
      ' DWF_NAME of the project's web plan.
      Dim command As String = "select auftrag_StatusNum, * from qrr_ATV_Baumangel mang" &
                              " inner join rkv.T_ITEMS_AREA area on area.id = rkv.GetRoomAreaIdFromPoint(CONCAT(position_DWG_PATH,'\',position_DWG_NAME),position_x,position_Y)" &
                              " where CONCAT(position_DWF_PATH,'\',position_DWF_NAME) = (select DWF_NAME from Q_fmsProjectWebPlan where ID = @projectId)" &
                              " and area.RKV_ID = @rkvId"

      Return ds.RunQuery(command, ds.GetNewParameter("@projectId", projectId.ToString()), ds.GetNewParameter("@rkvId", rkvId.ToString()))

   End Function
   ''' <summary>
   ''' Prüft berechtigung auf RKVId, gibt 360Cams zurück
   ''' </summary>
   ''' <param name="ds"></param>
   ''' <param name="rkvId"></param>
   ''' <returns></returns>
   <WebApiBase.WebFunction("plan", securityFuncName:="IsAllowedRkvId", securityFuncType:=GetType(FMWebPlan))>
   Public Shared Function Get360CamsByRkvId(ByVal ds As TORTERIODataSource, secProv As Secure.Interface.ISecurityProvider, ByVal rkvId As String) As DataTable
      ' Reads the room's drawing name and area id for the RKV id. It then returns the 360 cameras
      ' on that drawing whose x/y fall inside the area, echoing the requested id as zu_raum_id. An
      ' unknown RKV id leaves both variables NULL, so no camera matches.
      Dim command As String = "declare @dwgname nvarchar(2000)
									declare @areaid int 

									select @dwgname = dwg_name, @areaid = id
									from rkv.QRR_RAUM where RKV_ID = @rkvid

									select DWG_NAME, @rkvid zu_raum_id, RKV_ID
									from QRR_360CAMS qrr360
									where qrr360.DWG_NAME = @dwgname and rkv.IsPointInArea(@areaid,qrr360.x,qrr360.y) <> 0 "

      Return ds.RunQuery(command, ds.GetNewParameter("@rkvid", rkvId))

   End Function

   ''' <summary>
   ''' Holds one category header and its property list, as returned by GetPropertiesInList.
   ''' </summary>
   Public Class EigenschaftenTyp
      Public Header As String
      Public Value As List(Of PropertyValue)
   End Class
End Class
End Namespace
