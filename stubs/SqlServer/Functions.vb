' Stand-in for SQL Server (SQLite-backed): the T-SQL built-in functions SQLite lacks, as SQLite functions.
' Every SqliteFunction subclass with a SqliteFunction attribute in this assembly is registered (by the connection's
' shared constructor) and bound on every open; a schema prefix in SQL (rkv.F(...)) is dropped by the rewriter.
' Add a function: a new class like these, in this file or its own file.

Namespace SqlServerStandIn

    ''' <summary>Value conversions shared by the functions: dates are text "yyyy-MM-dd HH:mm:ss.fff".</summary>
    Public Module TSql
        Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
        Private ReadOnly Styles As New Dictionary(Of Integer, String) From {{104, "dd.MM.yyyy"}, {108, "HH:mm:ss"}, {120, "yyyy-MM-dd HH:mm:ss"}}
        ''' <summary>What a known style reads: its parts in its order, one or two digits each, with or without a time.</summary>
        Private ReadOnly StyleInputs As New Dictionary(Of Integer, String()) From {{104, {"d.M.yyyy", "d.M.yyyy H:m:s", "d.M.yyyy H:m"}}, {108, {"H:m:s", "H:m"}}, {120, {"yyyy-M-d H:m:s", "yyyy-M-d H:m", "yyyy-M-d"}}}
        ''' <summary>A value that is a date already (as stored, or ISO), which converts whatever the style.</summary>
        Private ReadOnly DateValues As String() = {DateFormat, "yyyy-M-d H:m:s", "yyyy-M-d H:m", "yyyy-M-d", "s"}
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Public Function IsNull(v As Object) As Boolean
            Return v Is Nothing OrElse IsDBNull(v)
        End Function

        Public Function ParseDate(v As Object, style As Integer) As Date
            Dim s = CStr(v).Trim()
            Dim d As Date
            If Not StyleInputs.ContainsKey(style) Then Return Date.Parse(s, Inv)
            If Date.TryParseExact(s, DateValues, Inv, DateTimeStyles.None, d) Then Return d
            Return Date.ParseExact(s, StyleInputs(style), Inv, DateTimeStyles.None)
        End Function

        ''' <summary>CONVERT(type, value[, style]) and CAST(value AS type).</summary>
        Public Function ConvertTo(typeName As String, v As Object, style As Integer) As Object
            If IsNull(v) Then Return DBNull.Value
            Select Case Regex.Match(typeName.ToLowerInvariant(), "^\w+").Value
                Case "int", "bigint", "smallint", "tinyint"
                    ' A string with a fraction such as '1.5' gives 2 here, because CLng rounds the
                    ' parsed decimal, where SQL Server fails to convert it; numbers are cut toward
                    ' zero in both.
                    Return If(TypeOf v Is String, CLng(Decimal.Parse(CStr(v).Trim(), Inv)), CLng(Math.Truncate(CDbl(v))))
                Case "bit"
                    Return If(TypeOf v Is String, If(CStr(v).Trim().ToLowerInvariant() = "true" OrElse (IsNumeric(v) AndAlso CDbl(v) <> 0), 1L, 0L), If(CDbl(v) <> 0, 1L, 0L))
                Case "float", "real", "decimal", "numeric", "money", "smallmoney"
                    Return If(TypeOf v Is String, Double.Parse(CStr(v).Trim(), Inv), CDbl(v))
                Case "date", "datetime", "smalldatetime", "datetime2"
                    Dim d = ParseDate(v, style)
                    Return If(typeName.ToLowerInvariant() = "date", d.Date, d).ToString(DateFormat, Inv)
                Case "uniqueidentifier"
                    If TypeOf v Is Byte() Then Return New Guid(DirectCast(v, Byte())).ToString()
                    Return If(TypeOf v Is String, New Guid(CStr(v)), Guid.Empty).ToString()
                Case Else
                    Dim d As Date
                    If TypeOf v Is String AndAlso Styles.ContainsKey(style) AndAlso Date.TryParse(CStr(v), Inv, DateTimeStyles.None, d) Then Return d.ToString(Styles(style), Inv)
                    ' A length such as varchar(3) is ignored, so 'abcdef' stays whole here, where
                    ' SQL Server cuts it to 'abc'.
                    Return Convert.ToString(v, Inv)
            End Select
        End Function

        Public Function Arg(args As Object(), i As Integer, fallback As Object) As Object
            Return If(args.Length > i AndAlso Not IsNull(args(i)), args(i), fallback)
        End Function
    End Module

    <SqliteFunction(Name:="tsql_convert", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class ConvertFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            Return ConvertTo(CStr(args(0)), args(1), CInt(Arg(args, 2, 0)))
        End Function
    End Class

    <SqliteFunction(Name:="format", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FormatFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            Dim culture = New CultureInfo(CStr(Arg(args, 2, "")))
            ' A string is read as a date here, since dates are stored as text, where SQL Server's
            ' FORMAT rejects a string argument; without a culture argument the invariant culture
            ' is used, not the session's language.
            If TypeOf args(0) Is String Then Return ParseDate(args(0), 0).ToString(CStr(args(1)), culture)
            Return CDec(args(0)).ToString(CStr(args(1)), culture)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_xmlvalue", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class XmlValueFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(CStr(args(0)))
            Dim node = doc.SelectSingleNode(CStr(args(1)))
            Return If(node Is Nothing, DBNull.Value, ConvertTo(CStr(args(2)), node.InnerText, 0))
        End Function
    End Class

    ''' <summary>The list of dbo.spSplitString as a JSON array, for json_each.</summary>
    <SqliteFunction(Name:="tsql_splitjson", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class SplitJsonFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If IsNull(args(0)) Then Return "[]"
            Dim parts = CStr(args(0)).Split({CStr(args(1))}, StringSplitOptions.None)
            Return "[" & String.Join(",", parts.Select(Function(p) """" & Regex.Replace(p, "[""\\\x00-\x1f]", Function(m) "\u" & AscW(m.Value).ToString("x4")) & """")) & "]"
        End Function
    End Class

    <SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class GetDateFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            ' Local time as text in DateFormat, where GETDATE gives a datetime value.
            Return Date.Now.ToString(DateFormat, CultureInfo.InvariantCulture)
        End Function
    End Class

    <SqliteFunction(Name:="newid", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class NewIdFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            Return Guid.NewGuid().ToString()
        End Function
    End Class

    <SqliteFunction(Name:="charindex", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class CharIndexFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim start = Math.Max(CInt(Arg(args, 2, 1)), 1) - 1
            Dim s = CStr(args(1))
            ' The search ignores case whatever the collation, where SQL Server lets the collation
            ' decide.
            Return If(start > s.Length, 0L, CLng(s.IndexOf(CStr(args(0)), start, StringComparison.OrdinalIgnoreCase) + 1))
        End Function
    End Class

    <SqliteFunction(Name:="reverse", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class ReverseFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            Return If(IsNull(args(0)), DBNull.Value, CObj(New String(CStr(args(0)).Reverse().ToArray())))
        End Function
    End Class

    <SqliteFunction(Name:="len", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class LenFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            Return If(IsNull(args(0)), DBNull.Value, CObj(CLng(CStr(args(0)).TrimEnd(" "c).Length)))
        End Function
    End Class

    <SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class LeftFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim s = CStr(args(0))
            Return s.Substring(0, Math.Min(s.Length, CInt(args(1))))
        End Function
    End Class

    <SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class RightFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim s = CStr(args(0))
            Return s.Substring(s.Length - Math.Min(s.Length, CInt(args(1))))
        End Function
    End Class

    <SqliteFunction(Name:="concat", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class ConcatFunction : Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            Return String.Concat(args.Select(Function(a) If(IsNull(a), "", Convert.ToString(a, CultureInfo.InvariantCulture))))
        End Function
    End Class

End Namespace
