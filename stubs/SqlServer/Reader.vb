' Stand-in for SQL Server (SQLite-backed): the data reader. It passes the SQLite reader through, except that its
' schema table carries no key, unique, not-null or length information unless CommandBehavior.KeyInfo asks for it,
' as SqlClient's does; DataTable.Load would otherwise merge rows by a base table's key and refuse NULLs of outer joins.
' Text in the stand-in's date layout from an expression column (no declared type) comes back as DateTime, an integer
' that fits as Int32 (SQL Server types integer expressions such as isnull(intColumn, -1) or count(*) int).
' Computed columns that SQL Server types bit (SqlRewriter.BitColumns) come back Boolean.

Namespace SqlServerStandIn

    Public Class SqlServerStandInDataReader
        Inherits DbDataReader

        Private ReadOnly _inner As SqliteDataReader
        Private ReadOnly _keyInfo As Boolean
        Private ReadOnly _bits As New HashSet(Of Integer)

        Friend Sub New(inner As SqliteDataReader, behavior As CommandBehavior, Optional bitColumns As ICollection(Of String) = Nothing)
            _inner = inner
            _keyInfo = behavior.HasFlag(CommandBehavior.KeyInfo)
            For i = 0 To If(bitColumns Is Nothing OrElse inner.IsClosed, 0, inner.FieldCount) - 1
                If bitColumns.Contains(inner.GetName(i)) Then _bits.Add(i)
            Next
        End Sub

        Public Overrides Function GetSchemaTable() As DataTable
            Dim table = _inner.GetSchemaTable()
            If Not _keyInfo Then
                For Each row As DataRow In table.Rows
                    row("IsKey") = False
                    row("IsUnique") = False
                    row("AllowDBNull") = True
                    row("ColumnSize") = -1
                Next
            End If
            For Each i In _bits
                table.Rows(i)("DataType") = GetType(Boolean)
            Next
            Return table
        End Function

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return _inner.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return _inner.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return _inner.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return _inner.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return _inner.RecordsAffected
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Sub Close()
            _inner.Close()
        End Sub

        Public Overrides Function Read() As Boolean
            Return _inner.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return _inner.NextResult()
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

        Public Overrides Function GetName(ordinal As Integer) As String
            Return _inner.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(name As String) As Integer
            Return _inner.GetOrdinal(name)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return _inner.GetDataTypeName(ordinal)
        End Function

        ''' <summary>
        ''' For text columns, the answer depends on whether the current row's value parses as a
        ''' date, so it can differ between rows; SqlDataReader takes field types from the result's
        ''' metadata alone.
        ''' </summary>
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            If _bits.Contains(ordinal) Then Return GetType(Boolean)
            Dim t = _inner.GetFieldType(ordinal)
            ' An expression column reports Integer even when a row holds a value beyond the Int32
            ' range, and for that row GetValue returns Long; with SqlDataReader, GetValue matches
            ' GetFieldType.
            If t Is GetType(Long) AndAlso _inner.GetDataTypeName(ordinal) = "" Then Return GetType(Integer)
            Return If(t Is GetType(String) AndAlso TypeOf GetValue(ordinal) Is Date, GetType(Date), t)
        End Function

        ''' <summary>The value; text in the stand-in's date layout from a column without declared type (an expression such
        ''' as isnull(a.CRDAT, b.CRDAT)) is a DateTime, an integer Int32, as SQL Server gives them.</summary>
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Dim v = _inner.GetValue(ordinal)
            Dim d As Date
            If _bits.Contains(ordinal) AndAlso TypeOf v Is Long Then Return CLng(v) <> 0
            If TypeOf v Is String AndAlso _inner.GetDataTypeName(ordinal) = "" AndAlso Date.TryParseExact(CStr(v), TSql.DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If TypeOf v Is Long AndAlso _inner.GetDataTypeName(ordinal) = "" AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
            Return v
        End Function

        Public Overrides Function GetValues(values As Object()) As Integer
            Dim n = Math.Min(values.Length, FieldCount)
            For i = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return _inner.IsDBNull(ordinal)
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return _inner.GetBoolean(ordinal)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return _inner.GetByte(ordinal)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long
            Return _inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return _inner.GetChar(ordinal)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long
            Return _inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return _inner.GetDateTime(ordinal)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return _inner.GetDecimal(ordinal)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return _inner.GetDouble(ordinal)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return _inner.GetFloat(ordinal)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return _inner.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return _inner.GetInt16(ordinal)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return _inner.GetInt32(ordinal)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return _inner.GetInt64(ordinal)
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return _inner.GetString(ordinal)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
