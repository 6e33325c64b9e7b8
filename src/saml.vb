Namespace PasswordstateMobile
    ''' <summary>
    ''' Code-behind base of ~/logins/saml.aspx; the precompiled page builds form1 and handles Load.
    ''' </summary>
    Public Class saml
        Inherits System.Web.UI.Page

        Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    End Class
End Namespace

Namespace ASP
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace
