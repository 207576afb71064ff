Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Acts as the identity provider towards the site served on http://127.0.0.1:8080 (./test starts it).
''' Each test starts with ada@example.com as the only account and the identity provider's
''' certificate set up with SHA256.
''' </summary>
Public Class SignInTests
    ''' <summary>
    ''' Its public certificate is stored in SystemSettings by SetUp, and its private key signs every
    ''' response Sign builds by default.
    ''' </summary>
    Private Shared ReadOnly IdP As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "idp.pfx"), "", X509KeyStorageFlags.Exportable)
    ''' <summary>
    ''' Redirects are not followed, so Post can report the 302 and its Location; the cookie
    ''' container keeps the session cookie, which is why tests call MainPage before posting.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri("http://127.0.0.1:8080")}

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts from this reset.
    ''' </summary>
    Public Sub New()
        SetUp(BuildNo:="1")
    End Sub

    Private Shared Sub SetUp(BuildNo As String)
        Using Con As New SqliteConnection("Data Source=" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../site/App_Data/security.db"))
            Con.Open()
            ' Rows are cleared and reinserted by column position; the certificate goes in as
            ' base64, matching how the site's AccountSettings decodes it.
            Using Cmd As New SqliteCommand("DELETE FROM SystemSettings; DELETE FROM UserAccounts;" &
                                           "INSERT INTO SystemSettings VALUES (@BuildNo, @Certificate, 'SHA256');" &
                                           "INSERT INTO UserAccounts VALUES (1, 'ada', 'Ada', 'Lovelace', 'ada@example.com')", Con)
                Cmd.Parameters.AddWithValue("@BuildNo", BuildNo)
                Cmd.Parameters.AddWithValue("@Certificate", Convert.ToBase64String(IdP.RawData))
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds a minimal SAML response for the address and adds an enveloped signature over the
    ''' root, found through its ID "r1"; Key and Method let tests sign with another key or
    ''' algorithm.
    ''' </summary>
    Private Shared Function Sign(EmailAddress As String, Optional Key As AsymmetricAlgorithm = Nothing, Optional Method As String = SignedXml.XmlDsigRSASHA256Url) As String
        Dim Xml As New XmlDocument With {.PreserveWhitespace = True}
        ' The address is pasted in unescaped, so a test can change it in the signed text
        ' afterwards.
        Xml.LoadXml("<samlp:Response xmlns:samlp=""urn:oasis:names:tc:SAML:2.0:protocol"" ID=""r1""><saml:Assertion xmlns:saml=""urn:oasis:names:tc:SAML:2.0:assertion""><saml:Subject><saml:NameID>" &
                    EmailAddress & "</saml:NameID></saml:Subject></saml:Assertion></samlp:Response>")
        Dim Signed As New SignedXml(Xml) With {.SigningKey = If(Key, IdP.PrivateKey)}
        Signed.SignedInfo.SignatureMethod = Method
        Signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl
        Dim Reference As New Reference("#r1") With {.DigestMethod = SignedXml.XmlDsigSHA256Url}
        Reference.AddTransform(New XmlDsigEnvelopedSignatureTransform)
        Reference.AddTransform(New XmlDsigExcC14NTransform)
        Signed.AddReference(Reference)
        Signed.ComputeSignature()
        ' The signature goes inside the signed root; the enveloped transform leaves it out of the
        ' digest.
        Xml.DocumentElement.AppendChild(Signed.GetXml)
        Return Xml.OuterXml
    End Function

    ''' <summary>Posts the response as the identity provider does; returns the status and where it sends the browser.</summary>
    Private Function Post(ResponseXml As String, Optional Query As String = "") As String
        Dim Form As New FormUrlEncodedContent({New KeyValuePair(Of String, String)("SAMLResponse", Convert.ToBase64String(Encoding.UTF8.GetBytes(ResponseXml)))})
        Dim Answer As HttpResponseMessage = Client.PostAsync("/logins/saml/default.aspx" & Query, Form).Result
        ' Gives, for example, "302 /default.aspx"; with no Location header the status is followed
        ' by a trailing space.
        Return CInt(Answer.StatusCode) & " " & Answer.Headers.Location?.OriginalString
    End Function

    Private Function MainPage() As String
        Return Client.GetStringAsync("/").Result
    End Function

    <Fact>
    Public Sub SignInLoadsTheUserAndKeepsTheQuery()
        ' Loading the main page first puts the system settings, including the certificate, into
        ' the session the SAML page uses.
        MainPage()
        Assert.Equal("302 /", Post(Sign("ada@example.com")))
        Assert.Contains("Signed in as Ada Lovelace (ada)", MainPage())
        ' A query string on the post is expected to carry through to the redirect target.
        Assert.Equal("302 /default.aspx?launch=1", Post(Sign("ada@example.com"), "?launch=1"))
    End Sub

    <Fact>
    Public Sub SignInWhileAnUpgradeIsPendingUsesTheBasicLookup()
        ' With BuildNo "0" in SystemSettings, the expected text shows an empty user name in the
        ' parentheses.
        SetUp(BuildNo:="0")
        MainPage()
        Assert.Equal("302 /", Post(Sign("ada@example.com")))
        Assert.Contains("Signed in as Ada Lovelace ()", MainPage())
    End Sub

    <Fact>
    Public Sub PostWithoutSessionGoesToTheMainPage()
        ' No session was set up, so the response is expected to send the browser to the main page.
        Assert.Equal("302 /default.aspx", Post(Sign("ada@example.com")))
    End Sub

    <Fact>
    Public Sub InvalidResponsesGoToTheErrorPage()
        MainPage()
        ' A fresh key does not verify against the stored certificate.
        Assert.Equal("302 /error/samlerror.aspx", Post(Sign("ada@example.com", New RSACryptoServiceProvider(1024))))
        ' The digest was computed over eve's address, so changing it after signing breaks
        ' verification.
        Assert.Equal("302 /error/samlerror.aspx", Post(Sign("eve@example.com").Replace("eve@", "ada@")))
        ' IsValid requires the algorithm named in SystemSettings, here SHA256.
        Assert.Equal("302 /error/samlerror.aspx", Post(Sign("ada@example.com", Method:=SignedXml.XmlDsigRSASHA1Url)))
        ' An empty field loads no document, so no Signature element is found.
        Assert.Equal("302 /error/samlerror.aspx", Post(""))
        Assert.Contains("Not signed in", MainPage())
    End Sub

    <Fact>
    Public Sub UnknownAddressIsNotSignedIn()
        MainPage()
        ' Authenticate throws when no account matches, and the test expects that to surface as a
        ' server error rather than a redirect.
        Assert.StartsWith("500", Post(Sign("nobody@example.com")))
        Assert.Contains("Not signed in", MainPage())
    End Sub
End Class
