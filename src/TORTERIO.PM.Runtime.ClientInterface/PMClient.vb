Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.PM.Runtime.ClientInterface
    ''' <summary>
    ''' Raises events for the process manager, which picks up the rows of T_PM_EVENT in status New.
    ''' </summary>
    Public Class PMClient
        Public Const StatusNew As Integer = 0
        Public Const StatusAborted As Integer = 2

        ''' <summary>
        ''' Aborts the events of the same area, sub area and key that are still new, then adds the event with its data
        ''' as JSON.
        ''' </summary>
        Public Shared Sub CreateEventAbortExsisting(ds As TORTERIODataSource, bereich As String, subBereich As String, key As String, data As Object, userId As Integer)
            ds.ExcecuteNonQuery("update T_PM_EVENT set Status = @aborted where Bereich = @bereich and SubBereich = @sub and EventKey = @key and Status = @new",
                                ds.GetNewParameter("@aborted", StatusAborted), ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich), ds.GetNewParameter("@key", key), ds.GetNewParameter("@new", StatusNew))
            CreateEvent(ds, bereich, subBereich, key, data, userId)
        End Sub

        ''' <summary>
        ''' Adds an event with its data as JSON.
        ''' </summary>
        Public Shared Sub CreateEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, key As String, data As Object, userId As Integer)
            Dim iu As New BLL.InsertUpateManager(ds, "T_PM_EVENT")
            iu.AddDataParameter("Bereich", bereich)
            iu.AddDataParameter("SubBereich", subBereich)
            iu.AddDataParameter("EventKey", key)
            iu.AddDataParameter("Data", If(data Is Nothing, Nothing, Newtonsoft.Json.JsonConvert.SerializeObject(data)))
            iu.AddDataParameter("Status", StatusNew)
            iu.AddDataParameter("CRUID", userId)
            iu.AddDataParameter("CRDAT", Date.Now)
            iu.PerformInsert()
        End Sub
    End Class
End Namespace
