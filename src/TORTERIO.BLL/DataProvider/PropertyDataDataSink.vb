Imports Secure.Interface
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL.DataProvider
    ''' <summary>
    ''' One property of a room, listed under its category.
    ''' </summary>
    Public Class PropertyValue
        Public Property Category As String
        Public Property Name As String
        Public Property Value As Object
    End Class

    ''' <summary>
    ''' What Publish covers: the rooms on the current web plan of one project.
    ''' </summary>
    Public Class PropertyPublishSessionOptions
        Public ReadOnly Property DataSource As TORTERIODataSource
        Public ReadOnly Property Security As ISecurityProvider
        Public ReadOnly Property ProjectId As Integer

        Public Sub New(ds As TORTERIODataSource, security As ISecurityProvider, projectId As Integer)
            DataSource = ds
            Me.Security = security
            Me.ProjectId = projectId
        End Sub
    End Class

    ''' <summary>
    ''' A source of room properties: a query giving rows of RKV_ID, NAME and VALUE, all under one category.
    ''' </summary>
    Public MustInherit Class PropertyDataProvider
        Public MustOverride ReadOnly Property Category As String
        ''' <summary>
        ''' The property a room without data of this provider shows empty.
        ''' </summary>
        Public MustOverride ReadOnly Property DefaultName As String
        Public MustOverride ReadOnly Property Query As String
    End Class

    ''' <summary>
    ''' Collects the providers whose properties are published together.
    ''' </summary>
    Public Class PropertyDataDataSink
        Private ReadOnly m_Providers As New List(Of PropertyDataProvider)

        Public Sub AddProvider(provider As PropertyDataProvider)
            m_Providers.Add(provider)
        End Sub

        Public Function CreateSession() As PropertyPublishSession
            Return New PropertyPublishSession(m_Providers)
        End Function
    End Class

    Public Class PropertyPublishSession
        Private ReadOnly m_Providers As List(Of PropertyDataProvider)
        Private ReadOnly m_Published As New Dictionary(Of String, List(Of PropertyValue))
        Private m_Rooms As New List(Of String)

        Friend Sub New(providers As List(Of PropertyDataProvider))
            m_Providers = providers
        End Sub

        ''' <summary>
        ''' The properties of the rooms on the project's current web plan, by RKV ID, in provider order.
        ''' </summary>
        Public Function Publish(options As PropertyPublishSessionOptions) As Dictionary(Of String, List(Of PropertyValue))
            Dim ds = options.DataSource
            Const rooms As String = "select r.RKV_ID from rkv.QRR_RAUM r inner join Q_fmsProjectWebPlan wp on wp.DWG_NAME = r.DWG_NAME and wp.END_DATE is null where wp.ID = @projectId"
            If m_Providers.Count > 0 Then
                m_Rooms = ds.RunQuery(rooms, ds.GetNewParameter("@projectId", options.ProjectId)).Rows.Cast(Of DataRow).Select(Function(r) r("RKV_ID").ToString()).ToList()
            End If
            For Each provider In m_Providers
                Dim dt = ds.RunQuery("select p.RKV_ID, p.NAME, p.VALUE from (" & provider.Query & ") p where p.RKV_ID in (" & rooms & ")", ds.GetNewParameter("@projectId", options.ProjectId))
                For Each row As DataRow In dt.Rows
                    Dim rkvId = row("RKV_ID").ToString()
                    If Not m_Published.ContainsKey(rkvId) Then m_Published.Add(rkvId, New List(Of PropertyValue))
                    m_Published(rkvId).Add(New PropertyValue With {.Category = provider.Category, .Name = row("NAME").ToString(), .Value = If(IsDBNull(row("VALUE")), Nothing, row("VALUE"))})
                Next
            Next
            Return m_Published.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.ToList())
        End Function

        ''' <summary>
        ''' With showEmpty, an empty property for each published room and provider that gave the room nothing.
        ''' </summary>
        Public Function GetDefaultProperties(showEmpty As Boolean) As Dictionary(Of String, List(Of PropertyValue))
            Dim result As New Dictionary(Of String, List(Of PropertyValue))
            If Not showEmpty Then Return result
            For Each rkvId In m_Rooms
                Dim given = If(m_Published.ContainsKey(rkvId), m_Published(rkvId), New List(Of PropertyValue))
                Dim missing = m_Providers.Where(Function(p) Not given.Any(Function(v) v.Category = p.Category)).
                    Select(Function(p) New PropertyValue With {.Category = p.Category, .Name = p.DefaultName}).ToList()
                If missing.Count > 0 Then result.Add(rkvId, missing)
            Next
            Return result
        End Function
    End Class
End Namespace
