' Serves the project hierarchy as JSON. GetProjectTreeData loads every project row together with
' any active web plan, removes rows the caller may not read, and links the rest into fmsNode
' objects by parent id. The two web functions then sort the tree by NameSort and serialize either
' the whole tree or the subtree under a matching RKV key. Both wrap the result with the
' FMS_Show_EmptyEntries setting, and SerializeNode and SortNodes both recurse over ChildNodes.
Imports System.Text
Imports TORRANOR.Module.Common.torranorPolicies
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json
Imports Secure.Interface

Namespace WebFunctions

    Public Class FMSBaum
        Public Const ProvidedName As String = "FMSBaum"
        Public Shared Function GetProjectTreeData(ds As TORTERIODataSource, security As SecurityProviderBase) As fmsNode
            ' A web plan counts when it is matched by project id or, failing that, by DWF name on
            ' a different project, and only while its END_DATE is null. HasWebPlan is 1 if either
            ' join matches, and WebPlanDate prefers the project-id match. A project matching
            ' several active plans appears in several rows.
            Dim sqlmain = "select
case when isnull(fmsPlanProjId.PLAN_ID,fmsPlanDwf.PLAN_ID) is null then 0 else 1 end as HasWebPlan,
isnull(fmsPlanProjId.CRDAT,fmsPlanDwf.CRDAT) as WebPlanDate,
fmsProj.* from fmsProject fmsProj
left join fmsProjectWebPlan fmsPlanProjId on fmsProj.Id = fmsPlanProjId.PROJECT_ID and fmsPlanProjId.END_DATE is null
left join fmsProjectWebPlan fmsPlanDwf on isnull(fmsProj.DWF,'xx') = fmsPlanDwf.DWF_NAME and fmsPlanDwf.PROJECT_ID <> isnull(fmsPlanProjId.PROJECT_ID, -1) and fmsPlanDwf.END_DATE is null"
            Dim datatable As DataTable = ds.RunQuery(sqlmain)

            Dim secpol As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName)
            ' Row-level permission checks run only above group level 100; at or below it every row
            ' is kept.
            If secpol.GroupLevel > 100 Then

                Dim removedItems As New ArrayList

                For Each row As DataRow In datatable.Rows
                    Try
                        With row
                            Dim sp As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(ProvidedName, .Item("RKV_KEY"))
                            ' Rows with parentID 0 stay even without read access, so the root
                            ' survives permission filtering.
                            If Not sp.AllowRead AndAlso row.Item("parentID") <> 0 Then
                                removedItems.Add(row)
                            End If
                        End With
                    Catch ex As Exception
                        TORTERIO.LogHandler.LogError(GetType(FMSBaum), "Fehler beim anfragen der Rechte zu den Tabelleneinträgen.", ex)
                        Dim parentId As Object = row.Item("parentID")
                        ' When the permission lookup fails, the row is removed unless its parentID
                        ' is exactly 0; a null parentID is removed too.
                        If IsDBNull(parentId) OrElse CInt(parentId) <> 0 Then
                            removedItems.Add(row)
                        End If
                    End Try
                Next
                ' Removal waits until after the loop because deleting from Rows while enumerating
                ' it would break the For Each.
                For Each row As DataRow In removedItems
                    datatable.Rows.Remove(row)
                Next
            End If

            Dim dict As New Dictionary(Of Integer, fmsNode)
            Dim root As fmsNode = Nothing
            For Each row As DataRow In datatable.Rows
                ' Only the first row per ID becomes a node, which absorbs duplicate rows produced
                ' by the plan joins.
                If Not dict.ContainsKey(row("ID")) Then
                    Dim hasPlan = If(IsDBNull(row("HasWebPlan")), False, row("HasWebPlan"))
                    Dim webPlanDate As DateTime? = If(IsDBNull(row("WebPlanDate")), Nothing, row("WebPlanDate"))

                    Dim BaumObjekt As New fmsNode(row("ID"), row("ParentId"), row("Name").ToString(), row("Tooltip").ToString(), row("NameSort").ToString(), row("RKV_KEY").ToString(), row("ClassId").ToString(), row("dwf").ToString(), hasPlan, webPlanDate)

                    dict.Add(BaumObjekt.ID, BaumObjekt)
                End If
            Next
            ' Each node is attached to its parent's ChildNodes, and a node whose parent row was
            ' removed or missing is left out of the tree. If several nodes have PID 0, the last
            ' one visited becomes root.
            For Each element As fmsNode In dict.Values
                If element.PID = 0 Then
                    root = element
                End If
                If dict.ContainsKey(element.PID) Then
                    dict(element.PID).ChildNodes.Add(element)
                End If
            Next
            Return root
        End Function
        <WebFunction("plan")>
        Public Shared Function GetProjectTree(ds As TORTERIODataSource, security As SecurityProviderBase) As WebFunction.JsonString
            Dim root As fmsNode = GetProjectTreeData(ds, security)
            SortNodes(root)
            Dim sb As New StringBuilder
            SerializeNode(sb, root)

            Dim showEmptyEntires = TORTERIO.BLL.FMWebLayer.GetWebConfigBoolean(ds, "FMS_Show_EmptyEntries", False)
            ' The JSON is assembled by hand, with showEmpty emitted as a bare lowercase true or
            ' false next to the serialized tree.
            Return New WebFunction.JsonString("{ ""showEmpty"": " & showEmptyEntires.ToString.ToLower & " ,""fmsBaum"":" & sb.ToString & "}")
        End Function
        <WebFunction("plan")>
        Public Shared Function GetProjectTreeForRkvId(ds As TORTERIODataSource, security As SecurityProviderBase, rkvId As String) As WebFunction.JsonString
            Dim root As fmsNode = GetProjectTreeData(ds, security)
            SortNodes(root)
            Dim sb As New StringBuilder
            Dim findNodeByKeyRecursive As Func(Of fmsNode, fmsNode) = Nothing
            ' Depth-first search in sorted order, starting with root's children, so root itself is
            ' never matched and the first matching descendant wins.
            findNodeByKeyRecursive = Function(parentNode As fmsNode) As fmsNode
                                         For Each childNode As fmsNode In parentNode.ChildNodes
                                             If childNode.RKVKey = rkvId Then
                                                 Return childNode
                                             End If
                                             If childNode.ChildNodes?.Count > 0 Then
                                                 Dim foundNode As fmsNode = findNodeByKeyRecursive(childNode)
                                                 If Not foundNode Is Nothing Then
                                                     Return foundNode
                                                 End If
                                             End If
                                         Next
                                         Return Nothing
                                     End Function
            Dim searchNode As fmsNode = findNodeByKeyRecursive(root)
            If Not searchNode Is Nothing Then
                SerializeNode(sb, searchNode)
                Dim showEmptyEntires = TORTERIO.BLL.FMWebLayer.GetWebConfigBoolean(ds, "FMS_Show_EmptyEntries", False)
                ' The found node is wrapped as the only child of a nameless container object,
                ' giving the same fmsBaum shape as the full tree; an unknown key returns Nothing.
                Return New WebFunction.JsonString("{ ""showEmpty"": " & showEmptyEntires.ToString.ToLower & " ,""fmsBaum"": { ""childnodes"": [" & sb.ToString & "]}}")
            Else
                Return Nothing
            End If
        End Function
        Public Shared Sub SerializeNode(sb As StringBuilder, node As fmsNode)
            sb.Append("{")
            ' Each value goes through JsonConvert, so strings are quoted and escaped and a missing
            ' WebPlanDate becomes null.
            sb.Append("""id"":" & JsonConvert.SerializeObject(node.ID) & ",")
            sb.Append("""name"":" & JsonConvert.SerializeObject(node.Name) & ",")
            sb.Append("""tooltip"":" & JsonConvert.SerializeObject(node.Tooltip) & ",")
            sb.Append("""namesort"":" & JsonConvert.SerializeObject(node.NameSort) & ",")
            sb.Append("""rkvkey"":" & JsonConvert.SerializeObject(node.RKVKey) & ",")

            ' treeitemtype carries the HasWebplan flag as an unquoted true or false literal.
            sb.Append("""treeitemtype"":" & node.HasWebplan.ToString.ToLower() & ",")
            sb.Append("""classid"":" & JsonConvert.SerializeObject(node.ClassId) & ",")
            sb.Append("""webplandate"":" & JsonConvert.SerializeObject(node.WebPlanDate) & ",")
            sb.Append("""childnodes"":[")

            ' Every child is followed by a comma, and the last one is then dropped: two children
            ' produce "{...},{...}," and lose only the final character.
            If node.ChildNodes.Count > 0 Then
                For Each cnode As fmsNode In node.ChildNodes
                    SerializeNode(sb, cnode)
                    sb.Append(",")
                Next
                sb.Remove(sb.Length - 1, 1)
            End If
            sb.Append("]")
            sb.Append("}")
        End Sub
        Public Shared Sub SortNodes(node As fmsNode)
            ' String CompareTo uses the current culture, so the order depends on it; the recursion
            ' sorts every level below the given node.
            node.ChildNodes.Sort(Function(x As fmsNode, y As fmsNode)
                                     Return x.NameSort.CompareTo(y.NameSort)
                                 End Function)
            For Each cnode As fmsNode In node.ChildNodes
                SortNodes(cnode)
            Next
        End Sub
    End Class
End Namespace
