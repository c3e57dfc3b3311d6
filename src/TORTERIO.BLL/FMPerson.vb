Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Persons (T_FMS_Person): personnel number, name, the token of their web links, the end of their validity.
    ''' </summary>
    Public Class FMPerson
        ''' <summary>
        ''' The personnel number of the person a web link token belongs to; Nothing when none.
        ''' </summary>
        Public Shared Function GetPNRFromGuid(ds As TORTERIODataSource, token As Guid) As String
            Return CStr(ds.GetValue("select PNR from T_FMS_Person where UID = @token", ds.GetNewParameter("@token", token)))
        End Function

        ''' <summary>
        ''' Whether the person's validity has ended.
        ''' </summary>
        Public Shared Function GetPersonAbgelaufen(ds As TORTERIODataSource, pnr As String) As Boolean
            Return ds.GetValue("select PNR from T_FMS_Person where PNR = @pnr and GueltigBis < @now", ds.GetNewParameter("@pnr", pnr), ds.GetNewParameter("@now", Date.Now)) IsNot Nothing
        End Function

        ''' <summary>The name of the user with this ID; Nothing when there is none.</summary>
        Public Shared Function GetUserNameFromID(ds As TORTERIODataSource, id As Integer) As String
            Return ds.GetValue("select Name from ixUser where Id = @id", ds.GetNewParameter("@id", id))
        End Function
    End Class
End Namespace
