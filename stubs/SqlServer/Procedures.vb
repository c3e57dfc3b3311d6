' Stand-in for SQL Server (SQLite-backed): the registry of stored procedures. A procedure is SQL text (T-SQL as the
' rewriter takes it, or SQLite SQL) run with the command's parameters; its last statement gives the result.
' Add a procedure in its own file:
'     Partial Public Class StandInProcedures
'         Private Shared ReadOnly spName As Boolean = Register("spName", "SELECT ... WHERE x = @param")
'     End Class

Namespace SqlServerStandIn

    Partial Public Class StandInProcedures
        Private Shared _all As Dictionary(Of String, String)

        ''' <summary>Adds (or replaces) a procedure; the name is compared case-insensitively, without schema.</summary>
        Public Shared Function Register(name As String, sql As String) As Boolean
            If _all Is Nothing Then _all = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            _all(name) = sql
            Return True
        End Function

        ''' <summary>The text of a procedure named like "[dbo].[spName]", "rkv.spName" or "spName".</summary>
        Public Shared Function Find(name As String) As String
            Dim key = name.Substring(name.LastIndexOf("."c) + 1).Trim("["c, "]"c, " "c)
            If _all Is Nothing OrElse Not _all.ContainsKey(key) Then Throw New InvalidOperationException($"Could not find stored procedure '{name}'.")
            Return _all(key)
        End Function
    End Class

End Namespace
