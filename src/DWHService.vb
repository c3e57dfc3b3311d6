Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.WebApiBase
Imports SecVB = Secure.Interface
Imports TORTERIO.BLL

Public Class DWHService

    ''' <summary>
    ''' Builds the room list from Q_WEB_ROOMLIST with up to three optional filters, adds IT
    ''' component properties and cost center shares to each room, and keeps only rooms the caller
    ''' may read.
    ''' </summary>
    <WebFunction("services")>
    Public Shared Function SelectRoomsByFilter(ds As TORTERIODataSource, security As SecVB.SecurityProviderBase, liegID As String, kategorie As String, bezeichnung As String)


        Dim filteredRooms As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
        Dim sqlRaumQuery As String = "select * from dbo.Q_WEB_ROOMLIST"

        Dim paramList As List(Of Data.Common.DbParameter) = New List(Of Data.Common.DbParameter)
        Dim whereList As List(Of String) = New List(Of String)

        ' Each non-blank filter adds one condition and its parameter. Blank or Nothing values
        ' leave that criterion out, so with all three blank every row of the view is read.
        If Not String.IsNullOrWhiteSpace(liegID) Then
            ' liegID is a prefix match: a value of 'AB' matches every raumID that begins with
            ' 'AB'.
            whereList.Add("raumID like @liegID + '%'")
            paramList.Add(ds.GetNewParameter("@liegID", liegID))
        End If

        If Not String.IsNullOrWhiteSpace(kategorie) Then
            whereList.Add("flaechennutzungText = @kategorie")
            paramList.Add(ds.GetNewParameter("@kategorie", kategorie))
        End If

        If Not String.IsNullOrWhiteSpace(bezeichnung) Then
            whereList.Add("raumBezeichnung = @raumname")
            paramList.Add(ds.GetNewParameter("@raumname", bezeichnung))
        End If

        ' Conditions are joined with AND, so a room must meet every supplied filter. For example,
        ' liegID plus kategorie gives "WHERE raumID like @liegID + '%' AND flaechennutzungText =
        ' @kategorie".
        If whereList.Count > 0 Then
            sqlRaumQuery += " WHERE " & String.Join(" AND ", whereList) + vbNewLine
        End If

        Dim raumDataTable = ds.RunQuery(sqlRaumQuery, paramList.ToArray())


        ' Loads component rows for one fixed XID, independent of the room filters. pasg.id2 is
        ' aliased RKV_ID and later matched against raumID. The replace folds one spelling of the
        ' first HID part into the other, so both group under the same Typ key.
        Dim it_komp_query = "select pasg.id2 as RKV_ID, replace(torterio_dox.gethidpart(kom.HID,1,1),'Kriesenraeume','Krisenraeume') as Typ, " +
            "  p.NAME as Bezeichnung, " +
            " p.COMMENT as Bemerkung, " +
            " kom.Telefonnummer as Klappe, " +
            " kom.outlet as ZusatzBezeichnung, " +
            " kom.Doseneinsatz as WhiteBoard, " +
            " kom.Ticketnummer as AnzahlMA, " +
            " kom.Abteilung, " +
            " kom.MAC as  Klappe2, " +
            " kom.IPAdresse as Faxnummer
				from torterio_dox.PIDX_ASSIGNS pasg
				left join torterio_dox.OT_IT_KOMPONENTE kom on pasg.id1 = kom.HID
				left join torterio_dox.pidx p on kom.uid=p.uid where pasg.XID = '00000000-0000-0000-0004-000000000050'"
        Dim it_komp_dt = ds.RunQuery(it_komp_query)

        ' fmProperties maps RKV_ID to Typ to a list of component rows. Two rows with the same
        ' RKV_ID and Typ are appended to one list rather than replacing each other.
        Dim fmProperties As Dictionary(Of String, Dictionary(Of String, List(Of Dictionary(Of String, Object)))) = New Dictionary(Of String, Dictionary(Of String, List(Of Dictionary(Of String, Object))))
        ' With a Nothing table, ?. makes the comparison Nothing, which If treats as False, so the
        ' loop is skipped.
        If it_komp_dt?.Rows.Count > 0 Then
            For Each drCompo In it_komp_dt.Rows
                Dim strHid As String = drCompo("RKV_ID").ToString()
                Dim strType As String = drCompo("Typ").ToString()
                If Not fmProperties.ContainsKey(strHid) Then
                    fmProperties.Add(strHid, New Dictionary(Of String, List(Of Dictionary(Of String, Object))))
                End If
                If Not fmProperties(strHid).ContainsKey(strType) Then
                    fmProperties(strHid).Add(strType, New List(Of Dictionary(Of String, Object)))
                End If
                fmProperties(strHid)(strType).Add(FMWebLayer.PrepareDataRow(drCompo))
            Next
        End If

        ' Cost center shares come only from versions with a non-zero Bestand. Like the component
        ' query, this reads every room and not just the filtered ones.
        Dim sqlKstQuery As String = "select belkst.RKV_ID,belkst.KOSTEN_ID kostenId ,belkst.PROZENT prozent
				from T_FM_BELEGKOSTEN belkst
				inner JOIN T_FM_VERSION v on belkst.VERS_ID = v.ID and v.Bestand <> 0"
        Dim belkst = ds.RunQuery(sqlKstQuery)
        Dim kostenstellungDictionary As Dictionary(Of String, List(Of Dictionary(Of String, Object))) = New Dictionary(Of String, List(Of Dictionary(Of String, Object)))
        If belkst?.Rows.Count > 0 Then
            ' RKV_ID is passed to PrepareDataRow as a skip list; its value already serves as the
            ' dictionary key.
            Dim skipPropertyList = New List(Of String)
            skipPropertyList.Add("RKV_ID")
            For Each dr As Data.DataRow In belkst.Rows
                Dim hid = dr("RKV_ID").ToString()
                If Not kostenstellungDictionary.ContainsKey(hid) Then
                    kostenstellungDictionary.Add(hid, New List(Of Dictionary(Of String, Object)))
                End If

                kostenstellungDictionary(hid).Add(FMWebLayer.PrepareDataRow(dr, skipPropertyList))

            Next
        End If

        If raumDataTable?.Rows.Count > 0 Then
            For Each drRawFilered In raumDataTable.Rows
                Dim rkvID As String = drRawFilered("raumID").ToString()

                ' Read permission is checked per room against 'FMSBaum' using the first 14
                ' characters of raumID. A raumID shorter than 14 characters makes Substring throw.
                ' Rooms without AllowRead are dropped without notice.
                Dim readAllowed = security.GetInheritedSecPolicyProjectDependend("FMSBaum", rkvID.Substring(0, 14))
                If readAllowed.AllowRead Then
                    Dim roomItem = FMWebLayer.PrepareDataRow(drRawFilered)
                    ' A room with no matching component or cost rows lacks the 'properties' or
                    ' 'kostenstellen' key entirely rather than carrying an empty value.
                    If fmProperties.ContainsKey(rkvID) Then
                        roomItem.Add("properties", fmProperties(rkvID))
                    End If
                    If kostenstellungDictionary.ContainsKey(rkvID) Then
                        roomItem.Add("kostenstellen", kostenstellungDictionary(rkvID))
                    End If

                    filteredRooms.Add(roomItem)
                End If
            Next
        End If


        ' The list is empty when the query returns no rows or no room is readable.
        Return filteredRooms
    End Function


End Class
