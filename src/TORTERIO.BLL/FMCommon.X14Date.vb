Namespace Global.TORTERIO.BLL
    Partial Public Class FMCommon
        ''' <summary>
        ''' A date written with 14 digits, yyyyMMddHHmmss.
        ''' </summary>
        Public Shared Function FromX14Date(value As String) As Date
            Return Date.ParseExact(value, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
