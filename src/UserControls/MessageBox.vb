Namespace Pelravia.UserControls

    Public Class MessageBox

        Public Enum eMessageType
            Information
        End Enum

        ''' <summary>
        ''' Shows the message to the user of the current page as a client-side alert.
        ''' </summary>
        Public Shared Sub Show(ByVal message As String, ByVal messageType As eMessageType)
            Dim page As Page = CType(HttpContext.Current.Handler, Page)
            page.ClientScript.RegisterStartupScript(GetType(MessageBox), "MessageBox", "alert('" & HttpUtility.JavaScriptStringEncode(message) & "');", True)
        End Sub

    End Class

End Namespace
