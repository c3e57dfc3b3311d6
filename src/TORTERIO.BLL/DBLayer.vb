Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Public Class DBLayer
        ''' <summary>
        ''' Removes the camera points listed more than once (the same POS_UID: a project can reach one drawing through
        ''' several of its web plans), keeping the first.
        ''' </summary>
        Public Shared Sub CleanCamPoints(ds As TORTERIODataSource, projectId As Integer, dt As DataTable)
            Dim seen As New HashSet(Of String)
            For Each row In dt.Select()
                If Not seen.Add(row("POS_UID").ToString()) Then row.Delete()
            Next
            dt.AcceptChanges()
        End Sub
    End Class
End Namespace
