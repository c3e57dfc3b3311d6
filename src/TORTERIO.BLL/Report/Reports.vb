Imports System.Xml.Linq
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL.Report

    Public Class Reports
        ''' <summary>
        ''' Renders the report into param.Bytes and param.Extension. The data sets a report definition (RDLC, RDLX)
        ''' names and that were not handed over are read with the definition's own query and the report's SQL
        ''' parameters.
        ''' </summary>
        Public Shared Sub RunReport(ds As TORTERIODataSource, param As BaseReportParam, data As DataSet)
            Dim template = Path.Combine(param.TemplatePath, param.TemplateName)
            If Not File.Exists(template) Then ' the template's name in any case
                template = If(Directory.GetFiles(Path.GetDirectoryName(template)).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), Path.GetFileName(template), StringComparison.OrdinalIgnoreCase)), template)
            End If
            If param.ReportType = UpdateReportDataSetEventArgs.ReportTypes.Rdlc OrElse param.ReportType = UpdateReportDataSetEventArgs.ReportTypes.Rdlx Then
                For Each dataSetDef In XDocument.Load(template).Descendants().Where(Function(e) e.Name.LocalName = "DataSet")
                    Dim name = dataSetDef.Attribute("Name").Value
                    Dim query = dataSetDef.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "CommandText")
                    If query IsNot Nothing AndAlso Not data.Tables.Contains(name) Then
                        Dim dt = ds.RunQuery(query.Value, param.SqlParameters.Select(Function(p) ds.GetNewParameter(p.Key, p.Value)).ToArray())
                        dt.TableName = name
                        data.Tables.Add(dt)
                    End If
                Next
            End If
            param.Extension = {".pdf", ".docx", ".xlsx"}(param.ReportFormat) ' in the order of ReportFormats
            param.Bytes = Global.ReportingStandIn.ReportRenderer.Render(template, data, param.ReportParameters, param.Extension)
        End Sub

        ''' <summary>A copy of the data set whose columns are all text: dates dd.MM.yyyy, the rest as written.</summary>
        Public Shared Function AsText(data As DataSet) As DataSet
            Dim result As New DataSet(data.DataSetName)
            For Each table As DataTable In data.Tables
                Dim copy = result.Tables.Add(table.TableName)
                For Each col As DataColumn In table.Columns
                    copy.Columns.Add(col.ColumnName, GetType(String))
                Next
                For Each row As DataRow In table.Rows
                    copy.Rows.Add(row.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("dd.MM.yyyy"), Convert.ToString(v))).ToArray())
                Next
            Next
            Return result
        End Function
    End Class

    Public Class MimeTypeMappings
        ''' <summary>
        ''' The MIME type of a file extension (with or without its dot); application/octet-stream when unknown.
        ''' </summary>
        Public Shared Function GetMimeForFile(ext As String) As String
            Return System.Web.MimeMapping.GetMimeMapping("file." & If(ext, "").TrimStart("."c))
        End Function
    End Class

End Namespace
