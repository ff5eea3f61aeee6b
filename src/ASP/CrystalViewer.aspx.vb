' Builds the ASP.NET page that shows a Crystal Reports viewer inside the HelpDesk master page,
' together with paper size and orientation pickers, a page-range option, an export-format list and
' export and navigation buttons. On each request FrameworkInitialize points the page at the shared
' string resource, builds the control tree, registers file dependencies and turns on request
' validation, in that order. The tree itself only registers a content template. Its builder runs
' later, when the master page fills the CPH_HelpDesk placeholder, and it calls one small builder
' per control while placing literal markup between them. Shared fields hold data that is read once
' for the type and reused by every instance.
Imports Pelravia.Bank.Common
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ASP
<System.Runtime.CompilerServices.CompilerGlobalScope()> _
Public Class crystalviewer_aspx
    Inherits Global.CrystalViewer

    ''' <summary>
    ''' Shared by all instances; once set to True, later constructors skip reading the resource and
    ''' building the dependency list.
    ''' </summary>
    Private Shared __initialized As Boolean
    ''' <summary>
    ''' Holds the page's static markup as one resource blob; CreateResourceBasedLiteralControl
    ''' slices pieces out of it by offset and length.
    ''' </summary>
    Private Shared __stringResource As Object
    Private Shared __fileDependencies As Object

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        Me.AppRelativeVirtualPath = "~/CrystalViewer.aspx"
        ' The first construction fills both shared fields; every later instance reuses them, so
        ' this work runs once per loaded type rather than once per request.
        If Not crystalviewer_aspx.__initialized Then
            crystalviewer_aspx.__stringResource = Me.ReadStringResource()
            ' Dim with upper bound 7 gives eight slots, 0 through 7, one for each file listed
            ' below; adding a file means raising this bound.
            Dim dependencies(7) As String
            dependencies(0) = "~/CrystalViewer.aspx"
            dependencies(1) = "~/HelpDesk.master"
            dependencies(2) = "~/HelpDesk.master.vb"
            dependencies(3) = "~/UserControls/HorizontalMenu.ascx"
            dependencies(4) = "~/UserControls/HorizontalMenu.ascx.vb"
            dependencies(5) = "~/UserControls/VerticalMenu.ascx"
            dependencies(6) = "~/UserControls/VerticalMenu.ascx.vb"
            dependencies(7) = "~/CrystalViewer.aspx.vb"
            ' ASP.NET watches these files, so editing the page, the master page, either menu
            ' control or their code files makes the page build again.
            crystalviewer_aspx.__fileDependencies = Me.GetWrappedFileDependencies(dependencies)
            crystalviewer_aspx.__initialized = True
        End If
        Me.Server.ScriptTimeout = 30000000
    End Sub

    ''' <summary>
    ''' Returning False means handlers such as Page_Load are not wired up by name, so a handler only
    ''' runs if it is attached explicitly.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
        Get
            Return False
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxPaperSizeList() As DropDownList
        Dim list As New DropDownList()
        Me.uxPaperSizeList = list
        list.TemplateControl = Me
        list.ApplyStyleSheetSkin(Me)
        list.ID = "uxPaperSizeList"
        Return list
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxPaperOrientationList() As DropDownList
        Dim list As New DropDownList()
        Me.uxPaperOrientationList = list
        list.TemplateControl = Me
        list.ApplyStyleSheetSkin(Me)
        list.ID = "uxPaperOrientationList"
        Return list
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxRefresh() As Button
        Dim button As New Button()
        Me.uxRefresh = button
        button.TemplateControl = Me
        button.ApplyStyleSheetSkin(Me)
        button.ID = "uxRefresh"
        button.Text = "Refresh"
        Return button
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxPaperSize() As Label
        Dim label As New Label()
        Me.uxPaperSize = label
        label.TemplateControl = Me
        label.ApplyStyleSheetSkin(Me)
        label.ID = "uxPaperSize"
        label.Text = ""
        Return label
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxPaperOrientation() As Label
        Dim label As New Label()
        Me.uxPaperOrientation = label
        label.TemplateControl = Me
        label.ApplyStyleSheetSkin(Me)
        label.ID = "uxPaperOrientation"
        label.Text = ""
        Return label
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxBack() As Button
        Dim button As New Button()
        Me.uxBack = button
        button.TemplateControl = Me
        button.ApplyStyleSheetSkin(Me)
        button.ID = "uxBack"
        button.Text = "Back to the Reports Selection"
        ' Turned off so this button posts back even when the page-range validators are on and
        ' their boxes are empty.
        button.CausesValidation = False
        button.Width = New Unit(230.0R, UnitType.Pixel)
        Return button
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxUsePageRange() As CheckBox
        Dim check As New CheckBox()
        Me.uxUsePageRange = check
        check.TemplateControl = Me
        check.ApplyStyleSheetSkin(Me)
        check.ID = "uxUsePageRange"
        check.Text = "Use Page Range"
        Return check
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxFirstPageNumber() As TextBox
        Dim box As New TextBox()
        Me.uxFirstPageNumber = box
        box.TemplateControl = Me
        box.ApplyStyleSheetSkin(Me)
        box.ID = "uxFirstPageNumber"
        box.Width = New Unit(40.0R, UnitType.Pixel)
        ' Starts disabled together with uxLastPageNumber and both validators; all four are meant
        ' to be switched together with uxUsePageRange.
        box.Enabled = False
        Return box
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxLastPageNumber() As TextBox
        Dim box As New TextBox()
        Me.uxLastPageNumber = box
        box.TemplateControl = Me
        box.ApplyStyleSheetSkin(Me)
        box.ID = "uxLastPageNumber"
        box.Width = New Unit(40.0R, UnitType.Pixel)
        box.Enabled = False
        Return box
    End Function

    ''' <summary>
    ''' Each item's Value is a numeric string that the export handler must read; the text is only
    ''' what the user sees.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control3() As ListItem
        Dim item As New ListItem()
        item.Text = "Xls (Excel For Windows)"
        item.Value = "4"
        Return item
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control4() As ListItem
        Dim item As New ListItem()
        item.Text = "ExcelRecord"
        item.Value = "8"
        Return item
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control5() As ListItem
        Dim item As New ListItem()
        item.Text = "Html (Hyper Text Format)"
        item.Value = "7"
        Return item
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control6() As ListItem
        Dim item As New ListItem()
        item.Text = "Pdf (Portable Doc Format)"
        item.Value = "5"
        Return item
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control7() As ListItem
        Dim item As New ListItem()
        item.Text = "Rtf (Rich Text Format)"
        item.Value = "2"
        Return item
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControl__control8() As ListItem
        Dim item As New ListItem()
        item.Text = "Doc (Word For Windows)"
        item.Value = "3"
        Return item
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub __BuildControl__control2(ByVal __ctrl As ListItemCollection)
        ' The add order sets the display order, and a DropDownList with no explicit selection
        ' selects its first item, so Xls is the default export format.
        Dim xlsItem As ListItem = Me.__BuildControl__control3()
        __ctrl.Add(xlsItem)
        Dim excelRecordItem As ListItem = Me.__BuildControl__control4()
        __ctrl.Add(excelRecordItem)
        Dim htmlItem As ListItem = Me.__BuildControl__control5()
        __ctrl.Add(htmlItem)
        Dim pdfItem As ListItem = Me.__BuildControl__control6()
        __ctrl.Add(pdfItem)
        Dim rtfItem As ListItem = Me.__BuildControl__control7()
        __ctrl.Add(rtfItem)
        Dim docItem As ListItem = Me.__BuildControl__control8()
        __ctrl.Add(docItem)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxExportFormatType() As DropDownList
        Dim list As New DropDownList()
        Me.uxExportFormatType = list
        list.TemplateControl = Me
        list.ApplyStyleSheetSkin(Me)
        list.ID = "uxExportFormatType"
        Me.__BuildControl__control2(list.Items)
        Return list
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxDoExportToExcel() As Button
        Dim button As New Button()
        Me.uxDoExportToExcel = button
        button.TemplateControl = Me
        button.ApplyStyleSheetSkin(Me)
        button.ID = "uxDoExportToExcel"
        button.Text = "Export"
        Return button
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxSendToHo() As Button
        Dim button As New Button()
        Me.uxSendToHo = button
        button.TemplateControl = Me
        button.ApplyStyleSheetSkin(Me)
        button.ID = "uxSendToHo"
        button.Text = "Submit for Consolidation"
        ' The script opens sendtoho.aspx in a new window and returns false, which cancels the
        ' postback, so a normal click never raises this button's server Click event.
        button.OnClientClick = "window.open('sendtoho.aspx');return false;"
        button.Width = New Unit(160.0R, UnitType.Pixel)
        Return button
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControlCViewer() As Global.CrystalDecisions.Web.CrystalReportViewer
        Dim viewer As New Global.CrystalDecisions.Web.CrystalReportViewer()
        Me.CViewer = viewer
        viewer.TemplateControl = Me
        viewer.ApplyStyleSheetSkin(Me)
        viewer.ID = "CViewer"
        ' With AutoDataBind on, the viewer binds its report source itself during the page life
        ' cycle, so no explicit DataBind call is needed for it.
        viewer.AutoDataBind = True
        viewer.HasCrystalLogo = False
        viewer.PrintMode = Global.CrystalDecisions.Web.PrintMode.ActiveX
        viewer.DisplayGroupTree = False
        viewer.Width = New Unit(350.0R, UnitType.Pixel)
        viewer.EnableDrillDown = False
        Return viewer
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxvFirstPageReq() As RequiredFieldValidator
        Dim validator As New RequiredFieldValidator()
        Me.uxvFirstPageReq = validator
        validator.TemplateControl = Me
        validator.ApplyStyleSheetSkin(Me)
        validator.ID = "uxvFirstPageReq"
        ' ControlToValidate is resolved by ID within the same naming container, which is why it
        ' matches the ID given in __BuildControluxFirstPageNumber.
        validator.ControlToValidate = "uxFirstPageNumber"
        ' With Display set to None, nothing shows beside the box, and the ErrorMessage only
        ' reaches the user through a summary or the page's own handling.
        validator.Display = ValidatorDisplay.None
        validator.ErrorMessage = "Enter the first page number to export from."
        ' A disabled validator passes any input, including empty, and Page.IsValid ignores it
        ' until Enabled is set to True.
        validator.Enabled = False
        Return validator
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Function __BuildControluxvLastPageReq() As RequiredFieldValidator
        Dim validator As New RequiredFieldValidator()
        Me.uxvLastPageReq = validator
        validator.TemplateControl = Me
        validator.ApplyStyleSheetSkin(Me)
        validator.ID = "uxvLastPageReq"
        validator.ControlToValidate = "uxLastPageNumber"
        validator.Display = ValidatorDisplay.None
        validator.ErrorMessage = "Enter the last page number to export upto."
        validator.Enabled = False
        Return validator
    End Function

    ''' <summary>
    ''' Runs as the content template for CPH_HelpDesk, so __ctrl is the container the master page
    ''' supplies. Every child added to it is either a built control or a literal holding the markup
    ''' between controls.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub __BuildControlCPH_HelpDesk(ByVal __ctrl As Control)
        Dim parser As IParserAccessor = CType(__ctrl, IParserAccessor)
        ' The three resource slices are contiguous: 0 to 1749, then 1749 plus 375 = 2124, then
        ' 2124 plus 304 = 2428. Changing the markup shifts every offset after the change.
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(0, 1749, True))
        Dim paperSizeList As DropDownList = Me.__BuildControluxPaperSizeList()
        parser.AddParsedSubObject(paperSizeList)
        ' These literal strings hold the table cells between controls, so reordering the builder
        ' calls without moving the literals would break the rendered table layout.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        </td>" & vbCrLf & "                        <td>" & vbCrLf & "                            Paper Orientation:" & vbCrLf & "                        </td>" & vbCrLf & "                        <td>" & vbCrLf & "                            "))
        Dim paperOrientationList As DropDownList = Me.__BuildControluxPaperOrientationList()
        parser.AddParsedSubObject(paperOrientationList)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        </td>" & vbCrLf & "                        <td>" & vbCrLf & "                            "))
        Dim refreshButton As Button = Me.__BuildControluxRefresh()
        parser.AddParsedSubObject(refreshButton)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        </td>" & vbCrLf & "                    </tr>" & vbCrLf & "                    <tr>" & vbCrLf & "                        <td>" & vbCrLf & "                            Actula Paper Size:" & vbCrLf & "                        </td>" & vbCrLf & "                        <td>" & vbCrLf & "                            "))
        Dim paperSizeLabel As Label = Me.__BuildControluxPaperSize()
        parser.AddParsedSubObject(paperSizeLabel)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        </td>" & vbCrLf & "                        <td>" & vbCrLf & "                            Actual Paper Orientation:" & vbCrLf & "                        </td>" & vbCrLf & "                        <td>" & vbCrLf & "                            "))
        Dim paperOrientationLabel As Label = Me.__BuildControluxPaperOrientation()
        parser.AddParsedSubObject(paperOrientationLabel)
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(1749, 375, True))
        Dim backButton As Button = Me.__BuildControluxBack()
        parser.AddParsedSubObject(backButton)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        Dim usePageRangeCheck As CheckBox = Me.__BuildControluxUsePageRange()
        parser.AddParsedSubObject(usePageRangeCheck)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        Dim firstPageBox As TextBox = Me.__BuildControluxFirstPageNumber()
        parser.AddParsedSubObject(firstPageBox)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                to" & vbCrLf & "                "))
        Dim lastPageBox As TextBox = Me.__BuildControluxLastPageNumber()
        parser.AddParsedSubObject(lastPageBox)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        Dim exportFormatList As DropDownList = Me.__BuildControluxExportFormatType()
        parser.AddParsedSubObject(exportFormatList)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        Dim exportButton As Button = Me.__BuildControluxDoExportToExcel()
        parser.AddParsedSubObject(exportButton)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        Dim sendToHoButton As Button = Me.__BuildControluxSendToHo()
        parser.AddParsedSubObject(sendToHoButton)
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(2124, 304, True))
        ' The viewer sits last inside the main table, after every option and button, and the
        ' closing table tags follow it in the next literal.
        Dim reportViewer As Global.CrystalDecisions.Web.CrystalReportViewer = Me.__BuildControlCViewer()
        parser.AddParsedSubObject(reportViewer)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            </td>" & vbCrLf & "        </tr>" & vbCrLf & "    </table>" & vbCrLf & "    "))
        ' Both validators are added outside the table, after the closing tags; they render no
        ' visible output because Display is None.
        Dim firstPageValidator As RequiredFieldValidator = Me.__BuildControluxvFirstPageReq()
        parser.AddParsedSubObject(firstPageValidator)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
        Dim lastPageValidator As RequiredFieldValidator = Me.__BuildControluxvLastPageReq()
        parser.AddParsedSubObject(lastPageValidator)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf))
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub __BuildControlTree(ByVal __ctrl As crystalviewer_aspx)
        ' MasterPageFile and Theme have to be set before PreInit ends, which is why they are
        ' assigned here rather than in Page_Load.
        __ctrl.MasterPageFile = "~/HelpDesk.master"
        __ctrl.Title = "Untitled Page"
        __ctrl.Theme = "bank_theme1"
        Me.InitializeCulture()
        ' AddContentTemplate only stores the builder. The actual controls are created when the
        ' master page instantiates the template for its CPH_HelpDesk placeholder.
        Me.AddContentTemplate("CPH_HelpDesk", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf Me.__BuildControlCPH_HelpDesk)))
        Dim parser As IParserAccessor = CType(__ctrl, IParserAccessor)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf))
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        ' This has to come before __BuildControlTree, because every
        ' CreateResourceBasedLiteralControl call reads from the pointer set here.
        Me.SetStringResourcePointer(crystalviewer_aspx.__stringResource, 0)
        Me.__BuildControlTree(Me)
        Me.AddWrappedFileDependencies(crystalviewer_aspx.__fileDependencies)
        ' Switches on ASP.NET request validation, so form, query string and cookie values are
        ' checked when they are first read and raise an exception if they contain markup that
        ' looks dangerous.
        Me.Request.ValidateInput()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Overrides Function GetTypeHashCode() As Integer
        Return 494428069
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        MyBase.ProcessRequest(context)
    End Sub

End Class
End Namespace
