' Stand-in for the report engines (the RDLC/RDLX report viewers and the Word and Excel template fillers): writes the
' report parameters and the rows of the data set into a simple document of the asked format: PDF with text lines,
' or a minimal .docx / .xlsx package. The template must exist but its layout is not read.

Imports System.IO.Compression
Imports System.Security

Namespace ReportingStandIn

    Public Class ReportRenderer

        ''' <summary>extension: .pdf, .docx or .xlsx.</summary>
        Public Shared Function Render(templateFile As String, data As DataSet, parameters As IDictionary(Of String, String), extension As String) As Byte()
            If Not File.Exists(templateFile) Then Throw New FileNotFoundException("Report template not found", templateFile)
            Select Case extension
                Case ".xlsx"
                    ' The workbook leaves out the report parameters, which the PDF and .docx
                    ' results list first. No template cells are filled, unlike an Excel template
                    ' filler, which writes the data into the template.
                    Return Xlsx(data)
                Case ".docx"
                    Return Docx(Lines(data, parameters))
                Case Else
                    Return Pdf(Lines(data, parameters))
            End Select
        End Function

        ''' <summary>The parameters as "name: value", then per table its column names and its rows, tab-separated.</summary>
        Private Shared Function Lines(data As DataSet, parameters As IDictionary(Of String, String)) As List(Of String)
            Dim result = parameters.Select(Function(p) p.Key & ": " & p.Value).ToList()
            For Each table As DataTable In data.Tables
                result.Add(String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                result.AddRange(table.Rows.Cast(Of DataRow).Select(Function(r) String.Join(vbTab, r.ItemArray.Select(Function(v) Text(v)))))
            Next
            Return result
        End Function

        Private Shared Function Text(v As Object) As String
            Return If(TypeOf v Is Date, CDate(v).ToString("dd.MM.yyyy HH:mm", CultureInfo.InvariantCulture), Convert.ToString(v, CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' Always one page: each line moves 11 points down from y=810, so lines past the bottom
        ''' land below the page edge. The report viewers would start a new page instead. Characters
        ''' outside Latin-1 become "?" through the encoding's default fallback.
        ''' </summary>
        Private Shared Function Pdf(textLines As List(Of String)) As Byte()
            Dim latin1 = Encoding.GetEncoding(28591)
            Dim content As New StringBuilder("BT /F1 9 Tf 11 TL 30 810 Td" & vbLf)
            For Each line In textLines
                content.Append("(" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbTab, "   ") & ") '" & vbLf)
            Next
            content.Append("ET")
            Dim objects = {"<< /Type /Catalog /Pages 2 0 R >>",
                           "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                           "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                           "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
                           "<< /Length " & latin1.GetByteCount(content.ToString()) & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream"}
            Dim pdfText As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objects.Length - 1
                offsets.Add(latin1.GetByteCount(pdfText.ToString()))
                pdfText.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            ' The xref offsets and startxref are byte counts of the Latin-1 text, which matches
            ' the bytes written on the last line.
            Dim xref = latin1.GetByteCount(pdfText.ToString())
            pdfText.Append("xref" & vbLf & "0 " & objects.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
            offsets.ForEach(Sub(o) pdfText.Append(o.ToString("0000000000") & " 00000 n " & vbLf))
            pdfText.Append("trailer" & vbLf & "<< /Size " & objects.Length + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
            Return latin1.GetBytes(pdfText.ToString())
        End Function

        Private Shared Function Docx(textLines As List(Of String)) As Byte()
            Dim body = String.Concat(textLines.Select(Function(l) "<w:p><w:r><w:t xml:space=""preserve"">" & SecurityElement.Escape(l) & "</w:t></w:r></w:p>"))
            Return Zip(New Dictionary(Of String, String) From {
                {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>"},
                {"_rels/.rels", Rels("word/document.xml")},
                {"word/document.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" & body & "</w:body></w:document>"}})
        End Function

        ''' <summary>One sheet per table: the column names in the first row, then the rows; numbers as numbers.</summary>
        Private Shared Function Xlsx(data As DataSet) As Byte()
            Dim parts As New Dictionary(Of String, String)
            Dim sheets As New StringBuilder, sheetRels As New StringBuilder, contentTypes As New StringBuilder
            For i = 1 To data.Tables.Count
                Dim table = data.Tables(i - 1)
                Dim rows As New StringBuilder("<row>" & String.Concat(table.Columns.Cast(Of DataColumn).Select(Function(c) Cell(c.ColumnName))) & "</row>")
                For Each r As DataRow In table.Rows
                    rows.Append("<row>" & String.Concat(r.ItemArray.Select(Function(v) Cell(v))) & "</row>")
                Next
                parts.Add("xl/worksheets/sheet" & i & ".xml", "<?xml version=""1.0"" encoding=""UTF-8""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" & rows.ToString() & "</sheetData></worksheet>")
                sheets.Append("<sheet name=""" & SecurityElement.Escape(If(table.TableName = "", "Tabelle" & i, table.TableName)) & """ sheetId=""" & i & """ r:id=""rId" & i & """/>")
                sheetRels.Append("<Relationship Id=""rId" & i & """ Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet" & i & ".xml""/>")
                contentTypes.Append("<Override PartName=""/xl/worksheets/sheet" & i & ".xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/>")
            Next
            parts.Add("[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>" & contentTypes.ToString() & "</Types>")
            parts.Add("_rels/.rels", Rels("xl/workbook.xml"))
            parts.Add("xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets>" & sheets.ToString() & "</sheets></workbook>")
            parts.Add("xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" & sheetRels.ToString() & "</Relationships>")
            Return Zip(parts)
        End Function

        Private Shared Function Cell(v As Object) As String
            If TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single Then
                Return "<c><v>" & Convert.ToString(v, CultureInfo.InvariantCulture) & "</v></c>"
            End If
            Return "<c t=""inlineStr""><is><t xml:space=""preserve"">" & SecurityElement.Escape(Text(v)) & "</t></is></c>"
        End Function

        Private Shared Function Rels(target As String) As String
            Return "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""" & target & """/></Relationships>"
        End Function

        Private Shared Function Zip(parts As Dictionary(Of String, String)) As Byte()
            Using ms As New MemoryStream
                Using archive As New ZipArchive(ms, ZipArchiveMode.Create)
                    For Each part In parts
                        Using w As New StreamWriter(archive.CreateEntry(part.Key).Open(), New UTF8Encoding(False))
                            w.Write(part.Value)
                        End Using
                    Next
                End Using
                Return ms.ToArray()
            End Using
        End Function

    End Class

End Namespace
