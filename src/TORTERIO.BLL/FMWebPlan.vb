Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.TORTERIOGeometrics

Namespace Global.TORTERIO.BLL
    Public Class FMWebPlan
        ''' <summary>
        ''' The documents of the RKV ids (in the categories, all when Nothing), newest first: ID, RKVID, Name, Ext, CRDAT.
        ''' </summary>
        Public Shared Function GetDokumente(ds As TORTERIODataSource, rkvIds As List(Of String), categoryIds As List(Of Integer)) As DataTable
            Return ds.RunQuery("select ix.ID, ix.RKVID, ix.Name, ix.Ext, ix.CRDAT from ixDoc ix inner join T_DOC_EXT ext on ext.DocID = ix.ID
where ix.RKVID in (select * from dbo.spSplitString(@keys, ';')) and (@cats is null or ext.CategoryId in (select * from dbo.spSplitString(@cats, ';')))
order by ix.CRDAT desc", ds.GetNewParameter("@keys", String.Join(";", rkvIds)), ds.GetNewParameter("@cats", If(categoryIds Is Nothing, Nothing, String.Join(";", categoryIds))))
        End Function

        Private Const TreeProvidedName As String = "FMSBaum"

        ''' <summary>
        ''' The current web plan of a project: the one of its ID, else the one of its DWF name; Nothing without one.
        ''' </summary>
        Public Shared Function SelectWebPlanByProjectId(ds As TORTERIODataSource, projectId As Integer) As DataRow
            Return ds.GetFirstRow("select top 1 * from Q_fmsProjectWebPlan where ID = @projectId and END_DATE is null order by case when PROJECT_ID = ID then 0 else 1 end",
                                  ds.GetNewParameter("@projectId", projectId))
        End Function

        ''' <summary>
        ''' The view of a web plan (JSON in VIEW_INFO), Nothing when the plan has none.
        ''' </summary>
        Public Shared Function GetViewInfo(ds As TORTERIODataSource, planId As Guid) As ViewInfo
            Dim json = ds.GetValue("select VIEW_INFO from fmsProjectWebPlan where PLAN_ID = @planId", ds.GetNewParameter("@planId", planId))
            If json Is Nothing OrElse IsDBNull(json) Then Return Nothing
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of ViewInfo)(CStr(json))
        End Function

        ''' <summary>
        ''' The outline (first ring) of a polygon in OGC well-known binary.
        ''' </summary>
        Public Shared Function PolygonFromOGC_WellKnownBinary(wkb As Byte()) As TORTERIOPoint()
            Return ReadWellKnownBinary(wkb)
        End Function

        ''' <summary>
        ''' A point in OGC well-known binary.
        ''' </summary>
        Public Shared Function PointFromOGC_WellKnownBinary(wkb As Byte()) As TORTERIOPoint
            Return ReadWellKnownBinary(wkb)(0)
        End Function

        ''' <summary>
        ''' The points of a WKB point (type 1) or of the first ring of a WKB polygon (type 3), in either byte order.
        ''' </summary>
        Private Shared Function ReadWellKnownBinary(wkb As Byte()) As TORTERIOPoint()
            Using r As New BinaryReader(New MemoryStream(wkb))
                Dim littleEndian = r.ReadByte() = 1
                Dim read = Function(n As Integer) As Byte()
                               Dim b = r.ReadBytes(n)
                               If littleEndian <> BitConverter.IsLittleEndian Then Array.Reverse(b)
                               Return b
                           End Function
                Dim count = 1
                If BitConverter.ToUInt32(read(4), 0) = 3 Then
                    read(4)
                    count = BitConverter.ToInt32(read(4), 0)
                End If
                Dim points(count - 1) As TORTERIOPoint
                For i = 0 To count - 1
                    points(i) = New TORTERIOPoint(BitConverter.ToDouble(read(8), 0), BitConverter.ToDouble(read(8), 0))
                Next
                Return points
            End Using
        End Function

        ''' <summary>
        ''' The project whose current web plan shows the room's drawing, Nothing when there is none or the user may not
        ''' read it.
        ''' </summary>
        Public Shared Function GetProjectIdByRkvId(ds As TORTERIODataSource, secProv As ISecurityProvider, rkvId As String) As Integer?
            Dim projectId = ds.GetValue("select top 1 wp.ID from Q_fmsProjectWebPlan wp inner join rkv.QRR_RAUM r on r.DWG_NAME = wp.DWG_NAME
where r.RKV_ID = @rkvId and wp.END_DATE is null order by wp.ID", ds.GetNewParameter("@rkvId", rkvId))
            If projectId Is Nothing OrElse Not IsAllowedProject(ds, secProv, CInt(projectId)) Then Return Nothing
            Return CInt(projectId)
        End Function

        ''' <summary>
        ''' Read right on a project of the tree, as the tree gives it: everything at group level 100 and below, else the
        ''' read right on the project's RKV key (without a project, the general one).
        ''' </summary>
        Public Shared Function IsAllowedProject(ds As TORTERIODataSource, secProv As ISecurityProvider, <SecurableProjectID> projectId As Integer?) As Boolean
            Dim rkvKey As Object = Nothing
            If projectId.HasValue Then rkvKey = ds.GetValue("select RKV_KEY from fmsProject where ID = @projectId", ds.GetNewParameter("@projectId", projectId.Value))
            Return IsAllowedRkvId(ds, secProv, If(rkvKey Is Nothing OrElse IsDBNull(rkvKey), Nothing, rkvKey.ToString()))
        End Function

        ''' <summary>
        ''' Read right on an RKV ID (a room or project key) in the tree; without one, the general read right.
        ''' </summary>
        Public Shared Function IsAllowedRkvId(ds As TORTERIODataSource, secProv As ISecurityProvider, <SecurableID> rkvId As String) As Boolean
            If secProv.GetInheritedSecPolicy(TreeProvidedName).GroupLevel <= 100 Then Return True
            Return secProv.GetInheritedSecPolicyProjectDependend(TreeProvidedName, rkvId).AllowRead
        End Function
    End Class
End Namespace
