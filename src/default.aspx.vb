Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Web.Security.AntiXss
Imports System.Web.SessionState
Imports System.Configuration
Imports System.Data.OleDb
Imports Passwordstate

Partial Class logins_saml_default
    Inherits System.Web.UI.Page
    Implements IRequiresSessionState

    Protected ReadOnly Property Profile As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected Shadows ReadOnly Property ApplicationInstance As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The Not Page.IsPostBack is needed because the Authentication Source will submit the Posts SAMLResponse field to this page during logins.
        ' So when clicking the submit button on this page - if we don't wrap Page_Load inside a Not Page.IsPostBack we will cause a loading loop

        ' The reason for the loading loop is because Page_Load will process the SAMLResponse in the Form.POST collection, but because the page is a PostBack we won't redirect to main index page,
        ' which would typically happen because Page_Load would be called a second time at the end of processing this regular Get Request page

        If Not Page.IsPostBack Then

            ' A missing session value also compares equal to "" here, so a session not set up by
            ' the main sign-in page is sent back. Passing True ends the response, so none of the
            ' SAML handling below runs.
            If Session("BuildNo") = "" Then
                HttpContext.Current.Response.Redirect("/default.aspx", True)
            End If

            SystemSetting.QuerySAMLSessionVariables()

            Dim AcctSettings As New Saml.AccountSettings
            Dim SamlResp As New Saml.Response(AcctSettings)
            SamlResp.LoadXmlFromBase64(Request.Form("SAMLResponse"))

            If SamlResp.IsValid(Session("SAMLCertType")) Then
                Session("SAMLEmailAddress") = SamlResp.GetNameID

                ' When ProposedBuildNo differs from BuildNo, only the basic lookup in this class
                ' runs. It fills just the ID, names and email address.
                If HttpContext.Current.Session("ProposedBuildNo") = Session("BuildNo") Then
                    Authenticate.QueryUserAfterSAMLAuthentication(Session("SAMLEmailAddress"))
                Else
                    QueryBasicUserInfoAfterSAMLAuthentication(Session("SAMLEmailAddress"))
                End If

                SystemSetting.QuerySystemSettings()
                ' Reached only after a valid response and a found user. An unknown email throws in
                ' the lookup, so the session is never marked authenticated.
                Session("Authenticated") = True
                Session("LoginFailureCount") = 0

                ' Now that we have successfully logged in - we need to handle the query strings and any post data that was passed to this page via the initial URL request (ie. partial cat 1 launcher in browser extension)
                If Request.QueryString.ToString = "" Then
                    Response.Redirect("/")
                Else
                    Response.Redirect("/default.aspx?" & Request.QueryString.ToString)
                End If
            Else
                HttpContext.Current.Response.Redirect("/error/samlerror.aspx", True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Loads the account whose EmailAddress matches into the session. If several rows match, the
    ''' last one read wins. If none match, it throws, which stops the caller before it sets any
    ''' sign-in flags.
    ''' </summary>
    Public Shared Sub QueryBasicUserInfoAfterSAMLAuthentication(ByVal EmailAddress As String)
        Dim SQL As String = ""
        Dim Cmd As OleDbCommand
        Dim Con As OleDbConnection
        Dim UserID As String = ""

        Con = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Using Con
            Con.Open()

            ' OLE DB binds "?" by position, so the parameter name given below is not used for
            ' matching.
            SQL = "SELECT * FROM [UserAccounts] WHERE EmailAddress = ?"
            Cmd = New OleDbCommand(SQL, Con)
            Using Cmd
                Cmd.Parameters.AddWithValue("@EmailAddress", EmailAddress)

                Dim ReadTheGrid As OleDbDataReader
                ReadTheGrid = Cmd.ExecuteReader

                Using ReadTheGrid
                    If ReadTheGrid.HasRows Then
                        Do While ReadTheGrid.Read()
                            UserID = ReadTheGrid("UserID").ToString
                            HttpContext.Current.Session("UserID") = UserID
                            HttpContext.Current.Session("FirstName") = ReadTheGrid("FirstName").ToString
                            HttpContext.Current.Session("Surname") = ReadTheGrid("Surname").ToString
                            HttpContext.Current.Session("EmailAddress") = ReadTheGrid("EmailAddress").ToString
                        Loop
                    Else
                        HttpContext.Current.Session("UnknownUserID") = UserID

                        ReadTheGrid.Dispose()
                        Cmd.Dispose()
                        Con.Dispose()
                        ' Propagates out of Page_Load, so neither the redirect nor the Authenticated flag is
                        ' reached.
                        Throw New ApplicationException("RedirectException")
                    End If
                    ReadTheGrid.Dispose()
                    Cmd.Dispose()
                    Con.Dispose()
                End Using
            End Using
        End Using


    End Sub

End Class
