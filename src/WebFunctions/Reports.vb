Imports System.Data.Common
Imports System.IO.Path
Imports System.Net
Imports System.Text
Imports Ical.Net
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.BLL.FMBaudoku
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.BLL.Report
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.PM.Runtime
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json
Imports Secure.Interface

Namespace WebFunctions

	''' <summary>
	''' Serves web functions that build and return reports: Baudoku Mitteilungsberichte, PIN lists,
	''' Lieferschein exports, Anlagenschild labels and work-order printouts. Each entry point fills
	''' a report parameter object from the client's input and optional query data, then passes it to
	''' the private GetBericht overloads. GetBericht checks read permission for the parameter's
	''' ProvidedName and resolves the template folder under the web server's Reports directory. It
	''' then either queues a PM event or renders the report at once and returns the bytes as a file.
	''' The Baudoku entry points map ClientBaudokuReportParams onto a BaudokuReportParam and pass
	''' through the private GetMitteilungsbericht, which adds customer, creator, document key and
	''' settings before rendering. Other methods return the pruned project tree, the list of
	''' available Baudoku templates, filtered grid rows, or trigger MangelSAPExport events.
	''' </summary>
	Public Class Reports

		''' <summary>
		''' Text für HTML Report wenn Daten fehlen
		''' </summary>
		''' <remarks></remarks>
		Private Const ReportEmptyText As String = "<html><body><h1>Der Bericht enth&auml;lt keine Daten, bitte &uuml;berpr&uuml;fen Sie die Filtereinstellungen!</h1></body></html>"

#Region "ClientClasses"
		''' <summary>
		''' Filter and output options posted by the Baudoku client. The mapping methods copy each
		''' property onto BaudokuReportParam as it is, so null lists and unset dates reach the
		''' report layer unchanged.
		''' </summary>
		<WebDataType>
		Public Class ClientBaudokuReportParams
			Public Property projectId As List(Of Integer)
			Public Property atvStatus As List(Of Integer)
			Public Property art As List(Of Guid)
			Public Property user As List(Of Integer)
			Public Property vonDatum As Date?
			Public Property bisDatum As Date?
			Public Property firmen As List(Of Integer)
			Public Property dringlichkeit As List(Of Guid)
			Public Property gefeahrdungen As List(Of Guid)
			Public Property gewerke As List(Of Guid)
			Public Property visibilityLevel As Integer
			Public Property nameFilter As String
			Public Property firmaText As String
			Public Property exactText As Boolean
			Public Property format As ReportFormats
			''' <summary>
			''' Holds "folder\name" without extension, as produced by the Key of
			''' GetBaudokuReportNames; the mapping methods split it into SubFolder and ReportName.
			''' </summary>
			Public Property reportName As String
			Public Property nummerIntern As String
			Public Property nummer As String
			Public Property titel As String
			Public Property beschreibung As String
			''' <summary>
			''' When True, GetMitteilungsberichtPINListe returns the Excel PIN list instead of grid
			''' rows.
			''' </summary>
			Public Property downloadFile As Boolean
			Public Property mangelUIDs As List(Of Guid)
			''' <summary>
			''' Free-text filter applied in memory over every column of the result rows; empty or
			''' null skips it and deduplicates by mangelnummer instead.
			''' </summary>
			Public Property searchString As String
			Public Property erledigungBis As Date?
			Public Property erledigungVon As Date?
			Public Property mangelPosUIDs As List(Of Guid)
			Public Property bauprojektFilterIDs As List(Of Integer)
		End Class
#End Region

		''' <summary>
		''' Loads the full project tree. Unless the config flag Baudoku_ReportShowWholeFMSBaum is
		''' set, it drops every top-level branch that does not contain projectId. Example: root with
		''' children A (contains project 7) and B, projectId 7 → B is removed. If exactly one branch
		''' survives, its own children are pruned the same way and it becomes the new root, so the
		''' client sees one level less. The tree is sorted and returned as a raw JSON string.
		''' </summary>
		<WebFunction("baudoku")>
		Public Shared Function GetReportProjectTree(ds As TORTERIODataSource, security As SecurityProviderBase, projectId As Integer) As Object
			Dim root As fmsNode = FMSBaum.GetProjectTreeData(ds, security)
			If Not FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_ReportShowWholeFMSBaum", False) Then
				' Iterates backwards so RemoveAt does not shift the indices of nodes not yet
				' visited.
				For index As Integer = root.ChildNodes.Count - 1 To 0 Step -1
					If Not IsChildOfAny(projectId, root.ChildNodes(index)) Then
						root.ChildNodes.RemoveAt(index)
					End If
				Next


				' Only a single surviving branch is collapsed; with zero or several branches the
				' original root stays on top.
				If root.ChildNodes.Count = 1 Then
					Dim objQmNode As fmsNode = root.ChildNodes(0)

					For index As Integer = objQmNode.ChildNodes.Count - 1 To 0 Step -1
						If Not IsChildOfAny(projectId, objQmNode.ChildNodes(index)) Then
							objQmNode.ChildNodes.RemoveAt(index)
						End If
					Next

					root = objQmNode
				End If
			End If

			' Sorting happens after pruning so only the nodes that remain are ordered before
			' serialization.
			FMSBaum.SortNodes(root)

			Dim sb As New StringBuilder()
			FMSBaum.SerializeNode(sb, root)

			Return New WebFunction.JsonString(sb.ToString())
		End Function

		''' <summary>
		''' Depth-first search that returns True when parent itself or any descendant has the given
		''' ID; recursion depth equals the depth of the tree.
		''' </summary>
		Public Shared Function IsChildOfAny(projectId As Integer, parent As fmsNode) As Boolean
			If parent.ID = projectId Then
				Return True
			Else
				For Each child As fmsNode In parent.ChildNodes
					If IsChildOfAny(projectId, child) Then
						Return True
					End If
				Next
			End If

			Return False
		End Function

		''' <summary>
		''' Recursively lists every "baudoku_*.rdlc" file below the Reports folder
		''' ("~/Reports".Substring(2) yields "Reports"). Key joins the immediate folder name with
		''' the file name without extension, and Text strips the "baudoku_" prefix (length of
		''' "baudoku" plus one). Example: Reports\Kunde\baudoku_Liste.rdlc → Key
		''' "Kunde\baudoku_Liste", Text "Liste". A file directly in Reports gets the folder
		''' "Reports", which GetBericht treats as the root folder.
		''' </summary>
		<WebFunction("baudoku")>
		Public Shared Function GetBaudokuReportNames(ds As TORTERIODataSource, security As SecurityProviderBase) As Object
			Dim returnList As New List(Of Object)()

			For Each report As String In System.IO.Directory.GetFiles(Combine(TORTERIO.BLL.WebServerInteractions.WebServerPath, "~/Reports".Substring(2)), "BAUDOKU".ToLower() & "_*.rdlc", System.IO.SearchOption.AllDirectories)
				returnList.Add(New With {.[Key] = Combine(GetFileName(GetDirectoryName(report)), GetFileNameWithoutExtension(report)), .Text = GetFileNameWithoutExtension(report).Substring("BAUDOKU".ToLower().Length + 1)})
			Next

			Return returnList
		End Function

		''' <summary>
		''' Only mangelUIDs is read; all other filters in reportParam have no effect on the Excel
		''' list.
		''' </summary>
		<WebFunction("baudoku", requestType:=WebFunction.RequestTypes.GET, returnsBlob:=True)>
		Public Shared Function GetMitteilungsberichtExcelListe(ds As TORTERIODataSource, security As SecurityProviderBase, reportParam As ClientBaudokuReportParams) As Object
			Return GetPinListe(ds, security, reportParam.mangelUIDs)
		End Function

		''' <summary>
		''' Accessible with read rights on either the general or the company-restricted
		''' Baudokumentation policy; otherwise it answers 401. The filters are mapped onto a
		''' BaudokuReportParam used by the base SQL query. With downloadFile the Excel PIN list is
		''' returned instead; otherwise the raw rows come back as a DataTable for the client grid.
		''' </summary>
		<WebFunction("baudoku", requestType:=WebFunction.RequestTypes.GET)>
		Public Shared Function GetMitteilungsberichtPINListe(ds As TORTERIODataSource, security As SecurityProviderBase, reportParam As ClientBaudokuReportParams) As Object
			Dim pinSecPolicy = security.GetInheritedSecPolicy("Baudokumentation")
			Dim pinRestrictToCompanySecPolicy = security.GetInheritedSecPolicy("Baudokumentation_RestrictToCompany")

			If pinSecPolicy.AllowRead OrElse pinRestrictToCompanySecPolicy.AllowRead Then
				Dim param As BaudokuReportParam

				param = New BaudokuReportParam(security)
				' Example: reportName "Kunde\baudoku_Liste" gives ReportName "baudoku_Liste",
				' TemplateName "baudoku_Liste.rdlc" and SubFolder "Kunde"; a blank reportName
				' leaves all three empty.
				param.ReportName = If(String.IsNullOrWhiteSpace(reportParam.reportName), String.Empty, GetFileName(reportParam.reportName))
				param.TemplateName = If(String.IsNullOrWhiteSpace(param.ReportName), String.Empty, param.ReportName & ".rdlc")
				param.SubFolder = If(String.IsNullOrWhiteSpace(reportParam.reportName), String.Empty, GetDirectoryName(reportParam.reportName))
				param.FMSProjectIDs = reportParam.projectId
				param.AuftragStatus = reportParam.atvStatus
				param.MangelArtUIDs = reportParam.art
				param.MangelUids = reportParam.mangelUIDs
				param.MangelPosUids = reportParam.mangelPosUIDs
				param.ErstellerID = security.CurrentUser.ID
				param.VonDatum = reportParam.vonDatum
				param.BisDatum = reportParam.bisDatum
				param.ErledigungBis = reportParam.erledigungBis
				param.ErledigungVon = reportParam.erledigungVon
				param.Users = reportParam.user
				param.Firmen = reportParam.firmen
				param.Dringlichkeit = reportParam.dringlichkeit
				param.Gefaehrdung = reportParam.gefeahrdungen
				param.Gewerke = reportParam.gewerke
				param.VisibilityLevel = reportParam.visibilityLevel
				param.ReportFormat = reportParam.format
				param.NameFilter = reportParam.nameFilter
				param.FirmaTextFilter = reportParam.firmaText
				param.ExakterText = reportParam.exactText
				param.ProvidedName = "Baudokumentation"
				param.DataSetName = "MitteilungsberichtMangel"
				param.Customer = FMWebLayer.GetWebConfigProperty(ds, "RKVView_CustomerName", "").ToLower()
				param.Nummer = reportParam.nummer
				param.NummerIntern = reportParam.nummerIntern
				param.BauprojektIDs = reportParam.bauprojektFilterIDs

				If reportParam.downloadFile Then
					Return GetPinListe(ds, security, reportParam.mangelUIDs)
				Else
					Dim sqlData As DataTable
					sqlData = FMBaudoku.GetBauDokuReport_BaseSQL(ds, param)


					If String.IsNullOrEmpty(reportParam.searchString) Then
						' Without a search term, keeps one row per mangelnummer, the first one the
						' query returned. Example: three rows for M-1 and one for M-2 give two
						' rows.
						Dim groupedRes = sqlData.AsEnumerable().GroupBy(Function(row) row.Field(Of String)("mangelnummer")).Select(Function(group) group.First()).ToArray()
						Dim dt As New DataTable()

						' CopyToDataTable throws on an empty sequence, so an empty result is
						' answered with a DataTable that has no columns.
						If groupedRes.Length > 0 Then
							dt = groupedRes.CopyToDataTable
						End If
						Return dt

					Else

						' String.Format("{0}", item) turns DBNull into an empty string, and both
						' sides are lowercased. Example: search "abc" keeps a row whose title is
						' "ABC-12". This branch does not deduplicate by mangelnummer.
						Dim filteredRes = sqlData.AsEnumerable().Where(Function(row)
																		   Dim items = row.ItemArray()
																		   Return items.Any(Function(item) String.Format("{0}", item).ToLower.Contains(reportParam.searchString.ToLower))
																	   End Function)


						' Same empty-sequence guard as above, since CopyToDataTable cannot handle
						' zero rows.
						If filteredRes.Any Then
							Return filteredRes.CopyToDataTable
						Else
							Return New DataTable()
						End If
					End If

				End If
			Else
				Return New WebApiBase.TORTERIOWebResponse(HttpStatusCode.Unauthorized)
			End If
		End Function

		''' <summary>
		''' Builds a Mitteilungsbericht for an explicit list of defects. Duplicate UIDs are dropped,
		''' and a null list becomes empty. If Bauprojekt filters are given, it adds their names as a
		''' report parameter and takes the document key from the first Bauprojekt. A non-empty UID
		''' list goes through the full GetMitteilungsbericht path; an empty one renders directly
		''' with no data table.
		''' </summary>
		<WebFunction("baudoku", requestType:=WebFunction.RequestTypes.GET, returnsBlob:=True)>
		Public Shared Function GetMitteilungsberichtFromList(ds As TORTERIODataSource, security As SecurityProviderBase, reportParams As ClientBaudokuReportParams) As TORTERIOWebResponse
			' Remove duplicates
			Dim hashSet As New HashSet(Of Guid)(If(reportParams.mangelUIDs, New List(Of Guid)))
			' Writing the deduplicated list back also means param.MangelUids below sees each UID
			' once.
			reportParams.mangelUIDs = hashSet.ToList()
			Dim param = New Baudoku.BaudokuReportParam(security) With {.ReportName = GetFileName(reportParams.reportName)}
			param.TemplateName = param.ReportName & ".rdlc"
			param.SubFolder = GetDirectoryName(reportParams.reportName)
			param.FMSProjectIDs = reportParams.projectId
			param.ErstellerID = security.CurrentUser.ID
			param.MangelUids = reportParams.mangelUIDs
			param.ReportFormat = reportParams.format
			param.Titel = reportParams.titel
			param.Beschreibung = reportParams.beschreibung
			param.ProvidedName = "Baudokumentation"
			param.DataSetName = "MitteilungsberichtMangel"
			param.PM_SubBereich = "Baudoku"

			' A null list makes the comparison Nothing, which If treats as False, so no Bauprojekt
			' lookup happens.
			If reportParams.bauprojektFilterIDs?.Count > 0 Then
				param.AddReportParameter("BauProjNames", FMProjektLayer.BauProjectIdsToNames(ds, reportParams.bauprojektFilterIDs))

				' Nutzung des ersten gewählten Bauprojekts zur Identifikation der DigiBa (annahme: Nutzung eines Filters der eine eindeutige Digibalage liefert)
				Dim digiba As DataTable = FMProjektDigitaleBaustelle.GetProjektDocId(ds, reportParams.bauprojektFilterIDs(0))

				' Only the first column of the first row is used as DocKey; DocCat and DocWid get
				' fixed values alongside it, and without a row all three stay untouched.
				If digiba?.Rows.Count > 0 Then
					param.DocKey = digiba.Rows(0)(0).ToString()
					param.DocCat = 900
					param.DocWid = 901
				End If
			End If

			If reportParams.mangelUIDs?.Count > 0 Then
				Return GetMitteilungsbericht(ds, security, param)
			Else
				Dim reportData As DataTable = Nothing
				' Passing Nothing makes GetBericht render with an empty DataSet named after
				' ReportName.
				Return GetBericht(ds, security, param, reportData)
			End If
		End Function

#Region "Report"

		''' <summary>
		''' Maps the complete client filter set, including title and description, onto a
		''' BaudokuReportParam. It applies the same Bauprojekt name and document-key handling as
		''' GetMitteilungsberichtFromList and then hands off to the private overload. Customer set
		''' here is recomputed there.
		''' </summary>
		<WebFunction("baudoku", requestType:=WebFunction.RequestTypes.GET, returnsBlob:=True)>
		Public Shared Function GetMitteilungsbericht(ds As TORTERIODataSource, security As SecurityProviderBase, reportParams As ClientBaudokuReportParams) As Object
			Dim param As New Baudoku.BaudokuReportParam(security) With {.ReportName = GetFileName(reportParams.reportName)}
			param.TemplateName = param.ReportName & ".rdlc"
			param.SubFolder = GetDirectoryName(reportParams.reportName)
			param.FMSProjectIDs = reportParams.projectId
			param.AuftragStatus = reportParams.atvStatus
			param.MangelArtUIDs = reportParams.art
			param.VonDatum = reportParams.vonDatum
			param.BisDatum = reportParams.bisDatum
			param.Users = reportParams.user
			param.Firmen = reportParams.firmen
			param.Dringlichkeit = reportParams.dringlichkeit
			param.Gefaehrdung = reportParams.gefeahrdungen
			param.Gewerke = reportParams.gewerke
			param.VisibilityLevel = reportParams.visibilityLevel
			param.ReportFormat = reportParams.format
			param.NameFilter = reportParams.nameFilter
			param.Titel = reportParams.titel
			param.Beschreibung = reportParams.beschreibung
			param.FirmaTextFilter = reportParams.firmaText
			param.ExakterText = reportParams.exactText
			param.ProvidedName = "Baudokumentation"
			param.DataSetName = "MitteilungsberichtMangel"
			param.MangelUids = reportParams.mangelUIDs
			param.MangelPosUids = reportParams.mangelPosUIDs
			param.ErstellerID = security.CurrentUser.ID
			param.ErledigungBis = reportParams.erledigungBis
			param.ErledigungVon = reportParams.erledigungVon
			param.Customer = FMWebLayer.GetWebConfigProperty(ds, "RKVView_CustomerName", "").ToLower()
			param.Nummer = reportParams.nummer
			param.NummerIntern = reportParams.nummerIntern
			param.BauprojektIDs = reportParams.bauprojektFilterIDs

			If reportParams.bauprojektFilterIDs?.Count > 0 Then

				' The BauProjNames parameter is only added when at least one Bauprojekt ID was
				' sent.
				param.AddReportParameter("BauProjNames", FMProjektLayer.BauProjectIdsToNames(ds, reportParams.bauprojektFilterIDs))

				Dim digiba As DataTable = FMProjektDigitaleBaustelle.GetProjektDocId(ds, reportParams.bauprojektFilterIDs(0))

				If digiba?.Rows.Count > 0 Then
					param.DocKey = digiba.Rows(0)(0).ToString()
					param.DocCat = 900
					param.DocWid = 901
				End If
			End If

			Return GetMitteilungsbericht(ds, security, param)
		End Function

		''' <summary>
		''' Completes a BaudokuReportParam before rendering. It runs the base SQL to derive RkvID
		''' and a default DocKey, and forces a fixed template for one configured customer. It loads
		''' JSON report settings from web config and, for non-PM reports, either loads a legacy
		''' DataSet or prepares SQL parameters for the renderer. Callers must set FMSProjectIDs when
		''' the query returns rows, because its Count is read below.
		''' </summary>
		Private Shared Function GetMitteilungsbericht(ds As TORTERIODataSource, security As SecurityProviderBase, param As BaudokuReportParam) As TORTERIOWebResponse
			param.Customer = FMWebLayer.GetWebConfigProperty(ds, "RKVView_CustomerName", "").ToLower()
			param.PM_SubBereich = "Baudoku"
			param.ErstellerID = security.CurrentUser.ID
			param.ErstellerName = security.CurrentUser.Name

			Dim sqlData As DataTable
			sqlData = FMBaudoku.GetBauDokuReport_BaseSQL(ds, param)

			' For this configured customer name, any template the client chose is replaced by the
			' fixed Mitteilungsbericht template.
			If param.Customer.ToLower() = "torlatia" Then
				param.ReportName = "BAUDOKU_Mitteilungsbericht"
				param.TemplateName = "BAUDOKU_Mitteilungsbericht.rdlc"
			End If

			' The first row whose RKV_KEY has at least six characters decides RkvID. With several
			' projects only the six-character prefix is kept, e.g. "123456-789" → "123456"; with
			' one project the whole key is used. Shorter keys are skipped, and if none qualifies
			' RkvID keeps its previous value.
			If (Not sqlData Is Nothing) AndAlso sqlData.Rows.Count > 0 Then
				For Each rowItem In sqlData.Rows
					If rowItem("RKV_KEY").ToString.Length >= 6 Then
						If param.FMSProjectIDs.Count > 1 Then
							param.RkvID = rowItem("RKV_KEY").ToString.Substring(0, 6)
						Else
							param.RkvID = rowItem("RKV_KEY").ToString
						End If

						Exit For
					End If
				Next

				' A DocKey already set from the Bauprojekt lookup wins; otherwise it becomes
				' "RkvID_ErstellerID", e.g. "123456_42".
				If String.IsNullOrWhiteSpace(param.DocKey) Then
					param.DocKey = String.Format("{0}_{1}", param.RkvID, param.ErstellerID)
				End If
			End If

			' The default is Nothing, and in VB Nothing compares equal to String.Empty, so a
			' missing setting skips deserialization.
			Dim configValue As String = FMWebLayer.GetWebConfigProperty(ds, "Baudoku_ReportSettings", Nothing)

			If configValue <> String.Empty Then
				param.Settings = JsonConvert.DeserializeObject(Of BaudokuReportSettings)(configValue)
			End If

			' Covers both a missing config value and JSON that deserializes to null, so later code
			' can rely on Settings being set.
			If param.Settings Is Nothing Then
				param.Settings = New BaudokuReportSettings()
			End If

			' Set explicitly here so GetBericht, which only reads the config when IsPMReport is
			' Nothing, does not query it again.
			param.IsPMReport = FMWebLayer.GetWebConfigBoolean(ds, "RKVView_PMReports", False)

			' ex. Verarbeitung
			Dim reportData As DataTable = Nothing
			' PM reports load no data here. Legacy reports get a prebuilt DataSet, while the
			' generic path only prepares SQL parameters and leaves reportData as Nothing for the
			' renderer to query.
			If (Not param.IsPMReport.HasValue OrElse Not param.IsPMReport.Value) Then
				If param.IsLegacy Then
					reportData = FMBaudoku.GetBauDokuReport_DataSet(ds, param)
				Else
					param.GenerateSqlParameters()
				End If
			End If

			' neue Verarbeitung durch generischen Report


			Return GetBericht(ds, security, param, reportData)
		End Function

		''' <summary>
		''' ReportType is read from the param after TemplateName is set. Only the Word and
		''' UniverseReport types load the Baudoku universe data and fix DataSetName and format. For
		''' any other type, data stays Nothing and GetBericht renders with an empty DataSet.
		''' </summary>
		<WebFunction("web", requestType:=WebFunction.RequestTypes.POST)>
		Public Shared Function GetBaudokuReport(ds As TORTERIODataSource, security As SecurityProviderBase, templateName As String, Optional language As String = "de-AT") As Object
			Dim data As DataSet = Nothing

			Dim param As New BaseReportParam With {
					.ReportName = "GetBaudokuReport",
					.WordTableName = "Mangel",
					.Language = language,
					.TemplateName = templateName,
					.ProvidedName = "Baudokumentation"}

			Select Case param.ReportType
				Case UpdateReportDataSetEventArgs.ReportTypes.Word
					' Mail Text
					data = FMBaudoku.GetBauDokuUniverseWord(ds, Nothing)
					param.DataSetName = data.DataSetName
					param.ReportFormat = ReportFormats.Word
				Case UpdateReportDataSetEventArgs.ReportTypes.UniverseReport
					' Excel Daten
					data = FMBaudoku.GetBauDokuUniverse(ds, Nothing)
					param.DataSetName = data.DataSetName
					param.ReportFormat = ReportFormats.Excel
			End Select

			Return GetBericht(ds, security, param, data)
		End Function

		''' <summary>
		''' Exports Lieferschein data for one scheinnr, optionally bounded by dates. The boolean
		''' passed to GetLfvUniverse selects the Word or the Excel variant. The output file is named
		''' after the distinct customers found in the "Lieferscheine" table.
		''' </summary>
		<WebFunction("web", requestType:=WebFunction.RequestTypes.POST, exportType:=WebFunction.JSExportType.GLOBAL)>
		Public Shared Function GetLieferscheinUniversum(ds As TORTERIODataSource, security As SecurityProviderBase, scheinnr As String, templateName As String, Optional fromDatum As String = Nothing, Optional toDatum As String = Nothing, Optional language As String = "de-AT") As Object
			Dim data As DataSet = Nothing
			Dim resultName As String
			Dim kundenliste As New ArrayList
			Dim param As New BaseReportParam With {
					.ReportName = "GetLieferscheinUniversum",
					.WordTableName = "Lieferscheine",
					.Language = language,
					.TemplateName = templateName,
					.ProvidedName = "Lieferscheine"
			}
			param.UniverseReportConfig = New Report.ExcelReportConfig(param.ReportName, param.TemplateName)
			param.UniverseReportConfig.DataStartCell = "A1"
			' CDate parses with the current culture; an empty or null string leaves that bound
			' unset.
			Dim von As Date? = If(String.IsNullOrEmpty(fromDatum), New Date?(), CDate(fromDatum))
			Dim bis As Date? = If(String.IsNullOrEmpty(toDatum), New Date?(), CDate(toDatum))

			Select Case param.ReportType
				Case UpdateReportDataSetEventArgs.ReportTypes.Word
					' Mail Text
					data = FMLieferscheine.GetLfvUniverse(ds, scheinnr, True, von, bis)
					param.DataSetName = data.DataSetName
					param.ReportFormat = Report.ReportFormats.Word
				Case UpdateReportDataSetEventArgs.ReportTypes.UniverseReport
					' Excel Daten
					data = FMLieferscheine.GetLfvUniverse(ds, scheinnr, False, von, bis)
					param.DataSetName = data.DataSetName
					param.ReportFormat = Report.ReportFormats.Excel
			End Select

			Dim lfvDt As DataTable = data.Tables("Lieferscheine")

			' Builds the file name from distinct customer values in order of first appearance,
			' joined by "_". Example: customers A, B, A → "A_B_", and the trailing underscore is
			' cut to give "A_B".
			If lfvDt?.Rows.Count > 0 Then
				For Each rowItem In lfvDt.Rows
					If Not kundenliste.Contains(rowItem("lfv_txt_T_LF_Kunde")) Then
						resultName &= rowItem("lfv_txt_T_LF_Kunde") & "_"
						kundenliste.Add(rowItem("lfv_txt_T_LF_Kunde"))
					End If
				Next
				param.ReportName = resultName.Substring(0, resultName.Length - 1)
			End If

			Return GetBericht(ds, security, param, data)
		End Function

		''' <summary>
		''' Same export as GetLieferscheinUniversum but for a list of numbers and typed dates. It
		''' reads the table "Lieferscheine_" and renames the raw columns to readable headers before
		''' rendering.
		''' </summary>
		<WebFunction("web", requestType:=WebFunction.RequestTypes.POST, exportType:=WebFunction.JSExportType.GLOBAL)>
		Public Shared Function GetLieferscheinUniversumKunde(ds As TORTERIODataSource, security As SecurityProviderBase, scheinnr As List(Of String), templateName As String, Optional fromDatum As DateTime = Nothing, Optional toDatum As DateTime = Nothing, Optional language As String = "de-AT") As Object
			Dim data As DataSet = Nothing
			Dim resultName As String
			Dim kundenliste As New ArrayList
			Dim param As New BaseReportParam With {
					.ReportName = "GetLieferscheinUniversumKunde",
					.WordTableName = "Lieferscheine",
					.Language = language,
					.TemplateName = templateName,
					.ProvidedName = "Lieferscheine"
			}
			param.UniverseReportConfig = New Report.ExcelReportConfig(param.ReportName, param.TemplateName)
			param.UniverseReportConfig.DataStartCell = "A1"
			' An omitted DateTime equals DateTime.MinValue, which compares equal to Nothing, so
			' unset dates become an empty Date?.
			Dim von As Date? = If(fromDatum = Nothing, New Date?(), fromDatum)
			Dim bis As Date? = If(toDatum = Nothing, New Date?(), toDatum)

			Select Case param.ReportType
				Case UpdateReportDataSetEventArgs.ReportTypes.Word
					' Mail Text
					data = FMLieferscheine.GetLfvUniverseKunde(ds, scheinnr, True, von, bis)
					param.DataSetName = data.DataSetName
					param.ReportFormat = Report.ReportFormats.Word
				Case UpdateReportDataSetEventArgs.ReportTypes.UniverseReport
					' Excel Daten
					data = FMLieferscheine.GetLfvUniverseKunde(ds, scheinnr, False, von, bis)
					param.DataSetName = data.DataSetName
					param.ReportFormat = Report.ReportFormats.Excel
			End Select

			Dim lfvDt As DataTable = data.Tables("Lieferscheine_")

			If lfvDt?.Rows.Count > 0 Then
				For Each rowItem In lfvDt.Rows
					If Not kundenliste.Contains(rowItem("lfv_txt_T_LF_Kunde")) Then
						resultName &= rowItem("lfv_txt_T_LF_Kunde") & "_"
						kundenliste.Add(rowItem("lfv_txt_T_LF_Kunde"))
					End If
				Next
				param.ReportName = resultName.Substring(0, resultName.Length - 1)
			End If

			' The renames must follow the name loop, which reads the original "lfv_txt_T_LF_Kunde"
			' column. Each listed column must exist in the table, because Columns(name) returns
			' Nothing for an unknown name.
			data.Tables("Lieferscheine_").Columns("lfv_txt_T_LF_Kunde").ColumnName = "Kunde"
			data.Tables("Lieferscheine_").Columns("lfv_txt_T_LF_Ort").ColumnName = "Ort"
			data.Tables("Lieferscheine_").Columns("lfv_txt_T_LF_AuftragVon").ColumnName = "AuftragVon"
			data.Tables("Lieferscheine_").Columns("lfp_txt_T_LF_ScheinNR").ColumnName = "ScheinNR"
			data.Tables("Lieferscheine_").Columns("lfv_txt_T_LF_RNr").ColumnName = "RechnungNr"
			data.Tables("Lieferscheine_").Columns("lfp_txt_T_LF_Datum").ColumnName = "Datum"
			data.Tables("Lieferscheine_").Columns("lfp_txt_T_LF_BES_PosNR").ColumnName = "PosNR"
			data.Tables("Lieferscheine_").Columns("Anzahl").ColumnName = "Verrechenbar_Anzahl"
			data.Tables("Lieferscheine_").Columns("lfp_txt_T_LF_BES_Einheit").ColumnName = "Einheit"
			data.Tables("Lieferscheine_").Columns("lfp_txt_T_LF_BES_Beschreibung").ColumnName = "Beschreibung"
			data.Tables("Lieferscheine_").Columns("lfv_txt_T_LF_AngebotNr").ColumnName = "AngebotNr"

			Return GetBericht(ds, security, param, data)
		End Function

		Public Shared Function GetPinListe(ds As TORTERIODataSource, security As SecurityProviderBase, mangelUIDs As List(Of Guid), Optional language As String = "de-AT") As Object
			Dim BauDokuReportParams As BaseReportParam = New BaseReportParam() With {
				.ReportName = "GetPinListe",
				.Language = language,
				.ProvidedName = "Baudokumentation",
				.DataSetName = "MitteilungsberichtMangel",
				.TemplateName = "pinliste.xlsx",
				.ReportFormat = ReportFormats.Excel,
				.PM_SubBereich = "Baudoku",
				.IsPMReport = False}

			' The two branches have different types, so uids is an Object holding either the
			' joined string or DBNull.Value.
			Dim uids = If(mangelUIDs?.Count > 0, String.Join(";", mangelUIDs), DBNull.Value)

			Dim param As DbParameter() = {ds.GetNewParameter("muid", uids)}

			' CONVERT style 104 formats Endedatum as dd.mm.yyyy text.
			Dim dt As DataTable = ds.RunQuery("select auf.Auftragsnummer, MANGEL_TEXT, MANGEL_ZUS
															,auf.NummerIntern,fms.Name Etage, coalesce(obj.Bez, fmsObj.Name) Objekt, qrr.RAUMBUCHNUMMER, CONVERT(nvarchar(11),Endedatum,104) Zu_Erledigen_Bis
														from t_fm_baudoku_mangel mang
														inner join ATV_Auftrag_Zuw_Typed ass on ass.ASSIGN_VALUE_UID = mang.MANGEL_UID
														inner join ATV_Auftrag auf on auf.id = ass.AuftragID
														left join T_FM_BAUDOKU_POSITION pos on mang.MANGEL_UID = pos.MANGEL_UID
														--left join Q_fmsProjectWebPlan fmsPlan on pos.DWF_PATH + '\' + pos.DWF_NAME = fmsPlan.DWF_NAME and fmsPlan.END_DATE is null
														left join fmsProjectWebPlan fmsPlan on pos.DWF_PATH + '\' + pos.DWF_NAME = fmsPlan.DWF_NAME and fmsPlan.END_DATE is null
														left join fmsProject fms on fmsPlan.PROJECT_ID = fms.Id
														left join fmsProject fmsObj on fms.ParentId = fmsObj.Id
														left join T_OBJEKT obj on left(fms.RKV_KEY,6) = obj.LIEGID and SUBSTRING(fms.RKV_KEY,8,3) = obj.OBJID
														left join rkv.qrr_raum qrr on mang.RKV_ID = qrr.RKV_ID
													where (mang.MANGEL_UID in (select * from dbo.spSplitString(@muid,';')) or @muid is null)
							", param)
			Return GetBericht(ds, security, BauDokuReportParams, dt)
		End Function

#Region "PIN Freigabe SAP"
		''' <summary>
		''' Needs write rights on Baudokumentation. Rows are sorted into three lists: no internal
		''' order number (key 1), internal number with status 10360 (key 3), and everything else
		''' (key 0). Any row in list 0 stops the release and lists their order numbers. If every UID
		''' falls in list 1 an AL event is created, if every UID falls in list 3 a GW event, and a
		''' mixture yields an error message. The answer is always HTTP 200 with success and
		''' errorTxt.
		''' </summary>
		<WebFunction("baudoku", requestType:=WebFunction.RequestTypes.POST)>
		Public Shared Function PostFreigebenMangel(ds As TORTERIODataSource, security As SecurityProviderBase, mangelUIDs As List(Of Guid)) As TORTERIOWebResponse
			If Not security.GetInheritedSecPolicy("Baudokumentation").AllowWrite Then
				Return New TORTERIOWebResponse(HttpStatusCode.Unauthorized)
			End If
			Dim done As Boolean = False
			Dim msg As String = String.Empty
			Dim mdrt As SapMeldungsArten = SapMeldungsArten.UG
			If mangelUIDs?.Count > 0 Then
				Dim dt As DataTable = FMBauDoku.GetMaengelInfo(ds, mangelUIDs)
				If dt?.Rows.Count > 0 Then
					Dim rowListDictionary = New Dictionary(Of String, List(Of DataRow))
					rowListDictionary.Add(1, New List(Of DataRow)) 'Mängel ohne Auftragnr.
					rowListDictionary.Add(3, New List(Of DataRow)) 'Mängel mit Auftragnr und status GW
					rowListDictionary.Add(0, New List(Of DataRow)) 'Mängel mit Auftragnr und status KO
					For Each row In dt.Rows
						If IsDBNull(row("auftrag_NummerIntern")) OrElse row("auftrag_NummerIntern").ToString = String.Empty Then
							rowListDictionary(1).Add(row)
						ElseIf Not IsDBNull(row("auftrag_NummerIntern")) AndAlso row("auftrag_NummerIntern").ToString <> String.Empty AndAlso row("auftrag_StatusNum") = 10360 Then
							rowListDictionary(3).Add(row)
						Else
							rowListDictionary(0).Add(row)
						End If
					Next

					' One blocking row is enough to reject the whole selection; no event is
					' created then.
					If rowListDictionary(0).Count > 0 Then
						msg = "Folgende Pins können nicht freigegeben werden: " & vbNewLine
						msg &= String.Join(", ", rowListDictionary(0).Select(Function(x) x("auftrag_Auftragsnummer").ToString()))
					Else
						' Compares against the number of requested UIDs, not returned rows.
						' Example: 3 UIDs with 2 rows in list 1 and 1 in list 3 → UG → "not
						' unique" message.
						Dim c As Integer = mangelUIDs.Count
						If c = rowListDictionary(1).Count Then
							mdrt = SapMeldungsArten.AL
						ElseIf c = rowListDictionary(3).Count Then
							mdrt = SapMeldungsArten.GW
						Else
							mdrt = SapMeldungsArten.UG
						End If
						Select Case mdrt
							Case SapMeldungsArten.AL
								PMClient.CreateEvent(ds, "Baudokumentation", "MangelSAPExport_AL", security.CurrentUser.ID, String.Join(";", mangelUIDs), security.CurrentUser.ID)
								done = True
							Case SapMeldungsArten.GW
								PMClient.CreateEvent(ds, "Baudokumentation", "MangelSAPExport_GW", security.CurrentUser.ID, String.Join(";", mangelUIDs), security.CurrentUser.ID)
								done = True
							Case Else
								msg = "Die Pins sind, für die Übertragungsart, nicht eindeutig." & vbNewLine
						End Select
					End If
				Else
					msg = "Es wurden keine Pins gefunden."
				End If
			Else
				msg = "Es wurden keine Pins angegeben."
			End If
			Return New TORTERIOWebResponse(New WebFunction.JsonString(JsonConvert.SerializeObject(New With {.success = done, .errorTxt = msg})), HttpStatusCode.OK)
		End Function
		''' <summary>
		''' UG is the starting value and marks a mixed selection; only AL and GW lead to a PM event.
		''' </summary>
		Private Enum SapMeldungsArten
			UG
			AL
			ST
			GW
		End Enum
#End Region

#Region "DoxWI-Reports"

		''' <summary>
		''' Renders the Anlagenschild PDF for the selected IDs, passed as one ";"-joined SQL
		''' parameter. No data table is supplied, so GetBericht gets an empty DataSet and the report
		''' relies on the SQL parameter.
		''' </summary>
		<WebFunction("doxWI", requestType:=WebFunction.RequestTypes.POST, exportType:=WebFunction.JSExportType.GLOBAL)>
		Public Shared Function GetAnlagenschild(ds As TORTERIODataSource, security As SecurityProviderBase, hids As List(Of String)) As TORTERIOWebResponse
			Dim param As New BaseReportParam() With {.ReportName = "Anlagenschild", .TemplateName = "DOX-APP-WI_Anlagenschild.rdlc", .ReportFormat = ReportFormats.Pdf, .IsPMReport = False, .Prefix = "DOX-APP-WI"}
			param.AddSqlParameter("@selectedHids", String.Join(";", hids))
			Return GetBericht(ds, security, param, CType(Nothing, DataTable))
		End Function

#End Region

#Region "Auftragsverwaltung"

		''' <summary>
		''' Only the first ID in atvIds is queried. The report is named after the first row's
		''' Auftragsnummer, or "ATV_BA_Ausgabe" when nothing is found. The table is named "Auftrag"
		''' here, but for an rdlc template GetBericht renames a single table to DataSetName
		''' "BA_Ausgabe".
		''' </summary>
		<WebFunction("baudoku", requestType:=WebFunction.RequestTypes.POST, exportType:=WebFunction.JSExportType.GLOBAL)>
		Public Shared Function GetBaBericht(ds As TORTERIODataSource, security As SecurityProviderBase, atvIds As List(Of String)) As TORTERIOWebResponse
			Dim dt As DataTable = ds.RunQuery("select * from Q_BA_Ausgabe where atvid = @atvid",
			{ds.GetNewParameter("@atvid", atvIds(0))})

			Dim param As New BaseReportParam() With {.ReportName = If(dt.Rows.Count > 0, dt.Rows(0)("Auftragsnummer").ToString(), "ATV_BA_Ausgabe"), .TemplateName = "ATV_BA_Ausgabe.rdlc", .ReportFormat = ReportFormats.Pdf, .ProvidedName = "Auftragsverwaltung", .DataSetName = "BA_Ausgabe"}
			dt.TableName = "Auftrag"

			If dt?.Rows.Count = 1 Then
				param.ReportName = dt.Rows(0)("Auftragsnummer")
			End If

			Return GetBericht(ds, security, param, dt)
		End Function

		''' <summary>
		''' Returns the config flag as a plain Boolean so the client can decide whether to show the
		''' report button.
		''' </summary>
		<WebFunction("baudoku", requestType:=WebFunction.RequestTypes.POST)>
		Public Shared Function GetWebConfigForAuftragBerichtButton(ds As TORTERIODataSource, security As SecurityProviderBase) As Object
			Return FMWebLayer.GetWebConfigBoolean(ds, "RKVView_AuftragShowBerichtButton", False)
		End Function

		''' <summary>
		''' Renders the ATV_Standard .rdlx template as Excel with an empty DataSet.
		''' </summary>
		<WebFunction("baudoku", requestType:=WebFunction.RequestTypes.POST)>
		Public Shared Function RdlxTest(ds As TORTERIODataSource, security As SecurityProviderBase) As TORTERIOWebResponse
			Dim param As New BaseReportParam With {.ReportName = "ATV_Standard", .TemplateName = "ATV_Standard.rdlx", .ReportFormat = ReportFormats.Excel, .DataSetName = "ATV_Standard", .ProvidedName = "Auftragsverwaltung"}

			Return GetBericht(ds, security, param, New DataSet("aaa"))
		End Function


#End Region

		''' <summary>
		''' Both paths go through GetFullPath, which resolves ".." segments, and get exactly one
		''' trailing separator so a sibling like "Reports2" does not match the "Reports\" prefix.
		''' Example: base C:\web\Reports with target C:\web\Reports\..\bin → C:\web\bin\ → False.
		''' The comparison ignores case.
		''' </summary>
		Private Shared Function IsInsideFolder(baseFolder As String, targetPath As String) As Boolean
			Dim basePath As String = GetFullPath(baseFolder).TrimEnd(DirectorySeparatorChar, AltDirectorySeparatorChar) & DirectorySeparatorChar
			Dim fullPath As String = GetFullPath(targetPath).TrimEnd(DirectorySeparatorChar, AltDirectorySeparatorChar) & DirectorySeparatorChar
			Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
		End Function

		''' <summary>
		''' Wraps a single table in a DataSet named after ReportName; Nothing yields an empty
		''' DataSet. Tables.Add throws if the table already belongs to another DataSet.
		''' </summary>
		Private Shared Function GetBericht(ds As TORTERIODataSource, security As SecurityProviderBase, param As BaseReportParam, data As DataTable) As TORTERIOWebResponse
			Dim dataS As New DataSet(param.ReportName)

			If Not data Is Nothing Then
				dataS.Tables.Add(data)
			End If

			Return GetBericht(ds, security, param, dataS)
		End Function

		''' <summary>
		''' Central rendering path. The default response is the HTML "no data" page; missing read
		''' rights on param.ProvidedName give 401. For permitted calls it resolves the template
		''' folder and fills creator, customer and default names. Depending on IsPMReport it either
		''' queues a PM event and returns JSON, or runs the report and returns its bytes as a file.
		''' </summary>
		Private Shared Function GetBericht(ds As TORTERIODataSource, security As SecurityProviderBase, param As BaseReportParam, data As DataSet) As TORTERIOWebResponse
			Dim response As New TORTERIOWebResponse("text/html", ReportEmptyText, HttpStatusCode.OK)

			If security.GetInheritedSecPolicy(param.ProvidedName).AllowRead Then
				Dim hasData As Boolean = False

				' Legacy reports count as having data only if some table has at least one row;
				' non-legacy reports query their own data, so hasData is always True for them.
				If param.IsLegacy Then
					If data?.Tables.Count > 0 Then
						For Each reportTable As DataTable In data.Tables
							If reportTable.Rows.Count > 0 Then
								hasData = True
								Exit For
							End If
						Next
					End If
				Else
					hasData = True
				End If

				' Only read from config when the caller left it unset.
				If param.IsPMReport Is Nothing Then
					param.IsPMReport = FMWebLayer.GetWebConfigBoolean(ds, "RKVView_PMReports", False)
				End If

				' es wurden Daten gefunden, oder Event Classic oder ungesetzt
				If hasData OrElse param.IsPMReport OrElse param.IsLegacy Then
					Dim reportPath As String = System.IO.Path.Combine(TORTERIO.BLL.WebServerInteractions.WebServerPath, "~/Reports".Substring(2))

					' A SubFolder equal to "Reports" in any case means the root folder. Any other
					' SubFolder must resolve inside it, so "..\..\x" gets 400 Bad Request.
					If Not String.IsNullOrWhiteSpace(param.SubFolder) AndAlso param.SubFolder.ToLower <> "~/Reports".Substring(2).ToLower() Then
						Dim subFolderPath As String = Combine(reportPath, param.SubFolder)
						If Not IsInsideFolder(reportPath, subFolderPath) Then
							Return New TORTERIOWebResponse(HttpStatusCode.BadRequest)
						End If
						reportPath = subFolderPath
					End If

					param.ReportPath = reportPath
					param.TemplatePath = reportPath
					param.Customer = FMWebLayer.GetWebConfigProperty(ds, "RKVView_CustomerName", "").ToLower()
					param.ErstellerID = security.CurrentUser.ID
					param.ErstellerName = security.CurrentUser.Name

					' In VB, = String.Empty is also True for Nothing. ReportName falls back to the
					' template file name without extension, and DocKey to
					' "ReportName_ErstellerID", e.g. "ATV_Standard_42".
					If param.ReportName = String.Empty Then
						param.ReportName = GetFileNameWithoutExtension(param.TemplateName)
					End If
					If param.DocKey = String.Empty Then
						param.DocKey = String.Format("{0}_{1}", param.ReportName, param.ErstellerID)
					End If

					' hasDataName ends up True only when the DataSet holds exactly one table and
					' DataSetName is non-empty. It stays Nothing without a DataSet and is False
					' otherwise.
					Dim hasDataName As Boolean? = If(Not data Is Nothing, data.Tables.Count = 1, New Boolean?())
					If hasDataName.HasValue AndAlso hasDataName = False Then
						hasDataName = False
					ElseIf param.DataSetName <> String.Empty Then
						hasDataName = hasDataName
					Else
						hasDataName = False
					End If

					If hasDataName Is Nothing OrElse hasDataName Then
						' Renames that single table to DataSetName for rdlc templates so the
						' template's dataset binding finds it. Example: GetBaBericht's "Auftrag"
						' becomes "BA_Ausgabe".
						If param.ReportType = UpdateReportDataSetEventArgs.ReportTypes.Rdlc AndAlso Not hasDataName Is Nothing Then
							data.Tables(0).TableName = param.DataSetName
						End If
					End If

					' PM reports are not rendered here. Without an email address for the user's
					' PNR the client gets success False with type 1; otherwise the whole param is
					' queued as a PM event and success True is returned.
					If param.IsPMReport Then
						param.Email = FMCommon.GetEmailFromPNR(ds, security.CurrentUser.PNR, False, "")
						If String.IsNullOrWhiteSpace(param.Email) Then
							Return New TORTERIOWebResponse(New WebFunction.JsonString(JsonConvert.SerializeObject(New With {.success = False, .type = 1})), HttpStatusCode.OK)
						Else
							PMClient.CreateEvent(ds, param.PM_Bereich, param.PM_SubBereich, param.ReportName, param, param.ErstellerID)
							Return New TORTERIOWebResponse(New WebFunction.JsonString(JsonConvert.SerializeObject(New With {.success = True})), HttpStatusCode.OK)
						End If
					End If

					TORTERIO.BLL.Report.Reports.RunReport(ds, param, data)

					' Content type, bytes and file name are read back from param after RunReport,
					' e.g. ReportName "baudoku_Liste" with Extension ".pdf" gives
					' "baudoku_Liste.pdf".
					response = New TORTERIOWebResponse(MimeTypeMappings.GetMimeForFile(param.Extension), param.Bytes, param.ReportName & param.Extension, False, HttpStatusCode.OK)
				End If
			Else
				response = New TORTERIOWebResponse(HttpStatusCode.Unauthorized)
			End If

			Return response
		End Function

#End Region

	End Class

End Namespace
