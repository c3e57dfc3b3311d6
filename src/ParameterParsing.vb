' Converts between request parameter strings and .NET values for web API methods. Deserialize
' picks a target type from the parameter metadata and hands the string to the simple, list or
' complex type handler. Serialize turns a return value into a string, checking JSON strings,
' DataTables and DataRows before the generic handlers.
Imports TORTERIO.BLL
Imports TORTERIO.BLL.WebApiBase.WebFunction

Imports TORTERIO.BLL.WebApiBase

Public Class ParameterParsing
    Public Shared Function Deserialize(ByRef result As Object, param As String, apiParam As ApiMethodParameter, requestMethod As RequestTypes) As Boolean
        Dim targetType = apiParam.ParamInfo.ParameterType
        If apiParam.IsNullable Then
            ' In Visual Basic a string compared with Nothing is also equal to "", so Nothing, an
            ' empty string or the literal "null" all give Nothing for a nullable parameter.
            If param = Nothing OrElse param = "null" Then
                result = Nothing
                Return True
            End If
            targetType = Nullable.GetUnderlyingType(targetType)
        End If
        ' The type checks below and the simple handler see the enum's underlying integral type,
        ' not the enum type itself.
        If targetType.IsEnum Then
            targetType = targetType.GetEnumUnderlyingType
        End If
        If SimpleTypeHandler.CanHandle(targetType) Then
            Return SimpleTypeHandler.Deserialize(result, param, targetType)
        ElseIf ListTypeHandler.CanHandle(targetType) Then
            Return ListTypeHandler.Deserialize(result, param, apiParam.ParamInfo, requestMethod)
        Else
            Return ComplexTypeHandler.Deserialize(result, param, apiParam.ParamInfo)
        End If
    End Function


    Public Shared Function Serialize(data As Object) As String

        If data Is Nothing Then
            Return ""
        ElseIf TypeOf data Is JsonString Then
            Return data.ToString
        ElseIf TypeOf data Is DataTable Then
            ' The table is wrapped as {"table": ...} instead of being returned bare, unlike a
            ' single DataRow.
            Return "{""table"":" & Newtonsoft.Json.JsonConvert.SerializeObject(FMWebLayer.PrepareDataTable(DirectCast(data, DataTable))) & "}"
        ElseIf TypeOf data Is DataRow Then
            Return Newtonsoft.Json.JsonConvert.SerializeObject(FMWebLayer.PrepareDataRow(DirectCast(data, DataRow)))
        ElseIf SimpleTypeHandler.CanHandle(data.GetType) Then
            Return SimpleTypeHandler.Serialize(data)
        Else
            Return ComplexTypeHandler.Serialize(data)
        End If

    End Function


End Class
