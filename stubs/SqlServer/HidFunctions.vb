' Stand-in for SQL Server (SQLite-backed): torterio_dox.gethidpart(hid, start, count), the parts of a DOX HID (parts
' separated by '-', counted from 0): count parts from part start on, joined by '-'; NULL when the HID has no part start.

Namespace SqlServerStandIn

    <SqliteFunction(Name:="gethidpart", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class GetHidPartFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If TSql.IsNull(args(0)) Then Return DBNull.Value
            Dim parts = CStr(args(0)).Split("-"c)
            Dim start = CInt(args(1))
            If start >= parts.Length Then Return DBNull.Value
            Return String.Join("-", parts.Skip(start).Take(CInt(args(2))))
        End Function
    End Class

End Namespace
