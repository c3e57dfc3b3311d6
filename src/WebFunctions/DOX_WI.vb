Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports DOX.Framework.Core.ModuleLayers.WI
Namespace WebFunctions

    Public Class DOX_WI
        <WebFunction("doxWI", requestType:=WebFunction.RequestTypes.GET, securityType:=WebFunction.WebSecurityType.Custom)>
        Public Shared Function StartMaintain(ds As TORTERIODataSource, security As SecurityProviderBase, container As Global.DOX.Framework.Core.InfrastructureContainer, pidxHID As String, assignUid As Guid, dateRemind As DateTime, dateMaintain As DateTime) As Integer?


            ' The first app space whose security provider has the HID assigned decides the result;
            ' later spaces are not consulted.
            For Each appSpace As Global.DOX.Framework.Core.ApplicationSpace In container.AppSpaces.Values
                If appSpace.SecurityProvider.IsHidAssigned(pidxHID) Then

                    Dim dtInstances As DataTable = DBLayerWI.SelectMaintainInstances(ds, pidxHID, assignUid, Global.DOX.Framework.Core.ModuleLayers.WI.MTStates.Pending, False, False, False)

                    ' An existing Pending instance for this device and assignment blocks a second
                    ' one, and the call returns Nothing.
                    If Not dtInstances Is Nothing AndAlso dtInstances.Rows.Count > 0 Then
                        Return Nothing
                    Else
                        ' Inserts a manual ("MAN") Pending instance with the given dates and the
                        ' current user's ID, and returns the insert's result.
                        Return DBLayerWI.InsertMaintainInstance(ds, assignUid, pidxHID, Nothing, dateMaintain, dateRemind, String.Empty, String.Empty, String.Empty, MTStates.Pending, "MAN", 0, security.CurrentUser.ID)
                    End If
                End If
            Next

            ' Reached when no app space has the HID assigned; the caller sees the same Nothing as
            ' in the duplicate case.
            Return Nothing

        End Function
    End Class

End Namespace
