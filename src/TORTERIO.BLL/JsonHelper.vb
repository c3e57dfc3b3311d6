Namespace Global.TORTERIO.BLL
    Public Class JsonHelper
        ''' <summary>
        ''' A value as the text of a JSON string, escaped, without the enclosing quotes.
        ''' </summary>
        Public Shared Function SerializeObject(value As Object) As String
            Dim quoted = Newtonsoft.Json.JsonConvert.ToString(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            Return quoted.Substring(1, quoted.Length - 2)
        End Function
    End Class
End Namespace
