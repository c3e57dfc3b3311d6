Imports TORTERIO.XMLStructure

Namespace Global.DOX.Framework.Core
    Public Class DataElements
        ''' <summary>
        ''' The DOX elements with these UIDs, by UID text. The callers pass "" as language.
        ''' </summary>
        Public Shared Function SelectElements(ds As TORTERIODataSource, uids As List(Of String), language As String) As Dictionary(Of String, PIDXEntry)
            Return ds.RunQuery("select UID, HID, NAME from TORTERIO_DOX.PIDX where UID in (select * from dbo.spSplitString(@uids, ';'))", ds.GetNewParameter("@uids", String.Join(";", uids))).
                Rows.Cast(Of DataRow).ToDictionary(Function(r) r("UID").ToString(), Function(r) New PIDXEntry(r))
        End Function

        ''' <summary>
        ''' The elements of an object type with their type fields (PIDX joined with the type's table), those the app space
        ''' holds.
        ''' </summary>
        Public Shared Function SelectAllFullElements(ds As TORTERIODataSource, appSpace As ApplicationSpace, objectType As Guid) As DataTable
            Dim dt = ds.RunQuery($"select p.*, ot.* from TORTERIO_DOX.PIDX p inner join TORTERIO_DOX.[{appSpace.ObjectTypes(objectType).TableName.Replace("]", "]]")}] ot on ot.UID = p.UID where p.TYPE_UID = @type",
                                 ds.GetNewParameter("@type", objectType))
            For Each row In dt.Select()
                If Not appSpace.SecurityProvider.IsHidAssigned(row("HID").ToString()) Then row.Delete()
            Next
            dt.AcceptChanges()
            Return dt
        End Function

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
