Imports Markup.Core
Imports TORTERIO.BLL.Documents
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.Baudoku

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Defects of the construction documentation (T_FM_BAUDOKU_MANGEL), their plan positions (T_FM_BAUDOKU_POSITION),
    ''' their orders (ATV_Auftrag, linked through ATV_Auftrag_Zuw_Typed) and the 360° camera positions set on web plans.
    ''' </summary>
    Public Class FMBauDoku
        ''' <summary>
        ''' STATUS of a defect.
        ''' </summary>
        Public Enum MangelStatus
            Offen = 0
            Geschlossen = 1
        End Enum

        Public Shared Function SelectMaengel(ds As TORTERIODataSource, mangelUid As String, onlyOpen As Boolean) As DataTable
            Return SelectMaengel(ds, New List(Of String) From {mangelUid}, onlyOpen)
        End Function

        ''' <summary>
        ''' The defects of the UIDs; onlyOpen leaves out the closed ones.
        ''' </summary>
        Public Shared Function SelectMaengel(ds As TORTERIODataSource, mangelUids As List(Of String), onlyOpen As Boolean) As DataTable
            Return ds.RunQuery("select * from T_FM_BAUDOKU_MANGEL where MANGEL_UID in (select * from dbo.spSplitString(@uids, ';')) and (@onlyOpen = 0 or STATUS <> @closed)",
                               ds.GetNewParameter("@uids", String.Join(";", mangelUids)), ds.GetNewParameter("@onlyOpen", onlyOpen), ds.GetNewParameter("@closed", MangelStatus.Geschlossen))
        End Function

        ''' <summary>
        ''' The order of the defect, 0 when it has none.
        ''' </summary>
        Public Shared Function GetAuftragIdZuMangel(ds As TORTERIODataSource, mangelUid As String) As Integer
            Dim id = ds.GetValue("select top 1 AuftragID from ATV_Auftrag_Zuw_Typed where ASSIGN_VALUE_UID = @uid order by ID", ds.GetNewParameter("@uid", mangelUid))
            Return If(id Is Nothing, 0, CInt(id))
        End Function

        ''' <summary>
        ''' Saves the defects (new ones with a UID of their own when they come without, and with an order in the order
        ''' area Baudoku_DokuATVBereichMaengel when createAuftraege is set and the area is not -1) and their positions:
        ''' plan points become drawing points through the view of the position's DWF (full name) or the view under "".
        ''' Returns, when withMapping is set, the UID of each defect in the database by its key in maengel.
        ''' </summary>
        Public Shared Function ImportMaengelFromDoku(ds As TORTERIODataSource, maengel As JsonMaengel, positions As JsonMaengelPosition, userId As Integer,
                                                     viewInfos As Dictionary(Of String, ViewInfo), createAuftraege As Boolean, withMapping As Boolean) As Dictionary(Of Guid, Guid)
            Dim mapping As New Dictionary(Of Guid, Guid)
            Dim bereich = FMWebLayer.GetWebConfigInteger(ds, "Baudoku_DokuATVBereichMaengel", 10000)
            For Each item In maengel.Maengel
                Dim m = item.Value
                If m.UID = Guid.Empty Then m.UID = Guid.NewGuid()
                mapping(item.Key) = m.UID
                Dim isNew = SelectMaengel(ds, m.UID.ToString(), False).Rows.Count = 0
                Dim iu As New InsertUpateManager(ds, "T_FM_BAUDOKU_MANGEL")
                iu.AddDataParameter("RKV_ID", m.RkvId)
                iu.AddDataParameter("MANGEL_TEXT", m.Text)
                iu.AddDataParameter("STATUS", CInt(m.State))
                iu.AddDataParameter("CHUID", userId)
                iu.AddDataParameter("CHDAT", Date.Now)
                If isNew Then
                    iu.AddDataParameter("MANGEL_UID", m.UID)
                    iu.AddDataParameter("CRUID", userId)
                    iu.AddDataParameter("CRDAT", Date.Now)
                    iu.PerformInsert()
                    If createAuftraege AndAlso bereich > -1 Then
                        Dim auftragId = ds.GetValue("insert into ATV_Auftrag (Kurztitel, Bereich, StatusNum, Startdatum) values (@titel, @bereich, @status, @start); select scope_identity()",
                                                    ds.GetNewParameter("@titel", m.Text), ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@status", m.ATVStatus), ds.GetNewParameter("@start", Date.Now))
                        ds.ExcecuteNonQuery("insert into ATV_Auftrag_Zuw_Typed (AuftragID, ASSIGN_VALUE_UID) values (@id, @uid)", ds.GetNewParameter("@id", CInt(auftragId)), ds.GetNewParameter("@uid", m.UID))
                    End If
                Else
                    iu.AddWhereParameter("MANGEL_UID", m.UID)
                    iu.PerformUpdate()
                End If
            Next

            For Each item In positions.Positions
                Dim p = item.Value
                Dim point As New TORTERIOPoint(p.X, p.Y)
                Dim vi As ViewInfo = Nothing
                If Not viewInfos.TryGetValue(p.DwfPath & "\" & p.DwfName, vi) Then viewInfos.TryGetValue("", vi)
                If vi IsNot Nothing Then point = vi.GetReversePlanPoint(point)
                ds.ExcecuteNonQuery("delete from T_FM_BAUDOKU_POSITION where POS_UID = @uid", ds.GetNewParameter("@uid", item.Key))
                Dim iu As New InsertUpateManager(ds, "T_FM_BAUDOKU_POSITION")
                iu.AddDataParameter("POS_UID", item.Key)
                iu.AddDataParameter("MANGEL_UID", If(mapping.ContainsKey(p.MangelUID), mapping(p.MangelUID), p.MangelUID))
                iu.AddDataParameter("DWG_PATH", p.DwgPath)
                iu.AddDataParameter("DWG_NAME", p.DwgName)
                iu.AddDataParameter("DWF_PATH", p.DwfPath)
                iu.AddDataParameter("DWF_NAME", p.DwfName)
                iu.AddDataParameter("X", point.X)
                iu.AddDataParameter("Y", point.Y)
                iu.PerformInsert()
            Next
            Return If(withMapping, mapping, Nothing)
        End Function

        ''' <summary>
        ''' Copies the defect's document to the defect's order (category 2001 "Auftrag", word 1, keyed by the order's
        ''' id), made by the user who made the document; nothing for a defect without order.
        ''' </summary>
        Public Shared Sub CopyMangelDocumentToAuftrag(ds As TORTERIODataSource, mangelUid As Guid, docId As Integer)
            Dim auftragId = GetAuftragIdZuMangel(ds, mangelUid.ToString())
            If auftragId <= 0 Then Return
            Dim doc = DocumentHelper.GetDocumentWeb(docId, ds, True)
            doc.Key = auftragId.ToString()
            doc.KeyType = DocumentHelper.DocumentKeyType.RKV
            doc.Category = 2001
            doc.Word = 1
            DocumentHelper.AddDocument(doc, ds, Nothing, CInt(ds.GetValue("select CRUID from ixDoc where ID = @id", ds.GetNewParameter("@id", docId))))
        End Sub

        ''' <summary>
        ''' Adds a 360° camera set on a web plan at the drawing point (x, y), with the block's rotation and scale, in
        ''' the room (RKV id, gewerk) under it.
        ''' </summary>
        Public Shared Sub InsertKameraPositionWeb(ds As TORTERIODataSource, x As Double, y As Double, rotation As Double, scale As Double, editableWeb As Boolean,
                                                       rkvId As String, gewerkId As Integer?, dwgFullPath As String, dwfFullPath As String, floorId As String, userId As Integer)
            Dim iu As New InsertUpateManager(ds, "T_FM_BAUDOKU_FOTOPOSITION")
            iu.AddDataParameter("POS_UID", Guid.NewGuid())
            iu.AddDataParameter("RKV_ID", rkvId)
            iu.AddDataParameter("GEWERK_ID", gewerkId)
            iu.AddDataParameter("X", x)
            iu.AddDataParameter("Y", y)
            iu.AddDataParameter("ROTATION", rotation)
            iu.AddDataParameter("SCALE", scale)
            iu.AddDataParameter("EditableWeb", editableWeb)
            iu.AddDataParameter("DWG_NAME", dwgFullPath)
            iu.AddDataParameter("DWF_NAME", dwfFullPath)
            iu.AddDataParameter("FLOOR_ID", floorId)
            iu.AddDataParameter("CRUID", userId)
            iu.AddDataParameter("CRDAT", Date.Now)
            iu.PerformInsert()
        End Sub

        ''' <summary>
        ''' The defects of the report's filters (qrr_ATV_Baumangel), each with its number (mangelnummer: the order
        ''' number) and the project of its plan (FMS_PROJECT_ID, RKV_KEY).
        ''' </summary>
        Public Shared Function GetBauDokuReport_BaseSQL(ds As TORTERIODataSource, param As BaudokuReportParam) As DataTable
            param.GenerateSqlParameters()
            Return ds.RunQuery("select m.*, m.auftrag_Auftragsnummer as mangelnummer, fms.ID as FMS_PROJECT_ID, fms.RKV_KEY
                from qrr_ATV_Baumangel m
                left join fmsProjectWebPlan wp on m.position_DWF_PATH + '\' + m.position_DWF_NAME = wp.DWF_NAME and wp.END_DATE is null
                left join fmsProject fms on wp.PROJECT_ID = fms.ID
                where (@ProjectIds is null or fms.ID in (select * from dbo.spSplitString(@ProjectIds, ';')))
                and (@AuftragStatus is null or m.auftrag_StatusNum in (select * from dbo.spSplitString(@AuftragStatus, ';')))
                and (@MangelArtUids is null or m.mangel_ART_UID in (select * from dbo.spSplitString(@MangelArtUids, ';')))
                and (@MangelUids is null or m.MANGEL_UID in (select * from dbo.spSplitString(@MangelUids, ';')))
                and (@MangelPosUids is null or m.MANGEL_UID in (select * from dbo.spSplitString(@MangelPosUids, ';')))
                and (@Users is null or m.mangel_CRUID in (select * from dbo.spSplitString(@Users, ';')))
                and (@Firmen is null or m.auftrag_FIRMA_ID in (select * from dbo.spSplitString(@Firmen, ';')))
                and (@Dringlichkeit is null or m.mangel_DRINGLICHKEIT_UID in (select * from dbo.spSplitString(@Dringlichkeit, ';')))
                and (@Gefaehrdung is null or m.mangel_GEFAEHRDUNG_UID in (select * from dbo.spSplitString(@Gefaehrdung, ';')))
                and (@Gewerke is null or m.mangel_GEWERK_UID in (select * from dbo.spSplitString(@Gewerke, ';')))
                and (@BauprojektIds is null or m.mangel_BAUPROJEKT_ID in (select * from dbo.spSplitString(@BauprojektIds, ';')))
                and (@VonDatum is null or m.mangel_CRDAT >= @VonDatum) and (@BisDatum is null or m.mangel_CRDAT <= @BisDatum)
                and (@ErledigungVon is null or m.auftrag_Endedatum >= @ErledigungVon) and (@ErledigungBis is null or m.auftrag_Endedatum <= @ErledigungBis)
                and (@VisibilityLevel = 0 or m.mangel_VISIBILITY_LEVEL = @VisibilityLevel)
                and (@NameFilter is null or m.mangel_TEXT like '%' + @NameFilter + '%')
                and (@Firma is null or m.auftrag_FIRMA_NAME = @Firma or (@ExakterText = 0 and m.auftrag_FIRMA_NAME like '%' + @Firma + '%'))
                and (@Nummer is null or m.auftrag_Auftragsnummer like '%' + @Nummer + '%')
                and (@NummerIntern is null or m.auftrag_NummerIntern like '%' + @NummerIntern + '%')
                order by m.auftrag_Auftragsnummer", param.SqlParameters.Select(Function(p) ds.GetNewParameter(p.Key, p.Value)).ToArray())
        End Function

        ''' <summary>The report's defects as the table the report definition reads (named param.DataSetName).</summary>
        Public Shared Function GetBauDokuReport_DataSet(ds As TORTERIODataSource, param As BaudokuReportParam) As DataTable
            Dim dt = GetBauDokuReport_BaseSQL(ds, param)
            dt.TableName = param.DataSetName
            Return dt
        End Function

        ''' <summary>
        ''' The defects (all when mangelUids is Nothing) for an Excel template: data set BauDokuUniverse, table Mangel.
        ''' </summary>
        Public Shared Function GetBauDokuUniverse(ds As TORTERIODataSource, mangelUids As List(Of Guid)) As DataSet
            Dim dt = ds.RunQuery("select * from qrr_ATV_Baumangel where @uids is null or MANGEL_UID in (select * from dbo.spSplitString(@uids, ';')) order by auftrag_Auftragsnummer",
                                 ds.GetNewParameter("@uids", If(mangelUids Is Nothing, Nothing, String.Join(";", mangelUids))))
            dt.TableName = "Mangel"
            Dim result As New DataSet("BauDokuUniverse")
            result.Tables.Add(dt)
            Return result
        End Function

        ''' <summary>
        ''' The same defects for a Word template (mail merge): data set BauDokuUniverseWord, every value as its text.
        ''' </summary>
        Public Shared Function GetBauDokuUniverseWord(ds As TORTERIODataSource, mangelUids As List(Of Guid)) As DataSet
            Dim result = Report.Reports.AsText(GetBauDokuUniverse(ds, mangelUids))
            result.DataSetName = "BauDokuUniverseWord"
            Return result
        End Function

        ''' <summary>The defects with their orders (qrr_ATV_Baumangel) of the given UIDs.</summary>
        Public Shared Function GetMaengelInfo(ds As TORTERIODataSource, mangelUids As List(Of Guid)) As DataTable
            Return ds.RunQuery("select * from qrr_ATV_Baumangel where MANGEL_UID in (select * from dbo.spSplitString(@uids, ';'))",
                               ds.GetNewParameter("@uids", String.Join(";", mangelUids)))
        End Function
    End Class
End Namespace
