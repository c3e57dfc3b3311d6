Imports Secure.Interface
Imports TORTERIO.BLL.Report

Namespace Global.TORTERIO.BLL.Baudoku

    ''' <summary>
    ''' A report on defects with its filters; an empty filter (Nothing, no items, 0) lets every defect through.
    ''' </summary>
    Public Class BaudokuReportParam
        Inherits BaseReportParam

        Public Property FMSProjectIDs As List(Of Integer)
        Public Property AuftragStatus As List(Of Integer)
        Public Property MangelArtUIDs As List(Of Guid)
        Public Property MangelUids As List(Of Guid)
        ''' <summary>Defects picked by their position on the plan.</summary>
        Public Property MangelPosUids As List(Of Guid)
        ''' <summary>Creation date of the defect.</summary>
        Public Property VonDatum As Date?
        Public Property BisDatum As Date?
        ''' <summary>Due date of the defect's order.</summary>
        Public Property ErledigungVon As Date?
        Public Property ErledigungBis As Date?
        ''' <summary>Users who recorded the defects.</summary>
        Public Property Users As List(Of Integer)
        Public Property Firmen As List(Of Integer)
        Public Property Dringlichkeit As List(Of Guid)
        Public Property Gefaehrdung As List(Of Guid)
        Public Property Gewerke As List(Of Guid)
        Public Property VisibilityLevel As Integer
        ''' <summary>Part of the defect's text.</summary>
        Public Property NameFilter As String
        ''' <summary>The company's name, or a part of it unless ExakterText.</summary>
        Public Property FirmaTextFilter As String
        Public Property ExakterText As Boolean
        ''' <summary>Parts of the order number and of the internal number.</summary>
        Public Property Nummer As String
        Public Property NummerIntern As String
        Public Property BauprojektIDs As List(Of Integer)
        Public Property Titel As String
        Public Property Beschreibung As String
        Public Property Settings As BaudokuReportSettings

        Public Sub New(security As ISecurityProvider)
            ErstellerID = security.CurrentUser.ID
            ErstellerName = security.CurrentUser.Name
        End Sub

        ''' <summary>
        ''' The filters as the SQL parameters the defect queries take: lists joined with ';', Nothing when empty; the
        ''' title and the description as report parameters.
        ''' </summary>
        Public Sub GenerateSqlParameters()
            For Each f In New Dictionary(Of String, IEnumerable) From {
                    {"@ProjectIds", FMSProjectIDs}, {"@AuftragStatus", AuftragStatus}, {"@MangelArtUids", MangelArtUIDs},
                    {"@MangelUids", MangelUids}, {"@MangelPosUids", MangelPosUids}, {"@Users", Users}, {"@Firmen", Firmen},
                    {"@Dringlichkeit", Dringlichkeit}, {"@Gefaehrdung", Gefaehrdung}, {"@Gewerke", Gewerke}, {"@BauprojektIds", BauprojektIDs}}
                Dim items = If(f.Value, {}).Cast(Of Object).Select(Function(x) x.ToString()).ToList()
                AddSqlParameter(f.Key, If(items.Count = 0, Nothing, String.Join(";", items)))
            Next
            AddSqlParameter("@VonDatum", VonDatum)
            AddSqlParameter("@BisDatum", BisDatum)
            AddSqlParameter("@ErledigungVon", ErledigungVon)
            AddSqlParameter("@ErledigungBis", ErledigungBis)
            AddSqlParameter("@VisibilityLevel", VisibilityLevel)
            AddSqlParameter("@NameFilter", If(String.IsNullOrEmpty(NameFilter), Nothing, NameFilter))
            AddSqlParameter("@Firma", If(String.IsNullOrEmpty(FirmaTextFilter), Nothing, FirmaTextFilter))
            AddSqlParameter("@ExakterText", ExakterText)
            AddSqlParameter("@Nummer", If(String.IsNullOrEmpty(Nummer), Nothing, Nummer))
            AddSqlParameter("@NummerIntern", If(String.IsNullOrEmpty(NummerIntern), Nothing, NummerIntern))
            AddReportParameter("Titel", Titel)
            AddReportParameter("Beschreibung", Beschreibung)
        End Sub
    End Class

    ''' <summary>
    ''' The installation's settings for defect reports (setting Baudoku_ReportSettings, JSON), handed to the report.
    ''' </summary>
    Public Class BaudokuReportSettings
    End Class

End Namespace
