Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMCommon
        ''' <summary>
        ''' The e-mail address of the person with this personnel number (staff directory T_telvz_vwMitarbeiterErw);
        ''' when there is none, defaultValue, or an error with throwIfMissing.
        ''' </summary>
        Public Shared Function GetEmailFromPNR(ds As TORTERIODataSource, pnr As String, throwIfMissing As Boolean, defaultValue As String) As String
            Dim mail = CStr(ds.GetValue("select Email from T_telvz_vwMitarbeiterErw where Id = @pnr and Email <> ''", ds.GetNewParameter("@pnr", pnr)))
            If mail Is Nothing AndAlso throwIfMissing Then Throw New ArgumentException("No e-mail address for personnel number " & pnr)
            Return If(mail, defaultValue)
        End Function
    End Class
End Namespace
