' Stand-in for the ComponentSpace SAML library, which no registry here serves: only the members
' the page calls. InitiateSSO builds a SAML 2.0 AuthnRequest from the configuration and sends it
' to the partner identity provider by the HTTP-Redirect binding (deflate, Base64, URL-encoded).
Namespace ComponentSpace.SAML2.Configuration
    Public Class SAMLConfiguration
        Public Property LocalServiceProviderConfiguration As LocalServiceProviderConfiguration
        Friend ReadOnly PartnerIdentityProviders As New List(Of PartnerIdentityProviderConfiguration)

        Public Sub AddPartnerIdentityProvider(partner As PartnerIdentityProviderConfiguration)
            PartnerIdentityProviders.Add(partner)
        End Sub
    End Class

    Public Class LocalServiceProviderConfiguration
        Public Property Name As String
    End Class

    Public Class PartnerIdentityProviderConfiguration
        Public Property Name As String
        Public Property ForceAuthn As Boolean
        Public Property SingleSignOnServiceUrl As String
        Public Property PartnerCertificateString As String
        Public Property OverridePendingAuthnRequest As Boolean
    End Class
End Namespace

Namespace ComponentSpace.SAML2
    Public Class SAMLController
        Public Shared Property Configuration As Configuration.SAMLConfiguration
    End Class

    Public Class SAMLServiceProvider
        ''' <summary>
        ''' Sends the AuthnRequest to the partner named, or to the first configured one when the name
        ''' is Nothing.
        ''' </summary>
        Public Shared Sub InitiateSSO(response As HttpResponse, partnerIdP As String, relayState As String)
            Dim config As Configuration.SAMLConfiguration = SAMLController.Configuration
            Dim partner As Configuration.PartnerIdentityProviderConfiguration =
                config.PartnerIdentityProviders.Find(Function(p) partnerIdP Is Nothing OrElse p.Name = partnerIdP)
            Dim request As XElement =
                <samlp:AuthnRequest xmlns:samlp="urn:oasis:names:tc:SAML:2.0:protocol" xmlns:saml="urn:oasis:names:tc:SAML:2.0:assertion"
                    ID=<%= "_" & Guid.NewGuid().ToString() %> Version="2.0" IssueInstant=<%= DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ") %>
                    Destination=<%= partner.SingleSignOnServiceUrl %> ForceAuthn=<%= partner.ForceAuthn %>>
                    <saml:Issuer><%= config.LocalServiceProviderConfiguration.Name %></saml:Issuer>
                </samlp:AuthnRequest>
            Dim xml As Byte() = Encoding.UTF8.GetBytes(request.ToString(SaveOptions.DisableFormatting))
            Dim output As New MemoryStream()
            Using deflate As New DeflateStream(output, CompressionMode.Compress)
                deflate.Write(xml, 0, xml.Length)
            End Using
            Dim url As String = partner.SingleSignOnServiceUrl
            response.Redirect(url & If(url.Contains("?"), "&", "?") & "SAMLRequest=" & HttpUtility.UrlEncode(Convert.ToBase64String(output.ToArray())))
        End Sub
    End Class
End Namespace
