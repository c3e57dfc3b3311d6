Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports DOX.Framework.Core

Namespace WebFunctions

    Public Class DOX_INV
        ''' <summary>
        ''' Security area key shared by the expiry check in GeraeteWeb and by
        ''' IsComponentConfirmationListAllowed, so both read the same inherited policy.
        ''' </summary>
        Public Const DOXInventar_GeraeteBestaetigung As String = "DOXInventar_GeräteBestätigung"
        <WebFunction("doxInv", requestType:=WebFunction.RequestTypes.GET, securityType:=WebFunction.WebSecurityType.Custom)>
        Public Shared Function GeraeteWeb(ds As TORTERIODataSource, security As SecurityProviderBase, Optional userToken As String = "", Optional batchId As String = "", Optional debugPnr As String = "") As DataTable


            Dim pnr As String = String.Empty
            ' Each comparison reads as (x = String.Empty) = False, meaning "not empty". The token
            ' path is taken only when both userToken and batchId are filled; otherwise the
            ' signed-in user's PNR is used.
            If userToken = String.Empty = False AndAlso batchId = String.Empty = False Then
                Dim guid As System.Guid
                ' A token that does not parse as a Guid leaves pnr empty, so the call ends with
                ' Nothing further down.
                If System.Guid.TryParse(userToken, guid) Then

                    ' Geräteinventur via WebLink pruefen
                    pnr = TORTERIO.BLL.FMPerson.GetPNRFromGuid(ds, guid)
                End If
            Else
                ' The null-conditional chain gives Nothing when there is no security provider or
                ' current user; VB treats Nothing = String.Empty as True, so that also ends in
                ' Nothing.
                pnr = security?.CurrentUser?.PNR
            End If

#If DEBUG Then
            ' Only in DEBUG builds, a supplied debugPnr replaces whichever PNR was resolved above.
            If debugPnr = String.Empty = False Then
                pnr = debugPnr
            End If
#End If

            If pnr = String.Empty = False Then

                'use win authentization stored procedure, if available
                Dim sp_Name As String = TORTERIO.BLL.FMWebLayer.GetWebConfigProperty(ds, "DOXInv_WinAuthProcedure", "")
                If (Not String.IsNullOrWhiteSpace(sp_Name)) Then
                    Dim isAuth As Boolean = False

                    ' The procedure gets the signed-in login, which is Nothing on the token path,
                    ' together with the resolved PNR.
                    Dim dt = DataUtils.GetIsAuthFromProcedure(ds, sp_Name, security?.CurrentUser?.User, pnr)
                    ' Only the first row's Allowed column counts, and DBNull becomes False. A
                    ' missing table or an empty result keeps isAuth False, which denies access.
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        isAuth = CBool(DataUtils.DBNullToDefault(dt.Rows(0)("Allowed"), False))

                        Dim reason As String = CStr(DataUtils.DBNullToDefault(dt.Rows(0)("Reason"), ""))
                    End If

                    If isAuth = False Then
                        Return Nothing
                    End If

                End If

                ' AndAlso calls the policy check only for an expired person. Expired plus a group
                ' level of at most 100 returns a marker table instead of the confirmations.
                If TORTERIO.BLL.FMPerson.GetPersonAbgelaufen(ds, pnr) AndAlso GetAllGeraete(ds, security, DOXInventar_GeraeteBestaetigung) Then

                    ' A single row with Expired = True lets the client tell this case apart from a
                    ' confirmation list.
                    Dim dt As New DataTable
                    dt.Columns.Add("Expired", GetType(Boolean))

                    Dim row As DataRow = dt.NewRow()
                    row.Item("Expired") = True
                    dt.Rows.Add(row)

                    Return dt
                Else
                    Return Global.DOX.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.SelectComponentConfirmations(ds, pnr)
                End If
            Else
                Return Nothing
            End If


        End Function

        <WebFunction("doxInv", requestType:=WebFunction.RequestTypes.GET)>
        Public Shared Function PersonenInformation(ds As TORTERIODataSource, security As SecurityProviderBase, pnr As String) As DataTable
            ' The inner join drops persons with no directory row, and ISNULL turns missing contact
            ' fields into ''.
            Dim sql As String = "Select person.PNR, person.IDENT, ISNULL(tel.Email, '') as Email,ISNULL(tel.Fax, '') as Fax ,ISNULL(tel.Handy, '') as Handy  
									from T_FMS_Person person
									inner join T_telvz_vwMitarbeiterErw tel on person.PNR = tel.Id where person.PNR = @pnr"
            Dim dt As DataTable = ds.RunQuery(sql, New Common.DbParameter() {
                                                                                       ds.GetNewParameter("@pnr", pnr)})
            ' With no match the caller gets a new DataTable without columns, not an empty table
            ' that keeps the query's schema.
            If dt.Rows.Count > 0 Then
                Return dt
            Else
                Return New DataTable
            End If
        End Function

        <WebFunction("doxInv", requestType:=WebFunction.RequestTypes.GET, securityFuncName:=NameOf(IsComponentConfirmationListAllowed))>
        Public Shared Function GetIndividualDevices(ds As TORTERIODataSource, security As SecurityProviderBase) As DataTable

            ' ROW_NUMBER per device HID, ordered by log CRDAT descending, keeps only the newest
            ' log entry of each device in state 10. For example, logs created on two days leave
            ' only the later one. Semicolons are stripped from the stored PNR before joining the
            ' person, and dates use style 120 (yyyy-mm-dd hh:mi:ss).
            Dim sql As String = "
					select a.NAME,a.IDENT,a.SERIALNR,a.Barcode,a.Abteilung,a.bestaetigt_status,
					a.batchid,a.HID,a.PNR,a.Bestaetigt_am_formatted,a.id,a.pidx_hid,a.CRDAT
					from 
					(
						select p.[Name],p.SERIALNR,p.SERIALNR2 as Barcode,pers.PNR,pers.IDENT,kom.Abteilung,kom.HID
						,bestLog.pidx_hid,Convert(nvarchar(50), bestLog.CRDAT,120) as CRDAT,bestLog.batchid,bestLog.id,bestLog.bestaetigt_status
						,ISNULL( Convert(nvarchar(50), bestLog.Bestaetigt_am,120),'') Bestaetigt_am_formatted
						,ROW_NUMBER() over (partition by p.HID order by bestLog.CRDAT desc) as rownum

						from ISH_DOX.OT_IT_KOMPONENTE kom
						INNER join ISH_DOX.PIDX p ON p.UID = kom.UID
						inner join ISH_DOX.OT_IT_Geraete_Bestaetigung_Log bestLog On bestLog.pidx_hid = p.HID
						INNER JOIN t_fms_person pers ON REPLACE(bestLog.bestaetigt_von_pnr, ';', '') = pers.PNR
						where p.STATE = 10
					) a
					where a.rownum = 1
					order by a.IDENT, a.NAME
					"
            Dim dt As DataTable = ds.RunQuery(sql)
            If dt.Rows.Count > 0 Then
                Return dt
            Else
                Return New DataTable
            End If
        End Function

        <WebFunction("doxInv", requestType:=WebFunction.RequestTypes.GET, securityFuncName:=NameOf(IsComponentConfirmationListAllowed))>
        Public Shared Function GetComponentConfirmationBroadcast(ds As TORTERIODataSource, security As SecurityProviderBase) As DataTable

            ' A fixed 'Alle' row is unioned with one row per mass-mailing batch. Each description
            ' is the CRDAT in style 104 (dd.mm.yyyy), then ' - ', then the Abteilungen,
            ' Personalbereich and Personalteilbereich values read from the Params XML.
            Dim sql As String = "	
					select CAST(0x0 as uniqueidentifier) as batchid , 'Alle' as beschr
					Union
					select batchid,CONVERT(NVARCHAR,CRDAT,104)+' - '+Params.value('(//Abteilungen)[1]','nvarchar(max)')+Params.value('(//Personalbereich)[1]','nvarchar(max)')+Params.value('(//Personalteilbereich)[1]','nvarchar(max)') from ISH_DOX.OT_IT_Geraete_Bestaetigung_Massenaussendung_Log mslog
					"
            Dim dt As DataTable = ds.RunQuery(sql)
            If dt.Rows.Count > 0 Then
                Return dt
            Else
                Return New DataTable
            End If
        End Function


        <WebFunction("doxInv", requestType:=WebFunction.RequestTypes.GET, securityType:=WebFunction.WebSecurityType.Custom)>
        Public Shared Function ConfirmGeraetWeb(ds As TORTERIODataSource, security As SecurityProviderBase, batchId As String, device_status As Int16, hid As String, Optional userToken As String = "", Optional debugPnr As String = "") As Boolean
            Dim pnr As String = String.Empty

            ' PNR resolution follows the same rules as GeraeteWeb: token only with a batchId,
            ' session user otherwise, and a DEBUG override.
            If userToken = String.Empty = False AndAlso batchId = String.Empty = False Then
                Dim guid As System.Guid
                If System.Guid.TryParse(userToken, guid) Then
                    ' daten nach pnr auflösen 
                    pnr = TORTERIO.BLL.FMPerson.GetPNRFromGuid(ds, guid)
                End If
            Else
                pnr = security?.CurrentUser?.PNR
            End If

#If DEBUG Then
            If debugPnr = String.Empty = False Then
                pnr = debugPnr
            End If
#End If

            If pnr = String.Empty = False Then
                ' Updates the log row matched by device HID, batch and PNR. The PNR is compared
                ' with semicolons removed, the same way GetIndividualDevices joins persons. Status
                ' and server-local time are written.
                Dim updateManagerLog As New TORTERIO.BLL.InsertUpateManager(ds, "ISH_DOX.OT_IT_Geraete_Bestaetigung_Log")
                updateManagerLog.AddDataParameter("bestaetigt_status", device_status)
                updateManagerLog.AddDataParameter("Bestaetigt_am", DateTime.Now)
                updateManagerLog.AddWhereParameter("pidx_hid", hid)
                updateManagerLog.AddWhereParameter("batchid", batchId)
                updateManagerLog.AddWhereParameter("REPLACE(bestaetigt_von_pnr, ';', '')", pnr)
                updateManagerLog.PerformUpdate()

                ' True means a PNR was resolved and the update was issued; the number of rows
                ' matched is not checked here.
                Return True
            Else
                Return False
            End If

        End Function

        <WebFunction("doxInv", requestType:=WebFunction.RequestTypes.GET, securityType:=WebFunction.WebSecurityType.Custom)>
        Public Shared Function GetDeviceHistory(ds As TORTERIODataSource, security As SecurityProviderBase, hid As String) As DataTable
            ' Returns every log entry for one device, newest CRDAT first. The left joins keep
            ' entries whose person or device is missing, with null IDENT or NAME. FORMAT yields
            ' values like 05.03.24 14:07, and '' when the entry is unconfirmed.
            Dim sql As String = "
        select bestLog.pidx_hid, bestLog.Bestaetigt_am, bestLog.bestaetigt_status, pers.IDENT,p.NAME,
				ISNULL(FORMAT(bestLog.Bestaetigt_am, 'dd.MM.yy HH:mm'),'') Bestaetigt_am_formatted
				from ISH_DOX.OT_IT_Geraete_Bestaetigung_Log bestLog
								left join T_FMS_Person pers on bestLog.bestaetigt_von_pnr = pers.PNR
								left join ISH_DOX.PIDX p on p.HID = bestLog.pidx_hid
				where bestLog.pidx_hid = @Device_hid
				order by bestLog.CRDAT desc"
            Dim dt As DataTable = ds.RunQuery(sql, New Common.DbParameter() {
                                                                                        ds.GetNewParameter("@Device_hid", hid)})
            If dt.Rows.Count > 0 Then
                Return dt
            Else
                Return New DataTable
            End If
        End Function

        Public Shared Function GetAllGeraete(ds As TORTERIODataSource, security As SecurityProviderBase, AreaName As String) As Boolean
            ' The threshold is inclusive: a GroupLevel of 100 passes and 101 fails.
            Return security.GetInheritedSecPolicy(AreaName).GroupLevel <= 100
        End Function

        Public Shared Function IsComponentConfirmationListAllowed(ds As TORTERIODataSource, security As SecurityProviderBase) As Boolean
            ' Named through NameOf in the securityFuncName of GetIndividualDevices and
            ' GetComponentConfirmationBroadcast. It applies the same at-most-100 rule to the fixed
            ' confirmation area.
            Return security.GetInheritedSecPolicy(DOXInventar_GeraeteBestaetigung).GroupLevel <= 100
        End Function
    End Class

End Namespace
