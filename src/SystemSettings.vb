Namespace PasswordstateMobile
    ''' <summary>
    ''' The site's settings, read once from web.config appSettings. SAMLCertificate may be written
    ''' back; the written value holds for the life of the application.
    ''' </summary>
    Public Class SystemSettings
        Public Shared ReadOnly Property SAMLLegacyCode As String = ConfigurationManager.AppSettings("SAMLLegacyCode")
        Public Shared Property SAMLCertificate As String = ConfigurationManager.AppSettings("SAMLCertificate")
        Public Shared ReadOnly Property SAMLIDPTargetURL As String = ConfigurationManager.AppSettings("SAMLIDPTargetURL")
        Public Shared ReadOnly Property SAMLIDPIssuerURL As String = ConfigurationManager.AppSettings("SAMLIDPIssuerURL")
        Public Shared ReadOnly Property SAMLAudienceRestriction As String = ConfigurationManager.AppSettings("SAMLAudienceRestriction")
        Public Shared ReadOnly Property SiteURL As String = ConfigurationManager.AppSettings("SiteURL")
    End Class
End Namespace
