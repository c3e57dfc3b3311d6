Imports Newtonsoft.Json.Linq

''' <summary>
''' dox/, doxWI/, doxInv/: DOX elements on plans, details, maintenance, inventories, stock-taking, device confirmations.
''' </summary>
Public Class DoxTests
    Implements IClassFixture(Of TestSite)

    ''' <summary>
    ''' Inv is the APPSPACE_UID given to the 'Inventar' appspace in the constructor. P1 is the pump,
    ''' Stuhl an inventory element, R1 the room and Laptop the IT component; all four lie under
    ''' LG01-, where dox's groups are assigned.
    ''' </summary>
    Private Const Inv As String = "32796d50-26bc-4308-a3c6-0fca33df33d9", P1 As String = "LG01-GB01-EG01-P1", Stuhl As String = "LG01-GB01-EG01-I1"
    Private Const R1 As String = "LG01-GB01-EG01-R001", Laptop As String = "LG01-GB01-EG01-C1"
    ''' <summary>
    ''' These ids are Shared because xUnit builds a new instance for each test. Instance fields
    ''' would get new GUIDs every time and no longer match the rows the first constructor run wrote
    ''' into the shared database.
    ''' </summary>
    Private Shared ReadOnly Wi As String = NewId(), TypeWi As String = NewId(), E1 As String = NewId(), I1 As String = NewId(), Batch As String = NewId()
    Private ReadOnly m_Site As TestSite

    Public Sub New(site As TestSite)
        m_Site = site
        ' User 70 marks that seeding is done, so every row below is inserted once per fixture.
        If site.Sql("select Id from ixUser where Id = 70").Rows.Count > 0 Then Return
        site.AddUser(70, "dox")
        site.AddUser(71, "fremd")
        site.Sql("insert into ish_dox.APPSPACES (APPSPACE_UID, NAME) values (@p0, 'Wartung'), (@p1, 'Inventar')", Wi, Inv)
        ' dox: groups gw (Wartung), gi (Inventar, commands 1-4), both on the HIDs under LG01-; fremd: gf (Inventar), no commands.
        site.Sql("insert into ish_dox.SEC_ASSIGN values (1, '70', 'gw'), (3, @p0, 'gw'), (130, 'gw', 'LG01-'), (1, '70', 'gi'), (3, @p1, 'gi'), (130, 'gi', 'LG01-'),
            (1, '71', 'gf'), (3, @p1, 'gf'), (2, '1', 'gi'), (2, '2', 'gi'), (2, '3', 'gi'), (2, '4', 'gi')", Wi, Inv)
        site.Sql("insert into ish_dox.COMMAND values (1, 'INV_ShowInventory'), (2, 'INV_EditInventory'), (3, 'INV_CreateShortInventory'), (4, 'INV_ShowAPILogs')")
        site.Sql("insert into ish_dox.TYPES values (@p0, 'Pumpe', 'OT_WI_COMMON', @p1)", TypeWi, Wi)
        ' The @p3 row is the template '@INV-PUMPE' that both pumps point at. The second pump under
        ' LG02 lies outside dox's LG01- groups and serves the 403 and refusal cases. The 'LG01'
        ' row carries RKV_ID 'LG0001-GB01', whose LG0001 is the key that the address and contract
        ' rows in later tests use.
        site.Sql("insert into ish_dox.PIDX (UID, HID, NAME, TYPE_UID, REF_TEMPLATE_UID, RKV_ID, SERIALNR) values (@p0, @p1, 'Pumpe', @p2, @p3, null, 'S1'),
            (@p4, 'LG02-GB01-EG01-P2', 'Fremd', @p2, @p3, null, null), (@p3, '@INV-PUMPE', 'Vorlage', null, null, null, null),
            (@p5, 'LG01', 'Liegenschaft', null, null, 'LG0001-GB01', null), (@p6, @p7, 'Stuhl', null, null, null, null)", E1, P1, TypeWi, NewId(), NewId(), NewId(), I1, Stuhl)
        ' This row of the type's own table gives the test number P-7, shown as "Pumpe (P-7)", and
        ' the responsible PNR P70, which the name converter turns into "Anna Alt".
        site.Sql("insert into ish_dox.OT_WI_COMMON values (@p0, 'P-7', 'KP 20', 'Grundfos', 'P70', '2020-05-04')", E1)
        ' Every element of the pump type gets position 5,5 on eg.dwf, the LG02 pump included. The
        ' plan queries below still return only P1.
        site.Sql("insert into ish_dox.PIDX_POSITION select UID, 'DOX_GENERIC', 'P', 'eg.dwf', 5, 5, null, null from ish_dox.PIDX where TYPE_UID = @p0", TypeWi)
        ' The second value, 2, is what GetWebPlanAnlagen reports as "scale", next to the symbol
        ' name "pump".
        site.Sql("insert into ish_dox.TYPE_SYMBOLS values ('00000000-0000-0000-0003-000000000001', @p0, 'pump', 2, 1)", TypeWi)
        site.Sql("insert into fmsProject (ID, ParentId, Name, RKV_KEY) values (1, 0, 'EG', 'LG01-GB01-EG01'), (2, 0, 'EG alt', 'LG01-GB01-EG02')")
        ' Both plans share one view info. The expected x 50 and y 40 result from this view and the
        ' element's position 5,5.
        site.Sql("insert into fmsProjectWebPlan (PLAN_ID, PROJECT_ID, DWF_NAME, DWG_NAME, VIEW_INFO) values (@p0, 1, 'eg.dwf', 'eg.dwg', @p2), (@p1, 2, 'P\eg.dwf', 'eg2.dwg', @p2)",
                 NewId(), NewId(), "{""pixelWidth"":0.5,""viewWidth"":100,""viewHeight"":80,""centerX"":5,""centerY"":5}")
        ' Well-known-binary polygon: byte 1 for little-endian order, type 3 (polygon), 1 ring of 5
        ' points, then the closed square (0,0) (10,0) (10,10) (0,10) (0,0). The pump at 5,5 lies
        ' inside it, which is why its raumID is R1.
        Dim square = {CByte(1)}.Concat({3, 1, 5}.SelectMany(AddressOf BitConverter.GetBytes)).Concat({0.0, 0, 10, 0, 10, 10, 0, 10, 0, 0}.SelectMany(AddressOf BitConverter.GetBytes)).ToArray()
        ' Both areas share door number '0.01'. The second, under LG02 and with no geometry, is
        ' what GetTuerSNR finds once a policy for LG02 exists.
        site.Sql("insert into rkv.T_ITEMS_AREA (ID, RKV_ID, DWG_NAME, GEOM_BIN, NUTZUNG, TUERSNR) values (1, @p0, 'eg.dwg', @p1, 'Büro', '0.01'), (2, 'LG02-GB01-EG01-R9', 'x.dwg', null, 'Lager', '0.01')", R1, square)
        ' P71 is the only person with a date in the fourth column, and the one whose device link
        ' comes back as Expired.
        site.Sql("insert into T_FMS_Person values ('P70', 'Anna Alt', @p0, null), ('P71', 'Bert Bau', @p1, '2020-01-01')", NewId(), NewId())
        site.Sql("insert into ish_dox.PIDX (UID, HID, NAME) values (@p0, @p1, 'Laptop'); insert into ish_dox.OT_IT_KOMPONENTE (UID, HID, Abteilung) values (@p0, @p1, 'IT')", NewId(), Laptop)
        site.Sql("insert into ish_dox.OT_IT_Geraete_Bestaetigung_Log values (1, @p0, @p1, 'P70', 0, null, '2024-01-01'), (2, @p0, null, 'P70', 1, null, '2023-01-01')", Laptop, Batch)
        ' The broadcast's XML fields are joined as "IT" & "B1" & "T1". With the date this is
        ' listed as "02.01.2024 - ITB1T1".
        site.Sql("insert into ish_dox.OT_IT_Geraete_Bestaetigung_Massenaussendung_Log values (@p0, '2024-01-02', '<p><Abteilungen>IT</Abteilungen><Personalbereich>B1</Personalbereich><Personalteilbereich>T1</Personalteilbereich></p>')", Batch)
        ' The e-mail feeds PersonenInformation for P70. The policy is held only by user 70, which
        ' is why fremd gets a 403 from GetIndividualDevices.
        site.Sql("insert into T_telvz_vwMitarbeiterErw values ('P70', 'anna@fm.de', null, '0170'); insert into T_FM_SEC_POLICY values (70, 'DOXInventar_GeräteBestätigung', null, 1, 1, 50)")
    End Sub

    Private Function Sql(text As String, ParamArray values As Object()) As DataTable
        Return m_Site.Sql(text, values)
    End Function

    Private Shared Function NewId() As String
        Return Guid.NewGuid().ToString()
    End Function

    ''' <summary>
    ''' Sends a GET without a body and a POST with a JSON body otherwise, after signing the user in
    ''' anew. A Nothing user sends no cookie. The result joins the status and body, so "204 " means
    ''' an empty 204 and "200 true" a JSON true.
    ''' </summary>
    Private Function Ask(url As String, Optional user As String = "dox", Optional body As String = Nothing) As String
        Dim response = m_Site.Send(If(body Is Nothing, HttpMethod.Get, HttpMethod.Post), "api/" & url, If(body Is Nothing, Nothing, TestSite.Json(body)), If(user Is Nothing, Nothing, m_Site.SignIn(user)))
        Return CInt(response.StatusCode) & " " & response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Fails the test unless the status is 200, then drops the four characters "200 " and parses
    ''' the rest.
    ''' </summary>
    Private Function Read(url As String, Optional user As String = "dox") As JToken
        Dim result = Ask(url, user)
        Assert.StartsWith("200 ", result)
        Return JToken.Parse(result.Substring(4))
    End Function

    Private Function Table(url As String, Optional user As String = "dox") As JToken
        Return Read(url, user)("table")
    End Function

    ''' <summary>
    ''' Returns the given keys' values as strings, in the order the keys are passed, so several
    ''' fields can be compared in one Assert.Equal.
    ''' </summary>
    Private Shared Function Vals(token As JToken, ParamArray keys As String()) As String()
        Return keys.Select(Function(k) token(k).ToString()).ToArray()
    End Function

    Private Shared Function Col(rows As JToken, key As String) As String()
        Return rows.Select(Function(r) r(key).ToString()).ToArray()
    End Function

    ''' <summary>
    ''' Only the first row is read. A query without rows throws instead of returning an empty array.
    ''' </summary>
    Private Function Row(text As String, ParamArray values As Object()) As String()
        Return Sql(text, values).Rows(0).ItemArray.Select(Function(v) v.ToString()).ToArray()
    End Function

    <Fact>
    Public Sub WebPlanAnlagen_SymbolTestNumberRoom()
        ' doku360Info=%7B%7D is the URL-encoded "{}". The answer is an object keyed by HID, and
        ' only P1 is in it.
        Dim elements = CType(Read("dox/GetWebPlanAnlagen?projectId=1&doku360Info=%7B%7D"), JObject)
        Assert.Equal({P1}, elements.Properties.Select(Function(p) p.Name))
        Assert.Equal({"50", "40", "Pumpe (P-7)", "pump", R1, "2"}, Vals(elements(P1), "x", "y", "name", "symbol", "raumID", "scale"))
        ' Project 2's plan is stored as a Windows path, P\eg.dwf
        Assert.Equal({P1}, CType(Read("dox/GetWebPlanAnlagen?projectId=2&doku360Info=%7B%7D"), JObject).Properties.Select(Function(p) p.Name))
    End Sub

    <Fact>
    Public Sub FeatureLayer_TemplatesElements_WithAddress()
        Dim layer = NewId()
        ' The address is built from the Liegenschaft row LG0001 as "12345 Stadt Weg 1": postcode,
        ' city, street and number joined by spaces.
        Sql("insert into T_LIEGENSCHAFT values ('LG0001', 'WK Nord', '12345', 'Stadt', 'Weg', '1'); insert into fmsProjectWebPlanLayerAdditional values (@p0, 'Pumpen')", layer)
        ' HidFilter lists templates separated by ";". '@INV-PUMPE' is P1's template, and '@INV-X'
        ' matches nothing.
        Sql("insert into fmsProjectWebPlanLayerAdditionalParams values (@p1, @p0, 'HidFilter', '@INV-PUMPE;@INV-X')", layer, NewId())
        ' The answer is keyed by layer GUID, then by HID. Unlike GetWebPlanAnlagen, raumID comes
        ' back empty here, and the extra data sits under the key "AdditionlData".
        Dim elements = Read($"dox/GetWebPlanFeatureLayerDOX?projectId=1&doku360Info=%7B%7D&layerGuids={layer}")(layer)
        Assert.Equal({"50", "40", "", "WK Nord", "12345 Stadt Weg 1"}, Vals(elements(P1), "x", "y", "raumID").Concat(Vals(elements(P1)("AdditionlData"), "Wirtschaftskoerper", "Adresse")))
    End Sub

    <Fact>
    Public Sub FullName_OfTheHid()
        Sql("insert into ish_dox.PIDX_FULLNAMES values (@p0, 'EG / Pumpe', 2)", P1)
        Assert.Equal("EG / Pumpe", Read("dox/GetPIDXFullName?hid=" & P1)("FULLNAME").ToString())
    End Sub

    <Fact>
    Public Sub Buttons_ActiveAssignmentsInRange_PendingFirst()
        Dim range = NewId()
        ' Three assignments on the pump: one without range, one in the new range and one about to
        ' be deactivated.
        Sql("insert into ish_dox.MT_ASSIGN (ASSIGN_UID, PIDX_UID, NAME, MA_RANGES_IDS) values (@p0, @p3, 'Wartung', null), (@p1, @p3, 'Prüfung', @p4), (@p2, @p3, 'Alt', null)", NewId(), NewId(), NewId(), E1, range)
        ' 'Alt' is deactivated and so appears in none of the three button lists.
        Sql("insert into ish_dox.OT_MT_ASSIGN_DEACT select PIDX_UID, ASSIGN_UID from ish_dox.MT_ASSIGN where NAME = 'Alt'")
        Sql("insert into ish_dox.MT_INSTANCES (ASSIGN_UID, PIDX_HID, ATV_AUFTRAGSNUMMER, STATE, CRUID, CRDAT) select ASSIGN_UID, @p0, 'A-1', 0, 70, '2024-01-01' from ish_dox.MT_ASSIGN where NAME = 'Prüfung'", P1)
        ' Order A-1 has status 90, which ATV_Status marks as closed, so 'Prüfung', whose instance
        ' refers to A-1, reports ATV_IS_CLOSED 1.
        Sql("insert into ATV_Status (StatusNum, ClosedState) values (90, 1); insert into ATV_Auftrag (Auftragsnummer, StatusNum, chuid, chdat) values ('A-1', 90, 70, '2024-03-05 08:30:00')")
        Dim buttons = Function(r As String) Table($"dox/GetButtonsForHID?hid={P1}&range={r}").Select(Function(b) b("NAME").ToString() & ":" & b("ATV_IS_CLOSED").ToString())
        Assert.Equal({"Prüfung:1", "Wartung:0"}, buttons(Guid.Empty.ToString()))
        ' Filtering on the new range leaves only the assignment that lists it.
        Assert.Equal({"Prüfung:1"}, buttons(range))
        ' A range id that no assignment carries leaves only 'Wartung', whose MA_RANGES_IDS is
        ' null.
        Assert.Equal({"Wartung:0"}, buttons("00000000-0000-0000-0000-000000009999"))
    End Sub

    <Fact>
    Public Sub Details_Converted_Linked_Dynamic_403()
        ' Field values of OT_WI_COMMON listed here go through the named converter, so 'P70' is
        ' shown as "Anna Alt".
        Sql("insert into ish_dox.TYPE_TABLE_FIELDS values ('OT_WI_COMMON', 'GeraeteVerantwortlicher_PNR', 'Verantwortlich', 'TORTERIO.BLL.PersonNameConverter')")
        ' An HID2ROOM assignment links P1 to R1. The details show the room as NUTZUNG with TUERSNR
        ' in brackets, "Büro (0.01)", and a link to R1 on project 1, whose RKV_KEY is R1's prefix.
        Sql("insert into ish_dox.PIDX_ASSIGN_TYPES values (@p2, 'HID2ROOM'); insert into ish_dox.PIDX_ASSIGNS values (@p2, @p0, @p1)", P1, R1, NewId())
        ' The links in the details start with this configured web URL.
        m_Site.SetConfig("RKVView_WebURL", "https://fm/")
        Dim details = Read($"dox/GetDetailsForHID?hid={P1}@1")
        Assert.Equal({"Pumpe", "P-7", "Anna Alt", "Büro (0.01)", "https://fm/PlanView?project=1&selectId=" & R1, "https://fm/PlanView?project=2&selectId=" & P1},
                     Vals(details("data"), "NAME", "PRUEFNUMMER", "GeraeteVerantwortlicher_PNR", "HID2ROOM", "HID2ROOM_LINK", "VERORTUNG_LINK"))
        ' HID is left out of the data by default and included once DOX_GetDetailsForHID_Dynamic is
        ' true.
        Assert.Null(details("data")("HID"))
        m_Site.SetConfig("DOX_GetDetailsForHID_Dynamic", "true")
        Assert.Equal(P1, Read("dox/GetDetailsForHID?hid=" & P1)("data")("HID").ToString())
        ' The LG02 pump lies outside dox's groups, so the details are refused with 403.
        Assert.StartsWith("403", Ask("dox/GetDetailsForHID?hid=LG02-GB01-EG01-P2"))
    End Sub

    <Fact>
    Public Sub Details_ContractDocuments_OfCategoryWordReport()
        Sql("insert into T_PM_DOC_AUFTRAG (ID, RKV_KEY, HID, REPORT_ID) values (20, 'LG0001', @p0, 3), (21, 'LG0001', @p0, 4)", P1)
        ' All four documents share category 1360. Document 82 differs in WID, and 83 carries
        ' ReportId 3 under contract 21, whose REPORT_ID is 4. Only 80 and 81 come back, keyed by
        ' document id.
        Sql("insert into ixDoc (ID, KeyType, RKVID, DataType, Name, CRUID, CRDAT) values (80, 0, 'PMDoc-20', 1, 'a', 70, getdate()), (81, 0, 'PMDoc-20', 1, 'b', 70, getdate()),
            (82, 0, 'PMDoc-20', 1, 'c', 70, getdate()), (83, 0, 'PMDoc-21', 1, 'd', 70, getdate()); insert into T_DOC_EXT (DocID, CategoryId, WID, ReportId) values (80, 1360, 11, 3), (81, 1360, 11, 3), (82, 1360, 10, 3), (83, 1360, 11, 3)")
        Dim verts = CType(Read("dox/GetDetailsForHID?hid=" & P1)("verts"), JObject)
        Assert.Equal({"80:a", "81:b"}, verts.Properties.Select(Function(p) p.Name & ":" & p.Value("Name").ToString()))
        ' An element without contract documents gets an empty object.
        Assert.Equal("{}", Read("dox/GetDetailsForHID?hid=" & Stuhl)("verts").ToString())
    End Sub

    <Fact>
    Public Sub Maintenance_Close_Ranges_Positions()
        ' Area 2 carries the status numbers 80 and 85. Order 50 is reachable from instance 5
        ' through its 'MTID' link.
        Sql("insert into ATV_Bereich values (2, 'Wartung', 'Wartung', 80, 85); insert into ATV_Auftrag (ID, Auftragsnummer, Bereich, TechBemerkung) values (50, 'A-50', 2, 'alt'); insert into ATV_Auftrag_Zuw values (50, 'MTID', '5')")
        Assert.Equal("200 true", Ask("dox/SetAtvAbgeschlossen", body:="{""insId"":5,""kommentar"":""erledigt"",""hasMangel"":true}"))
        ' Closing with hasMangel true appends the comment after the old remark on a new line, sets
        ' status 85, the area's second number, and records user 70 as the one who changed the
        ' order.
        Assert.Equal({"alt" & vbCrLf & "erledigt", "85", "70"}, Row("select TechBemerkung, StatusNum, chuid from ATV_Auftrag where ID = 50"))
        Dim assign = NewId()
        Sql("insert into ish_dox.MT_RANGES values (@p0, 'Halle')", NewId())
        ' The two fixed entries always come first, then the stored ranges.
        Assert.Equal({"Alle anzeigen", "Ohne Bereichszuweisung", "Halle"}, Col(Table("dox/GetWartungsRanges"), "NAME"))
        ' With no order linked to the assignment, closing the maintenance is allowed.
        Assert.Equal("200 true", Ask("dox/GetDoAbschliessenWartung?assignUID=" & assign))
        Sql("insert into ATV_Auftrag_Zuw values (60, 'MTASSIGNUID', @p0); insert into ATV_Auftrag (ID, Auftragsnummer, Kurztitel, ParentID) values (61, 'A-61', 'Filter', 60)", assign)
        Sql("insert into ATV_Einheit values (1, 'h'); insert into ATV_Aufwand_Typ values (1, 'Arbeit'); insert into ATV_Aufwand (AuftragID, EinheitID, Typ) values (61, 1, 1)")
        ' Order 60 links to the assignment, and its child 61 has an effort row, so closing is no
        ' longer allowed. The positions list shows that child with its unit and type names.
        Assert.Equal("200 false", Ask("dox/GetDoAbschliessenWartung?assignUID=" & assign))
        Assert.Equal({"A-61", "Filter", "h", "Arbeit"}, Vals(Table("dox/GetWartungsAuftragsPositionen?assignUID=" & assign).Single(), "Auftragsnummer", "Kurztitel", "Einheit", "Typbezeichnung"))
    End Sub

    <Fact>
    Public Sub Anlagen_PositionsOfAssignedElementsOnly()
        ' Of the elements with a plan position, only P1 comes back.
        Assert.Equal({P1}, Col(Table("dox/GetAnlagen?viewInfoJSON=x"), "HID"))
    End Sub

    <Fact>
    Public Sub InventarListe_ScanStatus_Rights()
        Dim scan = NewId()
        Sql("insert into ish_dox.OT_INVENTAR (UID, HID, Inventarnummer) values (@p0, @p2, 'INV-1'), (@p1, 'LG02-GB01-EG01-I3', 'INV-3')", I1, NewId(), Stuhl)
        ' Each inventory element is assigned to a room by its prefix: LG01 elements to R1, the
        ' rest to the LG02 room.
        Sql("insert into ish_dox.PIDX_ASSIGNS select 'BA1843A6-66B5-42FA-B232-005B224181C7', HID, case when HID like 'LG01%' then @p0 else 'LG02-GB01-EG01-R9' end from ish_dox.OT_INVENTAR", R1)
        ' The scan links Stuhl to R1. The policy row gives user 70 rights under
        ' 'Liegenschaftsmanagement'.
        Sql("insert into ish_dox.PIDX_SCANS values (@p0, @p2, @p1); insert into T_FM_SEC_POLICY values (70, 'Liegenschaftsmanagement', 'LG01-G', 1, 0, 200)", scan, R1, Stuhl)
        ' Only INV-1 (Stuhl, in R1) is listed, with ScanStatus 2.
        Assert.Equal({"INV-1:2"}, Table($"dox/GetInventarListe?standort={R1}&scanUID={scan}").Select(Function(r) r("Inventarnummer").ToString() & ":" & r("ScanStatus").ToString()))
    End Sub

    <Fact>
    Public Sub TuerSNR_FirstReadableRoom()
        ' Both areas have door number 0.01, yet dox first gets an empty JSON string. dox's DOX
        ' groups on LG01- do not make R1 the answer; the room comes only from a policy, here the
        ' one for LG02.
        Assert.Equal("200 """"", Ask("dox/GetTuerSNR?tuersnr=0.01"))
        Sql("insert into T_FM_SEC_POLICY values (70, 'Inventarmanagement', 'LG02', 1, 0, 200)")
        Assert.Equal("200 ""LG02-GB01-EG01-R9""", Ask("dox/GetTuerSNR?tuersnr=0.01"))
    End Sub

    ''' <summary>
    ''' Creates an inventory header in the Inventar appspace with STATE 10, created by the given
    ''' user, and returns its UID.
    ''' </summary>
    Private Function AddInventory(comment As String, userId As Integer) As String
        Dim id = NewId()
        Sql("insert into ish_dox.PIDX_INVENTORY_HEADER (INVENTORY_UID, APPSPACE_UID, STATE, COMMENT, CRUID, CRDAT) values (@p0, @p1, 10, @p2, @p3, '2024-01-01')", id, Inv, comment, userId)
        Return id
    End Function

    Private Function State(inventory As String) As String
        Return Row("select STATE from ish_dox.PIDX_INVENTORY_HEADER where INVENTORY_UID = @p0", inventory)(0)
    End Function

    <Fact>
    Public Sub Inventory_CheckoutUploadClose_WritesChanges()
        Dim inventory = AddInventory("Haus A", 70), element = NewId()
        ' An inventory created by fremd, which must not show up in dox's list.
        AddInventory("Fremd", 71)
        Sql("insert into ish_dox.PIDX_INVENTORY_ELEMENTS (INVENTORY_ELEMENT_UID, INVENTORY_UID, PIDX_UID, CRUID, CRDAT) values (@p0, @p1, @p2, 70, '2024-01-01')", element, inventory, I1)
        Dim listed = Col(Table("dox/GetAvailableInventuren"), "COMMENT")
        Assert.True(listed.Contains("Haus A") AndAlso Not listed.Contains("Fremd"))
        ' All three view flags are true for dox, whose group gi holds commands 1 to 4.
        Assert.Equal("200 {""logView"":true,""editInvs"":true,""createKurz"":true}", Ask("dox/GetInventurViews"))
        ' Checking the inventory out returns the checkoutId that the upload below needs, and dox
        ' is then listed as a checked-out user.
        Dim checkoutId = Read("dox/GetInventurCheckout?invUID=" & inventory)("checkoutId").ToString()
        Assert.Equal({"User dox"}, Col(Table("dox/GetInventurCheckedOutUsers?invUID=" & inventory), "Name"))
        ' One change that renames the element's PIDX to "Sessel". Closing the inventory writes it
        ' into ish_dox.PIDX and sets the header STATE to 20.
        Dim change = $"{{""inventory_element_uid"":""{element}"",""key"":""pidx:name"",""row_id"":""{NewId()}"",""value"":""Sessel"",""value_date"":""2024-02-01T10:00:00"",""isChange"":true}}"
        Assert.Equal("200 ""Erfolg!""", Ask("dox/UploadInventarChanges", body:=$"{{""checkoutId"":{checkoutId},""changes"":[{change}]}}"))
        Assert.Contains(inventory, Col(Read("dox/GetInventurLog")("logs"), "INVENTORY_UID"))
        Assert.Equal("200 true", Ask("dox/CloseInventur?invUID=" & inventory))
        Assert.Equal({"Sessel", "20"}, {Row("select NAME from ish_dox.PIDX where UID = @p0", I1)(0), State(inventory)})
    End Sub

    <Fact>
    Public Sub Inventory_EachRefusedWithoutCommands()
        Dim q = "?invUID=" & AddInventory("Gesperrt", 71)
        Dim calls = {"GetAvailableInventuren", "GetInventurViews", "GetInventurLog", "GetInventarAuswahlDaten", "GetInventurCheckout" & q, "CloseInventur" & q, "CancelInventur" & q, "GetInventurCheckedOutUsers" & q}
        ' fremd's group gf sits in the Inventar appspace but holds no commands. The refusal takes
        ' a different shape per call: 204, all-false flags, empty objects, checkoutId -1, false,
        ' and 500 for the checked-out users.
        Assert.Equal({"204 ", "200 {""logView"":false,""editInvs"":false,""createKurz"":false}", "200 {}", "200 {}", "200 {""checkoutId"":-1,""data"":{}}", "200 false", "200 false", "500 "},
                     calls.Select(Function(c) Ask("dox/" & c, "fremd")))
        Assert.Equal("500 ", Ask("dox/UploadInventarChanges", "fremd", "{""checkoutId"":1,""changes"":[]}"))
        Assert.Equal("500 ", Ask("dox/UploadKurzInventur", "fremd", "{""header"":{},""elements"":[],""data"":[]}"))
    End Sub

    <Fact>
    Public Sub ShortInventory_Cancel_Defaults_Choices()
        Dim kurz = NewId(), el = NewId()
        Dim change = $"{{""inventory_element_uid"":""{el}"",""key"":""pidx:name"",""row_id"":""{NewId()}"",""value"":""Tisch"",""isChange"":true}}"
        ' One upload carries the header, the element and its data. The short inventory is stored
        ' at once with STATE 20 and its value "Tisch".
        Assert.Equal("200 ""Erfolg!""", Ask("dox/UploadKurzInventur", body:=$"{{""header"":{{""inventory_uid"":""{kurz}"",""date_beginn"":""2024-03-01T00:00:00""}},""elements"":[{{""inventory_element_uid"":""{el}"",""inventory_uid"":""{kurz}""}}],""data"":[{change}]}}"))
        Assert.Equal({"20", "Tisch"}, {State(kurz), Row("select VALUE from ish_dox.PIDX_INVENTORY_ELEMENTS_DATA where INVENTORY_ELEMENT_UID = @p0", el)(0)})
        Dim cancelled = AddInventory("Abbruch", 70)
        Assert.Equal("200 true", Ask("dox/CancelInventur?invUID=" & cancelled))
        ' Cancelling an inventory sets its STATE to 30.
        Assert.Equal("30", State(cancelled))
        Sql("insert into ish_dox.PIDX_INVENTORY_CHECKOUT (INVENTORY_UID, UID, DATE_CHECKOUT) values (@p0, 70, '2024-01-01')", cancelled)
        ' The checkout row is inserted directly, and max(AutoID) reads back its id as the newest
        ' row.
        Dim checkoutId = Row("select max(AutoID) from ish_dox.PIDX_INVENTORY_CHECKOUT")(0)
        ' The same checkout id answers true to the cancel call and false to the check-in query.
        Assert.Equal({"200 true", "200 false"}, {"CancelInventarCheckout", "GetInventarCheckInPossible"}.Select(Function(c) Ask($"dox/{c}?checkoutId={checkoutId}")))
        ' The defaults are written and read back unchanged, with overwrite as a JSON boolean.
        Assert.Equal({"200 true", "200 {""kostenstelle"":""K1"",""raumzuweisung"":""R"",""standort"":""S"",""overwrite"":false}"}, {"SetInventarDefaults?kostenstelle=K1&raumzuweisung=R&standort=S&overwrite=false", "GetInventarDefaults"}.Select(Function(c) Ask("dox/" & c)))
        Sql("insert into T_KOSTEN values ('K1', 'Bau', '2999-01-01'), ('K0', 'Alt', '2000-01-01')")
        ' The list starts with an empty entry. K1, whose date lies ahead, is shown as "K1 - Bau",
        ' while K0, dated 2000, is left out.
        Assert.Equal({"", "K1 - Bau"}, Col(Read("dox/GetInventarAuswahlDaten")("t_kosten"), "NAME"))
    End Sub

    <Fact>
    Public Sub StockTaking_EnterFilterClose()
        Dim header = NewId(), item = NewId()
        Sql("insert into T_FM_SEC_POLICY values (70, 'InventarmanagementLagerInventur', null, 1, 1, 200)")
        ' Item M1's amount is stored padded as ' 5 ', and M2 gets no entered amount.
        Sql("insert into DI.API_In_PVA_FINVHeader values (@p0, 'I-1', '2024-02-01', 10); insert into DI.API_In_PVA_FINVItem values (@p1, @p0, 'M1', ' 5 '), (@p2, @p0, 'M2', '3')", header, item, NewId())
        ' Both saves answer 1. The second save replaces the first, so ERFMG_NEU is 6.5, and the
        ' old amount comes back trimmed as "5".
        Assert.Equal({"200 true", "200 true", "200 1", "200 1"}, {"GetLagerInventurRechte", "GetShowLagerinventur", $"SaveLagerInventurMenge?itemUID={item}&menge=4.5", $"SaveLagerInventurMenge?itemUID={item}&menge=6.5"}.Select(Function(c) Ask("dox/" & c)))
        ' filterEingegebene=true keeps only items with an entered amount, so M2 is not listed.
        Assert.Equal({"M1", "6.5", "5"}, Vals(Table($"dox/GetLagerInventurDaten?headerUID={header}&filterEingegebene=true").Single(), "MATNR", "ERFMG_NEU", "ERFMG"))
        Assert.Equal("200 1", Ask("dox/CloseLagerinventur?headerUID=" & header))
        ' After closing, the header is counted only when showClosed is true: 0 without, 1 with.
        Assert.Equal({0, 1}, {"false", "true"}.Select(Function(c) Table("dox/GetLagerInventurHeader?showClosed=" & c).Count()))
        ' fremd lacks the LagerInventur policy: the header list answers 204 and a save answers
        ' 500.
        Assert.Equal({"204 ", "500 "}, {"GetLagerInventurHeader?showClosed=true", $"SaveLagerInventurMenge?itemUID={item}&menge=1"}.Select(Function(c) Ask("dox/" & c, "fremd")))
    End Sub

    <Fact>
    Public Sub StartMaintain_OnePendingInstance()
        Dim assign = NewId()
        Sql("insert into ish_dox.MT_ASSIGN (ASSIGN_UID, PIDX_UID, NAME) values (@p0, @p1, 'Start')", assign, I1)
        ' The assignment belongs to Stuhl's element I1. Without a user the call answers 204.
        ' Signed in, the body is the new INS_ID.
        Dim start = Function(hid As String, user As String) Ask($"doxWI/StartMaintain?pidxHID={hid}&assignUid={assign}&dateRemind=2024-05-01&dateMaintain=2024-06-01", user)
        Assert.Equal("204 ", start(Stuhl, Nothing))
        Dim insId = start(Stuhl, "dox").Substring(4)
        Assert.Equal({Stuhl, "0", "70"}, Row("select PIDX_HID, STATE, CRUID from ish_dox.MT_INSTANCES where INS_ID = @p0", insId))
        ' While that instance is pending, a second start on Stuhl answers 204, as does a start on
        ' the LG02 pump outside dox's rights.
        Assert.Equal({"204 ", "204 "}, {start(Stuhl, "dox"), start("LG02-GB01-EG01-P2", "dox")})
    End Sub

    <Fact>
    Public Sub GeraeteWeb_UserOrLink_Procedure_Expired()
        ' The person's UID serves as userToken, together with the batch id.
        Dim link = Function(pnr As String) $"doxInv/GeraeteWeb?userToken={Row("select UID from T_FMS_Person where PNR = @p0", pnr)(0)}&batchId={Batch}"
        Assert.Equal({"Laptop"}, Col(Table("doxInv/GeraeteWeb"), "NAME"))
        Assert.Equal({"Laptop"}, Col(Table(link("P70"), Nothing), "NAME"))
        ' P71's link, the person with a date, comes back with Expired true.
        Assert.Equal({"True"}, Col(Table(link("P71")), "Expired"))
        m_Site.SetConfig("DOXInv_WinAuthProcedure", "dbo.spDOXInv_WinAuth")
        Assert.Equal({"Laptop"}, Col(Table("doxInv/GeraeteWeb"), "NAME"))
        ' With a WinAuth procedure configured, the signed-in list still shows the laptop, but the
        ' anonymous link answers 204.
        Assert.Equal("204 ", Ask(link("P70"), Nothing))
    End Sub

    <Fact>
    Public Sub DeviceConfirmation_History_Lists_PersonInfo()
        Dim confirm = $"doxInv/ConfirmGeraetWeb?batchId={Batch}&device_status=2&hid={Laptop}"
        ' fremd (P71) can't alter Anna's confirmation
        Assert.Equal({"200 false", "200 true", "200 true"}, {Ask(confirm, Nothing), Ask(confirm), Ask(confirm.Replace("=2", "=3"), "fremd")})
        Assert.Equal({"2:Anna Alt:Laptop", "1:Anna Alt:Laptop"}, Table("doxInv/GetDeviceHistory?hid=" & Laptop, Nothing).Select(Function(h) String.Join(":", Vals(h, "bestaetigt_status", "IDENT", "NAME"))))
        Assert.Equal({"Laptop", "Anna Alt", "2"}, Vals(Table("doxInv/GetIndividualDevices").Single(), "NAME", "IDENT", "bestaetigt_status"))
        Assert.StartsWith("403", Ask("doxInv/GetIndividualDevices", "fremd"))
        ' "Alle" comes first, then each broadcast as its date in dd.MM.yyyy and the joined XML
        ' fields.
        Assert.Equal({"Alle", "02.01.2024 - ITB1T1"}, Col(Table("doxInv/GetComponentConfirmationBroadcast"), "beschr"))
        Assert.Equal({"anna@fm.de"}, Col(Table("doxInv/PersonenInformation?pnr=P70"), "Email"))
    End Sub
End Class
