Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' The plan a 360° documentation is shown on: its project and the rooms elements are placed in, by default the
    ''' rooms (areas with an outline) of the drawing of the project's current web plan, read on first use.
    ''' </summary>
    Public Class Doku360Info
        Private m_DataSource As TORTERIODataSource
        Private m_Rooms As Dictionary(Of String, Baudoku.Room)

        Public Property IsWeb As Boolean
        Public Property ProjectID As Integer

        Public Sub SetDatasource(ds As TORTERIODataSource)
            m_DataSource = ds
        End Sub

        Public Sub SetRooms(rooms As Dictionary(Of String, Baudoku.Room))
            m_Rooms = rooms
        End Sub

        Public ReadOnly Property Rooms As Dictionary(Of String, Baudoku.Room)
            Get
                If m_Rooms Is Nothing AndAlso m_DataSource IsNot Nothing Then
                    m_Rooms = m_DataSource.RunQuery("select a.RKV_ID, a.GEOM_BIN from rkv.T_ITEMS_AREA a inner join fmsProjectWebPlan wp on wp.DWG_NAME = a.DWG_NAME
where wp.PROJECT_ID = @projectId and wp.END_DATE is null and a.END_DATE is null and a.RKV_ID is not null and a.GEOM_BIN is not null", m_DataSource.GetNewParameter("@projectId", ProjectID)).
                        Rows.Cast(Of DataRow).ToDictionary(Function(r) r("RKV_ID").ToString(), Function(r) New Baudoku.Room(r("RKV_ID").ToString(), FMWebPlan.PolygonFromOGC_WellKnownBinary(r("GEOM_BIN"))))
                End If
                Return m_Rooms
            End Get
        End Property
    End Class
End Namespace
