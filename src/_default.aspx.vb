Public Class _default1
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub LanguageRedirect(ByVal page As String, ByVal lang As String)
        Dim redirect As Boolean
        ' Matching is a case-insensitive substring test, so any base name that contains
        ' "enterprise" or "default" anywhere gets the Forms/login.aspx layout.
        redirect = (InStr(1, page, "enterprise", CompareMethod.Text) > 0) Or (InStr(1, page, "default", CompareMethod.Text) > 0)
        If (redirect) Then
            Response.Redirect(page & "/lang/" & lang & "/Forms/login.aspx")
        Else
            If InStr(1, page, "hoodoo", CompareMethod.Text) > 0 Then
                Response.Redirect(page & "/lang/" & lang & "/login.aspx")
            Else
                ' Base names that match neither marker ignore the language and always go to the
                ' shared sys login.
                Response.Redirect(page & "/lang/sys/login.aspx")
            End If
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim feature As New Features
        Dim sDomain As String = ""
        Dim sLang As String = ""
        If Not IsNothing(feature) Then
            sDomain = feature.GetSiteBaseName(GetDomainFromHost(), "")
            sLang = feature.GetSiteLanguage(GetDomainFromHost())
        End If

        ' The session language is only overwritten when one was found, so an earlier value is kept
        ' otherwise.
        If Len(sLang) > 0 Then
            Session("lang") = sLang
        End If

        If Len(sDomain) > 0 Then
            If Len(sLang) > 0 Then
                LanguageRedirect(sDomain, sLang)
            Else
                LanguageRedirect(sDomain, "EN")
            End If
        Else
            ' With no site base name, the "default" folder is used, and EN when no language is set
            ' either.
            If Len(sLang) > 0 Then
                Response.Redirect("default/lang/" & sLang & "/Forms/login.aspx")
            Else
                Response.Redirect("default/lang/EN/Forms/login.aspx")
            End If
        End If

    End Sub

    Private Function GetDomainFromHost() As String

        ' The raw Host header may carry a port suffix such as ":8080", and it is passed on
        ' unchanged to the site lookups.
        Return Request.ServerVariables("HTTP_HOST")

    End Function

End Class
