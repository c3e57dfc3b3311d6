Namespace Global.TORTERIO.BLL.Report

    Public Enum ReportFormats
        Pdf
        Word
        Excel
    End Enum

    Public Class UpdateReportDataSetEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The kind of template: RDLC or RDLX report definition, Word document, Excel sheet filled with the data
        ''' (universe report).
        ''' </summary>
        Public Enum ReportTypes
            Rdlc
            Rdlx
            Word
            UniverseReport
        End Enum
    End Class

    ''' <summary>
    ''' Where an Excel template takes the data.
    ''' </summary>
    Public Class ExcelReportConfig
        Public Property ReportName As String
        Public Property TemplateName As String
        Public Property DataStartCell As String

        Public Sub New(reportName As String, templateName As String)
            Me.ReportName = reportName
            Me.TemplateName = templateName
        End Sub
    End Class

    ''' <summary>
    ''' One report: its template, format and rights, the process manager's event data when the process manager
    ''' renders it, and after rendering its file.
    ''' </summary>
    Public Class BaseReportParam
        Private m_ProvidedName As String

        Public Property ReportName As String
        Public Property TemplateName As String
        ''' <summary>Folder of the template below Reports/ of the web root.</summary>
        Public Property SubFolder As String
        Public Property ReportPath As String
        Public Property TemplatePath As String
        Public Property ReportFormat As ReportFormats
        ''' <summary>Name of the data set the template reads.</summary>
        Public Property DataSetName As String
        ''' <summary>Table of a Word template that takes the rows.</summary>
        Public Property WordTableName As String
        Public Property UniverseReportConfig As ExcelReportConfig
        Public Property Language As String
        ''' <summary>Name prefix of the module's templates, e.g. DOX-APP-WI.</summary>
        Public Property Prefix As String
        Public Property Customer As String
        Public Property ErstellerID As Integer
        Public Property ErstellerName As String
        Public Property RkvID As String
        ''' <summary>Document key, category and word the rendered report is filed under.</summary>
        Public Property DocKey As String
        Public Property DocCat As Integer
        Public Property DocWid As Integer
        ''' <summary>Whether the process manager renders the report (and mails it to Email); Nothing while unset.</summary>
        Public Property IsPMReport As Boolean?
        Public Property PM_Bereich As String = "Report"
        Public Property PM_SubBereich As String = String.Empty
        Public Property Email As String
        Public Property ReportParameters As New Dictionary(Of String, String)
        Public Property SqlParameters As New Dictionary(Of String, Object)
        ''' <summary>File extension (with dot) and content of the rendered report.</summary>
        Public Property Extension As String
        <Newtonsoft.Json.JsonIgnore>
        Public Property Bytes As Byte()

        ''' <summary>The rights that guard the report; without a name set, those named like the report's prefix.</summary>
        Public Property ProvidedName As String
            Get
                Return If(m_ProvidedName, Prefix)
            End Get
            Set(value As String)
                m_ProvidedName = value
            End Set
        End Property

        Public ReadOnly Property ReportType As UpdateReportDataSetEventArgs.ReportTypes
            Get
                Select Case IO.Path.GetExtension(If(TemplateName, "")).ToLowerInvariant()
                    Case ".rdlx"
                        Return UpdateReportDataSetEventArgs.ReportTypes.Rdlx
                    Case ".doc", ".docx"
                        Return UpdateReportDataSetEventArgs.ReportTypes.Word
                    Case ".xls", ".xlsx"
                        Return UpdateReportDataSetEventArgs.ReportTypes.UniverseReport
                    Case Else
                        Return UpdateReportDataSetEventArgs.ReportTypes.Rdlc
                End Select
            End Get
        End Property

        ''' <summary>
        ''' True while the caller has not said whether the process manager renders the report: such callers hand
        ''' over the data themselves, and a report without rows is not rendered. The others, and every RDLX report
        ''' (its definition brings its own data), run the template's own queries with the SQL parameters.
        ''' </summary>
        Public ReadOnly Property IsLegacy As Boolean
            Get
                Return IsPMReport Is Nothing AndAlso ReportType <> UpdateReportDataSetEventArgs.ReportTypes.Rdlx
            End Get
        End Property

        Public Sub AddReportParameter(name As String, value As String)
            ReportParameters(name) = value
        End Sub

        Public Sub AddSqlParameter(name As String, value As Object)
            SqlParameters(name) = value
        End Sub
    End Class

End Namespace
