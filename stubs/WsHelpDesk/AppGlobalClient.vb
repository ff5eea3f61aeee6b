' Stand-in for the client of the help desk's AppGlobal web service, which can't be had here: it
' reads the bank's variables and details from the XML data file that the appSettings key
' "bankServiceDataFile" names, relative to the site's root.
Namespace MelleLio.WsHelpDesk.Proxy

    Public Class AppGlobalClient

        Private ReadOnly _bankData As New DataSet()

        Public Sub New()
            _bankData.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("bankServiceDataFile")))
        End Sub

        Public Function GetBankVariableValue(ByVal name As String) As String
            For Each variable As DataRow In _bankData.Tables("BankVariable").Rows
                If variable("Name") = name Then
                    Return variable("Value")
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The first table holds the bank's Address and Contact columns.
        ''' </summary>
        Public Function GetBankDetails() As DataSet
            Dim details As New DataSet()
            details.Tables.Add(_bankData.Tables("BankDetails").Copy())
            Return details
        End Function

        Public Sub Close()
        End Sub

    End Class

End Namespace
