' Stand-in for SQL Server (SQLite-backed): the ADO.NET provider factory (invariant name "SqlServerStandIn",
' registered under system.data/DbProviderFactories) with its parameter, parameter collection, transaction and data adapter.

Namespace SqlServerStandIn

    Public NotInheritable Class SqlServerStandInFactory
        Inherits DbProviderFactory

        Public Shared ReadOnly Instance As New SqlServerStandInFactory

        Public Overrides Function CreateConnection() As DbConnection
            Return New SqlServerStandInConnection
        End Function

        Public Overrides Function CreateCommand() As DbCommand
            Return New SqlServerStandInCommand
        End Function

        Public Overrides Function CreateParameter() As DbParameter
            Return New SqlServerStandInParameter
        End Function

        Public Overrides Function CreateDataAdapter() As DbDataAdapter
            Return New SqlServerStandInDataAdapter
        End Function
    End Class

    Public Class SqlServerStandInDataAdapter
        Inherits DbDataAdapter
    End Class

    ''' <summary>
    ''' Dispose is not overridden, and DbTransaction's own Dispose does nothing, so disposing this
    ''' wrapper without calling Commit leaves the SQLite transaction open; SqlTransaction rolls back
    ''' an uncommitted transaction on Dispose.
    ''' </summary>
    Public Class SqlServerStandInTransaction
        Inherits DbTransaction

        Private ReadOnly _connection As SqlServerStandInConnection
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(connection As SqlServerStandInConnection, inner As SqliteTransaction)
            _connection = connection
            Me.Inner = inner
        End Sub

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Inner.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            Inner.Commit()
        End Sub

        Public Overrides Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    Public Class SqlServerStandInParameter
        Inherits DbParameter

        ''' <summary>
        ''' Unlike SqlParameter, setting Value infers neither DbType nor Size here, so DbType stays
        ''' at its default, AnsiString, until it is set.
        ''' </summary>
        Public Overrides Property DbType As DbType
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Size As Integer
        Public Overrides Property Value As Object

        ''' <summary>
        ''' This body is empty, so the DbType set earlier stays; SqlParameter's ResetDbType makes
        ''' the type follow Value again.
        ''' </summary>
        Public Overrides Sub ResetDbType()
        End Sub
    End Class

    Public Class SqlServerStandInParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly _items As New List(Of DbParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return _items
            End Get
        End Property

        Public Overrides Function Add(value As Object) As Integer
            _items.Add(DirectCast(value, DbParameter))
            Return _items.Count - 1
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each v In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            _items.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return _items.Contains(DirectCast(value, DbParameter))
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            DirectCast(_items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _items.GetEnumerator()
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return _items.IndexOf(DirectCast(value, DbParameter))
        End Function

        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return _items.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            _items.Insert(index, DirectCast(value, DbParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            _items.Remove(DirectCast(value, DbParameter))
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            _items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return _items(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return _items(IndexOf(parameterName))
        End Function

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            _items(index) = value
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            _items(IndexOf(parameterName)) = value
        End Sub
    End Class

End Namespace
