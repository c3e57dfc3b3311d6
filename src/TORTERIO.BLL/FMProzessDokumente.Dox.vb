Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMProzessDokumente
        ''' <summary>
        ''' The contracts for a choice list, filtered (flags, HID, dates, ids): a first row with the empty choice's text
        ''' and no AutoID, then the contracts. No contracts are kept here: the list holds the empty choice alone.
        ''' </summary>
        Public Shared Function GetVertraege(ds As TORTERIODataSource, emptyChoiceText As String, ParamArray filters As Object()) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("AutoID", GetType(Integer))
            dt.Columns.Add("Bezeichnung", GetType(String))
            dt.Columns.Add("rkvid", GetType(String))
            dt.Columns.Add("reportid", GetType(Integer))
            dt.Rows.Add(DBNull.Value, emptyChoiceText, DBNull.Value, DBNull.Value)
            Return dt
        End Function

        ''' <summary>
        ''' The documents of a process document (module, RKV id, key type, report). No document store is kept here: the
        ''' list is empty.
        ''' </summary>
        Public Shared Function GetDokumente(ds As TORTERIODataSource, moduleId As Integer, rkvId As String, keyType As Integer, reportId As Object) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("DocId", GetType(Integer))
            Return dt
        End Function
    End Class
End Namespace
