Namespace Global.TORTERIO.BLL.Extensions
    Public Module DictionaryExtensions
        ''' <summary>
        ''' Adds (or sets) each column of the row with its value as text.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Sub FromDataRow(dict As Dictionary(Of String, String), row As DataRow)
            For Each col As DataColumn In row.Table.Columns
                dict(col.ColumnName) = row(col).ToString()
            Next
        End Sub
    End Module
End Namespace
