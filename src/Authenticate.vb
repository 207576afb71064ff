Imports System.Web

Namespace Passwordstate

    Public Class Authenticate

        ''' <summary>
        ''' Loads every column of the account whose EmailAddress matches into the session. If none
        ''' match, it throws, as the basic lookup on the SAML page does.
        ''' </summary>
        Public Shared Sub QueryUserAfterSAMLAuthentication(ByVal EmailAddress As String)
            If Not SystemSetting.QueryIntoSession("SELECT * FROM [UserAccounts] WHERE EmailAddress = ?", EmailAddress) Then
                HttpContext.Current.Session("UnknownUserID") = ""
                Throw New ApplicationException("RedirectException")
            End If
        End Sub

    End Class
End Namespace
