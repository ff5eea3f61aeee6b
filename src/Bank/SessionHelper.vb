Namespace Pelravia.Bank

    ''' <summary>
    ''' The help desk's values for the signed-in user, kept in the ASP.NET session of the current
    ''' request.
    ''' </summary>
    Public Class SessionHelper

        Private Shared ReadOnly Property Session As HttpSessionState
            Get
                Return HttpContext.Current.Session
            End Get
        End Property

        ''' <summary>
        ''' Set by the report selector for the report viewer to open.
        ''' </summary>
        Public Shared Property ReportAttributes As ReportAttributes
            Get
                Return CType(Session("ReportAttributes"), ReportAttributes)
            End Get
            Set(ByVal value As ReportAttributes)
                Session("ReportAttributes") = value
            End Set
        End Property

        Public Shared Property LoggedInModuleId As Integer
            Get
                Return CInt(Session("LoggedInModuleId"))
            End Get
            Set(ByVal value As Integer)
                Session("LoggedInModuleId") = value
            End Set
        End Property

        Public Shared Property User As User
            Get
                Return CType(Session("User"), User)
            End Get
            Set(ByVal value As User)
                Session("User") = value
            End Set
        End Property

    End Class

    Public Class User
        Public Property LoginName As String
        Public Property OrgElementId As Integer
    End Class

End Namespace
