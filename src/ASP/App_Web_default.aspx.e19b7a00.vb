' Builds the fixed control tree for the SAML login page at ~/logins/saml/default.aspx, on top of
' its code-behind page class. The constructor computes the page's file dependencies once per
' process and keeps them in shared fields. FrameworkInitialize later builds the tree, attaches
' those dependencies and turns on request input validation. The tree is, in order, literal doctype
' and html markup, a head holding an empty title, a body literal, the form1 server form, and
' closing literals.
Option Strict On
Option Explicit On

Namespace ASP

    Public Class logins_saml_default_aspx
        Inherits Global.logins_saml_default

        ''' <summary>
        ''' Shared by every instance and set after the first construction, so the dependency list is
        ''' built only once.
        ''' </summary>
        Private Shared __initialized As Boolean
        Private Shared __fileDependencies As Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New()
            MyBase.New
            Me.AppRelativeVirtualPath = "~/logins/saml/default.aspx"
            ' Later instances return here and reuse the shared dependency list from the first
            ' construction.
            If Global.ASP.logins_saml_default_aspx.__initialized Then Return
            Global.ASP.logins_saml_default_aspx.__fileDependencies = Me.GetWrappedFileDependencies(New String() {"~/logins/saml/default.aspx", "~/logins/saml/default.aspx.vb"})
            Global.ASP.logins_saml_default_aspx.__initialized = True
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                ' False stops Page_Load from being wired up by name, so the Handles Me.Load clause
                ' in the code-behind is what runs it.
                Return False
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Private Function __BuildControlTitle() As Global.System.Web.UI.HtmlControls.HtmlTitle
            Return New Global.System.Web.UI.HtmlControls.HtmlTitle()
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Private Function __BuildControlHead() As Global.System.Web.UI.HtmlControls.HtmlHead
            Dim __ctrl As Global.System.Web.UI.HtmlControls.HtmlHead
            __ctrl = New Global.System.Web.UI.HtmlControls.HtmlHead("head")
            Dim __parser As Global.System.Web.UI.IParserAccessor = __ctrl
            __parser.AddParsedSubObject(Me.__BuildControlTitle)
            Return __ctrl
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Private Function __BuildControlform1() As Global.System.Web.UI.HtmlControls.HtmlForm
            Dim __ctrl As Global.System.Web.UI.HtmlControls.HtmlForm
            __ctrl = New Global.System.Web.UI.HtmlControls.HtmlForm()
            ' Stores the form in the page's form1 member so that page code can reach it.
            Me.form1 = __ctrl
            __ctrl.ID = "form1"
            Dim __parser As Global.System.Web.UI.IParserAccessor = __ctrl
            __parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "    <div>" & vbCrLf & "    " & vbCrLf & "    </div>" & vbCrLf & "    "))
            Return __ctrl
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Private Sub __BuildControlTree(ByVal __ctrl As Global.ASP.logins_saml_default_aspx)
            ' Set before any child is added, so this page's view state is always encrypted.
            __ctrl.ViewStateEncryptionMode = Global.System.Web.UI.ViewStateEncryptionMode.Always
            Me.InitializeCulture
            Dim __parser As Global.System.Web.UI.IParserAccessor = __ctrl
            ' The order of these AddParsedSubObject calls is the order in which the markup
            ' renders.
            __parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            __parser.AddParsedSubObject(Me.__BuildControlHead)
            __parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            __parser.AddParsedSubObject(Me.__BuildControlform1)
            __parser.AddParsedSubObject(New Global.System.Web.UI.LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(Global.ASP.logins_saml_default_aspx.__fileDependencies)
            ' Marks Form, QueryString and Cookies for validation when they are read, so reading
            ' Request.Form("SAMLResponse") in Page_Load is checked.
            Me.Request.ValidateInput
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overrides Function GetTypeHashCode() As Integer
            Return -1616687229
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Overrides Sub ProcessRequest(ByVal context As Global.System.Web.HttpContext)
            ' Hands the whole request to the base page pipeline, which then raises Load.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
