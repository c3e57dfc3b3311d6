' Stand-in for SQL Server (SQLite-backed): rkv.GetAttValue(attributes, key), the value of one attribute of an RKV
' element's attribute text "KEY1:value1;KEY2:value2" (key given with its colon, compared in any case): the text after
' the key up to the next ';' or line break; NULL when the key is missing.

Namespace SqlServerStandIn

    <SqliteFunction(Name:="GetAttValue", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class GetAttValueFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If TSql.IsNull(args(0)) OrElse TSql.IsNull(args(1)) Then Return DBNull.Value
            Dim m = Regex.Match(CStr(args(0)), "(?:^|[;\r\n])\s*" & Regex.Escape(CStr(args(1))) & "([^;\r\n]*)", RegexOptions.IgnoreCase)
            Return If(m.Success, CObj(m.Groups(1).Value.Trim()), DBNull.Value)
        End Function
    End Class

End Namespace
