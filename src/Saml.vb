Imports System.Web
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml

Namespace Passwordstate.Saml

    Public Class AccountSettings
        Public ReadOnly Certificate As X509Certificate2

        Public Sub New()
            Certificate = New X509Certificate2(Convert.FromBase64String(HttpContext.Current.Session("SAMLCertificate")))
        End Sub
    End Class

    Public Class Response
        Private ReadOnly Settings As AccountSettings
        Private ReadOnly Xml As New XmlDocument With {.PreserveWhitespace = True}

        Public Sub New(ByVal Settings As AccountSettings)
            Me.Settings = Settings
        End Sub

        ''' <summary>
        ''' A value that is missing, not base64 or not XML leaves the document empty, which is not valid.
        ''' </summary>
        Public Sub LoadXmlFromBase64(ByVal Base64 As String)
            Try
                Xml.LoadXml(Encoding.UTF8.GetString(Convert.FromBase64String(If(Base64, ""))))
            Catch ex As FormatException
            Catch ex As XmlException
            End Try
        End Sub

        ''' <summary>
        ''' True when the response's first XML signature is made with the algorithm CertType names
        ''' ("SHA1" or "SHA256") and verifies with the account's certificate.
        ''' </summary>
        Public Function IsValid(ByVal CertType As String) As Boolean
            Dim Method As String = Nothing
            Select Case CertType
                Case "SHA1" : Method = SignedXml.XmlDsigRSASHA1Url
                Case "SHA256" : Method = SignedXml.XmlDsigRSASHA256Url
            End Select

            Dim Signatures As XmlNodeList = Xml.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
            If Signatures.Count = 0 Then Return False
            Dim Signed As New SignedXml(Xml)
            Signed.LoadXml(CType(Signatures(0), XmlElement))
            Return Signed.SignatureMethod = Method AndAlso Signed.CheckSignature(Settings.Certificate, True)
        End Function

        Public Function GetNameID() As String
            Return Xml.GetElementsByTagName("NameID", "urn:oasis:names:tc:SAML:2.0:assertion")(0).InnerText
        End Function
    End Class
End Namespace
