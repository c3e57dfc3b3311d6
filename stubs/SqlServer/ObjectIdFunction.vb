' Stand-in for SQL Server (SQLite-backed): OBJECT_ID(name), for a table or view named "[schema].[name]", "schema.name"
' or "name" (dbo; ISH_DOX is TORTERIO_DOX): 1 when the database holds it, else NULL.

Namespace SqlServerStandIn

    <SqliteFunction(Name:="object_id", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class ObjectIdFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If TSql.IsNull(args(0)) Then Return DBNull.Value
            Dim parts = CStr(args(0)).Split("."c).Select(Function(p) p.Trim("["c, "]"c, " "c)).ToArray()
            Dim schema = If(parts.Length > 1, parts(parts.Length - 2), "dbo")
            If schema.Equals("ISH_DOX", StringComparison.OrdinalIgnoreCase) Then schema = "TORTERIO_DOX"
            Using c As New SqliteCommand("SELECT 1 FROM INFORMATION_SCHEMA_TABLES WHERE TABLE_SCHEMA = @p0 AND TABLE_NAME = @p1", FunctionContext.Connection.Inner)
                c.Parameters.Add(New SqliteParameter("@p0", schema))
                c.Parameters.Add(New SqliteParameter("@p1", parts.Last()))
                Return If(c.ExecuteScalar() Is Nothing, DBNull.Value, CObj(1L))
            End Using
        End Function
    End Class

End Namespace
