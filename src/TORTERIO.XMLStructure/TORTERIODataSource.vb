Imports System.Configuration
Imports System.Data.Common

Namespace Global.TORTERIO.XMLStructure
    ''' <summary>
    ''' The product's database, through the ADO.NET provider named with the connection string "TORTERIO" in web.config.
    ''' A transaction keeps one connection open until it is committed or rolled back; one begun inside it joins it (the
    ''' outermost commit commits, a rollback rolls the whole back).
    ''' </summary>
    Public Class TORTERIODataSource
        Public Const ConnectionStringName As String = "TORTERIO"

        Private ReadOnly m_Factory As DbProviderFactory
        Private ReadOnly m_ConnectionString As String
        ''' <summary>
        ''' Set only between the outermost BeginTransaction and the matching commit or rollback, and
        ''' Nothing otherwise. While set, every Execute call uses this connection instead of opening
        ''' its own.
        ''' </summary>
        Private m_Connection As DbConnection
        Private m_Transaction As DbTransaction
        ''' <summary>
        ''' Nesting count of BeginTransaction calls that have not yet been committed. It is reset to
        ''' 0 by any rollback.
        ''' </summary>
        Private m_Depth As Integer

        Public Sub New()
            ' A missing "TORTERIO" entry leaves settings as Nothing, and the next line then
            ' throws. The entry's provider name must be registered with DbProviderFactories, or
            ' GetFactory throws.
            Dim settings = ConfigurationManager.ConnectionStrings(ConnectionStringName)
            m_Factory = DbProviderFactories.GetFactory(settings.ProviderName)
            m_ConnectionString = settings.ConnectionString
        End Sub

        Public Function GetNewParameter(name As String, value As Object) As DbParameter
            Dim p = m_Factory.CreateParameter()
            p.ParameterName = name
            ' Nothing becomes DBNull.Value, so the command sends SQL NULL rather than a parameter
            ' without a value.
            p.Value = If(value, DBNull.Value)
            Return p
        End Function

        ''' <summary>
        ''' Text SQL filled through the provider's data adapter. Execute decides the connection and
        ''' transaction, so inside a transaction the query sees its uncommitted changes.
        ''' </summary>
        Public Function RunQuery(sql As String, ParamArray params As DbParameter()) As DataTable
            Return Execute(sql, CommandType.Text, params,
                           Function(cmd)
                               Dim dt As New DataTable
                               Using adapter = m_Factory.CreateDataAdapter()
                                   adapter.SelectCommand = cmd
                                   adapter.Fill(dt)
                               End Using
                               Return dt
                           End Function)
        End Function

        ''' <summary>
        ''' The stored procedure's first result set is loaded through a data reader instead of an
        ''' adapter. The reader is closed before Execute disposes the command.
        ''' </summary>
        Public Function ExcecuteProcedureQuery(procedure As String, ParamArray params As DbParameter()) As DataTable
            Return Execute(procedure, CommandType.StoredProcedure, params,
                           Function(cmd)
                               Dim dt As New DataTable
                               Using reader = cmd.ExecuteReader()
                                   dt.Load(reader)
                               End Using
                               Return dt
                           End Function)
        End Function

        ''' <summary>
        ''' The first column of the first row, Nothing when there is no row.
        ''' </summary>
        Public Function GetValue(sql As String, ParamArray params As DbParameter()) As Object
            ' The whole result is loaded to take one cell, so the SQL should limit itself to the
            ' row it needs.
            Dim dt = RunQuery(sql, params)
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0), Nothing)
        End Function

        Public Function GetFirstRow(sql As String, ParamArray params As DbParameter()) As DataRow
            Dim dt = RunQuery(sql, params)
            Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
        End Function

        Public Function ExcecuteNonQuery(sql As String, ParamArray params As DbParameter()) As Integer
            Return Execute(sql, CommandType.Text, params, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' Trace: Begin (depth 1, connection opened, transaction begun), Begin (depth 2, nothing
        ''' else), Commit (depth 1, returns), Commit (depth 0, commits and closes). Only the first
        ''' Begin touches the database.
        ''' </summary>
        Public Sub BeginTransaction()
            m_Depth += 1
            If m_Depth > 1 Then Return
            m_Connection = OpenConnection()
            m_Transaction = m_Connection.BeginTransaction()
        End Sub

        Public Sub CommitTransaction()
            ' A commit with no open transaction does nothing and leaves m_Depth unchanged. After a
            ' rollback has ended the transaction, the outer commits that follow fall out here.
            If m_Transaction Is Nothing Then Return
            m_Depth -= 1
            If m_Depth > 0 Then Return
            m_Transaction.Commit()
            EndTransaction()
        End Sub

        Public Sub RollbackTransaction()
            If m_Transaction Is Nothing Then Return
            ' A rollback at any depth rolls back everything done since the outermost Begin.
            ' Through EndTransaction it also resets the depth to 0.
            m_Transaction.Rollback()
            EndTransaction()
        End Sub

        Private Sub EndTransaction()
            ' Clearing all state makes the next call open a fresh connection. The next
            ' BeginTransaction then starts a new outermost transaction.
            m_Depth = 0
            m_Connection.Dispose()
            m_Transaction = Nothing
            m_Connection = Nothing
        End Sub

        Private Function OpenConnection() As DbConnection
            Dim con = m_Factory.CreateConnection()
            con.ConnectionString = m_ConnectionString
            con.Open()
            Return con
        End Function

        Private Function Execute(Of T)(text As String, type As CommandType, params As DbParameter(), run As Func(Of DbCommand, T)) As T
            ' Outside a transaction each call opens its own connection, which the Finally block
            ' closes again. Inside one, the call shares the transaction's connection.
            Dim con = If(m_Connection, OpenConnection())
            Try
                Using cmd = con.CreateCommand()
                    cmd.CommandText = text
                    cmd.CommandType = type
                    cmd.Transaction = m_Transaction
                    If params IsNot Nothing Then cmd.Parameters.AddRange(params)
                    Dim result = run(cmd)
                    ' Detaches the caller's DbParameter objects from this command, so they can be
                    ' passed to a later call.
                    cmd.Parameters.Clear()
                    Return result
                End Using
            Finally
                ' Disposes only a connection opened for this call, never the transaction's
                ' connection.
                If m_Connection Is Nothing Then con.Dispose()
            End Try
        End Function
    End Class
End Namespace
