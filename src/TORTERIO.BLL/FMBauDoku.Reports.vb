Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMBauDoku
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
