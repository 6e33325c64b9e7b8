''' <summary>
''' Each job's test: ASP.NET on Mono hosts a copy of the site, with src/web.config's settings
''' changed as the test asks, and the page answers a request.
''' </summary>
Module Tests
    Private Const Target As String = "http://localhost:8081/sso"

    ''' <summary>
    ''' Runs each test in turn and counts any exception as a failure; the return value is the
    ''' failure count, so zero means every test passed.
    ''' </summary>
    Function Main() As Integer
        Dim tests As Action() = {AddressOf LegacyRedirect, AddressOf LegacyTargetWithQuery, AddressOf LibraryRedirect, AddressOf PostbackRendersPage}
        Dim failed As Integer = 0
        For Each test As Action In tests
            Try
                test()
            Catch ex As Exception
                failed += 1
                Console.WriteLine("FAIL " & test.Method.Name & ": " & ex.Message)
            End Try
        Next
        Console.WriteLine((tests.Length - failed) & " passed, " & failed & " failed")
        Return failed
    End Function

    Sub LegacyRedirect()
        Dim request As XElement = Redirect(Site(), Target & "?SAMLRequest=")
        ' With src/web.config unchanged, the page must redirect to Target with the legacy
        ' builder's request, which includes ProtocolBinding, unlike the library's.
        Check(request.Name = XName.Get("AuthnRequest", "urn:oasis:names:tc:SAML:2.0:protocol") AndAlso request.@Version = "2.0" AndAlso request.@ID <> "" AndAlso request.@ProtocolBinding <> "" AndAlso IsDate(request.@IssueInstant), request)
        Check(request.@AssertionConsumerServiceURL = "http://localhost:8080/Account/SAMLConsume" AndAlso request.Value = "http://localhost:8081/idp", request)
    End Sub

    ' Any value but the exact string False, "false" among them, takes the legacy path.
    Sub LegacyTargetWithQuery()
        ' The target already has a query, so the request must follow as
        ' Target?tenant=1&SAMLRequest=...; a non-empty AssertionConsumerServiceURL shows the
        ' legacy builder made it.
        Dim request As XElement = Redirect(Site("SAMLLegacyCode", "false", "SAMLIDPTargetURL", Target & "?tenant=1"), Target & "?tenant=1&SAMLRequest=")
        Check(request.@AssertionConsumerServiceURL <> "", request)
    End Sub

    Sub LibraryRedirect()
        ' Only the exact string False selects the library path; the PEM has a hyphen inside its
        ' body.
        Dim library As Host = Site("SAMLLegacyCode", "False", "SAMLCertificate", "-----BEGIN CERTIFICATE-----" & vbLf & "MIIB-x" & vbLf & "-----END CERTIFICATE-----")
        Dim request As XElement = Redirect(library, Target & "?SAMLRequest=")
        ' ForceAuthn reads false because an embedded Boolean attribute is written in XML's
        ' lowercase form.
        Check(request.@Destination = Target AndAlso request.@ForceAuthn = "false" AndAlso request.Value = "http://localhost:8080", request)
        ' This is read through the Host because the setting lives in the site's domain; the page
        ' must strip the armor lines and the hyphen, so the PEM above becomes a line feed, MIIBx
        ' and a line feed.
        Check(library.Certificate() = vbLf & "MIIBx" & vbLf, library.Certificate())
    End Sub

    Sub PostbackRendersPage()
        ' A form holding __EVENTTARGET, even an empty one, makes the page a postback, which must
        ' render with status 200 and no Location rather than redirect.
        Dim response As Tuple(Of Integer, String, String) = Site().Send("POST", "__EVENTTARGET=&__EVENTARGUMENT=")
        Check(response.Item1 = 200 AndAlso response.Item2 Is Nothing, response)
        For Each markup As String In {"<!DOCTYPE html>", "<title>", "id=""form1""", "<div>"}
            Check(response.Item3.Contains(markup), response)
        Next
    End Sub

    Private Sub Check(condition As Boolean, detail As Object)
        ' The text of detail, such as a response tuple, becomes the failure message that Main
        ' prints.
        If Not condition Then Throw New Exception(detail.ToString())
    End Sub

    ''' <summary>
    ''' The AuthnRequest of a GET that must redirect to a URL starting with prefix.
    ''' </summary>
    Private Function Redirect(site As Host, prefix As String) As XElement
        Dim response As Tuple(Of Integer, String, String) = site.Send("GET", "")
        Check(response.Item1 = 302 AndAlso response.Item2.StartsWith(prefix), response)
        ' ParseQueryString URL-decodes the value, and New Uri needs the Location to be absolute.
        Dim request As String = HttpUtility.ParseQueryString(New Uri(response.Item2).Query)("SAMLRequest")
        ' The request is raw deflate, so DeflateStream reads it without any zlib header.
        Using inflate As New DeflateStream(New MemoryStream(Convert.FromBase64String(request)), CompressionMode.Decompress)
            Return XElement.Load(inflate)
        End Using
    End Function

    ''' <summary>
    ''' A new site folder: this program's bin and src/web.config with the given key, value pairs.
    ''' </summary>
    Private Function Site(ParamArray settings As String()) As Host
        ' Each call uses a fresh folder, and CreateApplicationHost starts a new domain, so values
        ' read once into SystemSettings' shared properties never carry over between tests.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(folder, "bin"))
        ' The site's bin gets all of this program's files, so the Host type can load in the site's
        ' domain.
        For Each file As String In Directory.GetFiles(bin)
            IO.File.Copy(file, Path.Combine(folder, "bin", Path.GetFileName(file)))
        Next
        Dim config As XDocument = XDocument.Load(Path.Combine(bin, "..", "..", "..", "..", "src", "web.config"))
        For i As Integer = 0 To settings.Length - 1 Step 2
            ' Keys sit at even indexes with their values after them; Single throws unless exactly
            ' one add element has the key, so a test can only change settings the file already
            ' has.
            config...<add>.Single(Function(add) add.@key = settings(i)).@value = settings(i + 1)
        Next
        config.Save(Path.Combine(folder, "web.config"))
        Return CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", folder), Host)
    End Function
End Module

''' <summary>
''' Lives in the hosted site's domain and sends it requests for /logins/saml.aspx.
''' </summary>
Public Class Host
    Inherits MarshalByRefObject

    Public Function Certificate() As String
        Return PasswordstateMobile.SystemSettings.SAMLCertificate
    End Function

    ''' <summary>
    ''' The status, Location and body of the answer.
    ''' </summary>
    Public Function Send(verb As String, form As String) As Tuple(Of Integer, String, String)
        Dim body As New StringWriter()
        Dim worker As New Worker(verb, form, body)
        HttpRuntime.ProcessRequest(worker)
        ' EndOfRequest releases the wait; after ten seconds without it, the captured values are
        ' returned as they stand, with a status of 0 if none was sent.
        worker.Done.WaitOne(10000)
        Return Tuple.Create(worker.Status, worker.Location, body.ToString())
    End Function

    Private Class Worker
        Inherits SimpleWorkerRequest

        Public Status As Integer
        Public Location As String
        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        Private ReadOnly verb As String
        Private ReadOnly form As Byte()

        Public Sub New(verb As String, form As String, body As TextWriter)
            MyBase.New("logins/saml.aspx", "", body)
            Me.verb = verb
            Me.form = Text.Encoding.ASCII.GetBytes(form)
        End Sub

        ' Mono would take "/saml.aspx" for path info.
        Public Overrides Function GetFilePath() As String
            Return GetUriPath()
        End Function

        ''' <summary>
        ''' An empty path info keeps the whole path as the file path.
        ''' </summary>
        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function

        Public Overrides Function GetHttpVerbName() As String
            Return verb
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            ' Declaring a form content type makes ASP.NET parse the entity body into Request.Form,
            ' where the postback fields are read.
            Return If(index = HeaderContentType, "application/x-www-form-urlencoded", MyBase.GetKnownRequestHeader(index))
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return form
        End Function

        Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
            Status = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
            If index = HeaderLocation Then Location = value
        End Sub

        Public Overrides Sub EndOfRequest()
            Done.Set()
        End Sub
    End Class
End Class
