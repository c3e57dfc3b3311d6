' Holds the descriptive data of application modules: names, icons, route, optional sub-routes and
' appspace id. It also keeps one shared registry of them keyed by name, filled lazily.
' GetAlleModule fills the registry on first use through BuildModuleList, which may read module
' texts and a web config flag. Through the second constructor it also translates i18n display
' names to German. CloneWithNewSubRoutes copies an instance through the first constructor, so a
' caller gets a variant with other sub-routes without touching the registered instance or needing
' a data source.
Imports System.Collections.Concurrent
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

Public Class TORTERIOModul
    ''' <summary>
    ''' In BuildModuleList each registry key equals this name. It can differ from the provided name,
    ''' e.g. "Prozess Dokumente" versus "ProzessDokumente", and several modules leave the provided
    ''' name empty.
    ''' </summary>
    Private m_ModuleName As String
    ''' <summary>
    ''' Name des Moduls so wie es im UI5-App.json und in der ProvidedModules steht
    ''' </summary>
    Private m_ProvidedName As String
    ''' <summary>
    ''' Either a literal text or an i18n binding of the form {i18n&gt;key}, which the second
    ''' constructor resolves to German for m_GermanDisplayName.
    ''' </summary>
    Private m_DisplayName As String

    Private m_GermanDisplayName As String

    ''' <summary>
    ''' Icon für die ModuleListe
    ''' </summary>
    Private m_Icon As String
    ''' <summary>
    ''' Icon für das Homepagebild
    ''' </summary>
    Private m_HomepageIcon As String

    ''' <summary>
    ''' Only stored and exposed here. BuildModuleList sets it True for Brandschutz, Eventmanagement,
    ''' FotoDokumentation and Prozess Dokumente, and for Ticketing when the UI5 ticket flag is off.
    ''' </summary>
    Private m_IsMVCModule As Boolean
    ''' <summary>
    ''' Route, so wie sie in der M_Router-Config steht.
    ''' Im Backend werden die Komponenten über die Route angesprochen, benötigt für die Prüfung der Zugriffsrechte
    ''' </summary>
    Private m_Route As String
    ''' <summary>
    ''' Maps a sub-route name to its display text, e.g. "liste" to an i18n binding. It is Nothing
    ''' for modules without sub-pages and is stored by reference, not copied.
    ''' </summary>
    Private m_SubRoutes As Dictionary(Of String, String)

    ''' <summary>
    ''' BuildModuleList sets this only for Inventarmanagement and passes Nothing for every other
    ''' module.
    ''' </summary>
    Private m_DoxAppspace As Guid?


    ''' <summary>
    ''' Shared by all threads and requests. It is empty until GetAlleModule or BuildModuleList fills
    ''' it and is never cleared in this class.
    ''' </summary>
    Private Shared m_AlleModule As New ConcurrentDictionary(Of String, TORTERIOModul)

    ''' <summary>
    ''' Gibt die Liste der verfügbaren TORTERIOModule zurück.
    ''' Das wird in FM_WebApi_Module kompiliert...
    ''' Eigentlich sollte hier die Liste der mit einem execute eingetragenen App-Module aus der Datenbank genommen werden.
    ''' </summary>
    Public Shared Function GetAlleModule(ds As TORTERIODataSource) As ConcurrentDictionary(Of String, TORTERIOModul)
        ' Locking on the dictionary makes the emptiness check and the fill one step, so two
        ' concurrent first calls through this method don't both run BuildModuleList.
        SyncLock m_AlleModule
            ' The registry is built only while it is empty. The data source passed on later calls
            ' is ignored, so texts and the ticket flag come from the first caller's source.
            If m_AlleModule?.Count <= 0 Then

                BuildModuleList(ds)
            End If

            Return m_AlleModule
        End SyncLock
    End Function

    ''' <summary>
    ''' Each entry goes in with TryAdd, which leaves an existing entry with the same key in place.
    ''' Calling this again changes nothing in the registry, but it still constructs every module and
    ''' runs their German translation lookups.
    ''' </summary>
    Public Shared Sub BuildModuleList(ds As TORTERIODataSource)
        m_AlleModule.TryAdd(
            "Brandschutz", 
            New TORTERIOModul(
            ds,
            "Brandschutz",
            "Brandschutz",
            "{i18n>WEB.brandschutz.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_Brandschutz_Wei",
            "~/Icons/Brandschutz.svg",
            True,
            "Brandschutz",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "Eventmanagement", New TORTERIOModul(
            ds,
            "Eventmanagement",
            "",
            "{i18n>WEB.event.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_Eventmanagement_Wei",
            "~/Icons/Eventmanagement.svg",
            True,
            "EventMgmt",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "FotoDokumentation", New TORTERIOModul(
            ds,
            "FotoDokumentation",
            "",
            "{i18n>WEB.fotodoku.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_Fotodokumentation_Wei",
            "~/Icons/Fotodokumentation.svg",
            True,
            "FotoDokumentation",
            Nothing
        ))

        ' This module's display name comes from module-specific texts rather than an i18n key. If
        ' there is no text table or no HeaderUeberschrift entry, the name is "". Since that does
        ' not start with {i18n>, it is also used unchanged as the German name.
        Dim hshText = FMCommon.GetIndividuelleModulText(ds, "ProzessDokumente")
        Dim txt = If(hshText IsNot Nothing AndAlso hshText.ContainsKey("HeaderUeberschrift"), hshText("HeaderUeberschrift"), "")
        m_AlleModule.TryAdd(
            "Prozess Dokumente", New TORTERIOModul(
            ds,
            "Prozess Dokumente",
            "ProzessDokumente",
            txt,
            "sap-icon://torterio/Modulicons_Prozessdokumente_Wei",
            "~/Icons/Prozessdokumente.svg",
            True,
            "ProzessDokumente",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "Auftragsverwaltung", New TORTERIOModul(
            ds,
            "Auftragsverwaltung",
            "Auftragsverwaltung",
            "{i18n>WEB.auftrag.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_Auftragsverwaltung_Wei",
            "~/Icons/Auftragsverwaltung.svg",
            False,
            "auftrag",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "AugmentedReality", New TORTERIOModul(
            ds,
            "AugmentedReality",
            "",
            "{i18n>WEB.ar.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_AugmentedReality_Wei",
            "~/Icons/AugmentedReality.svg",
            False,
            "ar",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "Büchermanagement", New TORTERIOModul(
            ds,
            "Büchermanagement",
            "Buechermanagement",
            "{i18n>WEB.buch.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_Bchermanagement_Wei",
            "~/Icons/Büchermanagement.svg",
            False,
            "buch",
            Nothing
        ))

        ' Sub-routes of the company module: the keys name the sub-pages, and the values are i18n
        ' bindings for their titles.
        Dim hcRoutesFirmenListe =
            New Dictionary(Of String, String) From {
                {"liste", "{i18n>WEB.firmen.Navigation$FirmenListe}"},
                {"telefon", "{i18n>WEB.firmen.Navigation$TelefonListe}"}
                }
        Dim firmenverwaltung As New TORTERIOModul(ds, "Firmenverwaltung",
            "",
            "{i18n>WEB.firmen.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_Firmenverwaltung_Wei",
            "~/Icons/Firmenverwaltung.svg",
            False,
            "firmenverwaltung",
            Nothing,
            hcRoutesFirmenListe
            )
        m_AlleModule.TryAdd("Firmenverwaltung",
            firmenverwaltung)
        '-----------------------------------------------------------------------------------
        Dim hcRoutes =
            New Dictionary(Of String, String) From {
                {"ProjektListe", "{i18n>WEB.projekt.Text$ProjektListe}"}
                }
        ' Uses a standard SAP icon for both the list icon and the homepage icon instead of an SVG
        ' file.
        Dim pm As New TORTERIOModul(
            ds,
            "projektmanagement",
            "Projektmanagement",
            "{i18n>WEB.projekt.Text$WebTitle}",
            "sap-icon://suitcase",
            "sap-icon://suitcase",
            False,
            "projektmanagement",
            Nothing,
            hcRoutes
        )
        m_AlleModule.TryAdd("projektmanagement", pm)
        '----------------------------------------------------------------
        m_AlleModule.TryAdd(
            "Lieferscheine", New TORTERIOModul(
            ds,
            "Lieferscheine",
            "",
            "{i18n>WEB.lieferscheine.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_Lieferscheine_Wei",
            "~/Icons/Lieferscheine.svg",
            False,
            "lieferscheine",
            Nothing
        ))

        Dim fms As New TORTERIOModul(
            ds,
            "FMSBaum",
            "FMSBaum",
            "{i18n>WEB.fmsbaum.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_FMSBaum_Wei",
            "~/Icons/FMSBaum.svg",
            False,
            "fmsbaum",
            Nothing
        )
        m_AlleModule.TryAdd(
            "FMSBaum",
            fms
        )

        '-------------------------------------------------------------
        m_AlleModule.TryAdd(
            "Inventarmanagement", New TORTERIOModul(
            ds,
            "Inventarmanagement",
            "",
            "{i18n>WEB.inventar.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_Inventarmanagement_Wei",
            "~/Icons/Inventarmanagement.svg",
            False,
            "inventar",
            WebFunctions.DOX.AppspaceIDInventar,
            Nothing
        ))
        m_AlleModule.TryAdd(
            "Liegenschaftsuebersicht", New TORTERIOModul(
            ds,
            "Liegenschaftsuebersicht",
            "Liegenschaftsuebersicht",
            "Liegenschaftsuebersicht",
            "sap-icon://torterio/Modulicons_Liegenschaftsmanagement_Wei",
            "~/Icons/Liegenschaftsmanagement.svg",
            False,
            "liegenschaftsuebersicht",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "Statistik", New TORTERIOModul(
            ds,
            "Statistik",
            "Statistik",
            "Statistik",
            "sap-icon://torterio/Modulicons_Statistik_Wei",
            "~/Icons/Statistik.svg",
            False,
            "statistik",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "PersonalRaumZuweisung", New TORTERIOModul(
            ds,
            "PersonalRaumZuweisung",
            "Personalbelegung",
            "{i18n>WEB.personalRaumZuweisung.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_PersonalRaumZuweisung_Wei",
            "~/Icons/PersonalRaumZuweisung.svg",
            False,
            "personalraumzuweisung",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "Energiemanagement", New TORTERIOModul(
            ds,
            "Energiemanagement",
            "Energiemanagement",
            "{i18n>WEB.energie.Text$WebTitle}",
            "sap-icon://torterio/Modulicons_Energiemanagement_Wei",
            "~/Icons/Energiemanagement.svg",
            False,
            "energie",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "Geräteliste", New TORTERIOModul(
            ds,
            "Geräteliste",
            "",
            "Geräteliste",
            "sap-icon://torterio/Modulicons_GerateListe_Wei",
            "~/Icons/GerateListe.svg",
            False,
            "doxInv",
            Nothing
        ))
        m_AlleModule.TryAdd(
            "Liegenschaftsmanagement", New TORTERIOModul(
            ds,
            "Liegenschaftsmanagement",
            "",
            "Liegenschaftsmanagement",
            "sap-icon://torterio/Modulicons_Liegenschaftsmanagement_Wei",
            "~/Icons/Liegenschaftsmanagement.svg",
            False,
            "liegenschaftsmanagement",
            Nothing
        ))

        ' The web config flag RKVView_UseUI5Ticket, False when absent, decides which Ticketing
        ' entry is registered. When it is set, the entry is a non-MVC module on route "ticket";
        ' otherwise it is an MVC module on route "Ticketing". The key is "Ticketing" either way.
        If FMWebLayer.GetWebConfigBoolean(ds, "RKVView_UseUI5Ticket", False) Then

            m_AlleModule.TryAdd(
                "Ticketing",
                New TORTERIOModul(
                ds,
                "Ticketing",
                "",
                "{i18n>WEB.ticketing.Text$WebTitle}",
                "sap-icon://torterio/Modulicons_Ticketsystem_Wei",
                "~/Icons/Ticketsystem.svg",
                False,
                "ticket",
                Nothing
            ))
        Else
            m_AlleModule.TryAdd(
                "Ticketing",
                New TORTERIOModul(
                ds,
                "Ticketing",
                "",
                "{i18n>WEB.ticketing.Text$WebTitle}",
                "sap-icon://torterio/Modulicons_Ticketsystem_Wei",
                "~/Icons/Ticketsystem.svg",
                True,
                "Ticketing",
                Nothing
            ))
        End If


    End Sub
    Public ReadOnly Property ModuleName As String
        Get
            Return m_ModuleName
        End Get
    End Property

    ''' <summary>
    ''' Name wie es wahrscheinlich in der UI5-App und in den ProvidedModuels verankert ist.
    ''' Holt man sich direkt aus den RKVView_BLL_* Assemblieslisten.
    ''' </summary>
    Public ReadOnly Property ProvidedName As String
        Get
            Return m_ProvidedName
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return m_DisplayName
        End Get
    End Property

    Public ReadOnly Property GermanDisplayName As String
        Get
            Return m_GermanDisplayName
        End Get
    End Property

    Public ReadOnly Property Icon As String
        Get
            Return m_Icon
        End Get
    End Property

    Public ReadOnly Property HomepageIcon As String
        Get
            Return m_HomepageIcon
        End Get
    End Property

    Public ReadOnly Property IsMVCModule As Boolean
        Get
            Return m_IsMVCModule
        End Get
    End Property

    ''' <summary>
    ''' Name wie es in der M_Router_Config eingetragen ist
    ''' </summary>
    Public ReadOnly Property Route As String
        Get
            Return m_Route
        End Get
    End Property

    Public ReadOnly Property DOXAppspace As Guid?
        Get
            Return m_DoxAppspace
        End Get
    End Property
    ''' <summary>
    ''' Unterseiten/Startmodule eines TORTERIO-Moduls in der Art "xxx(text)"
    ''' </summary>
    Public ReadOnly Property SubRoutes As Dictionary(Of String, String)
        Get
            ' Returns the stored dictionary itself, so changes made through it alter this instance
            ' for every holder. CloneWithNewSubRoutes gives a separate variant instead.
            Return m_SubRoutes
        End Get
    End Property


    ''' <summary>
    ''' Assigns every value as given, with no data source and no translation. CloneWithNewSubRoutes
    ''' uses it to carry an already translated German name over.
    ''' </summary>
    Public Sub New(moduleName As String,
                   providedName As String,
                   displayName As String,
                   icon As String,
                   homeIcon As String,
                   isMVCModule As Boolean,
                   route As String,
                   doxAppspace As Guid?,
                   subRoutes As Dictionary(Of String, String),
                   germanText As String)
        m_ModuleName = moduleName
        m_ProvidedName = providedName
        m_DisplayName = displayName
        m_Icon = icon
        m_HomepageIcon = homeIcon
        m_IsMVCModule = isMVCModule
        m_Route = route
        m_SubRoutes = subRoutes
        m_DoxAppspace = doxAppspace
        m_GermanDisplayName = germanText
    End Sub
    ''' <summary>
    ''' Used by BuildModuleList. Unlike the other constructor, it derives the German display name
    ''' itself, which is why it needs a data source.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource,
                   moduleName As String,
                   providedName As String,
                   displayName As String,
                   icon As String,
                   homeIcon As String,
                   isMVCModule As Boolean,
                   route As String,
                   doxAppspace As Guid?,
                   Optional subRoutes As Dictionary(Of String, String) = Nothing)
        m_ModuleName = moduleName
        m_ProvidedName = providedName
        m_DisplayName = displayName
        m_Icon = icon
        m_HomepageIcon = homeIcon
        m_IsMVCModule = isMVCModule
        m_Route = route
        m_SubRoutes = subRoutes
        m_DoxAppspace = doxAppspace
        ' For a Nothing name, displayName?.StartsWith gives Nothing, which the If treats as False,
        ' so the German name is then Nothing too.
        If displayName?.StartsWith("{i18n>") Then

            ' Strips the six-character prefix {i18n> and the last character. For example,
            ' "{i18n>WEB.auftrag.Text$WebTitle}" has 32 characters, so Substring(6, 25) passes
            ' "WEB.auftrag.Text$WebTitle" to the translation.
            m_GermanDisplayName = FMWebLayer.TranslateTextToGerman(ds, displayName.Substring(6, displayName.Length - 7))
        Else
            m_GermanDisplayName = displayName
        End If
    End Sub

    ''' <summary>
    ''' Copies all values except the sub-routes into a new instance through the first constructor.
    ''' No translation runs again, and the original, possibly held in the shared registry, keeps its
    ''' own sub-routes.
    ''' </summary>
    Public Function CloneWithNewSubRoutes(subRoutes As Dictionary(Of String, String)) As TORTERIOModul
        Return New TORTERIOModul(
                m_ModuleName,
                m_ProvidedName,
                m_DisplayName,
                m_Icon,
                m_HomepageIcon,
                m_IsMVCModule,
                m_Route,
                m_DoxAppspace,
                subRoutes,
                m_GermanDisplayName
            )
    End Function

End Class
