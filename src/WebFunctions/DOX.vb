Imports DOX.Framework.Core
Imports TORTERIO.BLL
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json.Linq
Imports System.Data.Common
Imports System.IO
Imports DOX.Module.Common
Imports DOX.Framework.Core.ModuleLayers.ITDoc
Imports DOX.Framework.Core.ModuleLayers.WI
Imports TORTERIO.TORTERIOGeometrics
Imports RKVView.BLL.DataProvider
Imports Secure.Interface
Imports System.IO.Compression
Imports System.Text
Imports TORTERIO.BLL.Documents
Imports TORTERIO.Staff.BLL
Imports RKVView.BLL
Imports TORTERIO.BLL.Extensions

Namespace WebFunctions
    ''' <summary>
    ''' Web API endpoints registered under the "dox" handler. They cover three areas. The first
    ''' places dox elements on web plans and plan layers. The second returns element details,
    ''' maintenance buttons and maintenance order data for a HID. The third runs inventory
    ''' workflows: checkout, upload, closing and canceling, plus stock-take quantities. Every member
    ''' is Shared, and the endpoints receive the data source, security provider and dox
    ''' infrastructure as parameters.
    ''' </summary>
    Public Class DOX

        ''' <summary>
        ''' The handler name
        ''' </summary>
        Public Const HandlerName As String = "DOX_GENERIC"
        ''' <summary>
        ''' Policy name passed to GetInheritedSecPolicyProjectDependend in GetTuerSNR. It decides
        ''' which rooms with a given TUERSNR the user may resolve.
        ''' </summary>
        Public Const ProvidedNameInventar As String = "Inventarmanagement"
        ''' <summary>
        ''' Policy name checked by every stock-take endpoint. Reading header or item data needs
        ''' AllowRead, while saving quantities and closing headers needs AllowWrite.
        ''' </summary>
        Public Const ProvidedNameLagerInventur As String = "InventarmanagementLagerInventur"
        ''' <summary>
        ''' Sentinel range value. GetWartungsRanges offers it as the "Ohne Bereichszuweisung" entry.
        ''' GetButtonsForHID matches it to return only rows whose MA_RANGES_IDS is null or empty,
        ''' instead of doing a substring match on the range.
        ''' </summary>
        Public Shared WI_MA_RANGE_NONE As Guid = New Guid("00000000-0000-0000-0000-000000009999")

        ''' <summary>
        ''' Key of the inventory application space in doxInfra.AppSpaces. Endpoints that don't work
        ''' on a stored inventory header look up this space and check its commands. CloseInventur,
        ''' CancelInventur and GetInventurCheckout instead use the APPSPACE_UID stored on the
        ''' header.
        ''' </summary>
        Public Shared ReadOnly AppspaceIDInventar As Guid = New Guid("32796D50-26BC-4308-A3C6-0FCA33DF33D9")

#Region "WebPlan"
        ''' <summary>
        ''' Returns the dox elements placed on the single DWF of the project's web plan, keyed by
        ''' HID. The result is an empty dictionary when the project has no web plan or the plan has
        ''' no view info. Coordinates are always transformed into plan space, and no UID filter or
        ''' layer parameters apply.
        ''' </summary>
        <[WebFunction]("dox", requestType:=WebFunction.RequestTypes.GET)>
        Public Shared Function GetWebPlanAnlagen(ds As TORTERIODataSource, doxInf As InfrastructureContainer, security As SecurityProviderBase, projectId As Integer, doku360Info As TORTERIO.BLL.Doku360Info) As Dictionary(Of String, WebPlanDoxElement)
            ' PLAN_ID, PROJECT_ID and DWF_Name are read from this row below.
            Dim webPlan As DataRow = FMWebPlan.SelectWebPlanByProjectId(ds, projectId)
            Dim produktDefinitionen As New Dictionary(Of String, WebPlanDoxElement)

            If webPlan IsNot Nothing Then
                Dim viewInfo As ViewInfo = FMWebPlan.GetViewInfo(ds, webPlan("PLAN_ID"))

                If viewInfo IsNot Nothing Then
                    ' doku360Info is prepared here so that FillDoxPositions can use it later,
                    ' through GetRoomRkvIdByPoint, to resolve rooms by point.
                    doku360Info.SetDatasource(ds)
                    doku360Info.IsWeb = True
                    doku360Info.ProjectID = webPlan("PROJECT_ID")

                    ' The plan's own DWF is the only file searched. transformViewInfo=True
                    ' converts every point with viewInfo.GetPlanPoint, and the two Nothing
                    ' arguments disable the UID filter and the extra per-element data.
                    produktDefinitionen = GetPlanDoxElements(ds, doxInf, security, doku360Info, viewInfo, New List(Of String)({webPlan("DWF_Name").ToString()}), True, Nothing, Nothing)
                End If
            End If

            Return produktDefinitionen
        End Function

        ''' <summary>
        ''' Builds a result per requested feature layer: layer GUID string mapped to a dictionary of
        ''' HID to WebPlanDoxElement. Each layer's stored parameters decide which elements appear
        ''' and whether coordinates are transformed. An empty or missing guid list, or a project
        ''' without a web plan, yields an empty dictionary.
        ''' </summary>
        <[WebFunction]("dox", requestType:=WebFunction.RequestTypes.GET)>
        Public Shared Function GetWebPlanFeatureLayerDOX(ds As TORTERIODataSource, doxInf As InfrastructureContainer, security As SecurityProviderBase, projectId As Integer, doku360Info As TORTERIO.BLL.Doku360Info, layerGuids As List(Of String)) As Dictionary(Of String, Dictionary(Of String, WebPlanDoxElement))
            Dim dtLayers = New Dictionary(Of String, Dictionary(Of String, WebPlanDoxElement))

            ' The ?. operator makes the comparison Nothing for a null list, and If treats that as
            ' False, so no query runs.
            If layerGuids?.Count > 0 Then
                Dim webPlan As DataRow = FMWebPlan.SelectWebPlanByProjectId(ds, projectId)
                If webPlan Is Nothing Then Return dtLayers
                Dim viewInfo As ViewInfo = FMWebPlan.GetViewInfo(ds, webPlan("PLAN_ID"))
                If viewInfo IsNot Nothing Then
                    doku360Info.SetDatasource(ds)
                    doku360Info.IsWeb = True
                    doku360Info.ProjectID = webPlan("PROJECT_ID")
                End If

                ' The left join keeps a layer row even when it has no parameter rows. Such a layer
                ' then shows ROW_ID as DBNull and still gets an entry, with an empty parameter
                ' dictionary.
                Dim queryLayerParams As String = "
														select * from [dbo].[fmsProjectWebPlanLayerAdditional] al
														left join [dbo].[fmsProjectWebPlanLayerAdditionalParams] ap on al.LAYER_ID = ap.LAYER_ID
														where (al.LAYER_ID in (select * from dbo.spSplitString(@layers,';')))
														"

                ' The guids travel as one ';'-separated string, which dbo.spSplitString splits on
                ' the server. For example, two guids A and B are sent as "A;B".
                Dim selLayers = String.Join(";", layerGuids)
                Dim dtLayerAdditionl As DataTable = ds.RunQuery(queryLayerParams, ds.GetNewParameter("@layers", selLayers))
                ' Parameters are grouped per LAYER_ID. Names are lowercased so that lookups with
                ' AdditionalLayerParams names lowercased match regardless of stored casing. If a
                ' name repeats within a layer, the first value read wins.
                If dtLayerAdditionl?.Rows.Count > 0 Then
                    Dim layerAddInfos = New Dictionary(Of Guid, Dictionary(Of String, String))

                    For Each row In dtLayerAdditionl.Rows
                        If Not layerAddInfos.ContainsKey(row("LAYER_ID")) Then layerAddInfos.Add(row("LAYER_ID"), New Dictionary(Of String, String))
                        ' ROW_ID is DBNull only for layers the left join found no parameter row
                        ' for. Those layers are registered above but receive no entries.
                        If Not IsDBNull(row("ROW_ID")) Then
                            If Not layerAddInfos(row("LAYER_ID")).ContainsKey(row("PARAM_NAME").ToString().ToLower()) Then
                                layerAddInfos(row("LAYER_ID")).Add(row("PARAM_NAME").ToString().ToLower(), row("PARAM_VALUE").ToString())
                            End If
                        End If
                    Next

                    ' Each layer is evaluated independently against the same viewInfo and
                    ' doku360Info, and its dictionary is stored under the layer GUID's string
                    ' form.
                    For Each keyValue In layerAddInfos
                        Dim layerElements = GetWebPlanFeatureLayerDOXData(ds, doxInf, security, doku360Info, viewInfo, keyValue.Value, webPlan)
                        dtLayers.Add(keyValue.Key.ToString(), layerElements)
                    Next
                End If
            End If

            Return dtLayers
        End Function

        ''' <summary>
        ''' Selects the positions of elements whose template HID is in the layer's hidfilter. It
        ''' reduces them to a UID-to-row map and a set of DWF file names, then delegates to
        ''' GetPlanDoxElements. The map serves both as the UID filter and as the source of each
        ''' element's AdditionlData, which carries the property's name and address.
        ''' </summary>
        Public Shared Function GetWebPlanFeatureLayerDOXData(ds As TORTERIODataSource, doxInf As InfrastructureContainer, security As SecurityProviderBase, doku360Info As TORTERIO.BLL.Doku360Info, viewInfo As ViewInfo, layerParams As Dictionary(Of String, String), webplanRow As DataRow) As Dictionary(Of String, WebPlanDoxElement)
            Dim layerData = New Dictionary(Of String, WebPlanDoxElement)

            ' A missing dictionary is treated like a layer without parameters, so the lookups
            ' below fall back to their defaults.
            If layerParams Is Nothing Then layerParams = New Dictionary(Of String, String)
            ' Keys are the lowercased enum names, matching how GetWebPlanFeatureLayerDOX stores
            ' them. Without a hidfilter parameter, DBNull is sent as @hidFilter.
            Dim queryHidFilter As Object = If(layerParams.ContainsKey(AdditionalLayerParams.HidFilter.ToString().ToLower()), layerParams(AdditionalLayerParams.HidFilter.ToString().ToLower()), DBNull.Value)
            ' The stored text is converted to Boolean by Visual Basic's implicit conversion. A
            ' missing parameter means coordinates are transformed with the view info.
            Dim transformViewInfo As Boolean = If(layerParams.ContainsKey(AdditionalLayerParams.TransformViewInfo.ToString().ToLower()), layerParams(AdditionalLayerParams.TransformViewInfo.ToString().ToLower()), True)

            ' The property is found through the first non-null RKV_ID of the hierarchy levels L2,
            ' then L1, then L0. Only its first six characters are compared with LIEGID.
            ' Wirtschaftskoerper and the concatenated address become the AdditionlData of each
            ' element.
            Dim queryString = "select 
														DWF_NAME, pos.PIDX_UID
														,l.Wirtschaftskoerper, CONCAT(PLZ, ' ', Ort, ' ', Strasse, ' ', Hausnr) Adresse
														from ish_dox.PIDX_POSITION pos
														inner join ish_dox.pidx p on pos.PIDX_UID = p.UID
														inner join ish_Dox.pidx ptempl on p.REF_TEMPLATE_UID = ptempl.UID
														inner join [ISH_dox].[PIDX_PARTS] pparts on pos.PIDX_UID = pparts.UID
														left join ish_dox.pidx p0 on pparts.HID_L0 = p0.HID and isnull(p0.RKV_ID,'') <> ''
														left join ish_dox.pidx p1 on pparts.HID_L1 = p1.HID and isnull(p1.RKV_ID,'') <> ''
														left join ish_dox.pidx p2 on pparts.HID_L2 = p2.HID and isnull(p2.RKV_ID,'') <> ''
														left join T_LIEGENSCHAFT l on left(coalesce(p2.RKV_ID,p1.RKV_ID,p0.RKV_ID),6) = l.LIEGID
														where (ptempl.HID in (select * from dbo.spSplitString(@hidFilter,';'))) --or @hidFilter is null)
														order by DWF_NAME
												"

            Dim elementsForLayer As DataTable = ds.RunQuery(queryString, ds.GetNewParameter("@hidFilter", queryHidFilter))
            If elementsForLayer?.Rows.Count > 0 Then

                Dim rPositions As New Dictionary(Of String, DataRow)

                Dim hDwfNames As New HashSet(Of String)

                ' Several rows per PIDX_UID keep only the first one. DWF names are deduplicated by
                ' file name, so the same file under different paths is searched once.
                For Each row As DataRow In elementsForLayer.Rows
                    Dim uidPidx As String = row("PIDX_UID").ToString()
                    ' Backslashes become slashes before Path.GetFileName so that both separator
                    ' styles split correctly. For example, "Plans\Bau\EG.dwf" yields "EG.dwf".
                    Dim dwfName As String = Path.GetFileName(row("DWF_NAME").ToString().Replace("\"c, "/"c))
                    If Not rPositions.ContainsKey(uidPidx) Then
                        rPositions.Add(uidPidx, row)
                    End If

                    If Not hDwfNames.Contains(dwfName) Then
                        hDwfNames.Add(dwfName)
                    End If
                Next

                ' An empty room dictionary makes Rooms?.Count > 0 false in FillDoxPositions. Layer
                ' elements without ZU_RKV_ID therefore get no room by point lookup.
                doku360Info.SetRooms(New Dictionary(Of String, TORTERIO.BLL.Baudoku.Room))
                layerData = GetPlanDoxElements(ds, doxInf, security, doku360Info, viewInfo, hDwfNames.ToList(), transformViewInfo, rPositions, layerParams)
            End If

            Return layerData
        End Function

        ''' <summary>
        ''' Core lookup shared by the web plan and the layer endpoints. For every application space
        ''' it picks the user's symbol representation, loads the positions on each DWF, and keeps
        ''' rows that pass the UID filter and whose HID that space assigns. It then merges the
        ''' tables, loads PIDX entries and, for OT_WI_COMMON types, full element rows, and hands
        ''' everything to FillDoxPositions.
        ''' </summary>
        Private Shared Function GetPlanDoxElements(ds As TORTERIODataSource, doxInf As InfrastructureContainer, security As SecurityProviderBase, doku360Info As TORTERIO.BLL.Doku360Info, viewInfo As ViewInfo, dwfNames As List(Of String), transformViewInfo As Boolean, uidFilter As Dictionary(Of String, DataRow), layerParams As Dictionary(Of String, String)) As Dictionary(Of String, WebPlanDoxElement)
            Dim planDoxElements As New Dictionary(Of String, WebPlanDoxElement)
            Dim dtPositions As DataTable = Nothing

            Dim allObjectIDs As New List(Of String)
            Dim allObjectTypes As New HashSet(Of Guid)
            Dim allFullElements = New Dictionary(Of Guid, DataRow)

            ' The loop visits every application space, so one element can be found once per space
            ' that assigns its HID. FillDoxPositions later keeps only the first row per HID.
            For Each appSpace As ApplicationSpace In doxInf.AppSpaces.Values
                ' The symbol representation is read per space and user, and is stored on the space
                ' before positions are loaded with it. If none is configured, the returned
                ' Guid.Empty is replaced by FixedGUIDs.SymbolRepresentation.
                Dim idObjRepres As Guid = DataSettings.SpecialFunctions.GetSymbRepresentation(ds, appSpace.Id, security.CurrentUser.ID)
                If idObjRepres = Guid.Empty Then
                    idObjRepres = FixedGUIDs.SymbolRepresentation
                End If
                appSpace.RepresentationId = idObjRepres

                ' The set restarts for each application space, because positions depend on that
                ' space's representation ID. Within one space, a file name is queried only once.
                Dim alreadyLookedUpDwfs As New HashSet(Of String)
                For Each dwf As String In dwfNames
                    Dim fn As String = Path.GetFileName(dwf.Replace("\"c, "/"c))
                    If Not alreadyLookedUpDwfs.Contains(fn) Then
                        alreadyLookedUpDwfs.Add(fn)

                        ' HandlerName ("DOX_GENERIC") and the space's representation are passed
                        ' along with the bare file name.
                        Dim newPositions As DataTable = DataElementPosition.SelectPositionsByDwfName(ds, fn, HandlerName, idObjRepres)
                        If newPositions?.Rows.Count > 0 Then
                            For Each row As DataRow In newPositions.Rows
                                ' A null or empty uidFilter means no UID restriction. Otherwise
                                ' only positions of elements present in the filter survive.
                                If uidFilter Is Nothing OrElse uidFilter.Count = 0 OrElse uidFilter.ContainsKey(row("PIDX_UID").ToString()) Then

                                    ' The HID must be assigned in the current space's security
                                    ' provider. TYPE_UID values are collected so that full element
                                    ' data can be loaded per type later.
                                    If appSpace.SecurityProvider.IsHidAssigned(row("HID").ToString()) Then
                                        allObjectIDs.Add(row("PIDX_UID").ToString())
                                        If (Not allObjectTypes.Contains(row("TYPE_UID"))) Then
                                            allObjectTypes.Add(row("TYPE_UID"))
                                        End If
                                    Else
                                        ' Delete only marks a loaded row as deleted, so the For
                                        ' Each over newPositions.Rows keeps running. AcceptChanges
                                        ' below removes the marked rows.
                                        row.Delete()
                                    End If
                                Else
                                    row.Delete()
                                End If
                            Next

                            ' AcceptChanges physically drops the rows marked deleted, so neither
                            ' the first table kept nor later merges carry rejected positions.
                            newPositions.AcceptChanges() 'wichtig wegen merge ... führt sonst zu fehlern

                            ' The first non-empty result becomes the accumulator table, and
                            ' results from later files and spaces are merged into it.
                            If dtPositions Is Nothing Then
                                dtPositions = newPositions
                            Else
                                dtPositions.Merge(newPositions)
                            End If
                        End If

                    End If
                Next
            Next


            ' Both conditions must hold, because positions may exist while every row was filtered
            ' out of allObjectIDs. In that case the result stays empty.
            If dtPositions?.Rows.Count > 0 AndAlso allObjectIDs?.Count > 0 Then
                ' allElements supplies the display name for each position by PIDX_UID.
                ' FillDoxPositions indexes it directly with each position's UID.
                Dim allElements As Dictionary(Of String, PIDXEntry) = DataElements.SelectElements(ds, allObjectIDs, "")

                ' Only object types stored in OT_WI_COMMON get their full rows loaded, from every
                ' space that knows the type. When a UID appears more than once, the first row
                ' wins. These rows feed the PRUEFNUMMER suffix.
                For Each objectType In allObjectTypes

                    For Each appSpace In doxInf.AppSpaces.Values
                        If appSpace.ObjectTypes.ContainsKey(objectType) Then
                            If appSpace.ObjectTypes(objectType).TableName = "OT_WI_COMMON" Then
                                Dim dtElements As DataTable = DataElements.SelectAllFullElements(ds, appSpace, objectType)
                                If dtElements?.Rows.Count > 0 Then
                                    For Each row In dtElements.Rows
                                        If Not allFullElements.ContainsKey(row("UID")) Then allFullElements.Add(row("UID"), row)
                                    Next
                                End If
                            End If
                        End If
                    Next
                Next

                FillDoxPositions(doku360Info, viewInfo, dtPositions, allElements, allFullElements, planDoxElements, transformViewInfo, uidFilter, layerParams)
            End If


            Return planDoxElements
        End Function

        ''' <summary>
        ''' Turns position rows into WebPlanDoxElements keyed by HID. If several rows share a HID,
        ''' only the first is used. planDoxElements is filled in place, so the caller's dictionary
        ''' is the result.
        ''' </summary>
        Private Shared Sub FillDoxPositions(doku360Info As TORTERIO.BLL.Doku360Info, viewInfo As ViewInfo, dtPositions As DataTable, allElements As Dictionary(Of String, PIDXEntry), allFullElements As Dictionary(Of Guid, DataRow), ByRef planDoxElements As Dictionary(Of String, WebPlanDoxElement), transformViewInfo As Boolean, additionlElementInfo As Dictionary(Of String, DataRow), layerParams As Dictionary(Of String, String))
            If dtPositions?.Rows.Count > 0 Then
                For Each row As DataRow In dtPositions.Rows
                    If Not planDoxElements.ContainsKey(row("HID").ToString()) Then
                        ' The name comes from the PIDX entry loaded for this position's UID. The
                        ' check-number suffix may be added to it below.
                        Dim name As String = allElements(row("PIDX_UID").ToString()).Name
                        Dim symbolName As String = row("SYMBOL_NAME").ToString()

                        Dim x As Double = row("X")
                        Dim y As Double = row("Y")
                        ' A missing Z_REL is treated as height 0, and the W component is always 0.
                        Dim z As Double = If(IsDBNull(row("Z_REL")), 0, row("Z_REL"))
                        Dim w As Integer = 0

                        Dim p As New TORTERIOPoint(x, y, z, w)
                        ' When transforming, the position is converted to plan coordinates by
                        ' viewInfo. Otherwise the raw X/Y/Z stay as stored.
                        If transformViewInfo Then
                            p = viewInfo.GetPlanPoint(p)
                        End If

                        ' A stored room assignment (ZU_RKV_ID) takes precedence. Only when it is
                        ' empty, and rooms have been loaded into doku360Info, is the room searched
                        ' by the untransformed position.
                        Dim roomID As String = row("ZU_RKV_ID").ToString()
                        Dim lastVerifiedRoomID As String = Nothing
                        If roomID <> String.Empty Then
                            lastVerifiedRoomID = roomID
                        Else
                            If doku360Info.Rooms?.Count > 0 Then
                                Dim pos = New TORTERIOPoint(row("X"), row("Y"), If(IsDBNull(row("Z_REL")), 0, row("Z_REL")))
                                lastVerifiedRoomID = Global.Baudokumentation.Core.Base.GetRoomRkvIdByPoint(doku360Info, pos, Nothing, False, False, False, False)
                            End If
                        End If

                        ' If the full element row has a non-empty PRUEFNUMMER, it is appended in
                        ' parentheses. For example, name "Pumpe" with PRUEFNUMMER "P-7" becomes
                        ' "Pumpe (P-7)". An empty value leaves the name unchanged.
                        If allFullElements.ContainsKey(row("PIDX_UID")) Then
                            Dim fullEl As DataRow = allFullElements(row("PIDX_UID"))
                            If fullEl.Table.Columns.Contains("PRUEFNUMMER") Then
                                name += If(fullEl("PRUEFNUMMER").ToString() = String.Empty, "", " (" & fullEl("PRUEFNUMMER").ToString() & ")")
                            End If
                        End If

                        Dim newProdukt As New WebPlanDoxElement(p.X, p.Y, name, symbolName, p.Z, p.Rotation, row("HID").ToString(), lastVerifiedRoomID)

                        ' SCALE and TEXTSCALE replace the class defaults of 1.
                        newProdukt.scale = row("SCALE")
                        newProdukt.textScale = row("TEXTSCALE")

                        ' Extra data exists only for layer queries, where the filter dictionary
                        ' holds the layer query's row for each UID. For plain web plan queries
                        ' this is Nothing, and the ?. check skips it.
                        If additionlElementInfo?.ContainsKey(row("PIDX_UID").ToString()) Then
                            newProdukt.AdditionlData = New Dictionary(Of String, String)
                            newProdukt.AdditionlData.FromDataRow(additionlElementInfo(row("PIDX_UID").ToString()))
                        End If

                        planDoxElements.Add(row("HID").ToString(), newProdukt)
                    End If
                Next
            End If
        End Sub

#End Region
        ''' <summary>
        ''' Looks up the full name and INTEND of a HID in PIDX_FULLNAMES. It returns the first
        ''' matching row, or Nothing when there is none.
        ''' </summary>
        <[WebFunction]("dox", requestType:=WebFunction.RequestTypes.GET)>
        Public Shared Function GetPIDXFullName(ds As TORTERIODataSource, hid As String) As DataRow

            Dim query As String
            query = "SELECT [hid],[FULLNAME],[INTEND]
"
            query = query & "FROM [ISH_DOX].[PIDX_FULLNAMES]
"
            query = query & "where hid = @hid"
            Dim dtResult = ds.RunQuery(query, ds.GetNewParameter("@hid", hid))

            If dtResult?.Rows?.Count > 0 Then
                Return dtResult.Rows(0)
            End If
            Return Nothing

        End Function
        ''' <summary>
        ''' Lists the active maintenance list entries (MT_INSLIST, PIDX_STATE 10) for a HID,
        ''' excluding assignments in OT_MT_ASSIGN_DEACT. Each entry carries the linked order's
        ''' closed flag, an info text and its ID/area. The range argument can narrow the list to one
        ''' maintenance range or to entries without any range.
        ''' </summary>
        <[WebFunction]("dox", requestType:=TORTERIO.BLL.WebApiBase.WebFunction.RequestTypes.GET, sessionWrite:=True)>
        Public Shared Function GetButtonsForHID(ds As TORTERIODataSource, hid As String, range As Guid) As DataTable
            Dim query As String
            query = "select ins.* 
"
            ' ATV_IS_CLOSED is 0 when the entry has no order number, or when the order's status
            ' has all three closed flags at 0. Otherwise it is 1.
            query = query & ",case when (astat.ClosedState = 0 and astat.IsClosedTechnically = 0  and astat.IsClosedBusiness = 0) OR ins.ATV_AUFTRAGSNUMMER is NULL then 0 else 1 end as ATV_IS_CLOSED
"
            ' The text joins the order number, the change date in formats 104 and 108, and the
            ' changing user's name, falling back to "unbekannt". If no order is linked, the string
            ' concatenation yields NULL.
            query = query & ",'Der Auftrag ' + atv.Auftragsnummer + ' wurde am ' + convert(nvarchar(100),atv.chdat,104) + ' ' +  convert(nvarchar(100),atv.chdat,108) + ' von ' + isnull(ixu.Name,'unbekannt') + ' auf einen abgeschlossenen Status gesetzt.' as ATV_INFO_TEXT, atv.id as ATV_ID, atv.Bereich as ATV_BEREICH
"

            query += "from ish_dox.MT_INSLIST ins
"
            query += "left join ATV_Auftrag atv on ins.ATV_AUFTRAGSNUMMER = atv.Auftragsnummer
"
            query += "left join ATV_Status astat on atv.StatusNum = astat.StatusNum
"
            query += "left join ixUser ixu on atv.chuid = ixu.id
"
            query += "left join ish_dox.OT_MT_ASSIGN_DEACT deact on ins.PIDX_UID = deact.PIDX_UID and ins.ASSIGN_UID = deact.ASSIGN_UID
"
            ' The anti-join condition "deact.PIDX_UID is null" drops any entry whose
            ' PIDX_UID/ASSIGN_UID pair appears in OT_MT_ASSIGN_DEACT.
            query += "where ins.PIDX_HID = @hid and deact.PIDX_UID is null and ins.PIDX_STATE = 10
"

            ' There are three cases. The sentinel selects entries with no range IDs, any other
            ' non-empty GUID selects entries whose MA_RANGES_IDS text contains that GUID string,
            ' and Guid.Empty adds no range filter.
            If range = WI_MA_RANGE_NONE Then
                query += "and ISNULL(ins.MA_RANGES_IDS,'') = ''
"
            ElseIf range <> Guid.Empty Then
                query += "and charindex(@range, ins.MA_RANGES_IDS ) > 0
"
            End If

            ' Entries with an INS_ID sort first, then alphabetically by name, description and
            ' comment. @range is always bound, even when the query doesn't use it.
            query += "order by CASE WHEN ins.INS_ID IS NOT NULL THEN 0 ELSE 1 END, ins.NAME,ins.DESCRIPTION,ins.COMMENT"
            Return ds.RunQuery(query, ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@range", range.ToString()))
        End Function

        ''' <summary>
        ''' Returns the detail view for one element as a dictionary with "data", "display", "docs"
        ''' and "verts". Access first goes through IsAllowedHID for the HID parameter. Field values
        ''' come from PIDX and the element's type table, optionally passed through configured value
        ''' converters. They are followed by documents, contract documents, and links to the
        ''' assigned room and to the plan placement.
        ''' </summary>
        <[WebFunction]("dox", requestType:=TORTERIO.BLL.WebApiBase.WebFunction.RequestTypes.GET, securityFuncName:="IsAllowedHID")>
        Public Shared Function GetDetailsForHID(ds As TORTERIODataSource, <TORTERIO.BLL.WebApiBase.SecurableHID()> hid As String) As Dictionary(Of String, Object)
            ' Anything from the first "@" on is stripped before lookup. For example, "A-100@x"
            ' becomes "A-100".
            If hid <> String.Empty AndAlso hid.Contains("@") Then
                hid = hid.Substring(0, hid.IndexOf("@"))
            End If

            ' The type table name is looked up through the element's TYPE_UID. An empty result
            ' means only PIDX columns are queried and no type-specific fields are loaded.
            Dim strTabel As String = ds.GetValue("select isnull(TABLENAME,'') from ish_dox.TYPES where TYPE_UID in (select type_uid from ish_dox.pidx where hid=@hid)", ds.GetNewParameter("@hid", hid))

            Dim queryTypeTableFields As String
            queryTypeTableFields = "select * from ish_dox.type_table_fields where TABLE_NAME = @tablename order by DISPLAY_NAME"

            Dim dtTypeTableFields As DataTable = ds.RunQuery(queryTypeTableFields, ds.GetNewParameter("@tablename", strTabel))

            Dim displayColumns = New Dictionary(Of String, String)
            Dim displayControlConverter = New Dictionary(Of String, String)
            Dim displayColumnsDynamix = New Dictionary(Of String, TORTERIO.BLL.DataConverterBase)
            Dim data = New Dictionary(Of String, Object)
            Dim docs = New Dictionary(Of Integer, Object)
            Dim verts = New Dictionary(Of Integer, Object)

            ' With a type table, its columns are joined in as ot.* on the shared UID. A closing
            ' bracket in the name is doubled so the name stays inside the bracketed identifier.
            Dim strQuery = "select p.*"
            strQuery = strQuery & If(Not strTabel = String.Empty, ",ot.*", "")
            strQuery = strQuery & " from ish_dox.PIDX p
"
            strQuery = strQuery & If(Not strTabel = String.Empty, "inner join ish_dox.[" & strTabel.Replace("]", "]]") & "] ot on p.uid = ot.UID", "")
            strQuery = strQuery & "
"
            strQuery = strQuery & "where p.hid = @hid"

            Dim dt = ds.RunQuery(strQuery, ds.GetNewParameter("@hid", hid))

            ' Fixed list of technical column names and their German display labels. Only columns
            ' present in the result row end up in "data", and entries without data are removed
            ' from "display" further down.
            displayColumns.Add("NAME", "Name")
            displayColumns.Add("SERIALNR2", "Anlagennummer")
            displayColumns.Add("COMMENT", "Kommentar")
            displayColumns.Add("SERIALNR", "Seriennummer")
            displayColumns.Add("Barcode", "Inventarnummer")
            displayColumns.Add("Typenbezeichnung", "Typenbezeichnung")
            displayColumns.Add("Kostenstelle", "Kostenstelle")
            displayColumns.Add("AMOUNT", "Stückzahl")
            displayColumns.Add("PRUEFNUMMER", "Prüf- und Wartungsnummer")
            displayColumns.Add("Errichtungsgrundlage", "Errichtungsgrundlage")
            displayColumns.Add("ANGEW_NORMEN", "besondere Prüfgrundlagen")
            displayColumns.Add("Eigentuemer", "Eigentümer")
            displayColumns.Add("Betreiber", "Betreiber")
            displayColumns.Add("Hersteller", "Hersteller")
            displayColumns.Add("Lieferant", "Errichter/Lieferant")
            displayColumns.Add("GeraeteVerantwortlicher_PNR", "Verantwortungsträger")
            displayColumns.Add("Ansprechpartner_PNR", "Aufgabenträger")
            displayColumns.Add("Funktionstraeger_PNR", "Funktionsträger")
            displayColumns.Add("Durchfuehrender_PNR", "Durchführender")
            displayColumns.Add("Alarmierung", "Alarmierung")
            displayColumns.Add("Betriebsstatus", "Betriebsstatus")
            displayColumns.Add("Anschaffungsdatum", "Anschaffungsdatum")
            displayColumns.Add("Baujahr", "Baujahr")
            displayColumns.Add("Inbetriebname", "Inbetriebname zeitpkt.")
            displayColumns.Add("TechLebensende", "Techn. Lebensende")
            displayColumns.Add("GEW_BEGINN", "Gewährleistung Beginn")
            displayColumns.Add("GEW_ENDE", "Gewährleistung Ende")

            ' Converters are registered per field name. Each converter type name is instantiated
            ' only once, by reflection, and only instances deriving from DataConverterBase that
            ' implement IValueConverter are kept and given the data source.
            If dtTypeTableFields?.Rows?.Count > 0 Then

                For Each dynRow In dtTypeTableFields.Rows
                    Dim fieldTechNAme As String = dynRow("NAME").ToString()
                    Dim fieldDisplayName As String = dynRow("DISPLAY_NAME").ToString()
                    Dim typeConverter As String = dynRow("LISTVALUE_CONVERTER_TYPE").ToString()

                    If (Not String.IsNullOrWhiteSpace(typeConverter) AndAlso Not displayControlConverter.ContainsKey(fieldTechNAme)) Then
                        displayControlConverter.Add(fieldTechNAme, typeConverter)
                        If (Not displayColumnsDynamix.ContainsKey(typeConverter)) Then
                            Dim objInstance = Activator.CreateInstance(Type.GetType(typeConverter))
                            If TypeOf objInstance Is TORTERIO.BLL.DataConverterBase AndAlso TypeOf objInstance Is System.Windows.Data.IValueConverter Then
                                Dim control = CType(objInstance, TORTERIO.BLL.DataConverterBase)
                                control.Ds = ds
                                displayColumnsDynamix.Add(typeConverter, control)
                            End If
                        End If
                    End If
                Next
            End If

            ' Only the first row is used, and only for the fixed keys present as columns.
            ' Converted values replace raw ones, and DateTime values become short date strings in
            ' the server culture.
            If dt?.Rows?.Count > 0 Then
                Dim drVals = dt.Rows(0)

                For Each key As String In displayColumns.Keys
                    If dt.Columns.Contains(key) Then
                        Dim val = drVals(key)
                        If displayControlConverter.ContainsKey(key) Then
                            Dim converterKey = displayControlConverter(key)
                            val = CType(displayColumnsDynamix(converterKey), System.Windows.Data.IValueConverter).Convert(val, Nothing, Nothing, Nothing)
                        End If
                        If TypeOf val Is DateTime Then
                            val = CDate(val).ToShortDateString()
                        End If
                        data.Add(key, val)
                    End If

                Next
            End If


            ' With the web config flag DOX_GetDetailsForHID_Dynamic on (default off), all fields
            ' of the type table join the display list. Every non-null column of the row is added
            ' to "data" under its column name, after the same conversion rules. Keys already
            ' filled by the fixed pass are not overwritten.
            If TORTERIO.BLL.FMWebLayer.GetWebConfigBoolean(ds, "DOX_GetDetailsForHID_Dynamic", False) Then
                If dtTypeTableFields?.Rows?.Count > 0 Then
                    For Each dynRow In dtTypeTableFields.Rows
                        Dim fieldTechNAme As String = dynRow("NAME").ToString()
                        Dim fieldDisplayName As String = dynRow("DISPLAY_NAME").ToString()
                        Dim typeConverter As String = dynRow("LISTVALUE_CONVERTER_TYPE").ToString()

                        ' A field already in the fixed list keeps its fixed label rather than the
                        ' DISPLAY_NAME from the type table.
                        If Not displayColumns.ContainsKey(fieldTechNAme) Then
                            displayColumns.Add(fieldTechNAme, fieldDisplayName)
                        End If

                        If (Not String.IsNullOrWhiteSpace(typeConverter) AndAlso Not displayControlConverter.ContainsKey(fieldTechNAme)) Then
                            displayControlConverter.Add(fieldTechNAme, typeConverter)
                            If (Not displayColumnsDynamix.ContainsKey(typeConverter)) Then
                                Dim objInstance = Activator.CreateInstance(Type.GetType(typeConverter))
                                If TypeOf objInstance Is TORTERIO.BLL.DataConverterBase AndAlso TypeOf objInstance Is System.Windows.Data.IValueConverter Then
                                    Dim control = CType(objInstance, TORTERIO.BLL.DataConverterBase)
                                    control.Ds = ds
                                    displayColumnsDynamix.Add(typeConverter, control)
                                End If
                            End If
                        End If
                    Next
                End If


                If dt?.Rows?.Count > 0 Then
                    Dim drVals = dt.Rows(0)

                    For Each col As DataColumn In dt.Columns
                        Dim val = drVals.Item(col)
                        If Not IsDBNull(val) Then

                            If displayControlConverter.ContainsKey(col.ColumnName) Then
                                Dim converterKey = displayControlConverter(col.ColumnName)
                                val = CType(displayColumnsDynamix(converterKey), System.Windows.Data.IValueConverter).Convert(val, Nothing, Nothing, Nothing)
                            End If
                            If TypeOf val Is DateTime Then
                                val = CDate(val).ToShortDateString()
                            End If
                            If Not data.ContainsKey(col.ColumnName) Then
                                data.Add(col.ColumnName, val)
                            End If

                        End If
                    Next
                End If

            End If

            ' The keys are copied to an array first, so entries can be removed from displayColumns
            ' while iterating. Afterwards "display" lists only columns that have a value in
            ' "data".
            Dim dynamicsColumns As String() = displayColumns.Keys.ToArray
            For i As Integer = 0 To dynamicsColumns.Length - 1
                If Not data.ContainsKey(dynamicsColumns(i)) Then displayColumns.Remove(dynamicsColumns(i))
            Next

            ' Documents assigned to this HID are added to "docs", keyed by their ID. Each document
            ' becomes a column-name-to-value dictionary, and rows with a null ID are skipped.
            Dim dtDocuments = FMDocuments.SelectDocuments(ds, Documents.DocumentHelper.DocumentKeyType.Hid_Key, hid, -1, -1, Nothing, String.Empty, False, False, String.Empty, Nothing, Nothing, DocumentAssignType.Hid, hid, False)

            Dim dtVertraege = FMProzessDokumente.GetVertraege(ds, "Bitte wählen", False, False, False, False, False, False, hid, False, DateTime.Now, DateTime.Now, False, 0, 0, False, False, False, Nothing, Nothing)

            If dtDocuments?.Rows?.Count > 0 Then
                For Each row In dtDocuments.Rows
                    If Not IsDBNull(row("ID")) Then
                        Dim p As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                        For Each col As DataColumn In dtDocuments.Columns
                            p.Add(col.ColumnName, row(col))
                        Next
                        docs.Add(row("ID"), p)
                    End If
                Next
            End If

            ' For each contract row with an AutoID, its process documents are loaded by rkvid and
            ' reportid. They are added to "verts" keyed by DocId, so documents shared by several
            ' contracts must not repeat a DocId.
            If dtVertraege?.Rows?.Count > 0 Then
                For Each row In dtVertraege.Rows
                    If Not IsDBNull(row("AutoID")) Then
                        Dim docs_log = FMProzessDokumente.GetDokumente(ds, 1360, row("rkvid"), 11, row("reportid"))

                        For Each docRow In docs_log.Rows
                            Dim p As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                            For Each col As DataColumn In docs_log.Columns
                                p.Add(col.ColumnName, docRow(col))
                            Next
                            verts.Add(docRow("DocId"), p)
                        Next
                    End If

                Next
            End If
            ' Finds the HID's HID2ROOM assignment. The first 14 characters of the room ID are
            ' matched against the project's RKV_KEY, and assignments without a matching project
            ' are excluded. Only the first row is used.
            Dim strQueryVerortungRaumzuweisung As String = "select fms.id as PROJECT_ID, asg.ID2 as RKV_ID
															from ish_dox.PIDX_ASSIGNS asg
															left join fmsProject fms on left(asg.ID2,14)=fms.RKV_KEY
															left join ish_dox.PIDX_ASSIGN_TYPES asgt on asgt.ID = asg.XID
															where asgt.NAME = 'HID2ROOM' and not fms.Id is null and asg.ID1=@hid"
            Dim dtVerortungRaumzuweisung As DataTable = ds.RunQuery(strQueryVerortungRaumzuweisung, ds.GetNewParameter("@hid", hid))
            If dtVerortungRaumzuweisung?.Rows?.Count > 0 Then
                Dim drVerortungRaumzuweisung As DataRow = dtVerortungRaumzuweisung.Rows(0)
                If drVerortungRaumzuweisung("RKV_ID").ToString() <> String.Empty Then
                    Dim RaumID = drVerortungRaumzuweisung("RKV_ID").ToString()
                    ' The room label is built as NUTZUNG followed by TUERSNR in parentheses. The
                    ' link opens the plan view of the found project with the room selected.
                    Dim RaumName = ds.GetValue("select NUTZUNG + ' (' + TUERSNR + ')' from QRR_RAUM qrr where rkv_id=@rkvid", ds.GetNewParameter("@rkvid", RaumID))
                    displayColumns.Add("HID2ROOM", "Standortzuweisung")
                    data.Add("HID2ROOM", RaumName)

                    displayColumns.Add("HID2ROOM_LINK", "Standortzuweisung Link")
                    data.Add("HID2ROOM_LINK", TORTERIO.BLL.FMWebLayer.GetRKVViewWebURL(ds).TrimEnd("/"c) & "/PlanView?project=" & drVerortungRaumzuweisung("PROJECT_ID").ToString() & "&selectId=" & RaumID)
                End If
            End If

            ' Finds web plans whose DWF_NAME equals the position's path and file name joined by a
            ' backslash. Of several matches, the lowest PROJECT_ID is used for the link.
            Dim strQueryVerortungPplan As String = "
														select web.PROJECT_ID, p.HID
														from ish_dox.PIDX p
														inner join ISH_DOX.PIDX_POSITION pos on p.UID = pos.PIDX_UID
														inner join Q_fmsProjectWebPlan web on pos.DWF_PATH + '\' + pos.DWF_NAME = web.DWF_NAME
														where p.hid = @hid
														order by web.PROJECT_ID"
            Dim dtVerortungPplan As DataTable = ds.RunQuery(strQueryVerortungPplan, ds.GetNewParameter("@hid", hid))
            If dtVerortungPplan?.Rows?.Count > 0 Then
                Dim drVerortungPplan As DataRow = dtVerortungPplan.Rows(0)

                displayColumns.Add("VERORTUNG_LINK", "Verortung Link")
                data.Add("VERORTUNG_LINK", TORTERIO.BLL.FMWebLayer.GetRKVViewWebURL(ds).TrimEnd("/"c) & "/PlanView?project=" & drVerortungPplan("PROJECT_ID").ToString() & "&selectId=" & drVerortungPplan("HID").ToString())
            End If

            Return New Dictionary(Of String, Object) From {{"data", data}, {"display", displayColumns}, {"docs", docs}, {"verts", verts}}
        End Function

        ''' <summary>
        ''' Closes the maintenance order linked to a maintenance list entry. An optional comment is
        ''' appended to TechBemerkung first. The order then moves to the area's closed status, using
        ''' the "with defect" variant when hasMangel is set. It returns True only when the status
        ''' update ran.
        ''' </summary>
        <[WebFunction]("dox", requestType:=TORTERIO.BLL.WebApiBase.WebFunction.RequestTypes.POST)>
        Public Shared Function SetAtvAbgeschlossen(ds As TORTERIODataSource, insId As Integer, kommentar As String, hasMangel As Boolean, user As RKVViewWebUser) As Boolean
            Dim blSaved As Boolean = False

            ' The link lives in ATV_Auftrag_Zuw under KEY 'MTID'. A null AuftragID becomes -1,
            ' which the check below treats like a missing link.
            Dim strQueryIDAtv As String = "SELECT isnull(AuftragID,-1) FROM ATV_Auftrag_Zuw
"
            strQueryIDAtv &= "where [KEY] = 'MTID' and [VALUE] = @insid"
            Dim atvID? As Integer = ds.GetValue(strQueryIDAtv, ds.GetNewParameter("@insid", insId))

            If atvID.HasValue AndAlso atvID.Value > 0 Then
                Dim dv_atv = FMAuftragsverwaltung.GetAuftragFromID(ds, atvID.Value)

                If Not dv_atv Is Nothing Then
                    ' A non-empty existing remark gets the comment on a new line, while an empty
                    ' remark is replaced. The order is saved only when a comment was given.
                    If kommentar <> String.Empty Then
                        If dv_atv("TechBemerkung").ToString() <> String.Empty Then
                            dv_atv("TechBemerkung") &= vbNewLine & kommentar
                        Else
                            dv_atv("TechBemerkung") = kommentar
                        End If

                        FMAuftragsverwaltung.SaveAuftrag(ds, dv_atv.Row, user.ID)
                    End If

                    ' The column name decides which of the area's configured closed states is
                    ' looked up. A result of -1 means the area has none, and this is logged
                    ' instead of updating the status.
                    Dim closedStateName As String = If(hasMangel, "StatusMitMangel", "StatusNum")
                    Dim numClosedState As Integer = FMAuftragsverwaltung.GetBereichClosedState(ds, dv_atv("Bereich"), closedStateName)
                    If numClosedState <> -1 Then
                        FMAuftragsverwaltung.UpdateAuftragStatus(ds, atvID.Value, numClosedState, user.ID)
                        blSaved = True
                    Else
                        TORTERIO.LogHandler.LogError(GetType(DOX), $"Es konnte kein ClosedState im Bereich {dv_atv("Bereich").ToString()} gefunden werden! (SetAtvAbgeschlossen)")
                    End If
                End If
            End If

            Return blSaved
        End Function
        ''' <summary>
        ''' Returns all maintenance ranges with two extra rows in front. Row 0, Guid.Empty "Alle
        ''' anzeigen", disables range filtering in GetButtonsForHID. Row 1, the sentinel "Ohne
        ''' Bereichszuweisung", selects entries without ranges.
        ''' </summary>
        <[WebFunction]("dox", requestType:=TORTERIO.BLL.WebApiBase.WebFunction.RequestTypes.GET)>
        Public Shared Function GetWartungsRanges(ds As TORTERIODataSource) As DataTable
            Dim dt As DataTable = DBLayerWI.SelectAllRanges(ds)

            Dim drAll As DataRow = dt.NewRow()
            drAll("ID") = Guid.Empty
            drAll("NAME") = "Alle anzeigen"
            dt.Rows.InsertAt(drAll, 0)

            Dim drNone As DataRow = dt.NewRow()
            drNone("ID") = WI_MA_RANGE_NONE
            drNone("NAME") = "Ohne Bereichszuweisung"
            dt.Rows.InsertAt(drNone, 1)

            Return dt
        End Function

        ''' <summary>
        ''' Returns True when no order is linked to the assignment under KEY 'MTASSIGNUID', and
        ''' False as soon as one such link row exists.
        ''' </summary>
        <[WebFunction]("dox", requestType:=TORTERIO.BLL.WebApiBase.WebFunction.RequestTypes.GET)>
        Public Shared Function GetDoAbschliessenWartung(ds As TORTERIODataSource, assignUID As Guid) As Boolean
            Dim query = "select AuftragID from ATV_Auftrag_Zuw where [KEY] = 'MTASSIGNUID' and [VALUE] = @ass"
            Dim dtResult As DataTable = ds.RunQuery(query, ds.GetNewParameter("@ass", assignUID))

            If dtResult?.Rows?.Count > 0 Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Returns the child orders (by ParentID) of every order linked to the assignment via
        ''' 'MTASSIGNUID'. The left joins give one row per effort entry with its unit and effort
        ''' type, or a single row with null effort columns.
        ''' </summary>
        <[WebFunction]("dox", requestType:=TORTERIO.BLL.WebApiBase.WebFunction.RequestTypes.GET)>
        Public Shared Function GetWartungsAuftragsPositionen(ds As TORTERIODataSource, assignUID As Guid) As DataTable
            Dim query As String
            query = "select Auftragsnummer,Kurztitel,Langtitel,Bemerkung,auf.EinheitID,ein.Einheit,auftyp.Typbezeichnung
			from ATV_Auftrag pos
			left join ATV_Aufwand auf on pos.ID = auf.AuftragID
			left join ATV_Einheit ein on auf.EinheitID = ein.ID
			left join ATV_Aufwand_Typ as auftyp on auf.Typ = auftyp.Autoid
			where ParentID in
			(
						 select AuftragID from ATV_Auftrag_Zuw
						 where [KEY] = 'MTASSIGNUID' and [VALUE] = @ass
			)"
            Return ds.RunQuery(query, ds.GetNewParameter("@ass", assignUID))
        End Function

        ''' <summary>
        ''' Loads all positions joined with their PIDX rows, then drops rows whose HID no
        ''' application space assigns. Rows are marked with Delete inside the loop and removed by
        ''' AcceptChanges afterwards. A null query result is returned unchanged.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetAnlagen(ds As TORTERIODataSource, security As SecurityProviderBase, doxInf As InfrastructureContainer, viewInfoJSON As String) As Object

            Dim query As String
            query = "Select pos.*, pidx.* from ISH_DOX.PIDX_POSITION as pos
				inner join ISH_DOX.PIDX as pidx on pos.PIDX_UID = pidx.UID"

            Dim dt = ds.RunQuery(query)

            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    Dim isAssigned As Boolean = False
                    For Each appSpace As ApplicationSpace In doxInf.AppSpaces.Values
                        If appSpace.SecurityProvider.IsHidAssigned(row("HID").ToString()) Then
                            isAssigned = True
                            Exit For
                        End If
                    Next
                    If Not isAssigned Then
                        row.Delete()
                    End If
                Next

                dt.AcceptChanges()
            End If

            Return dt
        End Function
        ''' <summary>
        ''' Lists inventory items by their room assignment (the PIDX_ASSIGNS type fixed in the
        ''' query) with a scan status for the given scan. The list is optionally limited to one
        ''' location, and rows in properties the user may not read are removed.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetInventarListe(ds As TORTERIODataSource, security As SecurityProviderBase, standort As String, scanUID? As Guid) As DataTable
            Dim query As String
            ' ScanStatus is 0 when the item has no scan for @scanUID. It is 2 when scanned and
            ' assigned to @standort, and 1 when scanned and assigned elsewhere.
            query = "SELECT case when scan.ScanUID IS NULL then 0 else (case when ass.ID2 = @standort then 2 else 1 end) end as ScanStatus, inv.*, ass.ID2 as AssignedRoom
"
            query = query & "FROM [ISH_DOX].[OT_INVENTAR] as inv
"
            query = query & "inner join [ISH_DOX].[PIDX_ASSIGNS] as ass on inv.HID = ass.ID1 and ass.XID = 'BA1843A6-66B5-42FA-B232-005B224181C7'
"
            query = query & "left join [ISH_DOX].[PIDX_SCANS] as scan on inv.HID = scan.HID and scan.ScanUID=@scanUID
"
            query = query & "where 1=1
"
            ' A location matches either the assigned room or the room where the item was scanned.
            ' Without a location, "where 1=1" leaves every assignment in the list.
            If Not String.IsNullOrWhiteSpace(standort) Then
                query = query & "and (ass.ID2 = @standort or scan.RKVID = @standort)
"
            End If

            Dim dt = ds.RunQuery(query, ds.GetNewParameter("@standort", standort), ds.GetNewParameter("@scanUID", If(scanUID, Guid.Empty)))

            ' The first six characters of the assigned room are checked with the
            ' "Liegenschaftsmanagement" policy. Rows whose room is shorter than six characters are
            ' always kept.
            For Each row As DataRow In dt.Rows
                If row("AssignedRoom").ToString().Length >= 6 AndAlso Not security.GetInheritedSecPolicyProjectDependend("Liegenschaftsmanagement", row("AssignedRoom").ToString().Substring(0, 6)).AllowRead Then
                    row.Delete()
                End If
            Next

            dt.AcceptChanges()

            Return dt
        End Function
        ''' <summary>
        ''' Returns inventory headers the user may see, or Nothing without view rights in the
        ''' inventory space. Users lacking INV_ShowAllInventory see only headers they created or
        ''' last changed. Headers belonging to application spaces the user doesn't have are removed.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetAvailableInventuren(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer) As Object


            Dim appSpaceInventar As ApplicationSpace = Nothing
            If doxInfra.AppSpaces.ContainsKey(AppspaceIDInventar) Then appSpaceInventar = doxInfra.AppSpaces(AppspaceIDInventar)

            ' CanSeeAnyInventur returns False for a missing space, so appSpaceInventar is not
            ' Nothing inside this block.
            If CanSeeAnyInventur(appSpaceInventar) Then
                Dim query As String = "select * from ish_dox.PIDX_INVENTORY_HEADER
"
                Dim lParams As New List(Of DbParameter)
                If Not appSpaceInventar.CanCommandExecute(Commands.INV_ShowAllInventory, Nothing) Then
                    query += "where CRUID = @uid or CHUID = @uid"
                    lParams.Add(ds.GetNewParameter("@uid", security.CurrentUser.ID))
                End If
                Dim dt As DataTable = ds.RunQuery(query, lParams.ToArray())

                ' Rows are collected first and removed after the loop, because removing from Rows
                ' while enumerating it would break the For Each.
                Dim toRemove As New List(Of DataRow)
                If dt?.Rows.Count > 0 Then
                    For Each row In dt.Rows
                        If Not doxInfra.AppSpaces.ContainsKey(row("APPSPACE_UID")) Then
                            toRemove.Add(row)
                        End If
                    Next
                End If

                For Each row In toRemove
                    dt.Rows.Remove(row)
                Next

                dt.AcceptChanges()

                Return dt
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' True when the space allows INV_ShowInventory or INV_ShowAllInventory. A missing space
        ''' gives False. Every inventory endpoint calls this before its specific command check.
        ''' </summary>
        Private Shared Function CanSeeAnyInventur(appspace As ApplicationSpace) As Boolean
            Dim blSuccess As Boolean = False

            If appspace IsNot Nothing Then
                blSuccess = appspace.CanCommandExecute(Commands.INV_ShowInventory, Nothing) OrElse appspace.CanCommandExecute(Commands.INV_ShowAllInventory, Nothing)
            End If

            Return blSuccess
        End Function
        ''' <summary>
        ''' True only when the space allows INV_EditInventory, and False for a missing space.
        ''' </summary>
        Private Shared Function CanEditInventuren(appspace As ApplicationSpace) As Boolean
            Dim blSuccess As Boolean = False

            If appspace IsNot Nothing Then
                blSuccess = appspace.CanCommandExecute(Commands.INV_EditInventory, Nothing)
            End If

            Return blSuccess
        End Function
        ''' <summary>
        ''' True only when the space allows INV_CreateShortInventory, and False for a missing space.
        ''' </summary>
        Private Shared Function CanCreateKurzinventuren(appspace As ApplicationSpace) As Boolean
            Dim blSuccess As Boolean = False

            If appspace IsNot Nothing Then
                blSuccess = appspace.CanCommandExecute(Commands.INV_CreateShortInventory, Nothing)
            End If

            Return blSuccess
        End Function

        ''' <summary>
        ''' Returns the inventory UI flags logView, editInvs and createKurz. Each requires the
        ''' inventory space and view rights plus its own command. logView also requires the database
        ''' object [ISH_DOX].[Q_INVENTORY_LOG] to exist.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetInventurViews(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer) As Object


            Dim appSpaceInventar As ApplicationSpace = Nothing
            Dim inventurViews = New Dictionary(Of String, Boolean)
            If doxInfra.AppSpaces.ContainsKey(AppspaceIDInventar) Then appSpaceInventar = doxInfra.AppSpaces(AppspaceIDInventar)
            inventurViews.Add("logView", appSpaceInventar IsNot Nothing AndAlso CanSeeAnyInventur(appSpaceInventar) AndAlso appSpaceInventar.CanCommandExecute(Commands.INV_ShowAPILogs, Nothing) AndAlso FMCommon.ExistsDbObject(ds, "[ISH_DOX].[Q_INVENTORY_LOG]"))
            inventurViews.Add("editInvs", appSpaceInventar IsNot Nothing AndAlso CanSeeAnyInventur(appSpaceInventar) AndAlso CanEditInventuren(appSpaceInventar))
            inventurViews.Add("createKurz", appSpaceInventar IsNot Nothing AndAlso CanSeeAnyInventur(appSpaceInventar) AndAlso CanCreateKurzinventuren(appSpaceInventar))
            Return inventurViews

        End Function
        ''' <summary>
        ''' Returns the inventory log, newest first, under "logs", together with the isAdmin flag.
        ''' Users without INV_ShowAllInventory get only their own log rows. Without view and log
        ''' rights, the result is an empty dictionary.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetInventurLog(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer) As Object
            Dim itbReturn = New Dictionary(Of String, Object)
            Dim appSpaceInventar As ApplicationSpace = Nothing
            If doxInfra.AppSpaces.ContainsKey(AppspaceIDInventar) Then appSpaceInventar = doxInfra.AppSpaces(AppspaceIDInventar)

            If appSpaceInventar IsNot Nothing AndAlso CanSeeAnyInventur(appSpaceInventar) AndAlso appSpaceInventar.CanCommandExecute(Commands.INV_ShowAPILogs, Nothing) Then
                Dim query As String = "SELECT * FROM [ISH_DOX].[Q_INVENTORY_LOG]
"
                Dim lParams As New List(Of DbParameter)
                Dim isAdmin As Boolean = appSpaceInventar.CanCommandExecute(Commands.INV_ShowAllInventory, Nothing)
                If Not isAdmin Then
                    query += "where UserID = @uid
"
                    lParams.Add(ds.GetNewParameter("@uid", security.CurrentUser.ID))
                End If
                query += "order by Begin_Date desc"
                Dim dt As DataTable = ds.RunQuery(query, lParams.ToArray())

                itbReturn.Add("logs", TORTERIO.BLL.FMWebLayer.PrepareDataTable(dt))
                itbReturn.Add("isAdmin", isAdmin)
            End If
            Return itbReturn
        End Function
        ''' <summary>
        ''' Hands one inventory to a client for offline work. It returns the header, elements and
        ''' element data, and records a checkout row whose ID the client later sends back. Rights
        ''' are checked against the header's own application space, and checkoutId stays -1 when the
        ''' header is missing or rights fail.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetInventurCheckout(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer, invUID As Guid) As Object
            Dim itbReturn = New Dictionary(Of String, Object)
            Dim checkoutId As Integer = -1

            Dim dt As DataTable = ds.RunQuery("select * from ISH_DOX.PIDX_INVENTORY_HEADER where INVENTORY_UID = @invUID", ds.GetNewParameter("@invUID", invUID))
            ' Each step guards the next. Without a header row, or without the header's space among
            ' the user's spaces, the indexing below never runs.
            Dim canseeanyinv = dt?.Rows.Count > 0 AndAlso doxInfra.AppSpaces.ContainsKey(dt.Rows(0)("APPSPACE_UID"))
            Dim canseeinv = canseeanyinv AndAlso CanSeeAnyInventur(doxInfra.AppSpaces(dt.Rows(0)("APPSPACE_UID")))
            If canseeinv AndAlso CanEditInventuren(doxInfra.AppSpaces(dt.Rows(0)("APPSPACE_UID"))) Then
                itbReturn.Add("pidx_inventory_header", TORTERIO.BLL.FMWebLayer.PrepareDataTable(dt))
                ' PIDX_NAME falls back to the newest 'pidx:name' data value of the element, chosen
                ' by ROW_NUMBER over VALUE_DATE descending with rownum 1. This gives unplanned
                ' elements without a PIDX a name.
                Dim dtPidxInvElements As DataTable = ds.RunQuery("select elem.*, isnull(pidx.[NAME],elDataPidxName.[VALUE]) PIDX_NAME, pidx.SERIALNR Seriennummer, inv.Barcode, inv.Inventarnummer, 
inv.Bezeichnung2, inv.Kostenstelle, inv.Abteilung, pass.ID2 as raumzuweisung 
from ish_dox.PIDX_INVENTORY_ELEMENTS elem
left join ISH_DOX.OT_INVENTAR inv on elem.PIDX_UID = inv.UID
left join ISH_DOX.PIDX pidx on elem.PIDX_UID = pidx.UID
left join ISH_DOX.PIDX_ASSIGNS pass on ID1 = pidx.HID
left join 
(
 select *, ROW_NUMBER() over (partition by INVENTORY_ELEMENT_UID order by VALUE_DATE desc) rownum from ish_Dox.PIDX_INVENTORY_ELEMENTS_DATA
 where [KEY] = 'pidx:name'
) as elDataPidxName on elem.INVENTORY_ELEMENT_UID = elDataPidxName.INVENTORY_ELEMENT_UID and elDataPidxName.rownum = 1
where elem.INVENTORY_UID =   @invUID", ds.GetNewParameter("@invUID", invUID))

                itbReturn.Add("pidx_inventory_elements", TORTERIO.BLL.FMWebLayer.PrepareDataTable(dtPidxInvElements))

                Dim dtPidxInvElementsData As DataTable = ds.RunQuery("select dat.* from ISH_DOX.PIDX_INVENTORY_ELEMENTS_DATA dat
				inner join ish_dox.PIDX_INVENTORY_ELEMENTS elem on elem.INVENTORY_ELEMENT_UID = dat.INVENTORY_ELEMENT_UID
				where elem.INVENTORY_UID = @invUID", ds.GetNewParameter("@invUID", invUID))

                itbReturn.Add("pidx_inventory_elements_data", TORTERIO.BLL.FMWebLayer.PrepareDataTable(dtPidxInvElementsData))

                ' The checkout stores the inventory, the user and the time. @@identity is read in
                ' the same transaction, directly after the insert, to get the new row's AutoID.
                Dim im As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.PIDX_INVENTORY_CHECKOUT")
                im.AddDataParameter("INVENTORY_UID", invUID)
                im.AddDataParameter("UID", security.CurrentUser.ID)
                im.AddDataParameter("DATE_CHECKOUT", DateTime.Now)
                ds.BeginTransaction()
                im.PerformInsert()

                checkoutId = CInt(ds.GetValue("select @@identity"))
                ds.CommitTransaction()
            End If

            Return New Dictionary(Of String, Object) From {{"checkoutId", checkoutId}, {"data", itbReturn}}
        End Function

        ''' <summary>
        ''' Returns the lookup tables an editing client needs: properties, objects, rooms, doors,
        ''' inventory templates and cost centers. The result is an empty dictionary without view and
        ''' edit rights.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetInventarAuswahlDaten(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer) As Object
            Dim itbReturn = New Dictionary(Of String, Object)
            Dim appSpaceInventar As ApplicationSpace = Nothing
            If doxInfra.AppSpaces.ContainsKey(AppspaceIDInventar) Then appSpaceInventar = doxInfra.AppSpaces(AppspaceIDInventar)
            If CanSeeAnyInventur(appSpaceInventar) AndAlso CanEditInventuren(appSpaceInventar) Then
                itbReturn.Add("t_liegenschaft", TORTERIO.BLL.FMWebLayer.PrepareDataTable(ds.RunQuery("select * from T_LIEGENSCHAFT")))
                itbReturn.Add("t_objekt", TORTERIO.BLL.FMWebLayer.PrepareDataTable(ds.RunQuery("select * from T_OBJEKT")))
                itbReturn.Add("qrr_raum", TORTERIO.BLL.FMWebLayer.PrepareDataTable(ds.RunQuery("select * from QRR_RAUM")))
                itbReturn.Add("qrr_tuer", TORTERIO.BLL.FMWebLayer.PrepareDataTable(ds.RunQuery("select ID, RKV_ID, TUER_ID, ZU_RAUM_INNEN,ZU_RAUM_AUSSEN from RKV.QRR_TUER")))
                ' Templates are active PIDX rows (state 10) whose HID begins with "@INV-".
                itbReturn.Add("pidx_inv_templates", TORTERIO.BLL.FMWebLayer.PrepareDataTable(ds.RunQuery("select UID,NAME,HID from ISH_DOX.PIDX where hid like '@INV-%' and state=10 order by NAME")))
                ' Only cost centers valid beyond the current time are listed. The union adds an
                ' empty ID/name pair, which sorts first by ID.
                itbReturn.Add("t_kosten", TORTERIO.BLL.FMWebLayer.PrepareDataTable(ds.RunQuery("Select ID, ID + ' - ' + NAME as NAME from T_KOSTEN where GÜLTIGBIS > GETDATE() union select '','' order by id")))
            End If

            Return itbReturn
        End Function
        ''' <summary>
        ''' Returns the current user's saved inventory defaults. Missing values come back as
        ''' Nothing, and overwrite defaults to True.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetInventarDefaults(ds As TORTERIODataSource, security As SecurityProviderBase) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"kostenstelle", TORTERIO.BLL.FMWebLayer.GetUserConfigProperty(ds, security.CurrentUser.ID, "Inventur_DefaultKostenstelle", Nothing)},
                {"raumzuweisung", TORTERIO.BLL.FMWebLayer.GetUserConfigProperty(ds, security.CurrentUser.ID, "Inventur_DefaultRaumzuweisung", Nothing)},
                {"standort", TORTERIO.BLL.FMWebLayer.GetUserConfigProperty(ds, security.CurrentUser.ID, "Inventur_DefaultStandort", Nothing)},
                {"overwrite", TORTERIO.BLL.FMWebLayer.GetUserConfigBoolean(ds, security.CurrentUser.ID, "Inventur_DefaultOverwrite", True)}
                }
        End Function
        ''' <summary>
        ''' Stores the four inventory defaults per user. overwrite is written as its string form,
        ''' for example "True", which GetInventarDefaults reads back through GetUserConfigBoolean.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function SetInventarDefaults(ds As TORTERIODataSource, security As SecurityProviderBase, kostenstelle As String, raumzuweisung As String, standort As String, overwrite As Boolean) As Object
            TORTERIO.BLL.FMWebLayer.SetUserConfigProperty(ds, security.CurrentUser.ID, "Inventur_DefaultKostenstelle", kostenstelle)
            TORTERIO.BLL.FMWebLayer.SetUserConfigProperty(ds, security.CurrentUser.ID, "Inventur_DefaultRaumzuweisung", raumzuweisung)
            TORTERIO.BLL.FMWebLayer.SetUserConfigProperty(ds, security.CurrentUser.ID, "Inventur_DefaultStandort", standort)
            ' Always returns True, since none of the calls report a result.
            TORTERIO.BLL.FMWebLayer.SetUserConfigProperty(ds, security.CurrentUser.ID, "Inventur_DefaultOverwrite", CStr(overwrite))
            Return True
        End Function


        ''' <summary>
        ''' Ends a checkout by setting DATE_CHECKIN, without uploading data. IDs of 0 or less are
        ''' ignored and return False.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function CancelInventarCheckout(ds As TORTERIODataSource, checkoutId As Integer) As Object
            If checkoutId > 0 Then
                Dim im As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.PIDX_INVENTORY_CHECKOUT")
                im.AddDataParameter("DATE_CHECKIN", DateTime.Now)
                im.AddWhereParameter("AutoID", checkoutId)
                im.PerformUpdate()
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' True only when the checkout exists and its inventory header is still in STATE 10.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetInventarCheckInPossible(ds As TORTERIODataSource, checkoutId As Integer) As Object
            Dim query = "select chk.* from ISH_DOX.PIDX_INVENTORY_CHECKOUT chk
				inner join ish_dox.PIDX_INVENTORY_HEADER head on head.INVENTORY_UID = chk.INVENTORY_UID and head.[STATE] = 10
				where chk.AutoID = @chkId"
            Dim dt As DataTable = ds.RunQuery(query, ds.GetNewParameter("@chkId", checkoutId))
            If dt?.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Resolves a checkout to its INVENTORY_UID. A DBNull value becomes Nothing.
        ''' </summary>
        Public Shared Function GetInventoryUidFromCheckout(ds As TORTERIODataSource, checkoutId As Integer) As Guid?
            Dim query As String = "select INVENTORY_UID from ISH_DOX.PIDX_INVENTORY_CHECKOUT chk	where chk.AutoID = @chkId"
            Dim obj As Object = ds.GetValue(query, ds.GetNewParameter("@chkId", checkoutId))
            If Not IsDBNull(obj) Then Return CType(obj, Guid?)
            Return Nothing
        End Function

        ''' <summary>
        ''' Applies a client's recorded changes to the inventory of a checkout, then checks the
        ''' checkout in. Only entries with isChange set are processed. Each one is stored as a data
        ''' row, and may update or create the inventory element row. Failures are logged per change,
        ''' so later changes still run, and the call still returns "Erfolg!".
        ''' </summary>
        <[WebFunction]("dox", requestType:=TORTERIO.BLL.WebApiBase.WebFunction.RequestTypes.POST)>
        Public Shared Function UploadInventarChanges(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer, checkoutId As Integer, changes As List(Of INVElementData)) As String
            Dim appSpaceInventar As ApplicationSpace = Nothing
            If doxInfra.AppSpaces.ContainsKey(AppspaceIDInventar) Then appSpaceInventar = doxInfra.AppSpaces(AppspaceIDInventar)

            ' Rights come from the fixed inventory space, not from the header's space. Without
            ' them an exception is thrown rather than a result returned.
            If CanSeeAnyInventur(appSpaceInventar) AndAlso CanEditInventuren(appSpaceInventar) Then
                If changes IsNot Nothing AndAlso changes.Count <> 0 Then
                    Dim invUID? As Guid = GetInventoryUidFromCheckout(ds, checkoutId)

                    ' Existing elements are indexed by INVENTORY_ELEMENT_UID. ToDictionary
                    ' requires each UID to appear once in the loaded rows.
                    Dim lInvElementen As EnumerableRowCollection(Of DataRow) = DBLayerInventar.LoadInventurElements(ds, invUID.GetValueOrDefault()).AsEnumerable()
                    Dim dicInvElements As Dictionary(Of Guid, DataRow) = lInvElementen.ToDictionary(Of Guid, DataRow)(Function(row As DataRow)
                                                                                                                          Return row("INVENTORY_ELEMENT_UID")
                                                                                                                      End Function, Function(row As DataRow) As DataRow
                                                                                                                                        Return row
                                                                                                                                    End Function)
                    For Each change In changes
                        Try
                            ' Every change first becomes a new PIDX_INVENTORY_ELEMENTS_DATA row
                            ' with the client's ROW_ID, key, value and value date.
                            If change.isChange Then
                                Dim imDiffRow As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.PIDX_INVENTORY_ELEMENTS_DATA")
                                imDiffRow.AddDataParameter("ROW_ID", change.row_id)
                                imDiffRow.AddDataParameter("INVENTORY_ELEMENT_UID", change.inventory_element_uid)
                                imDiffRow.AddDataParameter("KEY", change.key)
                                imDiffRow.AddDataParameter("VALUE", change.value)
                                imDiffRow.AddDataParameter("VALUE_DATE", change.value_date)
                                imDiffRow.PerformInsert()

                                ' For a known element, the change user and time are updated. A
                                ' change with key "pidx_inventory_elements_data:scanned_date" also
                                ' sets SCANNED_DATE from its value date.
                                If dicInvElements.ContainsKey(change.inventory_element_uid) Then
                                    Dim imElement As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.PIDX_INVENTORY_ELEMENTS")
                                    imElement.AddDataParameter("CHUID", security.CurrentUser.ID)
                                    imElement.AddDataParameter("CHDAT", DateTime.Now)
                                    If change.key = "pidx_inventory_elements_data:scanned_date" Then imElement.AddDataParameter("SCANNED_DATE", change.value_date)
                                    imElement.AddWhereParameter("INVENTORY_ELEMENT_UID", change.inventory_element_uid)
                                    imElement.PerformUpdate()
                                Else
                                    ' An unknown element is created only by its
                                    ' "pidx:ref_template_uid" change, as an unplanned element with
                                    ' no PIDX and the template from the change value. Other
                                    ' changes for it that arrive before that one only get their
                                    ' data row.
                                    If change.key = "pidx:ref_template_uid" Then
                                        Dim imElement As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.PIDX_INVENTORY_ELEMENTS")
                                        imElement.AddDataParameter("INVENTORY_ELEMENT_UID", change.inventory_element_uid)
                                        imElement.AddDataParameter("INVENTORY_UID", invUID)
                                        imElement.AddDataParameter("PIDX_UID", DBNull.Value)
                                        imElement.AddDataParameter("IS_PLANNED", False)
                                        imElement.AddDataParameter("CRUID", security.CurrentUser.ID)
                                        imElement.AddDataParameter("CRDAT", DateTime.Now)
                                        imElement.AddDataParameter("SCANNED_DATE", change.value_date)
                                        imElement.AddDataParameter("PIDX_REF_TEMPLATE_UID", change.value)
                                        imElement.PerformInsert()

                                        ' The new UID is registered with a Nothing row, so later
                                        ' changes for the same element take the update branch.
                                        dicInvElements.Add(change.inventory_element_uid, Nothing)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' The exception is logged and the loop continues, so one failing
                            ' change does not stop the others.
                            TORTERIO.LogHandler.LogError(GetType(DOX), "Fehler beim Inventur Upload!", ex)
                        End Try
                    Next
                End If

                ' Check-in happens only for real checkout IDs. UploadKurzInventur passes -1, so it
                ' skips this step.
                If checkoutId > 0 Then
                    Dim im As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.PIDX_INVENTORY_CHECKOUT")
                    im.AddDataParameter("DATE_CHECKIN", DateTime.Now)
                    im.AddWhereParameter("AutoID", checkoutId)
                    im.PerformUpdate()
                End If

                Return "Erfolg!"
            Else
                Throw New Exception("keine Berechtingung")
            End If
        End Function

        ''' <summary>
        ''' Uploads a complete short inventory in one transaction: a header (STATE 10, not planned,
        ''' no end date), its elements, and their data changes through UploadInventarChanges. The
        ''' inventory is then closed through CloseInventur. Any exception rolls back, is logged, and
        ''' returns an error text.
        ''' </summary>
        <[WebFunction]("dox", requestType:=TORTERIO.BLL.WebApiBase.WebFunction.RequestTypes.POST)>
        Public Shared Function UploadKurzInventur(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer, header As INVHeader, elements As List(Of INVElement), data As List(Of INVElementData)) As String
            Dim appSpaceInventar As ApplicationSpace = Nothing
            If doxInfra.AppSpaces.ContainsKey(AppspaceIDInventar) Then appSpaceInventar = doxInfra.AppSpaces(AppspaceIDInventar)

            If CanSeeAnyInventur(appSpaceInventar) AndAlso CanCreateKurzinventuren(appSpaceInventar) Then
                Try
                    ' Header, elements, changes and closing share this transaction, and it is
                    ' committed only after CloseInventur returned True.
                    ds.BeginTransaction()

                    ' The header takes the fixed inventory space, while the UID, comment and begin
                    ' date come from the client.
                    Dim imHeader As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.PIDX_INVENTORY_HEADER")
                    imHeader.AddDataParameter("INVENTORY_UID", header.inventory_uid)
                    imHeader.AddDataParameter("APPSPACE_UID", appSpaceInventar.Id)
                    imHeader.AddDataParameter("STATE", 10)
                    imHeader.AddDataParameter("COMMENT", header.comment)
                    imHeader.AddDataParameter("DATE_BEGINN", header.date_beginn)
                    imHeader.AddDataParameter("DATE_END", DBNull.Value)
                    imHeader.AddDataParameter("CRUID", security.CurrentUser.ID)
                    imHeader.AddDataParameter("CRDAT", DateTime.Now)
                    imHeader.AddDataParameter("CHUID", security.CurrentUser.ID)
                    imHeader.AddDataParameter("CHDAT", DateTime.Now)
                    imHeader.AddDataParameter("IS_PLANNED", False)
                    imHeader.PerformInsert()

                    If elements IsNot Nothing AndAlso elements.Count > 0 Then
                        For Each el In elements
                            Try

                                Dim imEl As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.PIDX_INVENTORY_ELEMENTS")
                                imEl.AddDataParameter("INVENTORY_ELEMENT_UID", el.inventory_element_uid)
                                imEl.AddDataParameter("INVENTORY_UID", el.inventory_uid)
                                imEl.AddDataParameter("PIDX_UID", DBNull.Value)
                                imEl.AddDataParameter("IS_PLANNED", False)
                                imEl.AddDataParameter("CRUID", security.CurrentUser.ID)
                                imEl.AddDataParameter("CRDAT", el.crdat)
                                ' SCANNED_DATE is parsed with FMCommon.FromX14Date from its text
                                ' form. An empty string is stored as DBNull.
                                imEl.AddDataParameter("SCANNED_DATE", If(el.scanned_date <> String.Empty, FMCommon.FromX14Date(el.scanned_date), DBNull.Value))
                                imEl.AddDataParameter("PIDX_REF_TEMPLATE_UID", el.pidx_ref_template_uid)
                                imEl.PerformInsert()
                            Catch ex As Exception
                                Throw
                            End Try
                        Next
                    End If

                    ' Passing -1 as checkout ID means no checkout is checked in afterwards.
                    UploadInventarChanges(ds, security, doxInfra, -1, data)
                    ' A False result is turned into an exception, so the catch block rolls back
                    ' the whole upload.
                    If Not CloseInventur(ds, security, doxInfra, header.inventory_uid) Then Throw New Exception("Fehler beim Abschließen der Inventur!")

                    ds.CommitTransaction()
                    Return "Erfolg!"
                Catch ex As Exception
                    ' The transaction is rolled back before logging, and the client gets the error
                    ' text rather than the exception.
                    ds.RollbackTransaction()
                    TORTERIO.LogHandler.LogError(GetType(DOX), "Fehler beim Inventur Upload!", ex)
                    Return "Fehler beim Inventurupload!"
                End Try
            Else
                Throw New Exception("keine Berechtingung")
            End If
        End Function
        ''' <summary>
        ''' Lists users who still hold a checkout of the inventory, meaning no DATE_CHECKIN, with
        ''' their checkout time. It throws without view and edit rights.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetInventurCheckedOutUsers(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer, invUID As Guid) As Object
            Dim appSpaceInventar As ApplicationSpace = Nothing
            If doxInfra.AppSpaces.ContainsKey(AppspaceIDInventar) Then appSpaceInventar = doxInfra.AppSpaces(AppspaceIDInventar)

            If CanSeeAnyInventur(appSpaceInventar) AndAlso CanEditInventuren(appSpaceInventar) Then
                Dim query As String = "select us.Name, chk.DATE_CHECKOUT from ish_dox.PIDX_INVENTORY_CHECKOUT chk
				inner join ixUser us on us.id = chk.UID
				where chk.INVENTORY_UID=@invUID and chk.DATE_CHECKIN is null"
                Return ds.RunQuery(query, ds.GetNewParameter("@invUID", invUID))

            Else
                Throw New Exception("keine Berechtingung")
            End If
        End Function
        ''' <summary>
        ''' Applies the inventory's collected scan data and then closes it, inside one transaction.
        ''' Rights come from the header's own application space. The result is True on success, and
        ''' False when the header or rights are missing or any step fails, in which case the
        ''' transaction is rolled back.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function CloseInventur(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer, invUID As Guid) As Object
            Dim dt As DataTable = ds.RunQuery("select * from ISH_DOX.PIDX_INVENTORY_HEADER where INVENTORY_UID = @invUID", ds.GetNewParameter("@invUID", invUID))

            Dim invAppSpace As ApplicationSpace = Nothing
            ' The space is taken only when the header exists and its APPSPACE_UID is among the
            ' user's spaces. Otherwise invAppSpace stays Nothing and the rights checks return
            ' False.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso doxInfra.AppSpaces.ContainsKey(dt.Rows(0)("APPSPACE_UID")) Then
                invAppSpace = doxInfra.AppSpaces(dt.Rows(0)("APPSPACE_UID"))
            End If

            Dim hasAPPSpace = dt?.Rows.Count > 0

            If (hasAPPSpace AndAlso CanSeeAnyInventur(invAppSpace) AndAlso CanEditInventuren(invAppSpace)) Then
                Try
                    ds.BeginTransaction()

                    ' The close runs only after all scan data changes were applied. A False result
                    ' becomes an exception and triggers the rollback below.
                    If DBLayerInventar.ApplyInventoryScanDataChanges(ds, invUID, doxInfra) Then
                        DBLayerInventar.CloseInventur(ds, invUID, security.CurrentUser.ID)
                    Else
                        Throw New Exception("Fehler beim Anwenden der Inventur-Änderungsdaten.")
                    End If

                    ds.CommitTransaction()
                    Return True
                Catch ex As Exception
                    ds.RollbackTransaction()
                    TORTERIO.LogHandler.LogError(GetType(DOX), "Fehler beim Anwenden der Inventur-Änderungsdaten.", ex)
                End Try
            End If
            Return False
        End Function
        ''' <summary>
        ''' Sets the inventory header to STATE 30 with an end date and change stamp. The same rights
        ''' rule as CloseInventur applies, and scan data is not applied. It returns True after the
        ''' update and False without a header or rights.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function CancelInventur(ds As TORTERIODataSource, security As SecurityProviderBase, doxInfra As InfrastructureContainer, invUID As Guid) As Object
            Dim dt As DataTable = ds.RunQuery("select * from ISH_DOX.PIDX_INVENTORY_HEADER where INVENTORY_UID = @invUID", ds.GetNewParameter("@invUID", invUID))

            Dim invAppSpace As ApplicationSpace = Nothing
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso doxInfra.AppSpaces.ContainsKey(dt.Rows(0)("APPSPACE_UID")) Then
                invAppSpace = doxInfra.AppSpaces(dt.Rows(0)("APPSPACE_UID"))
            End If

            Dim hasAPPSpace = dt?.Rows.Count > 0

            If (hasAPPSpace AndAlso CanSeeAnyInventur(invAppSpace) AndAlso CanEditInventuren(invAppSpace)) Then
                Dim im As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.PIDX_INVENTORY_HEADER")
                im.AddDataParameter("STATE", "30")
                im.AddDataParameter("DATE_END", DateTime.Now)
                im.AddDataParameter("CHUID", security.CurrentUser.ID)
                im.AddDataParameter("CHDAT", DateTime.Now)
                im.AddWhereParameter("INVENTORY_UID", invUID)
                im.PerformUpdate()
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Resolves a door number (TUERSNR) to the RKV_ID of the first matching room the user may
        ''' read under the inventory policy. It returns an empty string when none matches.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetTuerSNR(ds As TORTERIODataSource, security As SecurityProviderBase, tuersnr As String) As Object
            Dim rkvid As String = ""

            Dim dtRkvID As DataTable = ds.RunQuery("select * from QRR_RAUM where TUERSNR = @tuersnr", ds.GetNewParameter("@tuersnr", tuersnr))
            If dtRkvID?.Rows.Count > 0 Then
                For Each row In dtRkvID.Rows
                    Dim secPolicy As ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(ProvidedNameInventar, row("RKV_ID").ToString())
                    If secPolicy IsNot Nothing AndAlso secPolicy.AllowRead Then
                        rkvid = row("RKV_ID").ToString()
                        Exit For
                    End If
                Next
            End If

            Return rkvid
        End Function

        ''' <summary>
        ''' Returns whether the user may write stock-take data.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetLagerInventurRechte(ds As TORTERIODataSource, security As SecurityProviderBase) As Object
            Return security.GetInheritedSecPolicy(ProvidedNameLagerInventur).AllowWrite
        End Function
        ''' <summary>
        ''' Stores an entered stock-take quantity under KEY "ERFMG" for an item. It updates when any
        ''' data row exists for the item, and inserts otherwise. It throws without write rights.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function SaveLagerInventurMenge(ds As TORTERIODataSource, security As SecurityProviderBase, itemUID As Guid, menge As Double) As Object
            If security.GetInheritedSecPolicy(ProvidedNameLagerInventur).AllowWrite Then
                Dim dt As DataTable = ds.RunQuery("select * from DI.API_PVA_Item_Data where ITEM_UID = @itemUID", ds.GetNewParameter("@itemUID", itemUID))
                Dim blOverwrite As Boolean = dt?.Rows.Count > 0

                Dim im As New TORTERIO.BLL.InsertUpateManager(ds, "DI.API_PVA_Item_Data")
                im.AddDataParameter("KEY", "ERFMG")
                im.AddDataParameter("VALUE", menge)

                ' The update is filtered only by ITEM_UID.
                If blOverwrite Then
                    im.AddWhereParameter("ITEM_UID", itemUID)
                    Return im.PerformUpdate()
                Else
                    im.AddDataParameter("ITEM_UID", itemUID)
                    Return im.PerformInsert()
                End If
            Else
                Throw New Exception("keine Berechtingung")
            End If
        End Function

        ''' <summary>
        ''' Returns stock-take headers ordered by GIDAT. Unless showClosed is set, only those with
        ''' status 10 are listed. It returns Nothing without read rights.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetLagerInventurHeader(ds As TORTERIODataSource, security As SecurityProviderBase, showClosed As Boolean) As Object
            If security.GetInheritedSecPolicy(ProvidedNameLagerInventur).AllowRead Then
                Dim query As String = "select * from [DI].[PVA_FINVHeader]
"
                If Not showClosed Then
                    query += "where status = 10
"
                End If
                query += "order by GIDAT asc
"
                Return ds.RunQuery(query)
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' True when the table DI.API_PVA_Item_Data exists and the user has read or write rights
        ''' for stock-takes.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetShowLagerinventur(ds As TORTERIODataSource, security As SecurityProviderBase) As Boolean
            Dim ipolicy As ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedNameLagerInventur)
            Dim dt As DataTable = ds.RunQuery("SELECT TOP 1 * from INFORMATION_SCHEMA.TABLES where TABLE_SCHEMA = 'DI' and TABLE_NAME = 'API_PVA_Item_Data'")
            Dim blSuccess As Boolean? = dt?.Rows.Count > 0
            ' The nullable Boolean comes from the ?. comparison. When no table row is found, the
            ' existence part is False and the result is False.
            blSuccess = blSuccess AndAlso (ipolicy.AllowRead OrElse ipolicy.AllowWrite)
            Return blSuccess
        End Function

        ''' <summary>
        ''' Returns the items of one stock-take header. ERFMG_NEU is the entered quantity and ERFMG
        ''' is the original with spaces removed. filterEingegebene True keeps only items with an
        ''' entered value, False keeps only items without one, and Nothing keeps all. It returns
        ''' Nothing without read rights.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function GetLagerInventurDaten(ds As TORTERIODataSource, security As SecurityProviderBase, headerUID As Guid, filterEingegebene? As Boolean) As Object
            If security.GetInheritedSecPolicy(ProvidedNameLagerInventur).AllowRead Then

                Dim query As String = "SELECT itDat.ITEM_UID, itDat.[VALUE] as ERFMG_NEU, REPLACE(inItem.ERFMG,' ', '') as ERFMG, inItem.*
"
                query += "FROM [DI].[API_In_PVA_FINVItem] inItem
"
                query += "left join [DI].[API_PVA_Item_Data] itDat on inItem.API_UID = itDat.ITEM_UID and itDat.[KEY] = 'ERFMG'
"
                query += "where inItem.API_batch_request_ID = @headUID 
"
                If filterEingegebene.HasValue Then
                    query += "and itDat.[VALUE] is " & If(filterEingegebene.Value, "not ", "") & "null
"
                End If

                Return ds.RunQuery(query, ds.GetNewParameter("@headUID", headerUID))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets the stock-take header with this API_batch_request_ID to status 20. It requires
        ''' write rights and returns False without them.
        ''' </summary>
        <[WebFunction]("dox")>
        Public Shared Function CloseLagerinventur(ds As TORTERIODataSource, security As SecurityProviderBase, headerUID As Guid) As Object
            If security.GetInheritedSecPolicy(ProvidedNameLagerInventur).AllowWrite Then
                Dim im As New TORTERIO.BLL.InsertUpateManager(ds, "DI.API_In_PVA_FINVHeader")
                im.AddDataParameter("Status", 20)
                im.AddWhereParameter("API_batch_request_ID", headerUID)
                Return im.PerformUpdate()
            End If
            Return False
        End Function
        ''' <summary>
        ''' Access check named by GetDetailsForHID's securityFuncName. It returns True as soon as
        ''' any application space assigns the HID, and False when none does.
        ''' </summary>
        Public Shared Function IsAllowedHID(doxInf As InfrastructureContainer, <TORTERIO.BLL.WebApiBase.SecurableHID()> Optional hid As String = "") As Boolean

            For Each appSpace As ApplicationSpace In doxInf.AppSpaces.Values
                If appSpace.SecurityProvider.IsHidAssigned(New HID(hid)) Then
                    Return True
                End If
            Next

            Return False
        End Function

#Region "Classes for WebAPI"
        ''' <summary>
        ''' Inventory header sent by the client to UploadKurzInventur.
        ''' </summary>
        <TORTERIO.BLL.WebApiBase.WebDataType()>
        Public Class INVHeader
            ''' <summary>
            ''' Für kurzinventuren.
            ''' </summary>
            Public Property comment As String

            ''' <summary>
            ''' Die UID im PIDX_INVENTORY_HEADER.
            ''' </summary>
            Public Property inventory_uid As Guid

            ''' <summary>
            ''' DATE_BEGINN in PIDX_INVENTORY_HEADER.
            ''' </summary>
            Public Property date_beginn As DateTime

            ''' <summary>
            ''' DATE_END in PIDX_INVENTORY_HEADER.
            ''' </summary>
            Public Property date_end As DateTime?

            ''' <summary>
            ''' IS_PLANNED in PIDX_INVENTORY_HEADER.
            ''' </summary>
            Public Property is_planned As Boolean

            ''' <summary>
            ''' STATE in PIDX_INVENTORY_HEADER.
            ''' </summary>
            Public Property state As Integer

        End Class
        ''' <summary>
        ''' Inventory element sent by the client to UploadKurzInventur. scanned_date is text parsed
        ''' with FMCommon.FromX14Date there, and an empty string means no scan date.
        ''' </summary>
        <TORTERIO.BLL.WebApiBase.WebDataType()>
        Public Class INVElement
            ''' <summary>
            ''' Die INVENTORY_ELEMENT_UID in PIDX_INVENTORY_ELEMENTS.
            ''' </summary>
            Public Property inventory_element_uid As Guid

            ''' <summary>
            ''' Die INVENTORY_UID in PIDX_INVENTORY_ELEMENTS.
            ''' </summary>
            Public Property inventory_uid As Guid

            ''' <summary>
            ''' Die CRDAT in PIDX_INVENTORY_ELEMENTS.
            ''' </summary>
            Public Property crdat As DateTime

            ''' <summary>
            ''' Die CRUID in PIDX_INVENTORY_ELEMENTS.
            ''' </summary>
            Public Property cruid As Integer

            ''' <summary>
            ''' Die IS_PLANNED in PIDX_INVENTORY_ELEMENTS.
            ''' </summary>
            Public Property is_planned As Boolean

            ''' <summary>
            ''' Die PIDX_UID in PIDX_INVENTORY_ELEMENTS.
            ''' </summary>
            Public Property pidx_uid As Guid?

            ''' <summary>
            ''' Das SCANNED_DATE in PIDX_INVENTORY_ELEMENTS.
            ''' </summary>
            Public Property scanned_date As String

            ''' <summary>
            ''' Die PIDX_REF_TEMPLATE_UID in PIDX_INVENTORY_ELEMENTS.
            ''' </summary>
            Public Property pidx_ref_template_uid As Guid?

            ''' <summary>
            ''' Die PIDX_NAME in PIDX.
            ''' </summary>
            Public Property pidx_name As String

        End Class
        ''' <summary>
        ''' One recorded change of an inventory element, handled by UploadInventarChanges. key
        ''' selects the special handling there, for "pidx:ref_template_uid" and
        ''' "pidx_inventory_elements_data:scanned_date". Because isChange defaults to False, entries
        ''' that leave it unset are skipped.
        ''' </summary>
        <TORTERIO.BLL.WebApiBase.WebDataType()>
        Public Class INVElementData
            ''' <summary>
            ''' Die INVENTORY_ELEMENT_UID in PIDX_INVENTORY_ELEMENTS_DATA.
            ''' </summary>
            Public Property inventory_element_uid As Guid

            ''' <summary>
            ''' Der KEY in PIDX_INVENTORY_ELEMENTS_DATA.
            ''' </summary>
            Public Property key As String

            ''' <summary>
            ''' Die ROW_ID in PIDX_INVENTORY_ELEMENTS_DATA.
            ''' </summary>
            Public Property row_id As Guid

            ''' <summary>
            ''' Der VALUE in PIDX_INVENTORY_ELEMENTS_DATA.
            ''' </summary>
            Public Property value As String

            ''' <summary>
            ''' Der VALUE_DATE in PIDX_INVENTORY_ELEMENTS_DATA.
            ''' </summary>
            Public Property value_date As DateTime

            ''' <summary>
            ''' Der isChange Aussage ist, ob es sich um eine Veränderung handelt.
            ''' </summary>
            Public Property isChange As Boolean = False

        End Class
        ''' <summary>
        ''' Element sent to the web plan. It is stored in dictionaries keyed by its HID, with
        ''' coordinates already in plan space when the caller asked for the view transformation.
        ''' </summary>
        <TORTERIO.BLL.WebApiBase.WebDataType>
        Public Class WebPlanDoxElement
            ''' <summary>
            ''' Die X Koordinate.
            ''' </summary>
            Public Property x As Double
            ''' <summary>
            ''' Die Y Koordinate.
            ''' </summary>
            Public Property y As Double
            ''' <summary>
            ''' Der Name (im Plan).
            ''' </summary>
            Public Property name As String
            ''' <summary>
            ''' Der Typ.
            ''' </summary>
            Public Property type As String = "element"
            ''' <summary>
            ''' Die HID.
            ''' </summary>
            Public Property hid As String
            ''' <summary>
            ''' Der Symbolname.
            ''' </summary>
            Public Property symbol As String

            ''' <summary>
            ''' The assigned room's RKV_ID, or the room found by point. It stays Nothing when
            ''' neither exists.
            ''' </summary>
            Public Property raumID As String
            Public Property extendX As Double
            Public Property extendY As Double
            ''' <summary>
            ''' Both scales start at 1 and are overwritten by FillDoxPositions from the position
            ''' row's SCALE and TEXTSCALE.
            ''' </summary>
            Public Property scale As Double = 1
            Public Property textScale As Double = 1
            ''' <summary>
            ''' Filled only for feature layer elements, from the layer query's row for the element's
            ''' PIDX_UID.
            ''' </summary>
            Public Property AdditionlData As Dictionary(Of String, String)

            Public Property LayerParams As Dictionary(Of String, String)

            ''' <summary>
            ''' Fills the fields in parameter order. FillDoxPositions passes the point's Z and
            ''' Rotation in the extendX and extendY positions.
            ''' </summary>
            Public Sub New(x As Double, y As Double, name As String, symbol As String, extendX As Double, extendY As Double, hid As String, raumId As String)
                Me.x = x
                Me.y = y
                Me.name = name
                Me.symbol = symbol
                Me.extendX = extendX
                Me.extendY = extendY
                Me.hid = hid
                Me.raumID = raumId
            End Sub
        End Class

        ''' <summary>
        ''' Layer parameter names. They are looked up as lowercased strings, matching the lowercased
        ''' PARAM_NAME keys built in GetWebPlanFeatureLayerDOX.
        ''' </summary>
        Public Enum AdditionalLayerParams
            HidFilter
            TransformViewInfo
            QuickInfoColumns
        End Enum
#End Region

    End Class
End Namespace
