Imports System.Data.Common
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Builds a parameterised INSERT or UPDATE of one table from the columns given.
    ''' </summary>
    Public Class InsertUpateManager
        ''' <summary>
        ''' Only the data source given at construction creates parameters here, and every statement
        ''' below runs on it.
        ''' </summary>
        Private ReadOnly m_DataSource As TORTERIODataSource
        Private ReadOnly m_Table As String
        Private ReadOnly m_Columns As New List(Of String)
        ''' <summary>
        ''' Holds data and where parameters together, in the order they were added, and both
        ''' PerformInsert and PerformUpdate hand over the whole list.
        ''' </summary>
        Private ReadOnly m_Params As New List(Of DbParameter)
        Private ReadOnly m_Where As New List(Of String)

        Public Sub New(ds As TORTERIODataSource, table As String)
            m_DataSource = ds
            m_Table = table
        End Sub

        Public Sub AddDataParameter(column As String, value As Object)
            m_Columns.Add(column)
            ' The name is @p plus the column's position, e.g. the third column gets @p2, the same
            ' name PerformInsert and PerformUpdate rebuild from that position.
            m_Params.Add(m_DataSource.GetNewParameter("@p" & (m_Columns.Count - 1), value))
        End Sub

        Public Sub AddWhereParameter(column As String, value As Object)
            ' The condition uses the count before the add, and the parameter below the count after
            ' it minus one, so both get the same name: the first condition is "col = @w0" with
            ' @w0.
            m_Where.Add($"{column} = @w{m_Where.Count}")
            m_Params.Add(m_DataSource.GetNewParameter("@w" & (m_Where.Count - 1), value))
        End Sub

        Public Function PerformInsert() As Integer
            Dim names = m_Columns.Select(Function(c, i) $"@p{i}")
            Return m_DataSource.ExcecuteNonQuery($"insert into {m_Table} ({String.Join(", ", m_Columns)}) values ({String.Join(", ", names)})", m_Params.ToArray)
        End Function

        ''' <summary>
        ''' The highest value of a column of the table (the id the last insert got).
        ''' </summary>
        Public Function SelectMaxId(column As String) As Integer
            Return CInt(m_DataSource.GetValue($"select max({column}) from {m_Table}"))
        End Function

        Public Function PerformUpdate() As Integer
            ' Each column is set to its own @p parameter, in the order AddDataParameter was
            ' called, and all where conditions must hold.
            Dim sets = m_Columns.Select(Function(c, i) $"{c} = @p{i}")
            Return m_DataSource.ExcecuteNonQuery($"update {m_Table} set {String.Join(", ", sets)} where {String.Join(" and ", m_Where)}", m_Params.ToArray)
        End Function
    End Class
End Namespace
