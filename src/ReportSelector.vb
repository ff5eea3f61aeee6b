Imports Pelravia.Bank

''' <summary>
''' The report selector, the site's start: it lists the reports in ~/Reports and puts the chosen
''' one into SessionHelper.ReportAttributes for CrystalViewer.aspx. It also stands in for the
''' help desk's sign-in, which is not rebuilt here: the query's user and ModuleId are taken as
''' the signed-in user and module.
''' </summary>
Public Class ReportSelector
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' report=NAME opens ~/Reports/NAME.rpt with its data ~/Reports/NAME.xml, a DataSet whose
    ''' first table is the report's and every other table the sub-report of its name. The query
    ''' also takes title, branch, draft, back=0 and report parameters as p.NAME or p.SUB.NAME.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim request As HttpRequest = context.Request
        SessionHelper.User = New User With {.LoginName = request("user")}
        SessionHelper.LoggedInModuleId = CInt(Val(request("ModuleId")))
        Dim reportsFolder As String = context.Server.MapPath("~/Reports")

        If String.IsNullOrEmpty(request("report")) Then
            For Each reportFile As String In Directory.GetFiles(reportsFolder, "*.rpt")
                Dim name As String = Path.GetFileNameWithoutExtension(reportFile)
                context.Response.Write(String.Format("<a href=""ReportSelector.aspx?{0}&amp;report={1}"">{1}</a><br />", HttpUtility.HtmlEncode(request.QueryString.ToString()), HttpUtility.HtmlEncode(HttpUtility.UrlEncode(name))))
            Next
            Return
        End If

        Dim reportPath As String = Path.Combine(reportsFolder, Path.GetFileName(request("report")) & ".rpt")
        Dim data As New DataSet()
        data.ReadXml(Path.ChangeExtension(reportPath, ".xml"))
        Dim attributes As New ReportAttributes With {
            .ReportTitle = request("title"),
            .ReportBranchName = request("branch"),
            .DraftMode = request("draft") IsNot Nothing AndAlso CBool(request("draft")),
            .ShowBackButton = request("back") <> "0"}

        Dim parameters As New List(Of ReportParameter)
        For Each key As String In request.QueryString.AllKeys
            If key IsNot Nothing AndAlso key.StartsWith("p.") Then
                Dim names As String() = key.Substring(2).Split("."c)
                parameters.Add(New ReportParameter With {.Name = names.Last(), .Value = request.QueryString(key), .SubReport = If(names.Length > 1, names(0), Nothing)})
            End If
        Next

        If data.Tables.Count = 1 Then
            attributes.ReportPath = reportPath
            attributes.DataSet = data
            For Each parameter As ReportParameter In parameters
                attributes.ReportParameter(parameter.Name) = parameter.Value
            Next
        Else
            attributes.ReportSource = New ReportSource With {.FilePath = reportPath, .DataSource = data.Tables(0), .ReportParameterList = parameters}
            For Each table As DataTable In data.Tables.Cast(Of DataTable)().Skip(1)
                attributes.ReportSource.SubReports.ReportDocumentList(table.TableName) = New ReportSource With {.DataSource = table}
            Next
        End If

        SessionHelper.ReportAttributes = attributes
        context.Response.Redirect("CrystalViewer.aspx")
    End Sub

End Class
