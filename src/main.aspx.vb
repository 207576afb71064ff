Imports System.Web
Imports System.Configuration
Imports Passwordstate

''' <summary>
''' The main sign-in page, ~/default.aspx. It sets up the session that the SAML page needs and
''' shows who is signed in.
''' </summary>
Partial Public Class _Default
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("BuildNo") = "" Then
            SystemSetting.QuerySystemSettings()
            Session("ProposedBuildNo") = ConfigurationManager.AppSettings("BuildNo")
        End If

        If Session("Authenticated") = True Then
            Response.Write(HttpUtility.HtmlEncode("Signed in as " & Session("FirstName") & " " & Session("Surname") & " (" & Session("UserName") & ")"))
        Else
            Response.Write("Not signed in")
        End If
    End Sub

End Class
