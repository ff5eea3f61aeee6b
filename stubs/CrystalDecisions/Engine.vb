' Stand-in for the report engine (CrystalDecisions.CrystalReports.Engine), a renderer that is not
' rebuilt here. Its report file is a small XML file of its own:
'   <Report PaperSize="A4" PaperOrientation="Portrait">
'     <Parameter Name="ReportTitle" Value="the report's own value" />
'     <Subreport Name="Transactions" />
'   </Report>
' What it renders is plain text computed from what it was given: the parameter values set on the
' report and its sub-reports, the column headings in an Excel export that asks for them, then their
' data rows, RowsPerPage rows a page.
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class PrintOptions
        Public Property PaperSize As PaperSize
        Public Property PaperOrientation As PaperOrientation
    End Class

    Public Class ReportDocument
        Implements IDisposable

        Public Const RowsPerPage As Integer = 3

        Private Shared ReadOnly Formats As New Dictionary(Of ExportFormatType, String()) From {
            {ExportFormatType.RichText, {"application/rtf", ".rtf"}},
            {ExportFormatType.WordForWindows, {"application/msword", ".doc"}},
            {ExportFormatType.Excel, {"application/vnd.ms-excel", ".xls"}},
            {ExportFormatType.PortableDocFormat, {"application/pdf", ".pdf"}},
            {ExportFormatType.HTML32, {"text/html", ".htm"}},
            {ExportFormatType.HTML40, {"text/html", ".htm"}},
            {ExportFormatType.ExcelRecord, {"application/vnd.ms-excel", ".xls"}}}

        Private ReadOnly _parameterValues As New Dictionary(Of String, Object)
        Private _data As DataTable

        Public ReadOnly Property PrintOptions As New PrintOptions()
        Public ReadOnly Property Subreports As New Dictionary(Of String, ReportDocument)

        ''' <summary>
        ''' Throws when the file is missing, as the engine's own Load does.
        ''' </summary>
        Public Sub Load(ByVal filename As String)
            Dim report As New XmlDocument()
            report.Load(filename)
            With report.DocumentElement
                PrintOptions.PaperSize = [Enum].Parse(GetType(PaperSize), .GetAttribute("PaperSize"))
                PrintOptions.PaperOrientation = [Enum].Parse(GetType(PaperOrientation), .GetAttribute("PaperOrientation"))
                For Each parameter As XmlElement In .SelectNodes("Parameter")
                    _parameterValues(parameter.GetAttribute("Name")) = parameter.GetAttribute("Value")
                Next
                For Each subreport As XmlElement In .SelectNodes("Subreport")
                    Subreports(subreport.GetAttribute("Name")) = New ReportDocument()
                Next
            End With
        End Sub

        Public Sub SetDataSource(ByVal dataTable As DataTable)
            _data = dataTable
        End Sub

        Public Sub SetDataSource(ByVal dataSet As DataSet)
            _data = dataSet.Tables(0)
        End Sub

        Public Sub SetParameterValue(ByVal name As String, ByVal value As Object)
            _parameterValues(name) = value
        End Sub

        Public Sub SetParameterValue(ByVal name As String, ByVal value As Object, ByVal subreportName As String)
            Subreports(subreportName).SetParameterValue(name, value)
        End Sub

        ''' <summary>
        ''' The parameters, the column headings when Excel options ask for them, then the pages of
        ''' data rows: every page, or only those in the range when the options use one.
        ''' </summary>
        Friend Function Render(ByVal options As FormatOptions) As String
            Dim text As New StringWriter()
            Dim rows As New List(Of String)
            AddParametersAndRows(text, rows, String.Empty)
            For Each subreport As KeyValuePair(Of String, ReportDocument) In Subreports
                subreport.Value.AddParametersAndRows(text, rows, subreport.Key)
            Next
            If TypeOf options Is ExcelFormatOptions AndAlso CType(options, ExcelFormatOptions).ExcelTabHasColumnHeadings AndAlso _data IsNot Nothing Then
                text.WriteLine(String.Join(" | ", _data.Columns.Cast(Of DataColumn)().Select(Function(column) column.ColumnName)))
            End If
            For page As Integer = 1 To (rows.Count + RowsPerPage - 1) \ RowsPerPage
                If options Is Nothing OrElse Not options.UsePageRange OrElse (page >= options.FirstPageNumber AndAlso page <= options.LastPageNumber) Then
                    text.WriteLine("Page " & page)
                    For Each row As String In rows.Skip((page - 1) * RowsPerPage).Take(RowsPerPage)
                        text.WriteLine(row)
                    Next
                End If
            Next
            Return text.ToString()
        End Function

        Private Sub AddParametersAndRows(ByVal text As TextWriter, ByVal rows As List(Of String), ByVal subreportName As String)
            Dim prefix As String = If(subreportName = String.Empty, String.Empty, subreportName & ".")
            For Each parameter As KeyValuePair(Of String, Object) In _parameterValues
                text.WriteLine(prefix & parameter.Key & " = " & Convert.ToString(parameter.Value))
            Next
            If _data IsNot Nothing Then
                For Each row As DataRow In _data.Rows
                    rows.Add(prefix & String.Join(" | ", row.ItemArray))
                Next
            End If
        End Sub

        Public Sub Export(ByVal options As ExportOptions)
            File.WriteAllText(options.ExportDestinationOptions.DiskFileName, Render(options.ExportFormatOptions))
        End Sub

        ''' <summary>
        ''' Sends the export in place of the page and ends the response, as the engine's own does.
        ''' </summary>
        Public Sub ExportToHttpResponse(ByVal options As ExportOptions, ByVal response As HttpResponse, ByVal asAttachment As Boolean, ByVal attachmentName As String)
            Dim format As String() = Formats(options.ExportFormatType)
            response.Clear()
            response.ContentType = format(0)
            If asAttachment Then
                response.AddHeader("Content-Disposition", "attachment; filename=" & attachmentName & format(1))
            End If
            response.Write(Render(options.ExportFormatOptions))
            response.End()
        End Sub

        Public Sub Close()
            _data = Nothing
            _parameterValues.Clear()
            Subreports.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

End Namespace
