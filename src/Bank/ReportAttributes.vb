Namespace Pelravia.Bank

    ''' <summary>
    ''' The report that the report selector hands to the report viewer: either a report file with
    ''' a DataSet and parameter values (ReportPath), or, with no ReportPath, a ReportSource with its
    ''' sub-reports.
    ''' </summary>
    Public Class ReportAttributes
        Public Property ShowBackButton As Boolean
        Public Property ReportPath As String
        Public Property DataSet As DataSet
        Public Property ReportParameter As New Dictionary(Of String, Object)
        Public Property ReportBranchName As String
        Public Property ReportTitle As String
        Public Property DraftMode As Boolean
        Public Property ReportSource As ReportSource
    End Class

    ''' <summary>
    ''' A report file with its data; a sub-report is one with no FilePath.
    ''' </summary>
    Public Class ReportSource
        Public Property FilePath As String
        Public Property DataSource As DataTable
        Public Property SubReports As New SubReportList
        Public Property ReportParameterList As New List(Of ReportParameter)
    End Class

    Public Class SubReportList
        ''' <summary>
        ''' The sub-reports by name.
        ''' </summary>
        Public Property ReportDocumentList As New Dictionary(Of String, ReportSource)
    End Class

    ''' <summary>
    ''' A parameter value of the report, or of the sub-report that SubReport names.
    ''' </summary>
    Public Class ReportParameter
        Public Property Name As String
        Public Property Value As Object
        Public Property SubReport As String
    End Class

End Namespace
