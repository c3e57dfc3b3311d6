Imports System.Globalization
Imports System.Reflection
Imports Newtonsoft.Json

Namespace Global.TORTERIO.BLL.WebApiBase
    ''' <summary>
    ''' Primitives, String, Date, Guid, Decimal and TimeSpan, read from their invariant text.
    ''' </summary>
    Public Class SimpleTypeHandler
        Public Shared Function CanHandle(t As Type) As Boolean
            ' IsPrimitive covers Boolean, the integer and floating types and Char, but not
            ' Decimal, which is listed separately. Nullable(Of T) and enums are not handled here.
            Return t.IsPrimitive OrElse t Is GetType(String) OrElse t Is GetType(Date) OrElse t Is GetType(Guid) OrElse
                t Is GetType(Decimal) OrElse t Is GetType(TimeSpan)
        End Function

        ''' <summary>
        ''' Returns False on bad text instead of throwing. result is assigned only once parsing has
        ''' succeeded, so on failure it keeps its earlier value.
        ''' </summary>
        Public Shared Function Deserialize(ByRef result As Object, param As String, t As Type) As Boolean
            Try
                If t Is GetType(String) Then
                    result = param
                ElseIf t Is GetType(Guid) Then
                    result = Guid.Parse(param)
                ElseIf t Is GetType(TimeSpan) Then
                    ' The invariant culture reads "1.02:03:04" as 1 day, 2 h, 3 min and 4 s on any
                    ' server.
                    result = TimeSpan.Parse(param, CultureInfo.InvariantCulture)
                Else
                    ' Example: "300" for Byte raises OverflowException and returns False, while
                    ' "42" gives 42.
                    result = Convert.ChangeType(param, t, CultureInfo.InvariantCulture)
                End If
                Return True
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentNullException OrElse TypeOf ex Is InvalidCastException
                Return False
            End Try
        End Function

        Public Shared Function Serialize(data As Object) As String
            Return JsonConvert.SerializeObject(data)
        End Function
    End Class

    ''' <summary>
    ''' List(Of T): a JSON array, or for GET also a comma-separated value.
    ''' </summary>
    Public Class ListTypeHandler
        Public Shared Function CanHandle(t As Type) As Boolean
            ' Only List(Of T) itself matches; arrays, IList and subclasses of List do not.
            Return t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(List(Of))
        End Function

        Public Shared Function Deserialize(ByRef result As Object, param As String, paramInfo As ParameterInfo, requestMethod As WebFunction.RequestTypes) As Boolean
            Dim listType = paramInfo.ParameterType
            ' Text starting with "[" is read as JSON for any request type.
            If param.TrimStart().StartsWith("[") Then
                Return ComplexTypeHandler.Deserialize(result, param, paramInfo)
            End If
            ' Comma-separated values are accepted only for GET.
            If requestMethod <> WebFunction.RequestTypes.GET Then Return False
            Dim itemType = listType.GetGenericArguments()(0)
            Dim list = CType(Activator.CreateInstance(listType), IList)
            ' Example: "1, 2,3" for List(Of Integer) gives 1, 2 and 3. One bad part, as in "1,x",
            ' fails the whole list. An empty string gives one empty part: that fails for Integer
            ' but yields one empty string for List(Of String). Strings containing commas cannot be
            ' passed this way.
            For Each part In param.Split(","c)
                Dim item As Object = Nothing
                If Not SimpleTypeHandler.Deserialize(item, part.Trim(), itemType) Then Return False
                list.Add(item)
            Next
            result = list
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Any other type, read as JSON.
    ''' </summary>
    Public Class ComplexTypeHandler
        Public Shared Function Deserialize(ByRef result As Object, param As String, paramInfo As ParameterInfo) As Boolean
            Try
                ' Only JsonException is turned into False; other exceptions propagate.
                result = JsonConvert.DeserializeObject(param, paramInfo.ParameterType)
                Return True
            Catch ex As JsonException
                Return False
            End Try
        End Function

        Public Shared Function Serialize(data As Object) As String
            ' Uses Json.NET with its default settings.
            Return JsonConvert.SerializeObject(data)
        End Function
    End Class
End Namespace
