Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Public Class FMLieferscheine
        ''' <summary>
        ''' The positions of the delivery notes (numbers separated by ';') with their heads, from the delivery note
        ''' universe (Q_LFV_UNIVERSUM): data set LieferscheinUniversum, table Lieferscheine. For a Word template
        ''' (asText) every value as its text. von/bis limit the delivery date when given.
        ''' </summary>
        Public Shared Function GetLfvUniverse(ds As TORTERIODataSource, scheinnr As String, asText As Boolean, von As Date?, bis As Date?) As DataSet
            Return Universe(ds, "*", "LieferscheinUniversum", "Lieferscheine", scheinnr, asText, von, bis)
        End Function

        ''' <summary>
        ''' The columns of the delivery notes a customer gets: data set LieferscheinUniversumKunde, table Lieferscheine_.
        ''' </summary>
        Public Shared Function GetLfvUniverseKunde(ds As TORTERIODataSource, scheinnr As List(Of String), asText As Boolean, von As Date?, bis As Date?) As DataSet
            Return Universe(ds, "lfv_txt_T_LF_Kunde, lfv_txt_T_LF_Ort, lfv_txt_T_LF_AuftragVon, lfp_txt_T_LF_ScheinNR, lfv_txt_T_LF_RNr, lfp_txt_T_LF_Datum,
                lfp_txt_T_LF_BES_PosNR, Anzahl, lfp_txt_T_LF_BES_Einheit, lfp_txt_T_LF_BES_Beschreibung, lfv_txt_T_LF_AngebotNr",
                "LieferscheinUniversumKunde", "Lieferscheine_", String.Join(";", If(scheinnr, New List(Of String))), asText, von, bis)
        End Function

        Private Shared Function Universe(ds As TORTERIODataSource, columns As String, dataSetName As String, tableName As String, scheinnr As String, asText As Boolean, von As Date?, bis As Date?) As DataSet
            Dim dt = ds.RunQuery("select " & columns & " from Q_LFV_UNIVERSUM
                where lfp_txt_T_LF_ScheinNR in (select * from dbo.spSplitString(@nr, ';'))
                and (@von is null or lfp_txt_T_LF_Datum >= @von) and (@bis is null or lfp_txt_T_LF_Datum <= @bis)
                order by lfp_txt_T_LF_ScheinNR, lfp_txt_T_LF_BES_PosNR",
                ds.GetNewParameter("@nr", scheinnr), ds.GetNewParameter("@von", von), ds.GetNewParameter("@bis", bis))
            dt.TableName = tableName
            Dim result As New DataSet(dataSetName)
            result.Tables.Add(dt)
            Return If(asText, Report.Reports.AsText(result), result)
        End Function
    End Class
End Namespace
