Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Public Class FMCommon
        ''' <summary>
        ''' A date written with 14 digits, yyyyMMddHHmmss.
        ''' </summary>
        Public Shared Function FromX14Date(value As String) As Date
            Return Date.ParseExact(value, "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Whether the database holds a table, view or other object of that name ("[schema].[name]" or "name").
        ''' </summary>
        Public Shared Function ExistsDbObject(ds As TORTERIODataSource, name As String) As Boolean
            Dim id = ds.GetValue("select OBJECT_ID(@name)", ds.GetNewParameter("@name", name))
            Return id IsNot Nothing AndAlso Not IsDBNull(id)
        End Function

        ''' <summary>
        ''' The texts an installation sets for a module (T_FM_MODUL_TEXT), by text name, e.g. "HeaderUeberschrift".
        ''' </summary>
        Public Shared Function GetIndividuelleModulText(ds As TORTERIODataSource, modul As String) As Dictionary(Of String, String)
            Return ds.RunQuery("select Name, Text from T_FM_MODUL_TEXT where Modul = @modul", ds.GetNewParameter("@modul", modul)).Rows.Cast(Of DataRow).
                ToDictionary(Function(r) r("Name").ToString(), Function(r) r("Text").ToString())
        End Function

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
