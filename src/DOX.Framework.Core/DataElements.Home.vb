Imports TORTERIO.XMLStructure

Namespace Global.DOX.Framework.Core
    Partial Public Class DataElements
        ''' <summary>
        ''' The DOX element (TORTERIO_DOX.PIDX) with exactly that HID, Nothing when there is none. The callers pass ""
        ''' as language.
        ''' </summary>
        Public Shared Function SelectElement(ds As TORTERIODataSource, hid As HID, language As String) As PIDXEntry
            Dim row = ds.GetFirstRow("select UID, HID, NAME from TORTERIO_DOX.PIDX where HID = @hid", ds.GetNewParameter("@hid", hid.Value))
            Return If(row Is Nothing, Nothing, New PIDXEntry(row))
        End Function
    End Class
End Namespace
