Namespace Global.TORTERIO.BLL.DataProvider
    ''' <summary>
    ''' Occupancy: the persons in a room in the version in stock.
    ''' </summary>
    Public Class BELDataProvider
        Inherits PropertyDataProvider

        Public Overrides ReadOnly Property Category As String = "Belegung"
        Public Overrides ReadOnly Property DefaultName As String = "Person"
        Public Overrides ReadOnly Property Query As String = "select b.RKV_ID, 'Person' as NAME, b.NAME as VALUE from T_FM_BELEGUNG b
inner join T_FM_VERSION v on b.VERS_ID = v.ID and v.Bestand <> 0"
    End Class

    ''' <summary>
    ''' Cost centres: the cost centres a room is charged to, with their percentage, in the version in stock.
    ''' </summary>
    Public Class KOSTDataProvider
        Inherits PropertyDataProvider

        Public Overrides ReadOnly Property Category As String = "Kostenstellen"
        Public Overrides ReadOnly Property DefaultName As String = "Kostenstelle"
        Public Overrides ReadOnly Property Query As String = "select k.RKV_ID, k.KOSTEN_ID as NAME, k.PROZENT as VALUE from T_FM_BELEGKOSTEN k
inner join T_FM_VERSION v on k.VERS_ID = v.ID and v.Bestand <> 0"
    End Class

    ''' <summary>
    ''' Area: a room's usage and size (m²).
    ''' </summary>
    Public Class FLDataProvider
        Inherits PropertyDataProvider

        Public Overrides ReadOnly Property Category As String = "Fläche"
        Public Overrides ReadOnly Property DefaultName As String = "Nutzung"
        Public Overrides ReadOnly Property Query As String = "select raumID as RKV_ID, 'Nutzung' as NAME, flaechennutzungText as VALUE from Q_WEB_ROOMLIST
union all select raumID, 'Fläche', convert(nvarchar(50), flaeche) from Q_WEB_ROOMLIST"
    End Class
End Namespace
