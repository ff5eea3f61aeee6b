' Stand-in for the report engine's web viewer (CrystalDecisions.Web), a renderer that is not
' rebuilt here: it shows the bound report as HTML in the same plain way as the engine renders it,
' with its paper size, orientation and print mode.
Imports CrystalDecisions.CrystalReports.Engine

Namespace CrystalDecisions.Web

    Public Enum PrintMode
        Pdf
        ActiveX
    End Enum

    Public Class CrystalReportViewer
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public Property AutoDataBind As Boolean
        Public Property HasCrystalLogo As Boolean
        Public Property HasDrillUpButton As Boolean
        Public Property HasExportButton As Boolean
        Public Property HasToggleGroupTreeButton As Boolean
        Public Property DisplayGroupTree As Boolean
        Public Property EnableDrillDown As Boolean
        Public Property PrintMode As PrintMode
        Public Property ReportSource As Object

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.Write("<p>Print mode: " & PrintMode.ToString() & "</p>")
            Dim report As ReportDocument = TryCast(ReportSource, ReportDocument)
            If report IsNot Nothing Then
                writer.Write(String.Format("<p>Paper size: {0}, orientation: {1}</p><pre>{2}</pre>", report.PrintOptions.PaperSize, report.PrintOptions.PaperOrientation, HttpUtility.HtmlEncode(report.Render(Nothing))))
            End If
        End Sub

    End Class

End Namespace
