' Serves the web client's shell data: the navigation lists for the home page and side menu, the
' client route table, the resolution of a scanned QR or link value into a route with parameters,
' the ERROR entries of the server's default log, and an HTML dump of the plan-view debug
' procedures. GetHomeApps and GetRoutingData both build on GetNavList. GetNavList asks
' GetAuthorizedModules which modules the user may see and turns each one into a nav dictionary
' through GetSideNavItem. The semicolon list in the web config property "RKVView_Apps" is read in
' several places: it makes modules public and switches on the extra check link. GetLinkData first
' classifies the link, then walks its key=value pairs until one yields a route, using
' GetPIDXElementForHIDWithFallback for DOX HIDs.
Imports System.Data.Common
Imports System.Net
Imports System.Text
Imports DOX.Framework.Core
Imports TORTERIO.BLL
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure

Public Class WebCore
    ''' <summary>
    ''' File name joined to WebServerInteractions.WebServerPath when DefaultLogJavaScript reads the
    ''' log.
    ''' </summary>
    Public Const DefaultLog As String = "DefaultLog.txt"

    ''' <summary>
    ''' ermittelt die Liste der Navigationspunkte für die Anmeldeübersicht und die Home-Page
    ''' </summary>
    <WebFunction("web", requestType:=WebFunction.RequestTypes.POST, securityType:=WebFunction.WebSecurityType.None)>
    Public Shared Function GetHomeApps(ByVal ds As TORTERIODataSource, ByVal request As TORTERIOWebRequest, user As RKVViewWebUser, security As Secure.Interface.ISecurityProvider, doxInfra As InfrastructureContainer) As Object
        ' True makes each item carry the module's HomepageIcon instead of its side-menu Icon.
        Dim ln = GetNavList(ds, request, user, security, True, doxInfra)

        ' The config value is lowercased and split on ";" so the match ignores case;
        ' "Ticketing;CheckARES" becomes ["ticketing","checkares"], which contains "checkares". The
        ' item is appended after GetNavList has sorted, so it always ends up last.
        If FMWebLayer.GetWebConfigProperty(ds, "RKVView_Apps", "").ToLower.Split(";").ToList.Contains("CheckARES".ToLower) Then
            ' The trailing "/" is trimmed from the base URL so that appending "/WI/..." yields a
            ' single slash. The empty icon means GetSideNavItem adds no "icon" key.
            ln.Add(GetSideNavItem(ds, "i18n>WEB.common.Navigation$CheckARES", "", "link_blank://" & FMWebLayer.GetRKVViewWebURL(ds).TrimEnd("/") & "/WI/WI/UebersichtWartungsDef", "Check Ares", request))
        End If

        Return ln
    End Function


    ''' <summary>
    ''' Returns the sorted module navigation, the fixed footer entries and the route table in one
    ''' anonymous object.
    ''' </summary>
    <WebFunction("web", requestType:=WebFunction.RequestTypes.POST, securityType:=WebFunction.WebSecurityType.None, exportType:=WebFunction.JSExportType.Route)>
    Public Shared Function GetRoutingData(ds As TORTERIODataSource, request As TORTERIOWebRequest, user As RKVViewWebUser, security As Secure.Interface.ISecurityProvider, doxInfra As InfrastructureContainer) As Object
        Dim navList As New List(Of Dictionary(Of String, Object))
        Dim routes As New Dictionary(Of String, String)

        ' False selects the side-menu icons rather than the home-page icons.
        Dim homeNav = GetNavList(ds, request, user, security, False, doxInfra)
        ' Home is inserted at index 0 after GetNavList has sorted, so it stays first whatever its
        ' sortTitle.
        homeNav.Insert(0, GetSideNavItem(ds, "i18n>WEB.common.Navigation$Home", "sap-icon://home", "nav://home", FMWebLayer.TranslateTextToGerman(ds, "WEB.common.Navigation$Home")))


        ' Both branches register the same route keys and differ only in the target view. Without a
        ' user, every route name still resolves, but to the NotAllowed view. A key added to only
        ' one branch would exist only for that login state, and Dictionary.Add throws on a
        ' repeated key.
        If user IsNot Nothing Then
            routes.Add("ar", "ar.AR")
            routes.Add("auftrag", "auftrag.Auftrag")
            routes.Add("detailViews", "detailViews.DetailViews")
            routes.Add("dox", "dox.DOX")
            routes.Add("firmenverwaltung", "firmenverwaltung.Firmenverwaltung")
            routes.Add("usersettings", "core.views.UserSettings")
            routes.Add("lieferscheine", "lieferscheine.LS")
            routes.Add("fmsbaum", "fmsbaum.FMSBaum")
            routes.Add("prozessdokumente", "prozessdokumente.PD")
            routes.Add("liegenschaftsuebersicht", "liegenschaftsuebersicht.LG")
            routes.Add("personalraumzuweisung", "personalraumzuweisung.PRZ")
            routes.Add("energie", "energie.Energie")
            routes.Add("statistik", "statistik.STATS")
            routes.Add("doxInv", "doxInv.doxInv")
            routes.Add("projektmanagement", "projektmanagement.projektmanagement")

            routes.Add("liegenschaftsmanagement", "liegenschaftsmanagement.liegenschaftsmanagement")
            routes.Add("flaechenmanagement", "flaechenmanagement.flaechenmanagement")
            routes.Add("planview", "planview.planview")
            routes.Add("kostenstellen", "kostenstellen.Kostenstellen")
            routes.Add("reinigung", "reinigung.Reinigung")
            routes.Add("vorlage", "vorlage.Vorlage")

            routes.Add("ifcplan", "ifcplan.IFCPlan")

        Else
            routes.Add("ar", "core.views.NotAllowed")
            routes.Add("auftrag", "core.views.NotAllowed")
            routes.Add("detailViews", "core.views.NotAllowed")
            routes.Add("dox", "core.views.NotAllowed")
            routes.Add("firmenverwaltung", "core.views.NotAllowed")
            routes.Add("usersettings", "core.views.NotAllowed")
            routes.Add("lieferscheine", "core.views.NotAllowed")
            routes.Add("fmsbaum", "core.views.NotAllowed")
            routes.Add("prozessdokumente", "core.views.NotAllowed")
            routes.Add("liegenschaftsuebersicht", "core.views.NotAllowed")
            routes.Add("personalraumzuweisung", "core.views.NotAllowed")
            routes.Add("energie", "core.views.NotAllowed")
            routes.Add("statistik", "core.views.NotAllowed")
            routes.Add("doxInv", "core.views.NotAllowed")
            routes.Add("projektmanagement", "core.views.NotAllowed")

            routes.Add("liegenschaftsmanagement", "core.views.NotAllowed")
            routes.Add("flaechenmanagement", "core.views.NotAllowed")
            routes.Add("planview", "core.views.NotAllowed")
            routes.Add("kostenstellen", "core.views.NotAllowed")
            routes.Add("reinigung", "core.views.NotAllowed")
            routes.Add("vorlage", "core.views.NotAllowed")

            routes.Add("ifcplan", "core.views.NotAllowed")
        End If


        ' The fixed entries are never sorted and keep this insertion order.
        navList.Add(GetSideNavItem(ds, "i18n>WEB.common.Navigation$Alsavex", "sap-icon://chain-link", "link_blank://http://vendor.example/", FMWebLayer.TranslateTextToGerman(ds, "WEB.common.Navigation$Alsavex")))
        navList.Add(GetSideNavItem(ds, "i18n>WEB.common.Navigation$Help", "sap-icon://sys-help", "link_blank://http://vendor.example/RKVViewWeb/Help/#/", FMWebLayer.TranslateTextToGerman(ds, "WEB.common.Navigation$Help")))

        Dim version = WebServerInteractions.Version
        Dim vtext = GetSideNavItem(ds, "Version: " & version.Major & "." & version.Minor & "." & version.Build, "sap-icon://hint", "void://", "ZZZ")
        Dim vitems As New Dictionary(Of String, String)
        ' The build date becomes a single child entry formatted dd.MM.yyyy.
        vitems.Add("title", "Datum: " & WebServerInteractions.BuildDate.ToString("dd.MM.yyyy"))
        vitems.Add("key", "void://")
        ' The child goes under "items", the same shape GetNavList uses for sub-routes.
        vtext.Add("items", New List(Of Dictionary(Of String, String)) From {vitems})
        navList.Add(vtext)

        ' The names navigation, fixednavigation and routing are the property names the caller
        ' receives.
        Return New With {.navigation = homeNav, .fixednavigation = navList, .routing = routes}
    End Function

    ''' <summary>
    ''' Turns every authorized module into a nav dictionary, attaches sub-route children, drops
    ''' modules listed in "RKVView_AppsDisabled" and sorts the rest by German display name.
    ''' </summary>
    Private Shared Function GetNavList(ds As TORTERIODataSource, request As TORTERIOWebRequest, user As RKVViewWebUser, security As Secure.Interface.ISecurityProvider, homePageIcons As Boolean, doxInfra As InfrastructureContainer) As List(Of Dictionary(Of String, Object))
        Dim ln As New List(Of Dictionary(Of String, Object))

        ' Each tuple pairs a module with the nav key built in GetAuthorizedModules.
        For Each app In GetAuthorizedModules(ds, user, security, doxInfra)
            Dim icon As String = app.Item1.Icon
            If homePageIcons Then
                icon = app.Item1.HomepageIcon
            End If
            Dim navItem As Dictionary(Of String, Object) = GetSideNavItem(ds, app.Item1.DisplayName, icon, app.Item2, app.Item1.GermanDisplayName, request)

            ' With the null-conditional chain, Nothing for SubRoutes makes the comparison Nothing,
            ' which If treats as False, so no "items" key is added.
            If app.Item1?.SubRoutes?.Count > 0 Then
                Dim items As New List(Of Dictionary(Of String, Object))
                For Each subRoute In app.Item1.SubRoutes
                    ' hasUserRightsToSubItems returns True for every provider, including Nothing,
                    ' so every sub-route is listed.
                    If hasUserRightsToSubItems(security) Then
                        items.Add(GetSideNavItem(ds, subRoute.Value, "", "nav://" & subRoute.Key, app.Item1.GermanDisplayName))
                    End If
                Next

                navItem.Add("items", items)
            End If

            ' The disabled list is matched case-insensitively on ModuleName after the item is
            ' built. A module that is public or permitted can still be hidden here.
            If FMWebLayer.GetWebConfigProperty(ds, "RKVView_AppsDisabled", "").ToLower.Split(";").ToList.Contains(app.Item1.ModuleName.ToLower) = False Then
                ln.Add(navItem)
            End If
        Next

        ' A Nothing sortTitle is mapped to "" before CompareTo, so such items sort first instead
        ' of failing.
        ln.Sort(Function(x, y) If(x("sortTitle"), "").CompareTo(If(y("sortTitle"), ""))) ' LINQ aus irgendeinem Grund nicht möglich, da sonst die Attribute verloren gehen.

        Return ln
    End Function

    ''' <summary>
    ''' Returns True without looking at the provider.
    ''' </summary>
    Private Shared Function hasUserRightsToSubItems(security As Secure.Interface.ISecurityProvider) As Object
        ' NEU: besser als LINKs im Menü einen so sich berechtigte User ODER Prüfung ob Anlagen vorhanden sind.
        Return True
    End Function

    ''' <summary>
    ''' Gibt alle Ishmodul-Objekte zurück für die der anfragende User (user) Berechtigungen hat
    ''' </summary>
    ''' <param name="security">kann nothing sein</param>
    Private Shared Function GetAuthorizedModules(ds As TORTERIODataSource,
                                                 user As RKVViewWebUser,
                                                 security As Secure.Interface.ISecurityProvider,
                                                 doxInfra As InfrastructureContainer) As List(Of Tuple(Of TORTERIOModul, String))
        ' Collects the visible modules with their nav keys. For a logged-in user each module is
        ' tested in turn against the public list, the security policy and the DOX appspaces. For
        ' an anonymous user only the public ticketing and book modules can appear.
        Dim result As New List(Of Tuple(Of TORTERIOModul, String))
        ' GetAlleModule yields a keyed collection whose entries are read through .Value below and
        ' through .Item(name) in the anonymous branch.
        Dim allModules = TORTERIOModul.GetAlleModule(ds)
        ' Lowercased so the public test matches ModuleName.ToLower case-insensitively.
        Dim publicModuleNames = FMWebLayer.GetWebConfigProperty(ds, "RKVView_Apps", "").ToLower.Split(";").ToList


        'Datenbearbeiter müssen immer alle Module (auch die mit Berechtigung) sehen.
        'Aber diese Berechtigungen sind auf die Seiten nicht eingeschränkt, da er auch lesen darf.

        If user IsNot Nothing Then
            ' Alle Berechtigten Module sammeln und zurückgeben
            For Each moduleEntry In allModules
                Dim currentModule As TORTERIOModul = moduleEntry.Value
                ' A module listed in "RKVView_Apps" is readable before any policy is consulted.
                Dim canRead As Boolean = publicModuleNames.Contains(currentModule.ModuleName.ToLower)

                ' --> module is public
                ' if module is public --> do not check for additional sec policies
                If Not canRead AndAlso Not String.IsNullOrWhiteSpace(currentModule.ProvidedName) AndAlso Not security Is Nothing Then
                    ' Reached only for non-public modules that have a ProvidedName when a provider
                    ' is present; either read or write rights grant visibility.
                    Dim sp As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicy(currentModule.ProvidedName)

                    canRead = sp.AllowRead Or sp.AllowWrite

                End If

                ' Last chance: the module is shown when its DOX appspace is registered in
                ' doxInfra.
                If Not canRead Then
                    If currentModule.DOXAppspace IsNot Nothing Then
                        canRead = doxInfra.AppSpaces.ContainsKey(currentModule.DOXAppspace.Value)
                    End If
                End If

                If canRead Then
                    ' The order module is replaced by the one CloneWithNewSubRoutes returns, which
                    ' carries one sub-route per area the security provider allows.
                    If currentModule.ModuleName = "Auftragsverwaltung" Then
                        currentModule = currentModule.CloneWithNewSubRoutes(GetAtvBereicheForModulSubRoutes(ds, security))
                    End If
                    result.Add(New Tuple(Of TORTERIOModul, String)(currentModule, If(currentModule.IsMVCModule, "nav://mvc/", "nav://") & currentModule.Route))
                End If
            Next
        Else
            ' User is not logged in, thus check only public modules
            ' add module ticketing
            If publicModuleNames.Contains("Ticketing_Public".ToLower) Then
                ' Each of the two anonymous modules is added only when its "_Public" entry appears
                ' in "RKVView_Apps".
                Dim ticketingModule As TORTERIOModul = allModules.Item("Ticketing")

                If ticketingModule IsNot Nothing Then
                    result.Add(New Tuple(Of TORTERIOModul, String)(ticketingModule, If(ticketingModule.IsMVCModule, "nav://mvc/", "nav://") & ticketingModule.Route))
                End If
            End If

            ' add module buechermanagement   
            If publicModuleNames.Contains("Büchermanagement_Public".ToLower) Then
                Dim bookmanagementModule As TORTERIOModul = allModules.Item("Büchermanagement")

                If bookmanagementModule IsNot Nothing Then
                    result.Add(New Tuple(Of TORTERIOModul, String)(bookmanagementModule, If(bookmanagementModule.IsMVCModule, "nav://mvc/", "nav://") & bookmanagementModule.Route))
                End If
            End If


        End If

        'Liste mit alllen berechtigten Ishmodulen returnen
        Return result
    End Function

    Public Shared Function GetAtvBereicheForModulSubRoutes(ds As TORTERIODataSource, security As Secure.Interface.ISecurityProvider) As Dictionary(Of String, String)
        Dim resultTable = FMAuftragsverwaltung.GetBereiche(ds, security)
        Dim resultDic As New Dictionary(Of String, String)

        For Each row As DataRow In resultTable.Rows
            ' Dictionary.Add throws if two rows share an ID.
            resultDic.Add($"auftragliste?bereich={row("ID").ToString}", row("NAME").ToString)
        Next

        Return resultDic
    End Function

    Private Shared Function GetSideNavItem(ds As TORTERIODataSource, title As String, icon As String, action As String, sortTitle As String, Optional request As TORTERIOWebRequest = Nothing) As Dictionary(Of String, Object)
        Dim ret As New Dictionary(Of String, Object)

        If Not String.IsNullOrWhiteSpace(title) AndAlso title.StartsWith("i18n>") Then
            ret.Add("title", "{" & title & "}")
        Else
            ret.Add("title", title)
        End If

        If Not String.IsNullOrWhiteSpace(icon) Then
            If icon.StartsWith("sap-icon://") Then
                ret.Add("icon", icon)
            ElseIf icon.StartsWith("~") AndAlso request IsNot Nothing Then
                ' The base URL's trailing "/" is trimmed and the "~" removed, so "~/img/a.png"
                ' becomes the base followed by "/img/a.png".
                ret.Add("icon", TORTERIO.BLL.FMWebLayer.GetRKVViewWebURL(ds).TrimEnd("/") & icon.TrimStart("~"))
            End If
        End If
        ' "key" and "sortTitle" are always present; GetNavList sorts on "sortTitle".
        ret.Add("key", action)
        ret.Add("sortTitle", sortTitle)
        Return ret
    End Function

    ''' <summary>
    ''' Resolves a scanned or typed link into displayName, route and routeParams. When nothing
    ''' resolves, "error" and "errorText" are added as well.
    ''' </summary>
    <WebFunction("web", requestType:=WebFunction.RequestTypes.POST, securityType:=WebFunction.WebSecurityType.None)>
    Public Shared Function GetLinkData(ds As TORTERIODataSource, link As String) As Dictionary(Of String, Object)
        Dim linktype As String = ""
        Dim hidorrkvid = ""
        Dim gewerkid = ""
        Dim restOfUrl = ""

        Dim ret As New Dictionary(Of String, Object)

        'wenn es ein Link ist: 
        ' - den Name aus dem Wert auslesen
        ' - übrige Werte auslesen und in die URL einführen

        If link.ToLower Like "https://*.html" Or link.ToLower Like "http://*.html" Then
            ' The text after the last "/" loses ".html" and any "/", so ".../<guid>.html" leaves
            ' "<guid>".
            Dim elementGuid = link.ToLower.Substring(link.LastIndexOf("/")).Replace(".html", "").Replace("/", "")
            Dim tmpguid As Guid
            If Guid.TryParse(elementGuid, tmpguid) Then
                ' Der Teil right of "/" und left of ".html" ist eine ELEMENT_GUID. 
                ' Bin mir eigentlich schon recht sicher. 
                Dim rkvIdAndGewerk = FMRKVLayer.SelectRkvIdFromElementGuid(ds, elementGuid)

                If rkvIdAndGewerk IsNot Nothing Then
                    link = rkvIdAndGewerk.Item1
                    gewerkid = rkvIdAndGewerk.Item2.ToString
                End If
            End If
        End If

        If link.Contains("#/goto?") AndAlso link.Length > link.IndexOf("?") + 1 Then
            restOfUrl = link.Substring(link.IndexOf("?") + 1)
            '#/goto?aa=bb&cc=dd&ff=22
        ElseIf link.StartsWith("ish://") Then
            restOfUrl = link.Substring("ish://".Length)
        ElseIf link <> String.Empty Then
            Dim rkvdt = FMRKVLayer.SelectRkvElementsByRkvId(ds, link)
            If rkvdt IsNot Nothing AndAlso rkvdt.Rows.Count > 0 Then
                linktype = "rkvElement"
                hidorrkvid = link
                ' The trade is taken from the first matching row.
                gewerkid = rkvdt.Rows(0).Item("gewerk_id")
            Else
                ' Because hid is passed ByRef, a hit through the fallback prefix rewrites link, so
                ' hidorrkvid stores the prefixed HID.
                If GetPIDXElementForHIDWithFallback(ds, link) IsNot Nothing Then
                    linktype = "dox"
                    hidorrkvid = link
                End If
            End If
        End If

        ' "aa=bb&cc=dd" splits into ["aa=bb","cc=dd"]. An empty restOfUrl yields one empty part,
        ' so the loop still runs once with the values set above.
        Dim parts As String() = restOfUrl.Split("&".ToCharArray)
        Dim dispName = ""
        Dim route = ""
        Dim routeParams As New Dictionary(Of String, Object)

        ' zumindest der Property-Teil
        For Each prop In parts
            If prop.Contains("=") Then
                Dim informationPair = prop.Split("=")
                ' Only a part with exactly one "=" overrides linktype and hidorrkvid; "a=b=c" is
                ' skipped and the earlier values stay.
                If informationPair.Length = 2 Then
                    linktype = informationPair(0)
                    hidorrkvid = informationPair(1)
                End If
            End If

            If String.IsNullOrWhiteSpace(linktype) AndAlso String.IsNullOrWhiteSpace(hidorrkvid) Then
                ' falls kein key=value enthalten im Link ist, dann nehmen wir den HID bzw. die RKV_ID 
                linktype = "tga"
                hidorrkvid = link
            End If

            ' hidorrkvid is passed ByRef too, so the "hid" parameter carries the prefixed HID when
            ' the fallback matched.
            If linktype = "tga" OrElse linktype = "dox" Then
                Dim pidx = GetPIDXElementForHIDWithFallback(ds, hidorrkvid)
                If pidx IsNot Nothing Then
                    dispName = pidx.Name
                    route = "dox/anlage"
                    routeParams.Add("hid", hidorrkvid)
                End If
            ElseIf linktype = "buch" AndAlso Integer.TryParse(hidorrkvid, 0) Then
                Dim bd = ds.RunQuery("select * from T_BU_INVENTAR where ID = @id", ds.GetNewParameter("@id", Integer.Parse(hidorrkvid)))
                If bd?.Rows?.Count > 0 Then
                    dispName = bd.Rows(0)("Titel")
                    route = "buch/details"
                    routeParams.Add("buchid", hidorrkvid)
                End If
            ElseIf linktype = "buch" Then ' buchnummer
                Dim bd = ds.RunQuery("select * from T_BU_INVENTAR where InvNr = @id", ds.GetNewParameter("@id", hidorrkvid))
                ' -1 is never sent: routeParams gets the ID only when a row is found.
                Dim buchId = -1
                If bd?.Rows?.Count > 0 Then
                    dispName = bd.Rows(0)("Titel")
                    buchId = bd.Rows(0)("ID")
                    route = "buch/details"
                    routeParams.Add("buchid", buchId)
                End If
            ElseIf linktype = "energie" Then
                Dim bd = ds.RunQuery("select ZAEHLER_NAME FROM [T_EM_ZAEHLER] WHERE [ZAEHLER_ID] = @id", ds.GetNewParameter("@id", hidorrkvid))
                If bd?.Rows?.Count > 0 Then
                    dispName = bd.Rows(0)("ZAEHLER_NAME")
                    route = "energie/ZaehlerDetails"
                    routeParams.Add("zaehlerID", hidorrkvid)
                End If
            ElseIf linktype = "rkvElement" OrElse linktype = "rkv_id" Then
                dispName = ""
                route = "detailViews/rkvElement"
                routeParams.Add("rkvid", hidorrkvid)
                routeParams.Add("gewerkid", gewerkid)
            End If

            ' The first part that yields a route wins; in "x=1&buch=42" the unknown "x" resolves
            ' nothing and "buch=42" supplies the route.
            If route <> String.Empty Then Exit For
        Next

        ' The error keys are added alongside the three normal keys, which then hold empty values.
        If String.IsNullOrWhiteSpace(route) Then
            ret.Add("error", "invalid")
            ret.Add("errorText", "Der angegebene QR code ist ungültig!")
        End If

        ret.Add("displayName", dispName)
        ret.Add("route", route)
        ret.Add("routeParams", routeParams)

        Return ret
    End Function

    ''' <summary>
    ''' Looks up the HID as given and, if that misses and "DOX_QRLinkFallbackPrefix" is set, looks
    ''' up prefix plus HID. On a prefixed hit, hid is rewritten for the caller, so prefix "pre:" and
    ''' hid "X" leave hid as "pre:X". Returns the entry or Nothing.
    ''' </summary>
    Private Shared Function GetPIDXElementForHIDWithFallback(ds As TORTERIODataSource, ByRef hid As String)
        ' Die alte Prozedur lade die Dienstprodukte fälschlich direkt anhand des HIDs.
        ' So wurden auch Anlagen die als Reguliert markiert waren, aber eigentlich ohne Überwachung sind, im Web angezeigt.

        ' Bei der neusten Umstellung (MAI 2019) wurden die QR Codes umgestellt, so dass die Doordsgoord-Organisation zu Beginn gestempelt wird.
        'DO>99.99.99.02859.99999["SG-TYPEHID"]praa.000.99999.9999(0,10).99999."KST-ORGAHID"puio.de.999.99999["sg-orgacode"]></OBJAnlage>
        ' Somit darf der Fallback Prefix "ortowner::" nicht mehr direkt verwendet werden. Der HID entspricht jetzt dem alten Fallback HID, somit alte / neue QR-CODES gleich genutzt werden können.

        ' Es muss jetzt zuerst der HID gesucht werden und wenn es die Anlage nicht gibt mit dem direktem HID gesucht werden.
        Dim doxFallbackPrefix As String = FMWebLayer.GetWebConfigProperty(ds, "DOX_QRLinkFallbackPrefix", "")
        Dim elementpidx As PIDXEntry = DataElements.SelectElement(ds, New HID(hid), "")

        ' The fallback runs only after a direct miss and with a non-blank prefix.
        If elementpidx Is Nothing AndAlso Not String.IsNullOrWhiteSpace(doxFallbackPrefix) Then
            elementpidx = DataElements.SelectElement(ds, New HID(doxFallbackPrefix & hid), "")
            If elementpidx IsNot Nothing Then hid = doxFallbackPrefix & hid
        End If

        Return elementpidx
    End Function

    ''' <summary>
    ''' Liest die defaultLog.txt aus dem WebServerpfad dem javascript und gibt die Daten als List zurück
    ''' </summary>
    <WebFunction("web")>
    Public Shared Function DefaultLogJavaScript(ds As TORTERIODataSource, security As Secure.Interface.ISecurityProvider, dateFrom As Date, dateTo As Date, isWeb As Boolean) As List(Of DefaultLogEntry)
        ' Reads DefaultLog.txt and returns the ERROR entries dated within the range, each with its
        ' continuation lines.
        Dim ret As New List(Of DefaultLogEntry)
        Dim path = IO.Path.Combine(WebServerInteractions.WebServerPath, DefaultLog)

        Dim dtFromString As String
        ' yyyy-MM-dd is fixed-width and zero-padded, so the ordinal comparison of the first ten
        ' characters below follows calendar order.
        dtFromString = dateFrom.ToString("yyyy-MM-dd")
        ' Only entries stamped from dateFrom to dateTo, both days included (yyyy-MM-dd prefix), are collected.
        Dim dtToString As String = dateTo.ToString("yyyy-MM-dd")

        ' A missing file yields an empty list.
        If IO.File.Exists(path) Then
            ' FileShare.ReadWrite allows opening the log while another writer still holds it open.
            Using fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Using sr As New IO.StreamReader(fs)
                    Dim lastItem As DefaultLogEntry = Nothing
                    Dim aLine As String = sr.ReadLine()

                    Do Until aLine Is Nothing
                        ' A line starting with the time stamp is a new entry: an error of the
                        ' range opens an item, any other entry closes the open one. Every other
                        ' line is appended to the open entry as a continuation.
                        Dim isEntry = Date.TryParseExact(Left(aLine, 23), "yyyy-MM-dd HH:mm:ss,fff", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing)
                        Dim day = Left(aLine, 10)
                        ' "ERROR" is searched anywhere in the line, not just in the level field.
                        If isEntry AndAlso String.CompareOrdinal(day, dtFromString) >= 0 AndAlso String.CompareOrdinal(day, dtToString) <= 0 AndAlso aLine.Contains("ERROR") Then
                            ' wir suchen nur die Errors raus
                            If lastItem IsNot Nothing Then
                                ret.Add(lastItem)
                            End If

                            lastItem = New DefaultLogEntry
                            ' The layout is fixed: "yyyy-MM-dd HH:mm:ss,fff, ERROR, text"
                            ' splits on "," into timestamp, fff, level and message. The message
                            ' keeps its own commas. A shorter line throws.
                            lastItem.Date = aLine.Substring(0, 19) ' == yyyy-MM-dd HH:mm:ss
                            lastItem.LogLevel = aLine.Split(",")(2).Trim
                            ' Limiting the split to four parts means ", 123, ERROR, a, b" yields
                            ' the message "a, b".
                            lastItem.ErrorMessage = aLine.Split({","c}, 4)(3).Trim

                        ElseIf isEntry AndAlso lastItem IsNot Nothing Then
                            ret.Add(lastItem)
                            lastItem = Nothing
                        ElseIf lastItem IsNot Nothing Then
                            lastItem.ErrorMessage &= Environment.NewLine & aLine.Trim
                        End If
                        aLine = sr.ReadLine()
                    Loop

                    ' The last open item is flushed because no later entry line closes it.
                    If lastItem IsNot Nothing Then
                        ret.Add(lastItem)
                    End If
                End Using
            End Using
        End If

        Return ret
    End Function

    <WebDataType>
    Public Class DefaultLogEntry
        Public Property [Date] As String
        Public Property LogLevel As String
        Public Property ErrorMessage As String
    End Class

    <WebFunction("web")>
    Public Shared Function Debug_PlanView(ds As TORTERIODataSource, security As Secure.Interface.ISecurityProvider, project As Integer) As TORTERIOWebResponse
        ' Only SG admins get the dump; everyone else receives 401 Unauthorized.
        If security.IsUserSGAdmin Then
            Dim sb As New StringBuilder
            ' Each procedure's name is written as plain text before its table; all eight
            ' procedures receive the same @ProjectID.
            sb.Append("Debug_PlanView_FmsProject")
            DataTableToHtmlStringBuilder(ds.ExcecuteProcedureQuery("Debug_PlanView_FmsProject", {ds.GetNewParameter("@ProjectID", project)}), sb)
            sb.Append("Debug_PlanView_Webplan")
            DataTableToHtmlStringBuilder(ds.ExcecuteProcedureQuery("Debug_PlanView_Webplan", {ds.GetNewParameter("@ProjectID", project)}), sb)
            sb.Append("Debug_PlanView_Areas")
            DataTableToHtmlStringBuilder(ds.ExcecuteProcedureQuery("Debug_PlanView_Areas", {ds.GetNewParameter("@ProjectID", project)}), sb)
            sb.Append("Debug_PlanView_Geoms")
            DataTableToHtmlStringBuilder(ds.ExcecuteProcedureQuery("Debug_PlanView_Geoms", {ds.GetNewParameter("@ProjectID", project)}), sb)
            sb.Append("Debug_PlanView_UebernahmeBeschreib")
            DataTableToHtmlStringBuilder(ds.ExcecuteProcedureQuery("Debug_PlanView_UebernahmeBeschreib", {ds.GetNewParameter("@ProjectID", project)}), sb)
            sb.Append("Debug_PlanView_UebernahmeDefinition")
            DataTableToHtmlStringBuilder(ds.ExcecuteProcedureQuery("Debug_PlanView_UebernahmeDefinition", {ds.GetNewParameter("@ProjectID", project)}), sb)
            sb.Append("Debug_PlanView_Kameras")
            DataTableToHtmlStringBuilder(ds.ExcecuteProcedureQuery("Debug_PlanView_Kameras", {ds.GetNewParameter("@ProjectID", project)}), sb)
            sb.Append("Debug_PlanView_Pins")
            DataTableToHtmlStringBuilder(ds.ExcecuteProcedureQuery("Debug_PlanView_Pins", {ds.GetNewParameter("@ProjectID", project)}), sb)
            ' The page is returned as UTF-8 text/html with status 200.
            Return New TORTERIOWebResponse("text/html", Encoding.UTF8, sb.ToString, HttpStatusCode.OK)
        Else
            Return New TORTERIOWebResponse(HttpStatusCode.Unauthorized)
        End If
    End Function

    ''' <summary>
    ''' Appends a bordered table: one header row of HTML-encoded column names, then one row per
    ''' DataRow with every cell HTML-encoded.
    ''' </summary>
    Private Shared Sub DataTableToHtmlStringBuilder(ByVal dt As DataTable, ByVal sb As StringBuilder)
        sb.Append("<table border>")

        sb.Append("<tr>")

        For Each column As DataColumn In dt.Columns
            sb.Append("<th>" & System.Web.HttpUtility.HtmlEncode(column.ColumnName) & "</th>")
        Next

        sb.Append("</tr>")

        For Each row As DataRow In dt.Rows
            sb.Append("<tr>")
            For Each column As DataColumn In dt.Columns
                sb.Append("<td>" & System.Web.HttpUtility.HtmlEncode(row(column)) & "</td>")
            Next
            sb.Append("</tr>")
        Next
        sb.Append("</table>")
    End Sub

End Class
