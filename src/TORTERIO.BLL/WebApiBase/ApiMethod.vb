Imports System.Reflection

Namespace Global.TORTERIO.BLL.WebApiBase
    ''' <summary>
    ''' A web function with its attribute, its parameters and its security function.
    ''' </summary>
    Public Class ApiMethod
        Public ReadOnly Property Method As MethodInfo
        Public ReadOnly Property Attribute As WebFunction
        Public ReadOnly Property MethodParameters As New List(Of ApiMethodParameter)
        Public ReadOnly Property SecurityFunction As MethodInfo

        ''' <summary>
        ''' Parameters are added in declaration order, so the index in MethodParameters matches the
        ''' argument position that Invoke expects.
        ''' </summary>
        Public Sub New(method As MethodInfo, attribute As WebFunction)
            Me.Method = method
            Me.Attribute = attribute
            For Each p In method.GetParameters()
                MethodParameters.Add(New ApiMethodParameter(p))
            Next
            If Not String.IsNullOrEmpty(attribute.securityFuncName) Then
                ' Without securityFuncType, the security function is looked up on the class that
                ' declares the web function.
                Dim funcType = If(attribute.securityFuncType, method.DeclaringType)
                ' Only Shared methods count, whether public or not. First throws when no method
                ' has that name. With overloads, the one reflection lists first is taken.
                SecurityFunction = funcType.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).First(Function(m) m.Name = attribute.securityFuncName)
            End If
        End Sub

        Public ReadOnly Property FunctionName As String
            Get
                ' functionName defaults to "", so the method's own name is used unless the
                ' attribute gives another.
                Return If(String.IsNullOrEmpty(Attribute.functionName), Method.Name, Attribute.functionName)
            End Get
        End Property

        Public Function Invoke(params As Object()) As Object
            ' The target is Nothing because web functions are Shared. params must match the
            ' method's parameters in count and order.
            Return Method.Invoke(Nothing, params)
        End Function

        Public Function InvokeSecureFunction(params As Object()) As Boolean
            ' Call this only when securityFuncName was set; otherwise SecurityFunction stays
            ' Nothing. Its result is converted to Boolean with CBool.
            Return CBool(SecurityFunction.Invoke(Nothing, params))
        End Function

        ''' <summary>
        ''' All web functions of this assembly.
        ''' </summary>
        Public Shared Function GetAll() As List(Of ApiMethod)
            Dim result As New List(Of ApiMethod)
            ' Scans every type of the assembly that holds ApiMethod, on every call; nothing is
            ' cached. Only public Shared methods carrying WebFunction are collected.
            For Each t In GetType(ApiMethod).Assembly.GetTypes()
                For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                    Dim attr = m.GetCustomAttribute(Of WebFunction)()
                    If attr IsNot Nothing Then result.Add(New ApiMethod(m, attr))
                Next
            Next
            Return result
        End Function
    End Class

    Public Class ApiMethodParameter
        Public ReadOnly Property ParamInfo As ParameterInfo
        Public ReadOnly Property SecurityParameters As New List(Of Type)

        Public Sub New(paramInfo As ParameterInfo)
            Me.ParamInfo = paramInfo
            ' With inherit True, subclasses such as SecurableProjectID match too. The concrete
            ' attribute type is stored, so a caller can tell which kind of ID the parameter holds.
            For Each a In paramInfo.GetCustomAttributes(GetType(SecurableID), True)
                SecurityParameters.Add(a.GetType())
            Next
        End Sub

        Public ReadOnly Property IsDefaultParameter As Boolean
            Get
                Return IsParameterDefault(ParamInfo)
            End Get
        End Property

        Public ReadOnly Property IsNullable As Boolean
            Get
                ' True only for Nullable(Of T) value types; a reference-type parameter reports
                ' False even though it can hold Nothing.
                Return Nullable.GetUnderlyingType(ParamInfo.ParameterType) IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Parameters the runtime injects and never reads from the request.
        ''' </summary>
        Public Shared Function IsParameterDefault(param As ParameterInfo) As Boolean
            Dim t = param.ParameterType
            ' The data source and request types must match exactly. The three interfaces match any
            ' type that implements them.
            Return t Is GetType(XMLStructure.TORTERIODataSource) OrElse t Is GetType(TORTERIOWebRequest) OrElse
                IsTypeInterface(Of Secure.Interface.IUser)(t) OrElse IsTypeInterface(Of Secure.Interface.ISecurityProvider)(t) OrElse
                IsTypeInterface(Of Secure.Interface.IDoxInfrastructureContainer)(t)
        End Function

        Public Shared Function IsTypeInterface(Of T)(paramType As Type) As Boolean
            ' True when paramType is T itself or derives from or implements it.
            Return GetType(T).IsAssignableFrom(paramType)
        End Function
    End Class
End Namespace
