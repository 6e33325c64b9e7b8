' Builds a SAML 2.0 AuthnRequest from the service provider's issuer and assertion consumer URL,
' then encodes it for a redirect query string. AccountSettings and AppSettings only hold values.
' AuthRequest fixes its ID and IssueInstant when it is constructed, so every GetRequest call on
' one instance reuses them.
Namespace PasswordstateMobile.Passwordstate.Saml
    Public Class AccountSettings
        Public certificate As String
        Public idp_sso_target_url As String
    End Class

    Public Class AppSettings
        Public issuer As String
        Public assertionConsumerServiceUrl As String
    End Class

    ''' <summary>
    ''' A SAML 2.0 AuthnRequest for the HTTP-Redirect binding: a new ID and IssueInstant per request.
    ''' </summary>
    Public Class AuthRequest
        Public Enum AuthRequestFormat
            Base64 = 1
        End Enum

        Private ReadOnly appSettings As AppSettings
        ''' <summary>
        ''' The leading underscore keeps the ID a valid xs:ID, which cannot begin with a digit as a
        ''' GUID may.
        ''' </summary>
        Private ReadOnly id As String = "_" & Guid.NewGuid().ToString()
        Private ReadOnly issueInstant As String = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")

        Public Sub New(app As AppSettings, account As AccountSettings)
            appSettings = app
        End Sub

        ''' <summary>
        ''' The request's XML, raw-deflated, then Base64-encoded.
        ''' </summary>
        Public Function GetRequest(format As AuthRequestFormat) As String
            Dim request As XElement =
                <samlp:AuthnRequest xmlns:samlp="urn:oasis:names:tc:SAML:2.0:protocol" xmlns:saml="urn:oasis:names:tc:SAML:2.0:assertion"
                    ID=<%= id %> Version="2.0" IssueInstant=<%= issueInstant %>
                    ProtocolBinding="urn:oasis:names:tc:SAML:2.0:bindings:HTTP-POST"
                    AssertionConsumerServiceURL=<%= appSettings.assertionConsumerServiceUrl %>>
                    <saml:Issuer><%= appSettings.issuer %></saml:Issuer>
                </samlp:AuthnRequest>
            Dim xml As Byte() = Encoding.UTF8.GetBytes(request.ToString(SaveOptions.DisableFormatting))
            Dim output As New MemoryStream()
            ' The Using block must end before ToArray: disposing the DeflateStream flushes its
            ' final compressed block, and ToArray still works on the MemoryStream it closes.
            Using deflate As New DeflateStream(output, CompressionMode.Compress)
                deflate.Write(xml, 0, xml.Length)
            End Using
            Return Convert.ToBase64String(output.ToArray())
        End Function
    End Class
End Namespace
