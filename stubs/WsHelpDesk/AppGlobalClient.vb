' Stand-in for the client of the help desk's AppGlobal web service, which can't be had here: it
' reads the bank's variables and details from the XML data file that the appSettings key
' "bankServiceDataFile" names, relative to the site's root.
Namespace MelleLio.WsHelpDesk.Proxy

    Public Class AppGlobalClient

        Private Function ReadBankData() As DataSet
            Dim bankData As New DataSet()
            bankData.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("bankServiceDataFile")))
            Return bankData
        End Function

        Public Function GetBankVariableValue(ByVal name As String) As String
            For Each variable As DataRow In ReadBankData().Tables("BankVariable").Rows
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
            Dim bankData As DataSet = ReadBankData()
            bankData.Tables.Remove("BankVariable")
            Return bankData
        End Function

        Public Sub Close()
        End Sub

    End Class

End Namespace
