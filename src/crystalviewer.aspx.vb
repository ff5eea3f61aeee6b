' Shows a Crystal Reports report in a web viewer, lets the user change its paper settings, and
' exports it to files. On the first request Page_Load moves the report attributes out of
' SessionHelper into this page's own session slot. On every request SetReportOptions then builds a
' new ReportDocument from those attributes: the report file, its data, its parameters and the bank
' header values. Page_Load reapplies any paper choice kept in view state and binds the document to
' CViewer. Refresh applies new paper settings, while the export buttons or a "format" query value
' write the document to a temp file, either streamed to the browser or saved on the server. A
' cache callback deletes a saved file later, and the unload handlers close and dispose the
' document so each request builds its own.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts
Imports System.Web.UI.HtmlControls
Imports System.Web.Caching
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO
Imports CrystalDecisions.ReportSource
Imports System.Configuration
Imports Pelravia.Bank
Imports Pelravia.UserControls

''' <summary>
''' Implementing IRequiresSessionState gives the page read-write session access, which
''' ReportAttributesCopy needs on every request.
''' </summary>
Public Class CrystalViewer
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents uxPaperSizeList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents uxPaperOrientationList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents uxRefresh As System.Web.UI.WebControls.Button
    Protected WithEvents uxPaperSize As System.Web.UI.WebControls.Label
    Protected WithEvents uxPaperOrientation As System.Web.UI.WebControls.Label
    Protected WithEvents uxBack As System.Web.UI.WebControls.Button
    Protected WithEvents uxUsePageRange As System.Web.UI.WebControls.CheckBox
    Protected WithEvents uxFirstPageNumber As System.Web.UI.WebControls.TextBox
    Protected WithEvents uxLastPageNumber As System.Web.UI.WebControls.TextBox
    Protected WithEvents uxExportFormatType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents uxDoExportToExcel As System.Web.UI.WebControls.Button
    Protected WithEvents uxSendToHo As System.Web.UI.WebControls.Button
    Protected WithEvents CViewer As CrystalDecisions.Web.CrystalReportViewer
    Protected WithEvents uxvFirstPageReq As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents uxvLastPageReq As System.Web.UI.WebControls.RequiredFieldValidator

    Private myReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument
    ''' <summary>
    ''' Built again by SetReportOptions on every request and shared by binding, Refresh and both
    ''' export paths. It is closed and disposed when the viewer and the page unload.
    ''' </summary>
    Private _reportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument
    ''' <summary>
    ''' Keeps the attributes in session under a fixed key so postbacks can still rebuild the report
    ''' after SessionHelper's copy is cleared. The getter returns Nothing when the key is absent,
    ''' and SetReportOptions then fails on its first member access and rethrows.
    ''' </summary>
    Public Property ReportAttributesCopy() As ReportAttributes
        Get
            Return CType(Session("CrystalViewer_ReportAttribute"), ReportAttributes)
        End Get
        Set(ByVal value As ReportAttributes)
            Session.Add("CrystalViewer_ReportAttribute", value)
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on the first request only, when the attributes are taken over and the client script
        ' is attached.
        If Not Page.IsPostBack Then
            'Reset and Clear ReportAttributes
            Me.ReportAttributesCopy = SessionHelper.ReportAttributes
            ' Clearing the shared slot means each set of attributes is consumed once, and later
            ' postbacks read only the session copy.
            SessionHelper.ReportAttributes = Nothing

            ' With no referrer, for example a typed URL, Back returns to the report selector for
            ' the logged-in module.
            If IsNothing(Request.UrlReferrer) Then
                Me.uxBack.OnClientClick = "window.open('" + String.Format("ReportSelector.aspx?ModuleId={0}", SessionHelper.LoggedInModuleId.ToString()) + "','_self');return false;"
            Else
                ' JavaScriptStringEncode escapes quotes and backslashes, so the referrer's path
                ' and query can sit inside the single-quoted script literal.
                Me.uxBack.OnClientClick = "window.open('" + HttpUtility.JavaScriptStringEncode(Request.UrlReferrer.PathAndQuery) + "','_self');return false;"
            End If
            ' Client IDs are passed because the rendered element IDs differ from the server IDs,
            ' so the script can toggle the page range boxes and their validators.
            Me.uxUsePageRange.Attributes.Add("OnClick", String.Format("JavaScript:EnableDisableControls('{0}','{1}','{2}','{3}','{4}');", Me.uxFirstPageNumber.ClientID, Me.uxLastPageNumber.ClientID, Me.uxUsePageRange.ClientID, Me.uxvFirstPageReq.ClientID, Me.uxvLastPageReq.ClientID))
            ' The handler returns the result of IsNumberKey, so a false result cancels the key
            ' press.
            Me.uxFirstPageNumber.Attributes.Add("onKeyPress", "javascript:return IsNumberKey();")
            Me.uxLastPageNumber.Attributes.Add("onKeyPress", "javascript:return IsNumberKey();")
        End If

        ' Runs on postbacks too, because the document is disposed at the end of every request and
        ' must be rebuilt.
        SetReportOptions()
        ' BindToCrystalViewer reads draft mode from view state, so it is copied there before
        ' binding.
        Me.ViewState("DraftMode") = Me.ReportAttributesCopy.DraftMode
        ' The rebuilt document takes back the paper that Refresh applied.
        If Me.ViewState("PaperSize") IsNot Nothing Then
            ' This runs after SetReportOptions, so a size chosen through Refresh overrides the one
            ' set from configuration.
            _reportDocument.PrintOptions.PaperSize = Me.ViewState("PaperSize")
            _reportDocument.PrintOptions.PaperOrientation = Me.ViewState("PaperOrientation")
        End If
        ' Binding happens during Load, before any button event handler. uxRefresh_Click therefore
        ' binds again after it changes the paper.
        BindToCrystalViewer()
        If Not Page.IsPostBack Then
            Me.uxPaperSizeList.DataTextField = "Key"
            Me.uxPaperSizeList.DataValueField = "Value"
            ' Each pair's Key is shown as the list text and its Value is posted back as the list
            ' value.
            Me.uxPaperSizeList.DataSource = Common.Util.GetEnumKeyValuePairs(GetType(PaperSize))
            Me.uxPaperSizeList.DataBind()

            Me.uxPaperOrientationList.DataTextField = "Key"
            Me.uxPaperOrientationList.DataValueField = "Value"
            Me.uxPaperOrientationList.DataSource = Common.Util.GetEnumKeyValuePairs(GetType(PaperOrientation))
            Me.uxPaperOrientationList.DataBind()

            ' The selection must match one of the bound values, or ASP.NET throws when it sets
            ' SelectedValue.
            Me.uxPaperSizeList.SelectedValue = _reportDocument.PrintOptions.PaperSize
            Me.uxPaperOrientationList.SelectedValue = _reportDocument.PrintOptions.PaperOrientation

            ' The labels show the enum names of the settings the document actually holds.
            Me.uxPaperSize.Text = [Enum].GetName(GetType(PaperSize), _reportDocument.PrintOptions.PaperSize)
            Me.uxPaperOrientation.Text = [Enum].GetName(GetType(PaperOrientation), _reportDocument.PrintOptions.PaperOrientation)
        End If

        ' Any request carrying "format" triggers an export, the first load included.
        If Request("format") IsNot Nothing Then
            Dim requestFormat As String = Request("format")
            Dim formatType As Integer

            ' Each case compares the query text with an ExportFormatType value. Any other text
            ' leaves formatType at 0.
            Select Case requestFormat
                Case ExportFormatType.PortableDocFormat
                    formatType = ExportFormatType.PortableDocFormat
                Case ExportFormatType.Excel
                    formatType = ExportFormatType.Excel
                Case ExportFormatType.ExcelRecord
                    formatType = ExportFormatType.ExcelRecord
            End Select
            ' Both export methods read the format from this list, so setting it here is what
            ' passes the query value on to them.
            Me.uxExportFormatType.SelectedValue = formatType

            ' exportOption=LocalDisk saves the file on the server, and any other value, or none,
            ' streams it to the browser.
            If (Request("exportOption") IsNot Nothing AndAlso Request("exportOption") = "LocalDisk") Then
                ExportToLocalDisk(_reportDocument)
            Else
                Export(_reportDocument)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Runs after the controls' Unload events, so CViewer_Unload has already closed the document by
    ''' the time this handler runs.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        ' Dispose of the ReportDocument Object
        If _reportDocument IsNot Nothing Then
            _reportDocument.Close()
            _reportDocument.Dispose()
            _reportDocument = Nothing
        End If

        ' Dispose of the CrystalReportViewer
        Me.CViewer.Dispose()
        Me.CViewer = Nothing


        ' Garbage Collect
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Applies the chosen paper, then reads it back. If either value did not hold, a message names
    ''' the values that were requested.
    ''' </summary>
    Protected Sub uxRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles uxRefresh.Click

        _reportDocument.PrintOptions.PaperSize = CType(Me.uxPaperSizeList.SelectedValue, PaperSize)
        _reportDocument.PrintOptions.PaperOrientation = CType(Me.uxPaperOrientationList.SelectedValue, PaperOrientation)

        If _reportDocument.PrintOptions.PaperSize <> Me.uxPaperSizeList.SelectedValue OrElse _reportDocument.PrintOptions.PaperOrientation <> Me.uxPaperOrientationList.SelectedValue Then
            MessageBox.Show(String.Format("Printer does not support the specified [{0}] or [{1}]", [Enum].GetName(GetType(PaperSize), Integer.Parse(Me.uxPaperSizeList.SelectedValue)), [Enum].GetName(GetType(PaperOrientation), Integer.Parse(Me.uxPaperOrientationList.SelectedValue))), MessageBox.eMessageType.Information)
        End If
        Me.uxPaperSize.Text = [Enum].GetName(GetType(PaperSize), _reportDocument.PrintOptions.PaperSize)
        Me.uxPaperOrientation.Text = [Enum].GetName(GetType(PaperOrientation), _reportDocument.PrintOptions.PaperOrientation)
        ' The stored values are the ones that held, not the ones requested. Page_Load reapplies
        ' them to the rebuilt document on each later postback.
        Me.ViewState("PaperSize") = _reportDocument.PrintOptions.PaperSize
        Me.ViewState("PaperOrientation") = _reportDocument.PrintOptions.PaperOrientation

        ' Rebinding is needed because Page_Load already bound the document with the old paper
        ' before this handler ran.
        BindToCrystalViewer()
    End Sub
    ''' <summary>
    ''' The client script set in Page_Load returns false, so a click does not normally post back.
    ''' This handler is reached mainly through the direct call at the end of ExportToLocalDisk.
    ''' </summary>
    Protected Sub uxBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles uxBack.Click
        Try
            If Request("exportOption") IsNot Nothing Then
                ' Passes only the saved file's name, which ExportToLocalDisk stored in view state.
                Response.Redirect("AccountStatement.aspx?filename=" + Me.ViewState("filename"))
            End If


        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Uses one of two load paths. Without ReportPath, ReportSource supplies the file, the main
    ''' data, the subreport data and per-report parameters. With ReportPath, only the DataSet's
    ''' first table is used. Dictionary parameters and the fixed header parameters follow, and then
    ''' the configured paper. Exceptions go back to Page_Load.
    ''' </summary>
    Private Sub SetReportOptions()
        Dim branchOffice As String = String.Empty
        Dim headOffice As String = String.Empty
        Try
            _reportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument()
            Dim attributesCopy As ReportAttributes = Me.ReportAttributesCopy

            ' The back button is hidden on every request where the attributes do not ask for it.
            If Not attributesCopy.ShowBackButton Then
                Me.uxBack.Visible = False
            End If

            If attributesCopy.ReportPath Is Nothing Then
                _reportDocument.Load(attributesCopy.ReportSource.FilePath)

                If attributesCopy.ReportSource.DataSource IsNot Nothing Then
                    _reportDocument.SetDataSource(attributesCopy.ReportSource.DataSource)
                End If
                Dim key As String
                ' Each key must name a subreport in the loaded report, because it is used both as
                ' the subreport index and as the key for its data.
                For Each key In attributesCopy.ReportSource.SubReports.ReportDocumentList.Keys
                    _reportDocument.Subreports(key).SetDataSource(attributesCopy.ReportSource.SubReports.ReportDocumentList.Item(key).DataSource)
                Next
                For Each parameter As ReportParameter In attributesCopy.ReportSource.ReportParameterList
                    ' A parameter that names a subreport is set only in that subreport.
                    If String.IsNullOrEmpty(parameter.SubReport) Then
                        _reportDocument.SetParameterValue(parameter.Name, parameter.Value)
                    Else
                        _reportDocument.SetParameterValue(parameter.Name, parameter.Value, parameter.SubReport)
                    End If

                Next


            Else

                _reportDocument.Load(attributesCopy.ReportPath)

                If attributesCopy.DataSet IsNot Nothing Then
                    ' A DataSet with no tables leaves the report without a data source set here.
                    If attributesCopy.DataSet.Tables.Count > 0 Then
                        _reportDocument.SetDataSource(attributesCopy.DataSet.Tables(0))
                    End If
                End If
            End If

            ' These values are always passed as strings, and they are set after either load path.
            If attributesCopy.ReportParameter.Count > 0 Then
                For Each key As Object In attributesCopy.ReportParameter.Keys
                    _reportDocument.SetParameterValue(key.ToString(), attributesCopy.ReportParameter(key.ToString()).ToString())
                Next
            End If

            '  Set default parameter values.
            If SessionHelper.User.OrgElementId Then
            End If

            ' The service client supplies the bank name and details. It is closed once both
            ' results are in hand.
            Dim fiClient As New MelleLio.WsHelpDesk.Proxy.AppGlobalClient

            headOffice = fiClient.GetBankVariableValue("BANK_NAME")

            Dim dsFin As DataSet = fiClient.GetBankDetails

            fiClient.Close()
            With _reportDocument
                ' Every report shown here gets the same fixed header parameters.
                .SetParameterValue("BankName", headOffice)


                ' Without a branch name, Branch is set to the empty string held in branchOffice.
                If String.IsNullOrEmpty(Me.ReportAttributesCopy.ReportBranchName) Then
                    .SetParameterValue("Branch", branchOffice)
                Else
                    .SetParameterValue("Branch", Me.ReportAttributesCopy.ReportBranchName)
                End If
                ' ReportNo and ReportTitle are set only when a title is given.
                If String.IsNullOrEmpty(Me.ReportAttributesCopy.ReportTitle) Then
                Else
                    .SetParameterValue("ReportNo", String.Empty)

                    .SetParameterValue("ReportTitle", Me.ReportAttributesCopy.ReportTitle)
                End If

                ' Hour and minute are not zero-padded, so five past nine prints as 9:5.
                .SetParameterValue("PrintingDetails", "Printed by '" + SessionHelper.User.LoginName + "' on " + Now.Date.ToString("dd-MMM-yyyy") + " at " + Now.Hour.ToString() + ":" + Now.Minute.ToString())


                ' The first row of the first table gives the address and contact. With no row,
                ' both are set blank.
                If dsFin.Tables.Count > 0 AndAlso dsFin.Tables(0).Rows.Count > 0 Then

                    .SetParameterValue("BankAddress", dsFin.Tables(0).Rows(0).Item("Address"))

                    .SetParameterValue("BankContact", dsFin.Tables(0).Rows(0).Item("Contact"))
                Else
                    .SetParameterValue("BankAddress", "")

                    .SetParameterValue("BankContact", "")
                End If

            End With
            attributesCopy = Nothing
            ' Runs last, so a configured paper size replaces the size stored in the report.
            SetReportPageSizeFromConfig()
        Catch exp As Exception

            Throw exp

        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Replaces fanfold paper with a paper that the configured printer reports under the configured
    ''' name.
    ''' </summary>
    Public Sub SetReportPageSizeFromConfig()
        Try
            ' Only reports stored with US standard fanfold paper are changed here. Every other
            ' report keeps its own size.
            If _reportDocument.PrintOptions.PaperSize <> PaperSize.USStandardFanfold Then
                Return
            End If
            ' Both settings are required. If either one is missing or empty, the report keeps its
            ' paper.
            Dim customPaperSizeToUse As String = ConfigurationManager.AppSettings("customPaperSize")
            Dim defaultPrinterToUse As String = ConfigurationManager.AppSettings("defaultPrinterName")
            If String.IsNullOrEmpty(customPaperSizeToUse) Then
                Return
            End If
            If String.IsNullOrEmpty(defaultPrinterToUse) Then
                Return
            End If
            Dim mySettings As New System.Drawing.Printing.PrinterSettings()

            Dim mypaperSize As System.Drawing.Printing.PaperSize = Nothing
            ' Setting PrinterName makes PaperSizes list that printer's papers.
            mySettings.PrinterName = defaultPrinterToUse
            For i As Integer = 0 To mySettings.PaperSizes.Count - 1
                ' Matches on exact, case-sensitive names against the trimmed setting. The first
                ' match wins.
                If mySettings.PaperSizes(i).PaperName = customPaperSizeToUse.Trim() Then
                    mypaperSize = mySettings.PaperSizes(i)
                    Exit For
                End If
            Next

            If mypaperSize IsNot Nothing Then
                ' RawKind is the printer's paper number, cast to the Crystal PaperSize enum.
                ' Orientation is set to portrait whenever a paper is found.
                _reportDocument.PrintOptions.PaperSize = CType(mypaperSize.RawKind, PaperSize)
                _reportDocument.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            End If

            mypaperSize = Nothing
        Catch ex As Exception
            ' Errors are written into the response instead of thrown, so the page still renders
            ' with the report's own paper.
            Response.Write(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Hides the logo, drill-up, export and group tree buttons, then binds the current document.
    ''' </summary>
    Private Sub BindToCrystalViewer()

        With CViewer
            .HasCrystalLogo = False
            .HasDrillUpButton = False
            .HasExportButton = False
            ' ActiveX printing is set only outside draft mode.
            If Not CType(ViewState.Item("DraftMode"), Boolean) Then
                .PrintMode = CrystalDecisions.Web.PrintMode.ActiveX
            End If
            .HasToggleGroupTreeButton = False
            .ReportSource = _reportDocument
            .DataBind()
        End With
    End Sub
    ''' <summary>
    ''' Control Unload fires before the page's, so the document is closed here first. Page_Unload
    ''' then releases the reference and the viewer.
    ''' </summary>
    Protected Sub CViewer_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles CViewer.Unload
        ' Dispose of the report object
        If Me._reportDocument IsNot Nothing Then
            Me._reportDocument.Close()
            Me._reportDocument.Dispose()
        End If

        ' Garbage Collect
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Streams the report in whatever format the list currently holds.
    ''' </summary>
    Protected Sub uxDoExportToExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles uxDoExportToExcel.Click
        Export(_reportDocument)
    End Sub
    ''' <summary>
    ''' Saves the export in the server's temp folder and sends its name to AccountStatement.aspx.
    ''' Options are built for several formats, but the file is written only for Excel, ExcelRecord
    ''' and PDF.
    ''' </summary>
    Private Sub ExportToLocalDisk(ByVal report As CrystalDecisions.CrystalReports.Engine.ReportDocument)

        ' GetTempFileName creates an empty .tmp file, which is deleted. Only its base name is kept
        ' and a format extension is added later, so tmpAB12.tmp becomes tmpAB12.pdf in the temp
        ' folder.
        Dim tempFilePath As String = Path.GetTempFileName()
        File.Delete(tempFilePath)
        tempFilePath = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(tempFilePath))

        Dim options As New ExportOptions()
        Dim destinationOptions As DiskFileDestinationOptions


        Select Case CInt(Me.uxExportFormatType.SelectedValue)
            Case ExportFormatType.Excel, ExportFormatType.ExcelRecord
                tempFilePath += ".xls"
                Dim formatOptions As ExcelFormatOptions
                formatOptions = ExportOptions.CreateExcelFormatOptions()
                ' A range is used only when the box is checked and first is not above last. Val
                ' turns non-numeric text into 0, so "abc" to "3" gives pages 0 to 3.
                If Me.uxUsePageRange.Checked AndAlso Val(Me.uxFirstPageNumber.Text) <= Val(Me.uxLastPageNumber.Text) Then
                    formatOptions.FirstPageNumber = CInt(Val(Me.uxFirstPageNumber.Text))
                    formatOptions.LastPageNumber = CInt(Val(Me.uxLastPageNumber.Text))
                    formatOptions.UsePageRange = True
                End If
                formatOptions.ExcelTabHasColumnHeadings = True
                formatOptions.ExcelUseConstantColumnWidth = True
                ' The width applies here because constant column width is switched on, unlike in
                ' Export.
                formatOptions.ExcelConstantColumnWidth = 100
                options.ExportFormatOptions = formatOptions


            Case ExportFormatType.HTML32, ExportFormatType.HTML40
                tempFilePath += ".htm"
                Dim formatOptions As HTMLFormatOptions
                formatOptions = ExportOptions.CreateHTMLFormatOptions()
                If Me.uxUsePageRange.Checked AndAlso Val(Me.uxFirstPageNumber.Text) <= Val(Me.uxLastPageNumber.Text) Then
                    formatOptions.FirstPageNumber = CInt(Me.uxFirstPageNumber.Text)
                    formatOptions.LastPageNumber = CInt(Me.uxLastPageNumber.Text)
                    formatOptions.UsePageRange = True
                End If
                ' HTML output is named after the temp path and based in the temp folder.
                formatOptions.HTMLFileName = tempFilePath
                formatOptions.HTMLBaseFolderName = Path.GetTempPath()
                formatOptions.HTMLEnableSeparatedPages = False
                formatOptions.HTMLHasPageNavigator = False
                options.ExportFormatOptions = formatOptions

            Case ExportFormatType.RichText, ExportFormatType.WordForWindows
                tempFilePath += ".doc"
                Dim formatOptions As PdfRtfWordFormatOptions
                formatOptions = ExportOptions.CreatePdfRtfWordFormatOptions()
                If Me.uxUsePageRange.Checked AndAlso Val(Me.uxFirstPageNumber.Text) <= Val(Me.uxLastPageNumber.Text) Then
                    formatOptions.FirstPageNumber = CInt(Me.uxFirstPageNumber.Text)
                    formatOptions.LastPageNumber = CInt(Me.uxLastPageNumber.Text)
                    formatOptions.UsePageRange = True
                End If
                options.ExportFormatOptions = formatOptions
            Case ExportFormatType.PortableDocFormat
                tempFilePath += ".pdf"
                Dim formatOptions As PdfRtfWordFormatOptions
                formatOptions = ExportOptions.CreatePdfRtfWordFormatOptions()
                If Me.uxUsePageRange.Checked AndAlso Val(Me.uxFirstPageNumber.Text) <= Val(Me.uxLastPageNumber.Text) Then
                    formatOptions.FirstPageNumber = CInt(Me.uxFirstPageNumber.Text)
                    formatOptions.LastPageNumber = CInt(Me.uxLastPageNumber.Text)
                    formatOptions.UsePageRange = True
                End If
                options.ExportFormatOptions = formatOptions
        End Select


        ' The format type comes from the same list value that chose the option block above, so the
        ' two agree.
        options.ExportFormatType = CInt(Me.uxExportFormatType.SelectedValue)
        options.ExportDestinationType = ExportDestinationType.DiskFile
        destinationOptions = ExportOptions.CreateDiskFileDestinationOptions()
        ' The full temp path, with its extension, is where the file is written.
        destinationOptions.DiskFileName = tempFilePath
        options.ExportDestinationOptions = destinationOptions

        Select Case CInt(Me.uxExportFormatType.SelectedValue)
            Case ExportFormatType.Excel, ExportFormatType.PortableDocFormat, ExportFormatType.ExcelRecord

                ' The entry expires Session.Timeout minutes after the export, with an absolute
                ' expiry and no sliding. With a timeout of 20, the callback deletes the saved file
                ' 20 minutes later. Each file has an entry of its own.
                Page.Cache.Add("exportFile" + tempFilePath, tempFilePath, Nothing, DateTime.Now.AddMinutes(Page.Session.Timeout), TimeSpan.Zero, _
                                   CacheItemPriority.Low, New CacheItemRemovedCallback(AddressOf ExportFileCacheRemoveCallback))
                report.Export(options)
                ' Only the name is kept, and uxBack_Click passes it on in the redirect query
                ' string.
                Me.ViewState("filename") = Path.GetFileName(tempFilePath)
        End Select

        ' Calls the back handler directly, which redirects only when exportOption is present in
        ' the request.
        uxBack_Click(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Sends the report to the browser as a download instead of keeping it on the server.
    ''' </summary>
    Private Sub Export(ByVal report As CrystalDecisions.CrystalReports.Engine.ReportDocument)

        Dim tempFilePath As String = Path.GetTempFileName()
        File.Delete(tempFilePath)
        tempFilePath = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(tempFilePath))
        Dim options As New ExportOptions()
        Dim destinationOptions As DiskFileDestinationOptions


        Select Case CInt(Me.uxExportFormatType.SelectedValue)
            Case ExportFormatType.Excel, ExportFormatType.ExcelRecord
                tempFilePath += ".xls"
                Dim formatOptions As ExcelFormatOptions
                formatOptions = ExportOptions.CreateExcelFormatOptions()
                If Me.uxUsePageRange.Checked AndAlso Val(Me.uxFirstPageNumber.Text) <= Val(Me.uxLastPageNumber.Text) Then
                    formatOptions.FirstPageNumber = CInt(Val(Me.uxFirstPageNumber.Text))
                    formatOptions.LastPageNumber = CInt(Val(Me.uxLastPageNumber.Text))
                    formatOptions.UsePageRange = True
                End If
                formatOptions.ExcelTabHasColumnHeadings = True
                ' Column widths follow the report here, unlike in ExportToLocalDisk, so the
                ' constant width below is not applied.
                formatOptions.ExcelUseConstantColumnWidth = False
                formatOptions.ExcelConstantColumnWidth = 100
                options.ExportFormatOptions = formatOptions

            Case ExportFormatType.HTML32, ExportFormatType.HTML40
                tempFilePath += ".htm"
                Dim formatOptions As HTMLFormatOptions
                formatOptions = ExportOptions.CreateHTMLFormatOptions()
                If Me.uxUsePageRange.Checked AndAlso Val(Me.uxFirstPageNumber.Text) <= Val(Me.uxLastPageNumber.Text) Then
                    formatOptions.FirstPageNumber = CInt(Me.uxFirstPageNumber.Text)
                    formatOptions.LastPageNumber = CInt(Me.uxLastPageNumber.Text)
                    formatOptions.UsePageRange = True
                End If
                formatOptions.HTMLFileName = tempFilePath
                formatOptions.HTMLBaseFolderName = Path.GetTempPath()
                formatOptions.HTMLEnableSeparatedPages = False
                formatOptions.HTMLHasPageNavigator = False
                options.ExportFormatOptions = formatOptions

            ' RichText, Word and PDF share one option type here and get the same extension.
            Case ExportFormatType.RichText, ExportFormatType.WordForWindows, ExportFormatType.PortableDocFormat
                tempFilePath += ".doc"
                Dim formatOptions As PdfRtfWordFormatOptions
                formatOptions = ExportOptions.CreatePdfRtfWordFormatOptions()
                If Me.uxUsePageRange.Checked AndAlso Val(Me.uxFirstPageNumber.Text) <= Val(Me.uxLastPageNumber.Text) Then
                    formatOptions.FirstPageNumber = CInt(Me.uxFirstPageNumber.Text)
                    formatOptions.LastPageNumber = CInt(Me.uxLastPageNumber.Text)
                    formatOptions.UsePageRange = True
                End If
                options.ExportFormatOptions = formatOptions
        End Select

        options.ExportFormatType = CInt(Me.uxExportFormatType.SelectedValue)
        options.ExportDestinationType = ExportDestinationType.DiskFile
        destinationOptions = ExportOptions.CreateDiskFileDestinationOptions()
        destinationOptions.DiskFileName = tempFilePath
        options.ExportDestinationOptions = destinationOptions
        ' True sends the export as an attachment. The download name is the temp base name, for
        ' example tmpAB12.
        report.ExportToHttpResponse(options, Response, True, Path.GetFileNameWithoutExtension(tempFilePath))

    End Sub

    ''' <summary>
    ''' Shared, so the cache holds no reference to the page. The file is deleted whatever the
    ''' removal reason: expiry, explicit removal, or eviction of the low-priority entry under memory
    ''' pressure.
    ''' </summary>
    Public Shared Sub ExportFileCacheRemoveCallback(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
        Dim fileName As String = TryCast(value, String)

        ' The file may never have been written or may already be gone, so its existence is checked
        ' before deleting it.
        If Not String.IsNullOrEmpty(fileName) AndAlso File.Exists(fileName) Then
            File.Delete(fileName)
        End If
    End Sub

End Class
