' Starts single sign-on on the page's first request. Page_Load reads SystemSettings.SAMLLegacyCode
' and chooses a path: either it builds a ComponentSpace SAML configuration in memory and has the
' library send the user to the identity provider, or it builds an AuthRequest and redirects with
' it Base64-encoded in a SAMLRequest query parameter. Both paths read the same SystemSettings
' values for issuer, target URL and certificate. The library path also writes a stripped
' certificate back to the settings. The rest of the class builds the page's nearly empty markup
' and registers the .aspx file as a dependency the first time the type is constructed.
Imports PasswordstateMobile
Imports PasswordstateMobile.Passwordstate.Saml
Imports ComponentSpace
Imports ComponentSpace.SAML2
Imports ComponentSpace.SAML2.Configuration

Namespace ASP
Public Class logins_saml_aspx
    Inherits PasswordstateMobile.saml
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Shared by all instances, so only the first constructor call builds the dependency list.
    ''' </summary>
    Private Shared __initialized As Boolean
    Private Shared __fileDependencies As Object

    ''' <summary>
    ''' Runs only on the initial request; a postback does nothing here. Any value other than the
    ''' exact string False, including false in other casing, takes the legacy path.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            If SystemSettings.SAMLLegacyCode = "False" Then
                InitiateSAMLAuthentication()
            Else
                InitiateLegacySAMLAuthentication()
            End If
        End If
    End Sub

    Public Sub InitiateSAMLAuthentication()

        SystemSettings.SAMLCertificate = SystemSettings.SAMLCertificate.Replace("-", "").Replace("BEGIN CERTIFICATE", "").Replace("END CERTIFICATE", "")

        ' A new configuration is built on every request and replaces whatever
        ' SAMLController.Configuration held before.
        Dim samlConfiguration As SAMLConfiguration = New SAMLConfiguration()

        Dim localServiceProviderConfiguration As LocalServiceProviderConfiguration = New LocalServiceProviderConfiguration()
        localServiceProviderConfiguration.Name = SystemSettings.SAMLAudienceRestriction

        samlConfiguration.LocalServiceProviderConfiguration = localServiceProviderConfiguration

        Dim partnerIdentityProviderConfiguration As PartnerIdentityProviderConfiguration = New PartnerIdentityProviderConfiguration()
        partnerIdentityProviderConfiguration.Name = SystemSettings.SAMLIDPIssuerURL
        ' ForceAuthn False lets the identity provider reuse an existing session.
        ' OverridePendingAuthnRequest True lets this request replace one still pending, for
        ' example when the user reloads the page.
        partnerIdentityProviderConfiguration.ForceAuthn = False
        partnerIdentityProviderConfiguration.SingleSignOnServiceUrl = SystemSettings.SAMLIDPTargetURL
        partnerIdentityProviderConfiguration.PartnerCertificateString = SystemSettings.SAMLCertificate
        partnerIdentityProviderConfiguration.OverridePendingAuthnRequest = True

        samlConfiguration.AddPartnerIdentityProvider(partnerIdentityProviderConfiguration)

        SAMLController.Configuration = samlConfiguration

        ' Both optional arguments are Nothing, so the authentication request is sent to the
        ' SingleSignOnServiceUrl set above.
        SAMLServiceProvider.InitiateSSO(Response, Nothing, Nothing)
    End Sub

    Public Sub InitiateLegacySAMLAuthentication()
        Dim account As New AccountSettings()
        account.certificate = SystemSettings.SAMLCertificate
        account.idp_sso_target_url = SystemSettings.SAMLIDPTargetURL

        Dim app As New AppSettings()
        app.issuer = SystemSettings.SAMLIDPIssuerURL
        ' SiteURL is joined without a check, so a SiteURL ending in a slash yields a path
        ' containing //Account/SAMLConsume.
        app.assertionConsumerServiceUrl = SystemSettings.SiteURL & "/Account/SAMLConsume"

        Dim request As AuthRequest = New AuthRequest(app, account)

        ' Chooses the separator so that existing query parameters are kept. For example, a target
        ' of sso?tenant=1 gets &SAMLRequest=, while a plain sso gets ?SAMLRequest=. The encoded
        ' request is URL-encoded because Base64 may contain + and /.
        If account.idp_sso_target_url.Contains("?") Then
            Response.Redirect(account.idp_sso_target_url & "&SAMLRequest=" & Server.UrlEncode(request.GetRequest(AuthRequest.AuthRequestFormat.Base64)))
        Else
            Response.Redirect(account.idp_sso_target_url & "?SAMLRequest=" & Server.UrlEncode(request.GetRequest(AuthRequest.AuthRequestFormat.Base64)))
        End If
    End Sub

    ''' <summary>
    ''' Sets the page's virtual path, then computes the file dependencies once per type for
    ''' FrameworkInitialize to attach.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        Me.AppRelativeVirtualPath = "~/logins/saml.aspx"
        If Not __initialized Then
            Dim dependencies As String() = New String(0) {}
            dependencies(0) = "~/logins/saml.aspx"
            __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
            __initialized = True
        End If
    End Sub

    Protected ReadOnly Property Profile As System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' False turns off name-based event wiring; Page_Load still runs through its Handles clause.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
        Get
            Return False
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance As global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, global_asax)
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlTitle() As System.Web.UI.HtmlControls.HtmlTitle
        Return New System.Web.UI.HtmlControls.HtmlTitle()
    End Function

    ''' <summary>
    ''' Builds the head element with an empty title as its only child.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlHead() As System.Web.UI.HtmlControls.HtmlHead
        Dim head As System.Web.UI.HtmlControls.HtmlHead = New System.Web.UI.HtmlControls.HtmlHead("head")
        Dim parser As System.Web.UI.IParserAccessor = CType(head, System.Web.UI.IParserAccessor)
        parser.AddParsedSubObject(__BuildControlTitle())
        Return head
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlform1() As System.Web.UI.HtmlControls.HtmlForm
        Dim form As System.Web.UI.HtmlControls.HtmlForm = New System.Web.UI.HtmlControls.HtmlForm()
        form1 = form
        form.ID = "form1"
        Dim parser As System.Web.UI.IParserAccessor = CType(form, System.Web.UI.IParserAccessor)
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "        <div>" & vbCrLf & "        </div>" & vbCrLf & "    "))
        Return form
    End Function

    ''' <summary>
    ''' Adds the page's children in render order: the doctype and html opening, head, body opening,
    ''' form, then the closing tags. Changing the order of these calls changes the emitted HTML.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub __BuildControlTree(ByVal ctrl As logins_saml_aspx)
        Me.InitializeCulture()
        Dim parser As System.Web.UI.IParserAccessor = CType(ctrl, System.Web.UI.IParserAccessor)
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
        parser.AddParsedSubObject(__BuildControlHead())
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
        parser.AddParsedSubObject(__BuildControlform1())
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "</body>" & vbCrLf))
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "</html>" & vbCrLf))
    End Sub

    ''' <summary>
    ''' Builds the control tree before the dependencies from the constructor are attached.
    ''' ValidateInput turns on request validation, so form, query string and cookie values are
    ''' checked when they are read.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        __BuildControlTree(Me)
        Me.AddWrappedFileDependencies(__fileDependencies)
        Me.Request.ValidateInput()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Overrides Function GetTypeHashCode() As Integer
        Return -845613215
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        MyBase.ProcessRequest(context)
    End Sub

End Class
End Namespace
